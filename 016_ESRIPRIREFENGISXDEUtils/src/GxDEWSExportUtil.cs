/*
 * Gives each workspace export in a collection a parsed XPathDocument, either by exporting it to
 * XML and parsing that file or by assigning one supplied document. Exports that already hold a
 * document are left unchanged, and a null or empty collection is ignored.
 */
using System.Xml.XPath;

using ESRI.PRIREFEN.GISXDE.Workspace;

namespace ESRI.PRIREFEN.GISXDE.Utils
{
    public class GxDEWSExportUtil
    {
        #region Public Static Methods

        public static void PrepareGxdeWorkspaces(
            GDEWorkspaceExports gdeWSExports)
        {
            if (gdeWSExports == null || gdeWSExports.Count == 0) { return; }

            foreach (GDEWorkspaceExport gdeWSExport in gdeWSExports)
            {
                // Only exports without a document are exported, so repeat calls do no extra work.
                if (gdeWSExport.XPathDocument == null)
                {
                    string xmlFile = gdeWSExport.ExportToFile();
                    gdeWSExport.XPathDocument = new XPathDocument(xmlFile);
                }
            }
        }

        public static void PrepareGxdeWorkspaces(
            GDEWorkspaceExports gdeWSExports, XPathDocument gdbXML)
        {
            if (gdeWSExports == null || gdeWSExports.Count == 0) { return; }
            foreach (GDEWorkspaceExport gdeWSExport in gdeWSExports)
            {
                if (gdeWSExport.XPathDocument == null)
                {
                    // Every export that lacked a document receives this same instance.
                    gdeWSExport.XPathDocument = gdbXML;
                }
            }
        }

        #endregion

    }//End
}
