// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGPUtilities2.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPUtilities2 : IGPUtilities
    {
        /// <summary>Starts an edit session (and operation) on the workspace of the class, as a tool does before it writes.</summary>
        void SetupEditSession(IClass inputClass);
        /// <summary>Ends the edit session opened by SetupEditSession, saving (abortEdits false) or discarding the edits.</summary>
        void CleanupEditSession(bool abortEdits);
        void StartEditOperation(IWorkspace workspace, bool withUndoRedo);
        void StopEditOperation(IWorkspace workspace, string operationName);
        ITable OpenTableFromString(string catalogPath);
        IDataset OpenDatasetFromLocation(string catalogPath);
        object OpenFromString(string catalogPath);
        object Workspace { get; }
        void DecodeTableView(object value, out ITable table, out IQueryFilter queryFilter);
    }
}
