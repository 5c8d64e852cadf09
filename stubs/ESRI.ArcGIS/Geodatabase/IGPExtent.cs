// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPExtent: an extent value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPExtent : IGPValue
    {
        ESRI.ArcGIS.Geometry.IEnvelope GetExtent(ref int pointCount);
        void SetExtent(esriGPExtentEnum extentType, ESRI.ArcGIS.Geometry.IEnvelope extent, object snapRaster);
    }
}
