// Stand-in for the host's status bar: keeps pane texts and a step progressor; Changed tells a window to show them.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public class StatusBar : IStatusBar, IStepProgressor, IAnimationProgressor
    {
        private readonly Dictionary<int, string> panes = new Dictionary<int, string>();

        /// <summary>Raised after a pane text or the progress changes.</summary>
        public event EventHandler Changed;

        public string this[int pane]
        {
            get { string s; return panes.TryGetValue(pane, out s) ? s : ""; }
            set { panes[pane] = value; OnChanged(); }
        }

        public IStepProgressor ProgressBar { get { return this; } }
        public bool Visible { get; set; } = true;
        public bool ProgressVisible { get; private set; }

        public void ShowProgressBar(string message, int min, int max, int stepValue, bool onePanel)
        {
            Message = message; MinRange = min; MaxRange = max; StepValue = stepValue; Position = min; Show();
        }
        public void StepProgressBar() { Step(); }
        public void HideProgressBar() { Hide(); }
        public IAnimationProgressor ProgressAnimation { get { return this; } }
        public esriAnimations Animation { get; set; }
        /// <summary>
        /// Delay, minimum and maximum are ignored and no animation plays; the progress is only
        /// marked shown and Changed is raised.
        /// </summary>
        public void Play(int delay, int minimum, int maximum) { Show(); }
        public void Stop() { Hide(); }

        // IStepProgressor
        public int MinRange { get; set; }
        public int MaxRange { get; set; } = 100;
        public int StepValue { get; set; } = 1;
        public int Position { get; set; }
        public string Message { get { return this[0]; } set { this[0] = value; } }
        public int Step() { Position = Math.Min(MaxRange, Position + StepValue); OnChanged(); return Position; }
        public void Show() { ProgressVisible = true; OnChanged(); }
        public void Hide() { ProgressVisible = false; OnChanged(); }

        private void OnChanged() { var h = Changed; if (h != null) h(this, EventArgs.Empty); }
    }
}
