// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Editor
{
    public interface IEditor
    {
        esriEditState EditState { get; }
        IWorkspace EditWorkspace { get; }
        IEditTask CurrentTask { get; set; }
        IEnumFeature EditSelection { get; }
        void StartEditing(IWorkspace workspace);
        void StopEditing(bool saveChanges);
        void StartOperation();
        void StopOperation(string menuText);
        void AbortOperation();
        bool HasEdits();
        IExtension FindExtension(UID extensionID);
        /// <summary>
        /// Settable in this stub, while the host's IEditor.Map is read-only.
        /// </summary>
        ESRI.ArcGIS.Carto.IMap Map { get; set; }
    }
}
