' Keeps one XML configuration document for an ArcMap session and answers settings, layer and
' location lookups against it. ArcMap calls Startup with the application, then Load and Save to
' restore and store the document, either as a string inside the map's persisted data or as a
' sidecar .xml file next to the .mxd. The document has a FrameworkConfig root with one child per
' configuration: DefaultConfig, plus any added by LoadXml. Each configuration holds ProgParams,
' TemplateView and MapViews, and the Get/Set methods look at the map view's copy first, cloning
' the configuration-level node into the map view when it is missing. GetApLayersByCollection
' merges caller-supplied layers with these settings, verifies inputs and outputs against the map
' and workspaces, and shows an input form when asked to or when verification fails. Element names
' live in shared ApConfigWork fields that the constructor fills, so an instance must exist before
' any lookup.
Imports System.Xml
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst

Namespace ESRI.PRIREFEN.ApFramework
<ComClass("b8151f78-4bf6-4bb0-9fb6-4cc231308b52", "4714d248-595c-481b-b7c5-e890b21197b7", "03e084b9-4269-4f9a-99fe-8e900772da5d"), _
 ProgId("ESRI.PRIREFEN.ApFramework.ApProgworkMgr")> _
Partial Public Class ApProgworkMgr
    Implements ESRI.ArcGIS.esriSystem.IExtension
    Implements ESRI.ArcGIS.esriSystem.IPersistVariant
    ' The kinds of input window part 005 passes to FindApLayers (as its last argument, 1).
    Public Class FindApLayersForm
        ''' <summary>
        ''' Has a single member with value 1.
        ''' </summary>
        Public Enum ModelDockableWindowType
            ApModelDockableForm_1 = 1
        End Enum
    End Class


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. It adds the class to the ArcMap extension
    ''' component category, which is how ArcMap finds and loads it as an extension.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid},
        ' where guid is the class GUID that the ComClass attribute gives first.
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Counterpart of the registration above. It removes the category entry for the same CLSID
        ' key.
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' The order of the steps matters: the names are set up first, then the helpers are created,
    ''' then the instance registers itself, and the settings are read last.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Fills every ApConfigWork.K_ element name and DefaultConfigPath. All XPath strings built
        ' later in this class depend on these values, so this call must come first.
        Call Me.iniConstants()
        Me.oXMLMgr = New ApXmlMgr
        Me.pUtils = New ESRI.PRIREFEN.ApFramework.ApUtilsGen
        ' Takes the support helper from the general helper, so both refer to the same ApUtilsSup
        ' object unless pUtilsSup is later replaced.
        Me.pUtilsSup = Me.pUtils.pUtilsSup
        ' Publishes this instance through the shared ApConfigWork.pApProgMgr so other code can
        ' reach the manager. A later instance overwrites the reference.
        ApConfigWork.pApProgMgr = Me

        ' Reads the save mode, debug level, log file and unique-ID table and field names from the
        ' host's application settings. This happens before ArcMap calls Startup or Load.
        Call Me.ReadConfig()
    End Sub

    ''' <summary>
    ''' The configuration document itself. Load, AddDefaultNodes, AddAppXML2MXD and the XMLInMXD
    ''' setter all reset XMLMgr.XMLDoc to this object so that both refer to the same document.
    ''' </summary>
    Private m_XMLinMxd As System.Xml.XmlDocument
    ''' <summary>
    ''' Set through the pApp property. It drives the cached document, focus map and status bar
    ''' below.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Cached focus map. It is refreshed on document open and on active-view changes, and is lazily
    ''' filled by pMap.
    ''' </summary>
    Private m_pMap As ESRI.ArcGIS.Carto.IMap
    Private pStatusBar As IStatusBar
    ''' <summary>
    ''' Name of the configuration currently in use, for example HydroConfig. LoadXml, AddAppXML2MXD
    ''' and GetApLayersByCollection set it. GetSchemaWorkspace, CreateUniqueIdTables and
    ''' UpdateUniqueIDTableSeed use it as their default.
    ''' </summary>
    Private strConfigNodeName As String
    Private oXMLMgr As ApXmlMgr
    ''' <summary>
    ''' True stores the XML in the map's persisted stream; False uses a sidecar .xml file. It is
    ''' read once in ReadConfig, so Load and Save agree only while the setting does not change
    ''' between sessions.
    ''' </summary>
    Private bSaveXMLInMap As Boolean = True
    ''' <summary>
    ''' Shared working string that several methods assign and read, so a value set in one call can
    ''' still be there in the next.
    ''' </summary>
    Private s As String = ""
    Private Sub ReadConfig()
        ' Start tick count. Methods that record t this way pass it to write2Log in their Finally
        ' block when debug bit 1 is set, so each log entry is tied to the method's start time.
        Dim t As Int64 = System.DateTime.Now.Ticks
        Try
            Try
                ' ConfigurationManager.AppSettings reads the configuration file of the host
                ' executable, not of this DLL, so these keys belong in the host application's
                ' config file.
                s = ConfigurationManager.AppSettings("ESRI.PRIREFEN.SaveXMLInMap")
            Catch ex As System.Exception
                s = "True"
            End Try
            ' TryParse fails on a missing (Nothing) or malformed value, and the stored mode then
            ' falls back to True. For example "false" gives False, while "no" or a missing key
            ' gives True.
            If Boolean.TryParse(s, bSaveXMLInMap) = False Then
                bSaveXMLInMap = True
            End If

            Try
                s = ConfigurationManager.AppSettings("ESRI.PRIREFEN.DebugLevel")
            Catch ex As System.Exception
                s = "0"
            End Try

            ' The level is used as bit flags throughout: bit 1 writes method-end timing entries,
            ' bit 2 writes start and progress messages, and bit 4 writes detailed dumps. For
            ' example, 5 turns on timing and detail but not progress messages.
            If Integer.TryParse(s, ApConfigBasic.ProgDebugLevel) = False Then
                ApConfigBasic.ProgDebugLevel = 0
            End If

            'Start the log file
            If ApConfigBasic.ProgDebugLevel > 0 Then
                Dim di As IO.DirectoryInfo
                Dim path As String
                Try
                    s = ConfigurationManager.AppSettings("ESRI.PRIREFEN.LogFilePath")
                    ' A missing key yields Nothing rather than an exception, so the temp folder is
                    ' used.
                    If s Is Nothing Then
                        s = ApConfigBasic.GetTempFolder()
                    End If
                Catch ex As System.Exception
                    s = ApConfigBasic.GetTempFolder()
                End Try
                Try
                    di = New System.IO.DirectoryInfo(s)
                    ' Creates the folder when it does not exist, then re-reads DirectoryInfo
                    ' because Exists on the old instance keeps its cached answer.
                    If di.Exists = False Then
                        di.Create()
                        di = New System.IO.DirectoryInfo(s)
                    End If
                    ' If the folder still cannot be created, the log goes to the user's My
                    ' Documents folder.
                    If di.Exists = False Then
                        di = New System.IO.DirectoryInfo(ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments))
                    End If

                    Try
                        s = ConfigurationManager.AppSettings("ESRI.PRIREFEN.LogFileName")
                        ' VB's = treats Nothing as equal to "", so a missing key also gives the
                        ' base name AP.
                        If s = "" Then s = "AP"
                    Catch ex As System.Exception
                        s = "AP"
                    End Try
                    path = s
                    ' For example, a configured name of Session.log is passed with a third
                    ' argument of False. A plain name such as AP uses OpenLogFile's own default
                    ' for that argument.
                    If path.ToUpper.EndsWith(".LOG") Then
                        ApConfigBasic.OpenLogFile(path, di.FullName, False)
                    Else
                        ApConfigBasic.OpenLogFile(path, di.FullName)
                    End If
                Catch ex As System.Exception
                    ' Any failure while resolving the folder or name falls back to a log called AP
                    ' in My Documents.
                    ApConfigBasic.OpenLogFile("AP", ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments))
                End Try
            End If

            ' If reading any setting throws, the rest of this block is skipped, but the Finally
            ' below still gives every name a value.
            Try
                ApConfigWork.C_HYDROIDTABLENAME = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UNIQUEIDTABLE")
                ApConfigWork.C_LAYERKEYTABLENAME = ConfigurationManager.AppSettings("ESRI.PRIREFEN.LAYERKEYTABLE")
                ApConfigWork.C_UNIQUEIDFIELD = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UNIQUEIDFIELD")
                ApConfigWork.C_LAYERNAMEFIELD = ConfigurationManager.AppSettings("ESRI.PRIREFEN.LAYERNAMEFIELD")
                ApConfigWork.C_LAYERKEYFIELD = ConfigurationManager.AppSettings("ESRI.PRIREFEN.LAYERKEYFIELD")
                ApConfigWork.C_IDNAMEFIELD = ConfigurationManager.AppSettings("ESRI.PRIREFEN.IDNAMEFIELD")
                ApConfigWork.C_IDFLDNAME = ConfigurationManager.AppSettings("ESRI.PRIREFEN.IDFLDNAME")
                ApConfigWork.C_UIDRECS = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UIDRECS")

            Catch ex As System.Exception
            Finally
                ' VB's = treats Nothing like "", so missing keys get the defaults APUNIQUEID,
                ' LAYERKEYTABLE, LASTID, LAYERNAME, LAYERKEY, IDNAME and IDFLDNAME. C_UIDRECS gets
                ' no default here.
                ApConfigWork.C_HYDROIDTABLENAME = IIf(ApConfigWork.C_HYDROIDTABLENAME = "", "APUNIQUEID", ApConfigWork.C_HYDROIDTABLENAME)
                ApConfigWork.C_LAYERKEYTABLENAME = IIf(ApConfigWork.C_LAYERKEYTABLENAME = "", "LAYERKEYTABLE", ApConfigWork.C_LAYERKEYTABLENAME)
                ApConfigWork.C_UNIQUEIDFIELD = IIf(ApConfigWork.C_UNIQUEIDFIELD = "", "LASTID", ApConfigWork.C_UNIQUEIDFIELD)
                ApConfigWork.C_LAYERNAMEFIELD = IIf(ApConfigWork.C_LAYERNAMEFIELD = "", "LAYERNAME", ApConfigWork.C_LAYERNAMEFIELD)
                ApConfigWork.C_LAYERKEYFIELD = IIf(ApConfigWork.C_LAYERKEYFIELD = "", "LAYERKEY", ApConfigWork.C_LAYERKEYFIELD)
                ApConfigWork.C_IDNAMEFIELD = IIf(ApConfigWork.C_IDNAMEFIELD = "", "IDNAME", ApConfigWork.C_IDNAMEFIELD)
                ApConfigWork.C_IDFLDNAME = IIf(ApConfigWork.C_IDFLDNAME = "", "IDFLDNAME", ApConfigWork.C_IDFLDNAME)
            End Try
        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetConfig,-181 " & ex.Message, False, t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ' StackFrame().GetMethod().Name gives "ReadConfig", so the timing entry names this
                ' method.
                ApConfigBasic.write2Log(New StackFrame().GetMethod().Name, False, t)
            End If
        End Try
    End Sub


#Region "IExtension Members"

    ''' <summary>
    ''' ArcMap identifies the extension by this name, which is the type name ApProgworkMgr.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            Return Me.GetType.Name
        End Get

    End Property

    ''' <summary>
    ''' Drops every cached ArcObjects reference after detaching document events. Detaching comes
    ''' first because it still needs the document references that are cleared next.
    ''' </summary>
    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
        'must release all ArcObjects
        RemoveDocumentEvents()
        m_pApp = Nothing
        m_pMxDoc = Nothing
        m_pMap = Nothing
        pStatusBar = Nothing

        ' Dropping the document means a later Load starts from whatever the stream or sidecar file
        ' holds.
        m_XMLinMxd = Nothing
    End Sub

    ''' <summary>
    ''' ArcMap passes the IApplication as initializationData.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        ' The pApp setter caches the document, focus map and status bar and sets m_pDocEvents. It
        ' has to run before the wiring call that uses m_pDocEvents.
        Me.pApp = CType(initializationData, IApplication)
        Me.WireDocumentEvents(m_pDocEvents)
    End Sub

#End Region

