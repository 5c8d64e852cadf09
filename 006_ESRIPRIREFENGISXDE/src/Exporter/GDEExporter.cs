using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.XPath;
using System.IO;
using System.Xml.Xsl;

using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;
using ESRI.PRIREFEN.GISXDE.Model;
using ESRI.PRIREFEN.GISXDE.Message;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;

namespace ESRI.PRIREFEN.GISXDE.Exporter
{
   /// <summary>
   /// Provides generic functionality to export data from a geodatabase.
   /// </summary>
   public class GDEExporter
   {
      #region Members

      private GXDEExporterConfig m_oGXDEExporterConfig;
      private GDEModel m_oGDEModel;
      private GDEMsgs m_GDEMessages;      
      private XPathDocument m_XPathWorkspace;
      private GDEWorkspaces m_oGDEWkspaces;
      private Boolean m_isModelPopulated;
      private GDEWorkspaceExports m_GDEWSExports;

      /// <summary>
      /// Thread stack size in bytes handed to the model; it has to be set before LoadConfiguration,
      /// since that is when the value is copied into the model.
      /// </summary>
      private int m_ThreadStackSize = GXDEConstants.ExportThreadDefaultStackSize; // default size 

      /// <summary>
      /// Constructor
      /// </summary>
      internal GDEExporter()
      {
          m_GDEMessages = new GDEMsgs();
      }

      /// <summary>
      /// True only once a configuration has loaded, the model has been built, and both report
      /// themselves valid.
      /// </summary>
      public Boolean IsIntialized
      {
          get
          {
                return 
                    this.m_oGXDEExporterConfig != null && 
                    this.m_oGDEModel!= null && 
                    (this.m_oGXDEExporterConfig.IsValid && this.m_oGDEModel.IsValid);
          }
      }

      public int StackSize
      {
          get
          {
              return m_ThreadStackSize;
          }
          set
          {
              m_ThreadStackSize = value;
          }
      }

       
      #endregion

      #region Message related Properties

      

      /// <summary>
      /// Contains the messages that the application should be aware of
      /// </summary>
      public GDEMsgs Messages
      {
          get
          {
              return m_GDEMessages;
          }          
      }

      #endregion
      #region Workspace related properties

     
      public GDEWorkspaces GDEWorkspaces
      {
          get
          {
              return this.m_oGDEWkspaces;
          }
      }


      #endregion 
      #region Template
      private String m_ModelTemplate = "";
      public String Template
      {
          get
          {
              return m_ModelTemplate;
          }
      }
      #endregion

      #region Properties

      /// <summary>
      /// Created lazily the first time it is read. It throws if read before LoadConfiguration,
      /// because the model is still null then.
      /// </summary>
      public GDEWorkspaceExports GDEWSExports
      {
          get
          {
              if (m_GDEWSExports == null && m_oGDEModel.IsValid)
                  m_GDEWSExports = new GDEWorkspaceExports(m_oGDEModel);
              return m_GDEWSExports;
          }
      }

      #endregion

      #region Methods

      
      

      
      private Collection<GXDEDataset> RetrieveDatasetNames()
      {
         return this.m_oGDEModel.Datasets;
      }

      /// <summary>
      /// Adds a geoadatabase to the Model
      /// </summary>
      /// <param name="gdeWS">A reference to a geodatabase</param>
      private void AddGDEWorkspace(GDEWorkspace gdeWS)
      {
         if (!this.IsIntialized)
            return;
         if (gdeWS == null)
            return;
         if (this.GDEWorkspaces == null)
            return;
         GDEWorkspace ws = this.GDEWorkspaces.Find(gdeWS.Name);

         if(ws!=null)
            this.GDEWorkspaces.Remove(ws);
         this.GDEWorkspaces.Add(gdeWS);
      }

      /// <summary>
      /// Populates the model with the Metadata elements
      /// </summary>
      private void PrepareGDEWorkspaces()
      {
          // GDEWorkspaceExports will contain all export group objects that contain a single workspace
          String tmpFileName;
          // Each export runs once; its cached XPathDocument is reused later, so data changed in
          // the geodatabase afterwards is not re-read.
          foreach(GDEWorkspaceExport gwe in this.GDEWSExports)
          {
              m_oGXDEExporterConfig.AddInformativeMessage("Exporting data from " + gwe.GDEWorkspace.ConnectionParameters.Location + "...");
              if (gwe.XPathDocument == null)
              {
                  tmpFileName = gwe.ExportToFile();
                  gwe.XPathDocument = new XPathDocument(tmpFileName);
              }
              this.m_XPathWorkspace = gwe.XPathDocument;
              if (this.m_XPathWorkspace == null)
              {
                  throw new Exception("Specified dataset(s) does not exist");
              }
              // Every workspace's document is handed to the model under its own name, and
              // m_XPathWorkspace ends up holding only the last one.
              this.m_oGDEModel.SetXmlWorkspace(this.m_XPathWorkspace, gwe.GDEWorkspace.Name);
              
          }
      }

