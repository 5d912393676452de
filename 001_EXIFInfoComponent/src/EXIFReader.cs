/*
 * Adds a design-time EXIFData property to each PictureBox or Label that shows an image. The
 * property reads the image's EXIF data into an EXIFInfo and converts distances into the chosen
 * units. Each read replaces the previous EXIFInfo and moves the Changed subscription to the new
 * one. When Model is edited, the text is written into the model tag of the bitmap on
 * ActiveControl.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Text;
using System.ComponentModel.Design.Serialization;

namespace EXIFInfoComponent
{	
	public enum UnitTypes
	{
		Inches, Feet, Millimeters, Meters 
	}

	[ProvidePropertyAttribute("EXIFData", typeof(Control))]
	[Designer(typeof(EXIFReaderDesigner))]
	public class EXIFReader : System.ComponentModel.Component, IExtenderProvider 
	{
		private System.ComponentModel.Container components = null;
		private Control _currentControl = null;
		private EXIFInfo _ei = null;
		private UnitTypes _FocalLengthUnits = UnitTypes.Millimeters;
		private UnitTypes _SubjectDistanceUnits = UnitTypes.Meters;
	
		public EXIFReader()
		{
			InitializeComponent();			
		}
		
		/// <summary>
		/// EXIFReaderDesigner sets this on each selection change, and sets it to null when the
		/// selection is not a Control; EI_Changed writes into this control's image.
		/// </summary>
		internal Control ActiveControl
		{
			get
			{
				return _currentControl;
			}
			set
			{
				try
				{
					_currentControl = value;
				}
				catch {}
			}
		}
		
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				// _ei is null until GetEXIFData has run, and the exception that unhooking then
				// raises is caught.
				try
				{
					_ei.Changed -= new EventHandler(EI_Changed);
				}
				catch
				{
				}
			}
			components.Dispose();
			base.Dispose( disposing );
		}
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
		}
		#region IExtenderProvider Members

		public bool CanExtend(object target)
		{
			if (target is PictureBox)
				return((PictureBox)target).Image != null;
			else if(target is Label)
				return((Label)target).Image != null;
			return false;
		}

		[ExtenderProvidedPropertyAttribute(), MergableProperty(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public EXIFInfo GetEXIFData(Control control) 
		{
			Bitmap bmp = null;
			if(control is PictureBox)
				bmp = ((PictureBox)control).Image as Bitmap;
			else if(control is Label)
				bmp = ((Label)control).Image as Bitmap;
			
			// Image as Bitmap yields null for images that are not bitmaps, so those controls also
			// get null.
			if(bmp == null)
				return(null);
			else
			{
				// Unhooking first stops a replaced EXIFInfo from still writing back; removing with
				// a new delegate works because delegates compare by target and method.
				if(_ei!=null) _ei.Changed -= new EventHandler(EI_Changed);
				_ei = new EXIFInfo(bmp);
				_ei.Changed += new EventHandler(EI_Changed);
				FormatEXIFInfo(_ei);
				return _ei;
			}
		}

		private void FormatEXIFInfo(EXIFInfo ei)
		{
			// split the subject distance..
			string[] val;
			val = ei.SubjectDistance.Split(" ".ToCharArray());
			// d is the leading number of the subject distance, for example 2.5 from "2.5 m.";
			// "Not Recorded" has none and is left as it is.
			double d;
			// Example: "2.5 m." becomes 8.2 ft (2.5 × 3.28084 = 8.2021), 98.43 in or 2500 mm.
			if(double.TryParse(val[0], out d))
			switch(this.SubjectDistanceUnits)
			{
				case UnitTypes.Feet:	// Feet
					ei.SubjectDistance = Math.Round(d * 3.28084, 2).ToString() + " ft.";
					break;
				case UnitTypes.Inches:	// Inches
					// 12 inches per foot
					ei.SubjectDistance = Math.Round(d * 3.28084 * 12, 2).ToString() + " in.";
					break;
				case UnitTypes.Millimeters: // millimeters
					ei.SubjectDistance = Math.Round(d * 1000, 2).ToString() + " mm.";
					break;
				// default is Meters - do nothing
			}

			// f is the focal length's own number, for example 50 from "50 mm."
			double f;
			// A missing focal length is an empty string, which fails the parse and stays empty;
			// "50 mm." becomes 0.16 ft, 1.97 in or 0.05 m.
			if(double.TryParse(ei.FocalLength.Split(" ".ToCharArray())[0], out f))
			switch(this.FocalLengthUnits)
			{
				case UnitTypes.Feet:	// Feet
					ei.FocalLength = Math.Round(f * 0.00328084, 2).ToString() + " ft.";
					break;
				case UnitTypes.Inches:	// Inches
					// 12 inches per foot
					ei.FocalLength = Math.Round(f * 0.00328084 * 12, 2).ToString() + " in.";
					break;
				case UnitTypes.Meters: // meters
					ei.FocalLength = Math.Round(f * 0.001, 2).ToString() + " m.";
					break;
				// default is Milimeters - do nothing
			}
		}
		public UnitTypes FocalLengthUnits
		{
			get
			{
				return this._FocalLengthUnits;
			}
			set
			{
				_FocalLengthUnits = value;
			}
		}

		/// <summary>
		/// Designer code writes FocalLengthUnits only when it differs from Millimeters; the next
		/// method does the same for SubjectDistanceUnits against Meters.
		/// </summary>
		public bool ShouldSerializeFocalLengthUnits()
		{
			return !(this._FocalLengthUnits == UnitTypes.Millimeters);
		}

		public bool ShouldSerializeSubjectDistanceUnits()
		{
			return !(this._SubjectDistanceUnits == UnitTypes.Meters);
		}



		/// <summary>
		/// Typed object so that PropEditor can hand back a value; any value that does not unbox to
		/// UnitTypes makes the setter throw InvalidCastException.
		/// </summary>
		[Editor(typeof(PropEditor), typeof(System.Drawing.Design.UITypeEditor)), 
		ParenthesizePropertyName(true)]
		public object SubjectDistanceUnits
		{
			get 
			{
				return _SubjectDistanceUnits;
			}
			set 
			{
				_SubjectDistanceUnits = (UnitTypes)value;
			}
		}

		private void EI_Changed(object Source, EventArgs e)
		{
			Bitmap bmpSource = null;
			
			// Tag 0x110 is the one GetModel reads; if the control has no bitmap or the tag is
			// absent, the lookup throws and the catch leaves the image unchanged.
			try
			{
				if(_currentControl is PictureBox)
					bmpSource = ((PictureBox)_currentControl).Image as Bitmap;
				else if(_currentControl is Label)
					bmpSource = ((Label)_currentControl).Image as Bitmap;
			
				// modify the Model property to add
				//  altered details from the EXIF data
				int i = Array.IndexOf(bmpSource.PropertyIdList, 0x110);
				System.Drawing.Imaging.PropertyItem pi = bmpSource.PropertyItems[i];
			
				// A NUL ends the ASCII value, and GetPIString cuts there when reading it back;
				// ASCII uses one byte per character, so Len equals the byte count.
				string sTemp = ((EXIFInfo)Source).Model + '\0';				
				pi.Len = sTemp.Length;
				System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
				Byte[] val = enc.GetBytes(sTemp);						
				pi.Value = val;	
				// update the bitmap
				bmpSource.SetPropertyItem(pi);			
			}
			catch
			{
			}
		}
		#endregion	

		/// <summary>
		/// Formats a bitmap without touching _ei or hooking Changed, so edits to the returned Model
		/// write nothing back.
		/// </summary>
		public EXIFInfo GetEXIFData(Bitmap bmp)
		{
			EXIFInfo ei = new EXIFInfo(bmp);
			FormatEXIFInfo(ei);
			return ei;
		}
	}
}
