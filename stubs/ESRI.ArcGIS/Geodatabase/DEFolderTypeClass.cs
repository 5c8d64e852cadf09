// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFolderTypeClass: the folder data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class DEFolderTypeClass : IGPDataType
    {
        public virtual string Name { get { return "DEFolderType"; } }
        public virtual string DisplayName { get { return "Folder"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
