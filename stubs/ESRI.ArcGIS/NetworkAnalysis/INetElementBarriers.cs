// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetElementBarriers.
using System;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetElementBarriers
    {
    }
}
