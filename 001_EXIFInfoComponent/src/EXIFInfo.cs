/*
 * Holds eleven photo details as display strings and moves them between three forms: values read
 * from a bitmap through ExifUtils, one comma-separated line, and one string per field. ToString
 * writes that line and the one-string constructor parses it back by position, so the two must keep
 * the same field order and labels. Only setting Model raises Changed, which EXIFReader uses to
 * write the model back into the image.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.ComponentModel.Design.Serialization;
	
namespace EXIFInfoComponent
{
	/// <summary>
	/// The converter shows and parses the object as its ToString line in a property grid and lets
	/// designer code recreate it through the eleven-string constructor.
	/// </summary>
	[TypeConverter(typeof(EXIFInfoConverter))]
	public class EXIFInfo
	{
		public event EventHandler Changed;
		private string _Aperture = null;
		private string _SubjectDistance = null;
		private string _ImageHeight = null;
		private string _ImageWidth = null;
		private string _Date = null;
		private string _Model = null;
		private string _ISO = null;
		private string _ExposureTime = null;
		private string _FocalLength = null;
		private string _MeterMode = null;
		private string _ExposureBias = null;

		/// <summary>
		/// The parameter order must match the object array in EXIFInfoConverter.ConvertTo, which
		/// passes values by position.
		/// </summary>
		public EXIFInfo (string Aperture, string ExposureTime, string FocalLength, 
			string SubjectDistance, string MeterMode, string ExposureBias,
			string Date, string ISO, string ImageHeight, string ImageWidth, string Model)
		{
			// Commas are stripped so that the ", " separators written by ToString stay the only
			// ones the parsing constructor splits on; a value such as "A, B" becomes "A B".
			string REMOVE = ",";
			// Concatenating with null turns a null argument into an empty string, so Replace is
			// never called on null.
			_Aperture = (null + Aperture).Replace(REMOVE, null);
			_ExposureTime = (null + ExposureTime).Replace(REMOVE, null);
			_FocalLength = (null + FocalLength).Replace(REMOVE, null);
			_SubjectDistance = (null + SubjectDistance).Replace(REMOVE, null);
			_MeterMode = (null + MeterMode).Replace(REMOVE, null);
			_ExposureBias = (null + ExposureBias).Replace(REMOVE, null);
			_Date = (null + Date).Replace(REMOVE, null);
			_ISO = (null + ISO).Replace(REMOVE, null);
			_ImageHeight = (null + ImageHeight).Replace(REMOVE, null);
			_ImageWidth = (null + ImageWidth).Replace(REMOVE, null);
			_Model = (null + Model).Replace(REMOVE, null);
		}

		public EXIFInfo(Bitmap bmp)
		{
			_Aperture = ExifUtils.GetAperture(bmp);
			_ExposureTime = ExifUtils.GetExposureTime(bmp);
			_FocalLength = ExifUtils.GetFocalLength(bmp);
			_SubjectDistance = ExifUtils.GetSubjectDistance(bmp);
			_MeterMode = ExifUtils.GetMeteringMode(bmp);
			_ExposureBias = ExifUtils.GetExposureBiasValue(bmp);
			_Date = ExifUtils.GetOriginalDate(bmp);
			_ISO = ExifUtils.GetISOSpeedRating(bmp);
			_ImageHeight = ExifUtils.GetImageHeight(bmp);
			_ImageWidth = ExifUtils.GetImageWidth(bmp);
			_Model = ExifUtils.GetModel(bmp);		
		}

		/// <summary>
		/// Expects the exact layout ToString writes, e.g. "f/2.8 @ 1/60 sec., foc-len 50 mm., ...";
		/// a missing @, a labelled field with no space, or fewer than ten fields throws
		/// IndexOutOfRangeException, which EXIFInfoConverter.ConvertFrom rethrows as
		/// ArgumentException.
		/// </summary>
		public EXIFInfo(string sFormat)
		{
			// Fields are separated by ", "; a label is followed by one space and the whole value.
			string[] sa = sFormat.Split(new string[] { ", " }, StringSplitOptions.None);
			string[] temp;

			// Aperture
			temp = sa[0].Split("@".ToCharArray());
			// Trim drops the spaces ToString puts around the @.
			this._Aperture = temp[0].Trim();
			// Exposure Time
			this._ExposureTime = temp[1].Trim();
			// FocalLength
			this._FocalLength = sa[1].Split(" ".ToCharArray(), 2)[1];
			// Subject Distance
			this._SubjectDistance = sa[2].Split(" ".ToCharArray(), 2)[1];
			// Meter Mode
			this._MeterMode = sa[3].Split(" ".ToCharArray(), 2)[1];
			// Exposure Bias
			this._ExposureBias = sa[4].Split(" ".ToCharArray(), 2)[1];
			// Date
			this._Date = sa[5].Trim();
			// ISO
			this._ISO = sa[6].Split(" ".ToCharArray(), 2)[1];
			// ImageHeight
			this._ImageHeight = sa[7].Trim();
			// ImageWidth
			this._ImageWidth = sa[8].Trim();
			// Model
			this._Model = sa[9].Trim();
		}

		public string Aperture 
		{
			get {return _Aperture;}
			set {_Aperture = value;}
		}
		public string ExposureTime 
		{
			get {return _ExposureTime;}
			set {_ExposureTime = value;}
		}
		public string FocalLength 
		{
			get {return _FocalLength;}
			set {_FocalLength = value;}
		}
		public string SubjectDistance 
		{
			get {return _SubjectDistance;}
			set {_SubjectDistance = value;}
		}
		
		public string MeterMode 
		{
			get {return _MeterMode;}
			set {_MeterMode = value;}
		}

		public string ExposureBias 
		{
			get {return _ExposureBias;}
			set {_ExposureBias = value;}
		}
		public string Date 
		{
			get {return _Date;}
			set {_Date = value;}
		}
		public string ISO 
		{
			get {return _ISO;}
			set {_ISO = value;}
		}
		public string ImageHeight 
		{
			get {return _ImageHeight;}
			set {_ImageHeight = value;}
		}
		public string ImageWidth 
		{
			get {return _ImageWidth;}
			set {_ImageWidth = value;}
		}
		public string Model 
		{
			get {return _Model;}
			set 
			{
				_Model = value;
				// FormatEXIFInfo in EXIFReader sets other fields through their setters, and those
				// raise nothing.
				if(Changed!=null)
					OnChanged(System.EventArgs.Empty);
			}
		}

		/// <summary>
		/// Any exception from a subscriber is swallowed, so a failing handler never stops the Model
		/// assignment.
		/// </summary>
		protected virtual void OnChanged(System.EventArgs e)
		{
			try
			{
				Changed(this, e);
			}
				// ignore any error
			catch
			{
			}
		}
		
		/// <summary>
		/// A labelled value may contain spaces because the parser splits only at the first one, but
		/// no value may contain ", ", or later fields shift position.
		/// </summary>
		public override string ToString()
		{
			string COMMASPACE = ", "; 
			StringBuilder sb;
			sb = new StringBuilder("");
			sb.Append(_Aperture + " @ ");
			sb.Append(_ExposureTime);
			sb.Append(", foc-len " + _FocalLength);
			sb.Append(", subj-dist " + _SubjectDistance);
			sb.Append(", meter-mode " + _MeterMode);
			sb.Append(", exp-bias " + _ExposureBias);
			sb.Append(COMMASPACE + _Date);
			sb.Append(", ISO " + _ISO);
			sb.Append(COMMASPACE + _ImageHeight);
			sb.Append(COMMASPACE + _ImageWidth);
			sb.Append(COMMASPACE + _Model);
			return sb.ToString();
		}
	}
}
