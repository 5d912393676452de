/*
 * Checks the converter that TypeDescriptor finds for EXIFInfo: its text form must parse back to
 * the same eleven values for a picture with and without EXIF data, other text is rejected with an
 * ArgumentException, and an InstanceDescriptor must rebuild an equal instance.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using EXIFInfoComponent;
using Xunit;

namespace EXIFInfoComponent.Tests
{
	public class ConverterTests
	{
		TypeConverter converter = TypeDescriptor.GetConverter(typeof(EXIFInfo));

		[Fact]
		public void TextFormParsesBackToTheSameValues()
		{
			foreach (string name in new string[] { "full-exif.jpg", "no-exif.jpg" })
			{
				EXIFInfo ei = new EXIFReader().GetEXIFData(ReaderTests.Picture(name));
				string text = converter.ConvertToString(ei);
				Assert.Equal(ReaderTests.Values(ei), ReaderTests.Values((EXIFInfo)converter.ConvertFromString(text)));
			}
			// Text that lacks the converter's own layout must fail, with the whole input quoted in
			// the message.
			ArgumentException e = Assert.Throws<ArgumentException>(() => converter.ConvertFromString("f/5.6 @ 1/250 sec., foc-len 50 mm."));
			Assert.Equal("Can not convert 'f/5.6 @ 1/250 sec., foc-len 50 mm.' to EXIFInfo", e.Message);
		}

		[Fact]
		public void InstanceDescriptorRecreatesTheValues()
		{
			EXIFInfo ei = new EXIFReader().GetEXIFData(ReaderTests.Picture("full-exif.jpg"));
			ei.Model = "Canon, Inc. EOS 10D";
			ei.Date = null;
			Assert.True(converter.CanConvertTo(typeof(InstanceDescriptor)));

			InstanceDescriptor code = (InstanceDescriptor)converter.ConvertTo(ei, typeof(InstanceDescriptor));

			// Invoking the descriptor builds a fresh EXIFInfo; the expected values have the comma
			// dropped from the model and the null date returned as an empty string.
			Assert.Equal(new string[] { "f/5.6", "1/250 sec.", "50 mm.", "2.5 m.", "Spot", ".333",
				"", "200", "48", "64", "Canon Inc. EOS 10D" }, ReaderTests.Values((EXIFInfo)code.Invoke()));
		}
	}
}
