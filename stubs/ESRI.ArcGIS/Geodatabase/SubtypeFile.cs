// Helper of the stand-in (not a host type): the subtypes of a geodatabase table or feature class (ISubtypes).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The subtypes of a table of a geodatabase folder, kept in the text file &lt;name&gt;.subtypes beside its
    /// data, one setting a line, tab-separated: "Field &lt;subtype field&gt;", "Default &lt;code&gt;",
    /// "Subtype &lt;code&gt; &lt;name&gt;" and "Domain &lt;code&gt; &lt;field&gt; &lt;domain name&gt;" (a domain of the
    /// workspace that a field takes in that subtype). A shapefile or dBASE table has none.</summary>
    internal class SubtypeFile
    {
        internal string Field = "";
        internal int Default;
        internal readonly SortedDictionary<int, string> Subtypes = new SortedDictionary<int, string>();
        internal readonly List<string[]> Domains = new List<string[]>();

        private static string PathOf(Table t) { return Path.Combine(t.Folder, t.DatasetName + ".subtypes"); }

        internal static SubtypeFile Read(Table t)
        {
            var s = new SubtypeFile();
            var path = PathOf(t);
            if (!t.Ws.IsGdb || !File.Exists(path)) return s;
            foreach (var a in File.ReadAllLines(path).Select(l => l.Split('\t')))
            {
                switch (a[0])
                {
                    case "Field": s.Field = a[1]; break;
                    case "Default": s.Default = int.Parse(a[1]); break;
                    case "Subtype": s.Subtypes[int.Parse(a[1])] = a[2]; break;
                    case "Domain": s.Domains.Add(new[] { a[1], a[2], a[3] }); break;
                }
            }
            return s;
        }

        internal void Write(Table t)
        {
            if (!t.Ws.IsGdb) return;
            var lines = new List<string> { "Field\t" + Field, "Default\t" + Default };
            lines.AddRange(Subtypes.Select(kv => "Subtype\t" + kv.Key + "\t" + kv.Value));
            lines.AddRange(Domains.Select(d => "Domain\t" + string.Join("\t", d)));
            File.WriteAllLines(PathOf(t), lines);
        }

        /// <summary>The name of the domain the field takes in the subtype, or null where none is set.</summary>
        internal string DomainName(int code, string field)
        {
            var d = Domains.FirstOrDefault(x => x[0] == code.ToString() && string.Equals(x[1], field, StringComparison.OrdinalIgnoreCase));
            return d == null ? null : d[2];
        }
    }
}
