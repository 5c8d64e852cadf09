/*
 * Converts source XML into a temporary GDB-XML file and imports that file into a workspace. For an
 * external format, GDEImportFormat first applies the embedded style sheet whose resource key is
 * Name, passing envelope, dataset name and projection parameters, and writes internal GDE XML to a
 * temporary file. The internal XML is validated against the embedded GDEImportSchema and
 * transformed with the GXDE2GDB style sheet into a second temporary file, whose path is returned.
 * GDEImporter clears its message collection and hands it to the format, so both write into one
 * list. It then creates the workspace through WSFactory, imports the file, and reports per-step
 * counts. GeoRasFormat presets the resource key and the external type.
 */
namespace ESRI.PRIREFEN.GISXDE.Importer
{
    using ESRI.ArcGIS.Geodatabase;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Xml;
    using System.Xml.Schema;
    using System.Xml.Xsl;
    using ESRI.ArcGIS.esriSystem;
    using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces;
    using ESRI.PRIREFEN.GISXDE.ArcGISCommun;
    using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;
    using ESRI.PRIREFEN.GISXDE.Properties;
    using ESRI.PRIREFEN.GISXDE.XmlUtils;
    using ESRI.PRIREFEN.GISXDE.Message;
    using ESRI.PRIREFEN.GISXDE.Config;
    using ESRI.ArcGIS.Geometry;
    using Path = System.IO.Path;

    public class GDEImportFormat
    {
        private const string GDE_IMPORT_SCHEMA = "GDEImportSchema";
        /// <summary>
        /// Resource key of the style sheet that turns internal GDE XML into GDB-XML.
        /// </summary>
        private const string GDB_XSLT = "GXDE2GDB";
        /// <summary>
        /// Holds the conversion style sheet, loaded from the resource whose key is Name;
        /// Transform2GDEXml uses it.
        /// </summary>
        private XslCompiledTransform m_GDETransformator;
        private XslCompiledTransform m_GDBTransformator;
        private ImportFormatType m_Type;
        private string m_FormatName = "";
        /// <summary>
        /// A value of 0 means no code; the WKT of SpatialReference is then sent to the style sheet
        /// instead.
        /// </summary>
        private int m_ProjectionFactoryCode;
        private ESRI.ArcGIS.Geometry.ISpatialReference m_SpatialReference;
        private ESRI.ArcGIS.Geometry.IEnvelope m_IEnvelope;
        private GDEMsgs m_GDEMessages = null;
        /// <summary>
        /// Passed to the conversion style sheet as the FeatureDatasetName parameter.
        /// </summary>
        private string m_FeatureDSName = "FCDataset";

        /// <summary>
        /// Each read calls Validate, which may load a style sheet and add messages, so reading this
        /// property has side effects.
        /// </summary>
        public bool isValid
        {
            get
            {
                return Validate();
            }
        }

        public string Name
        {
            get
            {
                return m_FormatName;
            }
            set
            {
                // The check is on the current value, not the new one: after Name has been set to
                // null, later assignments have no effect.
                if (m_FormatName != null)
                    m_FormatName = value;
            }
        }

        public ESRI.PRIREFEN.GISXDE.Message.GDEMsgs Messages
        {
            get
            {
                return m_GDEMessages;
            }
            // GDEImporter assigns its own collection here before each transform, so the format's
            // messages land in the importer's list.
            internal set
            {
                m_GDEMessages = value;
            }
        }

        public string FeatureDatasetName
        {
            get
            {
                return m_FeatureDSName;
            }

            set
            {
                // The check is on the current value: once the name is null or empty, later
                // assignments are ignored.
                if ((m_FeatureDSName != null) && (m_FeatureDSName.Length > 0))
                    m_FeatureDSName = value;
            }
        }

        public int ProjectionFactoryCode
        {
            get
            {
                return m_ProjectionFactoryCode;
            }
            set
            {
                m_ProjectionFactoryCode = value;
            }
        }

        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference
        {
            get
            {
                return m_SpatialReference;
            }
            set
            {
                m_SpatialReference = value;
            }
        }

        public ESRI.ArcGIS.Geometry.IEnvelope Envelope
        {
            get
            {
                return m_IEnvelope;
            }
            set
            {
                m_IEnvelope = value;
            }
        }

