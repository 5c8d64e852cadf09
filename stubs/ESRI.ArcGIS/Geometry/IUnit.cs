// Stand-in for the host's type ESRI.ArcGIS.Geometry.IUnit.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IUnit
    {
        string Name { get; }
        int FactoryCode { get; }
    }
}
