' Adds an ArcMap command that opens the Arc Hydro flow accumulation tool as a modal dialog
' prefilled with the FlowDirGrid and FlowAccGrid layer names. OnCreate must run first, since it
' stores the application that OnClick uses for the extension lookup and as the dialog's parent
' window. OnClick checks in turn for a saved document, a Spatial Analyst license and the tool, and
' stops at the first failure. When the dialog call leaves its result flag True, the configuration
' entries for the same two names are copied into the project configuration of the current map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<ComClass(FlowAccumulation.ClassId, FlowAccumulation.InterfaceId, FlowAccumulation.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.FlowAccumulation")> _
Public NotInheritable Class FlowAccumulation : Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "fdbf2c1d-3bc3-4f56-a6be-6f1171d1058e"
    Public Const InterfaceId As String = "c72d704f-0e4d-473f-9f40-0da851995576"
    Public Const EventsId As String = "74054c88-03d0-4f5a-ad33-719da322347d"
#End Region

    ''' <summary>
    ''' Stays Nothing until OnCreate receives a non-null hook, and OnClick reads it without
    ''' checking.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, so the ClassId above yields
        ' HKEY_CLASSES_ROOT\CLSID\{fdbf2c1d-3bc3-4f56-a6be-6f1171d1058e}, the key that MxCommands
        ' registers the command under.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    Public Sub New()
        MyBase.m_category = "GARNEMEX-GeoHMS" 'localizable text 
        MyBase.m_caption = "Flow Accumulation"  'localizable text 
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Yields "GARNEMEX-GeoHMS_Flow Accumulation".
        MyBase.m_name = (MyBase.m_category & "_") + MyBase.m_caption   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' The cast comes before the ArcMap test, so a hook that is not an IApplication throws
            ' here, while a Nothing hook leaves both m_application and m_enabled untouched.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim msg As String
        Try
            'check current workspace first before continuing
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) Then
                msg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' msg starts as Nothing and is filled by this call; Visual Basic treats a Nothing
            ' string as equal to "", so either value means the command goes on.
            RasterHelper.CheckSpatialAnalystLicense(msg)
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim pUID As New ESRI.ArcGIS.esriSystem.UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' If the extension is not found, the next line dereferences Nothing and the outer
            ' Catch reports it.
            Dim pGPExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
            Dim pToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pGPExtension.ArcToolbox
            Dim pFlowAccToolkit As ESRI.ArcGIS.Geoprocessing.IGPTool
            ' A lookup that throws is swallowed, so it and a Nothing result both reach the single
            ' not-found message below.
            Try
                pFlowAccToolkit = pToolbox.GetToolbyNameString("FlowAccumulation_archydro")
            Catch ex As Exception
            End Try

            If pFlowAccToolkit Is Nothing Then
                MsgBox("FlowAccumulation tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pcmdhlpr As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2 = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass()
            pcmdhlpr.SetTool(pFlowAccToolkit)

            ' The same list supplies the first and second parameter values of the dialog and,
            ' afterwards, the layer names whose configuration entries are copied.
            Dim lyrnames As New List(Of String)
            lyrnames.Add("FlowDirGrid")
            lyrnames.Add("FlowAccGrid")

            Dim params As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
            For Each layer As String In lyrnames
                params.Add(layer)
            Next
            pFlowAccToolkit.Validate(params, False, Nothing)

            Dim res As Boolean = True 'default change in environments
            ' The dialog blocks with ArcMap's main window as its owner, and res as this call
            ' leaves it alone decides whether the configuration is copied.
            pcmdhlpr.InvokeModal(m_application.hWnd, params, res, Nothing)
            Const configfile As String = "BrinoDor.xml"
            If res Then
                ApConfig.initConfig(configfile, False, "Ap", 0, "")
                Dim sConfigNodeName As String = ApConfig.ConfigNodeName(configfile)
                ' An empty node name from the file falls back to GeoHMSConfig.
                If sConfigNodeName = "" Then sConfigNodeName = "GeoHMSConfig"
                Dim pMap As ESRI.ArcGIS.Carto.IMap = ApConfigWork.pApProgMgr.pMap
                ' With no current map, nothing is copied.
                If Not pMap Is Nothing Then
                    Dim mapname As String = pMap.Name
                    mapname = ApConfigWork.pApProgMgr.GetXMLMapName(mapname)
                    HMSConfig.CopyApLayerConfigNodes(lyrnames, mapname, HMSConfig.C_HydroConfigNodeName, sConfigNodeName, True)
                End If
            End If
        Catch ex As Exception
            ' Any exception from the steps above, such as a missing extension, ends here as a
            ' message box with the full exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
