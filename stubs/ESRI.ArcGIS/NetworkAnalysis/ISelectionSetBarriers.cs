// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.ISelectionSetBarriers.
using System;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public interface ISelectionSetBarriers
    {
        void Add(int userClassID, int userID);
    }
}
