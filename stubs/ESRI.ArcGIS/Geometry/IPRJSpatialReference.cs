// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPRJSpatialReference.
namespace ESRI.ArcGIS.Geometry
{
    public interface IPRJSpatialReference
    {
        int PRJSpatialReferenceSize { get; }
        void ExportSpatialReferenceToPRJ(ref string buffer, ref int bytesWritten);
    }
}
