// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IXMLFlags.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IXMLFlags
    {
        void SetFlag(string flag, bool value);
        bool GetFlag(string flag);
    }
}
