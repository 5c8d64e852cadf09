// Stand-in for the host's geoprocessing tool Copy (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System.IO;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>Copy (in_data, out_data): copies a dataset to the output path, a workspace (a folder) with all it
        /// holds, a feature class, table or raster as its files (every file of its name, whatever the extension).</summary>
        private IGeoProcessorResult ToolCopy(string name, IVariantArray values)
        {
            string from = CopyPath(values, 0), to = CopyPath(values, 1);
            if (Directory.Exists(from))
            {
                foreach (var dir in Directory.GetDirectories(from, "*", SearchOption.AllDirectories)) Directory.CreateDirectory(Path.Combine(to, dir.Substring(from.Length + 1)));
                Directory.CreateDirectory(to);
                foreach (var file in Directory.GetFiles(from, "*", SearchOption.AllDirectories)) File.Copy(file, Path.Combine(to, file.Substring(from.Length + 1)), true);
                return Done(name);
            }
            string folder = Path.GetDirectoryName(from), stem = Path.GetFileNameWithoutExtension(from);
            var files = Directory.Exists(folder) ? Directory.GetFiles(folder, stem + ".*") : new string[0];
            if (files.Length == 0) throw Failure(name, "The input " + Text(values, 0) + " does not exist.");
            foreach (var file in files)
                File.Copy(file, Path.Combine(Path.GetDirectoryName(to), Path.GetFileNameWithoutExtension(to) + Path.GetExtension(file)), true);
            return Done(name);
        }

        /// <summary>A value's catalog path (a value's text, a dataset's workspace path and name), with "/".</summary>
        private static string CopyPath(IVariantArray values, int index)
        {
            object v = values == null || index >= values.Count ? null : values.Element(index);
            string path = v is IGPValue g ? g.GetAsText() : v is IDataset d ? Path.Combine(d.Workspace.PathName, d.Name) : Text(values, index);
            return path.Replace('\\', '/').TrimEnd('/');
        }
    }
}
