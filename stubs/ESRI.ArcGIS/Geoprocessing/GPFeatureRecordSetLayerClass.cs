// Stand-in for the host's GPFeatureRecordSetLayerClass: a feature set value; its text is the path of the features.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureRecordSetLayerClass : GPRecordSetClass, IGPFeatureRecordSetLayer
    {
        public override ESRI.ArcGIS.Geodatabase.IGPDataType DataType { get { return new GPFeatureRecordSetLayerType(); } }
    }
}
