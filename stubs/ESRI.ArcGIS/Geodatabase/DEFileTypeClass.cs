// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFileTypeClass: the file data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFileTypeClass : IGPDataType
    {
        public virtual string Name { get { return "DEFileType"; } }
        public virtual string DisplayName { get { return "File"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
