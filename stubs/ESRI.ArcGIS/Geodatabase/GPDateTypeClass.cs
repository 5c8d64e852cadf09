// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDateTypeClass: the date data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDateTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPDateType"; } }
        public virtual string DisplayName { get { return "Date"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPDateClass(); v.SetAsText(text); return v; }
    }
}
