// Stand-in for the host's ESRI.ArcGIS.Geodatabase.esriGPExtentEnum: the named extents of an extent parameter.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriGPExtentEnum
    {
        esriGPExtentNull = 0,
        esriGPExtentDefault = 1,
        esriGPExtentValue = 2,
        esriGPExtentMaxOf = 3,
        esriGPExtentMinOf = 4,
        esriGPExtentDisplay = 5
    }
}
