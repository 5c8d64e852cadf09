// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IAnimationProgressor: the status bar's animation.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IAnimationProgressor
    {
        esriAnimations Animation { get; set; }
        void Show();
        void Hide();
        void Play(int delay, int minimum, int maximum);
        void Stop();
    }
}
