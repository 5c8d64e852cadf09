// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterWorkspace2 : IRasterWorkspace
    {
        ESRI.ArcGIS.Geodatabase.IRasterDataset CreateRasterDataset(string name, string format, IPoint origin, int columnCount, int rowCount, double cellsizeX, double cellsizeY, int numBands, ESRI.ArcGIS.Geodatabase.rstPixelType pixelType, ISpatialReference spatialReference, bool permanent);
    }
}
