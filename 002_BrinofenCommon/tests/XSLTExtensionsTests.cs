/*
 * Runs XSLTExtensions inside a real XslCompiledTransform. Transform wraps an XPath expression in a
 * one-template stylesheet, registers an XSLTExtensions instance under urn:mx (the mx prefix), runs
 * it over a fixed document and returns the text output.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Xsl;
using Xunit;

namespace Brinofen.Common.Tests
{
    /// <summary>XSLTExtensions as a stylesheet's extension object.</summary>
    public class XSLTExtensionsTests
    {
        /// <summary>
        /// Public and static so that MxCall can reach it through the "assembly-qualified type
        /// name:method" string built in the test below.
        /// </summary>
        public static string Shout(string text) { return text.ToUpperInvariant() + "!"; }

        static string Transform(string select)
        {
            var xslt = new XslCompiledTransform();
            xslt.Load(XmlReader.Create(new StringReader(
                "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:mx='urn:mx'>" +
                "<xsl:output method='text'/><xsl:template match='/r'><xsl:value-of select=\"" + select + "\"/></xsl:template></xsl:stylesheet>")));
            var args = new XsltArgumentList();
            args.AddExtensionObject("urn:mx", new XSLTExtensions());
            var output = new StringWriter();
            xslt.Transform(XmlReader.Create(new StringReader("<r><d>2024-03-05</d><n>1234.5</n><s>7</s></r>")), args, output);
            return output.ToString();
        }

        [Fact]
        public void Formats_pads_and_calls_a_static_method_from_a_stylesheet()
        {
            // Trace: d 2024-03-05 gives 20240305; n 1234.5 gives 1,234.50; s 7 padded to width 4
            // with '0' gives 0007; 'x' is not a date and comes back as x; Shout('hi') gives HI!.
            Assert.Equal("20240305|1,234.50|0007|x|HI!", Transform(
                "concat(mx:FormatDate(d, 'yyyyMMdd'), '|', mx:FormatNumber(n, '#,##0.00'), '|', mx:PadLeft(string(s), 4, '0'), '|', mx:FormatDate('x', 'yyyy'), '|', " +
                "mx:MxCall('" + typeof(XSLTExtensionsTests).AssemblyQualifiedName + ":Shout', 'hi'))"));
        }

        [Fact]
        public void An_unknown_method_is_refused()
        {
            var e = Assert.ThrowsAny<Exception>(() => Transform("mx:MxCall('System.String:NoSuchMethod', 'x')"));
            while (e.InnerException != null && !(e is InvalidDataException)) e = e.InnerException;
            Assert.IsType<InvalidDataException>(e);
        }
    }
}
