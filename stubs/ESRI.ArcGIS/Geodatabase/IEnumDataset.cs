// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumDataset.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumDataset
    {
        IDataset Next();
        void Reset();
    }
}
