// Stand-in for the host's ESRI.ArcGIS.esriSystem.ITrackCancel: a long job asks it whether to go on.
namespace ESRI.ArcGIS.esriSystem
{
    public interface ITrackCancel
    {
        bool Continue();
        void Cancel();
        void Reset();
    }
}
