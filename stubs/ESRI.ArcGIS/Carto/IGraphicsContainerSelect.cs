// Stand-in for the host's ESRI.ArcGIS.Carto.IGraphicsContainerSelect: the selected elements of a graphics container.
namespace ESRI.ArcGIS.Carto
{
    public interface IGraphicsContainerSelect
    {
        void SelectElement(IElement element);
        IEnumElement SelectedElements { get; }
    }
}
