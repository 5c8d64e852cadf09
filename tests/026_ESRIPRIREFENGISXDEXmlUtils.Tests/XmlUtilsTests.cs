/*
 * Tests the XmlUtils helpers. XMLFile writes a file with indented output, creating missing
 * folders, and reads it back. It reports failures through LastError, throws on malformed content,
 * and leaves no file when a write fails. XMLSchemaValidator is checked against a small schema
 * whose root holds one or more integer n elements, on valid, wrongly typed and truncated input.
 * XMLTransformer needs a stylesheet loaded before parameters can be added, returns empty text when
 * none is loaded, and drops its loaded state when a later load fails.
 */
using System;
using System.IO;
using System.Xml;
using ESRI.PRIREFEN.GISXDE.XmlUtils;
using Xunit;

namespace GISXDE.XmlUtils.Tests
{
    public class XmlUtilsTests : IDisposable
    {
        /// <summary>
        /// The target namespace is urn:t with qualified elements, so instance documents must put
        /// both root and n in that namespace.
        /// </summary>
        const string Xsd = "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='urn:t' xmlns='urn:t' elementFormDefault='qualified'>" +
            "<xs:element name='root'><xs:complexType><xs:sequence><xs:element name='n' type='xs:int' maxOccurs='unbounded'/></xs:sequence></xs:complexType></xs:element></xs:schema>";
        readonly string dir = Path.Combine(Path.GetTempPath(), "xmlutils" + Guid.NewGuid().ToString("N"));

        public void Dispose() { if (Directory.Exists(dir)) Directory.Delete(dir, true); }

        [Fact]
        public void WritesReadsAndReportsFileErrors()
        {
            // Neither dir nor sub exists yet in this test, so WriteXMLFile has to create them.
            string file = Path.Combine(dir, "sub", "a.xml");
            Assert.True(XMLFile.WriteXMLFile(file, "<a x='1'><b>t</b></a>"));
            XmlDocument doc = XMLFile.ReadXMLFile(file);
            Assert.Equal("1", XMLFile.SafeGetAttribute(doc.DocumentElement, "x"));
            // A newline followed by four spaces before <b> shows the content is reformatted rather
            // than written as given.
            Assert.Contains("\n    <b>", File.ReadAllText(file));

            Assert.Null(XMLFile.ReadXMLFile(Path.Combine(dir, "none.xml")));
            Assert.Contains("does not exist", XMLFile.LastError);

            // A mismatched end tag makes the write throw, and no file is left behind.
            Assert.Throws<Exception>(() => XMLFile.WriteXMLFile(Path.Combine(dir, "bad.xml"), "<a><b></a>"));
            Assert.False(File.Exists(Path.Combine(dir, "bad.xml")));
            Assert.Throws<Exception>(() => XMLFile.ReadXMLContent("<a>"));
            Assert.Contains("parse error", XMLFile.LastError);
            Assert.Equal("<a/>", XMLFile.RemovePI("<?xml version='1.0'?><a/>"));
        }

        [Fact]
        public void ValidatesAgainstSchema()
        {
            var ok = new XMLSchemaValidator();
            // n holds 1, a valid xs:int.
            Assert.True(ok.ValidXmlDoc("<root xmlns='urn:t'><n>1</n></root>", "urn:t", Xsd));
            Assert.Empty(ok.ValidationsErrors);

            var bad = new XMLSchemaValidator();
            // x is not an xs:int, so validation fails and records errors.
            Assert.False(bad.ValidXmlDoc("<root xmlns='urn:t'><n>x</n></root>", "urn:t", Xsd));
            Assert.NotEmpty(bad.ValidationsErrors);

            var broken = new XMLSchemaValidator();
            // The overload that takes readers reports a truncated document as invalid and records
            // an error, instead of throwing.
            Assert.False(broken.ValidXmlDoc(new StringReader("<root xmlns='urn:t'><n>"), "urn:t", XmlReader.Create(new StringReader(Xsd))));
            Assert.False(broken.IsValidXml);
            Assert.NotEmpty(broken.ValidationsErrors);
        }

        [Fact]
        public void TransformsWithParameters()
        {
            Directory.CreateDirectory(dir);
            string xsl = Path.Combine(dir, "t.xsl");
            File.WriteAllText(xsl, "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='xml' omit-xml-declaration='yes'/>" +
                "<xsl:param name='p'/><xsl:template match='/a'><r p='{$p}'><xsl:value-of select='count(b)'/></r></xsl:template></xsl:stylesheet>");
            var t = new XMLTransformer();
            // With no stylesheet loaded, Transform returns empty text rather than throwing.
            Assert.Equal("", t.Transform("<a/>"));
            Assert.Throws<InvalidOperationException>(() => t.AddParam("p", "v"));
            Assert.True(t.Load(xsl));
            t.AddParam("p", "v");
            Assert.True(t.HasParameter("p"));
            // The value v passed to AddParam fills the p attribute, and count(b) over two b
            // children gives 2.
            Assert.Equal("<r p=\"v\">2</r>", t.Transform("<a><b/><b/></a>"));
            Assert.Throws<Exception>(() => t.Transform("<a>"));
            Assert.ThrowsAny<Exception>(() => t.Load(Path.Combine(dir, "missing.xsl")));
            // A failed load leaves no stylesheet loaded, even though one had been loaded before.
            Assert.False(t.TemplateIsLoaded);
        }
    }
}
