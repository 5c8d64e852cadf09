' Provides an ArcMap command that lets the user pick one child of the configuration root node,
' then asks the ApProgWorkMgr extension to verify that node's target location. OnCreate stores the
' application and enables the command only in ArcMap. OnClick lists the child names in an ArcGIS
' list dialog and preselects the name chosen on the previous click. It then passes the chosen name
' and the current map's name to VerifyTargetLocation.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
<ComClass(ApSetTargetLocations.ClassId, ApSetTargetLocations.InterfaceId, ApSetTargetLocations.EventsId), _
ProgId("ESRI.PRIREFEN.ApUtilities.ApSetTargetLocations")> _
Public NotInheritable Class ApSetTargetLocations
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "39126604-acdf-4f60-af86-5ba434229dbf"
    Public Const InterfaceId As String = "744d5ef0-ad5c-4297-9043-efa0a35f509a"
    Public Const EventsId As String = "2ed71f8a-ae4c-44de-bf4f-1a33fc981e74"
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
    ''' Name chosen on the last confirmed click, kept for the life of this command object so the
    ''' next dialog opens on it. It starts empty, matches no node, and leaves the first entry
    ''' selected.
    ''' </summary>
    Private m_LastConfigName As String

#Region "New method"
    ''' <summary>
    ''' Constructor for the command object.
    ''' </summary>
    Public Sub New()
        m_category = "ApUtilities"
        m_caption = "Set Target Locations"  'localizable text
        m_message = "Set the target locations."  'localizable text
        m_toolTip = "Set the target locations."  'localizable text
        m_name = "ESRI.PRIREFEN.ApUtilities.ApSetTargetLocations"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

    End Sub
#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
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

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pUID As New UID
        m_pMxDoc = CType(m_pApp.Document, IMxDocument)
        Dim pProgMgr As ApProgworkMgr
        Try
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            pProgMgr = m_pApp.FindExtensionByCLSID(pUID)
            If Not pProgMgr Is Nothing Then
                Dim sConfigRoot As String = pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)
                Dim pNode As Xml.XmlNode = pProgMgr.XMLMgr.GetNodeByName(sConfigRoot)
                ' A missing root node or a missing child list ends the click silently, with no
                ' message.
                If pNode Is Nothing Then
                    Exit Sub
                End If
                ' sConfigNodes is filled in the same order as the dialog's strings, so the
                ' dialog's Choice index reads the chosen name back from it.
                Dim sConfigNodes() As String = New String() {}
                Dim ConfigNodes As Xml.XmlNodeList = pNode.ChildNodes
                If ConfigNodes Is Nothing Then
                    Exit Sub
                End If
                Dim oNode As Xml.XmlNode
                Dim oListDialog As IListDialog = New ListDialog
                Dim n As Integer = 0
                Dim idx = n
                For Each oNode In ConfigNodes
                    ' ReDim Preserve grows the array by one on each pass and keeps the names
                    ' already stored.
                    ReDim Preserve sConfigNodes(n)
                    sConfigNodes(n) = oNode.Name
                    oListDialog.AddString(oNode.Name)
                    ' With children A, B and C, and B chosen last time, idx becomes 1. If names
                    ' repeat, the last match wins.
                    If m_LastConfigName = oNode.Name Then
                        idx = n
                    End If
                    n += 1
                Next
                ' DoModal returns True only when the user confirms; the dialog opens on entry idx
                ' and is owned by the ArcMap window. Cancelling changes nothing, including the
                ' remembered name.
                If oListDialog.DoModal("Select a Node to set target location.", idx, m_pApp.hWnd) Then
                    Dim tlabel As String = ""
                    ' tlabel stays an empty string when the manager has no current map.
                    If Not pProgMgr.pMap Is Nothing Then
                        tlabel = pProgMgr.pMap.Name
                    End If
                    m_LastConfigName = sConfigNodes(oListDialog.Choice)
                    ' The remembered name is updated before this call, so it is kept even if
                    ' VerifyTargetLocation throws.
                    pProgMgr.VerifyTargetLocation(1, sConfigNodes(oListDialog.Choice), tlabel)
                End If
            Else
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
            End If
        Catch ex As Exception
            ' Errors from the lookups, the dialog or the verification are shown with the class
            ' name and the message.
            MsgBox(Me.GetType.ToString() & "," & ex.Message)
        End Try

    End Sub
#End Region

End Class
