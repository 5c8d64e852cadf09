// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceInfo.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReferenceInfo
    {
        string Name { get; }
        string Alias { get; }
        string Abbreviation { get; }
        int FactoryCode { get; }
    }
}
