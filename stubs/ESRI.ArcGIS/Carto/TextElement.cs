// Stand-in for the host's ESRI.ArcGIS.Carto.TextElement: a named graphic element holding a text (nothing is drawn).
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.TextElement")]
    public class TextElement : IElement, IElementProperties, ITextElement
    {
        public IGeometry Geometry { get; set; }
        public void QueryBounds(ESRI.ArcGIS.Display.IDisplay Display, IEnvelope Bounds) { if (Geometry != null && Bounds != null) Geometry.QueryEnvelope(Bounds); }
        public void Draw(ESRI.ArcGIS.Display.IDisplay Display, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel) { }
        public string Name { get; set; } = "";
        public string Text { get; set; } = "";
    }
}
