// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumIndex.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumIndex
    {
        IIndex Next();
        void Reset();
    }
}
