' Adds an ArcMap command that opens the Arc Hydro flow direction tool as a modal dialog prefilled
' with HydroDEM and FlowDirGrid, the second being the grid name that the Flow Accumulation command
' passes first. OnCreate stores the application hook that OnClick later needs, so it must run
' before a click. OnClick stops with a message at the first of three failed checks (an unsaved
' document, a missing Spatial Analyst license, a missing tool) and otherwise shows the dialog.
' When the dialog's result flag comes back True, the configuration entries for both names are
' copied into the project configuration of the current map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<ComClass(FlowDirection.ClassId, FlowDirection.InterfaceId, FlowDirection.EventsId), _
   ProgId("ESRI.PRIREFEN.FendeTo.FlowDirection")> _
Public NotInheritable Class FlowDirection : Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "f1be1519-b1be-40f4-ad0a-49946423a6f0"
    Public Const InterfaceId As String = "a31dcedf-11b0-4d46-9256-c93fdd8d695d"
    Public Const EventsId As String = "b4ba983e-8339-4424-9eaf-e67b942e6891"
#End Region

    ''' <summary>
    ''' Set only by OnCreate, it supplies the extension lookup and the dialog's owner window in
    ''' OnClick.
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
        ' "{{{0}}}" wraps the GUID in literal braces, giving
        ' HKEY_CLASSES_ROOT\CLSID\{f1be1519-b1be-40f4-ad0a-49946423a6f0} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
        
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' This builds the same key as registration, so the category entry added there is the one
        ' removed.
        MxCommands.Unregister(regKey)
        
    End Sub
#End Region

    Public Sub New()
        MyBase.m_category = "GARNEMEX-GeoHMS" 'localizable text 
        MyBase.m_caption = "Flow Direction"  'localizable text 
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Yields "GARNEMEX-GeoHMS_Flow Direction". The category is shared with Flow Accumulation.
        MyBase.m_name = (MyBase.m_category & "_") + MyBase.m_caption   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' A hook that does not implement IApplication throws on this cast before the ArcMap
            ' check runs.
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

            ' msg is only written by this call; if it stays Nothing, it compares equal to "" in
            ' Visual Basic and the command continues as if licensed.
            RasterHelper.CheckSpatialAnalystLicense(msg)
                If msg <> "" Then
                    MsgBox(msg, MsgBoxStyle.Information, m_caption)
                    Exit Sub
                End If

                Dim pUID As New ESRI.ArcGIS.esriSystem.UID
                pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
                ' The extension is looked up by a ProgID string, and a Nothing result makes the
                ' next line throw into the outer Catch.
                Dim pGPExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
                Dim pToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pGPExtension.ArcToolbox
                Dim pFlowDirToolkit As ESRI.ArcGIS.Geoprocessing.IGPTool
                ' Errors from the lookup are discarded, which leaves pFlowDirToolkit Nothing so
                ' that the check below shows the not-found message.
                Try
                    pFlowDirToolkit = pToolbox.GetToolbyNameString("Flowdirection_archydro")

                Catch ex As Exception

                End Try
                If pFlowDirToolkit Is Nothing Then
                    MsgBox("Flowdirection tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                    Exit Sub
                End If


                Dim pcmdhlpr As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2 = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass()
                pcmdhlpr.SetTool(pFlowDirToolkit)

                ' Order matters here: HydroDEM becomes the first parameter value and FlowDirGrid
                ' the second, and the same names select the configuration entries copied
                ' afterwards.
                Dim lyrnames As New List(Of String)
                lyrnames.Add("HydroDEM")
                lyrnames.Add("FlowDirGrid")

                Dim params As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                For Each layer As String In lyrnames
                    params.Add(layer)
                Next

                ' Validation runs on the prefilled values before the dialog opens, and the
                ' messages it could return are not read.
                pFlowDirToolkit.Validate(params, False, Nothing)

                Dim res As Boolean = True 'default change in environments
                ' The dialog is modal on ArcMap's main window, and res as set by this call gates
                ' the configuration block below.
                pcmdhlpr.InvokeModal(m_application.hWnd, params, res, Nothing)
                Const configfile As String = "BrinoDor.xml"
                If res Then
                    ' The configuration file is loaded here so that ConfigNodeName can read its
                    ' node name; an empty name falls back to GeoHMSConfig.
                    ApConfig.initConfig(configfile, False, "Ap", 0, "")
                    Dim sConfigNodeName As String = ApConfig.ConfigNodeName(configfile)
                    If sConfigNodeName = "" Then sConfigNodeName = "GeoHMSConfig"
                    Dim pMap As ESRI.ArcGIS.Carto.IMap = ApConfigWork.pApProgMgr.pMap
                    If Not pMap Is Nothing Then
                        Dim mapname As String = pMap.Name
                        ' The map's name is converted to the form used in the XML configuration
                        ' before it keys the copy.
                        mapname = ApConfigWork.pApProgMgr.GetXMLMapName(mapname)
                        HMSConfig.CopyApLayerConfigNodes(lyrnames, mapname, HMSConfig.C_HydroConfigNodeName, sConfigNodeName, True)
                    End If
                End If
        Catch ex As Exception
            ' Every failure above, including a missing extension or a configuration error, ends
            ' here with the full exception text shown.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
