// Stand-in for the host's type ESRI.ArcGIS.Geometry.IDatum.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IDatum
    {
        string Name { get; }
        int FactoryCode { get; }
        ISpheroid Spheroid { get; }
    }
}
