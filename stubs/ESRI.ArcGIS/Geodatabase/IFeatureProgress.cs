// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureProgress.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    [Guid("5B7E2F6C-6A0D-4B51-9C1E-1D2C3B4A5F60")]
    public interface IFeatureProgress
    {
        string FeatureClassName { set; }
        bool IsCancelled { get; }
        int MaxFeatures { set; }
        int MinFeatures { set; }
        int Position { set; }
        void Step();
        int StepValue { set; }
    }
}
