// Stand-in for the host's type ESRI.ArcGIS.Carto.IFrameElement.
namespace ESRI.ArcGIS.Carto
{
    public interface IFrameElement
    {
    }
}
