// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IEnumName.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IEnumName
    {
        IName Next();
        void Reset();
    }
}
