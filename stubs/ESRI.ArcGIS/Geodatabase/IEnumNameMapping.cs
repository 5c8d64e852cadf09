// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumNameMapping.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumNameMapping
    {
        INameMapping Next();
        void Reset();
    }
}