#Region "IPersistVariant Members"

    ''' <summary>
    ''' Returns a UID whose value is the same string as the ProgId attribute, so persisted data in
    ''' the map names this class.
    ''' </summary>
    Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.esriSystem.IPersistVariant.ID
        Get
            Dim pID As New UID
            pID.Value = "ESRI.PRIREFEN.ApFramework.ApProgworkMgr"
            Return pID
        End Get
    End Property

    ''' <summary>
    ''' Restores the configuration when ArcMap opens a map. It ends with a document whose root is
    ''' FrameworkConfig and which holds a DefaultConfig, either taken from storage or built fresh.
    ''' </summary>
    Public Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Load
        Dim root1 As Xml.XmlNode
        Dim sXML As String
        Dim bContinue As Boolean
        Try
            ' Records the shared MXD folder first. VerifyTargetLocation later checks it for an
            ' unsaved session, and it is used to place default workspaces.
            ApConfigWork.MXDPath = Me.pUtils.GetMxdPath(Me.pApp)
            If Me.bSaveXMLInMap Then
                ' Reads the single string item that Save writes as the document's OuterXml. An
                ' empty or Nothing string leaves no document, and the defaults are built below.
                sXML = Stream.Read
                If sXML IsNot Nothing Then
                    If sXML.Length > 0 Then
                        Me.m_XMLinMxd = New System.Xml.XmlDocument
                        Me.m_XMLinMxd.LoadXml(sXML)
                    End If
                End If

            Else
                Dim sXMLFileName As String
                sXMLFileName = Me.pUtils.GetMxdFullName(Me.pApp)
                ' For example, C:\Maps\Flood.MXD becomes c:\maps\flood.xml. The whole path is
                ' lowercased before the extension is swapped, which is the same rule Save uses.
                sXMLFileName = sXMLFileName.ToLower.Replace(".mxd", ".xml")
                If New IO.FileInfo(sXMLFileName).Exists Then
                    Me.m_XMLinMxd = New System.Xml.XmlDocument
                    Me.m_XMLinMxd.Load(sXMLFileName)
                End If
            End If

            If Me.m_XMLinMxd IsNot Nothing Then
                ' The // prefix finds the first FrameworkConfig element anywhere in the document,
                ' not only at the root.
                root1 = Me.m_XMLinMxd.SelectSingleNode("//" & Me.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName))
                ' The document needs converting when FrameworkConfig is absent or is not the
                ' document element, for example a stored document whose root is a single
                ' configuration such as HydroConfig.
                If root1 Is Nothing OrElse Me.m_XMLinMxd.DocumentElement.Name <> Me.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName) Then
                    'need to convert the XML to include the ApFramework node.
                    Dim newXML As XmlDocument
                    Dim root2 As XmlNode

                    Try
                        ' Keeps a copy of the old content before the field is cleared.
                        newXML = DirectCast(Me.m_XMLinMxd.Clone, XmlDocument)
                        Me.m_XMLinMxd = Nothing
                        ' With the field cleared, AddDefaultNodes builds a new document with a
                        ' FrameworkConfig root and a DefaultConfig tree.
                        Me.AddDefaultNodes()
                        ' "*" selects the old document's root element.
                        root2 = newXML.SelectSingleNode("*")
                        ' The old root is imported under the new FrameworkConfig only when no
                        ' child of the same name exists. AddAppXML2MXD also sets strConfigNodeName
                        ' from it and points XMLMgr at the new document.
                        If (Me.GetConfigNode(Me.m_XMLinMxd, root2) Is Nothing) Then
                            Me.AddAppXML2MXD(root2)
                        End If
                        ' The conversion already built the defaults, so the fallback below must
                        ' not run again.
                        bContinue = True
                    Catch ex As System.Exception
                        bContinue = False
                    End Try
                Else
                    If root1.HasChildNodes Then
                        ' A FrameworkConfig root without DefaultConfig is handled by the fallback
                        ' below, which adds DefaultConfig under the existing root.
                        If Me.oXMLMgr.GetChildNodeByName(root1, ApConfigWork.K_DefaultNodeName) Is Nothing Then
                            bContinue = False
                        Else
                            bContinue = True
                            ' A well-formed stored document is used as it is.
                            Me.oXMLMgr.XMLDoc = Me.m_XMLinMxd
                        End If
                    Else
                        bContinue = False
                    End If
                End If
            Else
                bContinue = False
            End If


            ' Reached when nothing was stored, the root was empty, the root lacked DefaultConfig,
            ' or the conversion threw.
            If Not bContinue Then
                Call Me.AddDefaultNodes()
            End If

            ' Records the open log file under DefaultConfig/ProgParams/LogFile. The last argument
            ' lets the node be created when it is missing.
            If Me.LogFileOpened Then Me.SetProgramParam(ApConfigWork.K_DefaultNodeName, "LogFile", Me.LogFileName(), "", True)
        Catch ex As Exception
            ' Errors are only logged, so ArcMap keeps opening the map even when the configuration
            ' could not be restored.
            ApConfigBasic.write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Called by ArcMap when the map is saved. Nothing is written when there is no document.
    ''' </summary>
    Public Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Save
        If Me.oXMLMgr.XMLDoc IsNot Nothing Then
            If Me.bSaveXMLInMap Then
                ' Writes the whole document as one string. Load reads it back with a single
                ' Stream.Read.
                Stream.Write(Me.oXMLMgr.XMLDoc.OuterXml)
            Else
                Try
                    Dim sXMLFileName As String
                    sXMLFileName = Me.pUtils.GetMxdFullName(Me.pApp)
                    ' Derives the sidecar name exactly as Load does, for example C:\Maps\Flood.mxd
                    ' becomes c:\maps\flood.xml.
                    sXMLFileName = sXMLFileName.ToLower.Replace(".mxd", ".xml")
                    Me.oXMLMgr.XMLDoc.Save(sXMLFileName)
                Catch ex As System.Exception
                    ' A failed file write is only logged, and the map save itself goes on.
                    ApConfigBasic.write2Log("Saving to XML,-292" & ex.Message)
                End Try
                ' Bit 2 logs the saved length as a quick size check.
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    ApConfigBasic.write2Log("XML Saved. XMLLength=" & Me.oXMLMgr.XMLDoc.OuterXml.Length)
                End If
            End If
        End If
    End Sub


#End Region

#Region "Public methods"
    Private m_pUtils As ApUtilsGen
    Public Property pUtils() As ApUtilsGen
        Get

            Return Me.m_pUtils
        End Get
        Set(ByVal value As ApUtilsGen)
            m_pUtils = value
        End Set
    End Property


    Private m_pUtilsSup As ApUtilsSup
    ''' <summary>
    ''' Lazily falls back to the support helper owned by pUtils when none was set.
    ''' </summary>
    Public Property pUtilsSup() As ApUtilsSup
        Get
            If Me.m_pUtilsSup Is Nothing Then
                Me.m_pUtilsSup = Me.pUtils.pUtilsSup
            End If
            Return Me.m_pUtilsSup
        End Get
        Set(ByVal value As ApUtilsSup)
            Me.m_pUtilsSup = value
        End Set
    End Property


    ''' <summary>
    ''' Setting the document also points XMLMgr at it, so the lookups below work on the new content.
    ''' </summary>
    Public Property XMLInMXD() As System.Xml.XmlDocument
        Get
            Return Me.m_XMLinMxd
        End Get
        Set(ByVal Value As System.Xml.XmlDocument)
            Try
                Me.m_XMLinMxd = Value
                Me.oXMLMgr.XMLDoc = Me.m_XMLinMxd
            Catch ex As System.Exception
                ApConfigBasic.write2Log("XMLInMXD,-330, " & ex.Message)
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Setting the application refreshes every cached object that depends on it.
    ''' </summary>
    Public Property pApp() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            ' TypeOf rejects Nothing and any object that is not an IApplication, keeping the
            ' previous application.
            If TypeOf value Is ESRI.ArcGIS.Framework.IApplication Then
                Me.m_pApp = value
            End If
            If Not Me.m_pApp Is Nothing Then
                ' Caches the document, its focus map and the status bar for later lookups.
                Me.m_pMxDoc = CType(Me.m_pApp.Document, IMxDocument)
                Me.m_pMap = Me.m_pMxDoc.FocusMap
                Me.pStatusBar = Me.m_pApp.StatusBar
                If Me.pUtils IsNot Nothing Then
                    ' Shares the status bar with the helper so both write messages to the same
                    ' bar.
                    Me.pUtils.pStatusBar = Me.pStatusBar
                End If
                ' The MxDocument is also the event source that Startup wires.
                Me.m_pDocEvents = Me.m_pMxDoc
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                    ApConfigBasic.write2Log("m_pDocEvents is nothing=" & (m_pDocEvents Is Nothing))
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' After a document opens, the cached map follows the new focus map.
    ''' </summary>
    Private Sub m_pDocEvents_DocOpened()
        Me.m_pMap = Me.m_pMxDoc.FocusMap
    End Sub

    Private Sub m_pDocEvents_DocNew()
        Dim x As Xml.XmlDocument
        If Me.XMLMgr Is Nothing Then
        Else

            x = Me.XMLMgr.XMLDoc
            If x Is Nothing Then
            Else
            End If
        End If

    End Sub

    ''' <summary>
    ''' When the user switches data frames, the cached map follows the focus map. Bit 4 logs the old
    ''' and new map names.
    ''' </summary>
    Private Sub m_pDocEvents_ActiveViewChanged()
        Try
            ' Does nothing until a document is cached by the pApp setter.
            If Me.pMxDoc Is Nothing Then
            Else
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                    If Me.m_pMap Is Nothing Then
                    Else
                        ApConfigBasic.write2Log("ViewChanged: " & Me.m_pMap.Name & "->" & Me.pMxDoc.FocusMap.Name)
                    End If
                End If
                Me.m_pMap = Me.pMxDoc.FocusMap
            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log("ViewChanged,-386" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lazily takes the focus map when none is cached. This needs m_pMxDoc, which is set by the
    ''' pApp setter during Startup.
    ''' </summary>
    Public Property pMap() As ESRI.ArcGIS.Carto.IMap
        Get
            If Me.m_pMap Is Nothing Then
                Me.m_pMap = Me.m_pMxDoc.FocusMap
            End If
            Return Me.m_pMap
        End Get
        Set(ByVal Value As ESRI.ArcGIS.Carto.IMap)

            Me.m_pMap = Value
        End Set
    End Property
    Public Property XMLMgr() As ApXmlMgr
        Get
            Return oXMLMgr
        End Get
        Set(ByVal value As ApXmlMgr)
            oXMLMgr = value
        End Set
    End Property
    Public Property ConfigNodeName() As String
        Get
            Return Me.strConfigNodeName
        End Get
        Set(ByVal value As String)
            Me.strConfigNodeName = value
        End Set
    End Property


#End Region

#Region "Application settings"

    Public Function initApp() As Boolean
        Return True

    End Function
    ''' <summary>
    ''' Returns the folder of this DLL, not of the host executable, because GetExecutingAssembly is
    ''' the assembly that contains this code.
    ''' </summary>
    Public Function ExePath() As String
        Dim assemblyFile As IO.FileInfo
        assemblyFile = New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Return assemblyFile.DirectoryName
    End Function

    ''' <summary>
    ''' Maps a key enum value to the fixed XML element or attribute name it stands for, for example
    ''' E_RootNodeName to FrameworkConfig. Values not listed return "". iniConstants copies most of
    ''' these names into ApConfigWork.
    ''' </summary>
    Public Function GetResString(ByVal lngIndex As ApConfigWork.ApKeyConstants) As String
        Dim sTemp As String
        Try
            sTemp = ""
            Select Case lngIndex
                Case ApConfigWork.ApKeyConstants.E_Title
                    sTemp = "Title"
                Case ApConfigWork.ApKeyConstants.E_HelpTopic
                    sTemp = "HelpTopic"
                Case ApConfigWork.ApKeyConstants.E_MapName
                    sTemp = "MapName"
                Case ApConfigWork.ApKeyConstants.E_DefaultLocation

                    sTemp = "DefaultLocation"
                Case ApConfigWork.ApKeyConstants.E_Verify

                    sTemp = "iVerify"

                Case ApConfigWork.ApKeyConstants.E_VectorLocation

                    sTemp = "VectorLocation"
                Case ApConfigWork.ApKeyConstants.E_RasterLocation

                    sTemp = "RasterLocation"

                ' FrameworkConfig is the root element every document is given. Load compares
                ' against it to decide whether a stored document needs converting.
                Case ApConfigWork.ApKeyConstants.E_RootNodeName

                    sTemp = "FrameworkConfig"
                Case ApConfigWork.ApKeyConstants.E_TemplateView

                    sTemp = "TemplateView"
                Case ApConfigWork.ApKeyConstants.E_ProgParams
                    sTemp = "ProgParams"
                Case ApConfigWork.ApKeyConstants.E_MapViews

                    sTemp = "MapViews"
                Case ApConfigWork.ApKeyConstants.E_LayersNode

                    sTemp = "ApLayers"
                Case ApConfigWork.ApKeyConstants.E_LayerNode

                    sTemp = "ApLayer"
                Case ApConfigWork.ApKeyConstants.E_Fields
                    sTemp = "ApFields"
                Case ApConfigWork.ApKeyConstants.E_Field

                    sTemp = "ApField"

                Case ApConfigWork.ApKeyConstants.E_TargetLocation

                    sTemp = "TargetLocation"
                Case ApConfigWork.ApKeyConstants.E_TargetDataset

                    sTemp = "TargetDataset"

                Case ApConfigWork.ApKeyConstants.E_TagName

                    sTemp = "TagName"
                Case ApConfigWork.ApKeyConstants.E_Name

                    sTemp = "Name"

                Case ApConfigWork.ApKeyConstants.E_Alias

                    sTemp = "AliasName"

                Case ApConfigWork.ApKeyConstants.E_Desc

                    sTemp = "Desc"

                Case ApConfigWork.ApKeyConstants.E_LayerType

                    sTemp = "LayerType"

                Case ApConfigWork.ApKeyConstants.E_FeatureType

                    sTemp = "FeatureType"

                Case ApConfigWork.ApKeyConstants.E_ShapeType

                    sTemp = "ShapeType"

                Case ApConfigWork.ApKeyConstants.E_CanCreate

                    sTemp = "CanCreate"

                Case ApConfigWork.ApKeyConstants.E_Type

                    sTemp = "Type"

                Case ApConfigWork.ApKeyConstants.E_FieldWidth

                    sTemp = "FieldWidth"

                Case ApConfigWork.ApKeyConstants.E_Decimals

                    sTemp = "Decimals"

                Case ApConfigWork.ApKeyConstants.E_AllowNull
                    sTemp = "AllowNull"
                Case ApConfigWork.ApKeyConstants.E_Null

                    sTemp = "Null"

                Case ApConfigWork.ApKeyConstants.E_ConfigNodeName

                    sTemp = "ConfigNodeName"

                Case ApConfigWork.ApKeyConstants.E_DefaultNodeName

                    ' DefaultConfig is the configuration that AddDefaultNodes always builds. Most
                    ' lookups fall back to it when given an empty configuration name.
                    sTemp = "DefaultConfig"
                Case ApConfigWork.ApKeyConstants.E_ApFunctions

                    sTemp = "ApFunctions"
                Case ApConfigWork.ApKeyConstants.E_ApFunction
                    sTemp = "ApFunction"

                Case ApConfigWork.ApKeyConstants.E_HelpFileName

                    sTemp = "HelpFileName"
                Case ApConfigWork.ApKeyConstants.E_SchemaDatabaseLocation

                    sTemp = "SchemaDatabaseLocation"
                Case ApConfigWork.ApKeyConstants.E_DllPath
                    sTemp = "DllPath"
                Case ApConfigWork.ApKeyConstants.E_DomainName
                    sTemp = "DomainName"
                Case ApConfigWork.ApKeyConstants.E_SubtypeName
                    sTemp = "SubtypeName"
                Case ApConfigWork.ApKeyConstants.E_HasZ
                    sTemp = "HasZ"
                Case ApConfigWork.ApKeyConstants.E_HasM
                    sTemp = "HasM"
                Case ApConfigWork.ApKeyConstants.E_LayerKeys
                    sTemp = "LayerKeys"
                Case ApConfigWork.ApKeyConstants.E_LayerKey
                    sTemp = "LayerKey"
                Case ApConfigWork.ApKeyConstants.E_Value
                    sTemp = "Value"
                Case ApConfigWork.ApKeyConstants.E_UserForm
                    sTemp = "UserForm"
                Case ApConfigWork.ApKeyConstants.E_UserFormdParams
                    sTemp = "UserFormdParams"

                Case ApConfigWork.ApKeyConstants.E_FORMICON
                    sTemp = "FormIcon"

                Case ApConfigWork.ApKeyConstants.E_FORMBGCOLOR
                    sTemp = "FormBGColor"

                Case ApConfigWork.ApKeyConstants.E_ADDITONALPARAMS
                    sTemp = "AdditionalParams"
                Case ApConfigWork.ApKeyConstants.E_Required
                    sTemp = "Required"
                Case ApConfigWork.ApKeyConstants.E_ForInput
                    sTemp = "ForInput"
                Case ApConfigWork.ApErrors.E_GeneralFailure
                    sTemp = "GeneralFailure"
                Case ApConfigWork.ApErrors.E_IncorrectArguments
                    sTemp = "IncorrectArguments"
                Case ApConfigWork.ApErrors.E_IncorrectFieldDefinition
                    sTemp = "IncorrectFieldDefinition"
                Case ApConfigWork.ApErrors.E_OperationCancelled
                    sTemp = "OperationCancelled"
                Case ApConfigWork.ApErrors.E_OtherInputFormError
                    sTemp = "OtherErrorsOnTheInputForm"

                Case ApConfigWork.ApKeyConstants.E_Char2Pixel
                    sTemp = "Char2Pixel"
                Case ApConfigWork.ApKeyConstants.E_Gap
                    sTemp = "GAP"
                Case ApConfigWork.ApKeyConstants.E_MinInputWidth
                    sTemp = "MinInputWidth"
                Case ApConfigWork.ApKeyConstants.E_MinLabelWidth
                    sTemp = "MinLabelWidth"
                Case ApConfigWork.ApKeyConstants.E_nCols
                    sTemp = "nCols"
                Case ApConfigWork.ApKeyConstants.E_UseDesc
                    sTemp = "USEDESC"
                Case ApConfigWork.ApKeyConstants.E_UniqueIdTable
                    ' Resolved at call time, so it returns the table name ReadConfig loaded,
                    ' APUNIQUEID by default.
                    sTemp = ApConfigWork.C_HYDROIDTABLENAME
                Case ApConfigWork.ApKeyConstants.E_LayerKeyTable
                    sTemp = ApConfigWork.C_LAYERKEYTABLENAME
                Case ApConfigWork.ApKeyConstants.E_Version
                    ' Three lines: the type's full name, the assembly file location, and a fixed
                    ' build note.
                    sTemp = Me.GetType.FullName & vbCrLf & System.Reflection.Assembly.GetExecutingAssembly.Location & vbCrLf & "Compiled at 7/7/2011 3:39:05 PM"
            End Select

        Catch ex As System.Exception
            ' The message includes the numeric value of the key that was asked for.
            sTemp = "Index " & CInt(lngIndex) & " does not exist."
        End Try
        Return sTemp
    End Function
    ''' <summary>
    ''' Copies the names from GetResString into the shared ApConfigWork fields that the XPath
    ''' builders use.
    ''' </summary>
    Private Sub iniConstants()
        ' With Resume Next, a failing assignment is skipped and the rest still run.
        On Error Resume Next

        ApConfigWork.K_Title = Me.GetResString(ApConfigWork.ApKeyConstants.E_Title)
        ApConfigWork.K_HelpTopic = Me.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic)
        ApConfigWork.K_MapName = Me.GetResString(ApConfigWork.ApKeyConstants.E_MapName)
        ApConfigWork.K_DefaultLocation = Me.GetResString(ApConfigWork.ApKeyConstants.E_DefaultLocation)
        ApConfigWork.K_Verify = Me.GetResString(ApConfigWork.ApKeyConstants.E_Verify)

        ApConfigWork.K_VectorLocation = Me.GetResString(ApConfigWork.ApKeyConstants.E_VectorLocation)
        ApConfigWork.K_RasterLocation = Me.GetResString(ApConfigWork.ApKeyConstants.E_RasterLocation)
        ApConfigWork.K_SchemaDatabaseLocation = Me.GetResString(ApConfigWork.ApKeyConstants.E_SchemaDatabaseLocation)
        ApConfigWork.K_DllPath = Me.GetResString(ApConfigWork.ApKeyConstants.E_DllPath)

        ApConfigWork.K_RootNodeName = Me.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)
        ApConfigWork.K_TemplateView = Me.GetResString(ApConfigWork.ApKeyConstants.E_TemplateView)
        ApConfigWork.K_ProgParams = Me.GetResString(ApConfigWork.ApKeyConstants.E_ProgParams)

        ApConfigWork.K_MapViews = Me.GetResString(ApConfigWork.ApKeyConstants.E_MapViews)
        ApConfigWork.K_LayersNode = Me.GetResString(ApConfigWork.ApKeyConstants.E_LayersNode)
        ApConfigWork.K_LayerNode = Me.GetResString(ApConfigWork.ApKeyConstants.E_LayerNode)
        ApConfigWork.K_Fields = Me.GetResString(ApConfigWork.ApKeyConstants.E_Fields)
        ApConfigWork.K_Field = Me.GetResString(ApConfigWork.ApKeyConstants.E_Field)

        ApConfigWork.K_TargetLocation = Me.GetResString(ApConfigWork.ApKeyConstants.E_TargetLocation)
        ApConfigWork.K_TargetDataset = Me.GetResString(ApConfigWork.ApKeyConstants.E_TargetDataset)

        ApConfigWork.K_TagName = Me.GetResString(ApConfigWork.ApKeyConstants.E_TagName)
        ApConfigWork.K_Name = Me.GetResString(ApConfigWork.ApKeyConstants.E_Name)
        ApConfigWork.K_Alias = Me.GetResString(ApConfigWork.ApKeyConstants.E_Alias)
        ApConfigWork.K_Desc = Me.GetResString(ApConfigWork.ApKeyConstants.E_Desc)
        ApConfigWork.K_LayerType = Me.GetResString(ApConfigWork.ApKeyConstants.E_LayerType)

        ApConfigWork.K_FeatureType = Me.GetResString(ApConfigWork.ApKeyConstants.E_FeatureType)
        ApConfigWork.K_ShapeType = Me.GetResString(ApConfigWork.ApKeyConstants.E_ShapeType)
        ApConfigWork.K_CanCreate = Me.GetResString(ApConfigWork.ApKeyConstants.E_CanCreate)
        ApConfigWork.K_Type = Me.GetResString(ApConfigWork.ApKeyConstants.E_Type)
        ApConfigWork.K_FieldWidth = Me.GetResString(ApConfigWork.ApKeyConstants.E_FieldWidth)

        ApConfigWork.K_Decimals = Me.GetResString(ApConfigWork.ApKeyConstants.E_Decimals)
        ApConfigWork.K_AllowNull = Me.GetResString(ApConfigWork.ApKeyConstants.E_AllowNull)
        ApConfigWork.K_Null = Me.GetResString(ApConfigWork.ApKeyConstants.E_Null)
        ApConfigWork.K_DomainName = Me.GetResString(ApConfigWork.ApKeyConstants.E_DomainName)
        ApConfigWork.K_SubtypeName = Me.GetResString(ApConfigWork.ApKeyConstants.E_SubtypeName)

        ApConfigWork.K_ConfigNodeName = Me.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName)
        ApConfigWork.K_DefaultNodeName = Me.GetResString(ApConfigWork.ApKeyConstants.E_DefaultNodeName)

        ApConfigWork.K_ApFunctions = Me.GetResString(ApConfigWork.ApKeyConstants.E_ApFunctions)
        ApConfigWork.K_ApFunction = Me.GetResString(ApConfigWork.ApKeyConstants.E_ApFunction)

        ApConfigWork.K_HelpFileName = Me.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName)
        ApConfigWork.K_HasZ = Me.GetResString(ApConfigWork.ApKeyConstants.E_HasZ)
        ApConfigWork.K_HasM = Me.GetResString(ApConfigWork.ApKeyConstants.E_HasM)
        ApConfigWork.K_LayerKeys = Me.GetResString(ApConfigWork.ApKeyConstants.E_LayerKeys)
        ApConfigWork.K_LayerKey = Me.GetResString(ApConfigWork.ApKeyConstants.E_LayerKey)
        ApConfigWork.K_Value = Me.GetResString(ApConfigWork.ApKeyConstants.E_Value)
        ApConfigWork.K_UserForm = Me.GetResString(ApConfigWork.ApKeyConstants.E_UserForm)
        ApConfigWork.K_UserFormdParams = Me.GetResString(ApConfigWork.ApKeyConstants.E_UserFormdParams)
        ApConfigWork.K_AdditionalParams = Me.GetResString(ApConfigWork.ApKeyConstants.E_ADDITONALPARAMS)
        ApConfigWork.K_Required = Me.GetResString(ApConfigWork.ApKeyConstants.E_Required)
        ApConfigWork.K_ForInput = Me.GetResString(ApConfigWork.ApKeyConstants.E_ForInput)

        ' Gives FrameworkConfig/DefaultConfig/ProgParams/. The schema location methods append a
        ' parameter name to it as their last fallback.
        Me.DefaultConfigPath = ApConfigWork.K_RootNodeName & "/" & ApConfigWork.K_DefaultNodeName & "/" & ApConfigWork.K_ProgParams & "/"
    End Sub

    ''' <summary>
    ''' Builds the default configuration tree: FrameworkConfig, then DefaultConfig holding
    ''' TemplateView/ApLayers, and ProgParams holding the location, DllPath, help, debug and
    ''' load-time nodes. It returns True on success and False after logging a failure. Callers first
    ''' check that DefaultConfig is absent.
    ''' </summary>
    Private Function AddDefaultNodes() As Boolean
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pNode1 As XmlNode
        Dim pNode2 As XmlNode
        Dim pNode3 As XmlNode
        Dim pCol As ApXMLCtrl.dCollection
        Try
            ' Starts a new document when none is loaded, for example when Load found nothing
            ' stored.
            If Me.m_XMLinMxd Is Nothing Then
                Me.m_XMLinMxd = New System.Xml.XmlDocument
            End If
            ' An XmlDocument holds one document element: a loaded document keeps its root, and the
            ' defaults go under it.
            Dim pRootNode As Xml.XmlNode = If(Me.m_XMLinMxd.DocumentElement, Me.AddRootNode(Me.m_XMLinMxd, ApConfigWork.K_RootNodeName))

            'Add the ApConfig node
            pNode1 = Me.oXMLMgr.CreateNode(ApConfigWork.K_DefaultNodeName, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            ' InsertNodeUnder returns the inserted node, which becomes the parent for the next
            ' level.
            pNode1 = Me.oXMLMgr.InsertNodeUnder(pRootNode, pNode1)

            'Add a Default TemplateView
            pCol = New ApXMLCtrl.dCollection
            ' The dCollection holds attribute values keyed by attribute name. Here it gives
            ' TemplateView a TagName attribute equal to its own name.
            pCol.Add(ApConfigWork.K_TemplateView, ApConfigWork.K_TagName)
            pNode2 = Me.oXMLMgr.CreateNode(ApConfigWork.K_TemplateView, pCol, Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            pNode2 = Me.oXMLMgr.InsertNodeUnder(pNode1, pNode2)

            pCol = New ApXMLCtrl.dCollection
            pCol.Add(ApConfigWork.K_LayersNode, ApConfigWork.K_TagName)
            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_LayersNode, pCol, Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            ' The template layer list. GetApLayersByCollection copies template layers from here
            ' into a map view the first time that view needs them.
            pNode3 = Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            ' ProgParams sits directly under DefaultConfig, matching DefaultConfigPath.
            pNode2 = Me.oXMLMgr.CreateNode(ApConfigWork.K_ProgParams, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            pNode2 = Me.oXMLMgr.InsertNodeUnder(pNode1, pNode2)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_RasterLocation, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_VectorLocation, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_SchemaDatabaseLocation, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_DllPath, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            ' DllPath is the DLL folder with a trailing backslash. GetSchemaWorkspace prefixes
            ' relative schema paths with it.
            pNode3.InnerText = ApConfigBasic.GetPathNameWithBackSlash(ApConfigBasic.GetDllPath)
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_HelpFileName, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(Me.sDebugNodeName, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            ' The debug node starts at 0 (an integer assigned as text). GetProgDebug and
            ' SetProgDebug read and write it.
            pNode3.InnerText = 0
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            pNode3 = Me.oXMLMgr.CreateNode(ApConfigWork.K_XMLLoadDT, , Xml.XmlNodeType.Element, Me.m_XMLinMxd)
            ' Stamps the current date and time as text in the current culture.
            pNode3.InnerText = System.DateTime.Now
            Me.oXMLMgr.InsertNodeUnder(pNode2, pNode3)

            ' Points the XML manager at the finished document so that lookups see it.
            Me.oXMLMgr.XMLDoc = Me.m_XMLinMxd
            Return True
        Catch ex As System.Exception
            ApConfigBasic.write2Log("AddDefaultNode,-799" & ex.Message)
            Return False
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("AddDefaultNode:", False, t)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates an element in the empty namespace, sets TagName, Name and AliasName to the root
    ''' name, and appends it as the document element. A document can hold only one, which is why
    ''' AddDefaultNodes reuses an existing root.
    ''' </summary>
    Private Function AddRootNode(ByVal oDoc As XmlDocument, ByVal sRootNodeName As String) As XmlNode
        Dim pElement As XmlElement = Nothing
        Dim t As Int64 = System.DateTime.Now.Ticks

        Try
            pElement = DirectCast(oDoc.CreateNode(XmlNodeType.Element, sRootNodeName, ""), XmlElement)
            pElement.SetAttribute(ApConfigWork.K_TagName, sRootNodeName)
            pElement.SetAttribute(ApConfigWork.K_Name, sRootNodeName)
            pElement.SetAttribute(ApConfigWork.K_Alias, sRootNodeName)
            oDoc.AppendChild(pElement)
        Catch ex As System.Exception
            ApConfigBasic.write2Log("AddRootNode,-931" & ex.Message)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("AddRootNode:", False, t)
            End If
        End Try
        Return pElement
    End Function

    ''' <summary>
    ''' Finds an ApLayer element whose attribute (TagName by default) equals TagNameValue and
    ''' converts it with GetApLayer. It returns Nothing when no node matches or on error.
    ''' </summary>
    Public Function GetApLayerByTagName(ByVal TagNameValue As String, Optional ByVal TagNameField As String = "", Optional ByVal NodePathName As String = "") As ApLayer
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pNode As XmlNode = Nothing
        Dim fPath As String
        Dim pathNaming As String
        Dim iFound As Integer
        Try
            If TagNameField = "" Then TagNameField = ApConfigWork.K_TagName

            pathNaming = NodePathName
            ' A path that already contains the root name is used as given.
            iFound = InStr(pathNaming, ApConfigWork.K_RootNodeName)
            If iFound > 0 Then
                fPath = pathNaming
            Else
                ' Otherwise NodePathName is treated as a configuration name. For example,
                ' HydroConfig gives FrameworkConfig/HydroConfig/TemplateView/ApLayers/ApLayer.
                fPath = ApConfigWork.K_RootNodeName & "/" & pathNaming & "/" & ApConfigWork.K_TemplateView & "/" & ApConfigWork.K_LayersNode & "/" & ApConfigWork.K_LayerNode
            End If
            GetApLayerByTagName = Nothing
            pNode = Me.oXMLMgr.GetNodeByAttributeValue(fPath, TagNameField, TagNameValue)
            If pNode IsNot Nothing Then
                GetApLayerByTagName = Me.GetApLayer(pNode)
            Else
                GetApLayerByTagName = Nothing
            End If
        Catch ex As System.Exception
            GetApLayerByTagName = Nothing
            ApConfigBasic.write2Log("GetapLayerByTagName,-982 " & ex.Message)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log("GetapLayerByTagName", False, t)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Converts each element child of an ApLayers node into an ApLayer. Nested layer lists are
    ''' handled by GetApLayer calling back into this method. It returns Nothing when the node is
    ''' Nothing.
    ''' </summary>
    Public Function GetApLayers(ByVal pNodeLayers As Xml.XmlNode, Optional ByVal KeyedBy As String = "TagName") As ApLayers
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim oXmlLayers As ApLayers = Nothing
        Dim pNodeChild As Xml.XmlNode
        Dim pNodeChildren As XmlNodeList
        Dim pLayer As ApLayer
        Dim ii As Integer
        Dim jj As Integer

        Try
            If Not (pNodeLayers Is Nothing) Then

                oXmlLayers = New ApLayers
                pNodeChildren = pNodeLayers.ChildNodes
                If Not (pNodeChildren Is Nothing) Then

                    jj = pNodeChildren.Count

                    If jj > 0 Then

                        For ii = 0 To jj - 1
                            pNodeChild = pNodeChildren.Item(ii)
                            ' Comment and text nodes, such as whitespace between elements, are
                            ' skipped.
                            If Not (pNodeChild.NodeType = Xml.XmlNodeType.Comment) And Not (pNodeChild.NodeType = Xml.XmlNodeType.Text) Then
                                pLayer = New ApLayer
                                pLayer = Me.GetApLayer(pNodeChild, KeyedBy)
                                'Add the layer to ApLayers
                                If Not (pLayer Is Nothing) Then

                                    ' The collection key is the TagName for "" or TagName, the
                                    ' AliasName for AliasName, and the Name for either Name or
                                    ' Desc. A layer built with any other KeyedBy value is not
                                    ' added.
                                    If KeyedBy = "" Or KeyedBy = ApConfigWork.K_TagName Then
                                        oXmlLayers.Add(pLayer, pLayer.TagName)
                                    ElseIf KeyedBy = ApConfigWork.K_Alias Then
                                        oXmlLayers.Add(pLayer, pLayer.AliasName)
                                    ElseIf KeyedBy = ApConfigWork.K_Name Then
                                        oXmlLayers.Add(pLayer, pLayer.Name)
                                    ElseIf KeyedBy = ApConfigWork.K_Desc Then
                                        oXmlLayers.Add(pLayer, pLayer.Name)
                                    End If
                                End If
                            End If

                        Next
                    End If
                End If
            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetApLayers,-1035 " & ex.Message, False, t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetApLayers", False, t)
            End If
        End Try
        GetApLayers = oXmlLayers
    End Function

    ''' <summary>
    ''' Resolves an XPath with the XML manager and converts the node found. It returns Nothing when
    ''' the path matches nothing.
    ''' </summary>
    Public Function GetApLayersViaPath(ByVal XMLNodePath As String, Optional ByVal KeyedBy As String = "TagName") As ApLayers
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pNode As XmlNode
        Dim oApLayers As ApLayers = Nothing
        Try
            pNode = Me.oXMLMgr.GetNodeByName(XMLNodePath)
            If pNode IsNot Nothing Then
                oApLayers = Me.GetApLayers(pNode, KeyedBy)
            Else
                oApLayers = Nothing
            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetApLayersViaPath,-1065" & ex.Message, False, t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetApLayersViaPath", False, t)
            End If
        End Try
        GetApLayersViaPath = oApLayers

    End Function

    ''' <summary>
    ''' Builds an ApLayer from an element's attributes, then adds its ApFields, nested ApLayers and
    ''' AdditionalParams children. It returns Nothing for comment, text or None nodes.
    ''' </summary>
    Public Function GetApLayer(ByVal pNodeLayer As XmlNode, Optional ByVal KeyedBy As String = "TagName") As ApLayer
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim oApLayer As ApLayer = Nothing
        Dim pXmlNode As Xml.XmlNode
        Dim oApFields As ApFields
        Dim pNodeFields As XmlNode
        Dim pNodeLayers As XmlNode
        Dim pAttrColl As Xml.XmlNamedNodeMap
        Dim pAttr As Xml.XmlAttribute
        Dim pNodeAdditionalParams As Xml.XmlNode
        Dim iValue As Integer
        Try
            pXmlNode = pNodeLayer
            If Not (pXmlNode.NodeType = Xml.XmlNodeType.Comment) And Not (pXmlNode.NodeType = Xml.XmlNodeType.Text) And Not (pXmlNode.NodeType = Xml.XmlNodeType.None) Then

                oApLayer = New ApLayer
                pAttrColl = pXmlNode.Attributes
                If Not pAttrColl Is Nothing Then
                    With oApLayer
                        For Each pAttr In pAttrColl
                            Select Case pAttr.Name
                                Case ApConfigWork.K_Name
                                    .Name = pAttr.Value
                                Case ApConfigWork.K_Alias
                                    .AliasName = pAttr.Value
                                Case ApConfigWork.K_FeatureType
                                    ' CInt throws on non-numeric text. The Catch logs it and
                                    ' returns the layer as filled so far, without fields or its
                                    ' XML node.
                                    .FeatureType = CInt(pAttr.Value)
                                Case ApConfigWork.K_LayerType
                                    .LayerType = CInt(pAttr.Value)
                                Case ApConfigWork.K_ShapeType
                                    .ShapeType = CInt(pAttr.Value)
                                Case ApConfigWork.K_TagName
                                    .TagName = pAttr.Value
                                Case ApConfigWork.K_Desc
                                    .Desc = pAttr.Value
                                Case ApConfigWork.K_TargetLocation
                                    .TargetLocation = pAttr.Value
                                Case ApConfigWork.K_TargetDataset
                                    .TargetDataset = pAttr.Value
                                Case ApConfigWork.K_SubtypeName
                                    .SubTypeName = pAttr.Value
                                Case ApConfigWork.K_HasZ
                                    .HasZ = CInt(pAttr.Value)
                                Case ApConfigWork.K_HasM
                                    .HasM = CInt(pAttr.Value)
                                Case ApConfigWork.K_AdditionalParams
                                    .AdditionalParams = pAttr.Value
                                Case ApConfigWork.K_ForInput
                                    Me.s = pAttr.Value
                                    ' Only "0" or "false" (in any case) turn ForInput off. Any
                                    ' other text, including "", turns it on.
                                    If Me.s = "0" OrElse LCase(s) = "false" Then
                                        .ForInput = False
                                    Else
                                        .ForInput = True
                                    End If
                                Case ApConfigWork.K_CanCreate
                                    Me.s = pAttr.Value
                                    ' An unparsable value sets iValue to False, which converts to
                                    ' 0. For example "abc" gives 0 and "3" gives 3.
                                    If Integer.TryParse(s, iValue) = False Then
                                        iValue = False
                                    End If
                                    .CanCreate = iValue
                            End Select
                        Next
                        pNodeFields = Me.oXMLMgr.GetChildNodeByName(pXmlNode, ApConfigWork.K_Fields)

                        If Not pNodeFields Is Nothing Then
                            oApFields = New ApFields
                            oApFields = Me.GetApFields(pNodeFields)
                            oApLayer.Fields = oApFields
                        End If
                        pNodeLayers = Me.oXMLMgr.GetChildNodeByName(pXmlNode, ApConfigWork.K_LayersNode)

                        If Not pNodeLayers Is Nothing Then
                            ' Nested layers are read recursively with the same key choice.
                            oApLayer.ApLayers = Me.GetApLayers(pNodeLayers, KeyedBy)
                        End If
                        pNodeAdditionalParams = Me.oXMLMgr.GetChildNodeByName(pXmlNode, ApConfigWork.K_AdditionalParams)
                        If Not pNodeAdditionalParams Is Nothing Then
                            ' A child AdditionalParams element is applied after the attribute
                            ' loop, so its text wins over an attribute of the same name.
                            oApLayer.AdditionalParams = pNodeAdditionalParams.InnerText
                        End If

                        ' Keeps the source node so UpdateNode can later write changes back to the
                        ' same element.
                        oApLayer.XMLNode = pXmlNode
                    End With

                End If
            End If

        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetApLayer,-1164 " & ex.Message, False, t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log("GetApLayer", False, t)

            End If
        End Try
        GetApLayer = oApLayer

    End Function

    ''' <summary>
    ''' Converts each child of an ApFields node with GetApField, keyed by TagName. It returns
    ''' Nothing when an error occurs.
    ''' </summary>
    Public Function GetApFields(ByVal pNodeFields As XmlNode) As ApFields
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim oApFields As ApFields
        Dim oApField As ApField
        Dim pNodeChild As Xml.XmlNode
        Dim pNodeChildren As Xml.XmlNodeList
        Try
            oApFields = New ApFields
            If Not (pNodeFields Is Nothing) Then

                pNodeChildren = pNodeFields.ChildNodes
                If pNodeChildren.Count > 0 Then

                    For Each pNodeChild In pNodeChildren
                        oApField = Me.GetApField(pNodeChild)
                        oApFields.Add(oApField, oApField.TagName)
                    Next
                End If

            End If

        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetApFields, -1198 " & ex.Message, False, t)
            oApFields = Nothing
        Finally
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log("GetApFields", False, t)
            End If
        End Try
        GetApFields = oApFields

    End Function

    ''' <summary>
    ''' Builds an ApField from an element's attributes and any nested ApLayers list, and returns
    ''' Nothing for a Nothing node.
    ''' </summary>
    Public Function GetApField(ByVal pNodeField As XmlNode) As ApField
        Dim oApField As ApField = Nothing
        Dim pAttrColl As Xml.XmlAttributeCollection
        Dim pAttr As Xml.XmlAttribute
        Dim pNodeLayers As Xml.XmlNode
        Dim pNodeChildren As Xml.XmlNodeList
        Dim oApLayers As ApLayers = Nothing
        Dim t As Int64 = System.DateTime.Now.Ticks

        ' With Resume Next, a bad value skips only its own assignment. For example, a FieldWidth
        ' of 70000 overflows CShort and leaves FieldWidth unchanged.
        On Error Resume Next
        If Not (pNodeField Is Nothing) Then
            oApField = New ApField

            With oApField
                pAttrColl = pNodeField.Attributes
                If pAttrColl.Count > 0 Then
                    For Each pAttr In pAttrColl
                        Select Case pAttr.Name
                            Case ApConfigWork.K_Name
                                .Name = pAttr.Value
                            Case ApConfigWork.K_TagName
                                .TagName = pAttr.Value
                            Case ApConfigWork.K_Alias
                                .AliasName = pAttr.Value
                            Case ApConfigWork.K_Type
                                .FieldType = CInt(pAttr.Value)
                            Case ApConfigWork.K_FieldWidth
                                .FieldWidth = CShort(pAttr.Value)
                            Case ApConfigWork.K_Decimals
                                .Decimals = CShort(pAttr.Value)
                            Case ApConfigWork.K_Desc
                                .Desc = pAttr.Value
                            Case ApConfigWork.K_DomainName
                                .DomainName = pAttr.Value
                            Case ApConfigWork.K_AllowNull
                                .AllowNull = CShort(pAttr.Value)
                            Case ApConfigWork.K_Value
                                .Value = pAttr.Value
                            Case ApConfigWork.K_AdditionalParams
                                .AdditionalParams = pAttr.Value
                            Case ApConfigWork.K_Required
                                ' Required is True for "true" in any case or for "1" with
                                ' surrounding spaces. Any other text gives False.
                                If UCase(pAttr.Value) = "TRUE" Or Trim(pAttr.Value) = "1" Then
                                    oApField.Required = True

                                Else
                                    oApField.Required = False
                                End If
                        End Select
                    Next
                End If


                pNodeChildren = pNodeField.ChildNodes
                pNodeLayers = Me.oXMLMgr.GetChildNodeByName(pNodeField, ApConfigWork.K_LayersNode, True)
                If pNodeLayers Is Nothing Then
                Else
                    ' Nested layers are always keyed by TagName, whatever key the parent list
                    ' used.
                    oApLayers = Me.GetApLayers(pNodeLayers, ApConfigWork.K_TagName)
                End If
                oApField.ApLayers = oApLayers
                ' XMLNode is an indexed property that takes the owner document along with the
                ' node.
                oApField.XMLNode(pNodeField.OwnerDocument) = pNodeField

            End With
        End If
        pAttrColl = Nothing
        pAttr = Nothing
        oApLayers = Nothing
        If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
            ApConfigBasic.write2Log("GetApField", False, t)

        End If
        Return oApField

    End Function
    ''' <summary>
    ''' Opens the schema database named in the configuration's ProgParams/SchemaDatabaseLocation. It
    ''' returns Nothing when the node is missing or neither open attempt works.
    ''' </summary>
    Public Function GetSchemaWorkspace(Optional ByVal sConfig As String = "HydroConfig") As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pNode As Xml.XmlNode
        Dim sPath As String
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        pWorkspace = Nothing
        Try
            ' An empty argument falls back to the current configuration, then to DefaultConfig.
            If sConfig = "" Then
                sConfig = Me.strConfigNodeName
            End If
            If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName

            ' For example, HydroConfig gives
            ' FrameworkConfig/HydroConfig/ProgParams/SchemaDatabaseLocation.
            pNode = Me.XMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_ProgParams & "/" & ApConfigWork.K_SchemaDatabaseLocation)
            If Not pNode Is Nothing Then
                sPath = pNode.InnerText
                pWorkspace = Me.pUtils.OpenFeatureWorkspace(sPath)
                If pWorkspace Is Nothing Then
                    ' A relative path is retried against the configuration's DllPath. For example,
                    ' data\schema.gdb with DllPath C:\App\ becomes C:\App\data\schema.gdb.
                    sPath = GetProgramParam(sConfig, ApConfigWork.K_DllPath) & sPath
                    pWorkspace = Me.pUtils.OpenFeatureWorkspace(sPath)
                End If
            End If

        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetSchemaWorkspace,-1317 " & ex.Message)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetSchemaWorkspace", False, t)

            End If
        End Try
        Return pWorkspace
    End Function
    Public ReadOnly Property pMxDoc() As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Get
            Return Me.m_pMxDoc
        End Get
    End Property

    Public Function GetAppPath() As String
        Return ApConfigBasic.GetDllPath
    End Function

    Public Function GetAppName() As String
        Return ApConfigBasic.GetAppName
    End Function

    ''' <summary>
    ''' Lists every application setting as numbered "key=… value:…" lines, then the current
    ''' ConfigNodeName. At debug bit 1 it also appends this method's timing text.
    ''' </summary>
    Public Function ListConfigSettings() As String
        Dim appSettings As System.Collections.Specialized.NameValueCollection
        Dim iCounter As Integer = 0
        ' This local s hides the shared field of the same name, so the field is reached only
        ' through Me.s below.
        Dim s As String
        Dim sKeyName As String
        Dim t As Int64 = System.DateTime.Now.Ticks
        s = ""
        Try
            appSettings = ConfigurationManager.AppSettings
            Dim EnumKey As IEnumerator = appSettings.Keys.GetEnumerator
            While EnumKey.MoveNext
                Try
                    ' Keys are read by index, with the counter advancing in step with the
                    ' enumerator. The first line is, for example, "0. key=ESRI.PRIREFEN.DebugLevel
                    ' value:1".
                    sKeyName = appSettings.Keys.Item(iCounter)
                    If iCounter = 0 Then
                        s = iCounter & ". key=" & sKeyName & " value:" & appSettings.Item(sKeyName)
                    Else
                        s = s & vbCrLf & iCounter & ". key=" & sKeyName & " value:" & appSettings.Item(sKeyName)

                    End If

                Catch ex As System.Exception

                End Try
                iCounter = iCounter + 1
            End While

            s = s & vbCrLf & "ConfigNodeName=" & ConfigNodeName

        Catch ex As System.Exception
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Dim M As System.Reflection.MethodBase
                M = New StackFrame().GetMethod
                ' The timing text goes through the shared field so the local listing is not
                ' overwritten.
                Me.s = ApConfigBasic.GetDSMsg(t)
                s = s & vbCrLf & Me.GetType.Name & "." & M.Name & ": " & Me.s
                M = Nothing
            End If
        End Try

        Return s

    End Function

    ''' <summary>
    ''' Loads an application configuration file and adds its root element under FrameworkConfig,
    ''' unless a child of that name already exists. It returns the root name, or "" on failure.
    ''' </summary>
    Public Function LoadXml(ByVal sXMLFileName As String) As String
        Dim t As Int64 = System.DateTime.Now.Ticks

        Dim sPath As String
        Dim pNodeRoot As System.Xml.XmlNode
        Dim pNode1 As System.Xml.XmlNode
        Dim pNodeDebug As System.Xml.XmlNode
        Dim sRoot As String = ""
        Dim pNode2 As System.Xml.XmlNode
        Dim bOK As Boolean
        Try
            Dim xdoc As New XmlDocument
            xdoc.Load(sXMLFileName)
            ' This local manager hides the field. It serves only this file, and the map document's
            ' manager is unaffected.
            Dim oXMLMgr As New ApXmlMgr
            oXMLMgr.XMLDoc = xdoc
            ' The file's folder with a trailing backslash, written below as the configuration's
            ' DllPath.
            sPath = ApConfigBasic.GetFilePath(sXMLFileName)
            sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)

            pNodeRoot = xdoc.SelectSingleNode("*")
            ' The file's root element name becomes the current configuration name, for example
            ' HydroConfig.
            strConfigNodeName = pNodeRoot.Name
            pNode1 = xdoc.SelectSingleNode(strConfigNodeName & "/" & ApConfigWork.K_ProgParams)

            If Not pNode1 Is Nothing Then
                ' The DllPath and load-time nodes are added to the loaded file before the import,
                ' so the imported copy carries them.
                pNode2 = xdoc.CreateElement(ApConfigWork.K_DllPath)
                pNode2 = pNode1.AppendChild(pNode2)
                If Not pNode2 Is Nothing Then
                    pNode2.InnerText = sPath
                End If

                pNode2 = xdoc.CreateElement(ApConfigWork.K_XMLLoadDT)
                pNode2 = pNode1.AppendChild(pNode2)
                If Not pNode2 Is Nothing Then
                    pNode2.InnerText = DateTime.Now.ToString
                End If
            End If

            pNodeDebug = xdoc.SelectSingleNode(strConfigNodeName & "/" & ApConfigWork.K_ProgParams & "/Debug")
            If Not pNodeDebug Is Nothing Then

                Dim s1 As String

                s1 = pNodeDebug.InnerText

                'If the config XML set debug level
                'and under same config, you set the debug in map

                If IsNumeric(s1) Then

                    ' Merge rule: a current level of 0 takes the file's level. Otherwise the
                    ' file's level is taken only when it contains every bit already set. For
                    ' example, 1 with a file value of 3 becomes 3, while 2 with a file value of 5
                    ' stays 2.
                    Dim iDebug As Integer = 0
                    If Integer.TryParse(s1, iDebug) Then
                        If ApConfigBasic.ProgDebugLevel = 0 Then
                            ApConfigBasic.ProgDebugLevel = iDebug
                        Else
                            If (ApConfigBasic.ProgDebugLevel And iDebug) = ApConfigBasic.ProgDebugLevel Then
                                ApConfigBasic.ProgDebugLevel = iDebug
                            End If
                        End If
                    End If


                End If
            End If

            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("strConfigNodeName=" & strConfigNodeName, True)
            End If

            'For the ApFramework application node, you can add under the ApConfig node 
            'but for other applications, you can directly add the pRoot under the XMLFunction node
            sRoot = pNodeRoot.Name
            ' Looks for a child of FrameworkConfig with the same name as the file's root.
            pNode2 = Me.GetConfigNode(Me.m_XMLinMxd, pNodeRoot)
            If pNode2 Is Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    Me.Write2Log(sRoot & " will be added to under " & ApConfigWork.K_RootNodeName, , , True)
                End If
                ' Imports the whole root element as a new configuration.
                bOK = Me.AddAppXML2MXD(pNodeRoot)
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    If bOK Then
                        Me.s = sRoot & " node is added."
                    Else
                        Me.s = sRoot & " node is NOT added."
                    End If
                    Me.Write2Log(Me.s, , , True)
                End If
            Else
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    Me.Write2Log(sRoot & " node already exists under " & ApConfigWork.K_RootNodeName, , , True)
                End If
            End If

        Catch ex As System.Exception
            ApConfigBasic.write2Log("LoadXML: " & ex.ToString)
            ' On failure the caller gets "", which is how the method reports a load error.
            sRoot = ""
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("LoadXML:", False, t)

            End If
        End Try
        LoadXml = sRoot

    End Function

    ''' <summary>
    ''' Pass-through to the shared logger, for callers that only hold this manager.
    ''' </summary>
    Public Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Int64 = -1, Optional ByVal bTimeBeforeMsg As Boolean = True) As Integer

        Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)

    End Function

    ''' <summary>
    ''' Imports an application's configuration root under FrameworkConfig, first making sure the
    ''' default tree exists. It returns False if any step threw.
    ''' </summary>
    Private Function AddAppXML2MXD(ByVal pXmlNodeIn As XmlNode) As Boolean

        Dim bContinue As Boolean = True
        Dim pNodeToAdd As XmlNode
        Dim t As Int64 = System.DateTime.Now.Ticks
        Try
            ' The node's name becomes the current configuration name before anything else runs.
            Me.strConfigNodeName = pXmlNodeIn.Name
            If Me.m_XMLinMxd Is Nothing Then
                Me.AddDefaultNodes()
            Else
                ' Builds the defaults only when FrameworkConfig/DefaultConfig is missing, so
                ' repeated calls do not add it twice.
                If Me.m_XMLinMxd.SelectSingleNode(ApConfigWork.K_RootNodeName & "/" & ApConfigWork.K_DefaultNodeName) Is Nothing Then
                    Me.AddDefaultNodes()
                End If
            End If

            If Not pXmlNodeIn Is Nothing Then
                pNodeToAdd = GetConfigNode(Me.m_XMLinMxd, pXmlNodeIn)
                If pNodeToAdd Is Nothing Then
                    ' ImportNode makes a deep copy owned by this document. A node from another
                    ' document cannot be appended directly.
                    Me.m_XMLinMxd.DocumentElement.AppendChild(Me.m_XMLinMxd.ImportNode(pXmlNodeIn, True))
                    ' Looks the node up again so the attributes below are set on the imported
                    ' copy, not on the source.
                    pNodeToAdd = GetConfigNode(Me.m_XMLinMxd, pXmlNodeIn)
                End If

                If Not pNodeToAdd Is Nothing Then
                    Dim pElement As Xml.XmlElement
                    pElement = CType(pNodeToAdd, XmlElement)
                    pElement.SetAttribute(ApConfigWork.K_TagName, pNodeToAdd.Name)
                    ' Stores the source document's BaseURI, which is the file URI when the source
                    ' came from XmlDocument.Load on a file and empty when it was parsed from a
                    ' string.
                    pElement.SetAttribute("XmlLocation", pXmlNodeIn.BaseURI)
                End If
                Me.strConfigNodeName = pXmlNodeIn.Name
            End If

        Catch ex As System.Exception
            bContinue = False
            ApConfigBasic.write2Log("AddAppXML2MXD:" & ex.Message)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("AddAppXML2MXD:", False, t)
            End If

        End Try
        ' Runs after the Try block as well, so the manager always ends up pointing at the map
        ' document.
        Me.oXMLMgr.XMLDoc = Me.m_XMLinMxd
        Return bContinue
    End Function

    ''' <summary>
    ''' Reads the HelpFileName program parameter of the configuration.
    ''' </summary>
    Public Function GetHelpFileName(ByVal sConfig As String) As String
        Return Me.GetProgramParam(sConfig, ApConfigWork.K_HelpFileName)
    End Function

    ''' <summary>
    ''' Returns the raster target location, preferring the map view's value. Because
    ''' GetProgramParamNode copies missing nodes into the map view, a read with a map name can add
    ''' nodes to the document. It returns "" when no node exists.
    ''' </summary>
    Public Function GetRasterLocation(ByVal sConfig As String, Optional ByVal MapName As String = "") As String
        On Error Resume Next
        Dim pNode As Xml.XmlNode = Me.GetProgramParamNode(sConfig, ApConfigWork.K_RasterLocation, MapName)
        If pNode Is Nothing Then
            GetRasterLocation = ""
        Else
            GetRasterLocation = pNode.InnerText
        End If
    End Function
#End Region
    ''' <summary>
    ''' Resolves the layers a function needs. Each incoming layer is matched with, or added to, the
    ''' map view's XML, then targets are filled, inputs and outputs are verified, and the input form
    ''' is shown if needed. The result holds key 0 = the ApLayers on success or OK, key 1 =
    ''' ApError(20000) on cancel, and is otherwise empty.
    ''' </summary>
    Public Function GetApLayersByCollection(ByVal cApLayersIn As ApLayers _
                                            , ByVal dParams As dCollection) As dCollection
        'Get the collection of applayers as the paramter, 
        '1. Get the layers either from the XML or other sources (such as apfunctions or calling configurations
        'and assign to my own cApLayersOut
        'With my own cApLayersOut
        ' - verify output
        ' - Load the userform
        'iff User presses OK then
        '   - update the values from the userform to the cApLayersOut
        '       - update XML if required.
        '   - apply the function on cApLayersOut
        'End IF
        Dim t As Long = System.DateTime.Now.Ticks

        ' Either a custom form supplied in dParams or, when none is given, an frmInputs created
        ' below. Only frmInputs is closed by this method.
        Dim pForm As ApForm = Nothing
        Dim colApLayersOut As dCollection = Nothing
        Dim pFld As ApField
        Dim pApFields As ApFields

        Dim oApLayers As ApLayers = Nothing
        Dim pLayerA As ApLayer
        Dim pFldB As ApField
        Dim oApFieldsB As ApFields
        Dim sMapName As String
        Dim sXMLMapName As String = ""
        Dim bTargetsNotVerified As Boolean
        Dim colParamUserForm As dCollection = Nothing
        Dim pProcessor As ApInputProcessor = Nothing

        Dim pLyrx As ApLayer = Nothing
        Dim s As String
        Dim i As Integer
        Dim sXMLPath As String
        Dim pNodeLayers As System.Xml.XmlNode
        Dim pNodeLyr As System.Xml.XmlNode
        Dim bAdded As Boolean
        Dim pWorkspace As IWorkspace
        Dim sTempPath As String
        Dim oColParams As dCollection
        Dim pvtTmp As String


        Dim sMsg As String = ""
        Dim iVerify As Integer
        ' 1 makes a missing optional input fail silent verification, so the form is shown.
        Dim iVerifyWhenNull As Integer = 1
        Dim bOK As Boolean
        Try
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("GetApLayersByCollection Starts: ", True)
            End If

            ' The configuration name comes from dParams.
            Me.s = dParams.GetValueString(ApConfigWork.K_ConfigNodeName)

            If Me.s <> "" Then
                Me.strConfigNodeName = Me.s
            Else
                ' Defaults to HydroConfig and writes that back into dParams so later readers of
                ' dParams see the same name.
                Me.strConfigNodeName = "HydroConfig"
                dParams.SetValue(Me.strConfigNodeName, ApConfigWork.K_ConfigNodeName)
            End If

            Try
                ' A value that is missing or is not an ApForm leaves no custom form.
                pForm = DirectCast(dParams.GetValue(ApConfigWork.K_UserForm), ApForm)
            Catch ex As System.Exception
                pForm = Nothing
            End Try
            Try
                sMapName = dParams.GetValue(ApConfigWork.K_MapName)
                If sMapName <> "" Then
                    ' The XML map name goes into the TagName predicates of the map view paths. For
                    ' example, Flood Map becomes Flood_Map.
                    sXMLMapName = Me.GetXMLMapName(sMapName)

                Else
                    ' Without a map name in dParams, the focus map's name is used.
                    If Not Me.pMap Is Nothing Then
                        sMapName = Me.pMap.Name
                        sXMLMapName = Me.GetXMLMapName(sMapName)
                    End If

                End If

                If pForm Is Nothing Then
                Else
                    ' A custom form can bring its own parameter collection, which is extended
                    ' below.
                    colParamUserForm = DirectCast(dParams.GetValue(ApConfigWork.K_UserFormdParams), dCollection)

                End If


                ' The form gets the title, help topic and file, and layout values (GAP, label and
                ' input widths, column count, character-to-pixel ratio) copied from dParams.
                If colParamUserForm Is Nothing Then
                    colParamUserForm = New dCollection

                End If
                'Prepare the parameter dCollection
                colParamUserForm.Add(dParams.GetValueString(ApConfigWork.K_Title), ApConfigWork.K_Title)
                colParamUserForm.Add(dParams.GetValueString(ApConfigWork.K_HelpTopic), ApConfigWork.K_HelpTopic)
                colParamUserForm.Add(dParams.GetValueString(ApConfigWork.K_HelpFileName), ApConfigWork.K_HelpFileName)
                colParamUserForm.Add(dParams.GetValueString("GAP"), "GAP")
                colParamUserForm.Add(dParams.GetValueString("MinLabelWidth"), "MinLabelWidth")
                colParamUserForm.Add(dParams.GetValueString("MinInputWidth"), "MinInputWidth")
                colParamUserForm.Add(dParams.GetValueString("nCols"), "nCols")
                colParamUserForm.Add(dParams.GetValueString("Char2Pixel"), "Char2Pixel")

                ' A Verify value of 0 (also used for missing or unparsable text) verifies silently
                ' and shows the form only on failure. Any other number always shows it.
                Me.s = dParams.GetValueString(ApConfigWork.K_Verify)
                If Integer.TryParse(Me.s, iVerify) = False Then
                    iVerify = 0
                End If
                colParamUserForm.Add(iVerify, ApConfigWork.K_Verify)
                Me.s = dParams.GetValueString(ApConfigWork.K_VerifyWhenNull)
                If Integer.TryParse(Me.s, iVerifyWhenNull) = False Then
                    iVerifyWhenNull = 1
                End If
                colParamUserForm.Add(iVerifyWhenNull, ApConfigWork.K_VerifyWhenNull)

                ' Uses the application held in ApConfigWork, not this instance's pApp, to find the
                ' MXD folder.
                sTempPath = Me.pUtils.GetMxdPath(ApConfigWork.pApp)
                ' The MXD file name is kept in the shared field and later passed to
                ' FindpLayer4ApLayer as its message argument.
                Me.s = ApConfigBasic.GetFileName(sTempPath)
                sTempPath = ApConfigBasic.GetPathNameWithBackSlash(sTempPath)

                ' Stores the MXD folder with a trailing backslash in the shared MXDPath that
                ' VerifyTargetLocation checks.
                ApConfigWork.MXDPath = sTempPath
                colApLayersOut = New dCollection
                If Me.strConfigNodeName = "" Then Me.strConfigNodeName = ApConfigWork.K_DefaultNodeName
                oApLayers = New ApLayers
                bTargetsNotVerified = False
                ' The schema workspace is passed to the output checks. It is Nothing when the
                ' configuration names none.
                pWorkspace = Me.GetSchemaWorkspace(Me.strConfigNodeName)

                ' The processor is told that loading is in progress and is given the original
                ' layers before any merging.
                pProcessor = New ApInputProcessor
                pProcessor.bLoading = True
                pProcessor.initProgMgr(Me, Me.strConfigNodeName, sMapName)
                pProcessor.SetApLayersOrg(cApLayersIn)

                For Each pLayerA In cApLayersIn.Values
                    ' update pLayerA with XML's Layer settings
                    sXMLPath = ApConfigWork.K_RootNodeName & "/" & Me.strConfigNodeName _
                               & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & sXMLMapName & "']" _
                               & "/" & ApConfigWork.K_LayersNode & "/" & ApConfigWork.K_LayerNode
                    ' Collapses any doubled slash left by an empty path part.
                    sXMLPath = Me.pUtilsSup.StringReplaceChars(sXMLPath, "//", "/")
                    ' Empty AliasName, Name and Desc take the TagName, so each layer has readable
                    ' labels.
                    pLayerA.AliasName = IIf(pLayerA.AliasName = "", pLayerA.TagName, pLayerA.AliasName)
                    pLayerA.Name = IIf(pLayerA.Name = "", pLayerA.TagName, pLayerA.Name)
                    pLayerA.Desc = IIf(pLayerA.Desc = "", pLayerA.TagName, pLayerA.Desc)

                    If Me.strConfigNodeName <> "" Then
                        ' Looks for this TagName among the map view's layers.
                        pLyrx = Me.GetApLayerByTagName(pLayerA.TagName, ApConfigWork.K_TagName, sXMLPath)

                        If pLyrx Is Nothing Then
                            bAdded = True


                            sXMLPath = ApConfigWork.K_RootNodeName & "/" & Me.strConfigNodeName _
                                         & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & sXMLMapName & "']" _
                                         & "/" & ApConfigWork.K_LayersNode
                            ' Gets the map view's ApLayers section for the configuration and map.
                            pNodeLayers = Me.XMLMgr.GetSectionNode(sXMLPath)
                            ' Called for its side effect: it ensures the map view has its own
                            ' ProgParams copy. The returned node is not used.
                            Me.GetProgParamsNode(Me.strConfigNodeName, sXMLMapName)
                            s = ApConfigWork.K_RootNodeName & "/" & Me.strConfigNodeName _
                                         & "/" & ApConfigWork.K_TemplateView _
                                         & "/" & ApConfigWork.K_LayersNode & "/" & ApConfigWork.K_LayerNode
                            s = Me.pUtilsSup.StringReplaceChars(s, "//", "/")
                            ' Prefers the TemplateView definition with the same TagName as the
                            ' source for the map view's entry.
                            Dim pTempNode As System.Xml.XmlNode = Me.XMLMgr.GetNodeByAttributeValue(s, ApConfigWork.K_TagName, pLayerA.TagName)

                            If Not pTempNode Is Nothing Then
                                pNodeLyr = Me.XMLMgr.InsertNodeUnder(pNodeLayers, pTempNode)
                                ' Re-reads from the map view so pLyrx wraps the node now in the
                                ' document.
                                pLyrx = Me.GetApLayerByTagName(pLayerA.TagName, ApConfigWork.K_TagName, sXMLPath & "/" & ApConfigWork.K_LayerNode)
                                bAdded = True
                            Else
                                ' With no template, the caller's layer is serialised into the map
                                ' document and inserted instead.
                                pNodeLyr = pLayerA.AsXmlNode(Me.m_XMLinMxd)
                                If Not pNodeLyr Is Nothing Then
                                    pNodeLyr = Me.XMLMgr.InsertNodeUnder(pNodeLayers, pNodeLyr)
                                    pLyrx = Me.GetApLayerByTagName(pLayerA.TagName, ApConfigWork.K_TagName, sXMLPath & "/" & ApConfigWork.K_LayerNode)
                                    bAdded = True
                                End If
                            End If

                        Else
                            ' Already defined in the map view, so the caller's names are not
                            ' pushed into it.
                            bAdded = False

                        End If

                    End If


                    ' If the XML step produced nothing, the caller's own layer is used.
                    If pLyrx Is Nothing Then
                        pLyrx = pLayerA
                    End If


                    If Not pLyrx Is Nothing Then
                        With pLyrx
                            ' The caller's input, creation and null flags always override whatever
                            ' the XML holds.
                            .ForInput = pLayerA.ForInput
                            .CanCreate = pLayerA.CanCreate
                            .AllowNull = pLayerA.AllowNull
                            .AllowNullWhenExist = pLayerA.AllowNullWhenExist
                            ' For a newly added layer, names the caller really supplied replace
                            ' the XML ones. Names that only equal the TagName do not: with TagName
                            ' Catchment and an empty Name, the Name filled above equals the
                            ' TagName, so the XML Name stays.
                            If bAdded Then
                                If pLayerA.Name <> pLayerA.TagName Then .Name = pLayerA.Name
                                If pLayerA.AliasName <> pLayerA.TagName Then .AliasName = pLayerA.AliasName
                                If pLayerA.Desc <> pLayerA.TagName Then .Desc = pLayerA.Desc
                            End If

                            If pLyrx.XMLNode Is Nothing Then
                            Else
                                ' Writes the merged settings back into the layer's XML element.
                                pLyrx.UpdateNode()
                            End If
                        End With


                        'The pLayerA is the incoming layer with only core parameters like layertype, name, issource, tagname
                        'The pLyrx is the updated layer with XMLUpdated or ApfunctionUpdated layer parameters.
                        If pLayerA.ForInput Then
                        Else
                            ' Any output layer means target locations must be checked after the
                            ' loop.
                            bTargetsNotVerified = True
                        End If

                        'Move on to apply pFields to it
                        If Not pLayerA.Fields Is Nothing Then
                            ' Merges fields only when the caller listed some. Caller fields
                            ' missing from the XML are added with Required True. Matching fields
                            ' take the caller's Required and MustExist.
                            If pLayerA.Fields.Count > 0 Then
                                pApFields = pLyrx.Fields
                                If pApFields Is Nothing Then
                                    ' A layer with no XML fields takes the caller's collection as
                                    ' it is.
                                    pLyrx.Fields = pLayerA.Fields
                                ElseIf pLayerA.Fields.Count = 0 Then
                                    pLayerA.Fields = pLyrx.Fields
                                Else
                                    For Each pFld In pLayerA.Fields.Values
                                        pFldB = pApFields.GetApFieldByTagName(pFld.TagName)
                                        If pFldB Is Nothing Then
                                            pFldB = New ApField
                                            With pFldB
                                                .AliasName = pFld.AliasName
                                                .AllowNull = pFld.AllowNull
                                                .Desc = pFld.Desc
                                                .FieldType = pFld.FieldType
                                                .FieldWidth = pFld.FieldWidth
                                                .Decimals = pFld.Decimals
                                                .MustExist = pFld.MustExist
                                                .Name = pFld.Name
                                                .TagName = pFld.TagName
                                                .DomainName = pFld.DomainName
                                                .Required = True
                                            End With
                                            ' New fields are keyed by TagName, like the other
                                            ' field collections.
                                            pApFields.Add(pFldB, pFldB.TagName)

                                        Else
                                            pFldB.Required = pFld.Required
                                            pFldB.MustExist = pFld.MustExist
                                        End If

                                    Next
                                End If
                                'The above update to the pFieldB may only exist in pFieldsB
                                'and may not exists in pApFields
                                'for the ones in pApFields but not in pApFiedldsB
                                'set required to false.
                                oApFieldsB = pLayerA.Fields

                                ' Second pass over the merged layer's fields: each one the caller
                                ' also lists takes the caller's Required and MustExist. The rest
                                ' keep their XML values.
                                For Each pFldB In pLyrx.Fields.Values
                                    pFld = oApFieldsB.GetApFieldByTagName(pFldB.TagName)
                                    If pFld Is Nothing Then
                                    Else
                                        pFldB.Required = pFld.Required
                                        pFldB.MustExist = pFld.MustExist
                                    End If
                                Next
                            Else
                                ' An empty but non-Nothing caller field list marks every XML field
                                ' as required.
                                If pLyrx.Fields Is Nothing Then

                                ElseIf pLyrx.Fields.Count > 0 Then
                                    For Each pFldB In pLyrx.Fields.Values
                                        pFldB.Required = True
                                    Next
                                Else

                                End If

                            End If
                        Else
                            'there is no input fields are required.
                        End If
                    Else
                        pLyrx = pLayerA
                    End If

                    ' Empty Desc and Name on the merged layer also fall back to its TagName.
                    If pLyrx.Desc = "" Then pLyrx.Desc = pLyrx.TagName
                    If pLyrx.Name = "" Then pLyrx.Name = pLyrx.TagName

                    ' Merged layers are keyed by TagName, so a repeated TagName in the input meets
                    ' an existing key.
                    oApLayers.Add(pLyrx, pLyrx.TagName)
                    pLyrx = Nothing


                Next

                If bTargetsNotVerified Then
                    ' Checks or creates the vector and raster targets. With mode 0 the browse
                    ' dialog appears only when a workspace cannot be opened.
                    If Me.VerifyTargetLocation(0, Me.strConfigNodeName, sMapName) Then

                        For Each pLayerA In oApLayers.Values
                            If pLayerA.ForInput Then
                            Else
                                Select Case pLayerA.LayerType
                                    Case ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerType.TinLayer
                                        ' Feature and TIN outputs go to the vector location,
                                        ' raster outputs to the raster location, and tables to the
                                        ' vector location with no dataset. Raster catalog and
                                        ' coverage annotation outputs are left as they are.
                                        pLayerA.TargetLocation = Me.GetVectorLocation(Me.strConfigNodeName, sMapName)
                                        pLayerA.TargetDataset = ApConfigWork.GetXMLMapName(sMapName)
                                    Case ApLayer.ApLayerType.RasterLayer
                                        pLayerA.TargetLocation = Me.GetRasterLocation(Me.strConfigNodeName, sMapName)
                                        pLayerA.TargetDataset = ApConfigWork.GetXMLMapName(sMapName)
                                    Case ApLayer.ApLayerType.RasterCatalogLayer
                                    Case ApLayer.ApLayerType.CoverageAnnotationLayer
                                    Case ApLayer.ApLayerType.TableLayer
                                        pLayerA.TargetLocation = Me.GetVectorLocation(Me.strConfigNodeName, sMapName)
                                        pLayerA.TargetDataset = ""
                                End Select
                            End If
                        Next
                    Else
                        ' Leaves the inner block with bOK still False, so the form is shown and
                        ' the user can set locations there.
                        Exit Try
                    End If
                End If

                'The following loop is there to verify
                For Each pLayerA In oApLayers.Values
                    ' Input layers without a target get the map's vector or raster location. Here
                    ' the dataset is the plain map name, while outputs above use the XML form of
                    ' the name.
                    If pLayerA.ForInput Then
                        If LCase(Trim(pLayerA.TargetLocation)) = "" Then
                            Select Case pLayerA.LayerType
                                Case ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerType.TinLayer
                                    pLayerA.TargetLocation = Me.GetVectorLocation(Me.strConfigNodeName, sMapName)
                                    pLayerA.TargetDataset = sMapName
                                Case ApLayer.ApLayerType.RasterLayer
                                    pLayerA.TargetLocation = Me.GetRasterLocation(Me.strConfigNodeName, sMapName)
                                    pLayerA.TargetDataset = sMapName
                                Case ApLayer.ApLayerType.RasterCatalogLayer
                                Case ApLayer.ApLayerType.CoverageAnnotationLayer
                            End Select
                        End If
                        oColParams = pLayerA.GetAdditionalParams()
                        If Not oColParams Is Nothing Then
                            ' A DATAPATH additional parameter points at where the input data
                            ' lives, and FindpLayer4ApLayer opens it from there.
                            pvtTmp = oColParams.GetValueString("DATAPATH")
                            If pvtTmp <> "" Then
                                Me.FindpLayer4ApLayer(pLayerA, Me.s, pvtTmp)
                            End If

                        End If
                        ' Lets the layer collect matching layers in the current map, which the
                        ' form can offer as choices.
                        pLayerA.FindCandidateLayersInMap(Me.pMap)
                    Else

                    End If
                Next

                'For debug only
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                    ' Bit 4 dumps every layer's settings before the form logic runs.
                    For Each pLayerA In oApLayers.Values
                        i = i + 1
                        sMsg = sMsg & "Layer" & i & "=" & pLayerA.TagName & vbCrLf
                        sMsg = sMsg & pLayerA.toString_Renamed("  ") & vbCrLf
                    Next
                    ApConfigBasic.write2Log("BeforeLoading:" & sMsg)
                    sMsg = ""
                End If

                Dim allFieldsAndFeaturesOk As Integer

                ' Silent check. It stops at the first failure, leaving bOK False so the form is
                ' shown.
                If (iVerify = 0) Then
                    bOK = True

                    For Each pLayerA In oApLayers.Values
                        If pLayerA.ForInput() Then

                            ' A missing input fails when it does not allow null, and also fails
                            ' when it allows null but VerifyWhenNull is 1. It passes only when it
                            ' allows null and VerifyWhenNull is something else.
                            If pLayerA.pLayer Is Nothing AndAlso pLayerA.pTable Is Nothing Then
                                If pLayerA.AllowNull Then
                                    If iVerifyWhenNull = 1 Then
                                        bOK = False
                                    End If
                                Else
                                    bOK = False
                                End If
                                If Not bOK Then
                                    Exit For
                                End If
                            Else
                                'If the layer exists then make sure its fields
                                'are compatible
                                If pLayerA.LayerType <> ApLayer.ApLayerType.FeatureLayer Then Continue For
                                ' Only existing feature-layer inputs have their fields checked,
                                ' and AllFieldsOk must return 0. Other existing inputs pass
                                ' without a field check.
                                allFieldsAndFeaturesOk = Me.pUtils.AllFieldsOk(ApConfigWork.pApp, pLayerA, pLayerA.Fields, pWorkspace, sMsg)
                                bOK = (allFieldsAndFeaturesOk = 0)
                                If Not bOK Then
                                    Exit For
                                End If
                            End If
                        Else
                            ' Outputs are checked with the public overload, which takes the helper
                            ' and the schema workspace.
                            bOK = Me.VerifyOutput(pLayerA, pProcessor, Me.strConfigNodeName, Me.pUtils, sXMLMapName, pWorkspace)
                            If Not bOK Then
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' A nonzero Verify skips checking and always shows the form.
                    bOK = False
                End If

                ' Exit Try skips the Catch and goes straight to the form decision below.
                Exit Try

            Catch ex As System.Exception
                ' Errors in the preparation are logged, and the form decision below still runs
                ' with whatever bOK holds.
                ApConfigBasic.write2Log("ApInputMgr.GetApLayersByCollection-HandleCustForm: " & ex.ToString)
            End Try

            ' Shows the form when Verify was nonzero or silent verification failed. Otherwise the
            ' layers are returned directly.
            If iVerify <> 0 OrElse bOK = False Then
                If pForm Is Nothing Then
                    pForm = New frmInputs
                End If

                ' The processor receives the merged layers and the caller's parameters before the
                ' form is built from it.
                pProcessor.init(oApLayers, dParams, Me)
                pForm.Init(colParamUserForm, Me, pProcessor)

                Dim iii As Integer


                pProcessor.MakeControlArray(pForm)
                Try
                    ' USEDESC = 1 makes the standard controls show descriptions. A missing or
                    ' unconvertible value gives 0.
                    iii = dParams.GetValue("USEDESC")
                Catch ex As Exception
                    iii = 0
                End Try
                pProcessor.FillStandardControls(pForm, iii = 1)
                ' A form can refuse display in BeforeDisplay. The layers are then returned as they
                ' are, without a dialog.
                If pForm.BeforeDisplay(colParamUserForm) Then
                    pForm.ShowDialog()
                    iii = 0
                    If pForm.bOk Then
                        If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                            sMsg = ""
                            For Each pLayerA In oApLayers.Values
                                iii = iii + 1
                                sMsg = sMsg & "Layer" & iii & "=" & pLayerA.TagName & vbCrLf
                                sMsg = sMsg & pLayerA.ApToString("  ") & vbCrLf
                            Next
                            ApConfigBasic.write2Log(sMsg)
                        End If

                        ' On OK the merged layers, as updated by the form through the processor,
                        ' are returned under key 0.
                        colApLayersOut.Add(oApLayers, 0)

                    ElseIf pForm.bCancelled Then
                        Dim oErr As New ApError(20000)
                        ' A cancel returns an ApError with code 20000 under key 1. A form closed
                        ' without OK or cancel adds nothing.
                        colApLayersOut.Add(oErr, 1)
                    End If

                    ' Gives the form a chance to store its parameters before it is closed.
                    pForm.BeforeUnload(colParamUserForm)
                    ' Only the built-in form is closed and released. A caller's custom form stays
                    ' open for the caller.
                    If TypeOf pForm Is frmInputs Then
                        pForm.Close()
                        pForm = Nothing
                    End If
                Else
                    colApLayersOut.Add(oApLayers, 0)
                End If
            Else
                ' Silent verification passed, so the layers are returned without any dialog.
                colApLayersOut.Add(oApLayers, 0)
            End If
        Catch ex As System.ApplicationException
            ApConfigBasic.write2Log("ApInputMgr.GetApLayersByCollection-HandleCustForm: " & ex.ToString)
        Catch ex As System.Exception
            ApConfigBasic.write2Log("ApProgworkMgr.GetApLayersByCollection: " & ex.ToString)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("ApProgworkMgr.GetApLayersByCollection:", False, t)
            End If
            ' Makes sure a built-in form created here is closed even after an exception.
            If pForm Is Nothing Then
            Else

                If TypeOf pForm Is frmInputs Then
                    pForm.Close()
                    pForm = Nothing
                End If

            End If

        End Try

        ' The collection can be Nothing when an error occurs before it is created.
        GetApLayersByCollection = colApLayersOut
    End Function

    ''' <summary>
    ''' Checks one output layer against its CanCreate rule and the target workspace: existing
    ''' datasets are attached to the map (and cleared when required), missing ones are created in
    ''' silent modes, and the field definitions are checked. It returns True only when the output is
    ''' ready to use.
    ''' </summary>
    Public Function VerifyOutput(ByVal oApLayer As ApLayer, ByVal pProcessor As ApInputProcessor, ByVal sConfig As String, ByVal pUtils As ApUtilsGen, Optional ByVal MapName As String = "", Optional ByVal pSchemaWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing) As Boolean
        'Note: should not verify table yet
        'as table need to be verified
        'after verifying all fields.
        'If the output layer exists
        'but the definition does not fit
        'in this function, we should inform
        'the user of this mismatch and ask
        'if he/she wants to overwrite it.
        'this function will only exit with
        'table appended or not.
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pLayerp As ESRI.ArcGIS.Carto.ILayer

        Dim sWorkspacePath As String
        Dim pApTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim sErrorMsg As String = ""
        ' With no map name, the focus map's name is converted to its XML form.
        If MapName = "" Then MapName = Me.pMap.Name
        MapName = ApConfigWork.GetXMLMapName(MapName)
        Dim bOK As Boolean = True

        Try
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("VerifyOutput Starts: ", True)
            End If
            bOK = True
            ' Raster outputs are looked up as raster datasets and all others as feature classes,
            ' by target location, dataset and layer name.
            If oApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                pDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTRasterDataset, pWorkspace)
            Else
                pDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
            End If

            If Not pDataset Is Nothing Then
                ' E_CannotExist with an existing dataset shows a message and stops with False.
                ' E_CannotExistNoCheck skips the message and goes on to the rules below.
                If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExist OrElse oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExistNoCheck Then
                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExist Then
                        MsgBox(pDataset.Name & " already exists for Layer " & oApLayer.TagName & "(" & oApLayer.AliasName & "). Select a different name before continuing.", , "ApFramework: Verify Output")
                        bOK = False

                        ' Jumps to the end, skipping all later checks.
                        GoTo OK


                    End If
                End If


            End If

            ' E_CanNotCreate and E_CreatedByBIF layers pass only when the dataset does not exist yet. An
            ' existing dataset fails.
            If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanNotCreate OrElse oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CreatedByBIF Then
                If Not pDataset Is Nothing Then
                    bOK = False
                Else
                    bOK = True
                End If

            Else
                ' An existing dataset is accepted only by the four create-or-append and
                ' create-and-clear modes. Any other mode fails.
                If Not pDataset Is Nothing Then
                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend Then ' is for object only
                        ' Reuses a map layer built on the dataset when one exists. Otherwise a new
                        ' layer or table is added to the map.
                        pLayerp = pUtils.GetpLayerByDatasetName(Me.pMap, pDataset.Name)
                        If pLayerp Is Nothing Then
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then

                                Dim pFeatureLayer As New ESRI.ArcGIS.Carto.FeatureLayerClass

                                pFeatureLayer.FeatureClass = pDataset
                                pLayerp = pFeatureLayer
                                ' The new layer is named after the alias, or after the name when
                                ' the alias is empty.
                                pLayerp.Name = IIf(oApLayer.AliasName <> "", oApLayer.AliasName, oApLayer.Name)
                                Me.pMap.AddLayer(pLayerp)

                                oApLayer.pLayer = pLayerp
                                bOK = True
                            ElseIf oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                Dim pTblts As ESRI.ArcGIS.Carto.ITableCollection
                                ' The map is cast to ITableCollection so a standalone table can be
                                ' added.
                                pTblts = Me.pMap
                                pApTable = pDataset
                                pTblts.AddTable(pApTable)


                                oApLayer.pTable = pApTable
                                bOK = True
                            Else
                                'Raster dataset is not implemented
                                bOK = False
                            End If
                        Else
                            oApLayer.pLayer = pLayerp
                            bOK = True

                        End If
                        If bOK Then
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Or _
                                oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Or _
                                oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayerOrTable Then
                                If Not oApLayer.pLayer Is Nothing Then
                                    ' A feature layer is used through its ITable interface so
                                    ' records can be cleared the same way as for tables.
                                    pApTable = oApLayer.pLayer
                                Else
                                    pApTable = oApLayer.pTable

                                End If
                                If Not pApTable Is Nothing Then

                                    ' Delete all records here and depending on the rule, delete all fields
                                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Or _
                                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Then
                                        ' The two clear modes delete every existing record before
                                        ' the output is reused.
                                        pUtils.RemoveAllRecords(Me.pApp, pApTable, pWorkspace)

                                    End If
                                End If
                            End If
                        End If
                    Else
                        bOK = False
                    End If

                    If bOK Then

                        If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanNotCreate Or oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExist Or oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CreatedByBIF Then
                            bOK = False

                        Else
                            ' An existing dataset must still match the layer's field definitions.
                            ' Any nonzero result fails, and bit 4 shows the message.
                            Dim allFieldsAndFeaturesOk As Integer = pUtils.AllFieldsOk(Me.pApp, oApLayer, oApLayer.Fields, Nothing, sErrorMsg)
                            If allFieldsAndFeaturesOk <> 0 Then
                                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                                    ApConfigBasic.ShowMsg(sErrorMsg, MsgBoxStyle.OkOnly, oApLayer.Name)
                                End If
                                bOK = False

                            End If
                        End If
                    End If

                ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent Or _
                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Then
                    ' A missing dataset is created only in the two silent modes. Any other mode
                    ' returns False so the caller shows the form.
                    sWorkspacePath = Me.GetVectorLocation(sConfig, MapName)
                    If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Or oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                        ' Tries the layer's own target location first, then the configuration's
                        ' vector location for the map.
                        pWorkspace = pUtils.OpenVectorWorkSpace(oApLayer.TargetLocation, Me.pApp.hWnd)
                        If pWorkspace Is Nothing Then
                            pWorkspace = pUtils.OpenVectorWorkSpace(sWorkspacePath, Me.pApp.hWnd)
                        End If
                        If pWorkspace Is Nothing Then
                            bOK = False
                        Else
                            ' The result stays False until a creation call succeeds and control
                            ' reaches the layer-key step.
                            bOK = False
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                ' Creation depends on the workspace type. Shapefile folders,
                                ' remote geodatabases and local geodatabases each have their own
                                ' processor call. A failed call (nonzero, or True for a table)
                                ' leaves with GoTo OK and the bOK False set before the calls.
                                Select Case pWorkspace.Type
                                    Case esriWorkspaceType.esriFileSystemWorkspace
                                        If pProcessor.OutputShapefileMgr(pWorkspace, oApLayer, sErrorMsg) Then
                                            GoTo OK
                                        Else
                                            Exit Select
                                        End If

                                    Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                                        If pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sErrorMsg) Then
                                            GoTo OK
                                        End If
                                    Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                        If pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sErrorMsg) Then
                                            GoTo OK
                                        Else
                                            Exit Select
                                        End If
                                    Case Else

                                End Select
                            ElseIf oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                If Not pProcessor.OutputTableLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sErrorMsg) Then
                                Else
                                    GoTo OK
                                End If
                            End If
                            ' Geodatabase outputs with a layer key get a row in the layer key
                            ' table. Shapefile folders do not.
                            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                                If oApLayer.LayerKey <> "" Then
                                    Me.UpdateLayerKey(pWorkspace, oApLayer, Me.strConfigNodeName, "HYDROIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME")

                                End If
                            End If
                        End If

                        ' Creation succeeded, or the workspace type had no creation branch.
                        bOK = True
                    Else
                        bOK = False
                    End If
                Else
                    bOK = False
                End If
            End If

OK:
        Catch ex As System.Exception
            bOK = False
            ApConfigBasic.write2Log("VerifyOutput: " & ex.Message, , t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("VerifyOutput: ", , t)
            End If
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Private variant of the check above. It uses the class's own helper and cached map, and shows
    ''' the existing-dataset message only for E_CannotExist.
    ''' </summary>
    Private Function VerifyOutput(ByVal oApLayer As ApLayer, ByVal pProcessor As ApInputProcessor, ByVal sConfig As String, Optional ByVal MapName As String = "", Optional ByVal pSchemaWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing) As Boolean
        'Note: should not verify table yet
        'as table need to be verified
        'after verifying all fields.
        'If the output layer exists
        'but the definition does not fit
        'in this function, we should inform
        'the user of this mismatch and ask
        'if he/she wants to overwrite it.
        'this function will only exit with
        'table appended or not.
        Dim bOK As Boolean
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pLayerp As ESRI.ArcGIS.Carto.ILayer

        Dim sWorkspacePath As String
        Dim pApTable As ESRI.ArcGIS.Geodatabase.ITable


        Try


            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then

                ApConfigBasic.write2Log("VerifyOutput 2144 Starts: ", True)
            End If
            ' Uses the cached map's name when none is given.
            If MapName = "" Then MapName = Me.m_pMap.Name
            ' The converted name is not kept, so MapName stays in its raw form for the location
            ' lookups below.
            Me.GetXMLMapName(MapName)
            bOK = True
            If oApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                pDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTRasterDataset, pWorkspace)
            Else
                pDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDataset, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
            End If

            If Not pDataset Is Nothing Then
                If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExist Then
                    MsgBox(pDataset.Name & " already exists for Layer " & oApLayer.TagName & "(" & oApLayer.AliasName & "). Select a different name before continuing.", , "ApFramework: Verify Output")
                    bOK = False

                    GoTo OK

                End If
            End If

            If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanNotCreate Or oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CreatedByBIF Then
                If Not pDataset Is Nothing Then

                    bOK = False

                Else
                    bOK = True
                End If

            Else
                If Not pDataset Is Nothing Then
                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Or _
                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend Then ' is for object only
                        pLayerp = pUtils.GetpLayerByDatasetName(Me.m_pMap, pDataset.Name)
                        If pLayerp Is Nothing Then
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then

                                Dim pFeatureLayer As New ESRI.ArcGIS.Carto.FeatureLayerClass

                                pFeatureLayer.FeatureClass = pDataset
                                pLayerp = pFeatureLayer
                                pLayerp.Name = IIf(oApLayer.AliasName <> "", oApLayer.AliasName, oApLayer.Name)
                                Me.pMap.AddLayer(pLayerp)

                                oApLayer.pLayer = pLayerp
                                bOK = True
                            ElseIf oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                Dim pTblts As ESRI.ArcGIS.Carto.ITableCollection
                                pTblts = Me.pMap
                                pApTable = pDataset
                                pTblts.AddTable(pApTable)


                                oApLayer.pTable = pApTable
                                bOK = True
                            Else
                                'Raster dataset is not implemented
                                bOK = False
                            End If
                        Else
                            oApLayer.pLayer = pLayerp
                            bOK = True

                        End If
                        If bOK Then
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Or _
                                oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Or _
                                oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayerOrTable Then
                                If Not oApLayer.pLayer Is Nothing Then
                                    pApTable = oApLayer.pLayer
                                Else
                                    pApTable = oApLayer.pTable

                                End If
                                If Not pApTable Is Nothing Then

                                    ' Delete all records here and depending on the rule, delete all fields
                                    If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Or _
                                        oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClear Then
                                        pUtils.RemoveAllRecords(Me.pApp, pApTable, pWorkspace)

                                    End If
                                End If
                            End If
                        End If
                    Else
                        bOK = False
                    End If

                    If bOK Then

                        If oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanNotCreate Or oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CannotExist Or oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CreatedByBIF Then
                            bOK = False

                        Else
                            ' The field-check message goes into the class member sMsg, which is
                            ' logged at bit 4.
                            Dim allFieldsAndFeaturesOk As Integer = pUtils.AllFieldsOk(Me.m_pApp, oApLayer, oApLayer.Fields, Nothing, sMsg)
                            If allFieldsAndFeaturesOk <> 0 Then
                                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                                    ApConfigBasic.write2Log(Me.sMsg & ", " & oApLayer.Name)
                                End If
                                bOK = False

                            End If
                        End If
                    End If

                ElseIf oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent Or _
                    oApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent Then
                    sWorkspacePath = Me.GetVectorLocation(sConfig, MapName)
                    If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Or oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                        pWorkspace = pUtils.OpenVectorWorkSpace(oApLayer.TargetLocation, Me.m_pApp.hWnd)
                        If pWorkspace Is Nothing Then
                            pWorkspace = pUtils.OpenVectorWorkSpace(sWorkspacePath, Me.m_pApp.hWnd)
                        End If
                        If pWorkspace Is Nothing Then
                            bOK = False
                        Else
                            bOK = False
                            If oApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                Select Case pWorkspace.Type
                                    Case esriWorkspaceType.esriFileSystemWorkspace
                                        If pProcessor.OutputShapefileMgr(pWorkspace, oApLayer, sMsg) Then
                                            GoTo OK
                                        Else
                                            Exit Select
                                        End If

                                    Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                                        If pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sMsg) Then
                                            GoTo OK
                                        End If
                                    Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                        If pProcessor.OutputFeatureLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sMsg) Then
                                            GoTo OK
                                        Else
                                            Exit Select
                                        End If
                                    Case Else

                                End Select
                            ElseIf oApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                If Not pProcessor.OutputTableLayerMgr(pWorkspace, oApLayer, pSchemaWorkspace, sMsg) Then
                                Else
                                    GoTo OK
                                End If
                            End If
                            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                                If oApLayer.LayerKey <> "" Then
                                    Me.UpdateLayerKey(pWorkspace, oApLayer, Me.strConfigNodeName, "HYDROIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME")

                                End If
                            End If
                        End If

                        bOK = True
                    Else
                        bOK = False
                    End If
                Else
                    bOK = False
                End If
            End If
OK:
        Catch ex As System.Exception
            ' On an exception the result keeps whatever value it had when the error occurred.
            ApConfigBasic.write2Log("VerifyOutput,-2296" & ex.Message, , t)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("VerifyOutput 2308:", , t)
            End If
        End Try
        Return bOK

    End Function

    ''' <summary>
    ''' Attaches an existing map layer or table to pApLayer, or opens one from a data path. The path
    ''' comes from sDataPath first, then from the layer's DATAPATH parameter. It returns 1 after an
    ''' exception, otherwise 0.
    ''' </summary>
    Public Function FindpLayer4ApLayer(ByVal pApLayer As ApLayer, ByVal sErrorMsg As String, Optional ByVal sDataPath As String = "") As Integer
        Dim pApTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
        Dim pLayerp As ESRI.ArcGIS.Carto.ILayer = Nothing
        Dim pWorkspace As IWorkspace = Nothing
        Dim pDataset As IDataset
        Dim oColParams As dCollection
        Dim t As Int64 = System.DateTime.Now.Ticks
        Dim pRDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Try
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("FindpLayer4ApLayer Starts: ", True)
            End If
            ' Tables are searched among the map's tables, and every other type among its layers by
            ' dataset name.
            If pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                pApTable = pUtils.GetpTable(Me.pMap, pApLayer.Name, esriDatasetType.esriDTTable, sDataPath)
                pApLayer.pTable = pApTable

            Else
                pLayerp = pUtils.GetpLayerByDatasetName(Me.pMap, pApLayer.Name, sDataPath)
                pApLayer.pLayer = pLayerp

            End If
            If pApLayer.pTable Is Nothing And pApLayer.pLayer Is Nothing Then
                If sDataPath <> "" Then
                    ' Raster and raster catalog layers need a raster workspace. Everything else
                    ' opens as a feature workspace.
                    If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Or pApLayer.LayerType = ApLayer.ApLayerType.RasterCatalogLayer Then
                        pWorkspace = pUtils.OpenRasterWorkspace(sDataPath)
                    Else
                        pWorkspace = pUtils.OpenFeatureWorkspace(sDataPath)
                    End If


                End If
                If pWorkspace Is Nothing Then

                    ' If the given path gives no workspace, the layer's own DATAPATH parameter is
                    ' tried.
                    oColParams = pApLayer.GetAdditionalParams
                    If oColParams Is Nothing Then
                    Else
                        sDataPath = oColParams.GetValueString("DATAPATH")
                        If sDataPath <> "" Then
                            If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Or pApLayer.LayerType = ApLayer.ApLayerType.RasterCatalogLayer Then
                                pWorkspace = pUtils.OpenRasterWorkspace(sDataPath)
                            Else
                                pWorkspace = pUtils.OpenFeatureWorkspace(sDataPath)
                            End If
                        End If
                    End If

                End If
                If Not pWorkspace Is Nothing Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Or pApLayer.LayerType = ApLayer.ApLayerType.RasterCatalogLayer Then
                        ' The raster dataset is opened by layer name and path, and a raster layer
                        ' is built from it, named after the dataset.
                        pRDataset = pUtils.OpenRasterDataset(pApLayer.Name, sDataPath)
                        If Not pRDataset Is Nothing Then
                            pDataset = pRDataset
                            Dim pRasterLayer As New ESRI.ArcGIS.Carto.RasterLayer
                            pRasterLayer.CreateFromDataset(pRDataset)
                            pRasterLayer.Name = pDataset.Name
                            pLayerp = pRasterLayer
                        End If
                    ElseIf pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                        pApTable = pUtils.OpenTable(pWorkspace, pApLayer.Name, sDataPath)
                        If pApTable Is Nothing Then
                            ' Tables are tried by name first, then by alias.
                            pApTable = pUtils.OpenTable(pWorkspace, pApLayer.AliasName, sDataPath)

                        End If
                        If Not pApTable Is Nothing Then
                            pDataset = pApTable
                        End If

                    Else
                        Dim pFClass As IFeatureClass
                        pFClass = pUtils.OpenFeatureClass(pWorkspace, pApLayer.Name)
                        If Not pFClass Is Nothing Then
                            ' A feature layer is built over the class and named after the class
                            ' alias. It is only attached to pApLayer, not added to the map.
                            Dim pFLayer As New FeatureLayer
                            pFLayer.FeatureClass = pFClass
                            pFLayer.Name = pFClass.AliasName
                            pLayerp = pFLayer
                            pFLayer = Nothing
                        End If

                    End If
                    'they should not be both not nothing 
                    If Not pApTable Is Nothing Then
                        ' A table found takes precedence, otherwise the built layer is stored.
                        pApLayer.pTable = pApTable
                    Else
                        pApLayer.pLayer = pLayerp
                    End If
                End If

            End If

            Exit Try

        Catch ex As Exception
            ApConfigBasic.write2Log("Findplayer4ApLayer,-2402, " & ex.Message)
            FindpLayer4ApLayer = 1
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("Findplayer4ApLayer:", , t)
            End If

        End Try

    End Function
