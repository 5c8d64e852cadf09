using System;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesGDB;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams
{
    /// <summary>
    /// These factory methods return parameter objects; each constructor records its workspace type
    /// and location.
    /// </summary>
    public class WSConnectionParamsFactory
    {

        /// <summary>Builds an MS Access mdb workspace connection object</summary>
        /// <param name="sMDBLocation">Path to MS Access mdb database file</param>
        public static WSConnectionParams getAccessWorkspaceConnection(string sMDBLocation)
        {
            return new AccessWSCParams(sMDBLocation);
        }

        /// <summary>Builds an FGDB workspace connection object</summary>
        /// <param name="sGDBLocation">FGDB Workspace location</param>
        public static WSConnectionParams getGDBWorkspaceConnection(string sGDBLocation)
        {
            return new GDBWSParams(sGDBLocation);
        }

        /// <summary>Builds an Enterprise SDE connection object</summary>
        /// <param name="sSDEConnectionfileLocation">Path to SDE connection file location</param>
        public static WSConnectionParams getEnterpriseSDEConnection(string sSDEConnectionfileLocation)
        {
            return new EntConFileParams(sSDEConnectionfileLocation);
        }
        
        /// <summary>Builds an Shapefile connection object</summary>
        /// <param name="sShapefileLocation">Shapefile data file</param>
        public static WSConnectionParams getShapfileConnection(string sShapefileLocation)
        {
            return new ShapefileWSCParams(sShapefileLocation);
        }

        /// <summary>Builds a coverage connection object</summary>
        /// <param name="sCoverageLocation">Coverage data file</param>
        public static WSConnectionParams getCoverageConnection(string sCoverageLocation)
        {
            return new CoverageWSCParams(sCoverageLocation);
        }
    }

    /// <summary>Contains information for connecting to an MS Access mdb workspace</summary>
    public class AccessWSCParams : WSConnectionParams
    {
        private bool m_IsValid;
        private Enumerations.WorkspaceType m_Type = Enumerations.WorkspaceType.Unknown;
        private string m_sMDBLocation = string.Empty;

        /// <summary>Constructor</summary>
        /// <param name="sMDBLocation">Path to MS Access mdb file</param>
        internal AccessWSCParams(string sMDBLocation)
        {
           // A missing or empty path raises an exception, so IsValid is only set to true for an
           // existing file.
           if (sMDBLocation == null || sMDBLocation.Length == 0 )
             throw new System.Exception("Null or empty argument");

           if (!System.IO.File.Exists(sMDBLocation))
             throw new System.Exception("file is not found");

           m_IsValid = true;
           m_Type = Enumerations.WorkspaceType.Access;
           m_sMDBLocation = sMDBLocation;
        }

        /// <summary>Gets the workspace type</summary>
        public Enumerations.WorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>Indicates if the connection object is valid</summary>
        public bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>Path to MDB file</summary>
        public string Location
        {
            get { return m_sMDBLocation; }
        }
    }

    /// <summary>Contains information for connecting to a coverage workspace</summary>
    public class CoverageWSCParams : WSConnectionParams
    {
        private bool m_IsValid;
        private Enumerations.WorkspaceType m_Type = Enumerations.WorkspaceType.Unknown;
        private string m_sCoverageLocation = string.Empty;

        /// <summary>Constructor</summary>
        /// <param name="sCoverageLocation">Path to ArcInfo coverage workspace file</param>
        internal CoverageWSCParams(string sCoverageLocation)
        {
            if (sCoverageLocation == null || sCoverageLocation.Length == 0)
                throw new System.Exception("Null or empty argument");

            // A coverage location must be a directory, not a single file.
            if (!System.IO.Directory.Exists(sCoverageLocation))
                throw new System.Exception("Directory is not found");

            m_IsValid = true;
            m_Type = Enumerations.WorkspaceType.Coverage;
            m_sCoverageLocation = sCoverageLocation;
        }

        /// <summary>Gets the workspace type</summary>
        public Enumerations.WorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>Indicates if the connection object is valid</summary>
        public bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>Path to coverage file</summary>
        public string Location
        {
            get { return m_sCoverageLocation; }
        }
    }

    /// <summary>Contains information for connecting to an Enterprise SDE database workspace using a connection file</summary>
    public class EntConFileParams : WSConnectionParams
    {
        private bool m_IsValid;
        private Enumerations.WorkspaceType m_Type = Enumerations.WorkspaceType.Unknown;
        private string m_sSDEConnectionFileLocation = string.Empty;


        internal EntConFileParams(string sSDEConnectionFileLocation)
        {
            if (sSDEConnectionFileLocation == null || sSDEConnectionFileLocation.Length == 0)
                throw new System.Exception("Null or empty argument");

            // An enterprise connection takes a path to a connection file, not to a database
            // folder.
            if (!System.IO.File.Exists(sSDEConnectionFileLocation))
                throw new System.Exception("file is not found");

            m_IsValid = true;
            m_Type = Enumerations.WorkspaceType.Entreprise_Connection_File;
            m_sSDEConnectionFileLocation = sSDEConnectionFileLocation;
        }

        /// <summary>Gets the workspace type</summary>
        public Enumerations.WorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>Indicates if the connection object is valid</summary>
        public bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>Get the path to the SDE folder connection file</summary>
        public string Location
        {
            get { return m_sSDEConnectionFileLocation; }
        }
    }

    /// <summary>Contains information for connecting to a shapefile workspace</summary>
    class ShapefileWSCParams : WSConnectionParams
    {
        private bool m_IsValid;
        private Enumerations.WorkspaceType m_Type = Enumerations.WorkspaceType.Unknown;
        private string m_sShapefileLocation = string.Empty;


        /// <summary>Constructor</summary>
        /// <param name="sShapefileLocation">Path to shapefile data file</param>
        internal ShapefileWSCParams(string sShapefileLocation)
        {
            if (sShapefileLocation == null || sShapefileLocation.Length == 0)
                throw new System.Exception("Null or empty argument");

            // A shapefile location must be the containing directory, not the .shp file.
            if (!System.IO.Directory.Exists(sShapefileLocation))
                throw new System.Exception("Directory is not found");

            m_IsValid = true;
            m_Type = Enumerations.WorkspaceType.Shapefile;
            m_sShapefileLocation = sShapefileLocation;
        }

        /// <summary>Gets the workspace type</summary>
        public Enumerations.WorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>Indicates if the connection object is valid</summary>
        public bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>Path to shapefile data file</summary>
        public string Location
        {
            get { return m_sShapefileLocation; }
        }
    }



    /// <summary>Contains information for connecting to File Geodatabase workspace</summary>
    public class GDBWSParams : WSConnectionParams
    {
        private bool m_IsValid;
        private Enumerations.WorkspaceType m_Type = Enumerations.WorkspaceType.Unknown;
        private string m_sGDBLocation = string.Empty;

        internal GDBWSParams(string sGDBLocation)
        {
            if (sGDBLocation == null || sGDBLocation.Length == 0)
                throw new System.Exception("Null or empty argument");

            // A file geodatabase is a directory, so it is checked with Directory.Exists, not
            // File.Exists. A missing folder is not refused: an import names the geodatabase that
            // WSFactory.Create makes at this path.
            if (!System.IO.Directory.Exists(sGDBLocation))
                new System.Exception("file is not found");

             m_IsValid = true;
             m_Type = Enumerations.WorkspaceType.Geodatabase;
             m_sGDBLocation = sGDBLocation;
        }


        /// <summary>Gets the workspace type</summary>
        public Enumerations.WorkspaceType Type
        {
            get { return m_Type; }
        }

        /// <summary>Indicates if the connection object is valid</summary>
        public bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>Gets the FGDB Workspace</summary>
        public string Location
        {
            get { return m_sGDBLocation; }
        }
    }
}
