Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Summary description for LongestFlowPath.
''' </summary>
<ComClass(LongestFlowPath.ClassId, LongestFlowPath.InterfaceId, LongestFlowPath.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.LongestFlowPath")> _
Public NotInheritable Class LongestFlowPath
    Inherits BaseCommand

    Public Const ClassId As String = "6FF0A871-7F14-4A52-8954-1A26B1C740BF"
    Public Const InterfaceId As String = "CCEA13F5-41DA-40BC-9259-A50C33065D63"
    Public Const EventsId As String = "D8E746B1-0BF4-4B07-9AAB-81C14D7E3F73"

    Private m_application As IApplication

    #Region "COM Registration Function(s)"
    ''' <summary>
    ''' This runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' category, which lets the command be added to toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ' Required for ArcGIS Component Category Registrar support
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so this gives for example
        ' "HKEY_CLASSES_ROOT\CLSID\{6FF0A871-7F14-4A52-8954-1A26B1C740BF}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Initializes a new instance of the <see cref="LongestFlowPath"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS" 'localizable text
        m_caption = "Longest Flowpath"  'localizable text - short text 
        m_message = m_caption  'localizable text - long text
        m_toolTip = m_caption 'localizable text
        ' This gives "GARNEMEX-GeoHMS_Longest Flowpath", the name the application uses to identify the
        ' command.
        m_name = m_category & "_" & m_caption 'unique name - cannot be changed

    End Sub

    ''' <summary>
    ''' Occurs when the tool is created. Use OnCreate to obtain the hook object and load resources dependent on the host application.
    ''' </summary>
    ''' <param name="hook">The host application.</param>
    ''' <remarks>At run time, this method is called by ArcMap when the tool is created. The hook parameter is a reference to the application.</remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, the application reference stays unset and m_enabled keeps its inherited
        ' value.
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                Me.m_enabled = True
            Else
                Me.m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Occurs when the tool is clicked. Use OnClick to handle the interactive behavior of the tool.
    ''' </summary>
    ''' <remarks>At run time, this method is called by ArcMap when the tool is clicked.</remarks>
    Public Overrides Sub OnClick()
        Try
            Dim extensionUid As UID = New UIDClass
            ' The ArcToolbox extension is found by its ProgID so that its toolbox can be searched
            ' for the tool by name.
            extensionUid.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim arcToolboxExtension As IArcToolboxExtension = CType(Me.m_application.FindExtensionByCLSID(extensionUid), IArcToolboxExtension)
            Dim arcToolbox As IArcToolbox = arcToolboxExtension.ArcToolbox

            Dim gpTool As IGPTool
            ' A failed lookup is swallowed so that a missing tool reaches the clearer message
            ' below rather than the generic handler.
            Try
                gpTool = arcToolbox.GetToolbyNameString("LongestFlowpath_geohms")
            Catch ex As Exception
                'Do nothing
            End Try

            If gpTool Is Nothing Then
                MsgBox("LongestFlowpath tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' The helper opens the dialog for the found tool, where the user sets its parameters
            ' and runs it.
            Dim helper As IGPToolCommandHelper = New GPToolCommandHelperClass
            helper.SetTool(gpTool)
            helper.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure is shown in full, including the stack trace.
            MsgBox(ex.ToString)
        End Try
    End Sub


End Class
