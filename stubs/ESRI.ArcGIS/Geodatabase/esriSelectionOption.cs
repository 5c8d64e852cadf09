// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriSelectionOption.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriSelectionOption
    {
        esriSelectionOptionNormal = 0, esriSelectionOptionOnlyOne = 1, esriSelectionOptionEmpty = 2
    }
}
