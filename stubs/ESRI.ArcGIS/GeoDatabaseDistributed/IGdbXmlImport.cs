// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.IGdbXmlImport.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public interface IGdbXmlImport
    {
        bool GenerateNameMapping(string inputXMLFile, IWorkspace targetWorkspace, out IEnumNameMapping enumNameMapping);
        void ImportWorkspace(string inputXMLFile, IEnumNameMapping enumNameMapping, IWorkspace targetWorkspace, bool schemaOnly);
    }
}
