// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureCursor.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureCursor
    {
        IFields Fields { get; }
        int FindField(string name);
        IFeature NextFeature();
        object InsertFeature(IFeatureBuffer buffer);
        void UpdateFeature(IFeature feature);
        void DeleteFeature();
        void Flush();
    }
}
