/*
 * End-to-end and error-path tests of the exchange pipeline built from GXDE. The exporter loads the
 * TestData configuration and writes the roads dataset as XML. A stylesheet then moves every
 * element into the exchange namespace, and the importer writes that document into a new file
 * geodatabase, which is reopened and checked. The other two tests cover a missing or rootless
 * configuration, a transform before any export, an exchange document that fails validation, an
 * empty path, and workspace parameters of an unknown or shapefile type.
 */
using System;
using System.IO;
using Path = System.IO.Path;
using System.Linq;
using System.Xml;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.PRIREFEN.GISXDE;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Exporter;
using ESRI.PRIREFEN.GISXDE.Importer;
using ESRI.PRIREFEN.GISXDE.Workspace;
using Xunit;

namespace GISXDE.Tests
{
    public class GXDETests
    {
        /// <summary>
        /// The exchange namespace, put on by the test stylesheet and declared on the invalid
        /// document, so both documents reach the importer's checks.
        /// </summary>
        const string NS = "http://schemas.gisxde.example/GisXDE/9.3";

        /// <summary>
        /// Joins every message as 'Type: Message' on its own line and is used as the failure text
        /// of assertions, so a failed step shows what the component reported.
        /// </summary>
        static string Msgs(ESRI.PRIREFEN.GISXDE.Message.GDEMsgs m) { return string.Join("\n", m.Select(x => x.Type + ": " + x.Message)); }

        [Fact]
        public void ExportsTransformsAndImportsBack()
        {
            using (var d = new TestData())
            {
                GDEExporter exporter = new GXDE().newGDEExporter();
                exporter.LoadConfigurationPath(d.Config);
                // Export relies on a configuration that loaded without error; the rootless case in
                // the next test shows this flag staying false.
                Assert.True(exporter.IsIntialized, Msgs(exporter.Messages));
                string outFile = Path.Combine(d.Dir, "out.xml");
                Assert.True(exporter.Export(outFile), Msgs(exporter.Messages));

                var doc = new XmlDocument();
                doc.Load(outFile);
                XmlElement fc = (XmlElement)doc.SelectSingleNode("/GXDEDATA/FEATURECLASS");
                Assert.Equal("roads", fc.GetAttribute("Name"));
                Assert.Equal("esriGeometryPolyline", fc.GetAttribute("ShapeType"));
                // Records comes from the Count of the Records data source, and TestData adds two
                // roads.
                Assert.Equal("2", fc.GetAttribute("Records"));
                Assert.Equal(new[] { "Main", "Side" }, doc.SelectNodes("//RECORD/NAME").Cast<XmlNode>().Select(n => n.InnerText));
                // Point[2] is the second vertex of Main's line from (0,0) to (10,5), so its X is
                // 10.
                Assert.Equal("10", doc.SelectSingleNode("//RECORD[NAME='Main']/SHAPE/Point[2]/X").InnerText);

                // The exchange namespace is put on by a stylesheet, as the transform tool does before an import.
                string xsl = Path.Combine(d.Dir, "ns.xsl");
                // The template copies each element with its attributes under the same local name
                // in NS and recurses into children; text falls to the built-in template and is
                // copied as is.
                File.WriteAllText(xsl, "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" +
                    "<xsl:template match='*'><xsl:element name='{local-name()}' namespace='" + NS + "'><xsl:copy-of select='@*'/><xsl:apply-templates/></xsl:element></xsl:template></xsl:stylesheet>");
                string exchange = Path.Combine(d.Dir, "exchange.xml");
                // Transform works on the document kept from the last Export; called before any
                // export it throws, as the next test shows.
                exporter.Transform(xsl, exchange);
                Assert.Contains(NS, File.ReadAllText(exchange));

                GDEImporter importer = new GXDE().newGDEImporter();
                string target = Path.Combine(d.Dir, "target.gdb");
                // The target path does not exist yet, and the importer is expected to create the
                // file geodatabase there.
                Assert.True(importer.Import(exchange, WSConnectionParamsFactory.getGDBWorkspaceConnection(target)), Msgs(importer.Messages));
                Assert.Contains(importer.Messages, m => m.Message == "2 feature(s) has been imported to roads");

                var ws = (IFeatureWorkspace)new FileGDBWorkspaceFactoryClass().OpenFromFile(target, 0);
                IFeatureClass roads = ws.OpenFeatureClass("roads");
                Assert.Equal(esriGeometryType.esriGeometryPolyline, roads.ShapeType);
                IFeature f = roads.Search(null, false).NextFeature();
                Assert.Equal("Main", f[roads.FindField("NAME")]);
                // get_Point is zero-based, so index 1 is the same second vertex checked in the
                // export, with X = 10.
                Assert.Equal(10, ((IPointCollection)f.Shape).get_Point(1).X);
            }
        }

