' An ArcMap toolbar command that, when clicked, looks up the geoprocessing tool named
' "GenerateCNGrid_geohms" through the ArcToolbox extension and opens it with a
' GPToolCommandHelper. COM registration places the class in the ArcMap commands category so it can
' be added to a toolbar. OnClick depends on OnCreate having stored the application hook, which it
' uses to reach the extension. If the tool cannot be found, the user gets a message instead.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem

<ComClass(GenerateCNGrid.ClassId, _
            GenerateCNGrid.InterfaceId, GenerateCNGrid.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.GenerateCNGrid")> _
Public NotInheritable Class GenerateCNGrid
    Inherits BaseCommand

    Private m_application As IApplication

#Region "COM GUIDs"

    ''' <summary>
    ''' These GUIDs fix the COM identity of the class; registrations made with other values would no
    ''' longer refer to it.
    ''' </summary>
    Public Const ClassId = "c438e426-3d67-4405-9ed8-e4714dc28b02"
    Public Const InterfaceId = "1caad837-6fd1-4fac-aca4-2612408b91d1"
    Public Const EventsId = "68f7ab75-454f-499c-846c-4e96dca2f70e"

#End Region

    'Use this sub to register with ArcObjects component categories
    <ComVisible(False)> _
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    'Use this sub to unregister with ArcObjects component categories
    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' The doubled braces are literal braces, giving a key such as
        ' "HKEY_CLASSES_ROOT\CLSID\{c438e426-...}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    'This sub is called when ArcMap inserts the command into a toolbar.
    Public Overrides Sub OnCreate(ByVal hook As Object)


        If Not hook Is Nothing Then
            ' If hook is Nothing this field stays Nothing, and a later click fails inside
            ' OnClick's outer Try, which shows the exception text.
            m_application = hook
            'Disable of not ArcMap
            If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Generate CN Grid" 'localizable text
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        ' Gives "GARNEMEX-GeoHMS_Generate CN Grid".
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    'This sub is called when this command is clicked.
    Public Overrides Sub OnClick()

        Try
            Dim pGPToolHelper As IGPToolCommandHelper
            Dim pArcToolboxMgmt As IArcToolbox
            Dim pTool As IGPTool
            Dim pArcToolboxExt As IArcToolboxExtension
            Dim pUID As New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            pArcToolboxExt = m_application.FindExtensionByCLSID(pUID)
            pArcToolboxMgmt = pArcToolboxExt.ArcToolbox

            Try
                ' A lookup exception is swallowed, so a missing tool leaves pTool as Nothing and
                ' leads to the message below instead of the raw exception text.
                pTool = pArcToolboxMgmt.GetToolbyNameString("GenerateCNGrid_geohms")
            Catch ex As Exception
            End Try

            If pTool Is Nothing Then
                MsgBox("GenerateCNGrid tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            ' SetTool must be called before Invoke, so the helper knows which tool to open.
            pGPToolHelper = New GPToolCommandHelper
            pGPToolHelper.SetTool(pTool)
            pGPToolHelper.Invoke(Nothing)
            Return
        Catch ex As Exception
            ' Any other failure in the lookup or launch is shown with its full exception text and
            ' is not rethrown.
            MsgBox(ex.ToString)
            Return
        Finally
        End Try

    End Sub

End Class
