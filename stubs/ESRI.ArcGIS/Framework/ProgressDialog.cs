// Stand-in for the host's type ESRI.ArcGIS.Framework.ProgressDialog.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Framework
{
    /// <summary>A progress dialog that keeps its settings and steps; nothing is shown.</summary>
    public class ProgressDialog : IProgressDialog2, IStepProgressor
    {
        public ITrackCancel TrackCancel { get; set; }
        public string Description { get; set; } = "";
        public string Title { get; set; } = "";
        public esriProgressAnimationTypes Animation { get; set; }
        public bool CancelEnabled { get; set; }
        public bool Visible { get; private set; }
        /// <summary>
        /// Only sets Visible; no window appears, unlike the host's progress dialog, which shows
        /// one.
        /// </summary>
        public void ShowDialog() { Visible = true; }
        public void HideDialog() { Visible = false; }
        public int MinRange { get; set; }
        public int MaxRange { get; set; } = 100;
        public int StepValue { get; set; } = 1;
        public int Position { get; set; }
        public string Message { get; set; } = "";
        public int Step() { Position = Math.Min(MaxRange, Position + StepValue); return Position; }
        public void Show() { Visible = true; }
        public void Hide() { Visible = false; }
    }
}
