/*
 * Finds the 1-based position of a named field within a dataset's field list in the exported
 * workspace XML. Execute pulls the navigator, properties document, dataset name and field name
 * from the parameter collection. It then builds the field-list XPath from the properties template
 * and walks the matching nodes. The position is appended to the collection as an output parameter.
 */
using System;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;
using System.Xml;
using System.Xml.XPath;
using ESRI.PRIREFEN.GISXDE.Model;


namespace ESRI.PRIREFEN.GISXDE.Action
{
    class ResolveFieldPosition:GDEAction
    {
        

        #region Members
        private GDEActionType m_gdeType= GDEActionType.Unknown;

        private GDEWorkspace gdeWS;      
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
            XPathNavigator wsXPathNavigator=null;
            XmlDocument wsProperties=null;
            String datasetName="";
            String fieldName="";
            if (GDEType == GDEActionType.Unknown)
                return null;
            GDEParameter param= parameters.Find("WSXPathNavigator");
            if (param != null)
            {
                wsXPathNavigator = (XPathNavigator)param.Value;               
            }
            param = parameters.Find("Properties");
            if (param != null)
            {
                wsProperties = (XmlDocument)param.Value;
            }
            param = parameters.Find("DatasetName");
            if (param != null)
            {
                datasetName = (String)param.Value;
            }
            // The field name is read from the parameter named after the action type, which for the
            // FieldName type is FieldName.
            param = parameters.Find(m_gdeType.ToString());
            if (param != null)
            {
               fieldName  = (String)param.Value;
            }
            // Any missing or empty input returns null rather than the collection; a wrongly typed
            // value makes one of the casts above throw.
            if (wsXPathNavigator == null || wsProperties == null
                || fieldName==null ||fieldName.Length==0
                ||datasetName==null || datasetName.Length ==0)
                return null;
            String xPathForFldValues = GDEAction.RetrievePropertyXpath("Name", "Fields", "Data", "All", wsProperties);
            GDEPropertyXPath fldValsXpath = new GDEPropertyXPath(xPathForFldValues);
            // The template's parameter at index 1 is filled with the dataset name before the XPath
            // is run.
            String paramNameDSN = fldValsXpath.GetParameterName(1);
            fldValsXpath.SetParameterValue(paramNameDSN, datasetName);
            XPathNodeIterator fldValsXpthNI = GDEAction.ProcessPropertyXpath(wsXPathNavigator, fldValsXpath);
            int position = 0;
            Boolean found = false;
            // Position counts each non-null value up to and including the match, so fields A, B, C
            // searched for B give 2. The comparison is case-sensitive.
            while (fldValsXpthNI != null && fldValsXpthNI.MoveNext())
            {
                String fldName = fldValsXpthNI.Current.Value;
                if (fldName != null)
                {
                    position++;
                    if (fldName == fieldName)
                    {
                        found = true;
                        break;
                    }
                }
            }
            // If the field is absent, the collection is returned unchanged with no position()
            // output.
            if (found && fldValsXpthNI != null)
            {
                new GDEDomainValue(fldValsXpath, fldValsXpthNI);
                param = new GDEParameter();
                param.Direction = GDEParameterDirection.output;
                param.Name = "position()";
                param.Value = position.ToString();
                parameters.Add(param);
            }
            return parameters;
        }
       
        #endregion
    }
}
