// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGpEnumList: a list of names, read one at a time.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGpEnumList
    {
        string Next();
        void Reset();
    }
}
