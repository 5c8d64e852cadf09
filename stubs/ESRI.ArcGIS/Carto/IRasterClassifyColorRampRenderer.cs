// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterClassifyColorRampRenderer.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterClassifyColorRampRenderer
    {
        int ClassCount { get; set; }
    }
}
