' An ArcMap command button that opens the dialog of the GeoHMS geoprocessing tool
' "GageThiessenPolygon_geohms". COM registration places the class in the ArcMap commands category
' so ArcMap can list it. OnCreate stores the hook as the application and enables the button only
' inside ArcMap. OnClick uses that stored application to find the ArcToolbox extension, look up
' the tool by name and open its dialog, so OnCreate must have run with a hook first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass(GageThiessenPolygon.ClassId, GageThiessenPolygon.InterfaceId, GageThiessenPolygon.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.GageThiessenPolygon")> _
Public NotInheritable Class GageThiessenPolygon
    Inherits BaseCommand

    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the COM identity under which the command is
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "ea7cbc98-61a9-4c3a-b05d-7fdd336151ab"
    Public Const InterfaceId As String = "53c9dde4-bd1d-4c27-b055-79dee19b5339"
    Public Const EventsId As String = "5ecb78ac-25b6-4dcf-8f32-921a67564e25"

    'class members
    Private m_application As IApplication

    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces escape to literal braces, so the key ends in "CLSID\{ea7cbc98-...}",
        ' the standard registry form for a class ID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Gage Thiessen Polygon"
        m_message = Me.m_caption
        m_toolTip = Me.m_caption
        ' Gives "GARNEMEX-GeoHMS_Gage Thiessen Polygon".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnClick()
        Dim pGPtool As IGPTool = Nothing
        Try
            'open toolbox
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            ' Any failure here or below, such as the extension not being found, falls to the outer
            ' Catch, which shows the full exception text.
            Dim pArcToolboxExtension As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            Dim pArcToolbox As IArcToolbox = pArcToolboxExtension.ArcToolbox

            'get the tool
            Try
                ' The inner Catch swallows lookup errors, so a failed lookup leaves pGPtool as
                ' Nothing and gets the friendlier message below.
                pGPtool = pArcToolbox.GetToolbyNameString("GageThiessenPolygon_geohms")

            Catch ex As Exception

            End Try
            If pGPtool Is Nothing Then
                MsgBox("GageThiessenPolygon tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            'open the tool dialog
            Dim GPToolHelp As IGPToolCommandHelper = New GPToolCommandHelper
            GPToolHelp.SetTool(pGPtool)
            GPToolHelp.Invoke(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' CType throws if the hook does not implement IApplication; a null hook skips setup
            ' and leaves the default state.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

End Class
