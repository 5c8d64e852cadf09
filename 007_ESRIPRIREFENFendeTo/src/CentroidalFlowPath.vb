' Adds an ArcMap command that opens the dialog of a centroidal longest flowpath geoprocessing
' tool. OnCreate stores the host application and enables the command only inside ArcMap. OnClick
' finds the ArcToolbox extension, looks the tool up by name and opens its dialog. Nothing runs
' after the dialog, and there are no saved-document or license checks. Any exception is reported
' through a message box with its full text.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst

<ComClass(CentroidalFlowPath.ClassId, CentroidalFlowPath.InterfaceId, CentroidalFlowPath.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.CentroidalFlowPath")> _
Public NotInheritable Class CentroidalFlowPath
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9F1D9019-B6A3-455A-96FC-DE8A2D3852C5"
    Public Const InterfaceId As String = "9F3E045F-A909-47E8-B0B3-D686B80E24AB"
    Public Const EventsId As String = "F063280C-22D6-4D12-9697-AA85D7521F34"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Builds HKEY_CLASSES_ROOT\CLSID\{class GUID}, where the doubled braces are literal, and
        ' registers it in the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Removes the same key from that category when the assembly is unregistered.
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' For example, this gives a command name of "GARNEMEX-GeoHMS_Centroidal Longest Flowpath".
    ''' </summary>
    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Centroidal Longest Flowpath"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
    End Sub


    ''' <summary>
    ''' This is set only in OnCreate. OnClick reads it without a Nothing check.
    ''' </summary>
    Private m_application As IApplication

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Any hook passed in must implement IApplication, because the cast comes before the
            ' ArcMap test.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            Dim UID As New ESRI.ArcGIS.esriSystem.UID
            UID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim ArcToolboxExe As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            ' If the extension is not found, reading ArcToolbox throws and the outer Catch reports
            ' the error.
            ArcToolboxExe = m_application.FindExtensionByCLSID(UID)
            Dim AToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            AToolbox = ArcToolboxExe.ArcToolbox
            Dim pGPTool2 As ESRI.ArcGIS.Geoprocessing.IGPTool
            ' An exception here is ignored, so a missing tool leaves pGPTool2 as Nothing and
            ' reaches the message below.
            Try
                pGPTool2 = AToolbox.GetToolbyNameString(C_TOOL_CENTROIDAL_FLOW_PATH & "_" & DataType.DATA_GEOHMS)
            Catch ex As Exception

            End Try

            'Check if the tool exists
            If (pGPTool2 Is Nothing) Then
                MsgBox(C_TOOL_CENTROIDAL_FLOW_PATH & " tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pToolHelper As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper
            pToolHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            ' The tool is set on the plain helper, and Invoke(Nothing) opens its dialog with no
            ' array and no success flag.
            pToolHelper.SetTool(pGPTool2)


            ' Open the dialog for user to change the parameter values
            pToolHelper.Invoke(Nothing)

        Catch ex As Exception
            ' Shows the full exception text with no caption.
            MsgBox(ex.ToString())
        End Try
    End Sub


#End Region


End Class
