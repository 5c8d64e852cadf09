// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IMultiuserWorkspaceEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IMultiuserWorkspaceEdit
    {
        bool SupportsMultiuserEditSessionMode(esriMultiuserEditSessionMode editMode);
        void StartMultiuserEditing(esriMultiuserEditSessionMode editMode);
    }
}
