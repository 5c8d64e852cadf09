// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFunctionName: the name object of a function (declared by callers, no member used).
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFunctionName
    {
    }
}
