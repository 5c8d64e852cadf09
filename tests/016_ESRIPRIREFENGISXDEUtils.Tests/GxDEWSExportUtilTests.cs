/*
 * Checks PrepareGxdeWorkspaces on the export workspaces of a loaded exporter. After it runs, the
 * one workspace has an XPath document and a file that contains the roads dataset, and the export
 * that follows writes the road names. A second call keeps the same file location, and a null list
 * is accepted without throwing.
 */
using System.IO;
using System.Linq;
using ESRI.PRIREFEN.GISXDE;
using ESRI.PRIREFEN.GISXDE.Exporter;
using ESRI.PRIREFEN.GISXDE.Utils;
using ESRI.PRIREFEN.GISXDE.Workspace;
using GISXDE.Tests;
using Xunit;
using Path = System.IO.Path;

namespace GISXDE.Utils.Tests
{
    public class GxDEWSExportUtilTests
    {
        [Fact]
        public void PreparesWorkspaceDocumentsForTheExport()
        {
            using (var d = new TestData())
            {
                GDEExporter exporter = new GXDE().newGDEExporter();
                exporter.LoadConfigurationPath(d.Config);
                // GDEWSExports is filled by the configuration load above, so preparation has to
                // come after it.
                GxDEWSExportUtil.PrepareGxdeWorkspaces(exporter.GDEWSExports);

                GDEWorkspaceExport export = exporter.GDEWSExports.Single();
                Assert.NotNull(export.XPathDocument);
                Assert.Contains("<DatasetName>roads</DatasetName>", File.ReadAllText(export.FileLocation));
                string outFile = Path.Combine(d.Dir, "out.xml");
                Assert.True(exporter.Export(outFile));
                Assert.Contains("<NAME>Side</NAME>", File.ReadAllText(outFile));

                // A workspace that already has its document keeps it.
                string before = export.FileLocation;
                GxDEWSExportUtil.PrepareGxdeWorkspaces(exporter.GDEWSExports);
                Assert.Equal(before, export.FileLocation);
                GxDEWSExportUtil.PrepareGxdeWorkspaces(null);
            }
        }
    }
}
