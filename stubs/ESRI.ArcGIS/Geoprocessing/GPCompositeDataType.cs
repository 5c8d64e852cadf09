// Stand-in for the host's GPCompositeDataType: keeps its member types; a value is made by the first of them.
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPCompositeDataType : IGPCompositeDataType
    {
        public readonly List<IGPDataType> Types = new List<IGPDataType>();
        public void AddDataType(IGPDataType dataType) { Types.Add(dataType); }
        public string Name { get { return "GPCompositeDataType"; } }
        public string DisplayName { get { return "Composite"; } }
        public IGPValue CreateValue(string text)
        {
            if (Types.Count > 0 && Types[0] != null) return Types[0].CreateValue(text);
            var s = new GPString(); s.SetAsText(text); return s;
        }
    }
}