        public ImportFormatType FormatType
        {
            get
            {
                return m_Type;
            }
            internal set
            {
                m_Type = value;
            }
        }

        /// <summary>
        /// Performs a transformation of an input document to a file which contains records
        /// according to GDB-xsd.xsd schema.
        /// </summary>
        /// <param name="source">Input document</param>
        /// <returns>URI of the transform</returns>
        public string Transform2GDBXml(XmlReader source)
        {
            // Starts as the caller's reader; for an external format it is replaced by a reader
            // over the intermediate GDE file.
            XmlReader reader = source;
            XmlWriter writer = null;
            bool result = false;
            // Loading the GDB style sheet first makes a missing resource fail before any
            // conversion work starts.
            result = this.InitializeGDBTransformator();

            if (!result)
            {
                throw new Exception("Unable to create GDB Transformator");
            }

            // An internal format skips the conversion, so the source must already be GDE XML, and
            // its BaseURI must name a local file.
            if (m_Type == ImportFormatType.external_format)
            {
                result = InitializeGxDETransformator();
                if (!result)
                {
                    throw new Exception("Unrecognized Format");
                }

                if (m_IEnvelope == null)
                {
                    throw new Exception("Bad envelope values");
                }

                
                // A code of 0 skips this check; a nonzero code must produce a projected coordinate
                // system.
                if ((ProjectionFactoryCode != 0) && (VerifyProjectionCode() != true))
                {
                    throw new Exception("Unrecognized projection factory code value");
                }

                AddInformativeMessage("Transforming to internal format");

                // Transform2GDEXml logs its own errors and returns null on failure.
                reader = this.Transform2GDEXml(source);
                if (reader == null)
                {
                    throw new Exception("Unable to convert to internal format");
                }
            }

            try
            {
                // Reads the converted GDE xml by gxde
                Uri u = new Uri(reader.BaseURI);
                // Reopens the file behind the reader's BaseURI so schema validation reads it
                // separately and the reader is left unread for the transform. An empty or non-file
                // BaseURI makes the Uri construction throw, and that exception leaves this method
                // uncaught.
                TextReader gdeTR = new StreamReader(u.LocalPath);
                List<string> errors = null;
                AddInformativeMessage("Validation internal format");
                bool isValidGDE = ValidateGxDEXml(gdeTR, out errors);
                if (!isValidGDE)
                {
                    AddErrorMessage("Invalid internal GDE Xml");
                    foreach (string item in errors)
                    {
                        AddErrorMessage(item);
                    }
                    // Every schema error has been logged by this point; the finally block still
                    // closes the reader.
                    return null;
                }

                if (isValidGDE == true)
                {
                    try
                    {
                        writer = null;
                        // The output path is the temporary file name with .xml appended, for
                        // example tmp1A2.tmp becomes tmp1A2.tmp.xml, so it is a different file
                        // from the one GetTempFileName created.
                        string gdbUri = Path.GetTempFileName();
                        gdbUri = gdbUri + ".xml";
                        writer = new XmlTextWriter(gdbUri, System.Text.Encoding.Default);
                        // Reloaded because the field is set to null after each run below.
                        result = InitializeGDBTransformator();

                        if (result == true)
                        {
                            AddInformativeMessage("Transforming to GDB format");
                            m_GDBTransformator.Transform(reader, writer);
                            writer.Flush();
                            writer.Close();
                            writer = null;
                            m_GDBTransformator = null;
                        }

                        // The path is handed back to the caller for the workspace import; the file
                        // is not deleted here.
                        return gdbUri;
                    }
                    catch (Exception e)
                    {
                        writer = null;
                        // Logs the exception and falls through to return null.
                        AddExceptionMessage(e);
                    }
                }

                return null;
            }
            finally
            {
                // Runs on every path and closes the reader; for an internal format that reader is
                // the caller's source.
                if (reader != null)
                {
                    reader.Close();
                }
                reader = null;
                if (writer != null)
                {
                    writer.Close();
                }
                writer = null;
            }
        }

        #region private methods.

