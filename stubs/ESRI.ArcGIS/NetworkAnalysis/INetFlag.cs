// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetFlag.
using System;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetFlag
    {
        int UserClassID { get; set; }
        int UserID { get; set; }
        int UserSubID { get; set; }
        string Label { get; set; }
    }
}
