using System.IO;
using System.Xml;
using System.Xml.XPath;
using ESRI.ArcGIS.Geodatabase;

using ESRI.PRIREFEN.GISXDE.XmlUtils;
using ESRI.PRIREFEN.GISXDE.Model;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.Workspace
{
    /// <summary>
    /// GDE Workspace Export
    /// </summary>
    public class GDEWorkspaceExport
    {
        /// <summary>
        /// GDE Workspace
        /// </summary>
        private GDEWorkspace m_GDEWorkspace;
        /// <summary>
        /// XPATH Document
        /// </summary>
        private XPathDocument m_XPathWorkspace;
        /// <summary>
        /// GDB XML File Location
        /// </summary>
        private string m_gdbXMLFileLocation = "";

        /// <summary>
        /// Initializes a new instance of the <see cref="GDEWorkspaceExport"/> class.
        /// </summary>
        /// <param name="gdeWS">The gde WS.</param>
        public GDEWorkspaceExport(GDEWorkspace gdeWS)
        {
            m_GDEWorkspace = gdeWS;
        }

        /// <summary>
        /// Gets a value indicating whether this instance is initialized.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is initialized; otherwise, <c>false</c>.
        /// </value>
        public bool isInitialized
        {
            // True only when a workspace is set and it created its ArcGIS workspace.
            get { return (m_GDEWorkspace != null && m_GDEWorkspace.IsValid); }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is valid.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is valid; otherwise, <c>false</c>.
        /// </value>
        public bool isValid
        {
            // validate always returns false, so this is always false.
            get { return validate(); }
        }

        /// <summary>
        /// Gets the GDE workspace.
        /// </summary>
        /// <value>
        /// The GDE workspace.
        /// </value>
        public GDEWorkspace GDEWorkspace
        {
            get { return m_GDEWorkspace; }
        }

        /// <summary>
        /// Gets the file location.
        /// </summary>
        /// <value>
        /// The file location.
        /// </value>
        public string FileLocation
        {
            get { return m_gdbXMLFileLocation; }
        }

        /// <summary>
        /// Gets or sets the X path document.
        /// </summary>
        /// <value>
        /// The X path document.
        /// </value>
        public XPathDocument XPathDocument
        {
            get { return m_XPathWorkspace; }
            set { m_XPathWorkspace = value; }
        }

        /// <summary>
        /// Adds the dataset.
        /// </summary>
        /// <param name="datasetName">Name of the dataset.</param>
        /// <exception cref="System.Exception">Bad dataset name argument</exception>
        public void AddDataset(string datasetName)
        {
            // An empty or null name is rejected here; a name missing from the workspace throws
            // from GDEWorkspace.AddDataset.
            if (datasetName == null || datasetName.Length == 0)
            {
                throw new System.Exception("Bad dataset name argument");
            }

            // Throws if the export was built with a null workspace.
            m_GDEWorkspace.AddDataset(datasetName);
        }

        /// <summary>
        /// Exports to XML document.
        /// 
        /// The structure of the output document is simple, the first level nodes
        /// are records in the Geodatabase, and second level nodes are either fields or 
        /// records.
        /// </summary>
        /// <returns></returns>
        public XmlDocument ExportToXmlDocument()
        {
            // The document starts null; it stays null if the workspace has no enumerator or no
            // datasets added.
            XmlDocument xmlDoc = null;
            m_GDEWorkspace.WriteToXml(ref xmlDoc);

            return xmlDoc;
        }

        /// <summary>
        /// Exports to XML document.
        /// 
        /// The structure of the output document is simple, the first level nodes
        /// are records in the Geodatabase, and second level nodes are either fields or 
        /// records.
        /// </summary>
        /// <returns></returns>
        public XPathDocument ExportToXPathDocument()
        {
            XPathDocument xpathDoc = null;
            m_GDEWorkspace.WriteToXml(ref xpathDoc);

            return xpathDoc;
        }

        /// <summary>
        /// Exports to file.
        /// </summary>
        /// <returns></returns>
        public string ExportToFile()
        {
            // The location is cached in FileLocation; it stays empty when nothing was exported.
            string xmlFileLoc = "";
            m_GDEWorkspace.WriteToXml(ref xmlFileLoc);
            m_gdbXMLFileLocation = xmlFileLoc;
            return xmlFileLoc;
        }

        /// <summary>
        /// Validates this instance.
        /// </summary>
        /// <returns></returns>
        private bool validate()
        {
            return false;
        }
    }
}
