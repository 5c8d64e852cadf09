// Stand-in for the host's geoprocessing tool Frequency (analysis) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using System.Linq;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>Frequency (in_table, out_table, frequency fields ";"-separated, summary fields ";"-separated): a new
        /// table with a row for each set of values of the frequency fields: FREQUENCY (the rows of that set), the
        /// frequency fields and the sum of each summary field under its own name; made as Statistics makes its table.</summary>
        private IGeoProcessorResult ToolFrequency(string name, IVariantArray values)
        {
            var sums = Text(values, 3).Split(';').Select(f => f.Trim()).Where(f => f.Length > 0).Select(f => f + " SUM");
            return Summarize(name, values, string.Join(";", sums), Text(values, 2), true);
        }
    }
}
