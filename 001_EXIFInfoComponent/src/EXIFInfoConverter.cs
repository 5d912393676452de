/*
 * Converts an EXIFInfo to and from its one-line text for design-time tools. It also converts it to
 * an InstanceDescriptor that pairs the eleven-string constructor with the current values, so a
 * code serializer can emit a call that recreates the object.
 */
using System.ComponentModel.Design.Serialization;
using System.Reflection;
using System.ComponentModel;
using System.Globalization;
using System;

namespace EXIFInfoComponent
{	//TypeConverter
	public class EXIFInfoConverter : ExpandableObjectConverter
	{
		public override object ConvertFrom(ITypeDescriptorContext context, 
												CultureInfo culture, 
												object value)
		{
			if (value is string)
			{  
				// Any parse failure, such as a line with fewer than ten fields, becomes an
				// ArgumentException that quotes the rejected text.
				try
				{
					return new EXIFInfo((string)value);
				}
				catch
				{
					throw new ArgumentException("Can not convert '" + (string)value + "' to EXIFInfo"); 
				}				
			}			
			return base.ConvertFrom(context, culture, value);
		}
		
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			try
			{
				// Reporting InstanceDescriptor support is what leads serializers to request it
				// from ConvertTo.
				if (destinationType == typeof(InstanceDescriptor)) {
					return true;
				}		
				return base.CanConvertTo(context, destinationType);			
			}
			catch
			{
				return false;
			}
		}
		
		public override object ConvertTo(ITypeDescriptorContext context, 
											CultureInfo culture, 
											object value, Type destType)
		{
			// The value must be an EXIFInfo, because this cast runs before any destination type is
			// checked.
			EXIFInfo ei = (EXIFInfo)value;
			if (destType== typeof(string)) {
				return ei.ToString();
			}
			
			// The array below must follow the constructor parameters one to one, or values land in
			// the wrong fields when the object is rebuilt.
			if (destType== typeof(InstanceDescriptor)) {
				// get constructor
				ConstructorInfo ci = typeof(EXIFInfo).GetConstructor(
					new Type[] { 
						typeof(string), typeof(string), typeof(string), typeof(string),
						typeof(string), typeof(string), typeof(string), typeof(string),
						typeof(string), typeof(string), typeof(string) });
				// build object array to use constructor
				object[] oa = new object[]{
					ei.Aperture, ei.ExposureTime, ei.FocalLength,
					ei.SubjectDistance, ei.MeterMode, ei.ExposureBias,
					ei.Date, ei.ISO, ei.ImageHeight, ei.ImageWidth,
					ei.Model
					};

				// instantiate the new InstanceDescriptor
				return	 new InstanceDescriptor(ci, oa);
			}
			return base.ConvertTo(context, culture, value, destType);
		}
	}
}
