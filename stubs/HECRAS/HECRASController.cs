// Stand-in for HEC-RAS's controller (the COM class HECRASController, ProgID RAS41.HECRASController), the outside
// program that opens a HEC-RAS project and computes its current plan. Called members only (002's RunRAS). It computes
// no hydraulics: Compute_CurrentPlan checks that the project's current plan and the geometry and flow files the plan
// names are there, records the run in the plan's computation messages file (<project>.<plan>.computeMsgs.txt) and
// reports completion; it writes no results.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace RAS41
{
    [ComVisible(true), ProgId("RAS41.HECRASController")]
    public class HECRASController
    {
        private string project;

        /// <summary>Opens the project (its .prj file).</summary>
        public void Project_Open(string ProjectFileName)
        {
            if (!File.Exists(ProjectFileName)) throw new FileNotFoundException("HEC-RAS project not found.", ProjectFileName);
            project = ProjectFileName;
        }

        /// <summary>The plan file of the open project's current plan (its "Current Plan=" line), "" when none.</summary>
        public string CurrentPlanFile()
        {
            string plan = Value(project, "Current Plan");
            return plan == "" ? "" : Path.ChangeExtension(project, "." + plan);
        }

        /// <summary>Computes the current plan: false with the reasons in Msg when the plan or a file it names is
        /// missing; else records the run and gives its messages.</summary>
        public bool Compute_CurrentPlan(ref int nmsg, ref string[] Msg)
        {
            var msgs = new List<string>();
            string planFile = project == null ? "" : CurrentPlanFile();
            if (project == null) msgs.Add("No project is open.");
            else if (planFile == "") msgs.Add("The project " + project + " has no current plan.");
            else if (!File.Exists(planFile)) msgs.Add("Plan file " + planFile + " not found.");
            else
            {
                foreach (var key in new[] { "Geom File", "Flow File" })
                {
                    string ext = Value(planFile, key);
                    if (ext == "") msgs.Add("The plan " + planFile + " names no " + key + ".");
                    else if (!File.Exists(Path.ChangeExtension(project, "." + ext))) msgs.Add(key + " " + Path.ChangeExtension(project, "." + ext) + " not found.");
                }
            }
            bool done = msgs.Count == 0;
            if (done)
            {
                msgs.Add("Plan '" + Value(planFile, "Plan Title") + "' (" + Path.GetFileName(planFile) + "): geometry " + Value(planFile, "Geom File") +
                         ", flow " + Value(planFile, "Flow File") + ".");
                msgs.Add("Run recorded at " + DateTime.Now.ToString("dd MMM yyyy HH:mm:ss") + " by the HEC-RAS stand-in (no hydraulic results).");
                File.WriteAllLines(planFile + ".computeMsgs.txt", msgs);
            }
            nmsg = msgs.Count;
            Msg = msgs.ToArray();
            return done;
        }

        public void Project_Close() { project = null; }

        public void QuitRas() { project = null; }

        // The value of a "Key=value" line of a HEC-RAS text file ("" when the file or the line is not there).
        private static string Value(string file, string key)
        {
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return "";
            foreach (var line in File.ReadAllLines(file))
            {
                int i = line.IndexOf('=');
                if (i > 0 && string.Equals(line.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase)) return line.Substring(i + 1).Trim();
            }
            return "";
        }
    }
}
