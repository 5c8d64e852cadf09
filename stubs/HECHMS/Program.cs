// Stand-in for HEC-HMS, the outside program 002's RunHMS starts as "HEC-HMS.exe -s <script>" (beside the part). It
// reads the script's OpenProject("name", "folder") and Compute("run") lines, checks that the project (<name>.hms) and
// the run (a "Run: <run>" block of <name>.run) are there, records each run in the project folder's <run>.log and
// prints its completion; it computes no hydrology and writes no results (no DSS file). Exit code 0 when every
// command of the script could be carried out, 1 (with the reason printed) otherwise.
using System;
using System.IO;
using System.Text.RegularExpressions;

namespace HECHMS
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int s = Array.FindIndex(args, a => a == "-s" || a == "-script");
            if (s < 0 || s + 1 >= args.Length || !File.Exists(args[s + 1]))
            {
                Console.WriteLine("ERROR: no script given (HEC-HMS -s <script>).");
                return 1;
            }
            string name = null, folder = null;
            foreach (var line in File.ReadAllLines(args[s + 1]))
            {
                var open = Regex.Match(line, @"^\s*OpenProject\(\s*""([^""]*)""\s*,\s*""([^""]*)""\s*\)");
                var compute = Regex.Match(line, @"^\s*Compute\(\s*""([^""]*)""\s*\)");
                if (open.Success)
                {
                    name = open.Groups[1].Value;
                    folder = open.Groups[2].Value;
                    if (!File.Exists(Path.Combine(folder, name + ".hms")))
                    {
                        Console.WriteLine("ERROR: project " + Path.Combine(folder, name + ".hms") + " not found.");
                        return 1;
                    }
                    Console.WriteLine("NOTE: opened project " + name + ".");
                }
                else if (compute.Success)
                {
                    string run = compute.Groups[1].Value;
                    string runFile = folder == null ? null : Path.Combine(folder, name + ".run");
                    if (runFile == null || !File.Exists(runFile) || !Regex.IsMatch(File.ReadAllText(runFile), @"(?m)^Run:\s*" + Regex.Escape(run) + @"\s*$"))
                    {
                        Console.WriteLine("ERROR: run " + run + " not found" + (runFile == null ? " (no project open)." : " in " + runFile + "."));
                        return 1;
                    }
                    string note = "NOTE: run " + run + " of project " + name + " recorded at " + DateTime.Now.ToString("dd MMM yyyy HH:mm:ss") +
                                  " by the HEC-HMS stand-in (no hydrologic results).";
                    File.AppendAllText(Path.Combine(folder, run + ".log"), note + Environment.NewLine);
                    Console.WriteLine(note);
                    Console.WriteLine("NOTE: compute of run " + run + " completed.");
                }
            }
            return 0;
        }
    }
}
