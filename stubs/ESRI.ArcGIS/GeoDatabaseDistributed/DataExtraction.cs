// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.DataExtraction.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>Writes the included tables of an XML replica description to its target file as an XML workspace document.</summary>
    [ProgId("esriGeoDatabaseDistributed.DataExtraction")]
    public class DataExtraction : IDataExtraction
    {
        public void Extract(IReplicaDescription pReplicaDescription, bool reuseSchema)
        {
            var d = pReplicaDescription as ReplicaDescription;
            if (d == null || string.IsNullOrEmpty(d.TargetXML)) throw new COMException("The replica description has not been initialized for an XML extraction.");
            var names = new List<IName>();
            for (int i = 0; i < d.Tables.Count; i++)
                if (!d.Excluded[i]) names.Add(d.Tables[i]);
            XmlWorkspaceDocument.Write(d.TargetXML, names, d.ExtractionType == esriDataExtractionType.esriDataExtractionTypeAll);
        }
    }
}
