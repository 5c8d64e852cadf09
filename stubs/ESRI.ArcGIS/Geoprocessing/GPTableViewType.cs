// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPTableViewType: the table view data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPTableViewType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
        public virtual string Name { get { return "GPTableViewType"; } }
        public virtual string DisplayName { get { return "Table View"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPTableView(); v.SetAsText(text); return v; }
    }
}
