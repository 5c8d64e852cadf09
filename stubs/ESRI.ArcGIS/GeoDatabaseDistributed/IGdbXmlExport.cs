// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IGdbXmlExport.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IGdbXmlExport
    {
        void ExportDatasets(IEnumNameMapping enumNameMapping, string outputXMLFile, bool binaryGeometry, bool compressed, bool retrieveMetadata);
    }
}
