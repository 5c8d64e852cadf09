// Stand-in for the host's ESRI.ArcGIS.esriSystem.LatLonFormat: splits decimal degrees into degrees, minutes and seconds
// (the sign stays on the degrees).
namespace ESRI.ArcGIS.esriSystem
{
    [System.Runtime.InteropServices.ProgId("esriSystem.LatLonFormat")]
    public class LatLonFormat : ILatLonFormat
    {
        public void GetDMS(double dValue, ref int Degrees, ref int Minutes, ref double Seconds)
        {
            double a = System.Math.Abs(dValue);
            int d = (int)System.Math.Floor(a);
            double m = (a - d) * 60.0;
            Minutes = (int)System.Math.Floor(m);
            Seconds = (m - Minutes) * 60.0;
            Degrees = dValue < 0 ? -d : d;
        }
    }
}
