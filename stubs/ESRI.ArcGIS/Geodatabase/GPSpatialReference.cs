// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPSpatialReference: a spatial reference value.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPSpatialReference : IGPSpatialReference
    {
        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPSpatialReferenceType(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        public virtual string GetAsText() { return _text ?? ""; }
        /// <summary>
        /// Only the text is kept; SpatialReference stays unset, unlike the library, which builds it
        /// from the text.
        /// </summary>
        public virtual IGPMessage SetAsText(string text) { _text = text; return new GPMessage(); }
    }
}
