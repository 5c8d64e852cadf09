// Stand-in for the host's ESRI.ArcGIS.Carto.ITextElement: an element showing a text.
namespace ESRI.ArcGIS.Carto
{
    public interface ITextElement
    {
        string Text { get; set; }
    }
}
