// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumIDs.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumIDs
    {
        int Next();
        void Reset();
    }
}
