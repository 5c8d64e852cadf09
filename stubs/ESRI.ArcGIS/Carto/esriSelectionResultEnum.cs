// Stand-in for the host's ESRI.ArcGIS.Carto.esriSelectionResultEnum: how a new selection combines with the old one.
namespace ESRI.ArcGIS.Carto
{
    public enum esriSelectionResultEnum
    {
        esriSelectionResultNew = 0,
        esriSelectionResultAdd = 1,
        esriSelectionResultSubtract = 2,
        esriSelectionResultAnd = 3,
        esriSelectionResultXOR = 4
    }
}
