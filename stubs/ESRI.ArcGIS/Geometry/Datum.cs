// Stand-in for the host's type ESRI.ArcGIS.Geometry.Datum.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A datum: its name, code and spheroid.</summary>
    public class Datum : IDatum
    {
        public string Name { get; set; } = "";
        public int FactoryCode { get; set; }
        public ISpheroid Spheroid { get; set; } = new Spheroid();
    }
}
