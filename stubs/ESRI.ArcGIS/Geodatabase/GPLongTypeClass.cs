// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLongTypeClass: the integer data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLongTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPLongType"; } }
        public virtual string DisplayName { get { return "Long"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPLongClass(); v.SetAsText(text); return v; }
    }
}
