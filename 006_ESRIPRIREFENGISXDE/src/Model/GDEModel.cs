/*
 * Builds an in-memory tree of GDEElement nodes from an exporter configuration, fills in the
 * settings that children inherit, binds workspace XML documents to the nodes, runs a query for
 * each node and writes the tree out as XML. The constructor runs Build, which reads the workspaces
 * and element paths and then pushes DataLocation, DatasetName and Origin down the tree. Queries
 * return nothing for nodes with no bound document, so SetXmlWorkspace has to be called for each
 * workspace document before ProcessValues; a Serialize method comes last. GDEDomainValue pairs a
 * compiled query with its result, and GDEPoint and GDEPoints turn a stored geometry node into
 * coordinate XML.
 */
using System;
using System.Text;
using System.Collections.ObjectModel;
using System.Threading;

using System.IO;
using ESRI.PRIREFEN.GISXDE.Workspace;
using ESRI.PRIREFEN.GISXDE.Action;
using ESRI.PRIREFEN.GISXDE.XmlUtils;
using ESRI.PRIREFEN.GISXDE.Config;
using System.Xml;
using System.Xml.XPath;


namespace ESRI.PRIREFEN.GISXDE.Model
{
    /// <summary>
    /// Holds the element tree rooted at m_Model, the workspace list and the dataset list. The
    /// private recursive passes all walk the same tree and change its nodes in place, so the order
    /// set in Build and ProcessValues decides which inherited values later steps can see.
    /// </summary>
    class GDEModel
    {
        /// <summary>
        /// Root of the element tree. BuildElements assigns it when it meets a path with exactly one
        /// slash, and it stays null until then; every later pass starts from it.
        /// </summary>
        private GDEElement m_Model;
        private GXDEExporterConfig m_oGXDEConfig;
        /// <summary>
        /// Passed as the maximum stack size when Serialize(string) and SerializeTo create the
        /// writer thread. If creating or starting that thread throws, a thread with the default
        /// stack is tried instead.
        /// </summary>
        private int m_ThreadStackSize = GXDEConstants.ExportThreadDefaultStackSize;//Needs to be run in a thread because of the recursion to big for Longhorn machines
        private GDEWorkspaces m_oGDEWkspaces = new GDEWorkspaces();
        /// <summary>
        /// SetDatasetName fills this with one entry per dataset name and workspace pair. Duplicates
        /// are skipped through Collection.Contains, which relies on GXDEDataset's Equals, so
        /// duplicates are only caught as far as that equality allows.
        /// </summary>
        private Collection<GXDEDataset> m_oDatasets = new Collection<GXDEDataset>();
        /// <summary>
        /// The tree is built during construction. If the configuration is null or invalid, Build
        /// returns at once, so m_Model stays null and both lists stay empty.
        /// </summary>
        internal GDEModel(GXDEExporterConfig oGXDEConfig)
        {
            m_oGXDEConfig = oGXDEConfig;
            Build();
        }

        /// <summary>
        /// True only when every workspace reports valid, and also true when there are no
        /// workspaces. BuildWorkspaces keeps invalid workspaces, so this is where they show up.
        /// </summary>
        public bool IsValid
        {
            get
            {
                foreach (GDEWorkspace wksp in m_oGDEWkspaces)
                {
                    if (!wksp.IsValid)
                        return false;
                }
                return true;
            }
        }
        /// <summary>
        /// The stack size of the thread writing the model
        /// </summary>
        public int StackSize
        {
            get { return m_ThreadStackSize; }
            // Read only when the writer thread is created, so it must be set before
            // Serialize(string) or SerializeTo is called to have any effect.
            internal set { m_ThreadStackSize = value; }
        }
        public Collection<GXDEDataset> Datasets
        {
            get { return m_oDatasets; }
        }

        public GXDEExporterConfig GxDEConfig
        {
            get { return m_oGXDEConfig; }
        }

        public GDEWorkspaces GDEWorkspaces
        {
            get { return m_oGDEWkspaces; }
            // A null assignment is ignored, so the collection read by IsValid and ProcessValues is
            // never null.
            internal set { if (value != null) m_oGDEWkspaces = value; }
        }
        #region internal methods
        /// <summary>
        /// The depth of an element path is its count of '/' characters: "/A" gives 1, which is the
        /// root, and "/A/B/C" gives 3; null or empty gives -1. A path without a leading slash, such
        /// as "A/B", also counts 1 and would become a root in BuildElements.
        /// </summary>
        private int RetrieveLevel(string sNodeXpath)
        {
            if (sNodeXpath == null || sNodeXpath.Length == 0) return -1;
            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex("/");
            System.Text.RegularExpressions.MatchCollection matches = regex.Matches(sNodeXpath);
            return matches.Count;
        }
        /// <summary>
        /// this method create the GDEWorkspaces from a an XmlNodeList
        /// </summary>
        /// <param name="nodelst"></param>
        private void BuildWorkspaces(XmlNodeList nodelst)
        {
            if (nodelst == null)
                return;
            GxDEConfig.AddInformativeMessage("Creating workspace to export GIS data...");
            foreach (XmlNode node in nodelst)
            {
                if (node.NodeType != XmlNodeType.Element) continue;
                string sName = XMLFile.SafeGetAttribute(node, GXDEConstants.ConfigXmlSchema.WorkspaceAttrName);
                string sNodeName = node.LocalName;
                // Only workspace-named elements that have content are used. The GDEWorkspace is
                // built from the first child node alone, so the connection description has to be
                // that first child.
                if (sNodeName == GXDEConstants.ConfigXmlSchema.WorkspaceNodeName && node.HasChildNodes)
                {
                    GDEWorkspace oGDEWkspace = new GDEWorkspace(node.FirstChild);
                    oGDEWkspace.Name = sName;
                    if (!oGDEWkspace.IsValid)
                        GxDEConfig.AddWarningMessage("Workspace " + oGDEWkspace.Name + " is invalid. ");
                    else GxDEConfig.AddInformativeMessage("Workspace for " + oGDEWkspace.ConnectionParameters.Location + " had been created");
                    // An invalid workspace is still added after the warning, so IsValid later
                    // returns false instead of the workspace being left out.
                    m_oGDEWkspaces.Add(oGDEWkspace);
                } //end of if
            }//end of foreach workspacelist
        }// end of BuiltWorkspaces

