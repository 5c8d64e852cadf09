// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumSubtype.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumSubtype
    {
        string Next(out int subtypeCode);
        void Reset();
    }
}
