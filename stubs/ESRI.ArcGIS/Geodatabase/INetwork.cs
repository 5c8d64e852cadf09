// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetwork.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetwork
    {
    }
}
