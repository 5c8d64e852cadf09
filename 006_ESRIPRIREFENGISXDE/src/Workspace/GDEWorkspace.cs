using System.Xml;
using System.Collections.Generic;

using System.Xml.XPath;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

using ESRI.PRIREFEN.GISXDE.XmlUtils;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Model;

using static ESRI.PRIREFEN.GISXDE.ArcGISCommun.Enumerations;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.Workspace
{
    /// <summary>
    /// GDE Workspace
    /// </summary>
    public class GDEWorkspace
    {
        /// <summary>
        /// Workspace Type
        /// </summary>
        private GDEWorkspaceType m_Type = GDEWorkspaceType.Unknown;
        /// <summary>
        /// Workspace Connection parameters
        /// </summary>
        private WSConnectionParams m_WSConnParams;
        /// <summary>
        /// Workspace
        /// </summary>
        private ArcGISCommun.Workspaces.Workspace m_Workspace;
        /// <summary>
        /// Workspace Dataset Names Enumuerator
        /// </summary>
        private IEnumDatasetName m_EnumDatasetName;
        /// <summary>
        /// Workspace Name
        /// </summary>
        private string m_sWorkspaceName = string.Empty;

        /// <summary>
        /// Datasets Name collection
        /// </summary>
        private List<IName> m_oDatasets = new List<IName>();

        /// <summary>
        /// Initializes a new instance of the <see cref="GDEWorkspace"/> class.
        /// </summary>
        /// <param name="wsConnectionParams">The ws connection parameters.</param>
        /// <param name="wsName">Name of the ws.</param>
        /// <exception cref="System.ApplicationException">
        /// Null parameter
        /// or
        /// Unknown Workspace Type
        /// </exception>
        /// <exception cref="System.Exception">Unable to create a Workspace</exception>
        public GDEWorkspace(WSConnectionParams wsConnectionParams, string wsName)
        {
            if (wsConnectionParams == null ||
                wsName == null || wsName.Length == 0)
            {
                throw new System.ApplicationException("Null parameter");
            }

            if (wsConnectionParams.Type == WorkspaceType.Unknown)
            {
                throw new System.ApplicationException("Unknown Workspace Type");
            }

            m_WSConnParams = wsConnectionParams;
            m_sWorkspaceName = wsName;

            // Entreprise_Property_Set and Geodatabase both map to Geodatabase; anything not listed maps to
            // Unknown.
            m_Type = (wsConnectionParams.Type == WorkspaceType.Access) ? GDEWorkspaceType.Access :
                     (wsConnectionParams.Type == WorkspaceType.Coverage) ? GDEWorkspaceType.Coverage :
                     (wsConnectionParams.Type == WorkspaceType.Entreprise_Property_Set) ? GDEWorkspaceType.Geodatabase :
                     (wsConnectionParams.Type == WorkspaceType.Entreprise_Connection_File) ? GDEWorkspaceType.Entreprise_Connection_File :
                     (wsConnectionParams.Type == WorkspaceType.Geodatabase) ? GDEWorkspaceType.Geodatabase :
                     (wsConnectionParams.Type == WorkspaceType.Shapefile) ? GDEWorkspaceType.Shapefile :
                     GDEWorkspaceType.Unknown;

            m_Workspace = WSFactory.CreateWorkspace(m_WSConnParams);
            if (m_Workspace == null)
            {
                throw new System.Exception("Unable to create a Workspace");
            }

            m_EnumDatasetName = m_Workspace.IWorkspace.get_DatasetNames(esriDatasetType.esriDTAny);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="GDEWorkspace"/> class.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <exception cref="System.Exception">Unable to create a Workspace</exception>
        internal GDEWorkspace(XmlNode node)
        {
            // A null or non-element node returns early and leaves the workspace null, so IsValid
            // is false and Workspace would throw.
            if (node == null)
                return;

            if (node.NodeType != XmlNodeType.Element)
                return;

            string nodeName = node.LocalName;
            if (nodeName == GXDEConstants.ConfigXmlSchema.AccessDBNodeName)
            {
                m_Type = GDEWorkspaceType.Access;
                string accessDB = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.AccessDBAttrName);
                m_WSConnParams = WSConnectionParamsFactory.getAccessWorkspaceConnection(accessDB);
            }
            else  if (nodeName == GXDEConstants.ConfigXmlSchema.CoverageNodeName)
            {
                // The coverage node is typed Geodatabase here, unlike the other constructor.
                m_Type = GDEWorkspaceType.Geodatabase;
                string coveragePath = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.CoveragePathAttrName);
                m_WSConnParams = WSConnectionParamsFactory.getCoverageConnection(coveragePath);
            }
            else  if (nodeName == GXDEConstants.ConfigXmlSchema.ShapfileNodeName)
            {
                m_Type = GDEWorkspaceType.Shapefile;
                string path = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.ShapefilePathAttrName);
                m_WSConnParams = WSConnectionParamsFactory.getShapfileConnection(path);
            }
            else if (nodeName == GXDEConstants.ConfigXmlSchema.EntrepriseSdeGDBNodeName)
            {
                m_Type = GDEWorkspaceType.Entreprise_Connection_File;
                string sdeFilePath = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.EntGDBSdeFileAttrName);
                m_WSConnParams = WSConnectionParamsFactory.getEnterpriseSDEConnection(sdeFilePath);
            }
            else if (nodeName == GXDEConstants.ConfigXmlSchema.GeodatabaseNodeName)
            {
                m_Type = GDEWorkspaceType.Geodatabase;
                string gdbPath = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.GDBAttrName);
                m_WSConnParams = WSConnectionParamsFactory.getGDBWorkspaceConnection(gdbPath);
            }

            // If the node name matches no branch, the connection parameters are still null when
            // the workspace is created.
            m_Workspace = WSFactory.CreateWorkspace(m_WSConnParams);
            if (m_Workspace == null)
            {
                throw new System.Exception("Unable to create a Workspace");
            }

            m_EnumDatasetName = m_Workspace.IWorkspace.get_DatasetNames(esriDatasetType.esriDTAny);
        }

        /// <summary>
        /// Gets the type.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        public GDEWorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>
        /// Gets the workspace.
        /// </summary>
        /// <value>
        /// The workspace.
        /// </value>
        public IWorkspace Workspace
        {
            get
            {
                return m_Workspace.IWorkspace;
            }
        }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name
        {
            get { return m_sWorkspaceName; }

            internal set { m_sWorkspaceName = value; }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is valid.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is valid; otherwise, <c>false</c>.
        /// </value>
        public bool IsValid
        {
            get
            {
                return (m_Workspace != null);
            }
        }

        /// <summary>
        /// Gets the connection parameters.
        /// </summary>
        /// <value>
        /// The connection parameters.
        /// </value>
        public WSConnectionParams ConnectionParameters
        {
            get { return m_WSConnParams; }
        }

        /// <summary>
        /// Gets the enum dataset.
        /// </summary>
        /// <value>
        /// The enum dataset.
        /// </value>
        public IEnumDatasetName EnumDataset
        {
            get { return m_EnumDatasetName; }
        }

        /// <summary>
        /// Writes to XML Document.
        /// </summary>
        /// <param name="xmlDoc">The XML document.</param>
        public void WriteToXml(ref XmlDocument xmlDoc)
        {
            if (m_EnumDatasetName == null)
                return;

            // The enumerator is rewound before the early return so later users start from the
            // first dataset.
            m_EnumDatasetName.Reset();

            if (m_oDatasets.Count == 0)
                return;

            IEnumNameEdit pEnumNamesEdit = new NamesEnumeratorClass();

            // add the selected datasets
            foreach (IName datasetName in m_oDatasets)
            {
                pEnumNamesEdit.Add(datasetName);
            }

            IEnumName pEnumName = (IEnumName)pEnumNamesEdit;

            m_Workspace.ExportDatasets(pEnumName, ref xmlDoc);
            // The dataset list and the enumerator are both handed to the export, after the export
            // of the built name enumerator, into the same document.
            m_Workspace.ExportDatasets(m_oDatasets, m_EnumDatasetName, ref xmlDoc);
        }

        /// <summary>
        /// Writes to XPath Document.
        /// </summary>
        /// <param name="xpathDoc">The XPath document.</param>
        public void WriteToXml(ref XPathDocument xpathDoc)
        {
            if (m_EnumDatasetName == null)
                return;

            m_EnumDatasetName.Reset();

            if (m_oDatasets.Count == 0)
                return;

            m_Workspace.ExportDatasets(m_oDatasets, m_EnumDatasetName, ref xpathDoc);
        }

        /// <summary>
        /// Writes to XML location.
        /// </summary>
        /// <param name="fileLoc">The file location.</param>
        public void WriteToXml(ref string fileLoc)
        {
            if (m_EnumDatasetName == null)
                return;

            m_EnumDatasetName.Reset();

            if (m_oDatasets.Count == 0)
                return;

            m_Workspace.ExportDatasets(m_oDatasets, m_EnumDatasetName, ref fileLoc);
        }

        /// <summary>
        /// Finds the dataset then adds it to datasets redy to be exported.
        /// </summary>
        /// <param name="datasetName">Name of the dataset.</param>
        /// <exception cref="System.Exception">Dataset name: datasetName is not found</exception>
        public void AddDataset(string datasetName)
        {
            if (m_EnumDatasetName == null)
                return;

            // The top level is searched first; only when nothing matches are the subsets of each
            // top-level dataset searched, stopping at the first hit.
            IName pDatasetName = FindDatasetName(m_EnumDatasetName, datasetName);
            if (pDatasetName == null)
            {
                m_EnumDatasetName.Reset();
                IDatasetName pDName = m_EnumDatasetName.Next();

                while (pDName != null && pDatasetName == null)
                {
                    if(pDName.SubsetNames != null)
                        pDatasetName = FindDatasetName(pDName.SubsetNames, datasetName);

                    pDName = m_EnumDatasetName.Next();
                }
            }

            // A dataset found twice is added twice; a miss throws so the caller can report it.
            if (pDatasetName != null)
            {
                m_oDatasets.Add(pDatasetName);
                return;
            }
            else
                throw new System.Exception("Dataset name: " + datasetName + " is not found");
        }

        /// <summary>
        /// Determines whether the specified <see cref="System.Object" /> is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
        /// <returns>
        ///   <c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            if (obj is GDEWorkspace)
            {
                GDEWorkspace wS = (GDEWorkspace)obj;

                // Equality uses name, type and validity; GetHashCode stays reference-based, so
                // hashed collections will not treat equal instances as one.
                return (wS.Name.Equals(m_sWorkspaceName) && wS.Type == this.Type && wS.IsValid == this.IsValid);
            }

            return false;
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>
        /// A hash code for the current <see cref="T:System.Object" />.
        /// </returns>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Finds the dataset name.
        /// </summary>
        /// <param name="EnumDatasetName">The dataset names to search.</param>
        /// <param name="datasetName">Name of the dataset.</param>
        /// <returns></returns>
        public IName FindDatasetName(IEnumDatasetName EnumDatasetName, string datasetName)
        {
            // The guard tests the member enumerator, not the argument, so a null argument with a
            // set member will throw.
            if (m_EnumDatasetName == null || datasetName == null)
                return null;

            // The passed enumerator is reset first, so it is left positioned after the match.
            EnumDatasetName.Reset();
            // The match is case-insensitive and the first match is returned.
            for (IDatasetName pDName = EnumDatasetName.Next(); pDName != null; pDName = EnumDatasetName.Next())
            {
                if (pDName.Name.ToLower() == datasetName.ToLower())
                {
                    return (IName)pDName;
                }
            }

            return null;
        }
    }
}