        [Fact]
        public void RefusesBadConfigurationAndTransformBeforeExport()
        {
            using (var d = new TestData())
            {
                GDEExporter exporter = new GXDE().newGDEExporter();
                // A missing configuration path throws rather than being reported through Messages.
                Assert.Equal("URI has not been found.", Assert.Throws<Exception>(() => exporter.LoadConfigurationPath(Path.Combine(d.Dir, "none.xml"))).Message);

                // Dropping the Name attribute from ROOT makes the configuration invalid; the load
                // then reports an error message instead of throwing and leaves the exporter
                // uninitialized.
                File.WriteAllText(d.Config, File.ReadAllText(d.Config).Replace("<ROOT Name='GXDEDATA'>", "<ROOT>"));
                exporter.LoadConfigurationPath(d.Config);
                Assert.False(exporter.IsIntialized);
                Assert.Contains(exporter.Messages, m => m.Type == GDEMessageType.Error && m.Message == "GXDE Configuration file is not valid");

                string xsl = Path.Combine(d.Dir, "t.xsl");
                File.WriteAllText(xsl, "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'/>");
                // No export has run on this exporter, so the transform has no serialized model to
                // read.
                Assert.Equal("Model had not been serialized yet", Assert.Throws<Exception>(() => exporter.Transform(xsl, Path.Combine(d.Dir, "o.xml"))).Message);
            }
        }

        /// <summary>
        /// Connection parameters that report the Unknown workspace type, used to reach the
        /// GDEWorkspace constructor's rejection of that type.
        /// </summary>
        class UnknownParams : WSConnectionParams
        {
            public Enumerations.WorkspaceType Type { get { return Enumerations.WorkspaceType.Unknown; } }
            public bool IsValid { get { return true; } }
            public string Location { get { return ""; } }
        }

        [Fact]
        public void RefusesInvalidExchangeDocumentAndUnknownWorkspace()
        {
            using (var d = new TestData())
            {
                string bad = Path.Combine(d.Dir, "bad.xml");
                // The FEATURECLASS element lacks its Name attribute, so the importer is expected
                // to give the general invalid-document message plus a schema error that mentions
                // Name.
                File.WriteAllText(bad, "<GXDEDATA xmlns='" + NS + "'><FEATURECLASS><RECORD/></FEATURECLASS></GXDEDATA>");
                GDEImporter importer = new GXDE().newGDEImporter();
                Assert.False(importer.Import(bad, WSConnectionParamsFactory.getGDBWorkspaceConnection(Path.Combine(d.Dir, "t.gdb"))));
                Assert.Contains(importer.Messages, m => m.Message == "Invalid internal GDE Xml");
                Assert.Contains(importer.Messages, m => m.Message.Contains("Name"));
                // An empty document path throws instead of returning false.
                Assert.Equal("Bad argument value", Assert.Throws<Exception>(() => importer.Import("", WSConnectionParamsFactory.getGDBWorkspaceConnection(d.Source))).Message);

                Assert.Equal("Unknown Workspace Type", Assert.Throws<ApplicationException>(() => new GDEWorkspace(new UnknownParams(), "w")).Message);
                // Shapefile parameters reach the workspace factory, which returns no wrapper for
                // them (see WSFactoryTests), so construction throws.
                Assert.Equal("Unable to create a Workspace", Assert.Throws<Exception>(() => new GDEWorkspace(WSConnectionParamsFactory.getShapfileConnection(d.Dir), "w")).Message);
            }
        }
    }
}
