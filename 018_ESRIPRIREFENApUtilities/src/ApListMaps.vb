' Provides an ArcMap command that opens a map-list form for the current document. OnCreate stores
' the application hook and enables the command only in ArcMap. OnClick then finds the
' ApProgWorkMgr extension, builds help-topic and title parameters from the caption, and hands the
' document, the manager and those parameters to a new frmMapViews. The form reference is kept
' between clicks, so a form opened earlier is closed before the next one opens.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.PRIREFEN.ApFramework
<ComClass(ApListMaps.ClassId, ApListMaps.InterfaceId, ApListMaps.EventsId), _
ProgId("ESRI.PRIREFEN.ApUtilities.ApListMaps")> _
Public NotInheritable Class ApListMaps
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "bc073fed-24a8-460f-89ad-3f200529874a"
    Public Const InterfaceId As String = "aac46b61-ea17-4ec8-98c9-c5c0eecc0dea"
    Public Const EventsId As String = "6a8c2601-7d97-452b-9398-800440346c57"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces become literal braces, so a GUID g gives HKEY_CLASSES_ROOT\CLSID\{g},
        ' which is the key MxCommands.Register places in the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Holds the form opened by the last click so the next click can close it; it is Nothing until
    ''' the first click.
    ''' </summary>
    Private m_frmMapViews As frmMapViews

    Public Sub New()

        MyBase.m_category = "ApUtilities"
        MyBase.m_caption = "List Maps"
        MyBase.m_message = "List maps."
        MyBase.m_toolTip = "List maps."
        MyBase.m_name = "ApListMaps"

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then

            m_pApp = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pUID As New UID
        Try
            m_pMxDoc = m_pApp.Document
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pProgMgr As ApProgworkMgr = m_pApp.FindExtensionByCLSID(pUID)
            ' Without the extension there is no resource text for the help topic or title, so the
            ' click stops after the message.
            If pProgMgr Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Return
            End If
            pProgMgr.pUtils.GetMxdFullName(m_pApp)
            Dim s() As String = New String() {}
            Dim oOutParams As dCollection = New dCollection
            Dim tName As String
            ' When the parser returns at least one part, the first part s(0) becomes the topic
            ' name; otherwise the whole caption is used.
            If ApConfigBasic.StringParser(Caption, ".", s) > 0 Then
                tName = s(0)
            Else
                tName = Caption
            End If
            ' The name is trimmed and its spaces become underscores, so a first part of List Maps
            ' gives the topic ::/ARCHYDRO_rtf/List_Maps.
            tName = "::/ARCHYDRO_rtf/" & Replace(Trim(tName), " ", "_")
            ' The topic path and the title are paired with keys read from the manager's resource
            ' strings, and frmMapViews.init receives them in this collection.
            oOutParams.Add(tName, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            oOutParams.Add("List Maps", pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            If Not m_frmMapViews Is Nothing Then
                m_frmMapViews.Close()
            End If
            m_frmMapViews = New frmMapViews
            m_frmMapViews.Show()
            ' init runs after Show, so the form is already on screen when it receives the
            ' document, the manager and the parameters.
            m_frmMapViews.init(m_pMxDoc, pProgMgr, oOutParams)
            oOutParams = Nothing
        Catch ex As Exception
            ' Any failure in the extension lookup, form creation or init is reported here, and the
            ' click ends.
            MsgBox("From ApListMaps: " & ex.Message)
        End Try
    End Sub

End Class
