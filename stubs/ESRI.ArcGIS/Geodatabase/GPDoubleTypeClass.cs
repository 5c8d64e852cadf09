// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDoubleTypeClass: the double data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDoubleTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPDoubleType"; } }
        public virtual string DisplayName { get { return "Double"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPDoubleClass(); v.SetAsText(text); return v; }
    }
}
