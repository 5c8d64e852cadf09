using System;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
    /// <summary>
    /// Represents a file geodatabase workspace
    /// </summary>
    class GDBWorkspace : Workspace
    {

        /// <summary>Constructor</summary>
        /// <param name="parameters">Connection parameters</param>
        internal GDBWorkspace(GDBWSParams parameters)
        {
            if (parameters == null)
                throw new System.Exception("Argument is null");
            if (!parameters.IsValid)
                throw new System.Exception("Invalid connection parameters");

            try
            {
                IWorkspace = FileGdbWorkspaceFromPath(parameters.Location);
            }
            catch (Exception ex)
            {
                // Only the inner exception is kept, so the message of the outer error is dropped.
                throw new System.ApplicationException("Unable to create a workspace", ex.InnerException);
            }
        }

        /// <summary>Creates an instance of the IWorkspace from a file geodatabase workspace</summary>
        /// <param name="database">Path to the file geodatabase folder</param>
        /// <returns>An IWorkspace object instance</returns>
        private IWorkspace FileGdbWorkspaceFromPath(string database)
        {
            IPropertySet propertySet = new PropertySetClass();
            // The DATABASE property holds the path to the file geodatabase folder.
            propertySet.SetProperty("DATABASE", database);

            IWorkspaceFactory workspaceFactory = new FileGDBWorkspaceFactoryClass();
            return workspaceFactory.Open(propertySet, 0);
        }
    }
}
