/*
 * Base type for actions that read values out of an exported workspace XML through XPath. Each
 * subclass carries its action type and workspace. Its Execute reads inputs from a shared parameter
 * collection and appends its outputs to that same collection. The static helpers look up an XPath
 * template in a properties document and run compiled expressions against a workspace navigator
 * with the esri prefix registered. Every failure in these helpers is turned into 0, null or an
 * empty string instead of an exception.
 */
using System;
using System.Linq;
using System.Xml;
using System.Xml.XPath;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;
using ESRI.PRIREFEN.GISXDE.Model;

namespace ESRI.PRIREFEN.GISXDE.Action
{
    abstract class GDEAction
    {
        

        public static XmlNamespaceManager xmlNSManager;


        #region Properties

        
        internal abstract GDEActionType GDEType
        {
            get;
            set;
        }

        
        internal abstract GDEWorkspace Workspace
        {
            get;
            set;
        }

        #endregion
        internal abstract GDEParameters Execute(GDEParameters parameters);
        /// <summary>
        /// Looks up the XPath stored for a data property, source and type, trying shape type All
        /// first and then the given shape type. A node's text is used only when exactly one node
        /// matches, so zero or several matches on both tries give an empty string. Passing All as
        /// shapeType simply repeats the same query.
        /// </summary>
        internal static String RetrievePropertyXpath(String dataProperty, String dataSource, String dataType, String shapeType, XmlDocument Properties)
        {
            String xPath = "";                       
            GXDEConstants.PropertyXpaths propXpath=new GXDEConstants.PropertyXpaths();
            propXpath.SetDataProperty(dataProperty);
            propXpath.SetDataSource(dataSource);
            propXpath.SetDataType(dataType);
            propXpath.SetShapeType("All");
            XmlNodeList propNodeList = Properties.SelectNodes(propXpath.LocationXpath);
            if (propNodeList.Count == 1)
            {
                XmlNode propNodeValue = propNodeList.Item(0);
                xPath = propNodeValue.InnerText;
            }
            else
            {
                propXpath.SetShapeType(shapeType);
                propNodeList = Properties.SelectNodes(propXpath.LocationXpath);
                if (propNodeList.Count == 1)
                {
                    XmlNode propNodeValue = propNodeList.Item(0);
                    xPath = propNodeValue.InnerText;
                }
            }          
            return xPath;
        }
        internal static int ProcessPropertyCountXpath(XPathNavigator wsXPathNavigator, GDEPropertyXPath gdePropXpath)
        {
            if (gdePropXpath == null)
                return 0;
            // A false result from Compile, like a null template or navigator, gives 0 before any
            // evaluation is tried.
            if (!gdePropXpath.Compile())
                return 0;
            if (wsXPathNavigator == null)
                return 0;
            try
            {
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(wsXPathNavigator.NameTable);
                nsmgr.AddNamespace("esri", GXDEConstants.XMLNameSpace.esriNS);
                // Evaluate returns an object, and the cast to Double succeeds only for numeric
                // expressions such as count(). Any failure, including a non-numeric result, falls
                // to the catch and yields 0. The cast to Int32 truncates, so 3.9 becomes 3.
                Double i = (Double)wsXPathNavigator.Evaluate(gdePropXpath.XPath, nsmgr);
                return (Int32)i;
            }
            catch { }
            return 0;
        
        }
        internal static XPathNodeIterator ProcessPropertyXpath(XPathNavigator wsXPathNavigator, GDEPropertyXPath gdePropXpath)
        {
            if (gdePropXpath == null)
                return null;
            if (!gdePropXpath.Compile())
                return null;
            if (wsXPathNavigator == null)
                return null;
            try
            {  
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(wsXPathNavigator.NameTable);
                nsmgr.AddNamespace("esri", GXDEConstants.XMLNameSpace.esriNS);
                // The esri prefix registered above lets template XPaths use esri-qualified names;
                // a null return means bad input or a failed Select.
                return wsXPathNavigator.Select(gdePropXpath.XPath, nsmgr);
            }
            catch { }
            return null;
        
        }
    }
}
