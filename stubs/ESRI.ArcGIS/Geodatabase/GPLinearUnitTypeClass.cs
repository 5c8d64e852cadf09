// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitTypeClass: the linear unit data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPLinearUnitType"; } }
        public virtual string DisplayName { get { return "Linear Unit"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPLinearUnitClass(); v.SetAsText(text); return v; }
    }
}
