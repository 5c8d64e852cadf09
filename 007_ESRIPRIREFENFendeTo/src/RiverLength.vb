' ArcMap command that launches the geoprocessing tool RiverLength_geohms from ArcToolbox.
' Registration hooks place the class in the ArcMap command category; OnCreate stores the hook and
' enables the command only for ArcMap, and OnClick locates the toolbox, fetches the tool by name
' and runs it through a tool command helper.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework

<ComClass("21212218-B1A4-4584-B56F-5F3FC7B9C783", "4206A770-A596-4F52-BB53-13B70719D5EB", "CE96DF62-46D8-436A-9D43-B83EC4FC4839"), _
ProgId("ESRI.PRIREFEN.FendeTo.RiverLength")> _
Public NotInheritable Class RiverLength
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "21212218-B1A4-4584-B56F-5F3FC7B9C783"
    Public Const InterfaceId As String = "4206A770-A596-4F52-BB53-13B70719D5EB"
    Public Const EventsId As String = "CE96DF62-46D8-436A-9D43-B83EC4FC4839"
#End Region

#Region "COM Registration"
    '''<summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Invoked by COM registration to register the class GUID under the ArcMap command
        ' category.
        ArcGISCategoryRegistration(registerType)
    End Sub

    '''<summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces yield literal braces around the GUID in the CLSID key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Stored by OnCreate; OnClick uses it to find the ArcToolbox extension.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS" 'localizable text 
        m_caption = "River Length" 'localizable text
        m_message = m_caption 'localizable text 
        m_toolTip = m_caption 'localizable text 
        ' Category and caption joined by an underscore form the command's unique name.
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A missing hook leaves the application reference Nothing and does not touch the enabled
        ' flag.
        If (hook Is Nothing) Then
            Exit Sub
        End If
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The UID holds the extension's ProgID string, which the application resolves to the
            ' toolbox extension.
            Dim pArcToolboxExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGppTools As ESRI.ArcGIS.Geoprocessing.IGPTool = Nothing
            ' Exceptions from the lookup are swallowed so that a tool which cannot be found falls
            ' through to the Nothing check below.
            Try
                pGppTools = pArcToolbox.GetToolbyNameString("RiverLength_geohms")
            Catch ex As Exception
            End Try
            If pGppTools Is Nothing Then
                MsgBox("RiverLength tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pGPToolHelper As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper
            pGPToolHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass
            ' The helper is bound to the found tool before being invoked.
            pGPToolHelper.SetTool(pGppTools)
            pGPToolHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure, including a Nothing extension, is reported with the full
            ' exception text.
            MsgBox(ex.ToString)
        End Try

    End Sub
End Class
