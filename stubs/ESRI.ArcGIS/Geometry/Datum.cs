// Stand-in for the host's type ESRI.ArcGIS.Geometry.Datum.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A datum: its name and code.</summary>
    public class Datum : IDatum
    {
        public string Name { get; set; } = "";
        public int FactoryCode { get; set; }
    }
}
