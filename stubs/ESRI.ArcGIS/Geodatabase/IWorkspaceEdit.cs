// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspaceEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspaceEdit
    {
        void StartEditing(bool withUndoRedo);
        void StopEditing(bool saveEdits);
        void StartEditOperation();
        void StopEditOperation();
        void AbortEditOperation();
        bool IsBeingEdited();
        void EnableUndoRedo();
        void DisableUndoRedo();
        void HasEdits(ref bool hasEdits);
    }
}