#Region "******GET/Set Locations section ***************************"

    ''' <summary>
    ''' Makes sure the vector and raster target locations for a configuration and map exist,
    ''' creating default workspaces beside the .mxd when needed. With iVerify 1, or when a workspace
    ''' cannot be opened, it shows the browse dialog and returns its result.
    ''' </summary>
    Public Function VerifyTargetLocation(ByVal iVerify As Integer, ByVal sConfigName As String _
                                         , Optional ByVal MapName As String = "") As Boolean
        Dim bTargetExist As Boolean
        Dim bOK As Boolean
        Dim sWorkspacePath As String

        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim bContinue As Boolean
        Dim t As Int64 = System.DateTime.Now.Ticks

        Try
            bOK = True
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("VerifyTargetLocation Starts: ", True)
            End If
            ' Reading with a map name copies missing location nodes into the map view.
            Dim sRasterLocation As String = Me.GetRasterLocation(sConfigName, MapName)
            Dim sVectorLocation As String = Me.GetVectorLocation(sConfigName, MapName)

            sWorkspacePath = ApConfigBasic.GetPathNameWithBackSlash(ApConfigWork.MXDPath)
            bContinue = True
            ' A temporary MXD path means the session was never saved, so there is no folder for
            ' the defaults.
            If InStr(ApConfigWork.MXDPath, ".tmp") > 0 Then
                MsgBox("Please save the ArcMap session before continuing." & vbCrLf & "Use File->Save to save.")
                bOK = False
                GoTo OK
            End If

            Dim sMxdName As String
            sMxdName = Me.pUtils.GetMxdName(Me.m_pApp)
            sMxdName = LCase(sMxdName)
            ' For example, Flood.mxd becomes flood, which names the default database.
            sMxdName = ApConfigWork.StringReplaceChars(sMxdName, ".mxd", "")


            ' An empty location or the DefaultLocation placeholder (compared case-insensitively)
            ' gets a database beside the .mxd.
            If sVectorLocation = "" Or UCase(sVectorLocation) = UCase(ApConfigWork.K_DefaultLocation) Then

                Dim oConfigLocationType As Integer = Me.GetLocationType(sConfigName, 0)

                If oConfigLocationType = ApConfigWork.LocationTypes.E_FGDB Then
                    ' A file-geodatabase location type opens or creates flood.gdb in the MXD
                    ' folder. Any other type creates a personal geodatabase named after the .mxd.
                    pWorkspace = pUtils.Try2OpenOrCreateFileGDB(sWorkspacePath, sMxdName & ".gdb", Me.pApp.hWnd, bTargetExist, , True)
                Else
                    pWorkspace = pUtils.CreateMDBWorkSpace(sMxdName, bTargetExist, sWorkspacePath)
                End If
                ' A newly created database also gets the unique-ID and layer-key tables.
                If Not bTargetExist Then
                    CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME")
                End If

                If Not pWorkspace Is Nothing Then
                    If pWorkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                        sVectorLocation = pUtils.GetWorkspacePath(pWorkspace)

                    Else
                        sVectorLocation = pUtils.GetWorkspacePath(pWorkspace)
                    End If
                Else
                    Beep()
                    ' A database that cannot be created forces the browse dialog below.
                    SetMsg("FromVerifyTargetLocation: DefaultWorkSpaceNotCreated.")
                    bContinue = False
                    Beep()


                End If

            End If

            If sRasterLocation = "" Or UCase(sRasterLocation) = UCase(ApConfigWork.K_DefaultLocation) Then

                Dim oConfigLocationType As Integer = Me.GetLocationType(sConfigName, 1)

                If oConfigLocationType = ApConfigWork.LocationTypes.E_FGDB Then
                    ' For a file geodatabase, rasters share the same .gdb. Otherwise the raster
                    ' location is the MXD folder.
                    pWorkspace = pUtils.Try2OpenOrCreateFileGDB(sWorkspacePath, sMxdName & ".gdb", Me.pApp.hWnd, bTargetExist, , True)
                    sRasterLocation = pWorkspace.PathName
                Else
                    sRasterLocation = ApConfigWork.MXDPath

                End If
            End If
            'Are they both verified?
            If pWorkspace Is Nothing Then
                ' If no default was created, the configured vector location must open, or the
                ' dialog is shown.
                pWorkspace = pUtils.OpenVectorWorkSpace(sVectorLocation, Me.m_pApp.hWnd)
                If pWorkspace Is Nothing Then
                    bContinue = False
                End If
            End If
            ' The dialog receives both locations, the configuration, help topic, title and map
            ' name.
            If bContinue = False Or iVerify = 1 Then
                Dim dTemp As New dCollection
                dTemp.Add(sVectorLocation, ApConfigWork.K_VectorLocation)
                dTemp.Add(sRasterLocation, ApConfigWork.K_RasterLocation)
                dTemp.Add(sConfigName, ApConfigWork.K_ConfigNodeName)
                dTemp.Add("Set target locations -HELP", ApConfigWork.K_HelpTopic)
                dTemp.Add("Set target locations for " & sConfigName, ApConfigWork.K_Title)
                dTemp.Add(sConfigName, "LocationPath")
                dTemp.Add(MapName, ApConfigWork.K_MapName)
                Dim f As frmBrowseLocation
                f = New frmBrowseLocation
                f.init(dTemp, Me)
                f.ShowDialog()
                bOK = f.bOK
            Else

                ' Writes the locations into the map view's ProgParams.
                Me.SetVectorLocation(sConfigName, sVectorLocation, MapName)
                Me.SetRasterLocation(sConfigName, sRasterLocation, MapName)

                ' Configuration-level locations that are still empty or set to the placeholder
                ' also take the resolved paths.
                If Me.GetVectorLocation(sConfigName) = "" Or UCase(Me.GetVectorLocation(sConfigName)) = UCase(ApConfigWork.K_DefaultLocation) Then
                    Me.SetVectorLocation(sConfigName, sVectorLocation)
                End If

                If Me.GetRasterLocation(sConfigName) = "" Or UCase(Me.GetRasterLocation(sConfigName)) = UCase(ApConfigWork.K_DefaultLocation) Then
                    Me.SetRasterLocation(sConfigName, sRasterLocation)
                End If
                bOK = True
            End If
            Exit Try
OK:
        Catch ex As System.Exception
            ApConfigBasic.ShowErrorMsg("ProgWorkMgr.VerifyTargetLocation: " & ex.Message)
            bOK = False
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("VerifyTargetLocation:", , t)
            End If
            If pWorkspace Is Nothing Then
            Else
                ' Releases the COM workspace so no file lock is left behind.
                Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Gets the map whose frame element has the given name, optionally creating it.
    ''' </summary>
    Public Function GetpMapView(ByVal MapElementName As String, ByVal bCreate As Boolean) As ESRI.ArcGIS.Carto.IMap
        GetpMapView = Me.pUtils.GetMapByElementName(Me.pMxDoc, MapElementName, bCreate)
    End Function

    ''' <summary>
    ''' Turns a map name into an XML-safe tag. Nothing or "" gives "". Numeric names get a Z prefix,
    ''' for example " 42" becomes Z42. Spaces and hyphens become underscores, for example Map
    ''' 2-North becomes Map_2_North.
    ''' </summary>
    Public Function GetXMLMapName(ByVal strMapName As String) As String
        Dim t As Int64 = System.DateTime.Now.Ticks
        GetXMLMapName = ""
        Try
            If strMapName Is Nothing Then
            Else
                If strMapName = "" Then
                Else
                    If IsNumeric(strMapName) Then
                        GetXMLMapName = "Z" & Trim(strMapName)
                    Else
                        strMapName = strMapName.Replace(" ", "_")
                        strMapName = strMapName.Replace("-", "_")
                        GetXMLMapName = strMapName
                    End If
                End If
            End If
        Catch ex As System.Exception
            GetXMLMapName = strMapName
            ApConfigBasic.write2Log("GetXMLMapName,-2618 " & GetXMLMapName & ", " & ex.Message)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetXMLMapName:", , t)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the first direct child of the document element whose name equals the given node's
    ''' name. It returns Nothing when the document, its root or a match is missing.
    ''' </summary>
    Private Function GetConfigNode(ByVal oDocIn As Xml.XmlDocument, ByVal pNodeInDllConfig As Xml.XmlNode) As Xml.XmlNode
        'GetConfigNode - get the config node
        Dim pNodesList As Xml.XmlNodeList
        Dim pRoot As Xml.XmlNode
        Dim pNode As Xml.XmlNode
        GetConfigNode = Nothing
        Dim s As String
        Try
            If Not (oDocIn Is Nothing) Then
                pRoot = oDocIn.DocumentElement
                If Not (pRoot Is Nothing) Then
                    pNodesList = pRoot.ChildNodes
                    For Each pNode In pNodesList
                        s = pNodeInDllConfig.Name
                        If pNode.Name = s Then
                            GetConfigNode = pNode
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetConfigNode,-2630 " & ex.Message)

        End Try


    End Function

    ''' <summary>
    ''' Sets the raster location, in the map view's copy when a map is named. It returns False when
    ''' no node exists, since it does not create one.
    ''' </summary>
    Public Function SetRasterLocation(ByVal sConfig As String, ByVal sWorkSpacePath As String, Optional ByVal MapName As String = "") As Boolean
        On Error Resume Next
        Dim pNode As Xml.XmlNode
        pNode = Me.GetProgramParamNode(sConfig, ApConfigWork.K_RasterLocation, MapName)
        If pNode Is Nothing Then
            SetRasterLocation = False
        Else
            pNode.InnerText = sWorkSpacePath
            SetRasterLocation = True
        End If
    End Function

    ''' <summary>
    ''' Returns the vector location, with the map view's value first. It returns "" when none
    ''' exists.
    ''' </summary>
    Public Function GetVectorLocation(ByVal sConfig As String, Optional ByVal MapName As String = "") As String
        Dim pNode As Xml.XmlNode
        GetVectorLocation = ""
        On Error Resume Next
        pNode = Me.GetProgramParamNode(sConfig, ApConfigWork.K_VectorLocation, MapName)
        If Not pNode Is Nothing Then
            GetVectorLocation = pNode.InnerText
        End If


    End Function


    ''' <summary>
    ''' Sets the vector location text. It returns False when no node exists, since it does not
    ''' create the parameter.
    ''' </summary>
    Public Function SetVectorLocation(ByVal sConfig As String, ByVal sWorkSpacePath As String, Optional ByVal MapName As String = "") As Boolean
        On Error Resume Next
        Dim pNode As Xml.XmlNode

        pNode = Me.GetProgramParamNode(sConfig, ApConfigWork.K_VectorLocation, MapName)
        If pNode Is Nothing Then
            SetVectorLocation = False
        Else

            pNode.InnerText = sWorkSpacePath
            SetVectorLocation = True
        End If
        pNode = Nothing
    End Function

    ''' <summary>
    ''' Returns the configuration's schema database location, falling back to DefaultConfig and then
    ''' to the last value set through SetSchemaDatabaseLocation.
    ''' </summary>
    Public Function GetSchemaDatabaseLocation(ByVal sConfigPath As String) As String
        'sConfigPath is like HydroConfig or Hydroconfig/ProgParams/
        On Error Resume Next
        Dim pNode As Xml.XmlNode

        If InStr(sConfigPath, ApConfigWork.K_RootNodeName) = 0 Then
            ' A bare name is expanded. For example, HydroConfig becomes
            ' FrameworkConfig/HydroConfig/ProgParams/.
            sConfigPath = ApConfigWork.K_RootNodeName & "/" & sConfigPath & "/" & ApConfigWork.K_ProgParams & "/"
        End If

        ' Adds the trailing slash if it is missing, so the parameter name can be appended.
        sConfigPath = IIf(Right(sConfigPath, 1) = "/", sConfigPath, sConfigPath & "/")
        pNode = Me.oXMLMgr.GetNodeByName(sConfigPath & ApConfigWork.K_SchemaDatabaseLocation)
        If Not pNode Is Nothing Then
            GetSchemaDatabaseLocation = pNode.InnerText
        Else
            pNode = Me.oXMLMgr.GetNodeByName(Me.DefaultConfigPath & ApConfigWork.K_SchemaDatabaseLocation)
            If Not pNode Is Nothing Then

                GetSchemaDatabaseLocation = pNode.InnerText

            Else
                GetSchemaDatabaseLocation = Me.sSchemaDatabaseLocation
            End If
        End If

    End Function


    ''' <summary>
    ''' Expects a full path such as FrameworkConfig/HydroConfig/ProgParams, since bare names are not
    ''' expanded here. It falls back to DefaultConfig and caches the value in either case.
    ''' </summary>
    Public Function SetSchemaDatabaseLocation(ByVal sConfigPath As String, ByVal sPath As String) As Boolean
        On Error Resume Next
        Dim pNode As Xml.XmlNode

        sConfigPath = IIf(Right(sConfigPath, 1) = "/", sConfigPath, sConfigPath & "/")
        pNode = Me.oXMLMgr.GetNodeByName(sConfigPath & ApConfigWork.K_SchemaDatabaseLocation)
        If Not pNode Is Nothing Then
            pNode.InnerText = sPath
            Me.sSchemaDatabaseLocation = sPath
            SetSchemaDatabaseLocation = True
        Else
            pNode = Me.oXMLMgr.GetNodeByName(Me.DefaultConfigPath & ApConfigWork.K_SchemaDatabaseLocation)
            If Not pNode Is Nothing Then

                pNode.InnerText = sPath
                Me.sSchemaDatabaseLocation = sPath
                SetSchemaDatabaseLocation = True
            Else
                SetSchemaDatabaseLocation = False
            End If
        End If

    End Function
#End Region
    ''' <summary>
    ''' Returns the name of the page-layout frame element holding the map. With Resume Next, a
    ''' failure leaves the result as Nothing.
    ''' </summary>
    Public Function GetElementName(ByVal pMap As ESRI.ArcGIS.Carto.IMap) As String
        On Error Resume Next
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        pGraphicsContainer = Me.pMxDoc.PageLayout
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        pMapFrame = pGraphicsContainer.FindFrame(pMap)

        Dim pElement As ESRI.ArcGIS.Carto.IElement
        pElement = pMapFrame

        Dim pElemProperties As ESRI.ArcGIS.Carto.IElementProperties
        pElemProperties = pElement
        GetElementName = pElemProperties.Name


    End Function

#Region "Get/SetProgramParam"

    ''' <summary>
    ''' Returns a configuration's ProgParams node, or the map view's own ProgParams when a map is
    ''' named. In the map case the map view, and a copy of the configuration's ProgParams, are
    ''' created when missing.
    ''' </summary>
    Public Function GetProgParamsNode(ByVal sConfig As String _
                                    , Optional ByVal MapName As String = "") As Xml.XmlNode
        On Error Resume Next
        Dim s0 As String
        Dim pNode As Xml.XmlNode
        Dim pNode1 As Xml.XmlNode
        Dim pNode2 As Xml.XmlNode
        Dim s1 As String
        Dim s As String()
        Dim s2 As String
        Dim MultiView As Boolean

        ' An empty configuration means DefaultConfig.
        If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
        If MapName = "" Then
            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s0 = sConfig & "/" & ApConfigWork.K_ProgParams
            Else
                s0 = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_ProgParams
            End If

            pNode1 = oXMLMgr.GetNodeByName(s0)
        Else
            s1 = ApConfigWork.GetXMLMapName(MapName)
            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig.Split("/"c)
                s2 = s(s.Length - 1)
            End If
            ' The final True lets the map view node be created.
            pNode2 = Me.GetMapViewNode(sConfig, s1, MultiView, True)
            pNode = Me.oXMLMgr.GetChildNodeByName(pNode2, ApConfigWork.K_ProgParams)
            If pNode Is Nothing Then
                ' A map view without ProgParams gets a copy of the configuration-level node.
                pNode = InsertMapProgParamsNode(sConfig, s1)
            Else
                'Return node
            End If
            pNode1 = pNode
        End If
        GetProgParamsNode = pNode1
    End Function

    ''' <summary>
    ''' Gives a map view its own ProgParams by deep-copying the configuration-level one. The copied
    ''' ApFunctions list is then emptied, so function nodes reach the map view one at a time when
    ''' first used.
    ''' </summary>
    Private Function InsertMapProgParamsNode(ByVal sConfig As String, ByVal MapName As String) As Xml.XmlNode
        Dim pNode As Xml.XmlNode
        Dim pNode1 As Xml.XmlNode
        Dim pNode2 As Xml.XmlNode
        Dim pNode3 As Xml.XmlNode
        Dim MultiView As Boolean
        Dim sTagName As String
        sTagName = ApConfigWork.GetXMLMapName(MapName)
        pNode1 = GetMapViewNode(sConfig, MapName, MultiView, True)
        pNode = oXMLMgr.GetChildNodeByName(pNode1, ApConfigWork.K_ProgParams)
        If pNode Is Nothing Then

            pNode = GetProgParamsNode(sConfig)
            If pNode1 Is Nothing Then
            Else
                ' ImportNode returns a deep copy, so the configuration-level node stays in place.
                pNode = pNode1.AppendChild(Me.oXMLMgr.XMLDoc.ImportNode(pNode, True))
                pNode3 = Me.oXMLMgr.GetChildNodeByName(pNode, ApConfigWork.K_ApFunctions)
                Dim pNodes As XmlNodeList
                Dim n As Integer
                Dim j As Integer
                If pNode3 Is Nothing Then
                Else

                    pNodes = pNode3.ChildNodes
                    n = pNode3.ChildNodes.Count
                    If n > 0 Then

                        ' Children are removed from the last to the first, so removing one does
                        ' not shift the indexes still to be visited.
                        For j = n - 1 To 0 Step -1
                            pNode2 = pNodes.Item(j)
                            pNode3.RemoveChild(pNode2)
                        Next
                    End If
                End If
            End If


        Else
            'Continue
        End If
        InsertMapProgParamsNode = pNode
    End Function

    ''' <summary>
    ''' Finds the map view node and reports through bExist whether it was already there. With
    ''' bCreate it passes the same path to GetSectionNode.
    ''' </summary>
    Public Function GetMapViewNode(ByVal sConfigNodeName As String, ByVal MapName As String _
                                   , ByRef bExist As Boolean _
                                   , Optional ByVal bCreate As Boolean = False) As XmlNode
        Dim s As String

        Try
            GetMapViewNode = GetMapViewNode(sConfigNodeName, MapName)

            If GetMapViewNode Is Nothing Then
                bExist = False
                If bCreate Then
                    s = ApConfigWork.K_RootNodeName & "/" & sConfigNodeName & "/" & ApConfigWork.K_MapViews _
                        & "/" & ApConfigWork.K_MapView & "[@TagName='" & MapName & "']"
                    GetMapViewNode = Me.oXMLMgr.GetSectionNode(s)
                End If
            Else
                bExist = True
            End If
            Exit Try


        Catch ex As System.Exception
            GetMapViewNode = Nothing
        End Try

    End Function

    Public Function GetMapViewNode(ByVal sConfigNodeName As String, ByVal MapName As String) As XmlNode
        Dim s As String

        Try

            ' Selects the MapViews child whose TagName attribute equals MapName. MapName is used
            ' as given, without conversion.
            s = ApConfigWork.K_RootNodeName & "/" & sConfigNodeName & "/" & ApConfigWork.K_MapViews _
                & "/" & ApConfigWork.K_MapView & "[@TagName='" & MapName & "']"
            GetMapViewNode = Me.XMLMgr.GetNodeByName(s)
            Exit Try

        Catch ex As System.Exception
            GetMapViewNode = Nothing
        End Try

    End Function

#Region "Get/SetFunctionParam"
    ''' <summary>
    ''' Returns a function parameter's text, or "" when it is missing or on error.
    ''' </summary>
    Public Function GetFunctionParam(ByVal sConfig As String, ByVal FunctionName As String _
                                     , ByVal ParamName As String, Optional ByVal MapName As String = "" _
                                     , Optional ByVal FunctionsTagName As String = "") As String
        Dim pNode As Xml.XmlNode
        GetFunctionParam = ""
        Try
            If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
            pNode = Me.GetFunctionParamNode(sConfig, FunctionName, ParamName, MapName, FunctionsTagName)


            If Not pNode Is Nothing Then
                GetFunctionParam = pNode.InnerText
            Else


            End If
            pNode = Nothing
            Exit Try
        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetFunctionParam,-3016 " & ex.Message, False)
            GetFunctionParam = ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Sets a function parameter's text, in the map view's copy when a map is named. It returns
    ''' False when the parameter is not found.
    ''' </summary>
    Public Function SetFunctionParam(ByVal sConfig As String, ByVal FunctionName As String _
                                     , ByVal ParamName As String, ByVal sValue As String, Optional ByVal MapName As String = "") As Boolean

        If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
        Try
            Dim pNode1 As Xml.XmlNode
            pNode1 = Me.GetFunctionParamNode(sConfig, FunctionName, ParamName, MapName)
            If Not pNode1 Is Nothing Then
                pNode1.InnerText = sValue
                SetFunctionParam = True
            Else
                SetFunctionParam = False

            End If
            pNode1 = Nothing
        Catch ex As System.Exception
            SetFunctionParam = False
        End Try

    End Function

