/*
 * ArcMap extension that keeps an XML configuration tree in the map document and builds layer,
 * field and parameter definitions from it. The constructor reads appSettings and registers the
 * instance in ApConfigWork.pApProgMgr; Startup supplies the application, whose setter caches the
 * document, focus map and status bar. Load and Save move the tree through the persistence stream
 * or an .xml file beside the .mxd, with m_XMLinMxd and oXMLMgr.XMLDoc kept on the same document.
 * LoadXml merges an application's XML under the root; GetApLayersByCollection reconciles caller
 * layers with stored ones, checks them against map and workspaces, and shows an input form when
 * needed.
 */
using System;
using Microsoft.VisualBasic;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic.CompilerServices;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Framework;
using System.IO;
using System.Diagnostics;
using System.Reflection;
using System.Xml;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Catalog;
using System.Windows.Forms;
using System.Collections.Specialized;
using System.Configuration;

namespace ESRI.PRIREFEN.ApFramework
{
	[Guid("b8151f78-4bf6-4bb0-9fb6-4cc231308b52")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ESRI.PRIREFEN.ApFramework.ApProgworkMgr")]
	[Microsoft.VisualBasic.ComClass("b8151f78-4bf6-4bb0-9fb6-4cc231308b52", "4714d248-595c-481b-b7c5-e890b21197b7", "03e084b9-4269-4f9a-99fe-8e900772da5d")]
	public partial class ApProgworkMgr : IExtension, IPersistVariant
	{
		/// <summary>
		/// Required method for ArcGIS Component Category registration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		[ComRegisterFunction, ComVisible(false)]
		public static void RegisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryRegistration(registerType);			
		}

		/// <summary>
		/// Required method for ArcGIS Component Category unregistration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		[ComVisible(false), ComUnregisterFunction()]
		public static void UnregisterFunction(Type registerType)
		{
		}

		#region ArcGIS Component Category Registrar generated code
		/// <summary> 
		/// Required method for ArcGIS Component Category registration - 
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryRegistration(Type registerType)
		{
			// The doubled braces in the format string are literal braces, so the key reads
			// HKEY_CLASSES_ROOT\CLSID\{b8151f78-4bf6-4bb0-9fb6-4cc231308b52}; registering that key
			// in the MxExtension category is what makes ArcMap create this class as an extension.
			String regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			MxExtension.Register(regKey);
		} 
		/// <summary>
		/// Required method for ArcGIS Component Category unregistration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryUnregistration(Type registerType)
		{
			// Removes the same CLSID key from the MxExtension category, built with the same
			// brace-wrapped GUID format as the registration.
			String regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			MxExtension.Unregister(regKey);
		} 

		#endregion

		/// <summary>
		/// The order matters: defaults first, then iniConstants, then the XML manager and utility
		/// helpers, then the static back-reference, and ReadConfig last so app settings override
		/// the defaults set here.
		/// </summary>
		public ApProgworkMgr()
		{
			// Default when no setting is read: the XML tree is written into the map document
			// stream rather than a side file.
			this.bSaveXMLInMap =  true;
			this.s = "";
			this.iniConstants();
			this.oXMLMgr = new ApXmlMgr();
			this.pUtils = new ApUtilsGen();
			// Copies the helper's own pUtilsSup; the property getter would fetch the same object
			// lazily if this line were absent.
			this.pUtilsSup = this.pUtils.pUtilsSup;
			// Static back-reference so other framework classes reach the manager; each new
			// instance replaces the previous one here.
			ApConfigWork.pApProgMgr = this;
			this.ReadConfig();
		}

		/// <summary>
		/// Reads every setting from ConfigurationManager.AppSettings, each with its own fallback,
		/// so a missing or bad entry never stops construction; the outer catch only logs.
		/// </summary>
		private void ReadConfig()
		{
			// DateTime ticks at entry; passed to write2Log as a start time so the log can show
			// elapsed time. Every method below uses the same lCheck pattern.
			long lCheck = System.DateTime.Now.Ticks;
			try
			{
				try
				{
					// The indexer returns null for a missing key; bool.TryParse(null) then fails
					// and the default below applies.
					this.s = ConfigurationManager.AppSettings["ESRI.PRIREFEN.SaveXMLInMap"];
				}
				catch (Exception exception)
				{
					// SetProjectError and ClearProjectError record and then clear the Visual Basic
					// runtime's Err state; the fallback value between them is what matters.
					ProjectData.SetProjectError(exception);
					this.s = "True";
					ProjectData.ClearProjectError();
				}
				// TryParse writes false when it fails, so the true default has to be set again.
				// Example: "False" gives false, "no" or a missing key gives true.
				if (!(bool.TryParse(this.s, out this.bSaveXMLInMap)))
				{
					this.bSaveXMLInMap = true;
				}
				try
				{
					this.s = ConfigurationManager.AppSettings["ESRI.PRIREFEN.DebugLevel"];
				}
				catch (Exception exception2)
				{
					ProjectData.SetProjectError(exception2);
					this.s = "0";
					ProjectData.ClearProjectError();
				}
				string tryStr = this.s;
				int iVal = ApConfigBasic.ProgDebugLevel;
				// iVal's seed is overwritten by TryParse (0 on failure), so the check below is
				// what sets the fallback. Example: "5" sets bits 1 and 4.
				bool ok = int.TryParse(tryStr, out iVal);
				ApConfigBasic.ProgDebugLevel = iVal;
				if (!ok)
				{
					ApConfigBasic.ProgDebugLevel = 0;
				}
				// A log file is opened only when some debug bit is set; with level 0 nothing below
				// up to the table names runs.
				if (ApConfigBasic.ProgDebugLevel > 0)
				{
					try
					{
						this.s = ConfigurationManager.AppSettings["ESRI.PRIREFEN.LogFilePath"];
						// A missing LogFilePath setting falls back to the temp folder.
						if (this.s == null)
						{
							this.s = ApConfigBasic.GetTempFolder();
						}
					}
					catch (Exception exception3)
					{
						ProjectData.SetProjectError(exception3);
						this.s = ApConfigBasic.GetTempFolder();
						ProjectData.ClearProjectError();
					}
                    // try the directory
					try
					{
						// Creates the folder if absent; a new DirectoryInfo is made afterwards
						// because Exists on the first object keeps its earlier answer.
						DirectoryInfo _logPath = new DirectoryInfo(this.s);
						if (!_logPath.Exists)
						{
                            _logPath.Create();
                            _logPath = new DirectoryInfo(this.s);
						}
						// If the folder still does not exist, the user's Personal folder is used
						// instead.
						if (!_logPath.Exists)
						{
                            _logPath = new DirectoryInfo(ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.Personal));
						}
						try
						{
							this.s = ConfigurationManager.AppSettings["ESRI.PRIREFEN.LogFileName"];
							// Operators.CompareString treats null as equal to "", so both a
							// missing key and an empty value give the default name "AP".
							if (Operators.CompareString(this.s, "", false) == 0)
							{
								this.s = "AP";
							}
						}
						catch (Exception exception4)
						{
							ProjectData.SetProjectError(exception4);
							this.s = "AP";
							ProjectData.ClearProjectError();
						}
						string _logFileName = this.s;
						// A name already ending in .log (any case) is opened with bAddTime false;
						// any other name, such as "AP", is opened with bAddTime true.
						if (_logFileName.ToUpper().EndsWith(".LOG"))
						{
							ApConfigBasic.OpenLogFile(_logFileName, _logPath.FullName, false, 14);
						}
						else
						{
							ApConfigBasic.OpenLogFile(_logFileName, _logPath.FullName, true, 14);
						}
					}
					catch (Exception exception5)
					{
						// Any failure while creating the folder or opening the file falls back to
						// a log named "AP" in the Personal folder.
						ProjectData.SetProjectError(exception5);
						// Couldn't create the log file on the specified dir, save on the user Folder
						ApConfigBasic.OpenLogFile("AP", ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.Personal), true, 14);
						ProjectData.ClearProjectError();
					}
				}
				try
				{
					// Eight names are read; C_UIDRECS has no fallback in the finally block, so it
					// stays null when the setting is missing.
					ApConfigWork.C_HYDROIDTABLENAME = ConfigurationManager.AppSettings["ESRI.PRIREFEN.UNIQUEIDTABLE"];
					ApConfigWork.C_LAYERKEYTABLENAME = ConfigurationManager.AppSettings["ESRI.PRIREFEN.LAYERKEYTABLE"];
					ApConfigWork.C_UNIQUEIDFIELD = ConfigurationManager.AppSettings["ESRI.PRIREFEN.UNIQUEIDFIELD"];
					ApConfigWork.C_LAYERNAMEFIELD = ConfigurationManager.AppSettings["ESRI.PRIREFEN.LAYERNAMEFIELD"];
					ApConfigWork.C_LAYERKEYFIELD = ConfigurationManager.AppSettings["ESRI.PRIREFEN.LAYERKEYFIELD"];
					ApConfigWork.C_IDNAMEFIELD = ConfigurationManager.AppSettings["ESRI.PRIREFEN.IDNAMEFIELD"];
					ApConfigWork.C_IDFLDNAME = ConfigurationManager.AppSettings["ESRI.PRIREFEN.IDFLDNAME"];
					ApConfigWork.C_UIDRECS = ConfigurationManager.AppSettings["ESRI.PRIREFEN.UIDRECS"];
				}
				catch (Exception exception6)
				{
					System.Exception exception = exception6;
					ProjectData.SetProjectError(exception);
					ProjectData.ClearProjectError();
				}
				finally
				{
					// Runs even if reading threw: each blank or missing name gets its default.
					// Example: no UNIQUEIDTABLE setting gives C_HYDROIDTABLENAME = "APUNIQUEID".
					ApConfigWork.C_HYDROIDTABLENAME = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_HYDROIDTABLENAME, "", false) == 0, "APUNIQUEID", ApConfigWork.C_HYDROIDTABLENAME));
					ApConfigWork.C_LAYERKEYTABLENAME = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_LAYERKEYTABLENAME, "", false) == 0, "LAYERKEYTABLE", ApConfigWork.C_LAYERKEYTABLENAME));
					ApConfigWork.C_UNIQUEIDFIELD = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_UNIQUEIDFIELD, "", false) == 0, "LASTID", ApConfigWork.C_UNIQUEIDFIELD));
					ApConfigWork.C_LAYERNAMEFIELD = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_LAYERNAMEFIELD, "", false) == 0, "LAYERNAME", ApConfigWork.C_LAYERNAMEFIELD));
					ApConfigWork.C_LAYERKEYFIELD = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_LAYERKEYFIELD, "", false) == 0, "LAYERKEY", ApConfigWork.C_LAYERKEYFIELD));
					ApConfigWork.C_IDNAMEFIELD = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_IDNAMEFIELD, "", false) == 0, "IDNAME", ApConfigWork.C_IDNAMEFIELD));
					ApConfigWork.C_IDFLDNAME = Conversions.ToString(Interaction.IIf(Operators.CompareString(ApConfigWork.C_IDFLDNAME, "", false) == 0, "IDFLDNAME", ApConfigWork.C_IDFLDNAME));
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetConfig,-181 " + exception.Message, false, lCheck);
				ProjectData.ClearProjectError();
			}
			finally
			{
				// With bit 1 set, logs the current method's name (StackFrame() with no argument is
				// this frame) together with the elapsed time since lCheck.
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					StackFrame frame = new StackFrame();
					MethodBase method = frame.GetMethod();
					ApConfigBasic.write2Log( method.Name, false, lCheck);
					frame = null;
					method = null;
				}
			}
		}

		/// <summary>
		/// Returns the runtime type's short name, "ApProgworkMgr" for this class.
		/// </summary>
		public string Name
		{
			get
			{
				return base.GetType().Name;
			}
		}

		/// <summary>
		/// Detaches document events before dropping the cached application, document, map, status
		/// bar and XML references.
		/// </summary>
		public void Shutdown()
		{
			this.RemoveDocumentEvents();
			this.m_pApp = null;
			this.m_pMxDoc = null;
			this.m_pMap = null;
			this.pStatusBar = null;
			this.m_XMLinMxd = null;
		}

		void ESRI.ArcGIS.esriSystem.IExtension.Shutdown()
		{
			this.Shutdown();
		}

		/// <summary>
		/// initializationData is the hosting IApplication; the pApp setter assigns m_pDocEvents, so
		/// it must run before WireDocumentEvents uses that field.
		/// </summary>
		public void Startup(ref object initializationData)
		{
			this.pApp = (IApplication)initializationData;
			this.WireDocumentEvents((IDocument)this.m_pDocEvents);
		}

		/// <summary>
		/// A new UID holding the ProgID string that matches the class's ProgId attribute.
		/// </summary>
		public UID ID
		{
			get
			{
				UID extension = new UIDClass();
				extension.Value = "ESRI.PRIREFEN.ApFramework.ApProgworkMgr";
				return extension;
			}
		}


		#region IPersistVaraint Members

		/// <summary>
		/// Loads from persistence stream
		/// </summary>
		/// <param name="Stream"></param>
		public void Load(IVariantStream Stream)
		{
			// Restores the configuration tree when a map document opens, then makes sure a usable
			// FrameworkConfig/DefaultConfig structure exists; failures are logged and leave
			// whatever tree was built so far.
			bool lvalue;
			long lCheck = System.DateTime.Now.Ticks;
			try
			{
				IApplication pAppRef = this.pApp;
				// Passing pApp through a local for the ref parameter and assigning it back re-runs
				// the pApp setter, refreshing the cached document, focus map and status bar. The
				// same pattern recurs below.
				string sMxdPath = this.pUtils.GetMxdPath(ref pAppRef);
				this.pApp = pAppRef;
				ApConfigWork.MXDPath = sMxdPath;
				if (this.bSaveXMLInMap)
				{
					// Reads exactly one value, matching the single string Save writes; an empty or
					// null string leaves m_XMLinMxd unchanged.
					string _sSavedXML = Conversions.ToString(Stream.Read());
					if (_sSavedXML != null && _sSavedXML.Length > 0)
					{
						this.m_XMLinMxd = new XmlDocument();
						// A null XmlResolver stops LoadXml from fetching external DTDs or entities
						// referenced by the stored text.
						this.m_XMLinMxd.XmlResolver = null;
						this.m_XMLinMxd.LoadXml(_sSavedXML);
					}
				}
				else
				{
					pAppRef = this.pApp;
                    string sXMLMapPath = this.pUtils.GetMxdFullName(ref pAppRef);
					this.pApp = pAppRef;
					// The whole path is lowercased before ".mxd" is replaced. Example:
					// C:\Maps\Basin.MXD becomes c:\maps\basin.xml.
					sXMLMapPath = sXMLMapPath.ToLower().Replace(".mxd", ".xml");
					FileInfo xmllocation = new FileInfo(sXMLMapPath);
					if (xmllocation.Exists)
					{
						this.m_XMLinMxd = new XmlDocument();
						this.m_XMLinMxd.XmlResolver = null;
						this.m_XMLinMxd.Load(sXMLMapPath);
					}
				}
                XmlNode pNodeFunctions;
				if (this.m_XMLinMxd != null)
				{
					// The XPath searches anywhere in the tree, but the tree is accepted only if
					// its document element itself is the root node name.
					XmlNode pNode = this.m_XMLinMxd.SelectSingleNode("//" + this.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)); // FrameworkConfig
					if (pNode == null || Operators.CompareString(this.m_XMLinMxd.DocumentElement.Name, this.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName), false) != 0)
					{
						try
						{
							// A tree with another root is treated as an application configuration:
							// it is cloned, the field is cleared so AddDefaultNodes starts a new
							// document, and the clone's root element is then merged under the new
							// root.
							XmlDocument oXMLin = (XmlDocument)this.m_XMLinMxd.Clone();
							this.m_XMLinMxd = null;
							this.AddDefaultNodes();
							XmlNode pXmlNodeIn = oXMLin.SelectSingleNode("*");
							// Attaches the old root only if no direct child of the new root has
							// the same name; lvalue ends true either way.
							pNodeFunctions = this.GetConfigNode(this.m_XMLinMxd, pXmlNodeIn);
							if (pNodeFunctions == null)
							{
								lvalue = this.AddAppXML2MXD(pXmlNodeIn);
							}
							lvalue = true;
						}
						catch (Exception exception10)
						{
							Exception exception = exception10;
							ProjectData.SetProjectError(exception);
							lvalue = false;
							ProjectData.ClearProjectError();
						}
					}
					else if (pNode.HasChildNodes)
					{
						bool bDirectChild = true;
						// A correctly rooted tree must also have a direct DefaultConfig child;
						// otherwise lvalue stays false and the defaults are added below.
						if (this.oXMLMgr.GetChildNodeByName(ref pNode, ref ApConfigWork.K_DefaultNodeName, ref bDirectChild) == null) // DefaultNode
						{
							lvalue = false;
						}
						else
						{
							lvalue = true;
							// Points the XML manager at the loaded document so all later lookups
							// see it.
							this.oXMLMgr.XMLDoc = this.m_XMLinMxd;
						}
					}
					else
					{
						lvalue = false;
					}
				}
				else
				{
					lvalue = false;
				}
				// Covers a missing document, an empty root, a missing DefaultConfig node or a
				// failed merge.
				if (!lvalue)
				{
					this.AddDefaultNodes();
				}
				// Records the current log file name as the LogFile parameter of the default
				// configuration.
				if (this.LogFileOpened())
				{
					this.SetProgramParam(ApConfigWork.K_DefaultNodeName, "LogFile", this.LogFileName(), "", true);
				}
			}
			catch (Exception exception11)
			{
				Exception exception2 = exception11;
				ProjectData.SetProjectError(exception2);
				ApConfigBasic.write2Log(exception2.ToString());
				ProjectData.ClearProjectError();
			}
		}

		void IPersistVariant.Load(IVariantStream Stream)
		{
			this.Load(Stream);
		}

		/// <summary>
		/// Saves into persistence stream
		/// </summary>
		/// <param name="Stream"></param>
		public void Save(IVariantStream Stream)
		{
			// Writes oXMLMgr.XMLDoc; nothing is written when it is null.
			if (this.oXMLMgr.XMLDoc != null)
			{
				if (bSaveXMLInMap)
				{
					// Stores the whole tree as one string, read back by the single Stream.Read in
					// Load.
					Stream.Write(this.oXMLMgr.XMLDoc.OuterXml);
				}
				else
				{
					string sXMLMapPath;
					try
					{
						IApplication pAppRef = this.pApp;
						string sFullName = this.pUtils.GetMxdFullName(ref pAppRef);
						this.pApp = pAppRef;
						sXMLMapPath = sFullName;
						// Same side-file path rule as Load; write errors are logged rather than
						// thrown.
						sXMLMapPath = sXMLMapPath.ToLower().Replace(".mxd", ".xml");
						this.oXMLMgr.XMLDoc.Save(sXMLMapPath);
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						ApConfigBasic.write2Log("Saving to XML,-292" + ex.Message);
						ProjectData.ClearProjectError();
					}
					// Bit 2 logs the length of the saved XML.
					if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
					{
						ApConfigBasic.write2Log("XML Saved. XMLLength=" + Conversions.ToString(this.oXMLMgr.XMLDoc.OuterXml.Length));
					}
				}
			}
		}

		void IPersistVariant.Save(IVariantStream Stream)
		{
			this.Save(Stream);
		}

		#endregion

		public ApUtilsGen pUtils
		{
			get
			{
				return this.m_pUtils;
			}
			set
			{
				this.m_pUtils = value;
			}
		}

		/// <summary>
		/// Falls back to the helper's pUtilsSup when nothing has been assigned.
		/// </summary>
		public ApUtilsSup pUtilsSup
		{
			get
			{
				if (this.m_pUtilsSup == null)
				{
					this.m_pUtilsSup = this.pUtils.pUtilsSup;
				}
				return this.m_pUtilsSup;
			}
			set
			{
				this.m_pUtilsSup = value;
			}
		}

		/// <summary>
		/// The setter also hands the document to oXMLMgr so the two references stay on the same
		/// tree.
		/// </summary>
		public XmlDocument XMLInMXD
		{
			get
			{
				return this.m_XMLinMxd;
			}
			set
			{
				try
				{
					this.m_XMLinMxd = value;
					this.oXMLMgr.XMLDoc = this.m_XMLinMxd;
				}
				catch (Exception exception1)
				{
					Exception exception = exception1;
					ProjectData.SetProjectError(exception);
					ApConfigBasic.write2Log("XMLInMXD,-330, " + exception.Message);
					ProjectData.ClearProjectError();
				}
			}
		}

		/// <summary>
		/// Gets or sets the application
		/// </summary>
		/// <value>An IApplication object</value>
		public IApplication pApp
		{
			get
			{
				return this.m_pApp;
			}
			set
			{
				// A null or non-IApplication value leaves m_pApp unchanged; Shutdown clears the
				// field directly instead.
				if (value is IApplication)
				{
					this.m_pApp = value;
				}
				if (this.m_pApp != null)
				{
					// Every assignment recaches document, focus map and status bar, and passes the
					// status bar to pUtils.
					this.m_pMxDoc = (IMxDocument)this.m_pApp.Document;
					this.m_pMap = this.m_pMxDoc.FocusMap;
					this.pStatusBar = this.m_pApp.StatusBar;
					if (this.pUtils != null)
					{
						this.pUtils.pStatusBar = this.pStatusBar;
					}
					// The document's event interface is kept here for WireDocumentEvents and
					// RemoveDocumentEvents.
					this.m_pDocEvents = (IDocumentEvents_Event)this.m_pMxDoc;
					if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
					{
						ApConfigBasic.write2Log("m_pDocEvents is nothing=" + Conversions.ToString(this.m_pDocEvents == null));
					}
				}
			}
		}

		/// <summary>
		/// Opening a document refreshes the cached focus map.
		/// </summary>
		private void m_pDocEvents_DocOpened()
		{
			this.m_pMap = this.m_pMxDoc.FocusMap;
		}

		private void m_pDocEvents_DocNew()
		{
			if (this.XMLMgr != null)
			{
				XmlDocument pDoc = this.XMLMgr.XMLDoc;
			}
		}

		/// <summary>
		/// Keeps m_pMap following the focus map when the active view changes.
		/// </summary>
		private void m_pDocEvents_ActiveViewChanged()
		{
			try
			{
				if (this.pMxDoc != null)
				{
					// Logs the old and new map names before m_pMap is overwritten, so the old name
					// is still available.
					if (((ApConfigBasic.ProgDebugLevel & 4) == 4) && this.m_pMap != null)
					{
						ApConfigBasic.write2Log("ViewChanged: " + this.m_pMap.Name + "->" + this.pMxDoc.FocusMap.Name);
					}
					this.m_pMap = this.pMxDoc.FocusMap;
				}
			}
			catch (Exception exception1)
			{
				Exception exception = exception1;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("ViewChanged,-386" + exception.Message);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Lazily takes the focus map; this needs m_pMxDoc, which is set only after pApp has been
		/// assigned.
		/// </summary>
		public IMap pMap
		{
			get
			{
				if (this.m_pMap == null)
				{
					this.m_pMap = this.m_pMxDoc.FocusMap;
				}
				return this.m_pMap;
			}
			set
			{
				this.m_pMap = value;
			}
		}

		public ApXmlMgr XMLMgr
		{
			get
			{
				return this.oXMLMgr;
			}
			set
			{
				this.oXMLMgr = value;
			}
		}

		/// <summary>
		/// Name of the application node under the root that lookups default to; set by LoadXml,
		/// AddAppXML2MXD and GetApLayersByCollection.
		/// </summary>
		public string ConfigNodeName
		{
			get
			{
				return this.strConfigNodeName;
			}
			set
			{
				this.strConfigNodeName = value;
			}
		}

		public bool initApp()
		{
			return true;
		}

		/// <summary>
		/// Folder of the assembly this code runs from.
		/// </summary>
		public string ExePath()
		{
			FileInfo assemblyFile = new FileInfo(Assembly.GetExecutingAssembly().Location);
			return assemblyFile.DirectoryName;
		}

		/// <summary>
		/// Maps a key constant to the element or attribute name used in the XML tree. A value with
		/// no branch returns "", and the catch text is returned only if an exception occurs.
		/// </summary>
		public string GetResString(ApConfigWork.ApKeyConstants lngIndex)
		{
			string GetResString = "";
			try
			{
				ApConfigWork.ApKeyConstants ap = lngIndex;
				if (ap == ApConfigWork.ApKeyConstants.E_Title)
				{
					GetResString = "Title";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_HelpTopic)
				{
					GetResString = "HelpTopic";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_MapName)
				{
					GetResString = "MapName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_DefaultLocation)
				{
					GetResString = "DefaultLocation";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Verify)
				{
					GetResString = "iVerify";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_VectorLocation)
				{
					GetResString = "VectorLocation";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_RasterLocation)
				{
					GetResString = "RasterLocation";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_RootNodeName)
				{
					GetResString = "FrameworkConfig";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_TemplateView)
				{
					GetResString = "TemplateView";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ProgParams)
				{
					GetResString = "ProgParams";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_MapViews)
				{
					GetResString = "MapViews";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_LayersNode)
				{
					GetResString = "ApLayers";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_LayerNode)
				{
					GetResString = "ApLayer";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Fields)
				{
					GetResString = "ApFields";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Field)
				{
					GetResString = "ApField";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_TargetLocation)
				{
					GetResString = "TargetLocation";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_TargetDataset)
				{
					GetResString = "TargetDataset";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_TagName)
				{
					GetResString = "TagName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Name)
				{
					GetResString = "Name";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Alias)
				{
					GetResString = "AliasName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Desc)
				{
					GetResString = "Desc";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_LayerType)
				{
					GetResString = "LayerType";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_FeatureType)
				{
					GetResString = "FeatureType";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ShapeType)
				{
					GetResString = "ShapeType";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_CanCreate)
				{
					GetResString = "CanCreate";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Type)
				{
					GetResString = "Type";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_FieldWidth)
				{
					GetResString = "FieldWidth";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Decimals)
				{
					GetResString = "Decimals";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_AllowNull)
				{
					GetResString = "AllowNull";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Null)
				{
					GetResString = "Null";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ConfigNodeName)
				{
					GetResString = "ConfigNodeName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_DefaultNodeName)
				{
					GetResString = "DefaultConfig";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ApFunctions)
				{
					GetResString = "ApFunctions";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ApFunction)
				{
					GetResString = "ApFunction";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_HelpFileName)
				{
					GetResString = "HelpFileName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_SchemaDatabaseLocation)
				{
					GetResString = "SchemaDatabaseLocation";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_DllPath)
				{
					GetResString = "DllPath";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_DomainName)
				{
					GetResString = "DomainName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_SubtypeName)
				{
					GetResString = "SubtypeName";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_HasZ)
				{
					GetResString = "HasZ";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_HasM)
				{
					GetResString = "HasM";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_LayerKeys)
				{
					GetResString = "LayerKeys";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_LayerKey)
				{
					GetResString = "LayerKey";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Value)
				{
					GetResString = "Value";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_UserForm)
				{
					GetResString = "UserForm";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_UserFormdParams)
				{
					GetResString = "UserFormdParams";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_FORMICON)
				{
					GetResString = "FormIcon";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_FORMBGCOLOR)
				{
					GetResString = "FormBGColor";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ADDITONALPARAMS)
				{
					GetResString = "AdditionalParams";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Required)
				{
					GetResString = "Required";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_ForInput)
				{
					GetResString = "ForInput";
				}
				else if (ap == (ApConfigWork.ApKeyConstants)(ApConfigWork.E_GeneralFailure))
				{
					GetResString = "GeneralFailure";
				}
				else if (ap == (ApConfigWork.ApKeyConstants)(ApConfigWork.E_IncorrectArguments))
				{
					GetResString = "IncorrectArguments";
				}
				else if (ap == (ApConfigWork.ApKeyConstants)(ApConfigWork.E_IncorrectFieldDefinition))
				{
					GetResString = "IncorrectFieldDefinition";
				}
				else if (ap == (ApConfigWork.ApKeyConstants)(ApConfigWork.E_OperationCancelled))
				{
					GetResString = "OperationCancelled";
				}
				else if (ap == (ApConfigWork.ApKeyConstants)(ApConfigWork.E_OtherErrorsOnTheInputForm))
				{
					GetResString = "OtherErrorsOnTheInputForm";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Char2Pixel)
				{
					GetResString = "Char2Pixel";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Gap)
				{
					GetResString = "GAP";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_MinInputWidth)
				{
					GetResString = "MinInputWidth";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_MinLabelWidth)
				{
					GetResString = "MinLabelWidth";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_nCols)
				{
					GetResString = "nCols";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_UseDesc)
				{
					GetResString = "USEDESC";
				}
				else if (ap == ApConfigWork.ApKeyConstants.E_Version)
				{
					// Three lines joined by CR-LF: the runtime type's full name, the assembly file
					// path and a fixed build-stamp line.
					GetResString = "" + base.GetType().FullName + "\r\n" + Assembly.GetExecutingAssembly().Location + "\r\n" + "Compiled at 7/7/2011 3:39:05 PM";
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				// Example: an exception while handling value 99 returns "Index 99 does not
				// exist.".
				GetResString = "Index " + Conversions.ToString((int)lngIndex) + " does not exist.";
				ProjectData.ClearProjectError();
			}
			return GetResString;
		}

		/// <summary>
		/// Adds default nodes, usually only for define a new program
		/// if  global configuration XML file is not defined.
		/// </summary>
        /// <remarks>
        /// Addes following default nodes: 
        /// RootNode-> DefaultConfig -> TemplateView -> ApLayers, ProgParams
        /// </remarks>
        /// <returns>True if sucessful.</returns>
		private bool AddDefaultNodes()
		{
			// Builds the default skeleton in m_XMLinMxd and returns false on any failure. Each
			// InsertNodeUnder result becomes the parent of the next level, so children hang from
			// the node actually placed in the tree.
			bool lvalue;
			long lCheck;
			lCheck = System.DateTime.Now.Ticks;
            XmlNode pNodeDefault, pNodeRoot, pNodeLayers, pNodeTemplate, pNodeParams, pTmpNode;
			dCollection vAttributes;
			dCollection vNoAttributes;
			XmlNodeType nodeType;
			bool overwrite;
			string sValue;
			try
			{
				if (this.m_XMLinMxd == null)
				{
					this.m_XMLinMxd = new XmlDocument();
				}
				// An existing document element is reused whatever its name; a root is created only
				// for an empty document.
				pNodeRoot = this.m_XMLinMxd.DocumentElement ?? this.AddRootNode(this.m_XMLinMxd, ApConfigWork.K_RootNodeName);
				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				// Passing null as the attribute collection creates the element with no attributes.
				pNodeDefault = this.oXMLMgr.CreateNode(ref ApConfigWork.K_DefaultNodeName, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
                pNodeDefault = this.oXMLMgr.InsertNodeUnder(ref pNodeRoot, ref pNodeDefault, ref overwrite);

                vAttributes = new dCollection();
                // One attribute keyed by K_TagName whose value is the node's own name; ApLayers
                // gets the same treatment below.
                vAttributes.Add(ApConfigWork.K_TemplateView, ApConfigWork.K_TagName);
				nodeType = XmlNodeType.Element;
                pNodeTemplate = this.oXMLMgr.CreateNode(ref ApConfigWork.K_TemplateView, ref vAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
                pNodeTemplate = this.oXMLMgr.InsertNodeUnder(ref pNodeDefault, ref pNodeTemplate, ref overwrite);

				vAttributes = new dCollection();
				vAttributes.Add(ApConfigWork.K_LayersNode, ApConfigWork.K_TagName);
				nodeType = XmlNodeType.Element;
				pNodeLayers = this.oXMLMgr.CreateNode(ref ApConfigWork.K_LayersNode, ref vAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
                // ApLayers sits under TemplateView, while ProgParams below sits directly under
                // DefaultConfig.
                pNodeLayers = this.oXMLMgr.InsertNodeUnder(ref pNodeTemplate, ref pNodeLayers, ref overwrite);

				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pNodeParams = this.oXMLMgr.CreateNode(ref ApConfigWork.K_ProgParams, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
				pNodeParams = this.oXMLMgr.InsertNodeUnder(ref pNodeDefault, ref pNodeParams, ref overwrite);

				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_RasterLocation, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_VectorLocation, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				//Write the location of workspace and dlls to Program Param
				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_SchemaDatabaseLocation, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_DllPath, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				// DllPath is filled with the assembly folder ending in a backslash;
				// GetSchemaWorkspace prefixes it to relative schema paths.
				pTmpNode.InnerText = ApConfigBasic.GetPathNameWithBackSlash(ApConfigBasic.GetDllPath());
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				//Write the help file name to Program Param
				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_HelpFileName, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				//write default debug level to config
				sValue = this.sDebugNodeName;
				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref sValue, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				// The debug node, named by sDebugNodeName, starts at level 0.
				pTmpNode.InnerText = Conversions.ToString(0);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				//write defult xml creation time
				vNoAttributes = null;
				nodeType = XmlNodeType.Element;
				pTmpNode = this.oXMLMgr.CreateNode(ref ApConfigWork.K_XMLLoadDT, ref vNoAttributes, ref nodeType, ref this.m_XMLinMxd);
				// The creation time is stored as local time formatted by the current culture.
				pTmpNode.InnerText = Conversions.ToString(System.DateTime.Now);
				overwrite = true;
				this.oXMLMgr.InsertNodeUnder(ref pNodeParams, ref pTmpNode, ref overwrite);

				// Publishes the finished tree to the XML manager; on failure this line is skipped
				// and lvalue is false.
				this.oXMLMgr.XMLDoc = this.m_XMLinMxd;
				lvalue = true;
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("AddDefaultNode,-799" + exception.Message);
				lvalue = false;
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("AddDefaultNode:", false, lCheck);
				}
			}
			return lvalue;
		}

		/// <summary>
		/// Adds root node for the program configuration.
		/// </summary>
		/// <param name="oDoc"></param>
		/// <param name="sRootNodeName"></param>
		/// <remarks></remarks>
		/// <returns>Root Node of the application.</returns>
		private XmlNode AddRootNode(XmlDocument oDoc, string sRootNodeName)
		{

			// Creates an element with an empty namespace URI, sets its TagName, Name and alias
			// attributes all to the root name, and appends it as the document element. The element
			// is returned even if appending fails.
			long lCheck =System.DateTime.Now.Ticks;
			XmlElement pXMLElement = null;
			try
			{
				pXMLElement = (XmlElement)(oDoc.CreateNode(XmlNodeType.Element, sRootNodeName, ""));
				pXMLElement.SetAttribute(ApConfigWork.K_TagName, sRootNodeName);
				pXMLElement.SetAttribute(ApConfigWork.K_Name, sRootNodeName);
				pXMLElement.SetAttribute(ApConfigWork.K_Alias, sRootNodeName);
				oDoc.AppendChild(pXMLElement);
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("AddRootNode,-931" + exception.Message);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("AddRootNode:", false, lCheck);
				}
			}
			return pXMLElement;
		}

		/// <summary>
		/// Gets an ApLayer object from extra configuration by tag name.
		/// </summary>
		/// <param name="TagNameValue"></param>
		/// <param name="TagNameField"></param>
		/// <param name="NodePathName"></param>
		/// <returns></returns>
		public ApLayer GetApLayerByTagName(string TagNameValue, string TagNameField="", string NodePathName="") 
		{
			// Finds a layer node whose TagNameField attribute equals TagNameValue and converts it
			// with GetApLayer; returns null when nothing matches or on error.
			long lCheck = System.DateTime.Now.Ticks;
            ApLayer pApLayer;
			string sPath;
			try
			{
				// An empty attribute name falls back to the TagName attribute.
				if (Operators.CompareString(TagNameField, "", false) == 0)
				{
					TagNameField = ApConfigWork.K_TagName;
				}
				sPath = NodePathName;
				// A path that contains the root node name anywhere is used as given; otherwise it
				// is a configuration name and is expanded to
				// root/name/TemplateView/ApLayers/ApLayer. Example: "HydroConfig" searches the
				// template layers of HydroConfig.
				if ((Strings.InStr(sPath, ApConfigWork.K_RootNodeName, CompareMethod.Binary) > 0))
				{
					NodePathName = sPath;
				}
				else
				{
					NodePathName = ApConfigWork.K_RootNodeName + "/" + sPath + "/" + ApConfigWork.K_TemplateView + "/" + ApConfigWork.K_LayersNode + "/" + ApConfigWork.K_LayerNode;
				}
				pApLayer = null;
				XmlNode pNode = this.oXMLMgr.GetNodeByAttributeValue(NodePathName, ref TagNameField, ref TagNameValue);
				if (pNode != null)
				{
					// The layer is always built with TagName keys for any sub-layers, whatever the
					// caller's key.
					pApLayer = this.GetApLayer(pNode, "TagName");
				}
				else
				{
					pApLayer = null;
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				pApLayer = null;
				ApConfigBasic.write2Log("GetapLayerByTagName,-982 " + exception.Message);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
				{
					ApConfigBasic.write2Log("GetapLayerByTagName", false, lCheck);
				}
			}
			return pApLayer;
		}

		/// <summary>
		/// Gets ApLayers from the list of Layers in one XMLnode
		/// </summary>
		/// <param name="pNodeLayers">The pointer to the "Layers" XMLnode</param>
		/// <param name="KeyedBy">Determines key for ApLayers</param>
		/// <remarks></remarks>
		/// <returns>An instance of ApLayers</returns>
		public ApLayers GetApLayers(XmlNode pNodeLayers, string KeyedBy = "TagName")
		{
            // Converts each element child of a layer-list node into an ApLayer. Returns null for a
            // null node, an empty collection when there are no children, and whatever was added so
            // far if an error occurs.
            ApLayers catLayers = null;
			long lCheck = System.DateTime.Now.Ticks;
            ApLayer pApLayer;
            XmlNode pNode;
            int i;
            int iEndIndex;
            XmlNodeList nlLayers;
			try
			{
				if (pNodeLayers != null)
				{
					catLayers = new ApLayers();
					nlLayers = pNodeLayers.ChildNodes;
					if (nlLayers != null)
					{
						iEndIndex = nlLayers.Count;
						if (iEndIndex > 0)
						{
							int _inlLayersCountM1 = (iEndIndex - 1);
							for (i = 0; i <= _inlLayersCountM1; i++)
							{
								pNode = nlLayers.Item(i);
								// Comment and text children are skipped so only layer elements are
								// parsed.
								if (pNode.NodeType != XmlNodeType.Comment && pNode.NodeType != XmlNodeType.Text)
								{
									pApLayer = new ApLayer();
									pApLayer = this.GetApLayer(pNode, KeyedBy);
									if (pApLayer != null)
									{
										// Chooses the collection key: "" or K_TagName keys by
										// TagName, K_Alias by AliasName, K_Name by Name. Any
										// KeyedBy value not listed parses the layer but never adds
										// it.
										if ((Operators.CompareString(KeyedBy, "", false) == 0) | (Operators.CompareString(KeyedBy, ApConfigWork.K_TagName, false) == 0))
										{
											catLayers.Add(ref pApLayer, pApLayer.TagName);
										}
										else if ((Operators.CompareString(KeyedBy, ApConfigWork.K_Alias, false) == 0))
										{
											catLayers.Add(ref pApLayer, pApLayer.AliasName);
										}
										else if ((Operators.CompareString(KeyedBy, ApConfigWork.K_Name, false) == 0))
										{
											catLayers.Add(ref pApLayer, pApLayer.Name);
										}
										else if ((Operators.CompareString(KeyedBy, ApConfigWork.K_Desc, false) == 0))
										{
											catLayers.Add(ref pApLayer, pApLayer.Name);
										}

									}
								}
							}
						}
					}
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetApLayers,-1035 " + exception.Message, false, lCheck);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("GetApLayers", false, lCheck);
				}
			}
			return catLayers;
		}

		/// <summary>
		/// Gets ApLayers by the XML path.
		/// </summary>
		/// <param name="XMLNodePath">XPATH to the layers configuration</param>
		/// <returns>An ApLayers</returns>
		public ApLayers GetApLayersViaPath(string XMLNodePath, string KeyedBy = "TagName")
		{
			// Resolves the path with the XML manager (null document argument) and returns null
			// when the node is missing.
			long lCheck =System.DateTime.Now.Ticks;
			ApLayers ApLayers = null;
			XmlNode pNode;
			try
			{
				XmlDocument pDoc = null;
				pNode = this.oXMLMgr.GetNodeByName(ref XMLNodePath, ref pDoc);
				if (pNode != null)
				{
					ApLayers = this.GetApLayers(pNode, KeyedBy);
				}
				else
				{
					ApLayers = null;
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetApLayersViaPath,-1065" + exception.Message, false, lCheck);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("GetApLayersViaPath", false, lCheck);
				}
			}
			return ApLayers;
		}

		/// <summary>
		/// Gets an ApLayer from <seealso cref="XmlNode"/>
		/// </summary>
		/// <param name="pNodeLayer"><seealso cref="XmlNode"/> with the ApLayer configuration.</param>
		/// <param name="KeyedBy"></param>
		/// <remarks></remarks>
		/// <returns>An <seealso cref="ApLayer"/>.</returns>
		public ApLayer GetApLayer(XmlNode pNodeLayer, string KeyedBy = "TagName")
		{
            // Builds an ApLayer from a layer element: attributes first, then the ApFields child,
            // nested ApLayers and an AdditionalParams child. Returns null for comment, text or
            // None nodes; a conversion error leaves the partly filled layer as the result.
            ApLayer pApLayer = null;
			long lCheck =System.DateTime.Now.Ticks;
            XmlAttribute pAttribute;
			XmlNode pNode, pNodeLayers,pNodeAdditionalParams;
            ApFields pApFields;
			bool bDirectChild;

			try
			{
				pNode = pNodeLayer;
                if (pNode.NodeType != XmlNodeType.Comment && pNode.NodeType != XmlNodeType.Text && pNode.NodeType != XmlNodeType.None)
				{
					pApLayer = new ApLayer();
					XmlAttributeCollection xAttribCol = pNode.Attributes;
					if (xAttribCol != null)
					{
						foreach (XmlAttribute pAttribute1 in xAttribCol)
						{
							pAttribute = pAttribute1;
							string _sAttribute = pAttribute.Name;
							if (Operators.CompareString(_sAttribute, ApConfigWork.K_Name, false) == 0)
							{
								pApLayer.Name = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_Alias, false) == 0)
							{
								pApLayer.AliasName = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_FeatureType, false) == 0)
							{
								// Numeric attributes go through Conversions.ToInteger and are cast
								// to enums; non-numeric text throws and stops the attribute loop.
								pApLayer.FeatureType = (ESRI.ArcGIS.Geodatabase.esriFeatureType)(Conversions.ToInteger(pAttribute.Value));
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_LayerType, false) == 0)
							{
								pApLayer.LayerType = (ApLayer.ApLayerType)(Conversions.ToInteger(pAttribute.Value));
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_ShapeType, false) == 0)
							{
								pApLayer.ShapeType = (ESRI.ArcGIS.Geometry.esriGeometryType)(Conversions.ToInteger(pAttribute.Value));
                            }
                            else if (Operators.CompareString(_sAttribute, ApConfigWork.K_TagName, false) == 0)
							{
								pApLayer.TagName = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_Desc, false) == 0)
							{
								pApLayer.Desc = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_TargetLocation, false) == 0)
							{
								pApLayer.TargetLocation = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_TargetDataset, false) == 0)
							{
								pApLayer.TargetDataset = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_SubtypeName, false) == 0)
							{
								pApLayer.SubTypeName = pAttribute.Value;
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_HasZ, false) == 0)
							{
								pApLayer.HasZ = (ApLayer.ApHas)(Conversions.ToInteger(pAttribute.Value));
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_HasM, false) == 0)
							{
								pApLayer.HasM = (ApLayer.ApHas)(Conversions.ToInteger(pAttribute.Value));
							}
                            else if (Operators.CompareString(_sAttribute, ApConfigWork.K_AdditionalParams, false) == 0)
							{
								pApLayer.AdditionalParams = pAttribute.Value;
                            }
                            else if (Operators.CompareString(_sAttribute, ApConfigWork.K_ForInput, false) == 0)
							{
								this.s = pAttribute.Value;
								// "0" or "false" in any case gives false; every other value,
								// including "", gives true.
								if ((Operators.CompareString(this.s, "0", false) == 0) || (Operators.CompareString(Strings.LCase(this.s), "false", false) == 0))
								{
									pApLayer.ForInput = false;
								}
								else
								{
									pApLayer.ForInput = true;
								}
							}
							else if (Operators.CompareString(_sAttribute, ApConfigWork.K_CanCreate, false) == 0)
							{
								this.s = pAttribute.Value;
								int vCreate;
								// A non-integer CanCreate value becomes 0 before the cast.
								if (!(int.TryParse(this.s, out vCreate)))
								{
									vCreate = 0;
								}
								pApLayer.CanCreate = (ApLayer.ApLayerCreation)(vCreate);
							}
						}

						bDirectChild = true;
						// Only a direct ApFields child is read; without one the layer keeps
						// whatever Fields value the new ApLayer starts with.
						pNodeLayers = this.oXMLMgr.GetChildNodeByName(ref pNode, ref ApConfigWork.K_Fields, ref bDirectChild);
                        if (pNodeLayers != null)
                        {
                            pApFields = new ApFields();
                            pApFields = this.GetApFields(pNodeLayers);
                            pApLayer.Fields = pApFields;
                        }

						//Load Sub Layers
						bDirectChild = true;
						// Sub-layers are parsed recursively with the same key choice as the
						// caller.
						pNodeLayers = this.oXMLMgr.GetChildNodeByName(ref pNode, ref ApConfigWork.K_LayersNode, ref bDirectChild);
						if (pNodeLayers != null)
						{
							pApLayer.ApLayers = this.GetApLayers(pNodeLayers, KeyedBy);
						}

						bDirectChild = true;
						// Parsed after the attributes, so a child element's text replaces an
						// AdditionalParams attribute.
						pNodeAdditionalParams = this.oXMLMgr.GetChildNodeByName(ref pNode, ref ApConfigWork.K_AdditionalParams, ref bDirectChild);
						if (pNodeAdditionalParams != null)
						{
							pApLayer.AdditionalParams = pNodeAdditionalParams.InnerText;
						}

						// Keeping the source node lets UpdateNode write changes back into the tree
						// later.
						pApLayer.XMLNode = pNode;
					}
				}
			}
			catch (Exception exception3)
			{
				Exception exception = exception3;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetApLayer,-1164 " + exception.Message, false, lCheck);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
				{
					ApConfigBasic.write2Log("GetApLayer", false, lCheck);
				}
			}
			return pApLayer;
		}

		/// <summary>
		/// Gets the list of ApFields from XML
		/// </summary>
		/// <param name="pNodeFields"></param>
		/// <returns></returns>
		public ApFields GetApFields(XmlNode pNodeFields)
		{
			// Returns an empty collection for a null or childless node and null if any child fails
			// to convert.
			long lCheck =System.DateTime.Now.Ticks;
			ApFields pApFields;
			try
			{
				pApFields = new ApFields();
				if (pNodeFields != null)
				{
					XmlNodeList nlFields = pNodeFields.ChildNodes;
					if (nlFields.Count > 0)
					{
						// Every child is converted, and each field is keyed by its TagName.
						foreach (XmlNode pNodeField in nlFields)
						{
							ApField pApField = this.GetApField(pNodeField);
							pApFields.Add(ref pApField, pApField.TagName);
						}
					}
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetApFields, -1198 " + exception.Message, false, lCheck);
				pApFields = null;
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
				{
					ApConfigBasic.write2Log("GetApFields", false, lCheck);
				}
			}
			return pApFields;
		}

		/// <summary>
		/// Opens the workspace named in SchemaDatabaseLocation of a configuration; returns null
		/// when the node is missing or neither path opens.
		/// </summary>
		public IWorkspace GetSchemaWorkspace(string sConfig="HydroConfig")
		{
			long lCheck = System.DateTime.Now.Ticks;
            XmlNode pNodeLocation;
			IWorkspace pWorkspace=null;
			try
			{
				// An empty name falls back to ConfigNodeName and then to DefaultConfig.
				if (Operators.CompareString(sConfig, "", false) == 0)
				{
					sConfig = this.strConfigNodeName;
				}
				if (Operators.CompareString(sConfig, "", false) == 0)
				{
					sConfig = ApConfigWork.K_DefaultNodeName;
				}
				string sNodePath = ApConfigWork.K_RootNodeName + "/" + sConfig + "/" + ApConfigWork.K_ProgParams + "/" + ApConfigWork.K_SchemaDatabaseLocation;
				XmlDocument pDoc = null;
				pNodeLocation = this.XMLMgr.GetNodeByName(ref sNodePath, ref pDoc);
				if (pNodeLocation != null)
				{
					string sPath = pNodeLocation.InnerText;
					// The stored text is tried first as given.
					pWorkspace = (IWorkspace)this.pUtils.OpenFeatureWorkspace(sPath);
					if (pWorkspace == null)
					{
						// Then as a path relative to the DllPath parameter, which ends in a
						// backslash. Example: "schema.gdb" with DllPath "C:\App\" gives
						// C:\App\schema.gdb.
						string sDllPath = this.GetProgramParam(sConfig, ApConfigWork.K_DllPath, "");
						sPath = sDllPath + sPath;
						pWorkspace = (IWorkspace)this.pUtils.OpenFeatureWorkspace(sPath);
					}
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetSchemaWorkspace,-1317 " + exception.Message);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("GetSchemaWorkspace", false, lCheck);
				}
			}
			return pWorkspace;
		}

		public IMxDocument pMxDoc
		{
			get
			{
				return this.m_pMxDoc;
			}
		}

		public string GetAppPath()
		{
			return ApConfigBasic.GetDllPath();
		}

		public string GetAppName()
		{
			return ApConfigBasic.GetAppName();
		}

		/// <summary>
		/// Lists all config settings.
		/// </summary>
		/// <returns></returns>
		public string ListConfigSettings()
		{
            // Lists every appSettings entry numbered from 0, one "n. key=K value:V" line each,
            // followed by the ConfigNodeName.
            NameValueCollection setting;
            int j = 0;
			string sCurrkey;
			string retSTr = "";
			long lStart;
			System.DateTime nowdt = System.DateTime.Now;
			lStart = nowdt.Ticks;
			string[] strArr1;
			try
			{
				setting = ConfigurationManager.AppSettings;
				foreach (string sKey in setting.Keys)
				{
					try
					{
						// The key is taken by position j, kept alongside the foreach; j still
						// advances when an entry throws.
						sCurrkey = setting.Keys[j];
						if (j == 0)
						{
							strArr1 = new string[] { Conversions.ToString(j), ". key=", sCurrkey, " value:", setting[sCurrkey] };
							retSTr = string.Concat(strArr1);
						}
						else
						{
							strArr1 = new string[] { retSTr, "\r\n", Conversions.ToString(j), ". key=", sCurrkey, " value:", setting[sCurrkey] };
							retSTr = string.Concat(strArr1);
						}
					}
					catch (Exception exception2)
					{
						Exception exception = exception2;
						ProjectData.SetProjectError(exception);
						ProjectData.ClearProjectError();
					}
					// Keeps j in step with the enumeration even after a swallowed error.
					j += 1;
				}
				retSTr = retSTr + "\r\nConfigNodeName=" + this.ConfigNodeName;
			}
			catch (Exception exception4)
			{
				Exception exception3 = exception4;
				ProjectData.SetProjectError(exception3);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					StackFrame frame = new StackFrame();
					MethodBase method = frame.GetMethod();
					// With bit 1 set, appends the method name and elapsed time; 10000000 is the
					// number of DateTime ticks in one second.
					s = ApConfigBasic.GetDSMsg(lStart, -1L, 10000000L, "0.00", "s");
					strArr1 = new string[] { retSTr, "\r\n", base.GetType().Name, ".", method.Name, ": ", s };
					retSTr = string.Concat(strArr1);
					frame = null;
					method = null;
				}
			}
			return retSTr;
		}



		public string LoadXml(string sXMLFileName)
		{
			// Loads an application XML file, tags its ProgParams with DllPath and load time, may
			// raise the debug level, then merges its root into the map tree. Returns the file's
			// root element name, or "" on failure.
			bool lvalue;
			long lCheck = System.DateTime.Now.Ticks;
			string strVerify = "";
            ApXmlMgr pXmlMgrCfg;
            XmlDocument oDoc;
            XmlNode pXMLNode;
			XmlNode pNode, pNodeParams;
			try
			{
				oDoc = new XmlDocument();
				oDoc.XmlResolver = null;
				// External DTDs and entities are not resolved because XmlResolver is null.
				oDoc.Load(sXMLFileName);
				pXmlMgrCfg = new ApXmlMgr();
				pXmlMgrCfg.XMLDoc = oDoc;
				string sXMLPath = ApConfigBasic.GetFilePath(sXMLFileName);
				sXMLPath = ApConfigBasic.GetPathNameWithBackSlash(sXMLPath);

				pXMLNode = oDoc.SelectSingleNode("*");
				// The file's root element name becomes ConfigNodeName and the key under which it
				// is merged.
				this.strConfigNodeName = pXMLNode.Name;
				pNode = oDoc.SelectSingleNode(this.strConfigNodeName + "/" + ApConfigWork.K_ProgParams);
				if (pNode != null)
				{
					// Appended to the loaded document before the merge, so the imported copy
					// carries the file's folder, ending in a backslash, as DllPath.
					XmlNode pNewNode = oDoc.CreateElement(ApConfigWork.K_DllPath);
					pNewNode = pNode.AppendChild(pNewNode);
					if (pNewNode != null)
					{
						pNewNode.InnerText = sXMLPath;
					}

					// The load time is also appended; neither addition is written back to the
					// file.
					pNewNode = oDoc.CreateElement(ApConfigWork.K_XMLLoadDT);
					pNewNode = pNode.AppendChild(pNewNode);
					if (pNewNode != null)
					{
						pNewNode.InnerText = System.DateTime.Now.ToString();
					}
				}

				// Reads the Debug element under the file's ProgParams.
				pNodeParams = oDoc.SelectSingleNode(this.strConfigNodeName + "/" + ApConfigWork.K_ProgParams + "/Debug");
				if (pNodeParams != null)
				{
					strVerify = pNodeParams.InnerText;
					if (Information.IsNumeric(strVerify))
					{
						int iVal = 0;
						if (int.TryParse(strVerify, out iVal))
						{
							// A zero level adopts the file's value. Otherwise the file's value is
							// adopted only if it contains every current bit. Example: current 1
							// and file 5 gives 5; current 2 and file 5 keeps 2.
							if (ApConfigBasic.ProgDebugLevel == 0)
							{
								ApConfigBasic.ProgDebugLevel = iVal;
							}
							else if ((ApConfigBasic.ProgDebugLevel & iVal) == ApConfigBasic.ProgDebugLevel)
							{
								ApConfigBasic.ProgDebugLevel = iVal;
							}

						}
					}
				}

				if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
				{
					ApConfigBasic.write2Log("strConfigNodeName=" + this.strConfigNodeName, true);
				}
				// The root name is kept for the return value and the log messages.
				strVerify = pXMLNode.Name;


				// A same-named direct child of the map tree's root means the application is
				// already merged; the file's copy is then not imported.
				pNode = this.GetConfigNode(this.m_XMLinMxd, pXMLNode);
                if (pNode == null)
                {
                    if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                    {
                        this.Write2Log(strVerify + " will be added to under " + ApConfigWork.K_RootNodeName, false, -1, true);
                    }

                    // Adds the node, creating the default skeleton first if needed.
                    lvalue = this.AddAppXML2MXD(pXMLNode);
                    if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                    {
                        if (lvalue)
                        {
                            this.s = strVerify + " node is added.";
                        }
                        else
                        {
                            this.s = strVerify + " node is NOT added.";
                        }
                        this.Write2Log(this.s, false, -1, true);
                    }
                }
                else
                {
                    if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                    {
                        this.Write2Log(strVerify + " node already exists under " + ApConfigWork.K_RootNodeName, false, -1, true);
                    }
                }
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("LoadXML: " + exception.ToString());
				strVerify = "";
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("LoadXML:", false, lCheck);
				}

			}

			// "" only when an exception occurred; otherwise the root name, whether or not it was
			// added.
			return strVerify;
		}

		/// <summary>
		/// Passes straight through to ApConfigBasic.write2Log.
		/// </summary>
		public int Write2Log(string sMsg, bool bAddTime=false, long nTime=-1,bool bTimeBeforeMsg=true)
		{
			return ApConfigBasic.write2Log(sMsg, bAddTime, nTime,bTimeBeforeMsg);
		}

		/// <summary>
		/// Adds AP Framework node to MXD XML
		/// </summary>
		/// <param name="pXmlNodeIn"></param>
		/// <remarks></remarks>
		/// <returns>True if successful</returns>
		private bool AddAppXML2MXD(XmlNode pXmlNodeIn)
		{
			// Ensures the skeleton exists, imports a deep copy of the node under the root if no
			// same-named child exists, and tags that child. The tree is published to oXMLMgr even
			// when this fails.
			bool lvalue=true;
			XmlNode pNode;
			XmlElement pXMLElement;
			long lCheck = System.DateTime.Now.Ticks;
			try
			{
				this.strConfigNodeName = pXmlNodeIn.Name;
				// The skeleton is rebuilt when there is no document or no root/DefaultConfig node.
				if (this.m_XMLinMxd == null)
				{
					this.AddDefaultNodes();
				}
				else
				{
					pNode = this.m_XMLinMxd.SelectSingleNode(ApConfigWork.K_RootNodeName + "/" + ApConfigWork.K_DefaultNodeName);
					if (pNode == null)
					{
						this.AddDefaultNodes();
					}
				}
				if (pXmlNodeIn != null)
				{
					XmlNode pNodeAp = this.GetConfigNode(this.m_XMLinMxd, pXmlNodeIn);
					if (pNodeAp == null)
					{
						// ImportNode copies the node into this document; the source document is
						// left unchanged.
						this.m_XMLinMxd.DocumentElement.AppendChild(this.m_XMLinMxd.ImportNode(pXmlNodeIn, true));
						pNodeAp = this.GetConfigNode(this.m_XMLinMxd, pXmlNodeIn);
					}

					if (pNodeAp != null)
					{
						// TagName is set to the node's name, and XmlLocation to the source
						// BaseURI, which is a file URI when loaded from a file and empty when
						// loaded from a string.
						pXMLElement = (XmlElement)pNodeAp;
						pXMLElement.SetAttribute(ApConfigWork.K_TagName, pNodeAp.Name);
						pXMLElement.SetAttribute("XmlLocation", pXmlNodeIn.BaseURI);
					}

					this.strConfigNodeName = pXmlNodeIn.Name;
				}
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				lvalue = false;
				ApConfigBasic.write2Log("AddAppXML2MXD:" + exception.Message);
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("AddAppXML2MXD:", false, lCheck);
				}
			}

			this.oXMLMgr.XMLDoc = this.m_XMLinMxd;
			return lvalue;
		}

		/// <summary>
		/// Reads the HelpFileName program parameter of the given configuration.
		/// </summary>
		public string GetHelpFileName(string sConfig)
		{
			return this.GetProgramParam(sConfig, ApConfigWork.K_HelpFileName, "");
		}

		public dCollection GetApLayersByCollection(ApLayers cApLayersIn, dCollection dParams)
		{
            // Main entry for a program run. Returns a dCollection with one entry: key "0" holding
            // the resolved ApLayers, key "1" holding an ApError when the form was cancelled, or no
            // entry when the form closes neither way.
            bool vOk = false;
			bool bInsertNode = false;
			bool bHasOutput;
			bool bTargetOk;
			bool bUnload;
			int iVerify = 0;
			int iVerifyWhenNull = 1;
			int iLayer = 0;
			int iUseDesc;
			dCollection pApLayersCol, dFields=null;
			long lCheck = System.DateTime.Now.Ticks;
			string sPath;
			ApFields pApFields_out, pApFields_in;
			ApField pApField_in, pApField_out;
            ApForm pgForm = null;
			pApLayersCol = null;
			ApLayers pApLayersOut = null;
			ApLayer pApLayerOut = null;
			XmlNode pTmpNode, pNewNode, pProgConfigsNode, poriginalLayersNode;
            ApInputProcessor pProcessor = null;
            IWorkspace pSchemaWorkspace;
			string PathToNode, PathToTemplate, sMapName;
			string sXMLMapName = "";
			string sMsg = "";
			string sFrom, sTo;
			string sDataPath;
			dCollection infoConfigParam;
			IApplication pAppRef;
			IMap pMapRef;
			XmlDocument pDoc;
			try
			{

				if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
				{
					ApConfigBasic.write2Log("GetApLayersByCollection Starts: ", true);
				}
				// The configuration name comes from the parameters; when absent, "HydroConfig" is
				// used and written back into dParams.
				s = Conversions.ToString(dParams.GetValueString(ApConfigWork.K_ConfigNodeName, ""));
				if (Operators.CompareString(s, "", false) != 0)
				{
					strConfigNodeName = s;
				}
				else
				{
					strConfigNodeName = "HydroConfig";
					object oValue=strConfigNodeName;
					dParams.SetValue(ref oValue, ApConfigWork.K_ConfigNodeName);
					strConfigNodeName = Conversions.ToString(oValue);
				}

                try
                {
                    // A missing key or a value that is not an ApForm leaves pgForm null; frmInputs
                    // is used later instead.
                    pgForm = (ApForm)dParams.GetValue(ApConfigWork.K_UserForm);
                }
                catch (Exception exception3)
                {
                    Exception exception = exception3;
                    ProjectData.SetProjectError(exception);
                    pgForm = null;
                    ProjectData.ClearProjectError();
                }
                try
                {
                    // An explicit map name wins; otherwise the focus map's name is used. The XML
                    // form replaces spaces and hyphens and prefixes numeric names, as in
                    // GetXMLMapName.
                    sMapName = Conversions.ToString(dParams.GetValue(ApConfigWork.K_MapName));
                    if (Operators.CompareString(sMapName, "", false) != 0)
                    {
                        sXMLMapName = this.GetXMLMapName(sMapName);
                    }
                    else if (pMap != null)
                    {
                        sMapName = pMap.Name;
                        sXMLMapName = this.GetXMLMapName(sMapName);
                    }
                    if (pgForm != null)
                    {
                        // A caller-supplied form brings its own parameter collection; otherwise a
                        // new one is made.
                        dFields = (dCollection)(dParams.GetValue(ApConfigWork.K_UserFormdParams));
                    }
                    if (dFields == null)
                    {
                        dFields = new dCollection();
                    }

                    // Display settings (title, help, gap, widths, columns, character-to-pixel) are
                    // copied so the form's Init can lay out controls.
                    dFields.Add(dParams.GetValueString(ApConfigWork.K_Title, ""), ApConfigWork.K_Title);
                    dFields.Add(dParams.GetValueString(ApConfigWork.K_HelpTopic, ""), ApConfigWork.K_HelpTopic);
                    dFields.Add(dParams.GetValueString(ApConfigWork.K_HelpFileName, ""), ApConfigWork.K_HelpFileName);
                    dFields.Add(dParams.GetValueString("GAP", ""), "GAP");
                    dFields.Add(dParams.GetValueString("MinLabelWidth", ""), "MinLabelWidth");
                    dFields.Add(dParams.GetValueString("MinInputWidth", ""), "MinInputWidth");
                    dFields.Add(dParams.GetValueString("nCols", ""), "nCols");
                    dFields.Add(dParams.GetValueString("Char2Pixel", ""), "Char2Pixel");
                    // A missing or non-integer Verify gives 0; any non-zero value forces the input
                    // form.
                    s = Conversions.ToString(dParams.GetValueString(ApConfigWork.K_Verify, ""));
                    if (!(int.TryParse(s, out iVerify)))
                    {
                        iVerify = 0;
                    }
                    dFields.Add(iVerify, ApConfigWork.K_Verify);

					// VerifyWhenNull defaults to 1, which counts an allowed-null input layer that
					// was not found as a failure.
					s = Conversions.ToString(dParams.GetValueString(ApConfigWork.K_VerifyWhenNull, ""));
					if (!(int.TryParse(s, out iVerifyWhenNull)))
					{
						iVerifyWhenNull = 1;
					}
					dFields.Add(iVerifyWhenNull, ApConfigWork.K_VerifyWhenNull);

					// Uses the static ApConfigWork.pApp rather than this instance's pApp.
					pAppRef = ApConfigWork.pApp;
					sPath = this.pUtils.GetMxdPath(ref pAppRef);
					ApConfigWork.pApp = pAppRef;
					string sFolder = "";
					string sFileName = "";
					string sExtension = "";
					this.s = ApConfigBasic.GetFileName(sPath, ref sFolder, ref sFileName, ref sExtension);
					sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath);
					// MXDPath becomes the map document's folder ending in a backslash.
					ApConfigWork.MXDPath = sPath;

					pApLayersCol = new dCollection();

					if (Operators.CompareString(strConfigNodeName, "", false) == 0)
					{
						strConfigNodeName = ApConfigWork.K_DefaultNodeName;
					}

					pApLayersOut = new ApLayers();
					bHasOutput = false;
					// Resolved once and reused for every field and output check.
					pSchemaWorkspace = GetSchemaWorkspace(strConfigNodeName);

					// The processor is created in loading mode and given this manager, the
					// configuration, the map name and the caller's original layers.
					pProcessor = new ApInputProcessor();
					pProcessor.bLoading = true;
					pProcessor.initProgMgr(this, strConfigNodeName, sMapName);
					pProcessor.SetApLayersOrg(cApLayersIn);

					// process the application layers against the map view configuration
					foreach (ApLayer pApLayerIn in cApLayersIn.Values)
					{
						// Path to the map view's stored layers, for example
						// root/HydroConfig/MapViews/MapView[@TagName='Map_1']/ApLayers/ApLayer.
						PathToNode = ApConfigWork.K_RootNodeName + "/" + strConfigNodeName + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + sXMLMapName + "']/" + ApConfigWork.K_LayersNode + "/" + ApConfigWork.K_LayerNode;
						sFrom = "//";
						sTo = "/";
						// Collapses "//" to "/" so an empty segment does not turn into an XPath
						// descendant search.
						PathToNode = this.pUtilsSup.StringReplaceChars(ref PathToNode, ref sFrom, ref sTo);
						// Blank alias, name and description default to the TagName; later only
						// values differing from the TagName are copied, so these defaults never
						// overwrite stored text.
						pApLayerIn.AliasName = Conversions.ToString(Interaction.IIf(Operators.CompareString(pApLayerIn.AliasName, "", false) == 0, pApLayerIn.TagName, pApLayerIn.AliasName));
						pApLayerIn.Name = Conversions.ToString(Interaction.IIf(Operators.CompareString(pApLayerIn.Name, "", false) == 0, pApLayerIn.TagName, pApLayerIn.Name));
						pApLayerIn.Desc = Conversions.ToString(Interaction.IIf(Operators.CompareString(pApLayerIn.Desc, "", false) == 0, pApLayerIn.TagName, pApLayerIn.Desc));
						if (Operators.CompareString(strConfigNodeName, "", false) != 0)
						{
							// A layer already stored for this map view is used as it is; otherwise
							// one is added to the view.
							pApLayerOut = this.GetApLayerByTagName(pApLayerIn.TagName, ApConfigWork.K_TagName, PathToNode);
							if (pApLayerOut == null)
							{
								bInsertNode = true;
								// Path to the view's ApLayers list itself, the parent for the new
								// layer node.
								PathToNode = ApConfigWork.K_RootNodeName + "/" + strConfigNodeName + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + sXMLMapName + "']/" + ApConfigWork.K_LayersNode;
								pDoc = null;
								poriginalLayersNode = this.XMLMgr.GetSectionNode(ref PathToNode, ref pDoc);
								pProgConfigsNode = this.GetProgParamsNode(strConfigNodeName, sXMLMapName);
								PathToTemplate = ApConfigWork.K_RootNodeName + "/" + strConfigNodeName + "/" + ApConfigWork.K_TemplateView + "/" + ApConfigWork.K_LayersNode + "/" + ApConfigWork.K_LayerNode;
								sFrom = "//";
								sTo = "/";
								PathToTemplate = this.pUtilsSup.StringReplaceChars(ref PathToTemplate, ref sFrom, ref sTo);
								string sTagName = pApLayerIn.TagName;
								// The template layer with the same TagName is preferred as the
								// source of the new node.
								pTmpNode = this.XMLMgr.GetNodeByAttributeValue(PathToTemplate, ref ApConfigWork.K_TagName, ref sTagName);
								pApLayerIn.TagName = sTagName;
								bool bOverwrite = true;
								if (pTmpNode != null)
								{
									// After insertion the layer is re-read from the view so it
									// carries the stored node.
									pNewNode = this.XMLMgr.InsertNodeUnder(ref poriginalLayersNode, ref pTmpNode, ref bOverwrite);
									pApLayerOut = this.GetApLayerByTagName(pApLayerIn.TagName, ApConfigWork.K_TagName, PathToNode + "/" + ApConfigWork.K_LayerNode);
									bInsertNode = true;
								}
								else
								{
									// Without a template entry, the caller's layer is serialised
									// into a node and inserted instead.
									pNewNode = pApLayerIn.AsXmlNode(this.m_XMLinMxd);
									if (pNewNode != null)
									{
										pNewNode = this.XMLMgr.InsertNodeUnder(ref poriginalLayersNode, ref pNewNode, ref bOverwrite);
										pApLayerOut = this.GetApLayerByTagName(pApLayerIn.TagName, ApConfigWork.K_TagName, PathToNode + "/" + ApConfigWork.K_LayerNode);
										bInsertNode = true;
									}
								}
							}
							else
							{
								bInsertNode = false;
							}
						}
						// If no stored layer could be produced, the caller's object itself is
						// used.
						if (pApLayerOut == null)
						{
							pApLayerOut = pApLayerIn;
						}
						if (pApLayerOut != null)
						{
							// Input or output role, creation mode and null rules always come from
							// the caller.
							pApLayerOut.ForInput = pApLayerIn.ForInput;
							pApLayerOut.CanCreate = pApLayerIn.CanCreate;
							pApLayerOut.AllowNull = pApLayerIn.AllowNull;
							pApLayerOut.AllowNullWhenExist = pApLayerIn.AllowNullWhenExist;
							// Only for newly inserted layers are caller names copied, and only
							// when they differ from the TagName.
							if (bInsertNode)
							{
								if (Operators.CompareString(pApLayerIn.Name, pApLayerIn.TagName, false) != 0)
								{
									pApLayerOut.Name = pApLayerIn.Name;
								}
								if (Operators.CompareString(pApLayerIn.AliasName, pApLayerIn.TagName, false) != 0)
								{
									pApLayerOut.AliasName = pApLayerIn.AliasName;
								}
								if (Operators.CompareString(pApLayerIn.Desc, pApLayerIn.TagName, false) != 0)
								{
									pApLayerOut.Desc = pApLayerIn.Desc;
								}
							}
							// Writes the merged values back into the layer's XML node.
							if (pApLayerOut.XMLNode != null)
							{
								pApLayerOut.UpdateNode();
							}
							// Any output layer triggers the target location check below.
							if (!pApLayerIn.ForInput)
							{
								bHasOutput = true;
							}
							// A null Fields collection from the caller leaves stored fields as
							// they are; an empty one marks every stored field Required.
							if (pApLayerIn.Fields != null)
							{
								if (pApLayerIn.Fields.Count > 0)
								{
									pApFields_out = pApLayerOut.Fields;
									if (pApFields_out == null)
									{
										pApLayerOut.Fields = pApLayerIn.Fields;
									}
									else
									{
										// Matching stored fields take Required and MustExist from
										// the caller; caller fields missing from the store are
										// added as copies marked Required.
										foreach (ApField pFieldIn in pApLayerIn.Fields.Values)
										{
											pApField_out = pApFields_out.GetApFieldByTagName(pFieldIn.TagName);
											if (pApField_out != null)
											{
												pApField_out.Required = pFieldIn.Required;
												pApField_out.MustExist = pFieldIn.MustExist;
											}
											else
											{
												pApField_out = new ApField();
												pApField_out.AliasName = pFieldIn.AliasName;
												pApField_out.AllowNull = pFieldIn.AllowNull;
												pApField_out.Desc = pFieldIn.Desc;
												pApField_out.FieldType = pFieldIn.FieldType;
												pApField_out.FieldWidth = pFieldIn.FieldWidth;
												pApField_out.Decimals = pFieldIn.Decimals;
												pApField_out.MustExist = pFieldIn.MustExist;
												pApField_out.Name = pFieldIn.Name;
												pApField_out.TagName = pFieldIn.TagName;
												pApField_out.DomainName = pFieldIn.DomainName;
												pApField_out.Required = true;
												pApFields_out.Add(ref pApField_out, pApField_out.TagName);
											}
										}
									}
									// Second pass: every stored field with a caller counterpart
									// gets the caller's Required and MustExist, which also
									// overrides the true set on copies just added.
									pApFields_in = pApLayerIn.Fields;
									foreach (ApField pFieldOut in pApLayerOut.Fields.Values)
									{
										pApField_in = pApFields_in.GetApFieldByTagName(pFieldOut.TagName);
										if (pApField_in != null)
										{
											pFieldOut.Required = pApField_in.Required;
											pFieldOut.MustExist = pApField_in.MustExist;
										}
									}
								}
								else if (pApLayerOut.Fields != null && pApLayerOut.Fields.Count > 0)
								{
									foreach (ApField pFieldOut in pApLayerOut.Fields.Values)
									{
										pFieldOut.Required = true;
									}
								}
							}
						}
						else
						{
							pApLayerOut = pApLayerIn;
						}
						// Guarantees a non-empty Desc and Name, falling back to the TagName.
						if (Operators.CompareString(pApLayerOut.Desc, "", false) == 0)
						{
							pApLayerOut.Desc = pApLayerOut.TagName;
						}
						if (Operators.CompareString(pApLayerOut.Name, "", false) == 0)
						{
							pApLayerOut.Name = pApLayerOut.TagName;
						}
						// Keyed by TagName; clearing pApLayerOut stops the next layer from reusing
						// this one.
						pApLayersOut.Add(ref pApLayerOut, pApLayerOut.TagName);
						pApLayerOut = null;
					}

					// Stays true when there are no output layers, so the location check is
					// skipped.
					bTargetOk = true;
					if (bHasOutput)
					{
						bTargetOk = this.VerifyTargetLocation(0, strConfigNodeName, sMapName);
						if (bTargetOk)
						{
							foreach (ApLayer pApLayerItem in pApLayersOut.Values)
							{
								if (!pApLayerItem.ForInput)
								{
									// Output layers get the target from the configuration: feature
									// and TIN layers use the vector location with the XML map name
									// as dataset, tables the vector location with no dataset,
									// rasters the raster location.
									switch (pApLayerItem.LayerType)
									{
										case ApLayer.ApLayerType.FeatureLayer:
										case ApLayer.ApLayerType.TinLayer:
											pApLayerItem.TargetLocation = this.GetVectorLocation(strConfigNodeName, sMapName);
											pApLayerItem.TargetDataset = ApConfigWork.GetXMLMapName(sMapName);
											break;

										case ApLayer.ApLayerType.TableLayer:
											pApLayerItem.TargetLocation = this.GetVectorLocation(strConfigNodeName, sMapName);
											pApLayerItem.TargetDataset = "";
											break;

										case ApLayer.ApLayerType.RasterLayer:
											pApLayerItem.TargetLocation = this.GetRasterLocation(strConfigNodeName, sMapName);
											pApLayerItem.TargetDataset = ApConfigWork.GetXMLMapName(sMapName);
											break;
									}
								}
							}
						}
					}

					// When the target check fails, none of the input checks run and vOk keeps its
					// initial false, so the form is shown.
					if (bTargetOk)
					{
						foreach (ApLayer pApLayerItem in pApLayersOut.Values)
						{
							if (pApLayerItem.ForInput)
							{
								// Input layers without a target get a default location, with the
								// map name as given (not its XML form) as dataset.
								if (Operators.CompareString(Strings.Trim(pApLayerItem.TargetLocation), "", false) == 0)
								{
									switch (pApLayerItem.LayerType)
									{
										case ApLayer.ApLayerType.FeatureLayer:
										case ApLayer.ApLayerType.TinLayer:
											pApLayerItem.TargetLocation = this.GetVectorLocation(strConfigNodeName, sMapName);
											pApLayerItem.TargetDataset = sMapName;
											break;
										case ApLayer.ApLayerType.RasterLayer:
											pApLayerItem.TargetLocation = this.GetRasterLocation(strConfigNodeName, sMapName);
											pApLayerItem.TargetDataset = sMapName;
											break;
									}
								}
								// ';' and '=' are passed to the parser as separators; a non-empty
								// DATAPATH entry makes the search below look in that data path.
								infoConfigParam = pApLayerItem.GetAdditionalParams("", ";", "=", false);
								if (infoConfigParam != null)
								{
									sDataPath = Conversions.ToString(infoConfigParam.GetValueString("DATAPATH", ""));
									if (Operators.CompareString(sDataPath, "", false) != 0)
									{
										this.FindpLayer4ApLayer(pApLayerItem, this.s, sDataPath);
									}
								}
								// Lets the layer collect candidate map layers; pMap goes through a
								// local because the parameter is by reference.
								pMapRef = this.pMap;
								pApLayerItem.FindCandidateLayersInMap(ref pMapRef);
								this.pMap = pMapRef;
							}
						}

						// Bit 4 dumps every resolved layer before verification.
						if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
						{
							foreach (ApLayer pApLayerItem in pApLayersOut.Values)
							{
								iLayer += 1;
								sMsg = sMsg + "Layer" + Conversions.ToString(iLayer) + "=" + pApLayerItem.TagName + "\r\n";
								sMsg = sMsg + pApLayerItem.toString_Renamed("  ") + "\r\n";
							}
							ApConfigBasic.write2Log("BeforeLoading:" + sMsg);
							sMsg = "";
						}

						// process the programmer defined layers
						if (iVerify == 0)
						{
							vOk = true;
							foreach (ApLayer pApLayerItem in pApLayersOut.Values)
							{
								if (pApLayerItem.ForInput)
								{
									// A missing input fails unless it allows null and
									// VerifyWhenNull is not 1.
									if ((pApLayerItem.pLayer == null) && (pApLayerItem.pTable == null))
									{
										if (pApLayerItem.AllowNull)
										{
											if (iVerifyWhenNull == 1)
											{
												vOk = false;
											}
										}
										else
										{
											vOk = false;
										}
										if (!vOk)
										{
											break;
										}
									}
									else if (pApLayerItem.LayerType == ApLayer.ApLayerType.FeatureLayer)
									{
										// A found input feature layer passes only when AllFieldsOk
										// returns 0.
										int checkFlag = 0;
										pAppRef = ApConfigWork.pApp;
										ApLayer pApLayerRef = pApLayerItem;
										ApFields pFieldsRef = pApLayerItem.Fields;
										short iFieldStatus = this.pUtils.AllFieldsOk(ref pAppRef, ref pApLayerRef, ref pFieldsRef, ref pSchemaWorkspace, ref sMsg);
										pApLayerItem.Fields = pFieldsRef;
										ApConfigWork.pApp = pAppRef;
										vOk = (checkFlag == iFieldStatus);
										if (!vOk)
										{
											break;
										}
									}
								}
								else
								{
									// Output layers go through VerifyOutput, which can add map
									// layers, clear tables or create datasets.
									vOk = this.VerifyOutput(pApLayerItem, pProcessor, strConfigNodeName, this.pUtils, sXMLMapName, pSchemaWorkspace);
									if (!vOk)
									{
										break;
									}
								}
							}
						}
						else
						{
							// A non-zero Verify skips the checks and leaves vOk false.
							vOk = false;
						}
					}
				}
				catch (Exception exception4)
				{
					Exception exception = exception4;
					ProjectData.SetProjectError(exception);
					ApConfigBasic.write2Log("ApInputMgr.GetApLayersByCollection-HandleCustForm: " + exception.ToString());
					ProjectData.ClearProjectError();
				}

				// process GUI interface
				if ((iVerify != 0) || (vOk == false))
				{
					// The built-in input form is used when the caller supplied none or the
					// supplied value was not a form.
					if (pgForm == null)
					{
						pgForm = new frmInputs();
					}
					// The order matters: the processor gets the layers first, the form gets its
					// settings and processor, then controls are built and filled.
					pProcessor.init(pApLayersOut, dParams, this);
					pgForm.Init(dFields, this, pProcessor);
					pProcessor.MakeControlArray(pgForm);
					try
					{
						// USEDESC 1 asks FillStandardControls to use descriptions; a missing or
						// non-numeric value gives 0.
						iUseDesc = Conversions.ToInteger(dParams.GetValue("USEDESC"));
					}
					catch (Exception exception2)
					{
						Exception exception = exception2;
						ProjectData.SetProjectError(exception);
						iUseDesc = 0;
						ProjectData.ClearProjectError();
					}
					pProcessor.FillStandardControls(pgForm, (iUseDesc == 1));
					// When BeforeDisplay declines, no dialog is shown and the layers are returned
					// as resolved.
					if (pgForm.BeforeDisplay(dFields))
					{
						pgForm.ShowDialog();
						iUseDesc = 0;
						// iUseDesc is reused as the layer counter for the debug dump.
						if (pgForm.bOk)
						{
							if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
							{
								sMsg = "";
								foreach (ApLayer pApLayerItem in pApLayersOut.Values)
								{
									iUseDesc += 1;
									sMsg = sMsg + "Layer" + Conversions.ToString(iUseDesc) + "=" + pApLayerItem.TagName + "\r\n";
									sMsg = sMsg + pApLayerItem.ApToString("  ") + "\r\n";
								}
								ApConfigBasic.write2Log(sMsg);
							}
							pApLayersCol.Add(pApLayersOut, Conversions.ToString(0));
						}
						else if (pgForm.bCancelled)
						{
							// A cancel yields key "1" holding an ApError built from the
							// operation-cancelled code.
							ApError err = new ApError(Conversions.ToString(ApConfigWork.E_OperationCancelled));
							pApLayersCol.Add(err, Conversions.ToString(1));
						}
						// Only the built-in form is closed here; a caller-supplied form stays open
						// for the caller.
						bUnload = pgForm.BeforeUnload(dFields);
						if (pgForm is frmInputs)
						{
							pgForm.Close();
							pgForm = null;
						}
					}
					else
					{
						pApLayersCol.Add(pApLayersOut, Conversions.ToString(0));
					}
				}
				else
				{
					pApLayersCol.Add(pApLayersOut, Conversions.ToString(0));
				}
			}
            catch (ApplicationException applicationException1)
            {
                ApplicationException appException = applicationException1;
                ProjectData.SetProjectError(appException);
                ApConfigBasic.write2Log("ApInputMgr.GetApLayersByCollection-HandleCustForm: " + appException.ToString());
                ProjectData.ClearProjectError();
            }
			catch (Exception exception6)
			{
				Exception exception = exception6;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("ApProgworkMgr.GetApLayersByCollection: " + exception.ToString());
				ProjectData.ClearProjectError();
			}
			finally
			{
				if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
				{
					ApConfigBasic.write2Log("ApProgworkMgr.GetApLayersByCollection:", false, lCheck);
				}

                // Closes a built-in form still open after an exception.
                if ((pgForm != null) && (pgForm is frmInputs))
                {
                    pgForm.Close();
                    pgForm = null;
                }
            }
			// Null if an error occurred before the collection was created.
			return pApLayersCol;
		}

        /// <summary>
        /// Checks one output layer against its target and creation mode, adding an existing dataset
        /// to the map or creating a missing one; true means the layer can be written. Uses the
        /// pUtils argument and reports field errors in a message box when bit 4 is set.
        /// </summary>
        public bool VerifyOutput(ApLayer oApLayer, ApInputProcessor pProcessor, string sConfig, ApUtilsGen pUtils, string MapName = "", IWorkspace pSchemaWorkspace = null)
        {
            bool vOk = true;
            bool bUpdateKey;
            int iStatus;
            long lCheck = System.DateTime.Now.Ticks;
            IDataset pDataset;
            IFeatureLayer pFLayer;
            ILayer pLayer;
            ITable pTable;
            ITableCollection pTables;
            IWorkspace pWorkspace=null;
            string sXMLPath = "";
            string sMsg = "";
            IMap pMapRef;
            IApplication pAppRef;
            // An empty map name falls back to the current map; the name is then converted to its
            // XML form.
            if (Operators.CompareString(MapName, "", false) == 0)
            {
                MapName = pMap.Name;
            }
            MapName = ApConfigWork.GetXMLMapName(MapName);
            try
            {
                if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                {
                    ApConfigBasic.write2Log("VerifyOutput Starts: ", true);
                }
                vOk = true;
                if (oApLayer.LayerType == ApLayer.ApLayerType.RasterLayer)
                {
                    // The dataset is looked up by target location, dataset and layer name, as a
                    // raster dataset for raster layers and a feature class otherwise.
                    pDataset = (IDataset)pUtils.GetDatasetByName(ApUtilsGen.enumAccessType.enumAccessTypeRead, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTRasterDataset, pWorkspace);
                }
                else
                {
                    pDataset = (IDataset)pUtils.GetDatasetByName(ApUtilsGen.enumAccessType.enumAccessTypeRead, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace);
                }
                if (pDataset != null)
                {
                    // E_CannotExist with an existing dataset shows a message and fails;
                    // E_CannotExistNoCheck continues silently.
                    if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExist || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExistNoCheck)
                    {
                        if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExist)
                        {
                            Interaction.MsgBox(pDataset.Name + " already exists for Layer " + oApLayer.TagName + "(" + oApLayer.AliasName + "). Select a different name before continuing.", MsgBoxStyle.OkOnly, "ApFramework: Verify Output");
                            vOk = false;
                            return vOk;
                        }

                    }
                }
                // Layers that may not be created here pass only when the dataset does not exist
                // yet.
                if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanNotCreate || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CreatedByBIF)
                {
                    if (pDataset != null)
                    {
                        vOk = false;
                    }
                    else
                    {
                        vOk = true;
                    }
                    return vOk;
                }
                else if (pDataset != null)
                {
                    // With an existing dataset, only the four create modes continue; any other
                    // mode, including E_CannotExistNoCheck, fails.
                    if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClear || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppend)
                    {
                        pMapRef = this.pMap;
                        // Reuses a map layer already showing this dataset.
                        pLayer = pUtils.GetpLayerByDatasetName(ref pMapRef, pDataset.Name, "");
                        this.pMap = pMapRef;
                        if (pLayer == null)
                        {
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer)
                            {
                                // Otherwise a new feature layer named by the alias, or the name
                                // when the alias is blank, is added to the map; tables go into the
                                // map's table collection, and other types fail.
                                pFLayer = new FeatureLayerClass();
                                pFLayer.FeatureClass = (IFeatureClass)pDataset;
                                pLayer = pFLayer;
                                pLayer.Name = Conversions.ToString(Interaction.IIf(Operators.CompareString(oApLayer.AliasName, "", false) != 0, oApLayer.AliasName, oApLayer.Name));
                                pMap.AddLayer(pLayer);
                                oApLayer.pLayer = pLayer;
                                vOk = true;
                            }
                            else if (oApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                            {
                                pTables = (ITableCollection)(pMap);
                                pTable = (ITable)(pDataset);
                                pTables.AddTable(pTable);
                                oApLayer.pTable = pTable;
                                vOk = true;
                            }
                            else
                            {
                                vOk = false;
                            }
                        }
                        else
                        {
                            oApLayer.pLayer = pLayer;
                            vOk = true;
                        }
                        if (vOk)
                        {
                            // The layer object is cast to ITable when present, otherwise the
                            // stored table is used.
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer || oApLayer.LayerType == ApLayer.ApLayerType.TableLayer || oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayerOrTable)
                            {
                                if (oApLayer.pLayer != null)
                                {
                                    pTable = (ITable)(oApLayer.pLayer);
                                }
                                else
                                {
                                    pTable = oApLayer.pTable;
                                }
                                // The clear modes empty the table before writing.
                                if (pTable != null && (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClear))
                                {
                                    pAppRef = this.pApp;
                                    pUtils.RemoveAllRecords(ref pAppRef, ref pTable, ref pWorkspace);
                                    this.pApp = pAppRef;
                                }
                            }
                        }
                    }
                    else
                    {
                        vOk = false;
                    }
                    if (vOk)
                    {
                        if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanNotCreate || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExist || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CreatedByBIF)
                        {
                            vOk = false;
                        }
                        else
                        {
                            pAppRef = this.pApp;
                            ApLayer pApLayerOrg = oApLayer;
                            ApFields pFields = oApLayer.Fields;
                            IWorkspace pFieldsWorkspace = null;
                            // Fields are checked against the dataset; a non-zero status fails the
                            // layer.
                            iStatus = pUtils.AllFieldsOk(ref pAppRef, ref oApLayer, ref pFields, ref pFieldsWorkspace, ref sMsg);
                            pApLayerOrg.Fields = pFields;
                            this.pApp = pAppRef;
                            if (iStatus != 0)
                            {
                                if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
                                {
                                    ApConfigBasic.ShowMsg(sMsg, MsgBoxStyle.OkOnly, oApLayer.Name, false, -1L);
                                }
                                vOk = false;
                            }
                        }
                    }
                }
                else if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent)
                {
                    // Vector location of the configuration for this map, used when the layer's own
                    // target location does not open.
                    sXMLPath = this.GetVectorLocation(sConfig, MapName);
                    if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer || oApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                    {
                        // A missing dataset is created only in the silent create modes, and only
                        // for feature and table layers.
                        pWorkspace = pUtils.OpenVectorWorkSpace(oApLayer.TargetLocation, pApp.hWnd);
                        if (pWorkspace == null)
                        {
                            pWorkspace = pUtils.OpenVectorWorkSpace(sXMLPath, pApp.hWnd);
                        }
                        if (pWorkspace == null)
                        {
                            vOk = false;
                        }
                        else
                        {
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer)
                            {
                                // File-system workspaces go to the shapefile manager, local and
                                // remote geodatabases to the feature layer manager; any other
                                // workspace type skips creation and counts as done.
                                switch (pWorkspace.Type)
                                {
                                    case esriWorkspaceType.esriFileSystemWorkspace:
                                        iStatus = pProcessor.OutputShapefileMgr(pWorkspace, oApLayer, sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    case esriWorkspaceType.esriRemoteDatabaseWorkspace:
                                        iStatus = pProcessor.OutputFeatureLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    case esriWorkspaceType.esriLocalDatabaseWorkspace:
                                        iStatus = pProcessor.OutputFeatureLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    default:
                                        bUpdateKey = true;
                                        break;
                                }
                            }
                            else
                            {
                                // The table manager's boolean result becomes 1 or 0, and only 0
                                // lets the layer pass.
                                iStatus = Conversions.ToInteger(Interaction.IIf(pProcessor.OutputTableLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref sMsg) == true, 1, 0));
                                bUpdateKey = (iStatus == 0);
                            }
                            if (!bUpdateKey)
                            {
                                vOk = false;
                                return vOk;
                            }
                            // For geodatabases, a non-empty LayerKey is recorded in the layer key
                            // table.
                            if (pWorkspace.Type != esriWorkspaceType.esriFileSystemWorkspace && Operators.CompareString(oApLayer.LayerKey, "", false) != 0)
                            {
                                this.UpdateLayerKey(pWorkspace, oApLayer, strConfigNodeName);
                            }
                        }
                        // Also reached with vOk false from a failed workspace open, and overrides
                        // it to true.
                        vOk = true;
                    }
                    else
                    {
                        vOk = false;
                    }
                }
                else
                {
                    // A missing dataset with a non-silent create mode fails.
                    vOk = false;
                }
            }
            catch (Exception exception6)
            {
                Exception exception = exception6;
                ProjectData.SetProjectError(exception);
                vOk = false;
                ApConfigBasic.write2Log("VerifyOutput: " + exception.Message, false, lCheck);
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("VerifyOutput: ", false, lCheck);
                }
            }
            return vOk;
        }

        /// <summary>
        /// Verfies QC result.
        /// </summary>
        /// <param name="oApLayer"></param>
        private bool VerifyOutput(ApLayer oApLayer, ApInputProcessor pProcessor, string sConfig, string MapName="", IWorkspace pSchemaWorkspace=null )
        {
            // Same decision flow as the public overload, but it uses this instance's pUtils, the
            // cached map and application fields and the shared sMsg field, and only logs
            // field-check failures under bit 4.
            bool vOk = false;
            bool bUpdateKey;
            int iStatus;
            long lCheck = System.DateTime.Now.Ticks;
            IDataset pDataset;
            IFeatureLayer pFLayer;
            ILayer pLayer;
            ITable pTable;
            ITableCollection pTables;
            IWorkspace pWorkspace=null;
            string sXMLPath = "";
            string sXMLMapName;
            IApplication pAppRef;
            try
            {
                if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                {
                    ApConfigBasic.write2Log("VerifyOutput 2144 Starts: ", true);
                }
                // An empty map name falls back to the cached map's name, then to its XML form.
                if (Operators.CompareString(MapName, "", false) == 0)
                {
                    MapName = this.m_pMap.Name;
                }
                sXMLMapName = this.GetXMLMapName(MapName);
                vOk = true;
                if (oApLayer.LayerType == ApLayer.ApLayerType.RasterLayer)
                {
                    pDataset = (IDataset)pUtils.GetDatasetByName(ApUtilsGen.enumAccessType.enumAccessTypeRead, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTRasterDataset, pWorkspace);
                }
                else
                {
                    pDataset = (IDataset)pUtils.GetDatasetByName(ApUtilsGen.enumAccessType.enumAccessTypeRead, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace);
                }
                // Only E_CannotExist stops here; E_CannotExistNoCheck falls through to the mode
                // checks below.
                if ((pDataset != null) && (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExist))
                {
                    Interaction.MsgBox(pDataset.Name + " already exists for Layer " + oApLayer.TagName + "(" + oApLayer.AliasName + "). Select a different name before continuing.", MsgBoxStyle.OkOnly, "ApFramework: Verify Output");
                    vOk = false;
                    return vOk;
                }
                if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanNotCreate || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CreatedByBIF)
                {
                    if (pDataset != null)
                    {
                        vOk = false;
                    }
                    else
                    {
                        vOk = true;
                    }
                    return vOk;
                }
                else if (pDataset != null)
                {
                    if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClear || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppend)
                    {
                        //This DataSet is created regardless to target geodatabaes setting.
                        pLayer = pUtils.GetpLayerByDatasetName(ref m_pMap, pDataset.Name, "");
                        if (pLayer == null)
                        {
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer)
                            {
                                pFLayer = new FeatureLayerClass();
                                pFLayer.FeatureClass = (IFeatureClass)(pDataset);
                                pLayer = pFLayer;
                                pLayer.Name = Conversions.ToString(Interaction.IIf(Operators.CompareString(oApLayer.AliasName, "", false) != 0, oApLayer.AliasName, oApLayer.Name));
                                pMap.AddLayer(pLayer);
                                oApLayer.pLayer = pLayer;
                                vOk = true;
                            }
                            else if (oApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                            {
                                pTables = (ITableCollection)(pMap);
                                pTable = (ITable)(pDataset);
                                pTables.AddTable(pTable);
                                oApLayer.pTable = pTable;
                                vOk = true;
                            }
                            else
                            {
                                vOk = false;
                            }
                        }
                        else
                        {
                            oApLayer.pLayer = pLayer;
                            vOk = true;
                        }
                        if (vOk)
                        {
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer || oApLayer.LayerType == ApLayer.ApLayerType.TableLayer || oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayerOrTable)
                            {
                                if (oApLayer.pLayer != null)
                                {
                                    pTable = (ITable)(oApLayer.pLayer);
                                }
                                else
                                {
                                    pTable = oApLayer.pTable;
                                }
                                if (pTable != null && (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClear))
                                {
                                    pAppRef = this.pApp;
                                    pUtils.RemoveAllRecords(ref pAppRef, ref pTable,ref pWorkspace);
                                    this.pApp = pAppRef;
                                }
                            }
                        }
                    }
                    else
                    {
                        vOk = false;
                    }
                    if (vOk)
                    {
                        if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanNotCreate || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CannotExist || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CreatedByBIF)
                        {
                            vOk = false;
                        }
                        else
                        {
                            ApLayer pApLayerOrg = oApLayer;
                            ApFields pFields = oApLayer.Fields;
                            IWorkspace pFieldsWorkspace = null;
                            // Passing m_pApp and sMsg by reference lets the helper replace those
                            // fields directly.
                            iStatus = pUtils.AllFieldsOk(ref m_pApp, ref oApLayer, ref pFields, ref pFieldsWorkspace, ref this.sMsg);
                            pApLayerOrg.Fields = pFields;
                            if (iStatus != 0)
                            {
                                if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
                                {
                                    ApConfigBasic.write2Log(this.sMsg + ", " + oApLayer.Name);
                                }
                                vOk = false;
                            }
                        }
                    }
                }
                else if (oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent || oApLayer.CanCreate == ApLayer.ApLayerCreation.E_CanCreateAndClearSilent)
                {
                    sXMLPath = this.GetVectorLocation(sConfig, MapName);
                    if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer || oApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                    {
                        pWorkspace = pUtils.OpenVectorWorkSpace(oApLayer.TargetLocation, m_pApp.hWnd);
                        if (pWorkspace == null)
                        {
                            pWorkspace = pUtils.OpenVectorWorkSpace(sXMLPath, m_pApp.hWnd);
                        }
                        if (pWorkspace == null)
                        {
                            vOk = false;
                        }
                        else
                        {
                            if (oApLayer.LayerType == ApLayer.ApLayerType.FeatureLayer)
                            {
                                switch (pWorkspace.Type)
                                {
                                    case esriWorkspaceType.esriFileSystemWorkspace:
                                        iStatus = pProcessor.OutputShapefileMgr(pWorkspace, oApLayer, this.sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    case esriWorkspaceType.esriRemoteDatabaseWorkspace:
                                        iStatus = pProcessor.OutputFeatureLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref this.sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    case esriWorkspaceType.esriLocalDatabaseWorkspace:
                                        iStatus = pProcessor.OutputFeatureLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref this.sMsg);
                                        bUpdateKey = (iStatus == 0);
                                        break;
                                    default:
                                        bUpdateKey = true;
                                        break;
                                }
                            }
                            else
                            {
                                iStatus = Conversions.ToInteger(Interaction.IIf(pProcessor.OutputTableLayerMgr(ref pWorkspace, ref oApLayer, pSchemaWorkspace, ref this.sMsg) == true, 1, 0));
                                bUpdateKey = (iStatus == 0);
                            }
                            if (!bUpdateKey)
                            {
                                vOk = false;
                                return vOk;
                            }
                            if (pWorkspace.Type != esriWorkspaceType.esriFileSystemWorkspace && Operators.CompareString(oApLayer.LayerKey, "", false) != 0)
                            {
                                this.UpdateLayerKey(pWorkspace, oApLayer, strConfigNodeName);
                            }
                        }

                        vOk = true;
                    }
                    else
                    {
                        vOk = false;
                    }
                }
                else
                {
                    vOk = false;
                }
            }
            catch (Exception exception5)
            {
                Exception exception = exception5;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("VerifyOutput,-2296" + exception.Message, false, lCheck);
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("VerifyOutput 2308:", false, lCheck);
                }
            }
            return vOk;
        }


		/// <summary>
		/// Finds or create pLayer from the given MAP.
		/// </summary>
		/// <param name="pApLayer"></param>
		/// <returns></returns>
		public int FindpLayer4ApLayer(ApLayer pApLayer, string sErrorMsg, string sDataPath="")
        {
            // Attaches a map layer or table to the ApLayer: first by searching the map, then by
            // opening the data at sDataPath or at the layer's DATAPATH parameter. Returns 0, or 1
            // after an exception.
            dCollection infoConfigParam;
            long lCheck = System.DateTime.Now.Ticks;
            int iReturn = 0;
            ILayer pLayer;
            ITable pTable;
            IWorkspace pWorkspace=null;
            IMap pMapRef;
            pLayer = null;
            pTable = null;
            try
            {
                if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                {
                    ApConfigBasic.write2Log("FindpLayer4ApLayer Starts: ", true);
                }
                // Tables are looked up among the map's tables by name, every other type among its
                // layers by dataset name, both limited to sDataPath.
                if (pApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                {
                    pMapRef = this.pMap;
                    pTable = pUtils.GetpTable(ref pMapRef, pApLayer.Name, esriDatasetType.esriDTTable, sDataPath);
                    this.pMap = pMapRef;
                    pApLayer.pTable = pTable;
                }
                else
                {
                    pMapRef = this.pMap;
                    pLayer = pUtils.GetpLayerByDatasetName(ref pMapRef, pApLayer.Name, sDataPath);
                    this.pMap = pMapRef;
                    pApLayer.pLayer = pLayer;
                }
                // Opening from disk is tried only when the map search found nothing.
                if ((pApLayer.pTable == null) && (pApLayer.pLayer == null))
                {
                    // Raster and raster catalog layers need a raster workspace; every other type
                    // opens a feature workspace.
                    if (Operators.CompareString(sDataPath, "", false) != 0)
                    {
                        if (pApLayer.LayerType == ApLayer.ApLayerType.RasterLayer || pApLayer.LayerType == ApLayer.ApLayerType.RasterCatalogLayer)
                        {
                            pWorkspace = (IWorkspace)(pUtils.OpenRasterWorkspace(sDataPath));
                        }
                        else
                        {
                            pWorkspace = (IWorkspace)(pUtils.OpenFeatureWorkspace(sDataPath));
                        }
                    }
                    // When no workspace opened, the DATAPATH entry of the layer's additional
                    // parameters is tried.
                    if (pWorkspace == null)
                    {
                        infoConfigParam = pApLayer.GetAdditionalParams("", ";", "=", false);
                        if (infoConfigParam != null)
                        {
                            sDataPath = Conversions.ToString(infoConfigParam.GetValueString("DATAPATH", ""));
                            if (Operators.CompareString(sDataPath, "", false) != 0)
                            {
                                if (pApLayer.LayerType == ApLayer.ApLayerType.RasterLayer || pApLayer.LayerType == ApLayer.ApLayerType.RasterCatalogLayer)
                                {
                                    pWorkspace = (IWorkspace)(pUtils.OpenRasterWorkspace(sDataPath));
                                }
                                else
                                {
                                    pWorkspace = (IWorkspace)(pUtils.OpenFeatureWorkspace(sDataPath));
                                }
                            }
                        }
                    }
                    if (pWorkspace != null)
                    {
                        // A raster dataset is wrapped in a new raster layer named after the
                        // dataset; it is assigned to the ApLayer but not added to the map.
                        if (pApLayer.LayerType == ApLayer.ApLayerType.RasterLayer || pApLayer.LayerType == ApLayer.ApLayerType.RasterCatalogLayer)
                        {
                            IRasterDataset pDataset = pUtils.OpenRasterDataset(pApLayer.Name, sDataPath, null);
                            if (pDataset != null)
                            {
                                IDataset tmpDataset = (IDataset)(pDataset);
                                IRasterLayer pRasterLayer = new RasterLayerClass();
                                pRasterLayer.CreateFromDataset(pDataset);
                                pRasterLayer.Name = tmpDataset.Name;
                                pLayer = pRasterLayer;
                            }
                        }
                        else if (pApLayer.LayerType == ApLayer.ApLayerType.TableLayer)
                        {
                            // Tables are opened by name first, then by alias.
                            pTable = pUtils.OpenTable(pWorkspace, pApLayer.Name, sDataPath);
                            if (pTable == null)
                            {
                                pTable = pUtils.OpenTable(pWorkspace, pApLayer.AliasName, sDataPath);
                            }
                            if (pTable != null)
                            {
                                IDataset tmpDataset = (IDataset)(pTable);
                            }
                        }
                        else
                        {
                            // A feature class is wrapped in a new feature layer named with its
                            // alias, also without adding it to the map.
                            IFeatureClass pFeatureClass = pUtils.OpenFeatureClass((IFeatureWorkspace)pWorkspace, pApLayer.Name);
                            if (pFeatureClass != null)
                            {
                                IFeatureLayer pTmpLayer = new FeatureLayerClass();
                                pTmpLayer.FeatureClass = pFeatureClass;
                                pTmpLayer.Name = pFeatureClass.AliasName;
                                pLayer = pTmpLayer;
                            }
                        }
                    }
                    // A found table is stored; otherwise the layer, which may still be null, is
                    // stored.
                    if (pTable != null)
                    {
                        pApLayer.pTable = pTable;
                    }
                    else
                    {
                        pApLayer.pLayer = pLayer;
                    }

                }
            }
            catch (Exception exception4)
            {
                Exception exception = exception4;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("Findplayer4ApLayer,-2402, " + exception.Message);
                iReturn = 1;
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("Findplayer4ApLayer:", false, lCheck);
                }
            }
            return iReturn;
        }

		// 
		//	Indicates if user intents to change target locations.
		//	0:passively, 1:force update target location.
        public bool VerifyTargetLocation(int iVerify, string sConfigName, string MapName="")
        {
            // Makes sure vector and raster target locations exist for a configuration and map,
            // creating a default geodatabase beside the map document when they are blank or set to
            // the default location. Returns false if the document is unsaved or the check fails.
            bool lBNewGeoDatabase = false;
            bool vOk;
            bool bResult;
            long lCheck = System.DateTime.Now.Ticks;
            string strMxdPath;
            string sValueRaster, sValueVector, strDataSetType;
            int iType;
            frmBrowseLocation pForm;
            IWorkspace pWorkspace=null;
            dCollection infoConfigParam;
            try
            {
                bResult = true;
                if ((ApConfigBasic.ProgDebugLevel & 2) == 2)
                {
                    ApConfigBasic.write2Log("VerifyTargetLocation Starts: ", true);
                }

                // Current targets for this configuration and map.
                sValueRaster = this.GetRasterLocation(sConfigName, MapName);
                sValueVector = this.GetVectorLocation(sConfigName, MapName);
                strMxdPath = ApConfigBasic.GetPathNameWithBackSlash(ApConfigWork.MXDPath);

                vOk = true;
                // An unsaved document resolves to a temporary path containing ".tmp". In that case
                // the user is asked to save first, the method returns false, and no location is
                // stored.
                if (Strings.InStr(ApConfigWork.MXDPath, ".tmp", CompareMethod.Binary) > 0)
                {
                    Interaction.MsgBox("Please save the ArcMap session before continuing.\r\nUse File->Save to save.", MsgBoxStyle.OkOnly, null);
                    return false;
                }
                // Base name for a default geodatabase: the document name lowercased without
                // ".mxd". Example: Basin.mxd gives basin.
                strDataSetType = pUtils.GetMxdName(ref m_pApp);
                strDataSetType = Strings.LCase(strDataSetType);
                strDataSetType = ApConfigWork.StringReplaceChars(strDataSetType, ".mxd", "");
                // A blank vector target or one equal to K_DefaultLocation, ignoring case, gets a
                // default workspace.
                if (Operators.CompareString(sValueVector, "", false) == 0 | Operators.CompareString(Strings.UCase(sValueVector), Strings.UCase(ApConfigWork.K_DefaultLocation), false) == 0)
                {
                    iType = GetLocationType(sConfigName, 0);
                    if (iType == 1)
                    {
                        // Location type 1 opens or creates basin.gdb, for example, in the map
                        // document's folder.
                        pWorkspace = (IWorkspace)pUtils.Try2OpenOrCreateFileGDB(strMxdPath, strDataSetType + ".gdb", pApp.hWnd, ref lBNewGeoDatabase);
                    }
                    else
                    {
                        // Any other type creates a personal geodatabase through
                        // CreateMDBWorkSpace; both calls report through lBNewGeoDatabase.
                        pWorkspace = pUtils.CreateMDBWorkSpace(strDataSetType, ref lBNewGeoDatabase, ref strMxdPath);
                    }
                    // The unique id tables are created when the flag comes back false.
                    if (!lBNewGeoDatabase)
                    {
                        this.CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME", "");
                    }
                    // The workspace's path becomes the vector target.
                    if (pWorkspace != null)
                    {
                        if (pWorkspace.Type == esriWorkspaceType.esriLocalDatabaseWorkspace)
                        {
                            sValueVector = pUtils.GetWorkspacePath(pWorkspace);
                        }
                        else
                        {
                            sValueVector = pUtils.GetWorkspacePath(pWorkspace);
                        }
                    }
                    else
                    {
                        Interaction.Beep();
                        SetMsg("FromVerifyTargetLocation: DefaultWorkSpaceNotCreated.");
                        vOk = false;
                        Interaction.Beep();
                    }
                }
                // A blank or default raster target uses the file geodatabase for type 1 and the
                // map document's folder otherwise.
                if (Operators.CompareString(sValueRaster, "", false) == 0 | Operators.CompareString(Strings.UCase(sValueRaster), Strings.UCase(ApConfigWork.K_DefaultLocation), false) == 0)
                {
                    iType = GetLocationType(sConfigName, 1);
                    if (iType == 1)
                    {
                        pWorkspace =(IWorkspace)pUtils.Try2OpenOrCreateFileGDB(strMxdPath, strDataSetType + ".gdb", pApp.hWnd, ref lBNewGeoDatabase);
                        sValueRaster = pWorkspace.PathName;
                    }
                    else
                    {
                        sValueRaster = ApConfigWork.MXDPath;
                    }

                }

                // When the vector target was explicit, it is opened to confirm it exists.
                if (pWorkspace == null)
                {
                    pWorkspace = pUtils.OpenVectorWorkSpace(sValueVector, m_pApp.hWnd);
                    if (pWorkspace == null)
                    {
                        vOk = false;
                    }
                }
                // A failed check or iVerify 1 opens the location dialog with the current values;
                // its bOK becomes the result and nothing is stored here.
                if (!(vOk) | (iVerify == 1))
                {
                    infoConfigParam = new dCollection();
                    infoConfigParam.Add(sValueVector, ApConfigWork.K_VectorLocation);
                    infoConfigParam.Add(sValueRaster, ApConfigWork.K_RasterLocation);
                    infoConfigParam.Add(sConfigName, ApConfigWork.K_ConfigNodeName);
                    infoConfigParam.Add("Set target locations -HELP", ApConfigWork.K_HelpTopic);
                    infoConfigParam.Add("Set target locations for " + sConfigName, ApConfigWork.K_Title);
                    infoConfigParam.Add(sConfigName, "LocationPath");
                    infoConfigParam.Add(MapName, ApConfigWork.K_MapName);
                    pForm = new frmBrowseLocation();
                    pForm.init(infoConfigParam, this);
                    pForm.ShowDialog();
                    bResult = pForm.bOK;
                    return bResult;
                }
                else
                {
                    // Stores the targets for this map, and at configuration level too when those
                    // are still blank or default.
                    this.SetVectorLocation(sConfigName, sValueVector, MapName);
                    this.SetRasterLocation(sConfigName, sValueRaster, MapName);
                    if (Operators.CompareString(this.GetVectorLocation(sConfigName, ""), "", false) == 0 | Operators.CompareString(Strings.UCase(this.GetVectorLocation(sConfigName, "")), Strings.UCase(ApConfigWork.K_DefaultLocation), false) == 0)
                    {
                        this.SetVectorLocation(sConfigName, sValueVector, "");
                    }
                    if (Operators.CompareString(this.GetRasterLocation(sConfigName, ""), "", false) == 0 | Operators.CompareString(Strings.UCase(this.GetRasterLocation(sConfigName, "")), Strings.UCase(ApConfigWork.K_DefaultLocation), false) == 0)
                    {

                        this.SetRasterLocation(sConfigName, sValueRaster, "");
                    }
                    bResult = true;
                }
            }
            catch (Exception exception4)
            {
                Exception exception = exception4;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.ShowErrorMsg("ProgWorkMgr.VerifyTargetLocation: " + exception.Message, false, -1L);
                bResult = false;
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("VerifyTargetLocation:", false, lCheck);
                }
                // Releases the last workspace held, on every return path.
                if (pWorkspace != null)
                {
                    Marshal.ReleaseComObject(pWorkspace);
                    pWorkspace = null;
                }

            }
            return bResult;
        }

        /// <summary>
        /// Delegates to pUtils for the map frame with that element name, creating it when bCreate
        /// is true.
        /// </summary>
        public IMap GetpMapView(string MapElementName, bool bCreate)
        {
            IMxDocument pMxDocRef = this.pMxDoc;
            return this.pUtils.GetMapByElementName(ref pMxDocRef, MapElementName, bCreate);
        }

        public string GetXMLMapName(string strMapName)
        {
            // Converts a map name into the form used in TagName predicates and dataset names; null
            // or empty gives "".
            long lCheck = System.DateTime.Now.Ticks;
            string sReturn = "";
            try
            {
                if ((strMapName != null) && (Operators.CompareString(strMapName, "", false) != 0))
                {
                    // Numeric names are trimmed and prefixed. Example: "2016" gives "Z2016".
                    if (Information.IsNumeric(strMapName))
                    {
                        sReturn = "Z" + Strings.Trim(strMapName);
                    }
                    else
                    {
                        // Spaces and hyphens become underscores. Example: "North Basin-2" gives
                        // "North_Basin_2".
                        strMapName = strMapName.Replace(" ", "_");
                        strMapName = strMapName.Replace("-", "_");
                        sReturn = strMapName;
                    }
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                // On an exception the name is returned unchanged.
                sReturn = strMapName;
                ApConfigBasic.write2Log("GetXMLMapName,-2618 " + sReturn + ", " + exception.Message);
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("GetXMLMapName:", false, lCheck);
                }

            }
            return sReturn;
        }

        /// <summary>
        /// Gets the XML node of the progrom configuration in the document
        /// </summary>
        /// <param name="oDocIn"></param>
        /// <param name="pNodeInDllConfig"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        private XmlNode GetConfigNode(XmlDocument oDocIn, XmlNode pNodeInDllConfig)
        {
            // Returns the first direct child of the document's root whose name equals the given
            // node's name, compared case-sensitively; null when the document, its root or a match
            // is missing.
            XmlNode pNode, pNodeReturn = null;
            XmlNodeList nlNodes;
            try
            {
                if (oDocIn != null)
                {
                    XmlNode pNodeRoot = oDocIn.DocumentElement;
                    if (pNodeRoot != null)
                    {
                        nlNodes = pNodeRoot.ChildNodes;
                        foreach (XmlNode pNode1 in nlNodes)
                        {
                            pNode = pNode1;
                            string _sNodeName = pNodeInDllConfig.Name;
                            if (Operators.CompareString(pNode.Name, _sNodeName, false) == 0)
                            {
                                pNodeReturn = pNode;
                                break;
                            }
                        }
                    }

                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("GetConfigNode,-2630 " + exception.Message);
                ProjectData.ClearProjectError();
            }
            return pNodeReturn;
        }

        private XmlNode InsertMapProgParamsNode(string sConfig, string MapName)
        {
            // Gets the ProgParams node for a map view, creating the view and copying the
            // configuration's ProgParams into it when needed. The copy's ApFunctions list is
            // emptied, so functions reach the map level only through GetFunctionParamNode.
            bool blnx = false;
            int iEnd, i;
            XmlNode pNode;
            XmlNode pNode1;
            XmlNode pNode2;
            XmlNode enode;
            XmlNodeList xList;
            bool bDirectChild;
            string sMapTargetDataset = ApConfigWork.GetXMLMapName(MapName);
            // The final true asks GetMapViewNode to create the view when absent.
            enode = GetMapViewNode(sConfig, MapName, ref blnx, true);
            bDirectChild = true;
            pNode = this.oXMLMgr.GetChildNodeByName(ref enode, ref ApConfigWork.K_ProgParams, ref bDirectChild);
            // An existing map-level ProgParams is returned unchanged.
            if (pNode == null)
            {
                pNode = GetProgParamsNode(sConfig, "");
                if (enode != null)
                {
                    // ImportNode makes a deep copy owned by the manager's document, so the
                    // configuration-level node stays where it is.
                    pNode = enode.AppendChild(this.oXMLMgr.XMLDoc.ImportNode(pNode, true));
                    bDirectChild = true;
                    pNode1 = this.oXMLMgr.GetChildNodeByName(ref pNode, ref ApConfigWork.K_ApFunctions, ref bDirectChild);
                    if (pNode1 != null)
                    {
                        xList = pNode1.ChildNodes;
                        iEnd = pNode1.ChildNodes.Count;
                        if (iEnd > 0)
                        {
                            // Children are removed from last to first because the child list
                            // shrinks with each removal.
                            for (i = iEnd - 1; i >= 0; i--)
                            {
                                pNode2 = xList.Item(i);
                                pNode1.RemoveChild(pNode2);
                            }
                        }
                    }
                }
            }
            // When no view node exists, the configuration-level node is returned instead.
            return pNode;
        }

        public XmlNode GetMapViewNode(string sConfigNodeName, string MapName, ref bool bExist, bool bCreate = false)
        {
            // bExist reports whether the view was found before any creation; with bCreate true a
            // missing view is requested through GetSectionNode for the same path.
            XmlNode pNode;
            try
            {
                pNode = GetMapViewNode(sConfigNodeName, MapName);
                if (pNode == null)
                {
                    bExist = false;
                    if (bCreate)
                    {
                        string sPath = ApConfigWork.K_RootNodeName + "/" + sConfigNodeName + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + MapName + "']";
                        XmlDocument pDoc = null;
                        pNode = this.oXMLMgr.GetSectionNode(ref sPath, ref pDoc);
                    }
                }
                else
                {
                    bExist = true;
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                pNode = null;
                ProjectData.ClearProjectError();
            }
            return pNode;
        }

        public XmlNode GetMapViewNode(string sConfigNodeName, string MapName)
        {
            XmlNode pNode;
            try
            {
                // The map name is used as given in the TagName predicate, so callers pass the XML
                // form.
                string sPath = ApConfigWork.K_RootNodeName + "/" + sConfigNodeName + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + MapName + "']";
                XmlDocument pDoc = null;
                pNode = this.XMLMgr.GetNodeByName(ref sPath, ref pDoc);
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                pNode = null;
                ProjectData.ClearProjectError();
            }
            return pNode;
        }


		/// <summary>
		/// Gets function parameters from the extra configuration by the name.
		/// </summary>
		/// <param name="sConfig"></param>
		/// <param name="FunctionName"></param>
		/// <param name="ParamName"></param>
		/// <param name="MapName"></param>
		/// <param name="FunctionsTagName"></param>
		/// <returns>String of the value of the parameter</returns>
		/// <remarks></remarks>
		public string GetFunctionParam(string sConfig, string FunctionName, string ParamName, string MapName="", string FunctionsTagName="")
		{
			// Returns the parameter's text, or "" when it is missing or an error occurs. With a
			// map name the lookup may copy the function into the map view first.
			XmlNode pNode;
			string outValue = "";
			try
			{
				if (Operators.CompareString(sConfig, "", false) == 0)
				{
					sConfig = ApConfigWork.K_DefaultNodeName;
				}
				// An empty configuration name was replaced by DefaultConfig just above.
				pNode = GetFunctionParamNode(sConfig, FunctionName, ParamName, MapName, FunctionsTagName);

				if (pNode != null)
				{
					outValue = pNode.InnerText;
				}
				pNode = null;
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				ApConfigBasic.write2Log("GetFunctionParam,-3016 " + exception.Message, false);
				outValue = "";
				ProjectData.ClearProjectError();
			}
			return outValue;
		}

		/// <summary>
		/// Sets the value of a Function Param node
		/// </summary>
		/// <param name="sConfig"></param>
		/// <param name="FunctionName"></param>
		/// <param name="ParamName"></param>
		/// <param name="sValue"></param>
		/// <param name="MapName"></param>
		/// <remarks></remarks>
		/// <returns>True if succesful.</returns>
		public bool SetFunctionParam(string sConfig, string FunctionName, string ParamName, string sValue, string MapName="")
		{
			// Only existing parameter nodes are changed; returns false when none is found or an
			// error occurs.
			if (Operators.CompareString(sConfig, "", false) == 0)
			{
				sConfig = ApConfigWork.K_DefaultNodeName;
			}
			bool lvalue;
			try
			{
				XmlNode pNode = GetFunctionParamNode(sConfig, FunctionName, ParamName, MapName,"");
				// With a map name, the value lands in the map-level copy that the lookup may have
				// just created, not in the configuration-level function.
				if (pNode != null)
				{
					pNode.InnerText = sValue;
					lvalue = true;
				}
				else
				{
					lvalue = false;
				}
				pNode = null;
			}
			catch (Exception exception2)
			{
				Exception exception = exception2;
				ProjectData.SetProjectError(exception);
				lvalue = false;
				ProjectData.ClearProjectError();
			}
			return lvalue;
		}

        /// <summary>
        /// Saves function node to the program configuration.
        /// </summary>
        /// <param name="sConfig"></param>
        /// <param name="FunctionName"></param>
        /// <param name="pNode">A Functon node.</param>
        /// <param name="MapName"></param>
        /// <remarks>If a function with the same name already exists in EXTRA configuration, it will be replaced.</remarks>
        /// <returns>The XmlNode of the saved function.</returns>
        public XmlNode SetFunctionNode(string sConfig, string FunctionName, XmlNode pNode, string MapName = "")
        {
            // Stores a function element under the configuration's ApFunctions, replacing a stored
            // function with the same name. Returns the stored copy, or null when the node has no
            // attributes or no ApFunctions node exists.
            bool bXMLTest;
            XmlAttribute prop;
            XmlAttributeCollection props;
            XmlNode oNode = null;
            // Nodes without attributes are ignored and null is returned.
            if ((pNode != null) && (pNode.Attributes != null) && (pNode.Attributes.Count > 0))
            {
                props = pNode.Attributes;
                XmlElement pXMLElement = (XmlElement)pNode;
                if (props != null)
                {
                    // The TagName attribute is forced to FunctionName, and Name is filled in only
                    // when absent.
                    prop = (XmlAttribute)props.GetNamedItem(ApConfigWork.K_TagName);
                    if (prop == null)
                    {
                        bXMLTest = false;
                    }
                    else if (Operators.CompareString(prop.Value, FunctionName, false) != 0)
                    {
                        bXMLTest = false;
                    }
                    else
                    {
                        bXMLTest = true;
                    }
                    if (!bXMLTest)
                    {
                        pXMLElement.SetAttribute(ApConfigWork.K_TagName, FunctionName);
                    }

                    prop = (XmlAttribute)(props.GetNamedItem(ApConfigWork.K_Name));
                    if (prop == null)
                    {
                        pXMLElement.SetAttribute(ApConfigWork.K_Name, FunctionName);
                    }
                }
                else
                {
                    pXMLElement.SetAttribute(ApConfigWork.K_TagName, FunctionName);
                    pXMLElement.SetAttribute(ApConfigWork.K_Name, FunctionName);
                }


                // The false argument is the same one used for the other program parameter lookups.
                XmlNode pNodeAppendTo = GetProgramParamNode(sConfig, ApConfigWork.K_ApFunctions, MapName, false);
                oNode = GetFunctionNode(sConfig, FunctionName, MapName);
                if (oNode == null)
                {
                    if (pNodeAppendTo != null)
                    {
                        if (pNodeAppendTo != null)
                        {
                            // A deep clone is appended, so the caller's node stays where it was.
                            oNode = pNodeAppendTo.AppendChild(pNode.CloneNode(true));
                        }
                    }
                }
                else
                {
                    if (pNodeAppendTo != null)
                    {
                        // The stored function is removed before the clone is appended, so the
                        // replacement ends up last in the list.
                        pNodeAppendTo.RemoveChild(oNode);
                        oNode = pNodeAppendTo.AppendChild(pNode.CloneNode(true));
                    }
                }
            }
            return oNode;
        }

        /// <summary>
        /// Gets an XmlNode that contains a function parameter
        /// </summary>
        /// <param name="FunctionName">Function name.</param>
        /// <param name="ParamName">Parameter name.</param>
        /// <param name="FunctionsTagName">Target user functions node.</param>
        /// <remarks>You should avoid any function with a same name is saved twice with 
        /// different TagName.  
        /// </remarks>
        /// <returns>An XmlNode with the parameter value.</returns>
        public XmlNode GetFunctionParamNode(string sConfig, string FunctionName, string ParamName, string MapName="", string FunctionsTagName="")
        {
            // Finds a parameter of a named function: at map level first when a map is given, then
            // at configuration level, then by two XPath lookups. A configuration-level hit for a
            // map is copied into the map view's functions.
            if (Operators.CompareString(sConfig, "", false) == 0)
            {
                sConfig = ApConfigWork.K_DefaultNodeName;
            }
            XmlNode pNodeMapFunction = null;
            XmlNode pNodeFunction;
            XmlNode pNodeFunctions;
            XmlNode pNodeParams;
            XmlNode pNode = null;
            int i, iCount;
            string sNodeTargetFunctions;
            string sNodePath = "";
            string sNodePathMap = "";
            string sNodeName = "";
            string sNME;
            bool bDirectChild;
            XmlDocument pDoc;
            try
            {
                // A FunctionsTagName narrows the search to the ApFunctions node with that TagName.
                if (Operators.CompareString(FunctionsTagName, "", false) != 0)
                {
                    sNodeTargetFunctions = ApConfigWork.K_ApFunctions + "[@TagName='" + FunctionsTagName + "']";
                }
                else
                {
                    sNodeTargetFunctions = ApConfigWork.K_ApFunctions;
                }
                // With a map name, the map view's own ProgParams is searched first, under the map
                // name's XML form.
                if (Operators.CompareString(MapName, "", false) != 0)
                {
                    sNodeName = ApConfigWork.GetXMLMapName(MapName);
                    sNodeName = sNodeName.Trim();
                    pNodeParams = GetProgParamsNode(sConfig, sNodeName);
                    // A configuration name that already contains the root name is treated as a
                    // full path.
                    if (Strings.InStr(sConfig, ApConfigWork.K_RootNodeName, CompareMethod.Binary) > 0)
                    {
                        sNodePathMap = sConfig + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + sNodeName + "']/" + ApConfigWork.K_ProgParams + "/" + sNodeTargetFunctions + "/" + ApConfigWork.K_ApFunction;
                    }
                    else
                    {
                        sNodePathMap = ApConfigWork.K_RootNodeName + "/" + sConfig + "/" + ApConfigWork.K_MapViews + "/" + ApConfigWork.K_MapView + "[@TagName='" + sNodeName + "']/" + ApConfigWork.K_ProgParams + "/" + sNodeTargetFunctions + "/" + ApConfigWork.K_ApFunction;
                    }
                    bDirectChild = true;
                    // Walks ProgParams, then its ApFunctions child, then the ApFunction child
                    // whose TagName is the function name.
                    pNodeFunctions = this.oXMLMgr.GetChildNodeByName(ref pNodeParams, ref sNodeTargetFunctions, ref bDirectChild);
                    sNME = ApConfigWork.K_ApFunction + "[@TagName='" + FunctionName + "']";
                    bDirectChild = true;
                    pNodeMapFunction = this.oXMLMgr.GetChildNodeByName(ref pNodeFunctions, ref sNME, ref bDirectChild);
                }
                // Without a map-level function, the configuration-level ApFunction is found by its
                // TagName attribute.
                if (pNodeMapFunction == null)
                {
                    if (Strings.InStr(sConfig, ApConfigWork.K_RootNodeName, CompareMethod.Binary) > 0)
                    {
                        sNodePath = sConfig + "/" + ApConfigWork.K_ProgParams + "/" + sNodeTargetFunctions + "/" + ApConfigWork.K_ApFunction;
                    }
                    else
                    {
                        sNodePath = ApConfigWork.K_RootNodeName + "/" + sConfig + "/" + ApConfigWork.K_ProgParams + "/" + sNodeTargetFunctions + "/" + ApConfigWork.K_ApFunction;
                    }
                    pNodeFunction = this.oXMLMgr.GetNodeByAttributeValue(sNodePath, ref ApConfigWork.K_TagName, ref FunctionName);
                    if (pNodeFunction == null)
                    {
                        if ((ApConfigBasic.ProgDebugLevel & 4) == 4)
                        {
                            ApConfigBasic.write2Log("Node not found: " + sNodePath, true);
                        }
                    }
                }
                else
                {
                    pNodeFunction = pNodeMapFunction;
                }
                // The parameter is the first direct element child named ParamName, compared
                // case-sensitively.
                if (pNodeFunction != null)
                {
                    XmlNodeList nList = pNodeFunction.ChildNodes;
                    iCount = nList.Count;
                    for (i = 0; i <= iCount - 1; i++)
                    {
                        XmlNode pNode1 = nList.Item(i);
                        if (pNode1.NodeType == XmlNodeType.Element && Operators.CompareString(pNode1.Name, ParamName, false) == 0)
                        {
                            pNode = pNode1;
                            break;
                        }
                    }
                }
                // Fallback XPath lookups: first a TagName predicate on the function path, then the
                // function name appended to that path.
                if (pNode == null)
                {
                    if (Operators.CompareString(MapName, "", false) != 0)
                    {
                        sNodePath = sNodePathMap;
                    }
                    sNodePath = Conversions.ToString(Interaction.IIf(Operators.CompareString(Strings.Right(sNodePath, 1), "/", false) == 0, Strings.Right(sNodePath, Strings.Len(sNodePath) - 1), sNodePath));
                    sNME = sNodePath + "[@TagName='" + FunctionName + "']/" + ParamName;
                    pDoc = null;
                    pNode = this.oXMLMgr.GetNodeByName(ref sNME, ref pDoc);
                    if (pNode == null)
                    {
                        sNME = sNodePath + FunctionName + "/" + ParamName;
                        pDoc = null;
                        pNode = this.oXMLMgr.GetNodeByName(ref sNME, ref pDoc);
                    }
                }
                // For a map whose view did not have the function, a deep copy of the
                // configuration-level function is appended to the map's ApFunctions and the
                // parameter is taken from the copy. Example: the first lookup of Buffer/Distance
                // for "Map 1" copies Buffer under MapView Map_1.
                if ((Operators.CompareString(MapName, "", false) != 0) && (pNodeMapFunction == null))
                {
                    pNodeParams = GetProgParamsNode(sConfig, sNodeName);
                    if (pNodeParams != null)
                    {
                        bDirectChild = true;
                        pNodeFunctions = this.oXMLMgr.GetChildNodeByName(ref pNodeParams, ref sNodeTargetFunctions, ref bDirectChild);
                        if ((pNodeFunctions != null) && (pNodeFunction != null))
                        {
                            pNodeFunction = pNodeFunctions.AppendChild(pNodeFunction.CloneNode(true));
                            bDirectChild = true;
                            pNode = this.oXMLMgr.GetChildNodeByName(ref pNodeFunction, ref ParamName, ref bDirectChild);
                        }
                    }
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("GetFunctionParamNode,-3428 " + exception.Message, false);
                pNode = null;
                ProjectData.ClearProjectError();
            }
            return pNode;
        }

        /// <summary>
		///  Updates layer key table with the provided layer key and unique id.
		/// </summary>
		/// <param name="pWorkspace">Target dataset.</param>
		/// <param name="pApLayer">Apllication layer definition.</param>
		/// <param name="sConfigName"></param>
		/// <param name="UniqueIdTableName"></param>
		/// <param name="LayerKeyTableName"></param>
		/// <param name="LayerKeyFld"></param>
		/// <param name="UniqueIdFld"></param>
		/// <param name="LayerNameFld"></param>
		/// <remarks>
		/// The unique id will play a role evolved in different workspace types. Sometimes it is desired continuous,
		/// on other times it is usally the inverse of continuous.
		/// </remarks>
		/// <returns></returns>
        public int UpdateLayerKey(IWorkspace pWorkspace, ApLayer pApLayer, string sConfigName="", string UniqueIdTableName="HYDROIDTABLE", string LayerKeyTableName="LAYERKEYTABLE", string LayerKeyFld="LAYERKEY", string UniqueIdFld="HYDROID", string LayerNameFld="LAYERNAME")
        {
            // Ensures the unique id tables exist, then adds a row for the layer's key and name to
            // the layer key table unless such a pair is already there. Returns -1 if either field
            // is missing and 0 otherwise; other errors are only logged.
            int iReturn = 0;
            long lCheck;
            lCheck = System.DateTime.Now.Ticks;
            ICursor pCursor = null;
            try
            {
                iReturn = 0;
                if (pWorkspace != null)
                {
                    string sLayerKey;
                    string sTName;
                    long iLKeyFld;
                    long iLayerNameFld;
                    IFeatureWorkspace pFWorkSpace;
                    IQueryFilter pFilter;
                    IRow pRow;
                    ITable pTable;
                    sLayerKey = pApLayer.LayerKey;
                    sTName = pApLayer.Name;
                    if (Operators.CompareString(sLayerKey, "", false) != 0)
                    {
                        // Table creation uses the configured C_ table names; the field name
                        // parameters are passed along.
                        this.CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, LayerKeyFld, UniqueIdFld, LayerNameFld, sConfigName);
                        pFWorkSpace = (IFeatureWorkspace)(pWorkspace);
                        // The layer key table is opened under the LayerKeyTableName argument.
                        pTable = pFWorkSpace.OpenTable(LayerKeyTableName);
                        if (pTable != null)
                        {
                            iLKeyFld = pTable.FindField(LayerKeyFld);
                            iLayerNameFld = pTable.FindField(LayerNameFld);
                            // FindField returns -1 for a missing field.
                            if ((iLKeyFld < 0) | (iLayerNameFld < 0))
                            {
                                iReturn = -1;
                                return iReturn;
                            }
                            // Single quotes are doubled in both values. Example: key O'Brien
                            // becomes 'O''Brien' in the where clause.
                            string sWhere = LayerKeyFld + "='" + sLayerKey.Replace("'", "''") + "' AND " + LayerNameFld + "='" + (sTName ?? "").Replace("'", "''") + "'";
                            pFilter = new QueryFilterClass();
                            pFilter.WhereClause = (sWhere);
                            pCursor = pTable.Search(pFilter, false);
                            if (pCursor != null)
                            {
                                pRow = pCursor.NextRow();
                                // A row is inserted only when no row matches both key and layer
                                // name, so repeat calls leave the table unchanged.
                                if (pRow == null)
                                {
                                    pRow = pTable.CreateRow();
                                    pRow.set_Value(checked((int)iLKeyFld), (object)(sLayerKey));
                                    pRow.set_Value(checked((int)iLayerNameFld), (object)(sTName));
                                    pRow.Store();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("UpdateLayerKey,-3491 " + exception.ToString());
                ProjectData.ClearProjectError();
            }
            finally
            {
                // The cursor is released in every case.
                if (pCursor != null)
                {
                    Marshal.ReleaseComObject(pCursor);
                    pCursor = null;
                }
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("UpdateLayerKey:", false, lCheck);
                }

            }
            return iReturn;
        }

        /// <summary>
        /// Early initialize the unique id and layer key tables.
        /// </summary>
        /// <param name="pWorkspace">Feature Dataset Workspace where tables are going to be created in.</param>
        /// <param name="UniqueIdTableName"></param>
        /// <param name="LayerKeyTableName"></param>
        /// <param name="LayerKeyFld"></param>
        /// <param name="UniqueIdFld"></param>
        /// <param name="LayerNameFld"></param>
        /// <param name="sConfigName"></param>
        /// <remarks></remarks>
        public void CreateUniqueIdTables(IWorkspace pWorkspace, string UniqueIdTableName="APUIDTABLE", string LayerKeyTableName="LAYERKEYTABLE", string LayerKeyFld="LAYERKEY", string UniqueIdFld="HYDROID", string LayerNameFld="LAYERNAME", string sConfigName="")
        {
            // Creates the unique id and layer key tables through pUtils, and seeds the unique id
            // table from the configuration's LayerKeys node only when that table did not exist
            // before this call.
            bool lHydroId;
            bool bCreated;
            long lCheck = System.DateTime.Now.Ticks;
            double valueRet;
            ITable pTable = null;
            XmlNode pNodeLayerKeys;
            try
            {
                IFeatureWorkspace pFWorkspace = (IFeatureWorkspace)pWorkspace;
                // Whether the table existed is checked before creation, because afterwards it
                // always exists.
                ITable pTableFound = this.pUtils.GetpTableInWorkspace(ref pFWorkspace, ApConfigWork.C_HYDROIDTABLENAME);
                pWorkspace = (IWorkspace)pFWorkspace;
                pTable = pTableFound;
                if (pTable == null)
                {
                    lHydroId = false;
                }
                else
                {
                    lHydroId = true;
                }
                // The helper receives the configured table names and fixed field names LAYERKEY,
                // LASTID, LAYERNAME, IDNAME and IDFLDNAME.
                bCreated = this.pUtils.CreateUniqueIdTables(ref pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "LASTID", "LAYERNAME", "IDNAME", "IDFLDNAME", "", "");

                if (Operators.CompareString(sConfigName, "", false) == 0)
                {
                    sConfigName = this.strConfigNodeName;
                }
                // An empty configuration name falls back to ConfigNodeName for locating LayerKeys.
                string sNodePath = ApConfigWork.K_RootNodeName + "/" + sConfigName + "/" + ApConfigWork.K_LayerKeys;
                XmlDocument pDoc = null;
                pNodeLayerKeys = this.XMLMgr.GetNodeByName(ref sNodePath, ref pDoc);
                // Seeding uses a zero range, so ids equal the configured key values.
                if (!(lHydroId))
                {
                    valueRet = 0;
                    this.UpdateUniqueIDTableSeed(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.K_LayerKey, "HydroID", pNodeLayerKeys, valueRet);
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("CreateUniqueIDTables,-3550: " + exception.Message, false);
                ProjectData.ClearProjectError();
            }
            finally
            {
                if ((ApConfigBasic.ProgDebugLevel & 1) == 1)
                {
                    ApConfigBasic.write2Log("CreateUniqueIDTables:", false, lCheck);
                }
                // The table found by the existence check is released here.
                if (pTable != null)
                {
                    Marshal.ReleaseComObject(pTable);
                    pTable = null;
                }
            }
        }

        /// <summary>
        /// Updates the unique id tabe according to the information provided by the XML node.
        /// </summary>
        /// <param name="pWorkspace">A valid workspace</param>
        /// <param name="UniqueIdTableName">The name of the unique id table</param>
        /// <param name="LayerKeyFld"></param>
        /// <param name="UniqueIdFld"></param>
        /// <param name="pLayerKeysNode">XMLNode of the layer keys. Optional.</param>
        /// <param name="nRID"></param>
        public int UpdateUniqueIDTableSeed(IWorkspace pWorkspace, string UniqueIdTableName, string LayerKeyFld="LayerKey", string UniqueIdFld="HydroId", XmlNode pLayerKeysNode=null, double nRID=0)
        {
            // Inserts one unique id row per LayerKeys child that has a Name and a numeric Value,
            // then shifts the OTHERS row by the same range. Returns the number of rows inserted,
            // -1 if either field is missing, or -100 on error.
            bool vCond = false;
            int iCount, i, iReturn = 0;
            long iKeyFld;
            long iUIDFld;
            double lValue;
            double lDBRADDR;
            string sTName;
            string sValueLayerKey;
            XmlAttribute pProp;
            XmlAttributeCollection xAttribCol;
            ICursor pCursor = null;
            XmlNode pNode;
            XmlNodeList nlLayerKeys;
            IQueryFilter pQFilter = null;
            IRow pRow = null;
            ITable pTable;
            IWorkspaceEdit wEdit = null;
            pRow = null;
            pCursor = null;
            pQFilter = null;
            //update seed table
            lDBRADDR = 10000000; //d10^7
            // Scales the range number. Example: nRID 2 gives 20000000, so a key value of 5 is
            // stored as 20000005; nRID 0 stores 5.
            nRID = nRID * lDBRADDR;

            iReturn = 0;
            try
            {
                // Without a node argument, the LayerKeys of ConfigNodeName are read.
                if (pLayerKeysNode == null)
                {
                    string sNodePath = ApConfigWork.K_RootNodeName + "/" + this.strConfigNodeName + "/" + ApConfigWork.K_LayerKeys;
                    XmlDocument pDoc = null;
                    pLayerKeysNode = this.XMLMgr.GetNodeByName(ref sNodePath, ref pDoc);
                }
                if (pLayerKeysNode != null)
                {
                    IFeatureWorkspace pFWorkspace = (IFeatureWorkspace)pWorkspace;
                    ITable pTableFound = this.pUtils.GetpTableInWorkspace(ref pFWorkspace, UniqueIdTableName);
                    pWorkspace = (IWorkspace)pFWorkspace;
                    pTable = pTableFound;
                    if (pTable != null)
                    {
                        iKeyFld = pTable.FindField(LayerKeyFld);
                        iUIDFld = pTable.FindField(UniqueIdFld);
                        if ((iKeyFld < 0) | (iUIDFld < 0))
                        {
                            iReturn = -1;
                            return iReturn;
                        }
                        // Remote databases get an edit session started here unless one is already
                        // open; vCond records which, so a caller's session is left running.
                        if (pWorkspace.Type == esriWorkspaceType.esriRemoteDatabaseWorkspace)
                        {
                            wEdit = (IWorkspaceEdit)pWorkspace;
                            if (wEdit.IsBeingEdited())
                            {
                                vCond = true;
                            }
                            else
                            {
                                vCond = false;
                                wEdit.StartEditing(false);
                            }
                        }
                        else
                        {
                            vCond = true;
                        }
                        nlLayerKeys = pLayerKeysNode.ChildNodes;
                        iCount = nlLayerKeys.Count;
                        // Each child contributes its Name and Value attributes; children missing
                        // either, or with a non-numeric Value, are skipped.
                        for (i = 0; i <= iCount - 1; i++)
                        {
                            sValueLayerKey = "";
                            sTName = "";
                            pNode = nlLayerKeys.Item(i);
                            xAttribCol = pNode.Attributes;
                            if (xAttribCol != null)
                            {
                                foreach (XmlAttribute pProp1 in xAttribCol)
                                {
                                    pProp = pProp1;
                                    string sLabel = pProp.Name;
                                    if (Operators.CompareString(sLabel, ApConfigWork.K_Name, false) == 0)
                                    {
                                        sTName = pProp.Value;
                                    }
                                    else if (Operators.CompareString(sLabel, ApConfigWork.K_Value, false) == 0)
                                    {
                                        sValueLayerKey = pProp.Value;
                                    }
                                }
                            }
                            if ((Operators.CompareString(sValueLayerKey, "", false) != 0) & (Operators.CompareString(sTName, "", false) != 0) & Information.IsNumeric(sValueLayerKey))
                            {
                                // Rows are matched by name only, and an existing row keeps its id.
                                string sWhere = LayerKeyFld + "='" + sTName.Replace("'", "''") + "'";
                                pQFilter = new QueryFilterClass();
                                pQFilter.WhereClause = (sWhere);
                                pCursor = pTable.Search(pQFilter, false);
                                if (pCursor != null)
                                {
                                    pRow = pCursor.NextRow();
                                    if (pRow == null)
                                    {
                                        pRow = pTable.CreateRow();
                                        // Value parsed as a double and offset by the scaled range.
                                        lValue = Conversions.ToDouble(sValueLayerKey);
                                        lValue = nRID + lValue;
                                        pRow.set_Value(checked((int)iKeyFld), (object)(sTName));
                                        pRow.set_Value(checked((int)iUIDFld), (object)(lValue));
                                        pRow.Store();
                                        iReturn = checked(iReturn + 1);
                                    }
                                }
                            }
                        }
                        // The OTHERS row is only adjusted when it exists; none is created.
                        string sWhere1 = LayerKeyFld + "='OTHERS'";
                        pQFilter = new QueryFilterClass();
                        pQFilter.WhereClause = (sWhere1);
                        pCursor = pTable.Search(pQFilter, false);
                        if (pCursor != null)
                        {
                            pRow = pCursor.NextRow();
                            if (pRow != null)
                            {
                                // An empty id is set to the range base, and a present one is
                                // increased by it. Example: 100 with nRID 2 becomes 20000100.
                                if (Operators.ConditionalCompareObjectEqual(Operators.ConcatenateObject("", pRow.get_Value(checked((int)iUIDFld))), "", false))
                                {
                                    pRow.set_Value(checked((int)iUIDFld), (object)(nRID));
                                }
                                else
                                {
                                    checked
                                    {
                                        pRow.set_Value((int)iUIDFld, Operators.AddObject((object)(nRID), (object)(pRow.get_Value((int)iUIDFld))));
                                    }
                                }
                                pRow.Store();
                            }
                        }
                        // Saves and ends a session this method started; clearing wEdit stops the
                        // finally block from ending it a second time.
                        if (!vCond && wEdit != null)
                        {
                            wEdit.StopEditing(true);
                            wEdit = null;
                        }
                    }
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("UpdateUniqueIDTableSeed: " + exception.ToString());
                iReturn = -100;
                ProjectData.ClearProjectError();
            }
            finally
            {
                if (pCursor != null)
                {
                    Marshal.ReleaseComObject(pCursor);
                    pCursor = null;
                }
                // On the error path, a session this method started is still ended with changes
                // saved.
                if (wEdit != null)
                {
                    if (!vCond)
                    {
                        wEdit.StopEditing(true);
                    }
                }
                if (pQFilter != null)
                {
                    Marshal.ReleaseComObject(pQFilter);
                    pQFilter = null;
                }
                if (pRow != null)
                {
                    Marshal.ReleaseComObject(pRow);
                    pRow = null;
                }

            }
            // Count of rows inserted, or one of the negative codes.
            return iReturn;
        }

        /// <summary>
        /// Writes a message to pane 0 of the status bar, fetching it from the application and
        /// making it visible when needed; errors are ignored.
        /// </summary>
        public void SetMsg(string strMsg)
        {
            try
            {
                if ((pStatusBar == null) && (m_pApp != null))
                {
                    this.pStatusBar = m_pApp.StatusBar;
                }
                if (pStatusBar != null)
                {
                    if (!(pStatusBar.Visible))
                    {
                        pStatusBar.Visible = true;
                    }
                    pStatusBar.set_Message(0, strMsg);
                }
            }
            catch (Exception exception4)
            {
                Exception exception = exception4;
                ProjectData.SetProjectError(exception);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Reads the VECTOR or RASTER child, matched by name ignoring case, under the LocationType
        /// program parameter. Example: Vector 1 and Raster 0 with TargetType 1 gives 0.
        /// </summary>
        public int GetLocationType(string sConfig, int TargetType)
        {
            //'0:vector 1:raster
            //'0 - file based workspace(csv, shp, html, asc)
            //'1 - file geodatabase
            //'2 - access geodatabase
            int outValue = 0;
            try
            {
                int i;
                XmlNode xn;
                XmlNodeList xns;
                XmlNode vParamNode;
                int iEndIndex;
                // A missing LocationType node or non-numeric text throws, and the catch returns 1.
                vParamNode = this.GetProgramParamNode(sConfig, "LocationType", "", false);
                xns = vParamNode.ChildNodes;
                iEndIndex = xns.Count;
                for (i = 0; i <= iEndIndex - 1; i++)
                {
                    xn = xns.Item(i);
                    // Without a matching child the result stays 0.
                    if (TargetType == 0)
                    {
                        if (Operators.CompareString(Strings.UCase(xn.Name), "VECTOR", false) == 0)
                        {
                            outValue = Conversions.ToInteger(xn.InnerText);
                            break;
                        }
                    }
                    else if (Operators.CompareString(Strings.UCase(xn.Name), "RASTER", false) == 0)
                    {
                        outValue = Conversions.ToInteger(xn.InnerText);
                        break;
                    }
                }
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                outValue = 1;
                ApConfigBasic.write2Log("GetLocationType,-3710 " + exception.Message);
                ProjectData.ClearProjectError();
            }
            return outValue;
        }

        /// <summary>
        /// Returns the MapViews node of a configuration; an empty name means DefaultConfig, a name
        /// containing the root name is used as a full path, and errors give null.
        /// </summary>
        public XmlNode GetMapViewsNode(string sConfig)
        {
            XmlNode pNode;
            try
            {
                if (Operators.CompareString(sConfig, "", false) == 0)
                {
                    sConfig = ApConfigWork.K_DefaultNodeName;
                }
                string sPath;
                if (Strings.InStr(sConfig, ApConfigWork.K_RootNodeName, CompareMethod.Binary) > 0)
                {
                    sPath = sConfig + "/" + ApConfigWork.K_MapViews;
                }
                else
                {
                    sPath = ApConfigWork.K_RootNodeName + "/" + sConfig + "/" + ApConfigWork.K_MapViews;
                }
                XmlDocument pDoc = null;
                pNode = this.oXMLMgr.GetNodeByName(ref sPath, ref pDoc);
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                pNode = null;
                ProjectData.ClearProjectError();
            }
            return pNode;
        }

        /// <summary>
        /// Same path rules as GetMapViewsNode, returning the TemplateView node.
        /// </summary>
        public XmlNode GetTemplateViewNode(string sConfig)
        {
            XmlNode pNode;
            try
            {
                if (Operators.CompareString(sConfig, "", false) == 0)
                {
                    sConfig = ApConfigWork.K_DefaultNodeName;
                }
                string sPath;
                if (Strings.InStr(sConfig, ApConfigWork.K_RootNodeName, CompareMethod.Binary) > 0)
                {
                    sPath = sConfig + "/" + ApConfigWork.K_TemplateView;
                }
                else
                {
                    sPath = ApConfigWork.K_RootNodeName + "/" + sConfig + "/" + ApConfigWork.K_TemplateView;
                }
                XmlDocument pDoc = null;
                pNode = this.oXMLMgr.GetNodeByName(ref sPath, ref pDoc);
            }
            catch (Exception exception3)
            {
                Exception exception = exception3;
                ProjectData.SetProjectError(exception);
                pNode = null;
                ProjectData.ClearProjectError();
            }
            return pNode;
        }

        public bool LogFileOpened()
        {
            return ApConfigBasic.LogFileOpened;
        }

        public string LogFileName()
        {
            return ApConfigBasic.LogFileName;
        }

        /// <summary>
        /// Passes the same trailing 14 that ReadConfig uses.
        /// </summary>
        public bool OpenLogFile(string LogFileHD, string FilePath = "", bool bAddTime = false)
        {
            return ApConfigBasic.OpenLogFile(LogFileHD, FilePath, bAddTime, 14);
        }

        /// <summary>
        /// Maps the request flag to enabled or disabled extension state.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.esriExtensionState StateCheck(bool requestEnable)
        {
            if (requestEnable)
                return esriExtensionState.esriESEnabled;
            else
                return esriExtensionState.esriESDisabled;
        }

        /// <summary>
        /// Returns the map-level debug value when both names are given, the configuration-level
        /// value when only the configuration is given, and the global ProgDebugLevel when nothing
        /// is stored. A non-integer stored value gives 0.
        /// </summary>
        public int GetProgDebug(string sConfig= "", string MapName="")
        {
            int iVal = 0; 
            string _sValue = "";
            try
            {
                if((Operators.CompareString(sConfig, "", false) != 0) & (Operators.CompareString(MapName, "", false) != 0))
                {
                    _sValue = this.GetProgramParam(sConfig, this.sDebugNodeName, MapName);
                }
                else if (Operators.CompareString(sConfig, "", false) != 0)
                {
                    _sValue = this.GetProgramParam(sConfig, this.sDebugNodeName, "");
                }

                if (Operators.CompareString(_sValue, "", false) != 0)
                {
                    if (!int.TryParse(_sValue, out iVal))
                    {
                        iVal = 0;
                    }
                }
                else
                {
                    iVal = ApConfigBasic.ProgDebugLevel;
                }
            }
            catch (Exception exception4)
            {
                Exception exception = exception4;
                ProjectData.SetProjectError(exception);
                ProjectData.ClearProjectError();
            }
            return iVal;
        }

        /// <summary>
        /// Writes the debug level into an existing map-level or configuration-level debug node; the
        /// global ProgDebugLevel is not changed.
        /// </summary>
        public int SetProgDebug(int iDebug, string sConfig, string MapName="")
        {
            int outValue;
            XmlNode pNode = null;
            try
            {
                if ((Operators.CompareString(sConfig, "", false) != 0) & (Operators.CompareString(MapName, "", false) != 0))
                {
                    pNode = this.GetProgramParamNode(sConfig, this.sDebugNodeName, MapName, false);
                }
                else if (Operators.CompareString(sConfig, "", false) != 0)
                {
                    pNode = this.GetProgramParamNode(sConfig, this.sDebugNodeName, "", false);
                }
                if (pNode != null)
                {
                    // The integer's text becomes the node content, so no markup is added.
                    pNode.InnerXml = Conversions.ToString(iDebug);
                }
                // iDebug is returned even when no node was found.
                outValue = iDebug;
            }
            catch (Exception exception4)
            {
                Exception exception = exception4;
                ProjectData.SetProjectError(exception);
                ApConfigBasic.write2Log("ProgworkMgr.SetProgDebug: " + exception.Message);
                // An error returns the negated level. Example: 4 gives -4, while 0 still gives 0.
                outValue = checked(-1 * iDebug);
                ProjectData.ClearProjectError();
            }
            finally
            {
                pNode = null;
            }
            return outValue;
        }
	}
}
