' Adds an ArcMap command that opens a modal dialog for editing function parameter configurations.
' OnClick loads ApUtilitiesConfig.xml through ApConfig.init when it is not yet loaded, then sets
' up an ApNFrmConfig form, shows it and disposes of it after it closes.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApXMLCtrl
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
''' <summary>
''' The ComClass constants fix the COM identities under which ArcMap finds this command, so they
''' must not change between builds.
''' </summary>
<ComClass(ApFunctionConfig.ClassId, ApFunctionConfig.InterfaceId, ApFunctionConfig.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApFunctionConfig")> _
Public NotInheritable Class ApFunctionConfig
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "88277a52-b8fa-4155-b62c-6a22896e5e9c"
    Public Const InterfaceId As String = "6dd056ce-c8e5-4293-a953-60e0fc29dcc5"
    Public Const EventsId As String = "c2a58a8a-3d6d-4d60-aa89-4db4372bee0d"
#End Region

    'class members
    Private m_app As IApplication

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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    'constructor
    Public Sub New()
        MyBase.New()
        'base class members
        '
        MyBase.m_category = "ApUtilities"
        MyBase.m_caption = "Configure Function Parameters"    'localizable text
        MyBase.m_message = "Configure Function Parameters" 'localizable text
        MyBase.m_toolTip = "Configure Function Parameters"
        MyBase.m_name = Me.GetType().Name
    End Sub

    'implementation
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then

            ' Only when a hook is supplied are the application and enabled flag set; the command
            ' is enabled in ArcMap and disabled in other hosts.
            m_app = hook
            'disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub
    Public Overrides Sub OnClick()

        Try
            If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then 'This realy not needed here sinze the subsequent ApConfig fucntions will reload this XML if needed
                ' Unlike the export commands, this loads the configuration through init, passing
                ' the application and the "ApUtilsNet" name.
                ApConfig.init(m_app, "ApUtilitiesConfig.xml", True, "ApUtilsNet", "")
            End If
            '
            Dim pProgConfig As New ApNFrmConfig()
            ' The form is set up before it is shown, with fixed name strings, a title and the
            ' value 2.
            pProgConfig.init("HydroConfig", "DFHARBB-Application", "Function Configurations", 2)
            ' ShowDialog blocks until the form closes, and only then is the form disposed.
            pProgConfig.ShowDialog()
            pProgConfig.Dispose()

        Catch ex As Exception
            ' The whole exception text, stack trace included, is shown with the command name in
            ' front.
            ApConfigBasic.ShowMsg("ApFunctionConfig.Click: " & ex.ToString)
        Finally

        End Try

    End Sub

End Class
