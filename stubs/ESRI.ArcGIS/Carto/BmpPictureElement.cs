// Stand-in for the host's ESRI.ArcGIS.Carto.BmpPictureElement: a named graphic element holding a loaded picture (nothing is drawn).
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.BmpPictureElement")]
    public class BmpPictureElement : IElement, IElementProperties, IOlePictureElement
    {
        public IGeometry Geometry { get; set; }
        public void QueryBounds(ESRI.ArcGIS.Display.IDisplay Display, IEnvelope Bounds) { if (Geometry != null && Bounds != null) Geometry.QueryEnvelope(Bounds); }
        public void Draw(ESRI.ArcGIS.Display.IDisplay Display, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel) { }
        public string Name { get; set; } = "";
        /// <summary>The picture given to ImportPicture.</summary>
        public object Picture { get; private set; }
        public void ImportPicture(object picture) { Picture = picture; }
    }
}
