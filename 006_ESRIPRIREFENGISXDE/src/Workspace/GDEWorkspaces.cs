using System.Collections.ObjectModel;

namespace ESRI.PRIREFEN.GISXDE.Workspace
{
    /// <summary>
    /// Collection of GDE workspaces
    /// </summary>
    public class GDEWorkspaces : Collection<GDEWorkspace>
    {
        /// <summary>
        /// Finds the specified gde workspace.
        /// </summary>
        /// <param name="wsName">Workspace name.</param>
        /// <returns></returns>
        public GDEWorkspace Find(string wsName)
        {
            if (wsName == null)
                return null;

            foreach (GDEWorkspace wS in this)
            {
                // Names are compared exactly, case-sensitive; the first match wins.
                if (wS.Name == wsName)
                {
                    return wS;
                }
            }

            return null;
        }
    }
}
