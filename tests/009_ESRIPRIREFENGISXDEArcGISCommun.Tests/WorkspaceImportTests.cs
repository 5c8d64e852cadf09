/*
 * Checks that one workspace wrapper can run ImportXml twice, each time adding a new table.
 * WriteDocument writes an ArcGIS 9.3 workspace document under the given table name. The document
 * defines a single table with one string NAME field of length 10 and holds one record with the
 * value x, so the two imports differ only in the name. The test then counts one row in each table
 * through the wrapper's workspace.
 */
using System;
using System.IO;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;
using Xunit;

// The stand-in makes Marshal.ReleaseComObject accept its plain objects when its assembly loads; two test classes
// that start at once can call WSFactory.Create before that is done, so this project's classes run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GISXDE.ArcGISCommun.Tests
{
    public class WorkspaceImportTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "wsi" + Guid.NewGuid().ToString("N"));
        public void Dispose() { if (Directory.Exists(dir)) Directory.Delete(dir, true); }

        string WriteDocument(string table)
        {
            string fields = "<Fields><FieldArray><Field><Name>NAME</Name><Type>esriFieldTypeString</Type><Length>10</Length></Field></FieldArray></Fields>";
            string file = Path.Combine(dir, table + ".xml");
            // The same Fields block appears in the definition and in the data, so the record's
            // single Value lines up with the NAME field.
            File.WriteAllText(file, "<esri:Workspace xmlns:esri='http://www.esri.com/schemas/ArcGIS/9.3'>" +
                "<WorkspaceDefinition><DatasetDefinitions><DataElement><Name>" + table + "</Name>" + fields + "</DataElement></DatasetDefinitions></WorkspaceDefinition>" +
                "<WorkspaceData><DatasetData><DatasetName>" + table + "</DatasetName><Data>" + fields +
                "<Records><Record><Values><Value>x</Value></Values></Record></Records></Data></DatasetData></WorkspaceData></esri:Workspace>");
            return file;
        }

        [Fact]
        public void ImportsTwiceIntoTheSameWorkspace()
        {
            Directory.CreateDirectory(dir);
            Workspace ws = WSFactory.Create(WSConnectionParamsFactory.getGDBWorkspaceConnection(Path.Combine(dir, "t.gdb")));
            // The first import must leave the workspace usable for the second, which targets a
            // different table in it.
            ws.ImportXml(WriteDocument("first"));
            ws.ImportXml(WriteDocument("second"));

            var fws = (ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)ws.IWorkspace;
            Assert.Equal(1, fws.OpenTable("first").RowCount(null));
            Assert.Equal(1, fws.OpenTable("second").RowCount(null));
        }
    }
}
