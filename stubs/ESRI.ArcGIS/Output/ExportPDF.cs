// Stand-in for the host's type ESRI.ArcGIS.Output.ExportPDF.
using System.Text;

namespace ESRI.ArcGIS.Output
{
    /// <summary>Writes a one-page blank PDF of the page size.</summary>
    public class ExportPDF : ExportBase
    {
        protected override void Write(string path, int width, int height)
        {
            // The page has no content stream, so nothing drawn appears; the host's ExportPDF
            // writes what was drawn.
            string[] objs = {
                "<</Type/Catalog/Pages 2 0 R>>",
                "<</Type/Pages/Kids[3 0 R]/Count 1>>",
                "<</Type/Page/Parent 2 0 R/MediaBox[0 0 " + Points(width) + " " + Points(height) + "]>>" };
            var sb = new StringBuilder("%PDF-1.4\n");
            var xref = new StringBuilder("xref\n0 " + (objs.Length + 1) + "\n0000000000 65535 f \n");
            for (int i = 0; i < objs.Length; i++)
            {
                xref.Append(sb.Length.ToString("D10")).Append(" 00000 n \n");
                sb.Append(i + 1).Append(" 0 obj\n").Append(objs[i]).Append("\nendobj\n");
            }
            int start = sb.Length;
            sb.Append(xref).Append("trailer\n<</Size " + (objs.Length + 1) + "/Root 1 0 R>>\nstartxref\n" + start + "\n%%EOF\n");
            WriteText(path, sb.ToString());
        }
    }
}
