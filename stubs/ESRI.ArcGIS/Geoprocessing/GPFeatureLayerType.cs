// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType: the feature layer data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayerType : ESRI.ArcGIS.Geodatabase.IGPDataType, IGPFeatureLayerType
    {
        public virtual string Name { get { return "GPFeatureLayerType"; } }
        public virtual string DisplayName { get { return "Feature Layer"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPFeatureLayer(); v.SetAsText(text); return v; }
    }
}
