/*
 * Checks that an exporter reused for a second configuration reads data through the workspace that
 * configuration names. It first exports the standard test configuration. It then loads a new one
 * whose root is NAMES and whose ROADS element draws from a workspace called Roads, which points at
 * the same source geodatabase. Both road names are expected under /NAMES/ROADS/ROAD.
 */
using System.IO;
using Path = System.IO.Path;
using System.Linq;
using System.Xml;
using ESRI.PRIREFEN.GISXDE;
using ESRI.PRIREFEN.GISXDE.Exporter;
using Xunit;

namespace GISXDE.Tests
{
    public class ExporterReloadTests
    {
        [Fact]
        public void ConfigurationLoadedAfterAnExportIsFilledFromItsOwnWorkspace()
        {
            using (var d = new TestData())
            {
                GDEExporter exporter = new GXDE().newGDEExporter();
                exporter.LoadConfigurationPath(d.Config);
                Assert.True(exporter.Export(Path.Combine(d.Dir, "first.xml")));

                string names = Path.Combine(d.Dir, "names.xml");
                File.WriteAllText(names,
                    "<ROOT Name='NAMES'><WORKSPACE Name='Roads'><GEODATABASE Database_Location='" + d.Source + "'/></WORKSPACE>" +
                    "<ELEMENT Name='ROADS' DataLocation='Roads' DatasetName='roads'><ELEMENT Name='ROAD'>" +
                    "<ELEMENT Name='NAME' Origin='Data' DataSource='Value' DataProperty='Value' Identity='FieldName' IdentityValue='NAME'/>" +
                    "</ELEMENT></ELEMENT></ROOT>");
                // Loading replaces the first configuration on the same exporter, so the second
                // export has to resolve DataLocation 'Roads' from this file.
                exporter.LoadConfigurationPath(names);
                string outFile = Path.Combine(d.Dir, "second.xml");
                Assert.True(exporter.Export(outFile));

                var doc = new XmlDocument();
                doc.Load(outFile);
                Assert.Equal(new[] { "Main", "Side" }, doc.SelectNodes("/NAMES/ROADS/ROAD/NAME").Cast<XmlNode>().Select(n => n.InnerText));
            }
        }
    }
}
