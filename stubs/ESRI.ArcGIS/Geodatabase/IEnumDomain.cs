// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumDomain.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumDomain
    {
        IDomain Next();
        void Reset();
    }
}
