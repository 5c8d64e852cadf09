// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureBuffer.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureBuffer : IRowBuffer
    {
        IGeometry Shape { get; set; }
    }
}
