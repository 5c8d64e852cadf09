// Stand-in for the host's type ESRI.ArcGIS.CartoUI.GraduatedColorPropertyPageClass: names its class ID.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.CartoUI
{
    [System.Runtime.InteropServices.ProgId("esriCartoUI.GraduatedColorPropertyPage")]
    public class GraduatedColorPropertyPageClass : IRendererPropertyPage
    {
        public UID ClassID { get { return new UID { Value = "esriCartoUI.GraduatedColorPropertyPage" }; } }
    }
}