        /// <summary>
        /// this method create the elements from an XmlNodeList
        /// </summary>
        /// <param name="nodelst"></param>
        private void BuildElements(XmlNodeList nodelst)
        {
            if (nodelst == null)
                return;
            foreach (XmlNode node in nodelst)
            {
                // Each entry's text is an absolute path into the Configuration document. The path
                // is used to find the configuration node, becomes the element's Key, and gives the
                // element's depth and its parent.
                string sNodeXpath = node.InnerText;
                XmlNode nodeXmlConfig = m_oGXDEConfig.Configuration.SelectSingleNode(sNodeXpath);
                int iElementLevel = RetrieveLevel(sNodeXpath);
                GDEElement gdeElt = new GDEElement(nodeXmlConfig);
                gdeElt.Level = iElementLevel;
                gdeElt.Key = sNodeXpath;
                // Entries must come root first and parents before children. A depth-1 path becomes
                // the root, and a later depth-1 path replaces it; every deeper path is attached by
                // searching the tree built so far, starting at m_Model.
                if (iElementLevel == 1)
                    m_Model = gdeElt;
                else
                {
                    // The parent key is the path up to its last slash, e.g. "/A/B/C" gives "/A/B".
                    // If no element with that Key exists yet, this element is dropped without any
                    // message.
                    string sParentKey = sNodeXpath.Substring(0, sNodeXpath.LastIndexOf('/'));
                    GDEElement gdeParentElt = m_Model.Find(sParentKey);
                    if (gdeParentElt != null)
                    {
                        gdeElt.Parent = gdeParentElt;
                        gdeParentElt.Elements.Add(gdeElt);
                    }
                }

            }

        }

        /// <summary>
        /// Process the values of the GDEElement 
        /// Event if the model is valid, some value still need to be defined, 
        /// this method is responsible for setting those values.
        /// It goes through the model and fill the required values then build 
        /// the XPath statement required to query the workspace dataset to return a valid value
        /// </summary>
        /// <param name="GDEElt"></param>
        private void PrepareElements(GDEElement GDEElt)
        {
            // Only the children of the given node serve as sources, so the root's own values are
            // never pushed down. Each Set call fills its own subtree, and this loop still recurses
            // into every child, so nodes can be visited again. A revisit changes no value, because
            // only empty or Unknown values are filled, but SetDatasetName registers datasets
            // again, subject to its Contains check.
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                // SetDataLocation runs before SetDatasetName for the same element, so the datasets
                // registered there already carry the inherited location as their WorkspaceName.
                if (gdeElt.DataLocation != "")
                    SetDataLocation(gdeElt);
                if (gdeElt.DatasetName != "")
                    SetDatasetName(gdeElt);
                if (gdeElt.Origin != GDEElementCategory.Unknown)
                    SetOrigin(gdeElt);
                PrepareElements(gdeElt);
            }
        }

