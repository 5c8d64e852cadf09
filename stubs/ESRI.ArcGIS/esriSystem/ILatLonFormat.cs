// Stand-in for the host's ESRI.ArcGIS.esriSystem.ILatLonFormat: splits decimal degrees into degrees, minutes and seconds.
namespace ESRI.ArcGIS.esriSystem
{
    public interface ILatLonFormat
    {
        void GetDMS(double dValue, ref int Degrees, ref int Minutes, ref double Seconds);
    }
}
