// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISaveAs.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISaveAs
    {
        IDataset SaveAs(string name, IWorkspace workspace, string format);
        bool CanSaveAs(string format);
    }
}
