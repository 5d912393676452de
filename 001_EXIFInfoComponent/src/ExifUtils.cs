using System;
using System.Drawing.Imaging;
using System.Text;
using System.Drawing;
using System.Collections;

namespace EXIFInfoComponent
{
	/// <summary>
	/// ExifUtils.cs
	/// 
	/// Summary description for ExifUtils:
	///
	/// Plugin that provides convenience methods for retrieving 
	/// EXIF data contained in an image file. Works with the .NET framework and C#.
	///	
	///	Ref: http://www.w3.org/Graphics/JPEG/jfif3.pdf
	/// Ref: http://www.exif.org/Exif2-2.PDF
	/// </summary>
	public class ExifUtils
	{
		private ExifUtils() {}

		/// <summary>
		/// gets the string value of the given property item
		/// </summary>
		public static string GetPIString(PropertyItem pi)
		{
			// simple test for all known tags
			Byte[] b;
			int len;
			int sn;
			int sd;
			uint n;
			uint d;
			double r;
			string s;
			ASCIIEncoding enc = new ASCIIEncoding();

			// parse the output string from pi.Value;
			b = pi.Value;
			switch(pi.Type)
			{
				// Type 1 is BYTE; only the first byte is returned.
				case 1 :				
					return b[0].ToString();
				// Type 2 is ASCII; the text is cut at the first NUL.
				case 2 :		
					// get the string
					s = enc.GetString(pi.Value);
					// and then terminate the string at
					// the first NULL (0)
					len = s.IndexOf('\0');
					if(len < 0) len = s.Length;
					return s.Substring(0, len);
				case 3:		// extract the unit as a unsigned short
				case 4:
					// Type 3 (SHORT) is an unsigned 16-bit value and type 4 (LONG) an unsigned
					// 32-bit one. The NUL search here never finds one in a number string.
					s = (pi.Type == 3 ? System.BitConverter.ToUInt16(b, 0) : System.BitConverter.ToUInt32(b, 0)).ToString();
					len = s.IndexOf('\0');
					if(len < 0) len = s.Length;
					return s.Substring(0, len);
				case 10 :		// SRATIONAL
					// extract a fraction as an Int32
					sn = BitConverter.ToInt32(b, 0);
					sd = BitConverter.ToInt32(b, 4);
					if(sd == 1) return sn.ToString(); // no fraction..
					r = (double)sn/sd;
					// The "###.###" format gives an empty string for zero and drops the leading
					// zero, so 0.5 yields ".5".
					return r.ToString("###.###");
				case 5 :		// RATIONAL
					// extract a fraction as a UInt32
					n = BitConverter.ToUInt32(b, 0);
					d = BitConverter.ToUInt32(b, 4);
					// A zero denominator gives Infinity or NaN instead of throwing.
					r = (double)n/d;
					return r.ToString("###.###");
				default:
					break;
			}
			return string.Empty;
		}

		/// <summary>
		/// get the model of the equipment
		/// (I've seen some manufacturers
		/// that set this tag name to an empty string)
		/// </summary>		
		public static string GetModel(Bitmap bmp)
		{
			string s = GetEXIFPropertyByID(bmp,0x110);
			// An empty model is shown as "Unknown" so the field is never blank.
			if(s.Length == 0) s = "Unknown";
			return s;
		}

		/// <summary>
		/// get the image width (pixels)
		/// </summary>
		public static string GetImageWidth(Bitmap bmp)
		{
		return bmp.Width.ToString();
		}

