' Adds a "Data Management" command to the "GARNEMEX-GeoHMS" category and registers it as an ArcMap
' command through the registry key for its CLSID. Registration and unregistration build the same
' key, so unregistering removes what registering added. The constructor sets the fixed captions
' before ArcGIS calls OnCreate. OnCreate keeps the application hook and enables the command only
' when the host is ArcMap.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework

Imports System.Runtime.InteropServices

'''-----------------------------------------------------------------------------
''' Project	 : ESRI.PRIREFEN.FendeTo
''' Class	 : HMSDataManagement
''' 
'''-----------------------------------------------------------------------------
'''	<summary>
'''	Initializes a new instance of the class.
'''	</summary>
<ComClass(HMSDataManagement.ClassId, HMSDataManagement.InterfaceId, HMSDataManagement.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.HMSDataManagement")> _
Public NotInheritable Class HMSDataManagement

    Inherits BaseCommand

#Region "Class Constants"

    ''' <summary>
    ''' ClassId feeds the ComClass attribute, so it becomes the type's GUID and therefore the CLSID
    ''' used in the registry key below.
    ''' </summary>
    Public Const ClassId As String = "0876ddba-6dce-48a2-a687-c3b696f0f873"
    Public Const InterfaceId As String = "fc2410b7-cbab-4d7a-a301-026a84985af3"
    Public Const EventsId As String = "12d41a97-2424-41e9-b072-8bf38608d643"

#End Region

#Region "Class Variables"
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
#End Region

#Region "Class Methods"

#Region "Component Category Registration"

    ''' <summary>
    ''' COM registration calls this when the assembly is registered; ComVisible(False) keeps it off
    ''' the COM interface itself.
    ''' </summary>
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
        ' The doubled braces produce literal braces around the GUID, e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{0876ddba-6dce-48a2-a687-c3b696f0f873}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Builds the same key string as registration so MxCommands removes the entry that Register
    ''' added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS"  'localizable text
        m_caption = "Data Management" 'localizable text
        m_message = m_caption 'localizable text 
        m_toolTip = m_caption 'localizable text 
        ' The name joins category and caption, giving "GARNEMEX-GeoHMS_Data Management". Localizing
        ' the caption would change this id too.
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook the method returns before touching m_application or m_enabled, so both keep
        ' their earlier values.
        If hook Is Nothing Then
            Return
        End If

        ' CType throws InvalidCastException if the hook does not implement IApplication, so the
        ' enable check below runs only for application hooks.
        m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

        ' Only an ArcMap application implements IMxApplication, so the command is enabled there
        ' and disabled in other ArcGIS hosts.
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

    End Sub

    Public Overrides Sub OnClick()

    End Sub

#End Region

End Class
