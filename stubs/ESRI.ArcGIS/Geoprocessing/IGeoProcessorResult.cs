// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult.
using System;

namespace ESRI.ArcGIS.Geoprocessing
{
    /// <summary>
    /// Lacks the host's OutputCount and Status members.
    /// </summary>
    public interface IGeoProcessorResult
    {
        int MaxSeverity { get; }
        int MessageCount { get; }
        object GetOutput(int index);
        string GetMessage(int index);
        object ReturnValue { get; }
        ESRI.ArcGIS.Geodatabase.IGPMessages GetResultMessages();
    }
}
