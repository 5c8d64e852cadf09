// Stand-in for the host's type ESRI.ArcGIS.EditorExt.IUtilityNetworkAnalysisExt.
using System;

namespace ESRI.ArcGIS.EditorExt
{
    public interface IUtilityNetworkAnalysisExt
    {
    }
}
