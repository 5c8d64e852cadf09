// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.INetSolver.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface INetSolver
    {
        INetwork SourceNetwork { get; set; }
        ISelectionSetBarriers SelectionSetBarriers { get; set; }
        void DisableElementClass(int userClassID);
    }
}
