// Stand-in for the host's type ESRI.ArcGIS.Display.ISimpleLineDecorationElement: markers placed along a line.
namespace ESRI.ArcGIS.Display
{
    public interface ISimpleLineDecorationElement
    {
        bool Rotate { get; set; }
        bool PositionAsRatio { get; set; }
        IMarkerSymbol MarkerSymbol { get; set; }
        void AddPosition(double position);
        int PositionCount { get; }
    }
}
