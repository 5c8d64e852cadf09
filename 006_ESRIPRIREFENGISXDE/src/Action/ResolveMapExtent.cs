/*
 * Computes one bounding extent over every dataset extent in the exported workspace XML and returns
 * it as an XML fragment. Execute reads the navigator and an optional target from the parameter
 * collection. It scans XMin, YMin, XMax and YMax nodes in four separate passes, keeping the
 * smallest minimums and largest maximums in instance fields. Each coordinate has its own flag
 * recording whether a value has been seen yet. The fragment is then appended to the collection as
 * an output parameter named MapExtent.
 */
using System;
using System.Linq;
using System.Text;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;
using System.Xml.XPath;
using ESRI.PRIREFEN.GISXDE.Model;

namespace ESRI.PRIREFEN.GISXDE.Action
{
    class ResolveMapExtent:GDEAction
    {
        #region Constants
        /// <summary>
        /// The leading // matches WorkspaceDefinition at any depth, so extents of every data
        /// element in the document are included.
        /// </summary>
        private const String ALL_MINX_XPATH = "//WorkspaceDefinition/DatasetDefinitions/DataElement/Extent/XMin";
        private const String ALL_MINY_XPATH = "//WorkspaceDefinition/DatasetDefinitions/DataElement/Extent/YMin";
        private const String ALL_MAXX_XPATH = "//WorkspaceDefinition/DatasetDefinitions/DataElement/Extent/XMax";
        private const String ALL_MAXY_XPATH = "//WorkspaceDefinition/DatasetDefinitions/DataElement/Extent/YMax";
        #endregion
        #region Members
        private GDEActionType m_gdeType= GDEActionType.Unknown;

        private GDEWorkspace gdeWS;
        /// <summary>
        /// Running extremes and their flags live on the instance and are never reset. Calling
        /// Execute twice on one object folds in the earlier results; the factory creates a new
        /// object per call.
        /// </summary>
        private Double m_dMinx;
        private Double m_dMiny;
        private Double m_dMaxx;
        private Double m_dMaxy;
        private bool m_bMinxSet;
        private bool m_bMinySet;
        private bool m_bMaxxSet;
        private bool m_bMaxySet;
        #endregion

        #region Properties

      
        internal override GDEActionType GDEType
        {
            get
            {
                return m_gdeType;
            }
            set
            {
                m_gdeType = value;
            }
        }

        
        internal override GDEWorkspace Workspace
        {
            get
            {
                return this.gdeWS;
            }
            set
            {
                this.gdeWS = value;
            }
        }

        #endregion

