// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayer: a feature layer value: its catalog path as text.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayer : IGPFeatureLayer
    {
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPFeatureLayerType(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        public virtual string GetAsText() { return _text ?? ""; }
        public virtual IGPMessage SetAsText(string text) { _text = text; return new GPMessage(); }
    }
}
