// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBooleanTypeClass: the boolean data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBooleanTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPBooleanType"; } }
        public virtual string DisplayName { get { return "Boolean"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPBoolean(); v.SetAsText(text); return v; }
    }
}
