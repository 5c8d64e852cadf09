// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGeoProcessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    /// <summary>
    /// Only part of the host interface is declared here; AddMessage and ResetEnvironments are
    /// absent.
    /// </summary>
    public interface IGeoProcessor
    {
        bool AddOutputsToMap { get; set; }
        bool OverwriteOutput { get; set; }
        object GetEnvironmentValue(string environmentName);
        void SetEnvironmentValue(string environmentName, object value);
        IGeoProcessorResult Execute(string name, IVariantArray values, ITrackCancel trackCancel);
        void AddToolbox(string toolbox);
        IGPMessages GetReturnMessages();
        IGPMessages Validate(object tool, IVariantArray values, bool updateValues);
        IGpEnumList ListToolboxes(string wildCard);
    }
}
