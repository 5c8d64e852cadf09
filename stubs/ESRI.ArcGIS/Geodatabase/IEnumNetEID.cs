// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumNetEID.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumNetEID
    {
        int Count { get; }
        int Next();
        void Reset();
        INetwork Network { get; }
    }
}