#End Region

#Region "ProgParam"
    ''' <summary>
    ''' Reads a program parameter without creating it. It returns "" when it is missing.
    ''' </summary>
    Public Function GetProgramParam(ByVal sConfig As String, ByVal ParamName As String _
                                    , Optional ByVal MapName As String = "") As String
        Dim pNode As Xml.XmlNode
        GetProgramParam = ""
        On Error Resume Next
        pNode = Me.GetProgramParamNode(sConfig, ParamName, MapName, False)
        If Not pNode Is Nothing Then
            GetProgramParam = pNode.InnerText
        End If

    End Function

    ''' <summary>
    ''' Writes a program parameter. With bAddParamNode, a missing configuration-level node is
    ''' created first, as Load does for LogFile.
    ''' </summary>
    Public Function SetProgramParam(ByVal sConfig As String, ByVal ParamName As String _
                                    , ByVal sValue As String, _
                               Optional ByVal MapName As String = "", _
                               Optional ByVal bAddParamNode As Boolean = False) As Boolean
        On Error Resume Next

        If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName

        Dim pNode As Xml.XmlNode
        pNode = Me.GetProgramParamNode(sConfig, ParamName, MapName, bAddParamNode)
        If Not pNode Is Nothing Then
            pNode.InnerText = sValue
            SetProgramParam = True
        Else
            SetProgramParam = False
        End If

    End Function


    ''' <summary>
    ''' Finds a program parameter node. The map view's ProgParams is searched first, then the
    ''' configuration's. When only the configuration has it, a deep clone goes into the map view and
    ''' the clone is returned. With bAddNode, a node missing everywhere is created at configuration
    ''' level. Example: reading VectorLocation for Flood Map when the map view lacks it returns a
    ''' new copy under Flood_Map's ProgParams, and later writes change only that copy.
    ''' </summary>
    Public Function GetProgramParamNode(ByVal sConfig As String, ByVal ParamTagName As String _
                                         , Optional ByVal MapName As String = "", Optional ByVal bAddNode As Boolean = False) As XmlNode
        Dim s As String = ""
        Dim pNode As System.Xml.XmlNode
        Dim Nodepath As String = ""
        Dim RawName As String = ""
        Dim pNode1 As XmlNode = Nothing
        On Error Resume Next
        If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
        Dim pNode000 As XmlNode

        If MapName <> "" Then
            RawName = ApConfigWork.GetXMLMapName(MapName)
            RawName = RawName.Trim

            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                Nodepath = sConfig & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawName & "']/" & ApConfigWork.K_ProgParams
                s = Nodepath
            Else
                Nodepath = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_MapViews _
                            & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawName & "']/" & ApConfigWork.K_ProgParams
                s = Nodepath
            End If

            ' This also gives the map view its ProgParams copy when it has none.
            pNode000 = GetProgParamsNode(sConfig, RawName)

            pNode1 = Me.oXMLMgr.GetChildNodeByName(pNode000, ParamTagName)


        End If
        If Not pNode1 Is Nothing Then
            'nothing to be done here
            pNode = pNode1
        Else


            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig & "/" & ApConfigWork.K_ProgParams & "/" & ParamTagName
            Else
                ' For example, FrameworkConfig/HydroConfig/ProgParams/RasterLocation.
                s = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_ProgParams & "/" & ParamTagName
            End If
            pNode = Me.oXMLMgr.GetNodeByName(s)
        End If

        If pNode Is Nothing Then
            'create the node if is allowed
            If bAddNode Then
                ' Creates the node at the configuration-level path when allowed.
                pNode = Me.XMLMgr.GetSectionNode(s)
            End If

        End If

        If RawName = "" Or pNode1 IsNot Nothing Then
            'Nothing to be done
        Else
            'Add it to XML.
            pNode1 = Me.GetProgParamsNode(sConfig, RawName)
            If pNode1 Is Nothing Then

            Else
                If pNode IsNot Nothing Then
                    ' The map view gets its own clone, so map-specific values never change the
                    ' configuration-level node.
                    pNode = pNode1.AppendChild(pNode.CloneNode(True))
                End If
            End If

        End If

        Return pNode
    End Function

