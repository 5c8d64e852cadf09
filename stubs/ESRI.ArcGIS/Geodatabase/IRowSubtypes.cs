// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRowSubtypes.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRowSubtypes
    {
        int SubtypeCode { get; set; }
        void InitDefaultValues();
    }
}
