// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.RangeDomain.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A domain of values between a minimum and a maximum.</summary>
    [ProgId("esriGeodatabase.RangeDomain")]
    public class RangeDomain : DomainBase, IRangeDomain
    {
        public override esriDomainType Type { get { return esriDomainType.esriDTRange; } }
        public object MinValue { get; set; }
        public object MaxValue { get; set; }
    }
}