#End Region

#Region "GetFunctionNode"
    ''' <summary>
    ''' Finds an ApFunction node by TagName, or by Name when TagName does not match, in the map
    ''' view's list first and then in the configuration's. A configuration-level match found for a
    ''' named map is cloned into the map view's ApFunctions, and the clone is returned.
    ''' </summary>
    Public Function GetFunctionNode(ByVal sConfig As String, ByVal FunctionName As String _
                                    , Optional ByVal MapName As String = "") As Xml.XmlNode
        On Error Resume Next
        Dim RawMapName As String = ""
        Dim s As String
        Dim pNode1 As XmlNode
        Dim pNode As XmlNode = Nothing
        Dim pNode11 As XmlNode
        Dim pNode22 As XmlNode
        If MapName <> "" Then

            RawMapName = ApConfigWork.GetXMLMapName(MapName)

            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig & "/" & ApConfigWork.K_MapViews _
                    & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawMapName & "']/" & ApConfigWork.K_ProgParams & "/" & ApConfigWork.K_ApFunctions & "/" & ApConfigWork.K_ApFunction

            Else
                s = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_MapViews _
                    & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawMapName & "']/" & ApConfigWork.K_ProgParams & "/" & ApConfigWork.K_ApFunctions & "/" & ApConfigWork.K_ApFunction

            End If
            pNode = Me.oXMLMgr.GetNodeByAttributeValue(s, ApConfigWork.K_TagName, FunctionName)
            If pNode Is Nothing Then
                pNode = Me.oXMLMgr.GetNodeByAttributeValue(s, ApConfigWork.K_Name, FunctionName)
            End If

        End If

        If pNode Is Nothing Then
            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig & "/" & ApConfigWork.K_ProgParams & "/" & ApConfigWork.K_ApFunctions & "/" & ApConfigWork.K_ApFunction
            Else
                s = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_ProgParams & "/" & ApConfigWork.K_ApFunctions & "/" & ApConfigWork.K_ApFunction
            End If

            pNode11 = Me.oXMLMgr.GetNodeByAttributeValue(s, ApConfigWork.K_TagName, FunctionName)
            If pNode11 Is Nothing Then
                pNode11 = Me.oXMLMgr.GetNodeByAttributeValue(s, ApConfigWork.K_Name, FunctionName)
            End If
        Else
            pNode11 = pNode
        End If

        If MapName <> "" And pNode Is Nothing Then
            pNode22 = Me.GetProgParamsNode(sConfig, RawMapName)
            If pNode22 Is Nothing Then
            Else
                pNode1 = Me.oXMLMgr.GetChildNodeByName(pNode22, ApConfigWork.K_ApFunctions)
                If pNode1 Is Nothing Then
                Else
                    ' Cloning keeps the configuration-level definition unchanged.
                    pNode11 = pNode1.AppendChild(pNode11.CloneNode(True))
                End If

            End If
        End If

        Return pNode11
    End Function

    ''' <summary>
    ''' Stores a function definition. Its TagName is forced to FunctionName and its Name is set when
    ''' missing, then it replaces any existing function of that name in ApFunctions or is appended.
    ''' It returns the stored clone, or Nothing when the node has no attributes or no ApFunctions
    ''' node exists.
    ''' </summary>
    Public Function SetFunctionNode(ByVal sConfig As String, ByVal FunctionName As String _
                                    , ByVal pNode As Xml.XmlNode _
                                    , Optional ByVal MapName As String = "") As Xml.XmlNode
        Dim pNode0 As XmlNode
        Dim pNode11 As XmlNode = Nothing
        Dim pNodes As Xml.XmlAttributeCollection
        Dim pNode2 As Xml.XmlElement
        Dim pAttr As Xml.XmlAttribute
        Dim bOK As Boolean

        If Not (pNode Is Nothing) Then

            If Not (pNode.Attributes Is Nothing) Then


                If pNode.Attributes.Count > 0 Then
                    pNodes = pNode.Attributes
                    pNode2 = DirectCast(pNode, XmlElement)

                    If pNodes Is Nothing Then
                        pNode2.SetAttribute(ApConfigWork.K_TagName, FunctionName)
                        pNode2.SetAttribute(ApConfigWork.K_Name, FunctionName)
                    Else

                        pAttr = DirectCast(pNodes.GetNamedItem(ApConfigWork.K_TagName), XmlAttribute)
                        If pAttr Is Nothing Then

                            bOK = False
                        ElseIf pAttr.Value <> FunctionName Then

                            bOK = False
                        Else
                            bOK = True

                        End If
                        If bOK Then
                        Else
                            ' A TagName that is missing or different is overwritten, so lookups by
                            ' FunctionName find the stored copy.
                            pNode2.SetAttribute(ApConfigWork.K_TagName, FunctionName)
                        End If
                        pAttr = DirectCast(pNodes.GetNamedItem(ApConfigWork.K_Name), XmlAttribute)
                        If pAttr Is Nothing Then
                            pNode2.SetAttribute(ApConfigWork.K_Name, FunctionName)
                        End If
                    End If

                    Dim pParentNode As XmlNode
                    ' The parent list is the ApFunctions program parameter, which is not created
                    ' here when missing.
                    pNode0 = GetProgramParamNode(sConfig, ApConfigWork.K_ApFunctions, MapName)
                    pParentNode = GetFunctionNode(sConfig, FunctionName, MapName)
                    If pParentNode Is Nothing Then
                        If pNode0 Is Nothing Then
                        Else
                            pNode11 = pNode0.AppendChild(pNode.CloneNode(True))
                        End If

                    Else
                        If pNode0 Is Nothing Then
                        Else
                            ' The old definition is removed before the clone is appended, so only
                            ' one copy remains.
                            pNode0.RemoveChild(pParentNode)
                            pNode11 = pNode0.AppendChild(pNode.CloneNode(True))
                        End If

                    End If
                End If
            End If


        End If

        Return pNode11
    End Function

#End Region

    ''' <summary>
    ''' Finds one parameter element under a named ApFunction, looking in the map view's ApFunctions
    ''' first. FunctionsTagName selects a particular ApFunctions list by its TagName. A
    ''' configuration-level function found for a named map is cloned into the map view, and the
    ''' parameter from that clone is returned.
    ''' </summary>
    Public Function GetFunctionParamNode(ByVal sConfig As String _
                                         , ByVal FunctionName As String _
                                         , ByVal ParamName As String _
                                         , Optional ByVal MapName As String = "" _
                                         , Optional ByVal FunctionsTagName As String = "") As Xml.XmlNode
        If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
        Dim s1 As String = ""
        GetFunctionParamNode = Nothing
        Dim Nodepath As String = ""
        Dim MapNodepath As String = ""
        Dim pNodeParam As XmlNode = Nothing
        Dim RawMapName As String = ""
        Dim s0 As String = ""
        Dim pNode2 As XmlNode = Nothing
        Dim pNode1 As XmlNode = Nothing
        Dim pNode000 As XmlNode
        Dim pNode11 As XmlNode
        Dim pNode111 As XmlNode
        Dim pNode22 As XmlNode
        Try

            If FunctionsTagName <> "" Then
                ' For example, Tools gives ApFunctions[@TagName='Tools'].
                s0 = ApConfigWork.K_ApFunctions & "[@TagName='" & FunctionsTagName & "']"
            Else
                s0 = ApConfigWork.K_ApFunctions
            End If
            If MapName <> "" Then
                RawMapName = ApConfigWork.GetXMLMapName(MapName)
                RawMapName = RawMapName.Trim
                pNode000 = Me.GetProgParamsNode(sConfig, RawMapName)

                If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                    MapNodepath = sConfig & "/" & ApConfigWork.K_MapViews _
                                & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawMapName & "']/" & ApConfigWork.K_ProgParams & "/" & s0 & "/" & ApConfigWork.K_ApFunction
                Else
                    MapNodepath = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_MapViews _
                               & "/" & ApConfigWork.K_MapView & "[@TagName='" & RawMapName & "']/" & ApConfigWork.K_ProgParams & "/" & s0 & "/" & ApConfigWork.K_ApFunction
                End If

                pNode11 = Me.oXMLMgr.GetChildNodeByName(pNode000, s0)
                ' The function is picked by a TagName predicate inside the child name that is
                ' passed.
                pNode111 = Me.oXMLMgr.GetChildNodeByName(pNode11, ApConfigWork.K_ApFunction & "[@TagName='" & FunctionName & "']")

                pNode1 = pNode111
            End If


            If pNode1 Is Nothing Then


                If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                    Nodepath = sConfig & "/" & ApConfigWork.K_ProgParams & "/" & s0 & "/" & ApConfigWork.K_ApFunction
                Else
                    Nodepath = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_ProgParams & "/" & s0 & "/" & ApConfigWork.K_ApFunction
                End If


                ' The configuration-level function is matched by its TagName attribute.
                pNode2 = Me.oXMLMgr.GetNodeByAttributeValue(Nodepath, ApConfigWork.K_TagName, FunctionName)
                If pNode2 Is Nothing Then
                    If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                        ApConfigBasic.write2Log("Node not found: " & Nodepath, True)
                    End If
                Else
                End If

            Else
                pNode2 = pNode1
            End If

            If pNode2 Is Nothing Then
            Else
                Dim pNodeList As XmlNodeList
                Dim ii As Integer

                pNodeList = pNode2.ChildNodes
                ' Only element children whose name equals ParamName count. The first such child is
                ' returned.
                For ii = 0 To pNodeList.Count - 1
                    pNodeParam = pNodeList.Item(ii)
                    If pNodeParam.NodeType = XmlNodeType.Element Then
                        If pNodeParam.Name = ParamName Then
                            GetFunctionParamNode = pNodeParam
                            Exit For
                        End If
                    End If
                Next

            End If

            If GetFunctionParamNode Is Nothing Then
                If MapName <> "" Then
                    s1 = MapNodepath
                Else
                    s1 = Nodepath
                End If

                s1 = IIf(Right(s1, 1) = "/", Right(s1, Len(s1) - 1), s1)
                ' Tries two other path forms: a TagName predicate on the function, then the
                ' function name appended directly to the path.
                GetFunctionParamNode = Me.oXMLMgr.GetNodeByName(s1 & "[@TagName='" & FunctionName & "']/" & ParamName)
                If GetFunctionParamNode Is Nothing Then
                    GetFunctionParamNode = Me.oXMLMgr.GetNodeByName(s1 & FunctionName & "/" & ParamName)
                End If

            End If

            If (MapName <> "" And pNode1 Is Nothing) Then
                'Add it to XML.
                pNode22 = Me.GetProgParamsNode(sConfig, RawMapName)
                If pNode22 Is Nothing Then

                Else
                    pNode111 = Me.oXMLMgr.GetChildNodeByName(pNode22, s0)
                    If pNode111 IsNot Nothing AndAlso pNode2 IsNot Nothing Then
                        ' The clone goes under the map view's matching ApFunctions list, and the
                        ' parameter is taken from the clone.
                        pNode2 = pNode111.AppendChild(pNode2.CloneNode(True))
                        GetFunctionParamNode = Me.oXMLMgr.GetChildNodeByName(pNode2, ParamName)
                    End If

                End If

            End If


        Catch ex As System.Exception
            ApConfigBasic.write2Log("GetFunctionParamNode,-3428 " & ex.Message, False)
            GetFunctionParamNode = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Ensures the unique-ID tables exist, then adds a row with the layer key and layer name to the
    ''' layer key table unless one already matches. It returns 0 normally and -1 when the table
    ''' lacks either field.
    ''' </summary>
    Public Function UpdateLayerKey(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal pApLayer As ApLayer, Optional ByVal sConfigName As String = "" _
                                   , Optional ByVal UniqueIdTableName As String = "HYDROIDTABLE" _
                                   , Optional ByVal LayerKeyTableName As String = "LAYERKEYTABLE" _
                                   , Optional ByVal LayerKeyFld As String = "LAYERKEY" _
                                   , Optional ByVal UniqueIdFld As String = "HYDROID" _
                                   , Optional ByVal LayerNameFld As String = "LAYERNAME") As Integer

        Dim sLayerKey As String
        Dim layerName As String
        Dim pUniqueIDTable As ITable
        Dim sWhere As String
        Dim pQFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        Dim layerKeysFldNdx As Int64
        Dim layerNameFldNdx As Int64
        Dim t As Int64 = System.DateTime.Now.Ticks

        Try

            UpdateLayerKey = 0

            If pWorkspace Is Nothing Then
            Else
                sLayerKey = pApLayer.LayerKey
                layerName = pApLayer.Name

                If sLayerKey <> "" Then

                    ' Creates the tables first, so the open below can succeed in a new workspace.
                    CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, LayerKeyFld, UniqueIdFld, LayerNameFld, sConfigName)
                    pUniqueIDTable = DirectCast(pWorkspace, IFeatureWorkspace).OpenTable(LayerKeyTableName)
                    'And update it accordingly.
                    If Not pUniqueIDTable Is Nothing Then
                        layerKeysFldNdx = pUniqueIDTable.FindField(LayerKeyFld)
                        layerNameFldNdx = pUniqueIDTable.FindField(LayerNameFld)
                        If layerKeysFldNdx < 0 Or layerNameFldNdx < 0 Then
                            UpdateLayerKey = -1
                            GoTo UpdateLayerKey_Error
                        Else

                            ' Quotes are doubled for SQL. For example, key STREAM and name O'Neil
                            ' Creek give LAYERKEY='STREAM' AND LAYERNAME='O''Neil Creek'.
                            sWhere = LayerKeyFld & "='" & Replace(sLayerKey, "'", "''") & "' AND " & LayerNameFld & "='" & Replace(layerName, "'", "''") & "'"
                            pQFilter = New QueryFilter
                            pQFilter.WhereClause = sWhere

                            pCursor = pUniqueIDTable.Search(pQFilter, False)
                            If pCursor Is Nothing Then
                            Else
                                ' A row is inserted only when the search returns nothing, so
                                ' repeated calls do not duplicate the pair.
                                If pCursor.NextRow Is Nothing Then
                                    Dim pRow As IRow
                                    pRow = pUniqueIDTable.CreateRow
                                    pRow.Value(layerKeysFldNdx) = sLayerKey
                                    pRow.Value(layerNameFldNdx) = layerName
                                    pRow.Store()
                                    pRow = Nothing
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            GoTo UpdateLayerKey_End

