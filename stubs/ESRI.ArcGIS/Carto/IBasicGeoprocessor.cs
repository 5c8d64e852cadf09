// Stand-in for the host's type ESRI.ArcGIS.Carto.IBasicGeoprocessor.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>
    /// The host interface can also clip, merge and union, which are not declared here.
    /// </summary>
    public interface IBasicGeoprocessor
    {
        IFeatureClass Intersect(ITable inputTable, bool useSelectedInput, ITable overlayTable, bool useSelectedOverlay, double tol, IFeatureClassName outputName);
        ITable Dissolve(ITable inputTable, bool useSelected, string dissolveField, string summaryFields, IDatasetName outputName);
    }
}