        /// <summary>
        /// Handles three cases. An internal format without a loaded style sheet loads the one whose
        /// resource key is Name. An external format without one fails, because Transform2GDBXml
        /// loads it beforehand. Any loaded style sheet passes.
        /// </summary>
        private bool Validate()
        {
            if ((m_Type == ImportFormatType.internal_format) && (m_GDETransformator == null))
            {
                string resourceItem = Resources.ResourceManager.GetString(Name, Resources.Culture);
                if (resourceItem == null)
                {
                    AddErrorMessage("unrecognized Format");
                    return false;
                }

                try
                {
                    m_GDETransformator = new XslCompiledTransform();
                    XmlTextReader tr = new XmlTextReader(new StringReader(resourceItem));
                    m_GDETransformator.Load(tr);

                }
                catch (Exception e)
                {
                    AddExceptionMessage(e); 
                    return false;
                }
                return true;
            }

            if ((m_Type == ImportFormatType.external_format) && (m_GDETransformator == null))
            {
                AddErrorMessage("unknown Format");
                return false;
            }

            if (m_GDETransformator != null)
                return true;

            AddErrorMessage("Uknown error");
            return false;
        }

        /// <summary>
        /// Writes the internal GDE XML to a temporary file and returns a reader over it, or null
        /// after logging an error.
        /// </summary>
        private XmlReader Transform2GDEXml(XmlReader source)
        {
            XmlWriter writer = null;

            if (this.isValid == true)
            {
                try
                {
                    string uri = Path.GetTempFileName();
                    writer = new XmlTextWriter(uri, System.Text.Encoding.Default);

                    XsltArgumentList parameters = new XsltArgumentList();

                    if ((FeatureDatasetName != null) && (FeatureDatasetName.Length > 0))
                    {
                        parameters.AddParam("FeatureDatasetName", "", FeatureDatasetName);
                    }

                    if (m_IEnvelope != null)
                    {
                        // ToString uses the invariant culture, so the style sheet always receives
                        // a period as the decimal separator.
                        parameters.AddParam("XMin", "", m_IEnvelope.XMin.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        parameters.AddParam("YMin", "", m_IEnvelope.YMin.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        parameters.AddParam("XMax", "", m_IEnvelope.XMax.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        parameters.AddParam("YMax", "", m_IEnvelope.YMax.ToString(System.Globalization.CultureInfo.InvariantCulture));
                    }

                    if (ProjectionFactoryCode != 0)
                    {
                        // Sent only for a nonzero code.
                        parameters.AddParam("WKID", "", ProjectionFactoryCode.ToString());
                    }

                    // Needs either a projection code or a spatial reference; with neither, no
                    // projection parameter could be sent.
                    if ((ProjectionFactoryCode == 0) && ( m_SpatialReference == null))
                    {
                        this.AddErrorMessage("no SpatialReference code has been specified");
                        return null;
                    }

                    // The WKT is sent only when no code is set, so the style sheet receives
                    // exactly one of WKID or WKT.
                    if (ProjectionFactoryCode == 0)
                    {
                        string wkt = getProjectionString();

                        parameters.AddParam("WKT", "", wkt);
                    }

                    // The writer is closed before the same file is reopened for reading, so the
                    // reader sees the complete output.
                    m_GDETransformator.Transform(source, parameters, writer);
                    writer.Close();
                    XmlTextReader gdeReader = new XmlTextReader(uri);
                    // A null resolver stops the reader from fetching any external resource the
                    // file refers to.
                    gdeReader.XmlResolver = null;
                    return gdeReader;
                }
                catch (Exception e)
                {
                    AddExceptionMessage(e);
                }
                finally
                {
                    writer = null;
                }
            }
            return null;
        }

        /// <summary>
        /// Creates the spatial reference environment by ProgID, exports SpatialReference to a PRJ
        /// temporary file, and returns that file's whole text. Returns an empty string when no
        /// spatial reference is set.
        /// </summary>
        private string getProjectionString ()
        {
            string wkt = "";

            if (m_SpatialReference == null)
                return wkt;

            Type factoryType =
                Type.GetTypeFromProgID("esriGeometry.SpatialReferenceEnvironment");
            object o = Activator.CreateInstance(factoryType);

            ISpatialReferenceFactory3 spatRefFactory = o as ISpatialReferenceFactory3;

            string uri = Path.GetTempFileName();
            spatRefFactory.ExportESRISpatialReferenceInfoToPRJFile(uri, (ISpatialReferenceInfo) m_SpatialReference);
            System.IO.FileStream fi = System.IO.File.OpenRead(uri);
            System.IO.StreamReader rd = new StreamReader(fi);
            
            wkt = rd.ReadToEnd();

            return wkt;
        }

        /// <summary>
        /// Internal API for validation purposes
        /// Validates a given modified gxde input file against the import schema
        /// </summary>
        /// <param name="tr">reader over the modified gxde input file</param>
        /// <param name="errors">list of validation's errors</param>
        internal static bool ValidateGxDEXml(TextReader tr, out List<string> errors)
        {
            // Validates the reader against the embedded GDEImportSchema for the given target
            // namespace, and returns the validator's error list through errors.
            XMLSchemaValidator validator = new XMLSchemaValidator();

            XmlTextReader sr = new XmlTextReader(new StringReader(Properties.Resources.GDEImportSchema));
            validator.ValidXmlDoc(tr, "http://schemas.gisxde.example/GisXDE/9.3", sr);
            errors = validator.ValidationsErrors;

            return validator.IsValidXml;
        }

        /// <summary>
        /// Loads the style sheet whose resource key is Name, for example GeoRAS2GXDE for
        /// GeoRasFormat. Returns false when no such resource exists or the load throws; the
        /// exception itself is discarded.
        /// </summary>
        private bool InitializeGxDETransformator()
        {
            string resourceItem = Resources.ResourceManager.GetString(Name, Resources.Culture);
            if (resourceItem == null)
            {
                return false;
            }

            try
            {
                m_GDETransformator = new XslCompiledTransform();
                XmlTextReader tr = new XmlTextReader(new StringReader(resourceItem));
                m_GDETransformator.Load(tr);
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Same as InitializeGxDETransformator, but always uses the GXDE2GDB resource.
        /// </summary>
        private bool InitializeGDBTransformator()
        {
            string resourceItem = Resources.ResourceManager.GetString(GDB_XSLT, Resources.Culture);
            if (resourceItem == null)
            {
                return false;
            }
            try
            {
                m_GDBTransformator = new XslCompiledTransform();
                XmlTextReader tr = new XmlTextReader(new StringReader(resourceItem));
                m_GDBTransformator.Load(tr);
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks the code by trying to create a projected coordinate system from it; any exception
        /// counts as an unrecognized code.
        /// </summary>
        private bool VerifyProjectionCode()
        {
            ISpatialReferenceFactory theSRFactory = new SpatialReferenceEnvironmentClass();
            try
            {
                theSRFactory.CreateProjectedCoordinateSystem(ProjectionFactoryCode);
            }
            catch
            {
                return false;
            }
            return true;
        }
        
        /// <summary>
        /// This helper and the next three drop a message silently when no collection is assigned or
        /// the text is null or empty.
        /// </summary>
        protected void AddInformativeMessage(string msg)
        {
            if ((m_GDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, msg));
            }
        }

        protected void AddWarningMessage(string msg)
        {
            if ((m_GDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                m_GDEMessages.Add(new GDEMsg(GDEMessageType.Warning, msg));
            }
        }

        protected void AddErrorMessage(string msg)
        {
            if ((m_GDEMessages != null) && (msg != null) && (msg.Length > 0))
            {
                m_GDEMessages.Add(new GDEMsg(GDEMessageType.Error, msg));
            }
        }

        protected void AddExceptionMessage(Exception e)
        {
            if ((m_GDEMessages != null) && (e != null))
            {
                m_GDEMessages.Add(new GDEMsg(GDEMessageType.Error, e.Message + "\n " + e.StackTrace));
            }
        }

        #endregion
        
        /// <summary>
        /// internal_format means the input is already GDE XML; external_format means it is first
        /// converted by the style sheet named by Name.
        /// </summary>
        public enum ImportFormatType
        {
            internal_format,
            external_format
        }
    }

    public class GeoRasFormat : GDEImportFormat
    {
        public GeoRasFormat ()
            : base()
        {
            // The name is the resource key of the GeoRAS conversion style sheet.
            Name = "GeoRAS2GXDE";
            this.FormatType = GDEImportFormat.ImportFormatType.external_format;
        }
    }

    public class GDEImporter 
	{
        private GDEMsgs m_GDEMessages = null;

        /// <summary>
        /// Internal, so instances come from GXDE.newGDEImporter.
        /// </summary>
        internal GDEImporter()
        {
            m_GDEMessages = new GDEMsgs();
        }

        public GDEMsgs Messages
        {
            get
            {
                return this.m_GDEMessages;
            }
        }
        
        /// <summary>
        /// Invalid arguments throw; any failure after that is caught, logged as an error and
        /// reported by returning false.
        /// </summary>
        public bool Import(XmlReader source, GDEImportFormat format, ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams.WSConnectionParams connParams)
        {
            
            ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.Workspace theWS = null;

            // check input params
            if (source == null)
            {
                throw new Exception("Bad source argument");
            }

            if (format == null)
            {
                throw new Exception("Bad format argument");
            }

            if (connParams == null)
            {
                throw new Exception("Bad connection parameters argument");
            }

            if (connParams.IsValid == false)
            {
                throw new Exception("Invalid connection parameters argument");
            }

            // Clearing the collection means each call reports only its own messages, and sharing
            // it with the format merges both sets into one list.
            m_GDEMessages.Clear();
            format.Messages = m_GDEMessages;

            try
            {
                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, "Starting format transformation"));
                string uri = format.Transform2GDBXml(source);

                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, "Creating Geodatabase"));
                theWS = WSFactory.Create(connParams);

                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, "Importing data"));
                // Subscribing before ImportXml makes each step change add a message while the
                // import runs.
                theWS.Steps.StepChanged += new EventHandler<OperStepChangedEventArgs>(Steps_StepChanged);
                theWS.ImportXml(uri);


                // After the import, one summary line is added for each recorded step.
                foreach (OperationStep step in theWS.Steps)
                {
                    string msg = step.Count + " feature(s) has been imported to " + step.Entity;
                    this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, msg));
                }

                theWS = null;
            }
            catch (Exception e)
            {
                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Error, e.Message + "\n " + e.StackTrace));
                return false;
            }
            finally
            {
                theWS = null;
            }
            return true;
        }

        /// <summary>
        /// Treats the file as internal GDE XML, so it is only schema-validated and then transformed
        /// to GDB-XML, with no format conversion.
        /// </summary>
        public bool Import (string gxdeXMLuri, WSConnectionParams connParams)
        {
            if (gxdeXMLuri == null || (gxdeXMLuri.Length == 0))
            {
                throw new Exception("Bad argument value");
            }

            if (connParams == null)
            {
                throw new Exception("Bad argument value");
            }

            if (connParams.IsValid == false)
            {
                throw new Exception("Invalid connection parameters argument");
            }

            m_GDEMessages.Clear();

            try
            {
                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, "Validating against Gxde schema"));
                // first we need to validate arguments
                // validate against GDE schema
                GDEImportFormat format = new GDEImportFormat();
                format.FormatType = GDEImportFormat.ImportFormatType.internal_format;
                format.Messages = m_GDEMessages;
                // This reader's BaseURI is the given file, which Transform2GDBXml reopens for
                // validation; the null resolver blocks external fetches.
                XmlTextReader textReader = new XmlTextReader(gxdeXMLuri);
                textReader.XmlResolver = null;
                XmlReader reader = textReader;
                string gdbURI = format.Transform2GDBXml(reader);

                ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.Workspace theWS;
                // transforms input into GDB-XML format
                // creates workspace

                theWS = WSFactory.Create(connParams);
                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, "Importing data"));
                theWS.Steps.StepChanged += new EventHandler<OperStepChangedEventArgs>(Steps_StepChanged);
                theWS.ImportXml(gdbURI);

                foreach (OperationStep step in theWS.Steps)
                {
                    string msg = step.Count + " feature(s) has been imported to " + step.Entity;
                    this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, msg));
                }
                theWS = null;
            }
            catch (Exception e)
            {
                this.m_GDEMessages.Add(new GDEMsg(GDEMessageType.Error, e.Message + "\n " + e.StackTrace));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only two operation names produce text; for any other name msg stays empty, and an
        /// informative message with empty text is still added.
        /// </summary>
        private void Steps_StepChanged(object sender, OperStepChangedEventArgs e)
        {
            string msg = "";
            if (e.currentStep.Operation == "Entity created")
            {
                msg = "FeatureClass " + e.currentStep.Entity + " has been created";
            }
            if (e.currentStep.Operation == "Data imported")
            {
                msg = "Data has been imported to " + e.currentStep.Entity;
            }
            m_GDEMessages.Add(new GDEMsg(GDEMessageType.Informative, msg));
        }
	}
}
