// Stand-in for the host's type ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesFile
{
    public class ShapefileWorkspaceFactoryClass : ShapefileWorkspaceFactory { }
}
