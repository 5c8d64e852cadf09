' ArcMap command that opens the GeoHMS "AddLatitudeLongitude_geohms" geoprocessing tool. The
' registration functions add the command's CLSID key to the ArcMap commands category. OnCreate
' keeps the application and enables the command only inside ArcMap. OnClick gets the ArcToolbox
' extension, looks the tool up by name and runs it through a GP tool command helper.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.PRIREFEN.ApFramework


<ComClass(AddLatLong.ClassId, AddLatLong.InterfaceId, AddLatLong.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.AddLatLong")> _
Public NotInheritable Class AddLatLong
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "55566f3b-7ca4-432b-ba56-7a040ebdd854"
    Public Const InterfaceId As String = "d5e875a3-8932-4c51-9a60-e866fb70baed"
    Public Const EventsId As String = "8afeae85-b162-4931-a802-6b590af9173b"

#Region "COM Registration Function(s)"
    <ComVisible(False), ComRegisterFunction()> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces emit literal braces, giving HKEY_CLASSES_ROOT\CLSID\{guid} for this
        ' type's GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Private m_application As IApplication
    Public Sub New()
        MyBase.New()
        Me.m_category = "GARNEMEX-GeoHMS"
        Me.m_caption = "Add Latitude Longitude"
        Me.m_message = Me.m_caption
        Me.m_toolTip = Me.m_caption
        ' Joins category and caption, giving "GARNEMEX-GeoHMS_Add Latitude Longitude".
        Me.m_name = Me.m_category & "_" & Me.m_caption

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, m_application stays Nothing and the enabled flag keeps its default.
        If hook Is Nothing Then
            Exit Sub
        End If

        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            Me.m_enabled = True
        Else
            Me.m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pGPTool As ESRI.ArcGIS.Geoprocessing.IGPTool

        Try

            ' Get the Toolbox
            '**** Don't use an Id string with a colon in it!
            Dim pUID As UID = New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim ext As IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
            Dim arcTB As IArcToolbox = ext.ArcToolbox

            ' Lookup errors are swallowed so that a missing tool falls through to the Nothing
            ' check below.
            Try
                ' Get the tool
                pGPTool = arcTB.GetToolbyNameString("AddLatitudeLongitude_geohms")

            Catch ex As Exception

            End Try

            If pGPTool Is Nothing Then
                MsgBox("AddLatitudeLongitude_geohms tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If
            ' Create the tools command helper
            Dim pGPToolCommandHelper As IGPToolCommandHelper
            pGPToolCommandHelper = New GPToolCommandHelper
            pGPToolCommandHelper.SetTool(pGPTool)

            ' Runs the tool through the helper with no parameter array supplied.
            pGPToolCommandHelper.Invoke(Nothing)

        Catch ex As Exception
            ' Shows the full exception text, including the stack trace.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
