// Stand-in for the host's ESRI.ArcGIS.Carto.esriRasterStretchTypesEnum: the stretch kinds of a raster renderer.
namespace ESRI.ArcGIS.Carto
{
    public enum esriRasterStretchTypesEnum
    {
        esriRasterStretch_NONE = 0,
        esriRasterStretch_DefaultFromSource = 1,
        esriRasterStretch_Custom = 2,
        esriRasterStretch_StandardDeviations = 3,
        esriRasterStretch_HistogramEqualize = 4,
        esriRasterStretch_MinimumMaximum = 5,
        esriRasterStretch_HistogramSpecification = 6,
        esriRasterStretch_PercentMinimumMaximum = 7
    }
}
