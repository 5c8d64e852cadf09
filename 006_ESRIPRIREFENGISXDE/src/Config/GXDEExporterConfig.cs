/*
 * Builds the checked form of an exporter configuration. The constructor validates the
 * configuration XML against the embedded GDEConfigSchema resource. It then transforms the XML with
 * the embedded get_xpaths style sheet into an Elements document, parses the original into
 * Configuration, and parses the embedded GDEDataProperties resource into Properties. Each failed
 * step adds an error message to the caller's GDEMsgs collection and returns early, so IsValid
 * stays false and the later documents stay null. Callers must check IsValid before reading any of
 * the three documents.
 */
using System;
using System.IO;
using System.Xml;
using ESRI.PRIREFEN.GISXDE.Message;
using ESRI.PRIREFEN.GISXDE.Properties;
using ESRI.PRIREFEN.GISXDE.XmlUtils;

namespace ESRI.PRIREFEN.GISXDE.Config
{
    public class GXDEExporterConfig
    {

        /// <summary>
        /// Set to true only as the last step of the constructor, after every parse has succeeded.
        /// </summary>
        private bool m_IsValid;
        private XmlDocument m_Elements;
        private XmlDocument m_Config;
        private XmlDocument m_GDEDataProperties;

        /// <summary>
        /// Supplied by the caller and shared with it, so messages added here show up in the
        /// caller's collection; when it is null, the Add helpers drop every message.
        /// </summary>
        private GDEMsgs m_GxDEMessages;

        internal GXDEExporterConfig(string GXDEConfigXml, GDEMsgs GDEMsgs)
        {
            string sMsg = "";
            m_GxDEMessages = GDEMsgs;

            //check string argument
            if (GXDEConfigXml == null)
            {
                // Only null throws; an empty string goes on to schema validation and is reported
                // there.
                throw new System.Exception("GXDEConfig:: Null argument");
            }

            XMLSchemaValidator xmlValidator = new XMLSchemaValidator();
            // The outcome is read from IsValidXml below rather than from a return value.
            xmlValidator.ValidXmlDoc(GXDEConfigXml, "", GISXDE.Properties.Resources.GDEConfigSchema);

            if (!xmlValidator.IsValidXml)
            {
                sMsg = "GXDE Configuration file is not valid";
                AddErrorMessage(sMsg);
                // This return and the early returns below leave m_IsValid false and every document
                // not yet parsed null.
                return;
            }

            //transform config file into a xml doc that displays all the nodes and attributes as elements
            XMLTransformer template = new XMLTransformer();

            // The style sheet comes from the embedded resources, so this can fail only if that
            // resource is unreadable.
            System.Xml.XmlTextReader sr = new System.Xml.XmlTextReader(new StringReader(GISXDE.Properties.Resources.get_xpaths));

            template.Load(sr);
            if (!template.TemplateIsLoaded)
            {
                sMsg = "Corrupted resource file";
                AddErrorMessage(sMsg);
                return;
            }

            // An empty transform result counts as failure, because an empty string cannot be
            // parsed into the Elements document.
            string elementsContent = template.Transform(GXDEConfigXml);
            if (elementsContent.Length == 0)
            {
                sMsg = "Unable to serialize config file";
                AddErrorMessage(sMsg);
                return;
            }

            //read transformed file into a xml doc
            m_Elements = XMLFile.ReadXMLContent(elementsContent);

            //store Xml config file
            m_Config = XMLFile.ReadXMLContent(GXDEConfigXml);

            // Both parses are checked together, so a failure in either one gives the same message.
            if (m_Config == null || m_Elements == null)
            {
                sMsg = "Unable to parse config file";
                AddErrorMessage(sMsg);
                return;
            }
            
            //Read GDE Data Properties file
            m_GDEDataProperties = XMLFile.ReadXMLContent(Resources.GDEDataProperties);

            if (m_GDEDataProperties == null)
            {
                sMsg = "Unable to parse GDE Data Properties file";
                AddErrorMessage(sMsg);
                return;
            }
            
            // Added only after every step above has succeeded, so it appears only for a usable
            // configuration.
            AddInformativeMessage("GIS data exchange parameters are correctly configured.");

            m_IsValid = true;

            return;
        }

        internal bool IsValid
        {
            get { return m_IsValid; }
        }

        /// <summary>
        /// Null unless IsValid is true.
        /// </summary>
        internal XmlDocument Elements
        {
            get
            {
                return m_Elements;
            }
        }

        /// <summary>
        /// Gets the Configuration as an XmlDoc for the GXDE File
        /// </summary>
        internal XmlDocument Configuration
        {
            get
            {
                return m_Config;
            }
        }

        /// <summary>
        /// Gets the the Properties as an XmlDoc for the GXDE File
        /// </summary>
        internal XmlDocument Properties
        {
            get
            {
                return m_GDEDataProperties;
            }
        }
        /// <summary>
        /// Gets the Binded collection
        /// </summary>
      internal GDEMsgs Messages
        {
            get
            {
                return this.m_GxDEMessages;
            }
        }

        /// <summary>
        /// This helper and the next two drop a message silently when the collection is null or the
        /// text is null or empty.
        /// </summary>
        internal void AddInformativeMessage(string msg)
        {
            if ((this.m_GxDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                this.m_GxDEMessages.Add(new GDEMsg(GDEMessageType.Informative, msg));
            }
        }

        internal void AddWarningMessage(string msg)
        {
            if ((this.m_GxDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                this.m_GxDEMessages.Add(new GDEMsg(GDEMessageType.Warning, msg));
            }
        }

        internal void AddErrorMessage(string msg)
        {
            if ((this.m_GxDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                this.m_GxDEMessages.Add(new GDEMsg(GDEMessageType.Error, msg));
            }
        }

        /// <summary>
        /// Records the exception as an error whose text is the message, a newline and the stack
        /// trace.
        /// </summary>
        internal void AddExceptionMessage(System.Exception e)
        {
            if ((this.m_GxDEMessages != null) && (e != null))
            {
                this.m_GxDEMessages.Add(new GDEMsg(GDEMessageType.Error, e.Message + "\n " + e.StackTrace));
            }
        }

    }
}
