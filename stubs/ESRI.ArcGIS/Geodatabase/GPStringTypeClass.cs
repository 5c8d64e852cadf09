// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPStringTypeClass: the string data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPStringTypeClass : IGPDataType
    {
        public virtual string Name { get { return "GPStringType"; } }
        public virtual string DisplayName { get { return "String"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
