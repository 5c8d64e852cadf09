using System;
using System.IO;
using System.Xml;
using System.Text;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using System.Xml.XPath;
using ESRI.PRIREFEN.GISXDE.Config;

namespace ESRI.PRIREFEN.GISXDE.Model
{
    /// <summary>
    /// Node in a tree of configured output elements; each node writes its own start tag with its
    /// attribute children, then its value or child elements, then its end tag.
    /// </summary>
    public class GDEElement
    {

        #region Private Members


        // level of node in the document
        int m_iLevel = -1;

        // Hashed key to speed search
        string m_sKey = "";

        // from schema or from data
        GDEElementCategory m_Origin = GDEElementCategory.Unknown;

        // Node info
        bool m_bSerializable = true;

        string m_sName = "";

        // Either shape or connectivity
        string m_sDataSource = "";

        // dataset Name
        string m_DatasetName = "";

        //  geometry, entries, entryvalue, relation, relatedTable, primarykey, foriegnkey, userdefined, geomproperty,
        string m_sDataProperty = "";

        // entrylabel, entryname or table name
        string m_sIdentity = "";

        // entrylabel value, entryname value, tablename value, empty
        string m_sIdentityValue = "";

        // from geodatabase, from options file or empty
        string m_sDataLocation = "";
        
        // Element or Attribute
        string m_sTarget = "";

        // All domain name
        string m_sEntries = "";

        // Elements Decimal accuracy
        int m_iDecimalSize = 0;

        // Value of node
        string m_sValue = "";


        GDEShapeType m_ShapeType = GDEShapeType.Unknown;

        GDEElements m_GDEElements = new GDEElements();

        GDEDomainValue m_DomainValue;

        GDEElement m_GDEEParent;
        XmlDocument m_XmlWorkspace;
        XPathDocument m_XPathDocument;
        XPathNavigator m_XPathNavigator;
        XmlNamespaceManager m_XmlNSManager;

        #endregion

        #region Constructors

        internal GDEElement()
        {
        }

