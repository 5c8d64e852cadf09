// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.GdbExporter.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>Writes the datasets of a name mapping (the names the mappings were made from) to an XML workspace document.</summary>
    [ProgId("esriGeoDatabaseDistributed.GdbExporter")]
    public class GdbExporter : IGdbXmlExport
    {
        public void ExportDatasets(IEnumNameMapping enumNameMapping, string outputXMLFile, bool binaryGeometry, bool compressed, bool retrieveMetadata)
        {
            var names = new List<IName>();
            enumNameMapping.Reset();
            for (INameMapping m = enumNameMapping.Next(); m != null; m = enumNameMapping.Next())
            {
                var nm = m as NameMapping;
                if (nm == null || nm.SourceName == null) throw new COMException("The name mapping has no source dataset name.");
                names.Add(nm.SourceName);
            }
            XmlWorkspaceDocument.Write(outputXMLFile, names, true);
        }
    }
}