        #region Methods

        
        internal override GDEParameters Execute(GDEParameters parameters)
        {
            if (parameters == null)
                return null;
            XPathNavigator wsXPathNavigator = null;
            // Target defaults to empty, which selects the element form of the output.
            String target = "";
            if (GDEType == GDEActionType.Unknown)
                return null;
            GDEParameter param = parameters.Find("WSXPathNavigator");
            if (param != null)
            {
                wsXPathNavigator = (XPathNavigator)param.Value;
            }
            param = parameters.Find("Target");
            if (param != null)
            {
                target = (String)param.Value;
            }
            // Only the navigator is required; a missing target is allowed.
            if (wsXPathNavigator == null)
                return null;
            GDEPropertyXPath minXPathXpath = new GDEPropertyXPath(ALL_MINX_XPATH);
            // When no node matches or the XPath fails, that coordinate keeps its current value, 0
            // on a new instance, and still appears in the output.
            XPathNodeIterator minXPathNI = GDEAction.ProcessPropertyXpath(wsXPathNavigator, minXPathXpath);
            if (minXPathNI != null)
            {                
                while (minXPathNI.MoveNext())
                {
                    String valS = minXPathNI.Current.Value;
                    Double val = 0;
                    try
                    {
                        // Double.Parse uses the current culture, and an unparsable value leaves
                        // val at 0, which still takes part in the minimum. XMin values 10, 5 and
                        // abc give 10, then 5, then 0.
                        val = Double.Parse(valS);
                    }
                    catch
                    { }
                    // The first value seen seeds the minimum.
                    if (!m_bMinxSet)
                        m_dMinx = val;
                    // Setting the flag after the seed check means the comparison below first runs
                    // against the seeded value itself, where val < val is false.
                    m_bMinxSet = true;
                    if (val < m_dMinx)
                        m_dMinx = val;
                }
            }
            GDEPropertyXPath minYPathXpath = new GDEPropertyXPath(ALL_MINY_XPATH);
            XPathNodeIterator minYPathNI = GDEAction.ProcessPropertyXpath(wsXPathNavigator, minYPathXpath);
            if (minYPathNI != null)
            {
                while (minYPathNI.MoveNext())
                {
                    String valS = minYPathNI.Current.Value;
                    Double val = 0;
                    try
                    {
                        val = Double.Parse(valS);
                    }
                    catch
                    { }
                    if (!m_bMinySet)
                        m_dMiny = val;
                    m_bMinySet = true;
                    if (val < m_dMiny)
                        m_dMiny = val;
                }
            }
            GDEPropertyXPath maxXPathXpath = new GDEPropertyXPath(ALL_MAXX_XPATH);
            XPathNodeIterator maxXPathNI = GDEAction.ProcessPropertyXpath(wsXPathNavigator, maxXPathXpath);
            if (maxXPathNI != null)
            {
                while (maxXPathNI.MoveNext())
                {
                    String valS = maxXPathNI.Current.Value;
                    Double val = 0;
                    try
                    {
                        val = Double.Parse(valS);
                    }
                    catch
                    { }
                    // Same first-value seeding as the minimums, applied to the maximums.
                    if (!m_bMaxxSet)
                        m_dMaxx = val;
                    m_bMaxxSet = true;
                    // Maximums use > so the largest value wins; XMax values 3 and 8 give 8.
                    if (val > m_dMaxx)
                        m_dMaxx = val;
                }
            }
            GDEPropertyXPath maxYPathXpath = new GDEPropertyXPath(ALL_MAXY_XPATH);
            XPathNodeIterator maxYPathNI = GDEAction.ProcessPropertyXpath(wsXPathNavigator, maxYPathXpath);
            if (maxYPathNI != null)
            {
                while (maxYPathNI.MoveNext())
                {
                    String valS = maxYPathNI.Current.Value;
                    Double val = 0;
                    try
                    {
                        val = Double.Parse(valS);
                    }
                    catch
                    { }
                    if (!m_bMaxySet)
                        m_dMaxy = val;
                    m_bMaxySet = true;
                    if (val > m_dMaxy)
                        m_dMaxy = val;
                }
            }
            StringBuilder mapExtentSb = new StringBuilder();
            // Only a target equal to attribute, in any case, gives the single-element form with
            // coordinates as attributes; any other value gives child elements.
            if (target.ToLower().CompareTo("attribute") == 0)
            {
                mapExtentSb.Append("<MapExtent ");
                // The doubles are concatenated with the current culture's formatting, so the
                // decimal separator in the fragment follows that culture.
                mapExtentSb.Append(" Minx=\"" + m_dMinx + "\"");
                mapExtentSb.Append(" Miny=\"" + m_dMiny + "\"");
                mapExtentSb.Append(" Maxx=\"" + m_dMaxx + "\"");
                mapExtentSb.Append(" Maxy=\"" + m_dMaxy + "\"");
                mapExtentSb.Append("/>");
            }
            else
            {
                mapExtentSb.Append("<MapExtent>");
                mapExtentSb.Append("<Minx>" + m_dMinx + "</Minx>");
                mapExtentSb.Append("<Miny>" + m_dMiny + "</Miny>");
                mapExtentSb.Append("<Maxx>" + m_dMaxx + "</Maxx>");
                mapExtentSb.Append("<Maxy>" + m_dMaxy + "</Maxy>");
                mapExtentSb.Append("</MapExtent>");
            }
            param = new GDEParameter();
            param.Direction = GDEParameterDirection.output;
            param.Name = "MapExtent";
            param.Value = mapExtentSb.ToString();
            // The output is appended to the caller's collection, and the same collection is
            // returned.
            parameters.Add(param);            
            return parameters;
        }
        #endregion
    }
}
