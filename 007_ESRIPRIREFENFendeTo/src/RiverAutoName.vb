' ArcMap command that opens the geoprocessing tool registered as RiverAutoName_geohms from
' ArcToolbox. The COM registration hooks add the class to the ArcMap command category, OnCreate
' keeps the application hook and enables the command only inside ArcMap, and OnClick finds the
' toolbox extension, looks the tool up by name and invokes it through a tool command helper.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass("48AFD309-7BF3-4F73-9903-101346D5732B", "304C612A-61D2-4402-A1CB-1BB825949AAA", "CF35FF50-B1D0-4B07-89C0-9173A72C0874"), _
ProgId("ESRI.PRIREFEN.FendeTo.RiverAutoName")> _
Public NotInheritable Class RiverAutoName
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "48AFD309-7BF3-4F73-9903-101346D5732B"
    Public Const InterfaceId As String = "304C612A-61D2-4402-A1CB-1BB825949AAA"
    Public Const EventsId As String = "CF35FF50-B1D0-4B07-89C0-9173A72C0874"
#End Region

#Region "COM Registration"
    '''<summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Called during COM registration; the class GUID becomes a CLSID registry key that is
        ' registered as an ArcMap command.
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
        ' Double braces escape to literal braces, giving HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Set in OnCreate and read in OnClick to reach the toolbox extension.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS" 'localizable text 
        m_caption = "River Auto Name" 'localizable text
        m_message = m_caption 'localizable text 
        m_toolTip = m_caption 'localizable text 
        ' The name joins category and caption with an underscore.
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook the application reference stays Nothing and the enabled state is left as it
        ' is.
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
    'Open and run RiverAutoName Geoprocessing Tool
        Try
      Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
      pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
      ' The extension is found through a UID holding its ProgID string.
      Dim pArcToolboxExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
      Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pArcToolboxExtension.ArcToolbox
      Dim pGppTools As Geoprocessing.IGPTool = Nothing
      ' A lookup that throws is treated like one that returns Nothing, so a missing tool gives a
      ' hint instead of an exception.
      Try
        pGppTools = pArcToolbox.GetToolbyNameString("RiverAutoName_geohms")
      Catch ex As Exception
      End Try
      If pGppTools Is Nothing Then
        MsgBox("RiverAutoName tool not found. Please add GeoHMS Tools to the toolbox and try again!")
        Exit Sub
      End If

      Dim pGPToolHelper As Geoprocessing.IGPToolCommandHelper
      pGPToolHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass
      pGPToolHelper.SetTool(pGppTools)
      pGPToolHelper.Invoke(Nothing)
    Catch ex As Exception
      ' Any other failure, such as a missing toolbox extension, shows the full exception text.
      MsgBox(ex.ToString)
    End Try
    End Sub
End Class
