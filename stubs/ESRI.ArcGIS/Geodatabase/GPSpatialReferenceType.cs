// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPSpatialReferenceType: the spatial reference data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPSpatialReferenceType : IGPDataType
    {
        public virtual string Name { get { return "GPSpatialReferenceType"; } }
        public virtual string DisplayName { get { return "Spatial Reference"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPSpatialReference(); v.SetAsText(text); return v; }
    }
}
