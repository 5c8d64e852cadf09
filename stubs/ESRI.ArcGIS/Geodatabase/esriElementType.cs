// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriElementType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriElementType
    {
        esriETNone = 0,
        esriETJunction = 1,
        esriETEdge = 2
    }
}
