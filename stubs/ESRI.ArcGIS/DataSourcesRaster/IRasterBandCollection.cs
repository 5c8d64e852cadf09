// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterBandCollection
    {
        int Count { get; }
        IRasterBand Item(int index);
        IRasterBand get_Item(int index);
    }
}
