// Stand-in for the host's ESRI.ArcGIS.esriSystem.IStepProgressor: a progress bar driven by steps.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IStepProgressor : IProgressor
    {
        int MinRange { get; set; }
        int MaxRange { get; set; }
        int StepValue { get; set; }
        int Position { get; set; }
        string Message { get; set; }
        int Step();
        void Show();
        void Hide();
    }
}
