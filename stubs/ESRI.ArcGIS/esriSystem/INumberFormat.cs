// Stand-in for the host's type ESRI.ArcGIS.esriSystem.INumberFormat.
namespace ESRI.ArcGIS.esriSystem
{
    public interface INumberFormat
    {
        string ValueToString(double value);
    }
}
