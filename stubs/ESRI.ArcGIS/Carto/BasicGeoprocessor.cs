// Stand-in for the host's type ESRI.ArcGIS.Carto.BasicGeoprocessor: dissolving and intersecting are spatial analysis, which this
// stand-in does not do; it fails with that message.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.BasicGeoprocessor")]
    [System.Runtime.InteropServices.Guid("4C1FD612-F3A3-11D3-9FDE-00C04F6BC78E")]
    public class BasicGeoprocessor : IBasicGeoprocessor
    {
        public IFeatureClass Intersect(ITable inputTable, bool useSelectedInput, ITable overlayTable, bool useSelectedOverlay, double tol, IFeatureClassName outputName)
        {
            throw new System.Runtime.InteropServices.COMException("Intersect is not available in this stand-in.");
        }

        public ITable Dissolve(ITable inputTable, bool useSelected, string dissolveField, string summaryFields, IDatasetName outputName)
        {
            throw new System.Runtime.InteropServices.COMException("Dissolve is not available in this stand-in.");
        }
    }
}
