/*
 * Checks WSFactory with file geodatabase parameters, where Create makes the geodatabase folder and
 * returns a wrapper and CreateWorkspace opens a workspace at the same full path. It also checks
 * shapefile parameters, where both calls return null. Each instance uses its own GUID-named temp
 * folder, deleted on Dispose if it was made.
 */
using System;
using System.IO;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;
using Xunit;

namespace GISXDE.ArcGISCommun.Tests
{
    public class WSFactoryTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "wsf" + Guid.NewGuid().ToString("N"));
        public void Dispose() { if (Directory.Exists(dir)) Directory.Delete(dir, true); }

        [Fact]
        public void CreatesAndOpensGeodatabaseWorkspaces()
        {
            Directory.CreateDirectory(dir);
            string gdb = Path.Combine(dir, "a.gdb");
            WSConnectionParams p = WSConnectionParamsFactory.getGDBWorkspaceConnection(gdb);
            Assert.NotNull(WSFactory.Create(p).IWorkspace);
            Assert.True(Directory.Exists(gdb));
            // Both sides go through GetFullPath so that paths written in different forms compare
            // equal.
            Assert.Equal(Path.GetFullPath(gdb), Path.GetFullPath(WSFactory.CreateWorkspace(p).IWorkspace.PathName));

            // Only file geodatabases are created, and shapefile folders have no workspace wrapper.
            WSConnectionParams shp = WSConnectionParamsFactory.getShapfileConnection(dir);
            Assert.Null(WSFactory.Create(shp));
            Assert.Null(WSFactory.CreateWorkspace(shp));
        }
    }
}
