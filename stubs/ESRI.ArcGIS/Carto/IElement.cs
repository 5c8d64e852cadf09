// Stand-in for the host's ESRI.ArcGIS.Carto.IElement: a graphic element (text, picture...) with its geometry.
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    public interface IElement
    {
        IGeometry Geometry { get; set; }
        /// <summary>Puts the bounds of the element's geometry into Bounds.</summary>
        void QueryBounds(ESRI.ArcGIS.Display.IDisplay Display, IEnvelope Bounds);
        /// <summary>Draws the element (nothing is drawn here).</summary>
        void Draw(ESRI.ArcGIS.Display.IDisplay Display, ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel);
    }
}
