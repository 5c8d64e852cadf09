/*
 * Groups the model's datasets by workspace, keeping one GDEWorkspaceExport per matching workspace
 * and registering each dataset name with it. The constructor walks gdeModel.Datasets in order,
 * looks up each dataset's workspace by name, reuses an existing export through Find, and sets the
 * dataset's status to true only after its name is found.
 */
using System.Collections.ObjectModel;

using ESRI.PRIREFEN.GISXDE.Model;
using ESRI.PRIREFEN.GISXDE.Config;

namespace ESRI.PRIREFEN.GISXDE.Workspace
{
    /// <summary>
    /// GDE Workspace Export collections
    /// </summary>
    public class GDEWorkspaceExports : Collection<GDEWorkspaceExport>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="GDEWorkspaceExports"/> class.
        /// </summary>
        /// <param name="gdeModel">The gde model.</param>
        internal GDEWorkspaceExports(GDEModel gdeModel)
        {
            if (gdeModel.Datasets == null || gdeModel.Datasets.Count == 0)
                return;

            if (!gdeModel.IsValid)
            {
                gdeModel.GxDEConfig.AddErrorMessage("GXDE model is invalid");
                return;
            }

            for (int i = 0; i < gdeModel.Datasets.Count; i++)
            {
                GXDEDataset gxd = gdeModel.Datasets[i];
                // Status is cleared first, so a dataset whose lookup fails stays marked false.
                gxd.setStatus(false);
                GDEWorkspace gdeWS = gdeModel.FindGDEWorkspace(gxd.WorkspaceName);
                if (gdeWS == null)
                {
                    gdeModel.GxDEConfig.AddErrorMessage("GXDE Workspace is not found : " + gxd.Name);
                    // Returning here stops the loop, so later datasets are never processed or
                    // flagged.
                    return;
                }

                GDEWorkspaceExport wsExport = Find(gdeWS);
                if (wsExport == null)
                {
                    wsExport = new GDEWorkspaceExport(gdeWS);
                    this.Add(wsExport);
                }

                try
                {
                    // AddDataset throws when the name is missing from the workspace; the catch
                    // below logs it as informative and the loop continues.
                    wsExport.AddDataset(gxd.Name);
                    gxd.setStatus(true);
                    gdeModel.Datasets[i] = gxd;
                }
                catch (System.Exception exc)
                {
                    gdeModel.GxDEConfig.AddInformativeMessage(exc.Message);
                }
            }
        }

        /// <summary>
        /// Finds the specified gde workspace.
        /// </summary>
        /// <param name="gdeWS">The gde workspace.</param>
        /// <returns></returns>
        public GDEWorkspaceExport Find(GDEWorkspace gdeWS)
        {
            if (gdeWS == null)
                return null;

            foreach (GDEWorkspaceExport wsExport in this)
            {
                // GDEWorkspace.Equals compares name, type and IsValid, so separate instances with
                // equal values share one export.
                if (gdeWS.Equals(wsExport.GDEWorkspace))
                {
                    return wsExport;
                }
            }

            return null;
        }
    }
}
