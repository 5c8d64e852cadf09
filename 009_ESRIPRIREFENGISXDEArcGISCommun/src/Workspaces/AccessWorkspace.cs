using System;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesGDB;

using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
    /// <summary>
    /// Represents an MS Access mdb workspace
    /// </summary>
    class AccessWorkspace : Workspace
    {
        /// <summary>Constructor</summary>
        /// <param name="parameters">Connection parameters</param>
        internal AccessWorkspace(AccessWSCParams parameters)
        {
            // The exceptions created in these checks are thrown, so null or invalid
            // parameters fail before they are used.
            if (parameters == null)
                throw new System.Exception("Argument is null");
            if (!parameters.IsValid)
                throw new System.ApplicationException("Invalid connection parameters");

            try
            {
                IWorkspace = AccessWorkspaceFromPath(parameters.Location);
            }
            catch (Exception ex)
            {
                // Only the inner exception is passed on, so the message of the outer error is lost
                // and the inner exception may be null.
                throw new System.ApplicationException("Unable to create a workspace", ex.InnerException);
            }
        }

        /// <summary>Creates an instance of the IWorkspace from an MS Access mdb workspace</summary>
        /// <param name="path">Path to the mdb file</param>
        /// <returns>An IWorkspace object instance</returns>
        private IWorkspace AccessWorkspaceFromPath(string path)
        {
            IWorkspaceFactory workspaceFactory = new AccessWorkspaceFactoryClass();
            // A path that cannot be opened makes this call throw, and the constructor wraps that
            // error.
            return workspaceFactory.OpenFromFile(path, 0);
        }
    }
}
