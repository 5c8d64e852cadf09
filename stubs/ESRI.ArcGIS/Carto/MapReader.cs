// Stand-in for the host's ESRI.ArcGIS.Carto.MapReader: opens a map document or template file read-only.
// The host's document format can't be read here: an existing file opens as a blank page with one empty map.
using System.IO;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.MapReader")]
    public class MapReader
    {
        private IMap map;
        public IPageLayout PageLayout { get; private set; }
        public int MapCount { get { return map == null ? 0 : 1; } }
        public IMap Map(int index) { if (index != 0 || map == null) throw new System.ArgumentOutOfRangeException("index"); return map; }

        public void Open(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("Cannot open the document", filename);
            map = new Map();
            var layout = new PageLayout();
            layout.FocusMap = map;
            PageLayout = layout;
        }

        public void Close() { map = null; PageLayout = null; }
    }
}