        /// <summary>
        /// Attribute names are matched case-insensitively. Unrecognised attributes are ignored, and
        /// a later attribute matching the same name overwrites an earlier one.
        /// </summary>
        internal GDEElement(XmlNode node)
        {
            if (node == null)
            {
                throw new Exception("Null Argument");
            }

            string pStringTest;
            // A root node takes only its name and throws when that name is missing or empty; the
            // other settings are read only for non-root nodes.
            if (IsThisRootNode(node))
            {
                foreach (XmlAttribute attr in node.Attributes)
                {
                    if (attr.LocalName.ToLower().CompareTo(GXDEConstants.ConfigXmlSchema.RootAttrName.ToLower()) == 0)
                        m_sName = attr.Value;
                }

                if (m_sName.Length == 0)
                    throw new Exception("Wrong Root attribute name value");
            }
            else
            {
                foreach (XmlAttribute attr in node.Attributes)
                {
                    pStringTest = attr.LocalName.ToLower();

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.RootAttrName.ToLower())
                        m_sName = attr.Value;

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrDataSource.ToLower())
                        m_sDataSource = attr.Value;

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrOrigin.ToLower())
                    {
                        // Any origin value other than "schema" or "data" leaves Origin as Unknown.
                        if (attr.Value.ToLower() == "schema")
                            m_Origin = GDEElementCategory.Schema;

                        if (attr.Value.ToLower() == "data")
                            m_Origin = GDEElementCategory.Data;
                    }

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrDatasetName.ToLower())
                        m_DatasetName = attr.Value;
                    
                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrDataProperty.ToLower())
                        m_sDataProperty = attr.Value;
                    
                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrIdentity.ToLower())
                        m_sIdentity = attr.Value;
                    
                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrIdentityValue.ToLower())
                        m_sIdentityValue = attr.Value;
                    
                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrDataLocation.ToLower())
                        m_sDataLocation = attr.Value;

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ELementAttrTarget.ToLower())
                        m_sTarget = attr.Value;

                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrEntries.ToLower())
                        m_sEntries = attr.Value;

                    // Convert.ToInt16 throws FormatException for non-numeric text and
                    // OverflowException outside -32768..32767.
                    if (pStringTest == GXDEConstants.ConfigXmlSchema.ElementAttrDecimalPlace.ToLower())
                        m_iDecimalSize = Convert.ToInt16(attr.Value);
                }
            }
        }
        #endregion

        #region Properties

        internal string Key
        {
            get { return m_sKey; }
            set { m_sKey = value; }
        }

        internal int Level
        {
            get { return m_iLevel; }
            set { m_iLevel = value; }
        }

        internal GDEElementCategory Origin
        {
            get { return m_Origin; }
            set { m_Origin = value; }
        }

        internal bool Serializable
        {
            get { return m_bSerializable; }
            set { m_bSerializable = value; }
        }

        internal string Name
        {
            get { return m_sName; }
            set { m_sName = value; }
        }

        internal string DatasetName
        {
            get { return m_DatasetName; }
            set { m_DatasetName = value; }
        }

        internal string DataSource
        {
            get { return m_sDataSource; }
            set { m_sDataSource = value; }
        }

        internal string DataProperty
        {
            get { return m_sDataProperty; }
            set { m_sDataProperty = value; }
        }

        internal string Identity
        {
            get { return m_sIdentity; }
            set { m_sIdentity = value; }
        }

        internal string IdentityValue
        {
            get { return m_sIdentityValue; }
            set { m_sIdentityValue = value; }
        }

        internal string DataLocation
        {
            get { return m_sDataLocation; }
            set { m_sDataLocation = value; }
        }

        internal string Target
        {
            get { return m_sTarget; }
            set { m_sTarget = value; }
        }

        internal string Entries
        {
            get { return m_sEntries; }
            set { m_sEntries = value; }
        }

        internal int DecimalSize
        {
            get { return m_iDecimalSize; }
            set { m_iDecimalSize = value; }
        }

        internal string Value
        {
            get { return m_sValue; }
            // The value is XML-escaped when set, e.g. "a<b" is stored as "a&lt;b"; setting text
            // that is already escaped escapes it a second time.
            set { m_sValue = System.Security.SecurityElement.Escape(value); }
        }

        internal GDEElements Elements
        {
            get { return m_GDEElements; }
            set { m_GDEElements = value; }
        }

        internal GDEElement Parent
        {
            get { return m_GDEEParent; }
            set { m_GDEEParent = value; }
        }

        internal GDEShapeType ShapeType
        {
            get { return m_ShapeType; }
            set { m_ShapeType = value; }
        }

        internal GDEDomainValue DomainValue
        {
            get { return m_DomainValue; }
            set { m_DomainValue = value; }
        }

        /// <summary>
        /// Such elements are written as name="value" pairs inside the parent's start tag by
        /// WriteHeader, never as elements of their own.
        /// </summary>
        internal bool isAttribute
        {
            get
            {
                return this.Target.ToLower().CompareTo("attribute") == 0 &&
                      this.DataSource.ToLower().CompareTo("shape") != 0 &&
                      this.DataProperty.ToLower().CompareTo("gdeaction") != 0;
            }
        }

        #region private from "GDEElementS.cs"

        internal XmlDocument XmlWorkspace
        {
            get { return m_XmlWorkspace; }
            set { m_XmlWorkspace = value; }
        }

        internal XPathDocument WSXPathDocument
        {
            get { return this.m_XPathDocument; }
            set
            {
                this.m_XPathDocument = value;
            }
        }

        /// <summary>
        /// The namespace manager is rebuilt from the new navigator's NameTable on every set, so the
        /// esri, xsi and xs prefixes are available to XPath queries in WrtieToXml; assigning null
        /// throws here.
        /// </summary>
        internal XPathNavigator WSXPathNavigator
        {
            get { return this.m_XPathNavigator; }
            set
            {
                this.m_XPathNavigator = value;

                //Provide support to XML namespaces.
                this.m_XmlNSManager = new XmlNamespaceManager(this.WSXPathNavigator.NameTable);
                this.m_XmlNSManager.AddNamespace("esri", GXDEConstants.XMLNameSpace.esriNS);
                this.m_XmlNSManager.AddNamespace("xsi", GXDEConstants.XMLNameSpace.xsiNS);
                this.m_XmlNSManager.AddNamespace("xs", GXDEConstants.XMLNameSpace.xsNS);
            }
        }

        #region XPath Resolution Methods
        /// <summary>
        /// Get the XPath expression of the parent.
        /// </summary>
        private XPathNodeIterator getParentXpath(GDEElement GDEElt)
        {
            // Walks up the ancestors. At each one it takes the first non-serializable child; if
            // that child has a DataProperty and an iterator, the iterator is returned, otherwise
            // the search moves up another level. Returns null once it passes the root.
            GDEElement gdeElt = GDEElt.Parent;
            if (gdeElt == null)
                return null;
            if (gdeElt.Elements.Count > 0)
            {
                GDEElement gdeElt1 = null;
                for (int i = 0; i < gdeElt.Elements.Count; i++)
                {
                    if (gdeElt.Elements[i].Serializable == false)
                    {
                        gdeElt1 = gdeElt.Elements[i];
                        break;
                    }
                }
                if (gdeElt1 == null)
                    return this.getParentXpath(gdeElt);

                if (gdeElt1.DataProperty != "" && gdeElt1.DomainValue != null && gdeElt1.DomainValue.XPathIterator != null)
                    return gdeElt1.DomainValue.XPathIterator;
                else
                    return this.getParentXpath(gdeElt);

            }
            else
            {
                return getParentXpath(gdeElt);
            }
        }

        #endregion

        /// <summary>
        /// obj must be a StreamWriter, or the cast throws. Once done, the whole element is written
        /// again while its first child's iterator still has nodes left, so each pass emits one more
        /// record.
        /// </summary>
        public void WrtieToXml(object obj)
        {
            StreamWriter sw = (StreamWriter)obj;
            if (sw == null)
                return;

        writeRecord:
            // Write header.
            this.WriteHeader(ref sw);

            // Avoid attributes
            if (this.isAttribute)
                return;

            // If the element has attribute or element children,
            // build the path to the child to write information.
            if (this.Elements.Count == 0)
            {
                if (this.DomainValue != null)
                {
                    if (this.DomainValue.XPathIterator != null)
                    {
                        // Each call consumes one node from the shared iterator, so repeated writes
                        // emit successive records. A position of 0 means no node was reached and
                        // nothing is written.
                        this.DomainValue.XPathIterator.MoveNext();

                        // If the child does not exist in the data, do not write anything.
                        if (this.DomainValue.XPathIterator.CurrentPosition != 0)
                        {
                            this.Value = this.DomainValue.XPathIterator.Current.Value;
                            if (this.Serializable)
                                sw.Write(this.Value);
                        }

                    }
                    // If the value needs to be calculated based on a '.' relationship
                    else if (this.DomainValue.PropertyXPath.XPath.StartsWith("[Parent]"))
                    {
                        // Get to the parent XPATH that is a real, serializable element. 
                        // The parent might be a group element that has no XPATH meaning.
                        // Iterate through the XPATH to locate some kind of node.
                        XPathNodeIterator nodeIt = this.getParentXpath(this);

                        if (nodeIt != null)
                        {
                            // Before the first MoveNext, Current is the context node rather than a
                            // result node, so the iterator is first moved onto its first result.
                            if (nodeIt.CurrentPosition == 0)
                                nodeIt.MoveNext();

                            // The "[Parent]" prefix is replaced by "..", so "[Parent]/esri:Shape"
                            // is evaluated as "../esri:Shape" relative to the current node.
                            nodeIt = nodeIt.Current.Select(".." + this.DomainValue.PropertyXPath.XPath.Substring("[Parent]".Length), this.m_XmlNSManager);

                            // Select the geometry node given the GDEShapeType
                            GDEPoints points = new GDEPoints(this.ShapeType, nodeIt);
                            foreach (GDEPoint point in points)
                            {
                                if (this.Serializable)
                                    sw.Write(Target.ToLower().CompareTo("attribute") == 0 ? point.ToXmlAsAttributes() : point.ToXmlAsElements());
                            }
                        }

                    }
                    // If the value is a count type value, just write the value
                    else if (this.DomainValue.Type == XPATHResultType.Count || this.DomainValue.Type == XPATHResultType.Unknown)
                    {
                        if (this.Serializable)
                            sw.Write(this.DomainValue.SingleValue);
                    }

                }
            }
            else
            {
                // Level up to the children of this element
                foreach (GDEElement gdeElement in this.Elements)
                    gdeElement.WrtieToXml(sw);
            }

            // Write the node footer
            if (this.Serializable)
            {
                // The end tag is written only when the start tag was, since WriteHeader skips
                // non-serializable elements.
                sw.Write("</");
                sw.Write(this.Name);
                sw.Write(">");
            }

            // flush the buffer to deal with large result sets
            sw.Flush();

            // If there are more records to follow, starting old with the root. I know... I know...
            if (this.Elements.Count > 0)
                if (this.Elements[0].DomainValue != null)
                    if (this.Elements[0].DomainValue.XPathIterator != null)
                        if (this.Elements[0].DomainValue.XPathIterator.CurrentPosition < this.Elements[0].DomainValue.XPathIterator.Count)
                            goto writeRecord;
        }

        private bool IsThisRootNode(XmlNode nd)
        {
            if (nd == null)
                return false;

            if (nd.ParentNode == null)
                return false;

            if (nd.ParentNode.NodeType == XmlNodeType.Document)
                return true;

            return false;
        }

        private void WriteHeader(ref StreamWriter sw)
        {
            // no header to write because the element is an attribute
            if (this.isAttribute)
                return;

            // Skip non-serializable elements.
            if (!this.Serializable)
                return;

            // The start tag stays open until every attribute child has been written, and is then
            // closed with ">".
            sw.Write("<" + this.Name);

            foreach (GDEElement childElement in this.Elements)
            {
                if (childElement.isAttribute == true)
                {
                    sw.Write(" " + childElement.Name);
                    sw.Write("=" + "\"");
                    // A single-node result writes InnerXml with double quotes escaped. The multi-node branch writes the
                    // next node's value through this.Value, which escapes it and overwrites this
                    // element's own Value.
                    if ((childElement.DomainValue != null) && (childElement.DomainValue.XPathIterator != null) && childElement.DomainValue.XPathIterator.Count == 1)
                    {
                        childElement.DomainValue.XPathIterator.MoveNext();
                        sw.Write(childElement.DomainValue.XPathIterator.Current.InnerXml.Replace("\"", "&quot;"));
                    }
                    else if ((childElement.DomainValue != null) && (childElement.DomainValue.XPathIterator != null))
                    {
                        childElement.DomainValue.XPathIterator.MoveNext();
                        if (childElement.DomainValue.XPathIterator.CurrentPosition != 0)
                        {
                            this.Value = childElement.DomainValue.XPathIterator.Current.Value;
                            sw.Write(this.Value);
                        }
                    }
                    else if ((childElement.DomainValue != null) && (childElement.DomainValue.Type == XPATHResultType.Count))
                    {
                        sw.Write(childElement.DomainValue.SingleValue);
                    }
                    else
                    {
                        // An attribute child with no value is still written, as name="".
                        sw.Write("");
                    }
                    sw.Write("\"");
                }
            }

            sw.Write(">");
            sw.Flush();
        }

        /// <summary>
        /// find all the element who has the same level and parent, and the elements who has the same level and same parent 
        /// are not the element that key is "Key" 
        /// </summary>
        internal GDEElements GetSameLevelElements(int iLevel, string sKey)
        {
            // Descends only through the first child and returns the result of that call;
            // otherwise this element's own Elements are returned.
            if ((this.Level < iLevel || this.Key != sKey) && this.Elements.Count > 0)
                return this.Elements[0].GetSameLevelElements(iLevel, sKey);

            return this.Elements;

        }

        /// <summary>
        /// Search for element by Key, the element itself or its children.
        /// First search the same parent, if there is no then search the parents' children
        /// </summary>
        internal GDEElement Find(string sKey)
        {
            // Direct children are checked first, and the last matching child wins. Otherwise the
            // search goes depth-first through the children in order and returns null when nothing
            // matches.
            GDEElement gdeElt = null;
            if (this.Key == sKey)
                return this;
            foreach (GDEElement gdeElt1 in this.Elements)
            {
                if (gdeElt1.Key == sKey)
                {
                    gdeElt = gdeElt1;
                }
            }
            if (gdeElt == null)
            {
                foreach (GDEElement gdeElt1 in this.Elements)
                {
                    gdeElt = gdeElt1.Find(sKey);
                    if (gdeElt != null)
                        break;
                }
            }

            return gdeElt;
        }
        #endregion
        #endregion

    }
}
