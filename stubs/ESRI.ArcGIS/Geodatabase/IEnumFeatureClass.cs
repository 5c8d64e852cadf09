// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumFeatureClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumFeatureClass
    {
        IFeatureClass Next();
        void Reset();
    }
}
