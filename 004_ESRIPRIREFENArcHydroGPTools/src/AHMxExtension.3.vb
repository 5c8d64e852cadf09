' Registers an ArcMap extension that, on startup, keeps the application, its map document and
' focus map, and hooks document and active-view events. On document save it may set up the Arc
' Hydro environment. Startup must run before Save or LogMessage, because both read the application
' reference that Startup stores; Shutdown drops that reference. Save first reads a
' CreateGPConfigOnSave setting from the tools' XML file, and unless that setting is numerically
' zero, it needs ArcToolbox to expose the CreateArcHydroConfig_archydro tool before it sets up the
' environment. Nothing is read from or written to the document stream.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

<ComClass("3831b5ef-d68f-4851-96e9-12fe5cc721b1", "df6405b7-7d04-4c5c-bc7f-7acf77d6c05c", "25ab6afa-5cff-4b2e-89c4-9ec5fa715787")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHMxExtension")> Partial Public Class AHMxExtension
    Implements ESRI.ArcGIS.esriSystem.IExtension
    Implements ESRI.ArcGIS.esriSystem.IPersistVariant

#Region "ArcGIS Component Category Registration"

    ''' <summary>
    ''' Runs when the assembly is registered for COM, and adds the class to ArcMap's extension
    ''' component category so ArcMap loads it.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
      Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so a GUID g yields HKEY_CLASSES_ROOT\CLSID\{g}
        ' with literal braces around it.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Unregister(regKey)
    End Sub

#End Region
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
    End Sub

#Region "Fields & Properties"
    Private m_activeViewEvents As ESRI.ArcGIS.Carto.IActiveViewEvents_Event = Nothing
    Private m_descriptionBar As System.Windows.Forms.MenuStrip = Nothing
    Private m_commandModeButton As System.Windows.Forms.ToolStripMenuItem = Nothing
    Private m_showCoordsButton As System.Windows.Forms.ToolStripMenuItem = Nothing
    Private m_showMeasureButton As System.Windows.Forms.ToolStripMenuItem = Nothing
#End Region

#Region "Document Events"
    Private Sub OnOpenDocument()
    End Sub

    Private Sub OnNewDocument()
    End Sub

    Private Sub OnCloseDocument()
    End Sub

    Private Sub OnFocusMapChanged()
    End Sub

    Private Sub OnViewRefreshed()
    End Sub

#End Region

#Region "Implemented Interfaces and Members"
#Region "_DAMDAMExtension Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            ' The framework gets this string as the extension's name, and it differs from the
            ' class name, so lookups by name must use this exact value.
            Return "AGMxExtension"
        End Get
    End Property

    Public Sub Shutdown() Implements _
      ESRI.ArcGIS.esriSystem.IExtension.Shutdown

        ' Releases the references taken in Startup; Save and LogMessage dereference m_app, so they
        ' must not run after this.
        m_docEvents = Nothing
        m_app = Nothing
    End Sub

    Public Sub Startup(ByRef initializationData As Object) Implements _
       ESRI.ArcGIS.esriSystem.IExtension.Startup

        'Trap Error
        Try
            ' TryCast gives Nothing instead of throwing when the host passes something other than
            ' IApplication; the later m_app.Document call then throws, and the outer catch ends
            ' Startup silently without hooking any events.
            m_app = TryCast(initializationData, ESRI.ArcGIS.Framework.IApplication)
            ' If the shared configuration cannot be set, IsArcMap records that the code is not
            ' running inside ArcMap, and startup continues.
            Try
                ApConfigGP.IsArcMap = True
                ApConfig.pApp = m_app
            Catch ex As Exception
                ApConfigGP.IsArcMap = False
            End Try
            ' The document and focus map are captured before the event hookups, which receive the
            ' document.
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap

            Call SetUpDocumentEvent(m_doc)

            Call SetUpActiveViewEvent(m_doc)

        Catch ex As Exception
        End Try

    End Sub

    Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements _
        ESRI.ArcGIS.esriSystem.IPersistVariant.ID
        Get
            Dim enumID As UID
            enumID = New UID()
            ' Format "B" gives the hyphenated GUID wrapped in braces, so the persistence ID
            ' matches the CLSID this class registers.
            enumID.Value = Me.GetType().GUID.ToString("B")
            Return enumID
        End Get
    End Property

#End Region

#Region "IPersistVariant Members"
    Public Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements _
        ESRI.ArcGIS.esriSystem.IPersistVariant.Load

        ' The stream is released without being read; this matches Save, which writes nothing to
        ' it.
        Marshal.ReleaseComObject(Stream)    'not going to use it

    End Sub

    Public Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements _
        ESRI.ArcGIS.esriSystem.IPersistVariant.Save

        ' Any failure below is reported to the status bar through LogMessage and is not raised to
        ' ArcMap.
        Try
            Dim bWriteConfig As Boolean = True
            Try
                Dim sApHydroToolsFile As String           'Ap program/toolbar file name
                sApHydroToolsFile = ApConfigBasic.getAppPath() + "ArcHydroTools.xml"

                Dim m_pAHDoc As New Xml.XmlDocument
                m_pAHDoc.Load(sApHydroToolsFile)
                Dim pFile As Xml.XmlNode

                'check if CreateGPConfigOnSave is off
                pFile = Nothing

                If Not m_pAHDoc Is Nothing Then
                    pFile = m_pAHDoc.SelectSingleNode("//HydroConfig/ProgParams/CreateGPConfigOnSave")
                End If
                If Not pFile Is Nothing Then
                    Dim snextVol As String
                    snextVol = pFile.InnerText
                    ' Only a numeric value equal to 0 turns generation off; a missing node,
                    ' non-numeric text, or "1" all leave bWriteConfig True.
                    If IsNumeric(snextVol) Then
                        If CInt(snextVol) = 0 Then
                            bWriteConfig = False
                        End If
                    End If
                End If
                m_pAHDoc = Nothing
            Catch ex As Exception
                ' A missing or unreadable settings file is treated as permission to write the
                ' configuration.
                bWriteConfig = True
            End Try

            If bWriteConfig Then

                Dim p_gpMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor

                Dim eventUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
                eventUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

                Dim tbExt As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
                tbExt = CType(m_app.FindExtensionByCLSID(eventUID), ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension)

                Dim arcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
                arcToolbox = tbExt.ArcToolbox


                Dim gpTool As IGPTool
                Try
                    ' A failed lookup is swallowed, so gpTool stays Nothing and the save skips
                    ' setup quietly; the tool object serves only as this presence check.
                    gpTool = arcToolbox.GetToolbyNameString("CreateArcHydroConfig_archydro")
                Catch ex As Exception
                End Try

                If gpTool Is Nothing Then Exit Sub

                p_gpMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
                p_gpMouseCursor.SetCursor(2)
                Dim sErrorString As String
                ' Status pane 0 shows progress while the environment is set, and it is cleared
                ' afterwards even when an error string came back.
                m_app.StatusBar.Message(0) = "Setting Arc Hydro Environment..."
                ApConfigGP.SetArcHydroEnvironment(m_app, sErrorString)
                If (sErrorString <> "") Then LogMessage(sErrorString.ToString())
                m_app.StatusBar.Message(0) = ""

            End If
        Catch ex As Exception
            LogMessage(ex.ToString())
        End Try

    End Sub

#End Region
#End Region
#Region "Convenience Methods"

#Region "System.Out"
    ''' <summary>
    ''' Status pane 0 is the only log output, so this needs m_app from Startup, and any later status
    ''' text overwrites the message.
    ''' </summary>
    Private Sub LogMessage(ByVal message As String)
        m_app.StatusBar.Message(0) = message

    End Sub
#End Region

#End Region


End Class
