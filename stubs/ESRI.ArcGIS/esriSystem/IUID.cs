// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IUID.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IUID
    {
        object Value { get; set; }
        int SubType { get; set; }
        void Generate();
    }
}
