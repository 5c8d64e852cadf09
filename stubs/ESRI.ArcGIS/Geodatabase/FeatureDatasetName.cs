// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureDatasetName.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The name of a feature dataset.</summary>
    [ProgId("esriGeodatabase.FeatureDatasetName")]
    public class FeatureDatasetName : DatasetName
    {
        public FeatureDatasetName() { Type = esriDatasetType.esriDTFeatureDataset; }
    }
}
