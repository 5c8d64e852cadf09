// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IBitwiseOp.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IBitwiseOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters; here each accepts up to six optional
        /// objects, so any argument list compiles.
        /// </summary>
        IGeoDataset And(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Or(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Not(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
