// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IMathOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IMathOp
    {
        /// <summary>
        /// The real methods take fixed, typed rasters or values; here every method accepts up to
        /// six optional objects, so calls with a missing, extra or wrongly typed operand compile
        /// against this stub although they would not against the real interface.
        /// </summary>
        IGeoDataset Plus(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Minus(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Int(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Times(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Divide(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Power(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset PowerByCellValue(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Float(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Abs(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Exp(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Ln(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Log10(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Negate(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Round(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset RoundDown(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset RoundUp(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset SquareRoot(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Square(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Mod(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
