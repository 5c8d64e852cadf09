using System;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
   /// <summary>
    /// Represents an enterprise SDE workspace opened from a connection file
    /// </summary>
    class ESDEWorkspace : Workspace
    {
        /// <summary>Constructor</summary>
        /// <param name="parameters">Connection parameters</param>
        internal ESDEWorkspace(EntConFileParams parameters)
        {
            // These checks throw when the parameter is null or the connection parameters are
            // invalid.
            if (parameters == null)
                throw new System.Exception("Argument is null");
            if (!parameters.IsValid)
                throw new System.Exception("Invalid connection parameters");

            try
            {
                IWorkspace = WorkgroupArcSdeWorkspaceFromFile(parameters.Location);
            }
            catch (Exception ex)
            {
                // Unlike the other workspace types, this one throws a plain Exception, so code
                // catching ApplicationException will not catch it.
                throw new System.Exception("Unable to create a workspace", ex.InnerException);
            }
        }

        /// <summary>Creates an instance of the IWorkspace from an SDE connection file</summary>
        /// <param name="connectionFile">Path to the SDE connection file</param>
        /// <returns>An IWorkspace object instance</returns>
        private IWorkspace WorkgroupArcSdeWorkspaceFromFile(string connectionFile)
        {
            IWorkspaceFactory workspaceFactory = new SdeWorkspaceFactoryClass();
            // The zero passed here is a window handle, so no parent window is given for any dialog
            // shown during the connection.
            return workspaceFactory.OpenFromFile(connectionFile, 0);
        }
    }
}