        /// <summary>
        /// The parent really defines the data node, that's why the data source and information are inherited from their parents
        /// unless they already have specific values. 
        /// </summary>
        /// <param name="GDEElt"></param>
        private void SetDataLocation(GDEElement GDEElt)
        {
            // The first loop only checks whether any direct child lacks a location. If none does,
            // the subtree is not walked here; deeper nodes are reached later through
            // PrepareElements's own recursion, with their nearer ancestor as the source.
            bool bParentFound = false;
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                if (gdeElt.DataLocation.Length == 0)
                {
                    bParentFound = true;
                    break;
                }
            }
            if (bParentFound)
            {
                // Example: A has location "ws1", with children B ("") and C ("ws2"). B becomes
                // "ws1" and both are walked, so B's empty children take "ws1" and C's empty
                // children take "ws2".
                foreach (GDEElement gdeElt in GDEElt.Elements)
                {
                    if (gdeElt.DataLocation.Length == 0)
                        gdeElt.DataLocation = GDEElt.DataLocation;
                    SetDataLocation(gdeElt);
                }
            }
        }
        /// <summary>
        /// The parent really defines the data node, that's why the data source and information are inherited from their parents
        /// unless they already have specific values. 
        /// </summary>
        /// <param name="GDEElt"></param>
        private void SetDatasetName(GDEElement GDEElt)
        {
            // Same two-pass shape as SetDataLocation. Nothing happens unless at least one direct
            // child has an empty name; then every child, named or not, is registered and walked.
            bool bParentFound = false;
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                if (gdeElt.DatasetName.Length == 0)
                {
                    bParentFound = true;
                    break;
                }
            }
            if (bParentFound)
            {
                foreach (GDEElement gdeElt in GDEElt.Elements)
                {
                    // Only the children with an empty dataset name take the parent's; the others
                    // keep their own. Each (name, location) pair is registered as a dataset.
                    if (gdeElt.DatasetName.Length == 0)
                        gdeElt.DatasetName = GDEElt.DatasetName;
                    GXDEDataset oDataset = new GXDEDataset();
                    oDataset.Name = gdeElt.DatasetName;
                    oDataset.WorkspaceName = gdeElt.DataLocation;
                    if (!m_oDatasets.Contains(oDataset))
                        m_oDatasets.Add(oDataset);
                    SetDatasetName(gdeElt);
                }
            }
        }
        /// <summary>
        /// The parent really defines the data node, that's why the data source and information are inherited from their parents
        /// unless they already have specific values. 
        /// </summary>
        /// <param name="GDEElt"></param>
        private void SetOrigin(GDEElement GDEElt)
        {
            // The trigger here is any child whose Origin differs from the parent's, not an empty
            // value. Then only Unknown children take the parent's Origin, and only those are
            // walked. Example: a Data parent with a Schema child and an Unknown child; the Unknown
            // child becomes Data and is walked, and the Schema child is left to PrepareElements.
            bool bParentFound = false;
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                if (gdeElt.Origin != GDEElt.Origin)
                {
                    bParentFound = true;
                    break;
                }
            }
            if (bParentFound)
            {
                foreach (GDEElement gdeElt in GDEElt.Elements)
                {
                    if (gdeElt.Origin == GDEElementCategory.Unknown)
                    {
                        gdeElt.Origin = GDEElt.Origin;
                        SetOrigin(gdeElt);
                    }
                }
            }
        }
        //The method does a depth-first search recursively through the model to set
        //the XPathNavigator of the model
        private void SetXmlWorkspace(GDEElement GDEElt, XPathDocument wsXPathDoc, XPathNavigator wsXPathNavigator, string name)
        {
            // The first two loops bind the shared document and navigator to children whose
            // DataLocation equals the workspace name and that have no document yet. An element
            // bound by an earlier call keeps its first binding, and the node passed in is never
            // bound itself.
            bool bParentFound = false;
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                if ((gdeElt.DataLocation == name) && (gdeElt.WSXPathDocument == null))
                {
                    bParentFound = true;
                    break;
                }
            }
            if (bParentFound)
            {
                foreach (GDEElement gdeElt in GDEElt.Elements)
                {
                    if ((gdeElt.DataLocation == name) && (gdeElt.WSXPathDocument == null))
                    {
                        gdeElt.WSXPathDocument = wsXPathDoc;
                        gdeElt.WSXPathNavigator = wsXPathNavigator;
                    }
                    SetXmlWorkspace(gdeElt, wsXPathDoc, wsXPathNavigator, name);
                }
            }
            // This loop walks every child whatever the check above found, so matching nodes deeper
            // down are reached even when no direct child matched. Nodes bound in the loop above
            // are not bound again, because their document is no longer null.
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                SetXmlWorkspace(gdeElt, wsXPathDoc, wsXPathNavigator, name);
            }

        }
        private string RetrievePropertyXpath(GDEElement GDEElt)
        {
            if (GDEElt == null) return "";
            // Any Origin other than Data, including Unknown, selects the schema form. Any shape
            // other than Point or Polyline, including Unknown, is named "Polygon".
            string dataType = GDEElt.Origin == GDEElementCategory.Data ? "Data" : "Schema";
            string shapeType = GDEElt.ShapeType == GDEShapeType.Point ? "Point" : (GDEElt.ShapeType == GDEShapeType.Polyline ? "Polyline" : "Polygon");
            return RetrievePropertyXpath(GDEElt.DataProperty, GDEElt.DataSource, dataType, shapeType);
        }
        private string RetrievePropertyXpath(string dataProperty, string dataSource, string dataType, string shapeType)
        {
            // The lookup from property to query text is handed to GDEAction, together with the
            // Properties set taken from the configuration.
            return GDEAction.RetrievePropertyXpath(dataProperty, dataSource, dataType, shapeType, m_oGXDEConfig.Properties);
        }
        private void SetShapeType(GDEElement GDEElt)
        {
            // An element whose shape is already known returns here without visiting its children,
            // so a known shape also ends the walk for its subtree.
            if (GDEElt.ShapeType != GDEShapeType.Unknown) return;
            // Only elements with a dataset name and a bound document are queried. SetXmlWorkspace
            // calls this after each binding, so elements bound by later calls are resolved then.
            if (GDEElt.DatasetName != "" && GDEElt.WSXPathDocument != null)
            {
                // Builds the schema query for a data element's "ShapeType" property and sets its
                // first parameter to the dataset name; parameter indices here start at 1.
                string xpath = RetrievePropertyXpath("ShapeType", "DataElement", "Schema", "All");
                GDEPropertyXPath gdePropXpath = new GDEPropertyXPath(xpath);
                string param_name = gdePropXpath.GetParameterName(1);
                gdePropXpath.SetParameterValue(param_name, GDEElt.DatasetName);
                if (gdePropXpath.Compile())
                {
                    XPathNodeIterator xpathnodeitr = null;
                    object propValue = ProcessPropertyXpath(GDEElt, gdePropXpath);
                    if (propValue != null && propValue is XPathNodeIterator)
                    {
                        xpathnodeitr = (XPathNodeIterator)propValue;
                    }
                    GDEDomainValue gdeDomValue = new GDEDomainValue(gdePropXpath, xpathnodeitr);
                    // Exactly one match is required. No match, several matches, or a value other
                    // than the three geometry names below leave the shape Unknown, so a later
                    // SetXmlWorkspace call tries again.
                    if (gdeDomValue.XPathIterator != null && gdeDomValue.XPathIterator.Count == 1)
                    {
                        gdeDomValue.XPathIterator.MoveNext();
                        string sValue = gdeDomValue.XPathIterator.Current.InnerXml;
                        if (sValue == "esriGeometryPolygon")
                            GDEElt.ShapeType = GDEShapeType.Polygon;
                        else if (sValue == "esriGeometryPolyline")
                            GDEElt.ShapeType = GDEShapeType.Polyline;
                        else if (sValue == "esriGeometryPoint")
                            GDEElt.ShapeType = GDEShapeType.Point;
                    }
                }
            }
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                SetShapeType(gdeElt);
            }
        }

        private XPathNodeIterator getParentXpath(GDEElement GDEElt)
        {
            GDEElement gdeParentElt = GDEElt.Parent;
            if (gdeParentElt == null) return null;
            if (gdeParentElt.Elements.Count > 0)
            {
                GDEElement gdeElt = gdeParentElt.Elements[0];
                if (gdeElt.DataProperty != "" && gdeElt.DomainValue != null)
                    return gdeElt.DomainValue.XPathIterator;
                else
                    return getParentXpath(gdeParentElt);
            }
            return getParentXpath(gdeParentElt);
        }
        private void ProcessValues(GDEElement GDEElt)
        {
            // Only elements with a DataProperty get a query. The text "gdeaction", in any letter
            // case, marks elements that are driven by an action instead of a direct query.
            if (GDEElt.DataProperty != "")
            {
                string sPropXpath = RetrievePropertyXpath(GDEElt);
                GDEPropertyXPath gdePropXpath = new GDEPropertyXPath(sPropXpath);
                // The first parameter is set to the dataset name whenever the query has parameters
                // or the element is action-driven.
                if (gdePropXpath.ParameterCount() > 0 || GDEElt.DataProperty.ToLower().CompareTo("gdeaction") == 0)
                {
                    string sParameterName = gdePropXpath.GetParameterName(1);
                    gdePropXpath.SetParameterValue(sParameterName,GDEElt.DatasetName);
                    // An action runs only for an element with an IdentityValue or for an
                    // action-driven element. The workspace is looked up by the element's
                    // DataLocation, and the action is chosen by its Identity.
                    if (GDEElt.IdentityValue != "" || GDEElt.DataProperty.ToLower().CompareTo("gdeaction") == 0)
                    {
                        //The GDEElt need to have a IdentityValue
                        GDEWorkspace gdeWksp = m_oGDEWkspaces.Find(GDEElt.DataLocation);
                        GDEAction gdeAction = GDEActionFactory.newGDEAction(gdeWksp,GDEElt.Identity);
                        if (gdeAction != null)
                        {
                            /*When the parent has an GDEDataProperty equal to Action, the parent will contains a list
                             *of element on which there will be a GDEDomainValue which defines how to process the action
                             *with element. The element is hold in a GDEParameterList, it needs to contains the name of the element
                             *the value applied
                             *the XPathNavigator
                             *an xml element to keep the position in the Xml document
                             *GDEDomainValue to process the last paraneter of domainvalue it is the ouput parameter holding
                             *the outcoming of the action.
                             *the action will process each element in the list and execute the XPath Query. Obviously the query is different
                             *for each element. 
                             */

                            switch (gdeAction.GDEType)
                            {

                                // A FieldName action receives the identity name and value, the
                                // bound navigator, the configured Properties and the dataset name,
                                // each as a named parameter.
                                case GDEActionType.FieldName:
                                    GDEParameters paramList = new GDEParameters();
                                    GDEParameter param = new GDEParameter();
                                    param.Name = GDEElt.Identity;
                                    param.Value = GDEElt.IdentityValue;
                                    paramList.Add(param);
                                    param = new GDEParameter();
                                    param.Name = "WSXPathNavigator";
                                    param.Value = GDEElt.WSXPathNavigator;
                                    paramList.Add(param);

                                    param = new GDEParameter();
                                    param.Name = "Properties";
                                    param.Value = m_oGXDEConfig.Properties;
                                    paramList.Add(param);

                                    param = new GDEParameter();
                                    param.Name = "DatasetName";
                                    param.Value = GDEElt.DatasetName;
                                    paramList.Add(param);

                                    GDEParameters actionResult = gdeAction.Execute(paramList);
                                    if (actionResult != null)
                                    {
                                        GDEParameter outputParam = null;
                                        // The output is the query's last parameter; e.g. with
                                        // three parameters, parameter 3. Its value from the action
                                        // result is filled into the query. If the name is empty,
                                        // equals the Identity or is missing from the result,
                                        // DataProperty is cleared instead.
                                        // filterParentDependantElements then skips this element,
                                        // and the query below runs as a plain query. A null result
                                        // leaves everything unchanged.
                                        string outputName = gdePropXpath.GetParameterName(gdePropXpath.ParameterCount());
                                        if (outputName.Length > 0 && GDEElt.Identity != outputName)
                                            outputParam = actionResult.Find(outputName);
                                        if (outputParam != null)
                                            gdePropXpath.SetParameterValue(outputName, (string)outputParam.Value);
                                        else
                                            GDEElt.DataProperty = "";
                                    }
                                    break;
                                // A MapExtent action gets the identity, the navigator and the
                                // element's Target. The output parameter found under the Identity
                                // becomes the query's Value directly, instead of filling a
                                // parameter.
                                case GDEActionType.MapExtent:
                                    paramList = new GDEParameters();
                                    param = new GDEParameter();
                                    param.Name = GDEElt.Identity;
                                    param.Value = GDEElt.IdentityValue;
                                    paramList.Add(param);
                                    param = new GDEParameter();
                                    param.Name = "WSXPathNavigator";
                                    param.Value = GDEElt.WSXPathNavigator;
                                    paramList.Add(param);
                                    //Need to set the data frame name of the map
                                    param = new GDEParameter();
                                    param.Name = "Target";
                                    param.Value = GDEElt.Target;
                                    paramList.Add(param);
                                    GDEParameters actionParam = gdeAction.Execute(paramList);
                                    if (actionParam != null)
                                    {
                                        GDEParameter gdeParam = actionParam.FindOutputParameter(GDEElt.Identity);
                                        if (gdeParam != null)
                                        {
                                            gdePropXpath.Value = gdeParam.Value;
                                        }
                                        else GDEElt.DataProperty = "";
                                    }
                                    break;
                            }//end switch
                        }//end if gdeActoin != null
                    }//end outer if
                }
                // A query that does not compile leaves DomainValue as it was. For an action-driven
                // element the query is not run and the domain value holds a null iterator, so
                // SingleValue reports the query's Value as the action left it.
                if (gdePropXpath.Compile())
                {
                    XPathNodeIterator xpathnodeitr = null;
                    if (GDEElt.DataProperty.ToLower().CompareTo("gdeaction") != 0)
                    {
                        object propValue = ProcessPropertyXpath(GDEElt, gdePropXpath);
                        // Value keeps the raw result, which SingleValue later turns into text;
                        // only node-set results also keep an iterator.
                        gdePropXpath.Value = propValue;

                        if (propValue != null && propValue is XPathNodeIterator)
                        {
                            xpathnodeitr = (XPathNodeIterator)propValue;
                        }
                    }
                    GDEDomainValue gdeDomValue = new GDEDomainValue(gdePropXpath, xpathnodeitr);
                    GDEElt.DomainValue = gdeDomValue;
                }
            }
            // Children are handled after their parent, so this is a pre-order walk over the whole
            // tree.
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                ProcessValues(gdeElt);
            }
        }
        //This method is to insert virtual element between parent and siblings with elements having DataProperty = ParentKey
        internal void InsertVirtualElement(GDEElement GDEElt)
        {
            // The virtual element copies GDEElt's dataset, location, level, key and workspace
            // bindings and is marked non-serializable. Its query is parameterised with position()
            // set to "1".
            GDEElement gdeVirtEle = new GDEElement();
            gdeVirtEle.Name = "virtual";
            gdeVirtEle.DatasetName = GDEElt.DatasetName;
            gdeVirtEle.DataLocation = GDEElt.DataLocation;
            gdeVirtEle.Origin = GDEElementCategory.Data;
            gdeVirtEle.DataSource = "Value";
            gdeVirtEle.DataProperty = "Value";
            gdeVirtEle.Identity = "position()";
            gdeVirtEle.IdentityValue = "1";
            gdeVirtEle.Serializable = false;
            gdeVirtEle.Level = GDEElt.Level;
            gdeVirtEle.Key = GDEElt.Key;
            gdeVirtEle.XmlWorkspace = GDEElt.XmlWorkspace;
            gdeVirtEle.WSXPathDocument = GDEElt.WSXPathDocument;
            gdeVirtEle.WSXPathNavigator = GDEElt.WSXPathNavigator;
            gdeVirtEle.Parent = GDEElt.Parent;
            // Inserted at index 0 of GDEElt's parent, so it becomes the first sibling; GDEElt must
            // have a parent. With flagged siblings B then C, the order becomes virtual(C),
            // virtual(B), B, C.
            GDEElt.Parent.Elements.Insert(0, gdeVirtEle); //add the virtual element as the first element
            // ShapeType is not copied, so the shape name chosen here comes from the new element's
            // own ShapeType. Origin Data selects the data form of the "Value" property query.
            string sPropXpath = RetrievePropertyXpath(gdeVirtEle);
            GDEPropertyXPath gdePropXpath = new GDEPropertyXPath(sPropXpath);
            gdePropXpath.SetParameterValue("DatasetName", gdeVirtEle.DatasetName);
            gdePropXpath.SetParameterValue("position()", gdeVirtEle.IdentityValue);
            if (gdePropXpath.Compile())
            {
                XPathNodeIterator xpathnodeitr = null;
                // This check reads the original element's DataProperty, not the virtual one's, so
                // the virtual query is skipped when GDEElt is action-driven.
                if (GDEElt.DataProperty.ToLower().CompareTo("gdeaction") != 0)
                {
                    object propValue = ProcessPropertyXpath(gdeVirtEle, gdePropXpath);
                    gdePropXpath.Value = propValue;

                    if (propValue != null && propValue is XPathNodeIterator)
                    {
                        xpathnodeitr = (XPathNodeIterator)propValue;
                    }
                }
                GDEDomainValue gdeDomValue = new GDEDomainValue(gdePropXpath, xpathnodeitr);
                gdeVirtEle.DomainValue = gdeDomValue;
            }
        }
        //Execute the XPath and set the value of XPathIterator
        internal static object ProcessPropertyXpath(GDEElement GDEElt, GDEPropertyXPath gdePropXpath)
        {
            // Returns null when there is no query, when it does not compile, or when the element
            // has neither an XmlWorkspace nor a bound document. Both branches run the query
            // against WSXPathNavigator.
            if (gdePropXpath == null) return null;
            if (!gdePropXpath.Compile()) return null;
            if (GDEElt.XmlWorkspace == null && GDEElt.WSXPathDocument == null)
                return null;
            try
            {
                // Node-set queries return an iterator. Every other result type goes through the
                // count form, and callers store that result as the query's Value.
                if (gdePropXpath.Type == XPATHResultType.NodeSet)
                {
                    return GDEAction.ProcessPropertyXpath(GDEElt.WSXPathNavigator, gdePropXpath);
                }
                else
                {
                    return GDEAction.ProcessPropertyCountXpath(GDEElt.WSXPathNavigator, gdePropXpath);
                }
            }
            catch
            {

            }
            // Any exception from the query is swallowed, so callers get the same null as for an
            // unbound element.
            return null;
        }
        #endregion
        /// <summary>
        /// The Build process builds the Model by using GXDEExporterConfig.xml
        /// </summary>
        private void Build()
        {
            XmlNodeList nodelstWS = null;
            // An absent or invalid configuration leaves the model empty.
            if (m_oGXDEConfig == null || !m_oGXDEConfig.IsValid) return;
            //Retrieve the workspace node
            nodelstWS = m_oGXDEConfig.Configuration.GetElementsByTagName(GXDEConstants.ConfigXmlSchema.WorkspaceNodeName);

                BuildWorkspaces(nodelstWS);

            // Element entries come from the configuration's Elements document, but BuildElements
            // resolves each entry's path against Configuration. Workspaces are built first, then
            // the tree, and only then are inherited values pushed down, because PrepareElements
            // needs the whole tree.
            nodelstWS = m_oGXDEConfig.Elements.GetElementsByTagName(GXDEConstants.TConfigXmlSchema.ElementNodeName);
                BuildElements(nodelstWS);


            PrepareElements(m_Model);
        }

        /// <summary>
        /// This method inspect the GDEElement to find out which element defines properties as ParentKey.  In doing that it filter out
        /// from the the model 
        /// </summary>
        /// <param name="GDEElt"></param>
        /// <returns></returns>
        private void filterParentDependantElements(GDEElement GDEElt, ref GDEElements elts)
        {
            // The list is created on the first call and passed by reference, so the caller always
            // gets a list back, possibly empty. Nothing in the tree is changed here; ProcessValues
            // inserts virtual elements only after this walk ends.
            if (elts == null) elts = new GDEElements();
            foreach (GDEElement gdeElt in GDEElt.Elements)
            {
                // Each element is tested once, as a child of its parent, so the root itself is
                // never tested. An element counts when its query text starts with "[Parent]".
                if ( gdeElt.DataProperty.Length > 0 && gdeElt.DomainValue.PropertyXPath.XPath.StartsWith("[Parent]"))
                {
                     elts.Add(gdeElt);
                }
            }
            if (GDEElt.Elements.Count > 0)
            {
                foreach (GDEElement gdeElt in GDEElt.Elements)
                {
                    filterParentDependantElements(gdeElt, ref elts);
                }

            }
            return;
        }

        /// <summary>
        /// This method set the XmlWorkspace of all the elements in the mode
        /// </summary>
        /// <param name="xpathWS"></param>
        internal void SetXmlWorkspace(XPathDocument xpathWS, string name)
        {
            if (xpathWS == null || name == null)
                return;
            // One navigator is created per document and shared by every element bound to it. Shape
            // types are then recomputed over the whole tree, so each call also resolves shapes for
            // the elements it just bound.
            XPathNavigator xpathnav = xpathWS.CreateNavigator();
            SetXmlWorkspace(m_Model, xpathWS, xpathnav, name);
            SetShapeType(m_Model);

        }
        internal GDEWorkspace FindGDEWorkspace(string name)
        {
            // Linear search that returns the first workspace with that name; a null or empty name
            // gives null. String CompareTo compares by culture, not ordinally.
            if (name == null || name.Length == 0) return null;
            foreach (GDEWorkspace wksp in m_oGDEWkspaces)
            {
                if (wksp.Name.CompareTo(name) == 0) return wksp;
            }
            return null;
        }
        #region methods spacific to serializer
        /// <summary>
        /// This is the main loop driving the process of filling out unvalued GDEElements
        /// </summary>
        internal void ProcessValues()
        {
            GxDEConfig.AddInformativeMessage("Processing GxDE Model Values");
            // Values must exist before filtering, because the filter reads each element's
            // DomainValue query text. Virtual elements are inserted afterwards and are evaluated
            // by InsertVirtualElement itself, not by this walk.
            ProcessValues(m_Model);
            GDEElements elts = null;
            filterParentDependantElements(m_Model, ref elts);
            if (elts != null)
            {
                foreach (GDEElement elt in elts)
                {
                    InsertVirtualElement(elt);
                }

            }

        }
        public string Serialize()
        {
            // Writes to a new temporary file on the calling thread, with its default stack, and
            // returns the file's path, or "" if the file cannot be opened. The file is not deleted
            // here.
            string sFileName = Path.GetTempFileName();
            FileStream s = null;
            try
            {
                // FileShare.None keeps other handles off the file while it is written. Each of the
                // four caught exception types is only logged.
                s = new System.IO.FileStream(sFileName, System.IO.FileMode.Create,System.IO.FileAccess.ReadWrite,System.IO.FileShare.None);
            }
            catch (System.ArgumentOutOfRangeException outofrange)
            {
                GxDEConfig.AddExceptionMessage(outofrange);
            }
            catch (System.IO.IOException ioExc)
            {
                GxDEConfig.AddExceptionMessage(ioExc);
            }
            catch (System.Security.SecurityException secExc)
            {
                GxDEConfig.AddExceptionMessage(secExc);
            }
            catch(System.UnauthorizedAccessException unauthorizedaccess)
            {
                GxDEConfig.AddExceptionMessage(unauthorizedaccess);
            }
            
            if (s == null) return "";
            System.IO.StreamWriter sw = new System.IO.StreamWriter(s);
            m_Model.WrtieToXml(sw);
            sw.Flush();
            // Closing the writer also closes the underlying FileStream.
            sw.Close();
            return sFileName;
        }
        //The thread stack size is set by  default to 80MB. This amount is needed to overcome the recursive nightmare.
        public void Serialize(string outFile)
        {
            GxDEConfig.AddInformativeMessage("Starting to export GIS data from geodatabase");
            FileStream s = null;
            StreamWriter sw = null;
            try
            {
                // FileMode.Create truncates an existing file. If opening fails, the error is
                // logged and nothing is written.
                s = new System.IO.FileStream(outFile, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None);
            }
            catch (System.ArgumentOutOfRangeException outofrange)
            {
                GxDEConfig.AddExceptionMessage(outofrange);
            }
            catch(System.IO.IOException ioExc)
            {
                GxDEConfig.AddExceptionMessage(ioExc);
            }
            catch(System.Security.SecurityException secExc)
            {
                GxDEConfig.AddExceptionMessage(secExc);
            }
            catch(System.UnauthorizedAccessException unauthorizedaccess)
            {
                GxDEConfig.AddExceptionMessage(unauthorizedaccess);
            }
            if (s == null) return;
            try
            {
                sw = new System.IO.StreamWriter(s);
                    Thread th=null;
                    try
                    {
                       // If creating or starting the thread with the configured stack size throws,
                       // for example for a negative size, a thread with the default stack is
                       // tried. If that also fails, th stays null and the file is left empty but
                       // still closed.
                       th = new Thread(new ParameterizedThreadStart(m_Model.WrtieToXml), StackSize);
                       th.Start(sw);
                   }
                   catch            
                   {
                        try
                        {
                             th = new Thread(new ParameterizedThreadStart(m_Model.WrtieToXml));
                            th.Start(sw);
                        }
                        catch
                        {
                            th = null;
                        }
                    }
                    if (th != null)
                    {
                        GxDEConfig.AddInformativeMessage("Still exporting...");
                        // Polls until the writer thread has ended, so the writer is not
                        // flushed and closed while still in use.
                        do
                        {
                        } while (th.IsAlive);
                    }
                
            }
            catch (Exception exception)
            {
                throw exception ;
            }
            finally
            {
                // The writer is flushed and closed after the writer thread ends, or at once if no
                // thread started. Closing the FileStream again afterwards has no further effect.
                if (sw != null)
                {
                    sw.Flush();
                    sw.Close();
                }
                if (s != null) s.Close();
            }
        }
        public void SerializeTo(System.IO.FileStream s)
        {
            GxDEConfig.AddInformativeMessage("Starting to export GIS data from geodatabase");
            StreamWriter sw = null;
            try
            {
                // StreamWriter throws ArgumentNullException for a null stream and
                // ArgumentException for a stream that cannot be written; both are rethrown wrapped
                // with a message. The null case is caught first because ArgumentNullException
                // derives from ArgumentException.
                sw = new System.IO.StreamWriter(s);
            }
            catch (System.ArgumentNullException argnullexc)
            {
                throw new Exception("stream is null", argnullexc);
            }
            catch (System.ArgumentException argexc)
            {
                throw new Exception("stream os not writable", argexc);
            }
            if (sw != null)
            {
                try
                {
                    Thread th; 
                    try
                    {
                        th = new Thread(new ParameterizedThreadStart(m_Model.WrtieToXml), StackSize);
                        th.Start(sw);
                    }
                    catch            
                    {
                        try
                        {
                            th = new Thread(new ParameterizedThreadStart(m_Model.WrtieToXml));
                            th.Start(sw);
                        }
                        catch
                        {
                            th = null;
                        }
                    }
                    if (th != null)
                    {
                        GxDEConfig.AddInformativeMessage("Still exporting...");
                        // Same wait as in Serialize(string): the loop spins until the writer
                        // thread ends, and only then does the finally block flush.
                        do
                        {
                        } while (th.IsAlive); 
                    }
                }
                catch (Exception exception)
                {
                    throw exception;
                }
                finally
                {
                    // Closing the writer also closes the caller's FileStream, so the stream cannot
                    // be used after this call.
                    if (sw != null)
                    {
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
        }//end of serializeTo
        #endregion
    }
    /// <summary>
    /// Pairs a property query with the iterator from running it. Type and SingleValue both read
    /// through the query, so it must not be null when they are used. SingleValue gives the query's
    /// Value as text, or "" when there is none.
    /// </summary>
    class GDEDomainValue
    {
        private GDEPropertyXPath m_PropertyXpath = null;
        private XPathNodeIterator m_XPathIterator;
        internal GDEDomainValue(GDEPropertyXPath propertyXPath, XPathNodeIterator xpathIterator)
        {
            m_PropertyXpath = propertyXPath;
            m_XPathIterator = xpathIterator;
        }
        internal GDEPropertyXPath PropertyXPath
        {
            get { return m_PropertyXpath; }
        }
        internal XPathNodeIterator XPathIterator
        {
            get { return m_XPathIterator; }
            // The iterator is positional: SetShapeType moves its own iterator with MoveNext before
            // reading Current.
            set { m_XPathIterator = value; }
        }
        internal XPATHResultType Type { get { return m_PropertyXpath.Type; } }
        internal string SingleValue
        {
            get
            {
                if (m_PropertyXpath.Value != null)
                    return m_PropertyXpath.Value.ToString();
                return "";
            }
        }

    }
    

    #region GDEPoints classes
    /// <summary>
    /// The GDEPoint stores the raw values of PathArray and RingArray after being serialzed from binary to serialized form
    /// </summary>
    class GDEPoint
    {
        private double m_X;
        private double m_Y;
        private double m_Z;
        private StringBuilder sb;
        /// <summary>
        /// Set by whichever constructor is used: "2D" for two coordinates, "3D" when Z is given.
        /// Both output methods branch on it, and Z is written only for "3D".
        /// </summary>
        private string m_dimension = "2D";
        internal GDEPoint(double x, double y)
        {
            this.m_X = x;
            this.m_Y = y;
            this.m_dimension = "2D";
        }
        internal GDEPoint(double x, double y, double z)
        {
            this.m_X = x;
            this.m_Y = y;
            this.m_Z = z;
            this.m_dimension = "3D";
        }
        public string ToXmlAsAttributes()
        {
            // Invariant culture keeps '.' as the decimal separator whatever the machine's locale,
            // e.g. 1.5 is written as "1.5", not "1,5".
            sb = new StringBuilder();
            if (m_dimension == "2D")
                sb.Append("<Point X=\"" + m_X.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\" Y=\"" + m_Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\"/>");
            else sb.Append("<Point X=\"" + m_X.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\" Y=\"" + m_Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\" Z=\"" + m_Z.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\"/>");
            return sb.ToString();
        }
        /// <summary>
        /// Same values as ToXmlAsAttributes, but each coordinate becomes a child element of Point.
        /// The shared sb field is replaced on each call.
        /// </summary>
        public string ToXmlAsElements()
        {
            sb = new StringBuilder();
            sb.Append("<Point>");
            if (m_dimension == "2D")
            {
                sb.Append("<X>" + m_X.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</X>");
                sb.Append("<Y>" + m_Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</Y>");
            }
            else
            {
                sb.Append("<X>" + m_X.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</X>");
                sb.Append("<Y>" + m_Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</Y>");
                sb.Append("<Z>" + m_Z.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</Z>");
            }
            sb.Append("</Point>");
            return sb.ToString();
        }
    }
    class GDEPoints: Collection<GDEPoint>
    {
        /// <summary>
        /// These paths select point nodes in the text produced by SerializeBinaryGeometry;
        /// getPointXpath picks one by shape type.
        /// </summary>
        const string POLYLINE_POINTS_XPATH = "//PathArray/Path/PointArray/Point";
        const string POINT_XPATH = "//PointN";
        const string POLYGON_POINTS_XPATH = "//RingArray/Ring/PointArray/Point";
        private GDEShapeType mShapeType;
        /// <summary>
        /// The constructor will create serialized value out of a populted iterator an set them in a Collection
        /// </summary>
        /// <param name="shapeType"></param>
        /// <param name="pointIterator"></param>
        internal GDEPoints(GDEShapeType shapeType,XPathNodeIterator pointIterator)
        {
            // Only the first node of the iterator is used. A null or empty iterator, an Unknown
            // shape, or a geometry that fails to convert all leave the collection empty. The shape
            // type is stored only once the iterator has yielded a node.
            if (pointIterator == null) return;
            if (!pointIterator.MoveNext()) return;
            mShapeType = shapeType;
            if (shapeType != GDEShapeType.Unknown)
            {
                string sXml = pointIterator.Current.OuterXml;
                sXml = SerializeBinaryGeometry(sXml);
                if (sXml.Length == 0) return;
                StringReader sr = new StringReader(sXml);
                XPathDocument xpdoc = new XPathDocument(sr);
                XPathNavigator xpnav = xpdoc.CreateNavigator();
                XPathNodeIterator xpNodeItr = xpnav.Select(getPointXpath());

                while (xpNodeItr.MoveNext())
                {
                    XPathNavigator pointnav = xpNodeItr.Current;
                    XPathNavigator X = pointnav.SelectSingleNode("./X");
                    XPathNavigator Y = pointnav.SelectSingleNode("./Y");
                    XPathNavigator Z = pointnav.SelectSingleNode ("./Z");
                    GDEPoint gdePoint = null;
                    // Z is optional: points with a Z child become 3D and the others 2D, so one
                    // geometry can hold both kinds.
                    if (Z != null)
                        gdePoint = new GDEPoint(X.ValueAsDouble, Y.ValueAsDouble, Z.ValueAsDouble);
                    else gdePoint = new GDEPoint(X.ValueAsDouble, Y.ValueAsDouble);
                    this.Add(gdePoint);
                }
            }
        }
        /// <summary>
        /// Return the Xpath to query for the Points
        /// </summary>
        /// <returns></returns>
        private string getPointXpath()
        {
            // Unknown and any other value return "", although the constructor never asks for a
            // path when the shape is Unknown.
            if (mShapeType == GDEShapeType.Unknown) return "";
            if (mShapeType == GDEShapeType.Point) return POINT_XPATH;
            if (mShapeType == GDEShapeType.Polyline) return POLYLINE_POINTS_XPATH;
            if (mShapeType == GDEShapeType.Polygon) return POLYGON_POINTS_XPATH;
            return "";
        }
        /// <summary>
        /// The method converts the binary form of geometry extracted from an IGeometry to a serialized form
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>

        private string SerializeBinaryGeometry(string xml)
        {
            XmlDocument aoDoc = null;
            try
            {
                aoDoc = new XmlDocument();
                // With no resolver set, loading does not fetch external resources that the
                // document refers to.
                aoDoc.XmlResolver = null;
                aoDoc.LoadXml(xml);
                XmlElement newDocumentElement = aoDoc.DocumentElement;
                // Declares the esri and xsi prefixes on the root element, in the reserved xmlns
                // namespace, using the configured namespace URIs, before the text is turned into a
                // geometry.
                XmlAttribute documentElementNs = aoDoc.CreateAttribute("xmlns", "esri", "http://www.w3.org/2000/xmlns/");
                documentElementNs.Value = GXDEConstants.XMLNameSpace.esriNS;
                newDocumentElement.Attributes.Append(documentElementNs);

                documentElementNs = aoDoc.CreateAttribute("xmlns", "xsi", "http://www.w3.org/2000/xmlns/");
                documentElementNs.Value = GXDEConstants.XMLNameSpace.xsiNS;
                newDocumentElement.Attributes.Append(documentElementNs);
                
                // The geometry is rebuilt from the text and serialized again, with false as the
                // second argument. The result is the text that the point paths are run against.
                ESRI.ArcGIS.Geometry.IGeometry geom = ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.WSFactory.DeserializeAO(aoDoc.OuterXml);
                return ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.WSFactory.SerializeAO(geom,false);
            }
            catch (Exception)
            {
                // Any failure while loading or converting gives "", which the constructor treats
                // as having no points.
                return "";
            }
            finally
            {
                aoDoc = null;
            }
        }
    }//end of GDEPoints
    #endregion
}
