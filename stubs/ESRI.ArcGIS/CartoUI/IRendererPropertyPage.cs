// Stand-in for the host's type ESRI.ArcGIS.CartoUI.IRendererPropertyPage.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.CartoUI
{
    public interface IRendererPropertyPage
    {
        UID ClassID { get; }
    }
}
