// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IName.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IName
    {
        string NameString { get; set; }
        object Open();
    }
}
