// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Tin: the stand-in reads no TIN, so Init refuses every path.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    [ProgId("esriGeoDatabase.Tin")]
    public class Tin : ITinAdvanced, ITinEdit
    {
        public void Init(string path) { throw new COMException("The TIN " + path + " cannot be opened here."); }
    }
}
