// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.GdbImporter.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>
    /// Imports an XML workspace document into a folder workspace: GenerateNameMapping maps each dataset to a target
    /// name (true when a name is already taken), ImportWorkspace creates and fills the datasets, telling the
    /// advised IFeatureProgress sinks.
    /// </summary>
    [ProgId("esriGeoDatabaseDistributed.GdbImporter")]
    public class GdbImporter : IGdbXmlImport, IConnectionPointContainer
    {
        private readonly FeatureProgressConnectionPoint progress = new FeatureProgressConnectionPoint();

        public bool GenerateNameMapping(string inputXMLFile, IWorkspace targetWorkspace, out IEnumNameMapping enumNameMapping)
        {
            var e = new EnumNameMapping();
            foreach (string name in XmlWorkspaceDocument.DatasetNames(inputXMLFile))
                e.Items.Add(new NameMapping { Name = name, TargetName = name, Target = targetWorkspace });
            enumNameMapping = e;
            return e.Items.Any(m => m.NameConflicts);
        }

        public void ImportWorkspace(string inputXMLFile, IEnumNameMapping enumNameMapping, IWorkspace targetWorkspace, bool schemaOnly)
        {
            var names = new Dictionary<string, string>();
            if (enumNameMapping != null)
            {
                enumNameMapping.Reset();
                for (INameMapping m = enumNameMapping.Next(); m != null; m = enumNameMapping.Next()) names[m.Name] = m.TargetName;
            }
            XmlWorkspaceDocument.Import(inputXMLFile, targetWorkspace, names, schemaOnly, progress.Sinks.Where(s => s != null).ToList());
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { progress.Reset(); ppEnum = progress; }
        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != typeof(IFeatureProgress).GUID) throw new COMException("No such connection point.", unchecked((int)0x80040200));
            ppCP = progress;
        }
    }
}
