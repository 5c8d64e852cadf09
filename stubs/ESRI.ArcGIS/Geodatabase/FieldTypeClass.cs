// Stand-in for the host's ESRI.ArcGIS.Geodatabase.FieldTypeClass: the field data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldTypeClass : IGPDataType
    {
        public virtual string Name { get { return "FieldType"; } }
        public virtual string DisplayName { get { return "Field"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