		/// <summary>
		/// get the image height (pixels)
		/// </summary>
		public static string GetImageHeight(Bitmap bmp)
		{
		return bmp.Height.ToString();
		}
		/// <summary>
		/// get the ISO speed of the camera's film.
		/// </summary>
		public static string GetISOSpeedRating(Bitmap bmp)
		{
		return ExifUtils.GetEXIFPropertyByID(bmp, 0x8827);
		}
		// ----
		// functions for SubjectDistance and Exposure Bias
		/// <summary>
		/// get the subject distance.
		/// </summary>
		public static string GetSubjectDistance(Bitmap bmp)
		{
			string sResult = ExifUtils.GetEXIFPropertyByID(bmp, 0x9206);
			if(sResult.Length > 0)
				return sResult + " m." ;
			else
				return "Not Recorded";
		}
		/// <summary>
		/// get the Exposure Bias value.
		/// </summary>
		public static string GetExposureBiasValue(Bitmap bmp)
		{
			string sResult = ExifUtils.GetEXIFPropertyByID(bmp, 0x9204);
			if(sResult.Length == 0) sResult = "0";
			return sResult;
		}
		/// <summary>
		/// get the true Focal Length in millimenters .
		/// </summary>
		public static string GetFocalLength(Bitmap bmp)
		{
			string sResult = ExifUtils.GetEXIFPropertyByID(bmp, 0x920A);
			if(sResult.Length > 0)
				return sResult + " mm." ;
			else
				return sResult;
		}
		/// <summary>
		/// get the Date and time of original image data generation
		/// </summary>
		public static string GetOriginalDate(Bitmap bmp)
		{
			return ExifUtils.GetEXIFPropertyByID(bmp, 0x9003);
		}
		/// <summary>
		/// get the Exif Property as a string, by a given ID.
		/// </summary>
		/// <param name="ID">
		/// The Tag ID of the Exif Property whose data is 
		/// to be retrieved.
		/// </param>
		/// <returns>Property as string</returns>
		/// 
		public static string GetEXIFPropertyByID(Bitmap bmp, int ID)
		{		
			int i;
			int[] ids = bmp.PropertyIdList;

			ArrayList al;
			
			// wrap index array inside an ArrayList - convenience method for IndexOf.
			al = new ArrayList(ids.Length);
			al.AddRange(ids);

			// (tag) ID not found, return empty string
			i = al.IndexOf(ID);
			// GetPropertyItem throws for a missing tag, so presence is checked first.
			if(i < 0) return string.Empty;

			PropertyItem pi = bmp.GetPropertyItem(ID);		
			if(pi == null) return string.Empty;

			return GetPIString(pi);
		}
		/// <summary>
		/// get the name of the current metering mode
		/// </summary>
		public static string GetMeteringMode(Bitmap bmp)
		{
			int[] ids = bmp.PropertyIdList;
			if(ids.Length == 0)
				return string.Empty;
			// The position in PropertyIdList is used as the index into PropertyItems, assuming
			// both arrays share the same order.
			int i = Array.IndexOf(ids, 0x9207);
			if(i < 0)
				return string.Empty;
			
			// "i" is now the index of the property item we're after.
			// "pi.Value" holds the value corresponding to the metering mode
			// see ref "ID 37383" in the Exif 2.2 specs.
			PropertyItem pi = bmp.PropertyItems[i];		
			if(pi == null)
				return string.Empty;

			// 	The MeteringMode Id is stored as a "Type 3" value, so
			//  convert the PropertyItem "Value" field into a short
			switch(System.BitConverter.ToInt16(pi.Value, 0))
			{
				case 0:
					return "Unknown";
				case 1:
					return "Average";
				case 2:
					return "Center weighted average";
				case 3:
					return "Spot";
				case 4:
					return "Multi-spot";
				case 5:
					return "Multi-segment";
				case 6:
					return "Partial";
				case 255:
					return "Other";
				default:
					break;
			}
			// Undefined codes are reported the same way as 255.
			return "Other";
		}		
		/// <summary>
		/// get the exposure time
		/// </summary>
		public static string GetExposureTime(Bitmap bmp)
		{
			int[] ids = bmp.PropertyIdList;
			if(ids.Length == 0)
				return string.Empty;
			int i = Array.IndexOf(ids, 0x829A);
			if(i < 0)
				return string.Empty;
			
			// "i" is now the index of the property item we're after.
			// "pi.Value" holds the value corresponding to the ExposureTime.
			// See ref "ID 33434" in the Exif 2.2 specs.
			PropertyItem pi = bmp.PropertyItems[i];		
			if(pi == null)
				return string.Empty;

			// 	The ExposureTime Id is a fraction, so
			//  convert the PropertyItem "Value" field into integers.
			int numerator = System.BitConverter.ToInt32(pi.Value, 0);
			// The denominator is kept as text so it can be compared with "1" and inserted
			// directly.
			string denominator = System.BitConverter.ToInt32(pi.Value, 4).ToString();

			if(numerator == 1)
				return "1/" + denominator + " sec.";			
			else if(denominator == "1")
				return numerator.ToString() + " sec.";
			else return numerator.ToString() + "/" + denominator + " sec.";
		}

		/// <summary>
		/// Gets the FNumber (Aperture value) in the "f/" format
		/// </summary>
		/// <param name="bmp">
		/// The bitmap containing the image and EXIF data.
		/// </param>
		/// <returns>
		/// A string containing the value of the ApertureValue property.
		/// </returns>
		public static string GetAperture(Bitmap bmp)
		{
			// The ApertureValue Y is an APEX value. To compute the f-number:
			//              - Take the square root of 2 (1.41)
			//              - Raise it by the found value, Y
			// The result is rounded to one decimal place.

			int[] ids = bmp.PropertyIdList;
			if(ids.Length == 0)
				return string.Empty;
			int i = Array.IndexOf(ids, 0x9202);
			if(i < 0)
				return string.Empty;
			
			// "i" is now the index of the property item we're after.
			// "pi.Value" holds the value corresponding to the ApertureValue.
			PropertyItem pi = bmp.PropertyItems[i];		
			if(pi == null)
				return string.Empty;

			// the ApertureValue Id is a Type 5 value, so
			// convert the PropertyItem "Value" field into two 4-byte (unsigned integers).
			byte[] val = pi.Value;
			UInt32 numerator = System.BitConverter.ToUInt32(val, 0);
			UInt32 denominator = System.BitConverter.ToUInt32(val, 4);

			double x = (double)numerator / denominator; // get Y
			// f-number = √2 raised to the APEX value; for example 5/1 gives √2^5 ≈ 5.66, which
			// rounds to f/5.7.
			double ax = Math.Pow(Math.Sqrt(2), x);
			return "f/" + Math.Round(ax,1).ToString();
		}
	}
}