      /// <summary>
      /// Sets the content of the datasets with the values exported from the workspaces.
      /// </summary>
      private void PopulateModel()
      {
         if (!this.IsIntialized)
            throw new Exception("GxDEExporter has not been intialized!");
         try
         {
             PrepareGDEWorkspaces();
             m_oGDEModel.ProcessValues();
             m_isModelPopulated = true;
         }
         catch (Exception ex)
         {
             this.m_oGXDEExporterConfig.AddErrorMessage(ex.Message);
         }
      }
      private void SerializeModel(String outFile)
      {
         if (!this.IsIntialized)
            return;          
         this.m_oGDEModel.Serialize(outFile);
      }
      /// <summary>
      /// Unlike the path overload, this does not check IsIntialized and throws if no model has been
      /// loaded.
      /// </summary>
      private void SerializeModel(FileStream s)
      {          
         this.m_oGDEModel.SerializeTo(s);
      }
      #endregion

      #region Interface Methods

     

      /// <summary>
      /// Initializes the Exporter
      /// </summary>
      /// <param name="xmlConfig"></param>
      public void LoadConfiguration(String xmlConfig)
      {
         // On an invalid configuration it returns before the model is built, so IsIntialized stays
         // false. Any exception is reported as a missing-workspace message.
         try
         {
             this.m_isModelPopulated = false;
             this.m_GDEWSExports = null;
             this.m_oGXDEExporterConfig = new GXDEExporterConfig(xmlConfig, this.Messages);
             if (!this.m_oGXDEExporterConfig.IsValid)
             {
             
                 return;
             }
             this.m_oGDEModel = new GDEModel(this.m_oGXDEExporterConfig);
             // pass desired thread stack size to the GDEModel
             m_oGDEModel.StackSize = this.StackSize;
             
             this.m_oGDEWkspaces = m_oGDEModel.GDEWorkspaces; 
             // The template is the model serialized before any data has been exported into it.
             m_ModelTemplate = m_oGDEModel.Serialize();
         }
         catch
         {
             this.Messages.Add(new GDEMsg(GDEMessageType.Error, "Specified workspace does not exist"));
         }
      }

      /// <summary>
      /// Initializes the Exporter
      /// </summary>
      /// <param name="xmlUri"></param>
      public void LoadConfigurationPath(String xmlUri)
      {
         if (xmlUri == null || xmlUri.Length == 0)
            throw new Exception("Wrong argument value");
         if (!File.Exists(xmlUri))
            throw new Exception("URI has not been found.");
         using (StreamReader sr = new StreamReader(xmlUri))
         {
             // Reads the whole file as text and passes it to LoadConfiguration, which expects XML
             // content rather than a path.
             sr.BaseStream.Seek(0, SeekOrigin.Begin);
         
             LoadConfiguration(sr.ReadToEnd());
         }
      }

       /// <summary>
      /// Adds a geoadatabase to the Model
      /// </summary>
      /// <param name="wsConnParameters">Geodatabase connection parameters</param>
      public void AddGDEWorkspace(WSConnectionParams wsConnParameters, String name)
      {
          GDEWorkspace gdeWS = new GDEWorkspace(wsConnParameters, name);
          this.AddGDEWorkspace(gdeWS);
      }


