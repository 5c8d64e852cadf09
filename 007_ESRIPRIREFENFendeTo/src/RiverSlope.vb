' Adds an ArcMap command that opens the dialog of the GeoHMS geoprocessing tool named
' RiverSlope_geohms. COM registration places the class in the ArcMap commands category so it can
' be added to a toolbar. OnCreate keeps the application hook and enables the command only inside
' ArcMap. OnClick, which needs that hook, finds the ArcToolbox extension, looks up the tool by
' name and hands it to a tool-command helper, or shows a message when the tool is not loaded.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass(RiverSlope.ClassId, RiverSlope.InterfaceId, RiverSlope.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.RiverSlope")> _
Public NotInheritable Class RiverSlope : Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9E1DA7FC-A76D-4035-8B1E-094BA553292A"
    Public Const InterfaceId As String = "14C8CC50-C4F3-4D84-8DA9-CA0F601875BF"
    Public Const EventsId As String = "822D3C61-7821-4350-AD0E-9D082136E7FC"
#End Region

#Region "Component Category Registration"
    <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid}
        ' using the GUID given by ClassId in the ComClass attribute.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Set only in OnCreate; if the hook was Nothing it stays Nothing, and the first use in OnClick
    ''' fails into the outer handler.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.m_category = "GARNEMEX-GeoHMS" 'localizable text 
        MyBase.m_caption = "River Slope"
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Gives "GARNEMEX-GeoHMS_River Slope"; renaming the caption changes this id.
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption 'unique id, non-localizable (e.g. MyCategory_MyCommand)

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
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
        Try
            Dim tool As IGPTool
            Dim gpTools As IArcToolbox
            Dim tbExtension As IArcToolboxExtension
            Dim extensionUID As UID = New UIDClass
            ' The UID holds a ProgID, which names the ArcToolbox extension instead of giving its
            ' GUID.
            extensionUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            tbExtension = CType(m_application.FindExtensionByCLSID(extensionUID), IArcToolboxExtension)
            gpTools = tbExtension.ArcToolbox
            Try
                ' A lookup that throws is swallowed so that it leads to the same not-found message
                ' as a Nothing result.
                tool = gpTools.GetToolbyNameString("RiverSlope_geohms")
            Catch ex As Exception
            End Try
            If tool Is Nothing Then
                Dim msg As String = "RiverSlope tool not found. Please add GeoHMS Tools to the toolbox and try again!"
                MsgBox(msg)
                Exit Sub
            End If
            ' SetTool must come before Invoke, which then opens the tool's dialog for the user to
            ' fill in.
            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass
            gpHelper.SetTool(tool)
            gpHelper.Invoke(Nothing)

        Catch ex As Exception
            ' Any failure in the chain above, such as a missing hook or extension, is shown with
            ' its full exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
