// Stand-in for the host's ESRI.ArcGIS.Carto.ILayer.
namespace ESRI.ArcGIS.Carto
{
    public interface ILayer
    {
        string Name { get; set; }
        bool Valid { get; }
        bool Visible { get; set; }
    }
}
