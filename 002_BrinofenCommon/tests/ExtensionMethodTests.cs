/*
 * Covers conversions of hours to time and text, DateTime rounding and formatting, ordinal day
 * suffixes, helpers for sequences, strings and types, and XML conversion, attribute and schema
 * helpers. The constructor fixes the thread culture so that the expected strings and numbers do
 * not depend on the machine's regional settings.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using Brinofen.Common.ExtensionMethods;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class ExtensionMethodTests
    {
        /// <summary>
        /// Without the invariant culture, texts such as "2020-01-31 23:30:00" and decimal
        /// separators would vary with the machine running the tests.
        /// </summary>
        public ExtensionMethodTests() { Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture; }

        /// <summary>
        /// Fractional hours become minutes with the sign kept: 2.25 gives 135, and -0.5 gives -30,
        /// not a positive 30.
        /// </summary>
        [Theory]
        [InlineData(2.25, 135)]
        [InlineData(-1.5, -90)]
        [InlineData(-0.5, -30)]
        public void ToTimeSpan_reads_fractional_hours(double hours, int minutes)
        {
            Assert.Equal(TimeSpan.FromMinutes(minutes), hours.ToTimeSpan());
        }

        /// <summary>
        /// 7.40 is 0.10 from 7.5 and 0.15 from 7.25, so it goes to 7.5. 7.10 is 0.10 from 7.0 and
        /// goes there. Negative values mirror the positive ones.
        /// </summary>
        [Theory]
        [InlineData(7.40, 7.5)]
        [InlineData(7.10, 7.0)]
        [InlineData(7.99, 8.0)]
        [InlineData(-7.40, -7.5)]
        public void RoundToQuarterHour_goes_to_the_nearest_quarter(double hours, double expected)
        {
            Assert.Equal(expected, hours.RoundToQuarterHour(), 6);
        }

        [Fact]
        public void Hour_texts()
        {
            Assert.Equal("-1:30", (-1.5).FormatToTimeString());
            Assert.Equal("7:30", 7.5m.FormatToTimeString());
            // One day, two hours, five minutes and 59 seconds gives "26:05": days fold into hours
            // and the seconds are dropped, not rounded up.
            Assert.Equal("26:05", new TimeSpan(1, 2, 5, 59).ToHourMinuteString());
            Assert.Equal("-1:30", TimeSpan.FromMinutes(-90).ToHourMinuteString());
        }

        [Fact]
        public void DateTime_rounding_and_texts()
        {
            var t = new DateTime(2020, 1, 31, 23, 30, 0);
            // Forward from 23:30 lands on the next midnight, crossing both the day and the month,
            // while Back returns to 23:00.
            Assert.Equal(new DateTime(2020, 2, 1), t.RoundToClosestHour(DateTimeExtensions.Rounding.Forward));
            Assert.Equal(new DateTime(2020, 1, 31, 23, 0, 0), t.RoundToClosestHour(DateTimeExtensions.Rounding.Back));
            // 10:53:30 is 6.5 minutes from 11:00 and 8.5 minutes from 10:45, so 15-minute rounding
            // gives 11:00.
            Assert.Equal(new DateTime(2020, 1, 1, 11, 0, 0), new DateTime(2020, 1, 1, 10, 53, 30).RoundToMinute(15));
            // 10:44 is about 10.73 hours, yet the result is 10.5, so this is not rounding to the
            // nearest quarter hour.
            Assert.Equal(10.5, new DateTime(2020, 1, 1, 10, 44, 0).ToDayInterval());
            // One second after the Unix epoch is 1000 milliseconds.
            Assert.Equal(1000, new DateTime(1970, 1, 1, 0, 0, 1).ToJSDateTime());
            Assert.Equal("2020-01-31 23:30:00", ((DateTime?)t).FormatToGeneralFormatInvariant());
            Assert.Equal("", ((DateTime?)null).FormatToGeneralFormatInvariant());
        }

        /// <summary>
        /// 11 tests the teen exception, which takes "th" even though it ends in 1. The others cover
        /// the plain st, nd, rd and th endings.
        /// </summary>
        [Theory]
        [InlineData(11, "11th")]
        [InlineData(21, "21st")]
        [InlineData(22, "22nd")]
        [InlineData(23, "23rd")]
        [InlineData(24, "24th")]
        public void GetDateSuffix(int day, string expected)
        {
            Assert.Equal(expected, new DateTime(2020, 1, day).GetDateSuffix());
        }

        public class MarkAttribute : Attribute { }
        [Mark] public class Marked { }
        /// <summary>
        /// Sub has no attribute of its own, so the test requires HasCustomAttribute to find the one
        /// it inherits from Marked.
        /// </summary>
        public class Sub : Marked { }

        [Fact]
        public void Sequence_string_and_type_helpers()
        {
            Assert.Equal("1|2|3", new[] { 1, 2, 3 }.SplitIds("|"));
            Assert.Equal("", new int[0].SplitIds());
            Assert.Equal(TimeSpan.FromMinutes(3), new[] { 1, 2 }.Sum(i => TimeSpan.FromMinutes(i)));
            Assert.Equal(TimeSpan.Zero, ((TimeSpan[])null).Sum());
            // IsNull replaces only null: the empty string on the next line is returned unchanged.
            Assert.Equal("d", ((string)null).IsNull("d"));
            Assert.Equal("", "".IsNull("d"));
            Assert.True(typeof(Sub).HasCustomAttribute<MarkAttribute>());
            Assert.False(typeof(Sub).HasCustomAttribute<ObsoleteAttribute>());
        }

        [Fact]
        public void Xml_conversions_validation_and_attributes()
        {
            var doc = XDocument.Parse("<a><b>1</b></a>").ToXmlDocument();
            doc.DocumentElement.CreateAttribute(doc, "id", "7");
            // An attribute with an empty name is skipped, as the serialized result on the next
            // line shows.
            doc.DocumentElement.CreateAttribute(doc, "", "ignored");
            Assert.Equal("<a id=\"7\"><b>1</b></a>", doc.ToXDocument().ToString(SaveOptions.DisableFormatting));

            var xsd = Path.GetTempFileName();
            try
            {
                File.WriteAllText(xsd, "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'><xs:element name='a'><xs:complexType><xs:sequence><xs:element name='b' type='xs:int'/></xs:sequence><xs:attribute name='id' type='xs:int'/></xs:complexType></xs:element></xs:schema>");
                string message;
                Assert.True(doc.ValidateAgainstXsd(xsd, out message));
                Assert.Equal("", message);
                // "x" is not a valid xs:int for b, so validation fails and fills message with the
                // reason.
                doc.DocumentElement.FirstChild.InnerText = "x";
                Assert.False(doc.ValidateAgainstXsd(xsd, out message));
                Assert.NotEmpty(message);
            }
            finally { File.Delete(xsd); }
        }
    }
}
