// Stand-in for the host's ESRI.ArcGIS.Carto.IRasterStretch: a raster renderer's stretch settings.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterStretch
    {
        esriRasterStretchTypesEnum StretchType { get; set; }
        double StandardDeviationsParam { get; set; }
    }
}
