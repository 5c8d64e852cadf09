// Stand-in for the host's ESRI.ArcGIS.Carto.IEnumLayer.
namespace ESRI.ArcGIS.Carto
{
    public interface IEnumLayer
    {
        ILayer Next();
        void Reset();
    }
}
