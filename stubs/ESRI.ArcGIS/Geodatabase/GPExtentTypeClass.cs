// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtentTypeClass: the extent data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtentTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPExtentType"; } }
        public virtual string DisplayName { get { return "Extent"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPExtentClass(); v.SetAsText(text); return v; }
    }
}
