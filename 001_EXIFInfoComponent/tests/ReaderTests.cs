/*
 * Loads pictures from a folder beside the test assembly and compares the eleven EXIFInfo strings
 * in a fixed order. The tests cover which controls the reader extends, the values from pictures
 * with and without EXIF data, ISO values above the signed 16-bit range, unit conversion for every
 * UnitTypes value, and writing an edited model back into the image. With the picture box selected
 * on a design surface the image changes; with the reader itself selected, through a small host and
 * selection service, it does not.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EXIFInfoComponent;
using Xunit;

namespace EXIFInfoComponent.Tests
{
	public class ReaderTests
	{
		internal static Bitmap Picture(string name)
		{
			return new Bitmap(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pictures", name));
		}

		internal static string[] Values(EXIFInfo ei)
		{
			// ConverterTests compares values in this same order, so every expected array lists
			// aperture first and model last.
			return new string[] { ei.Aperture, ei.ExposureTime, ei.FocalLength, ei.SubjectDistance, ei.MeterMode,
				ei.ExposureBias, ei.Date, ei.ISO, ei.ImageHeight, ei.ImageWidth, ei.Model };
		}

		[Fact]
		public void ReadsTheElevenValuesOfAPictureBoxOrABitmap()
		{
			EXIFReader reader = new EXIFReader();
			PictureBox box = new PictureBox();
			// A picture box without an image is not extended; the same box is once it has one.
			Assert.False(reader.CanExtend(box));
			Assert.False(reader.CanExtend(new TextBox()));
			box.Image = Picture("full-exif.jpg");
			Assert.True(reader.CanExtend(box));

			Assert.Equal(new string[] { "f/5.6", "1/250 sec.", "50 mm.", "2.5 m.", "Spot", ".333",
				"2004:06:12 14:30:00", "200", "48", "64", "Canon EOS 10D" }, Values(reader.GetEXIFData(box)));
			Assert.Equal(new string[] { "", "", "", "Not Recorded", "", "0", "", "", "48", "64", "Unknown" },
				Values(reader.GetEXIFData(Picture("no-exif.jpg"))));

			// an ISO above 32767, as a SHORT and as a LONG
			Bitmap high = Picture("full-exif.jpg");
			// The value is rewritten first as two bytes and then, with type 4 and length 4, as
			// four bytes, so both widths must be read as unsigned.
			System.Drawing.Imaging.PropertyItem iso = high.GetPropertyItem(0x8827);
			iso.Value = BitConverter.GetBytes((ushort)51200);
			high.SetPropertyItem(iso);
			Assert.Equal("51200", reader.GetEXIFData(high).ISO);
			iso.Type = 4;
			iso.Len = 4;
			iso.Value = BitConverter.GetBytes(102400u);
			high.SetPropertyItem(iso);
			Assert.Equal("102400", reader.GetEXIFData(high).ISO);
		}

		[Fact]
		public void ConvertsFocalLengthAndSubjectDistanceToTheChosenUnits()
		{
			EXIFReader reader = new EXIFReader();
			Bitmap full = Picture("full-exif.jpg");
			// Rows follow the enum order Inches, Feet, Millimeters, Meters, matching (int)units;
			// for example 50 mm × 0.00328084 × 12 = 1.9685 rounds to 1.97 in., and 2.5 m × 3.28084
			// × 12 = 98.4252 rounds to 98.43 in.
			string[,] expected = {
				{ "1.97 in.", "98.43 in." }, { "0.16 ft.", "8.2 ft." }, { "50 mm.", "2500 mm." }, { "0.05 m.", "2.5 m." } };
			foreach (UnitTypes units in Enum.GetValues(typeof(UnitTypes)))
			{
				reader.FocalLengthUnits = units;
				reader.SubjectDistanceUnits = units;
				EXIFInfo ei = reader.GetEXIFData(full);
				Assert.Equal(expected[(int)units, 0], ei.FocalLength);
				Assert.Equal(expected[(int)units, 1], ei.SubjectDistance);
			}

			// After the loop both units are Meters, the last enum value; with the distance tag
			// removed only the focal length is converted.
			full.RemovePropertyItem(0x9206);
			EXIFInfo noDistance = reader.GetEXIFData(full);
			Assert.Equal("Not Recorded", noDistance.SubjectDistance);
			Assert.Equal("0.05 m.", noDistance.FocalLength);
		}

		[Fact]
		public void ModelIsWrittenIntoTheImageOfTheSelectedPictureBox()
		{
			using (DesignSurface surface = new DesignSurface(typeof(Form)))
			{
				IDesignerHost host = (IDesignerHost)surface.GetService(typeof(IDesignerHost));
				EXIFReader reader = (EXIFReader)host.CreateComponent(typeof(EXIFReader), "exifReader1");
				PictureBox box = (PictureBox)host.CreateComponent(typeof(PictureBox), "pictureBox1");
				Bitmap image = Picture("full-exif.jpg");
				box.Image = image;
				((ISelectionService)surface.GetService(typeof(ISelectionService))).SetSelectedComponents(new object[] { box });

				// Setting Model raises the info's Changed event, and the reader's handler writes
				// the new model into the image of its active control.
				reader.GetEXIFData(box).Model = "Nikon D70";

				Assert.Equal("Nikon D70", ExifUtils.GetModel(image));
			}
		}

		// A host's selection service; Mono's designer surface throws inside Mono for one that is not a Control.
		class Selection : ISelectionService
		{
			ICollection selected = new object[0];
			public event EventHandler SelectionChanged;
			public event EventHandler SelectionChanging { add { } remove { } }
			public object PrimarySelection { get { return selected.Cast<object>().FirstOrDefault(); } }
			public int SelectionCount { get { return selected.Count; } }
			public bool GetComponentSelected(object component) { return selected.Cast<object>().Contains(component); }
			public ICollection GetSelectedComponents() { return selected; }
			public void SetSelectedComponents(ICollection components) { SetSelectedComponents(components, SelectionTypes.Replace); }
			public void SetSelectedComponents(ICollection components, SelectionTypes selectionType)
			{
				selected = components;
				SelectionChanged(this, EventArgs.Empty);
			}
		}

		// A host whose sites give the selection service, as a designer host does.
		class Host : Container
		{
			public Selection Selection = new Selection();
			/// <summary>
			/// Sites of components added to this container ask it for services, so anything asking
			/// the reader's site finds this selection service.
			/// </summary>
			protected override object GetService(Type service)
			{
				return service == typeof(ISelectionService) ? Selection : base.GetService(service);
			}
		}

		[Fact]
		public void SelectingTheReaderItselfLeavesNoActiveControl()
		{
			using (Host host = new Host())
			{
				EXIFReader reader = new EXIFReader();
				host.Add(reader);
				TypeDescriptor.CreateDesigner(reader, typeof(IDesigner)).Initialize(reader);
				PictureBox box = new PictureBox();
				Bitmap image = Picture("full-exif.jpg");
				box.Image = image;
				host.Selection.SetSelectedComponents(new object[] { box });
				// Selecting the box and then the reader itself should leave the reader without an
				// active control, so the edit below must not reach the image.
				host.Selection.SetSelectedComponents(new object[] { reader });

				reader.GetEXIFData(box).Model = "Nikon D70";

				Assert.Equal("Canon EOS 10D", ExifUtils.GetModel(image));
			}
		}
	}
}
