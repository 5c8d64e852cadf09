// Stand-in for the host's type ESRI.ArcGIS.Display.ISymbol.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Display
{
    /// <summary>
    /// Only ROP2 is declared; ArcObjects' ISymbol also has Draw, SetupDC, ResetDC and
    /// QueryBoundary.
    /// </summary>
    public interface ISymbol
    {
        esriRasterOpCode ROP2 { get; set; }
    }
}
