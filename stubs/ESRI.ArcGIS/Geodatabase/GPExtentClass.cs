// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtentClass: an extent value.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtentClass : IGPExtent
    {
        private ESRI.ArcGIS.Geometry.IEnvelope _extent;
        public ESRI.ArcGIS.Geometry.IEnvelope GetExtent(ref int pointCount) { pointCount = _extent == null ? 0 : 4; return _extent; }
        /// <summary>
        /// The extent type and snap raster are ignored in this stub, and the envelope is kept as
        /// given, unlike ArcObjects, where the extent type and the snap raster can change the
        /// resulting extent.
        /// </summary>
        public void SetExtent(esriGPExtentEnum extentType, ESRI.ArcGIS.Geometry.IEnvelope extent, object snapRaster) { _extent = extent; _text = extent == null ? null : string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", extent.XMin, extent.YMin, extent.XMax, extent.YMax); }
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPExtentTypeClass(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        public virtual string GetAsText() { return _text ?? ""; }
        /// <summary>
        /// Only the text is kept here, so GetExtent still returns the envelope last given to
        /// SetExtent, unlike ArcObjects, which reads the extent from the text.
        /// </summary>
        public virtual IGPMessage SetAsText(string text) { _text = text; return new GPMessage(); }
    }
}
