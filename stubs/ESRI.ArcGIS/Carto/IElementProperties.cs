// Stand-in for the host's ESRI.ArcGIS.Carto.IElementProperties: an element's name.
namespace ESRI.ArcGIS.Carto
{
    public interface IElementProperties
    {
        string Name { get; set; }
    }
}
