' Adds a menu command that opens the dialog of the GeoHMS geoprocessing tool
' "SubbasinParametersFromRaster_geohms" from ArcToolbox. The shared registration functions add the
' class's CLSID key to the ArcMap command category when the assembly is registered for COM, and
' remove it when it is unregistered. The constructor fills the captions that BaseCommand hands to
' ArcGIS. OnCreate keeps the application hook and enables the command only inside ArcMap. OnClick
' uses that stored hook to reach the ArcToolbox extension, find the tool by name and invoke it
' through a GPToolCommandHelper.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


<ComClass(SubbasinParamFromRaster.ClassId, SubbasinParamFromRaster.InterfaceId, SubbasinParamFromRaster.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.SubbasinParamFromRaster")> _
Public NotInheritable Class SubbasinParamFromRaster
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' "HKEY_CLASSES_ROOT\CLSID\{1ef1e1ed-4329-4762-9136-d89f0520db7b}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "GUIDs"
    Public Const ClassId As String = "1ef1e1ed-4329-4762-9136-d89f0520db7b"
    Public Const InterfaceId As String = "15094840-7e1e-4a61-8c39-6a396a4413e0"
    Public Const EventsId As String = "65e0f1ba-a91d-414d-9adb-98085eb3ffec"
#End Region

    Private m_application As IApplication

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    Public Sub New()
        MyBase.New()
        ' These inherited BaseCommand fields are what ArcGIS reads for the command's category,
        ' caption, status message and tooltip.
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Subbasin Parameters from Raster"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives the internal name "GARNEMEX-GeoHMS_Subbasin Parameters from Raster".
        m_name = MyBase.m_category & "_" & MyBase.m_caption

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Keeps the hook for OnClick, which looks up the ArcToolbox extension through it.
            m_application = hook

            ' Only an ArcMap hook enables the command; any other host leaves it disabled. A
            ' Nothing hook leaves m_enabled unchanged.
            If TypeOf hook Is IMxApplication Then m_enabled = True _
                Else m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try

            Dim theGPTool As IGPTool
            theGPTool = Nothing
            Dim toolId As UID = New UID()
            toolId.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The extension is looked up by its ProgID. If it cannot be cast, the next line raises
            ' an exception, and the outer Catch shows it.
            Dim Arctoolextension As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(toolId), IArcToolboxExtension)
            Dim m_ArcToolbox As IArcToolbox = Arctoolextension.ArcToolbox

            Try
                ' A failed lookup is ignored here, because the Nothing check below reports a
                ' missing tool with its own message.
                theGPTool = m_ArcToolbox.GetToolByNameString("SubbasinParametersFromRaster_geohms")
            Catch ex As Exception

            End Try
            If theGPTool Is Nothing Then
                MsgBox("SubbasinParametersFromRaster tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If
            Dim gpCommandHelper As IGPToolCommandHelper = New GPToolCommandHelper

            gpCommandHelper.SetTool(theGPTool)
            gpCommandHelper.Invoke(Nothing)
        Catch ex As Exception
            ' ex.ToString shows the full exception text, including the stack trace.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
