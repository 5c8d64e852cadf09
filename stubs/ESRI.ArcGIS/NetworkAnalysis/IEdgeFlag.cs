// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag.
using System;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface IEdgeFlag : INetFlag
    {
    }
}
