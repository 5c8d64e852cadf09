/*
 * Validates XML, given as an XmlDocument, a string or a TextReader, against one schema and records
 * the outcome on the instance. Each overload loads the input into a new XmlDocument exposed as
 * Document, adds the schema to the reader settings' schema set, then calls Validate with
 * ValidationCallBack, which clears IsValidXml and appends each message. The XmlDocument overload
 * serialises its input to text and delegates to the overload that takes the schema as a string.
 * Exceptions are not rethrown; their messages go into the same error list and the method returns
 * false.
 */
using System;
using System.Xml;
using System.Xml.Schema;
using System.IO;


namespace ESRI.PRIREFEN.GISXDE.XmlUtils
{
    public class XMLSchemaValidator
    {
        /// <summary>
        /// Set true as a validation attempt starts and cleared by the callback or a caught
        /// exception; an early return on null input leaves it holding its previous value.
        /// </summary>
        private bool isValidXml;
        private XmlDocument mDocument;
        /// <summary>
        /// Never cleared, so messages pile up across calls on one instance; use a new validator to
        /// get a fresh list.
        /// </summary>
        private System.Collections.Generic.List<string> mErrors = new System.Collections.Generic.List<string>();

        public XMLSchemaValidator()
        {
            
        }

        public XmlDocument Document
        {
            get
            {
                return mDocument;
            }
        }
        
        public System.Collections.Generic.List<string> ValidationsErrors
        {
            get
            {
                return mErrors;
            }
        }
        public bool IsValidXml
        {
            get
            {
                return isValidXml;
            }
        }
        private void ValidationCallBack(object sender, ValidationEventArgs args)
        {
            // Empty messages are skipped; severity is not checked, so a warning with text also
            // marks the XML invalid.
            if (args.Message != null && args.Message.Length > 0)
            {
                isValidXml = false;
                mErrors.Add(args.Message);
            }
        }

        public bool ValidXmlDoc(XmlDocument xml, string schemaNamespace, string schemaUri)
        {
            try
            {
                if (xml == null)
                {
                    return false;
                }

                // Document holds the caller's object only until the delegated call replaces it
                // with a freshly loaded copy.
                mDocument = xml;
                System.IO.StringWriter sw = new System.IO.StringWriter();
                XmlTextWriter textWriter = new XmlTextWriter(sw);
                // An XmlTextWriter over a StringWriter turns the document back into markup text
                // for the string overload.
                xml.WriteTo(textWriter);
                String Xml = sw.ToString();

                return ValidXmlDoc(Xml, schemaNamespace, schemaUri);
            }
            catch (Exception ex)
            {
                isValidXml = false;
                mErrors.Add(ex.Message);
                return IsValidXml;
            }
        }

        // Validate XML using this method
        public bool ValidXmlDoc(TextReader tr, string schemaNamespace, XmlReader schema)
        {
            isValidXml = true;
            if (tr == null)
            {
                return false;
            }
            try
            {
                XmlReaderSettings rs = new XmlReaderSettings();
                rs.ValidationType = ValidationType.Schema;
                XmlReader reader = XmlReader.Create(tr, rs);

                XmlDocument document = new XmlDocument();
                // Load reads the whole input; text that is not well-formed throws here, and the
                // catch records its message.
                document.Load(reader);
                mDocument = document;

                rs.Schemas.Add(schemaNamespace, schema);
                ValidationEventHandler eventHandler = new ValidationEventHandler(ValidationCallBack);
                // With a handler supplied, Validate reports each problem to ValidationCallBack
                // instead of throwing.
                document.Validate(eventHandler);
                return IsValidXml;
            }
            catch (Exception e)
            {
                isValidXml = false;
                mErrors.Add(e.Message);
                return IsValidXml;
            }
        }

        public bool ValidXmlDoc(string Xml, string schemaNamespace, XmlReader schema)
        {
            // Null or empty XML or a null schema reader returns false without resetting IsValidXml
            // or recording a message.
            if (Xml == null || schema == null || Xml.Length == 0)
            {
                return false;
            }
            isValidXml = true;
            try
            {
                XmlReaderSettings rs = new XmlReaderSettings();
                rs.ValidationType = ValidationType.Schema;
                TextReader tr = new System.IO.StringReader(Xml);
                XmlReader reader = XmlReader.Create(tr, rs);

                XmlDocument document = new XmlDocument();
                document.Load(reader);
                mDocument = document;

                rs.Schemas.Add(schemaNamespace, schema);
                ValidationEventHandler eventHandler = new ValidationEventHandler(ValidationCallBack);
                document.Validate(eventHandler);
                return IsValidXml;
            }
            catch (Exception e)
            {
                isValidXml = false;
                mErrors.Add(e.Message);
                return IsValidXml;
            }
        }

        public bool ValidXmlDoc(string Xml, string schemaNamespace, string schemaUri)
        {
            // All three strings must be non-null and the XML non-empty; otherwise false is
            // returned with nothing recorded.
            if (Xml == null || schemaNamespace == null || schemaUri == null || Xml.Length == 0)
            {
                return false;
            }
            isValidXml = true;
            try
            {
                XmlReaderSettings rs = new XmlReaderSettings();
                rs.ValidationType = ValidationType.Schema;
                TextReader tr = new System.IO.StringReader(Xml);
                XmlReader reader = XmlReader.Create(tr, rs);

                XmlDocument document = new XmlDocument();
                document.Load(reader);
                mDocument = document;

                // schemaUri is wrapped in a StringReader, so its value is parsed as the schema's
                // own XSD text, not opened as a location.
                XmlTextReader schemaReader = new XmlTextReader(new System.IO.StringReader(schemaUri));
                rs.Schemas.Add(schemaNamespace, schemaReader);
                ValidationEventHandler eventHandler = new ValidationEventHandler(ValidationCallBack);
                document.Validate(eventHandler);
                return IsValidXml;
            }
            catch (Exception e)
            {
                isValidXml = false;
                mErrors.Add(e.Message);
                return IsValidXml;
            }
        }
    }
}
