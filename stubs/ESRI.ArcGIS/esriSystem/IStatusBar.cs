// Stand-in for the host's ESRI.ArcGIS.esriSystem.IStatusBar (the host declares it in esriSystem; 11 callers name it so): pane messages and a progress bar.
using System.Runtime.CompilerServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IStatusBar
    {
        /// <summary>The text of a pane (0 = the message pane): callers write StatusBar.Message(0) = "...".</summary>
        [IndexerName("Message")]
        string this[int pane] { get; set; }
        IStepProgressor ProgressBar { get; }
        IAnimationProgressor ProgressAnimation { get; }
        bool Visible { get; set; }
        void ShowProgressBar(string message, int min, int max, int stepValue, bool onePanel);
        void StepProgressBar();
        void HideProgressBar();
    }
}
