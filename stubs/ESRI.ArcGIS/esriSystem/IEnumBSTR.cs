// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IEnumBSTR.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IEnumBSTR
    {
        string Next();
    }
}
