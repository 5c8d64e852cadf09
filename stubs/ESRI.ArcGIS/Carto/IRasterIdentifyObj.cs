// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterIdentifyObj.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IRasterIdentifyObj
    {
        /// <summary>The cell value as text.</summary>
        string MapTip { get; }
    }
}