      /// <summary>
      /// Exports the content of the geodatabase and dataset to the specified path.
      /// </summary>
      /// <param name="outputUri">Output URI</param>
      public Boolean Export(String outputUri)
      {
          // Messages are cleared, so the return value reflects only this call. After the first
          // population, later calls only reprocess values and do not export the workspaces again.
          Messages.Clear();
          try
         {             
             //Used to export a model/geodatabase
             if (!m_isModelPopulated)
             {
                 this.PopulateModel();
             }else
                this.m_oGDEModel.ProcessValues();

             this.SerializeModel(outputUri);
             // The location is remembered for Transform. It is stored even when populating logged
             // errors, because those errors do not throw.
             this.m_LastSerializedModelLocation = outputUri;
         }
         catch (Exception ex)
         {
             Messages.Add(new GDEMsg(GDEMessageType.Error, ex.Message));
         }
          Boolean isValid = true;
          // Errors logged by PopulateModel land in the config's list, so they only appear here if
          // that list is the same Messages object passed in at load time.
          if (Messages.ConstructErrorMsgs().Count > 0)
          {
              isValid = false;
          }
         return isValid;         
      }
       /// <summary>
      /// Exports the content of the geodatabase and dataset to the specified filestream
      /// </summary>
      /// <param name="fs">A filestream</param>
      public Boolean Export(FileStream fs)
      {
          Messages.Clear();
          try
          {
              //Used to export a model/geodatabase
              if (!m_isModelPopulated)
              {
                  this.PopulateModel();
              }
              else
                  this.m_oGDEModel.ProcessValues();

              this.SerializeModel(fs);
              // Only datasets reporting valid get a success message.
              foreach (GXDEDataset ds in m_oGDEModel.Datasets)
              {
                  if (ds.isValid)
                  {
                      String success = ds.Name + " has been exported";
                      Messages.Add(new GDEMsg(GDEMessageType.Informative, success));
                  }
              }
              Messages.Add(new GDEMsg(GDEMessageType.Informative, "GIS data from geodatabase successfully exported."));
              // Only the file name of the stream is remembered, so Transform reads back what was
              // written to that file.
              m_LastSerializedModelLocation= fs.Name;
          }
          catch (Exception ex)
          {              
              Messages.Add(new GDEMsg( GDEMessageType.Error, ex.Message));
          }   
          GDEMsgs errors = Messages.ConstructErrorMsgs();
          Boolean isValid=true;
          if (errors.Count > 0)
          {
              isValid = false;
          }
          return isValid;
      }

       /// <summary>
      /// Transform the generetaed model. This is not to be called in the same thread as that of Export().
      /// </summary>
      /// <param name="xslt">An extensible style sheet transformation object which is bound to a specific style sheet.</param>
      /// <param name="outputUri">Output URI where the transform model will be saved.</param>
      public void Transform(XslCompiledTransform xslt, String outputUri)
      {
          if (xslt == null || outputUri == null)
              throw new Exception("Null parameter(s)");     
          // Requires a previous successful Export whose output still exists on disk.
          if (m_LastSerializedModelLocation == null || m_LastSerializedModelLocation.Length == 0 || !File.Exists(m_LastSerializedModelLocation))
              throw new Exception("Model had not been serialized yet");
          xslt.Transform(m_LastSerializedModelLocation, outputUri);

      }
      /// <summary>
      /// Transform the generetaed model. This is not to be called in the same thread as that of Export().
      /// </summary>
      /// <param name="xslUri">XSL URI(file path)</param>
      /// <param name="outputUri">Output URI where the transform model will be saved.</param>
     public void Transform(String xslUri, String outputUri)
      {
          XslCompiledTransform xslt = null;
          if (xslUri == null || outputUri == null)
              throw new Exception("Null parameter(s)");
          if (!File.Exists(xslUri))
              throw new Exception("Cannot find " + xslUri);
          try
          {
              xslt = new XslCompiledTransform();
              xslt.Load(xslUri);

          }
          catch (Exception ex)
          {
              // Load failures are wrapped, and the original kept as the inner exception.
              throw new Exception("Unable to create a XslCompiledTransform object ", ex);
          }
          if (m_LastSerializedModelLocation == null || m_LastSerializedModelLocation.Length == 0 || !File.Exists(m_LastSerializedModelLocation))
              throw new Exception("Model had not been serialized yet");
          xslt.Transform(m_LastSerializedModelLocation, outputUri);

      }
      private String m_LastSerializedModelLocation="";
      /// <summary>
      /// Transform the generetaed model. This is not to be called in the same thread as that of Export().
      /// </summary>
      /// <param name="xslUri">XSL URI(file path)</param>
      /// <param name="inputUri">Input URI were the model has been serialized</param>
      /// <param name="outputUri">Output URI where the transform model will be saved.</param>
      public void Transform(String xslUri, String inputUri, String outputUri)
      {
          XslCompiledTransform xslt = null;
          if (xslUri == null ||inputUri==null|| outputUri == null)
              throw new Exception("Null parameter(s)");
          if (!File.Exists(inputUri))
              throw new Exception("Cannot find " + inputUri);
          if (!File.Exists(xslUri))
              throw new Exception("Cannot find " + xslUri);
          try
          {
              xslt = new XslCompiledTransform();
              xslt.Load(xslUri);

          }
          catch (Exception ex)
          {
              throw new Exception("Unable to create a XslCompiledTransform object ", ex);
          }    
          xslt.Transform(inputUri, outputUri);

      }
      #endregion
   }
}
