using System;
using System.Reflection;
using System.Xml;
using ESRI.PRIREFEN.GISXDE.Workspace;
using Xunit;

namespace GISXDE.Tests
{
    public class CoverageWorkspaceConfigTests
    {
        // The configuration's workspace element is read by GDEWorkspace's node constructor (internal, called by
        // GDEModel.BuildWorkspaces, whose caller reports any failure as "Specified workspace does not exist").
        static Exception FromNode(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            var ctor = typeof(GDEWorkspace).GetConstructor(BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(XmlNode) }, null);
            Exception e = Record.Exception(() => ctor.Invoke(new object[] { doc.DocumentElement }));
            return e is TargetInvocationException ? e.InnerException : e;
        }

        [Fact]
        public void CoverageWorkspaceElementReadsItsPathAttribute()
        {
            using (var d = new TestData())
            {
                // The path reaches the coverage connection; the workspace factory then has no coverage case, as for
                // shapefile workspaces.
                Assert.Equal("Unable to create a Workspace", FromNode("<COVERAGE_WORKSPACE Shapefile_Path='" + d.Dir + "'/>").Message);
            }
        }
    }
}
