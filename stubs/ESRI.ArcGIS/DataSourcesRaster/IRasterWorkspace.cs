// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterWorkspace
    {
        ESRI.ArcGIS.Geodatabase.IRasterDataset OpenRasterDataset(string name);
    }
}
