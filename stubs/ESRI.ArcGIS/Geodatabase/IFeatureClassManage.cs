// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureClassManage.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureClassManage
    {
        void UpdateExtent();
    }
}
