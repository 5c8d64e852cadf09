/*
 * Contract for each connection description: its workspace kind, whether its settings are usable,
 * and the location the factory opens or creates.
 */
using System;

using ESRI.ArcGIS.Geodatabase;

namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
    namespace ConnectionParams
    {
        public interface WSConnectionParams
        {
            Enumerations.WorkspaceType Type { get; }
            bool IsValid { get; }
            string Location { get; }
        }
    }
}