UpdateLayerKey_Error:
            'Do not create the layerKeys Table and apply the unique id yet


        Catch ex As System.Exception
            ApConfigBasic.write2Log("UpdateLayerKey,-3491 " & ex.ToString)
        Finally
            If pCursor Is Nothing Then
            Else
                ' Cursors are released explicitly so the geodatabase is not left with open
                ' handles.
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("UpdateLayerKey:", , t)

            End If
        End Try

UpdateLayerKey_End:

    End Function

    ''' <summary>
    ''' Checks whether the unique-ID table exists, lets the helper create both tables with the
    ''' configured table names, and seeds a newly created unique-ID table from the configuration's
    ''' LayerKeys node.
    ''' </summary>
    Public Sub CreateUniqueIdTables(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace _
                                    , Optional ByVal UniqueIdTableName As String = "APUIDTABLE" _
                                    , Optional ByVal LayerKeyTableName As String = "LAYERKEYTABLE" _
                                    , Optional ByVal LayerKeyFld As String = "LAYERKEY" _
                                    , Optional ByVal UniqueIdFld As String = "HYDROID" _
                                    , Optional ByVal LayerNameFld As String = "LAYERNAME" _
                                    , Optional ByVal sConfigName As String = "")
        'Creates the unique id table and the layer key table if they do not exist yet.
        'When the unique id table is new, its seed values are taken from the LayerKeys node.
        '***LayerKey table have fields named LayerKey, IDName,  HydroID SortIndex

        'Layerkey - non-duplicated string
        'HydroID - non-duplicated long integer
        'Sortindex - long integer

        Dim bExist As Boolean
        Dim pNode As XmlNode
        Dim pTable As ITable = Nothing
        Dim t As Int64 = System.DateTime.Now.Ticks
        Try

            ' Existence is recorded before creation, because only a table that did not exist yet
            ' gets seeded.
            pTable = Me.pUtils.GetpTableInWorkspace(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME)
            If pTable Is Nothing Then
                bExist = False
            Else
                bExist = True
            End If
            pUtils.CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "LASTID", "LAYERNAME", "IDNAME", "IDFLDNAME")
            If sConfigName = "" Then

                sConfigName = Me.strConfigNodeName

            End If
            ' The seed values come from FrameworkConfig/<configuration>/LayerKeys.
            pNode = Me.XMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & sConfigName & "/" & ApConfigWork.K_LayerKeys)
            If Not bExist Then
                Dim rId As Double = 0
                ' A range of 0 means each seed equals the Value attribute itself.
                Me.UpdateUniqueIDTableSeed(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.K_LayerKey, "HydroID", pNode, rId)
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("CreateUniqueIDTables,-3550: " & ex.Message, False)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("CreateUniqueIDTables:", , t)
            End If
            If pTable Is Nothing Then
            Else
                Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row per LayerKeys child whose Name is a layer key and whose Value is a number,
    ''' skipping keys already present. It also shifts an OTHERS row by the range offset. It returns
    ''' the number of rows added, -1 for missing fields, or -100 after an exception.
    ''' </summary>
    Public Function UpdateUniqueIDTableSeed(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                        ByVal UniqueIdTableName As String, _
                                        Optional ByVal LayerKeyFld As String = "LayerKey", _
                                        Optional ByVal UniqueIdFld As String = "HydroId", _
                                        Optional ByVal pLayerKeysNode As Xml.XmlNode = Nothing, _
                                        Optional ByVal nRID As Double = 0) As Integer
        'It is expected that uniqueidtable will have 3 fields.
        '1. LayerKey - keeping track of LayerKey
        '2. LastId - keep track of last HydroID for each Layer
        '3. LayerName - keep track of LayerName.

        'In this procedure, we assume the uniqueidtable has just been created and thru
        'createUniqueID sub, the seed values are created and assigned to each layer.
        'In this case, we assume all unique id values are zero.

        'This procedure is to assign the unique id values to the layer.
        'Note this is a top-level seed, meaning for each layer, the id value could have grown
        'to 1000 or more already because the layer seedvalue has been only incrased a little bit
        'but it is not possible

        Dim bInEditSession As Boolean
        Dim pUniqueIDTable As ITable
        Dim i As Integer
        Dim pEditWorkspace As IWorkspaceEdit = Nothing
        Dim iReturn As Integer
        Dim pRow As IRow = Nothing
        Dim pCursor As ICursor = Nothing
        Dim layerKeysFldNdx As Int64
        Dim uniqueIdFldNdx As Int64
        Dim pNodeList As XmlNodeList
        Dim sLayerKey As String
        Dim key As String
        Dim nSeed As Double
        Dim sWhere As String
        Dim pQFilter As IQueryFilter = Nothing
        Const ksScale As Double = 10000000
        ' The range number is scaled by ten million. For example, nRID 3 with Value 250 gives a
        ' seed of 30000250, and nRID 0 leaves 250.
        nRID = nRID * ksScale
        iReturn = 0

        Try
            ' Without a node, the LayerKeys of the current configuration is used.
            If pLayerKeysNode Is Nothing Then
                pLayerKeysNode = Me.XMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & strConfigNodeName & "/" & ApConfigWork.K_LayerKeys)
            End If
            If Not pLayerKeysNode Is Nothing Then

                pUniqueIDTable = Me.pUtils.GetpTableInWorkspace(pWorkspace, UniqueIdTableName)
                If Not pUniqueIDTable Is Nothing Then

                    'uid tables exists
                    layerKeysFldNdx = pUniqueIDTable.FindField(LayerKeyFld)
                    uniqueIdFldNdx = pUniqueIDTable.FindField(UniqueIdFld)
                    ' If either field is missing, the method returns -1 without writing anything.
                    If layerKeysFldNdx < 0 Or uniqueIdFldNdx < 0 Then
                        iReturn = -1
                        GoTo UpdateUniqueIDTableSeed_End
                    End If
                    ' Only remote geodatabases are wrapped in an edit session started here. Local
                    ' workspaces are written directly and treated as already in session.
                    If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then

                        pEditWorkspace = pWorkspace
                        If pEditWorkspace.IsBeingEdited Then
                            bInEditSession = True
                        Else
                            bInEditSession = False
                            pEditWorkspace.StartEditing(False)
                        End If
                    Else
                        bInEditSession = True
                    End If

                    pNodeList = pLayerKeysNode.ChildNodes
                    Dim pNode As Xml.XmlNode
                    For i = 0 To pNodeList.Count - 1
                        pNode = pNodeList.Item(i)
                        Dim pAttr1 As XmlAttribute
                        Dim pAttrs1 As XmlAttributeCollection
                        key = ""
                        sLayerKey = ""
                        pAttrs1 = pNode.Attributes
                        If pAttrs1 Is Nothing Then
                        Else
                            For Each pAttr1 In pAttrs1
                                Select Case pAttr1.Name
                                    Case ApConfigWork.K_Name
                                        sLayerKey = pAttr1.Value
                                    Case ApConfigWork.K_Value
                                        key = pAttr1.Value
                                End Select
                            Next
                        End If
                        ' A child is used only when it has a Name, and a Value that IsNumeric
                        ' accepts.
                        If key <> "" And sLayerKey <> "" And IsNumeric(key) Then
                            sWhere = LayerKeyFld & "='" & Replace(sLayerKey, "'", "''") & "'"
                            pQFilter = New QueryFilter
                            pQFilter.WhereClause = sWhere
                            pCursor = pUniqueIDTable.Search(pQFilter, False)
                            If Not pCursor Is Nothing Then
                                pRow = pCursor.NextRow
                                'Add the new layerkey to the uid table
                                If pRow Is Nothing Then
                                    pRow = pUniqueIDTable.CreateRow

                                    nSeed = CDbl(key)
                                    nSeed = nRID + nSeed

                                    pRow.Value(layerKeysFldNdx) = sLayerKey
                                    pRow.Value(uniqueIdFldNdx) = nSeed
                                    pRow.Store()
                                    iReturn = iReturn + 1

                                End If
                            Else

                            End If
                        Else

                        End If

                    Next

                    ' The OTHERS row is shifted by the same offset. An empty value becomes the
                    ' offset itself, for example 30000000 for nRID 3.
                    sWhere = LayerKeyFld & "='OTHERS'"
                    pQFilter = New QueryFilter
                    pQFilter.WhereClause = sWhere
                    pCursor = pUniqueIDTable.Search(pQFilter, False)
                    If Not pCursor Is Nothing Then
                        pRow = pCursor.NextRow

                        If Not pRow Is Nothing Then
                            If "" & pRow.Value(uniqueIdFldNdx) = "" Then

                                pRow.Value(uniqueIdFldNdx) = nRID
                            Else
                                pRow.Value(uniqueIdFldNdx) = nRID + pRow.Value(uniqueIdFldNdx)
                            End If
                            pRow.Store()
                        End If
                    End If

                    If bInEditSession Then

                    Else

                        ' Saves and ends the session this method started.
                        pEditWorkspace.StopEditing(True)
                    End If
                Else
                    'Do not update unique ids if the table not exists
                End If


            End If
            GoTo UpdateUniqueIDTableSeed_End

        Catch ex As System.Exception
            ApConfigBasic.write2Log("UpdateUniqueIDTableSeed: " & ex.ToString)
            iReturn = -100
        Finally
            If pCursor Is Nothing Then
            Else
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If


            If pEditWorkspace Is Nothing Then
            Else


                ' In Finally, a session started here and still open is saved and closed, even
                ' after an error.
                If bInEditSession Then

                ElseIf pEditWorkspace.IsBeingEdited Then

                    pEditWorkspace.StopEditing(True)
                End If

            End If
            If pQFilter Is Nothing Then
            Else
                Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
            If pRow Is Nothing Then
            Else
                Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
        End Try
