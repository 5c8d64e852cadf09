// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IXMLReplicaDescription.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IXMLReplicaDescription
    {
        void Init2(IEnumName sourceEnumName, string targetXML, bool useScopeFilterForInit, bool useAllRelatedObjects, esriDataExtractionType extractionType);
    }
}
