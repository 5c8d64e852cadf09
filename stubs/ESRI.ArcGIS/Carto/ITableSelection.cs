// Stand-in for the host's type ESRI.ArcGIS.Carto.ITableSelection.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public interface ITableSelection
    {
        ISelectionSet SelectionSet { get; set; }
    }
}