UpdateUniqueIDTableSeed_End:
        Return iReturn

    End Function

#End Region
#Region "******Application UI Section******************************"

    ''' <summary>
    ''' Shows a message in the status bar's first pane, getting the bar from the application when
    ''' none is cached and making it visible. Errors are ignored.
    ''' </summary>
    Public Sub SetMsg(ByVal strMsg As String)
        Try
            If Me.pStatusBar Is Nothing Then
                If Me.m_pApp Is Nothing Then
                Else
                    Me.pStatusBar = Me.m_pApp.StatusBar
                End If

            Else

            End If

            If Me.pStatusBar Is Nothing Then
            Else
                If Me.pStatusBar.Visible = False Then
                    Me.pStatusBar.Visible = True
                End If
                Me.pStatusBar.Message(0) = strMsg

            End If
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads a configuration's LocationType parameter: the VECTOR child for TargetType 0, otherwise
    ''' RASTER, with names matched case-insensitively. A missing child gives 0. A missing
    ''' LocationType node throws, and 1 is returned.
    ''' </summary>
    Public Function GetLocationType(ByVal sConfig As String, ByVal TargetType As Integer) As Integer
        Dim pNodeList As XmlNodeList
        Dim pNode As XmlNode
        Dim ii As Integer
        Dim iii As Integer
        Try
            pNodeList = GetProgramParamNode(sConfig, "LocationType", "", False).ChildNodes

            For ii = 0 To pNodeList.Count - 1
                pNode = pNodeList.Item(ii)
                If TargetType = 0 Then
                    If UCase(pNode.Name) = "VECTOR" Then
                        iii = CInt(pNode.InnerText)
                        Exit For
                    End If
                Else
                    If UCase(pNode.Name) = "RASTER" Then
                        iii = CInt(pNode.InnerText)
                        Exit For
                    End If
                End If
            Next
        Catch ex As System.Exception
            iii = 1
            ApConfigBasic.write2Log("GetLocationType,-3710 " & ex.Message)
        End Try
        GetLocationType = iii
    End Function

    ''' <summary>
    ''' Returns the configuration's MapViews node. A name that already contains the root is used as
    ''' a path prefix.
    ''' </summary>
    Public Function GetMapViewsNode(ByVal sConfig As String) As XmlNode
        Dim s As String

        Try

            If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig & "/" & ApConfigWork.K_MapViews
            Else
                s = ApConfigWork.K_RootNodeName _
                    & "/" & sConfig & "/" & ApConfigWork.K_MapViews

            End If

            GetMapViewsNode = Me.XMLMgr.GetNodeByName(s)
            Exit Try

        Catch ex As System.Exception
            GetMapViewsNode = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the configuration's TemplateView node, or Nothing on error.
    ''' </summary>
    Public Function GetTemplateViewNode(ByVal sConfig As String) As XmlNode
        Dim s As String

        Try

            If sConfig = "" Then sConfig = ApConfigWork.K_DefaultNodeName
            If InStr(sConfig, ApConfigWork.K_RootNodeName) > 0 Then
                s = sConfig & "/" & ApConfigWork.K_TemplateView
            Else
                s = ApConfigWork.K_RootNodeName & "/" & sConfig & "/" & ApConfigWork.K_TemplateView

            End If

            GetTemplateViewNode = Me.XMLMgr.GetNodeByName(s)

            Exit Try

        Catch ex As System.Exception
        End Try

    End Function

    ''' <summary>
    ''' These three wrap ApConfigBasic's shared log state, which is global to the process.
    ''' </summary>
    Public Function LogFileOpened() As Boolean
        Return ApConfigBasic.LogFileOpened
    End Function

    Public Function LogFileName() As String
        Return ApConfigBasic.LogFileName
    End Function
    Public Function OpenLogFile(ByVal LogFileHD As String _
                                , Optional ByVal FilePath As String = "" _
                                , Optional ByVal bAddTime As Boolean = False) As Boolean
        Return ApConfigBasic.OpenLogFile(LogFileHD, FilePath, bAddTime)
    End Function

    ''' <summary>
    ''' Maps a requested enable flag to the ArcGIS extension state value.
    ''' </summary>
    Private Function StateCheck(ByVal requestEnable As Boolean) As ESRI.ArcGIS.esriSystem.esriExtensionState
        If requestEnable Then Return esriExtensionState.esriESEnabled
        Return esriExtensionState.esriESDisabled
    End Function

    ''' <summary>
    ''' Reads the configuration's debug parameter, from the map view when a map is named. Text that
    ''' cannot be parsed gives 0. With no configuration, or an empty value, it returns the global
    ''' ProgDebugLevel.
    ''' </summary>
    Public Function GetProgDebug(Optional ByVal sConfig As String = "", Optional ByVal MapName As String = "") As Integer
        Dim sDebug As String = ""
        Try
            If sConfig <> "" And MapName <> "" Then
                ' A read with a map name can copy the debug node into the map view.
                sDebug = GetProgramParam(sConfig, Me.sDebugNodeName, MapName)

            ElseIf sConfig <> "" Then
                sDebug = GetProgramParam(sConfig, Me.sDebugNodeName)
            Else

            End If
            If Not sDebug Is Nothing AndAlso sDebug <> "" Then
                If Integer.TryParse(sDebug, GetProgDebug) = False Then
                    GetProgDebug = 0
                End If


            Else
                GetProgDebug = ApConfigBasic.ProgDebugLevel
            End If
        Catch ex As System.Exception

        End Try

    End Function


    ''' <summary>
    ''' Writes the debug value into an existing debug node without creating one or changing the
    ''' global level. It returns iDebug, or its negative after an exception.
    ''' </summary>
    Public Function SetProgDebug(ByVal iDebug As Integer, ByVal sConfig As String, Optional ByVal MapName As String = "") As Integer
        Dim pNode As XmlNode = Nothing
        Try
            If sConfig <> "" And MapName <> "" Then
                pNode = GetProgramParamNode(sConfig, Me.sDebugNodeName, MapName, False)
            ElseIf sConfig <> "" Then
                pNode = GetProgramParamNode(sConfig, Me.sDebugNodeName, , False)
            Else

            End If
            If pNode Is Nothing Then
            Else
                ' The integer is converted to text and becomes the node's content.
                pNode.InnerXml = iDebug
            End If
            Return iDebug
        Catch ex As System.Exception
            ApConfigBasic.write2Log("ProgworkMgr.SetProgDebug: " & ex.Message)
            Return -1 * iDebug
        Finally
            pNode = Nothing
        End Try

    End Function

#End Region

    ' Names part 004 uses.
    ''' <summary>The unique ID tables with the ID name field named too (the layer key table's IDNAME field).</summary>
    Public Sub CreateUniqueIdTables(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal UniqueIdTableName As String, ByVal LayerKeyTableName As String,
                                    ByVal LayerKeyFld As String, ByVal UniqueIdFld As String, ByVal LayerNameFld As String, ByVal sConfigName As String, ByVal IDNameFld As String)
        ' Forwards to the seven-argument overload.
        CreateUniqueIdTables(pWorkspace, UniqueIdTableName, LayerKeyTableName, LayerKeyFld, UniqueIdFld, LayerNameFld, sConfigName)
    End Sub
    ''' <summary>The configuration's XML manager (XMLMgr).</summary>
    Public ReadOnly Property pXMLMgr() As ApXmlMgr
        Get
            Return Me.XMLMgr
        End Get
    End Property
    ''' <summary>The debug level of the configuration (GetProgDebug).</summary>
    Public ReadOnly Property iProgDebug() As Integer
        Get
            ' With no arguments, this returns the global debug level.
            Return GetProgDebug()
        End Get
    End Property
    ''' <summary>The name of the unique ID table (E_HYDROIDTABLENAME) or of the layer key table (E_LAYERKEYTABLENAME).</summary>
    Public Function GetAppConst(ByVal lngIndex As ApConfigWork.ApProgConstants) As String
        ' Returns the configured unique-ID or layer-key table name. Any other value gives "".
        Select Case lngIndex
            Case ApConfigWork.ApProgConstants.E_HYDROIDTABLENAME
                Return GetResString(ApConfigWork.ApKeyConstants.E_UniqueIdTable)
            Case ApConfigWork.ApProgConstants.E_LAYERKEYTABLENAME
                Return GetResString(ApConfigWork.ApKeyConstants.E_LayerKeyTable)
        End Select
        Return ""
    End Function

End Class

End Namespace
