// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumDatasetName.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumDatasetName
    {
        IDatasetName Next();
        void Reset();
    }
}
