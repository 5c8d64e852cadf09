// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag.
using System;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface IJunctionFlag : INetFlag
    {
    }
}
