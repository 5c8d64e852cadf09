// Stand-in for the host's type ESRI.ArcGIS.Carto.IIdentify.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    public interface IIdentify
    {
        /// <summary>What the layer holds at the location (for a raster, IRasterIdentifyObj items); null where nothing.</summary>
        IArray Identify(IGeometry geometry);
    }
}
