' Provides an ArcMap command that loads an XML file the user picks and merges its root element
' into the configuration XML held by the ApProgWorkMgr extension. OnClick runs MergeConfigXML,
' which chooses and loads the file through an OpenFileDialog. MergeXML then finds the
' configuration base node. It appends the loaded root as a new child, or hands it to the XML
' manager's UpdateAllNodes when a child with the same name already exists. Both methods look up
' the extension themselves, and each reports its result or error in a message box.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

<ComClass(ApMergeConfigXML.ClassId, ApMergeConfigXML.InterfaceId, ApMergeConfigXML.EventsId), _
ProgId("ESRI.PRIREFEN.ApUtilities.ApMergeConfigXML")> _
Public NotInheritable Class ApMergeConfigXML
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "63c71832-8805-4357-ba4d-7b3b7ed7b05f"
    Public Const InterfaceId As String = "9f0e37c3-dde9-47dd-ba80-3b18092e40ab"
    Public Const EventsId As String = "80217eab-84a0-4df9-ac7d-53229671e790"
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
        ' String.Format turns the doubled braces into literal ones, giving
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for MxCommands to register.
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
    ''' Path of the file picked on the last click; it stays empty until a file is chosen.
    ''' </summary>
    Private sFile As String
    ''' <summary>
    ''' MergeConfigXML sets this field, but MergeXML declares and fills its own local of the same
    ''' name instead of reading it.
    ''' </summary>
    Private pProgMgr As ApProgworkMgr


    Public Sub New()
        MyBase.New()
        m_category = "ApUtilities"
        m_caption = "Load/Merge Config XML"   'localizable text 
        m_message = "Load/Merge Configuraltion XML..."   'localizable text 
        m_toolTip = "Load/MergeConfigXML."   'localizable text 
        m_name = "ApMergeConfigXML"  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = CType(hook, IApplication)
            m_pMxDoc = CType(m_pApp.Document, IMxDocument)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        MergeConfigXML()
    End Sub

    Private Sub MergeConfigXML()
        Dim pUID As New UID
        Try
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            pProgMgr = m_pApp.FindExtensionByCLSID(pUID)
            If pProgMgr Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Return
            End If
            Dim sInitDir As String
            Dim idx As Short
            Using oDlg As New OpenFileDialog
            With oDlg
                .Title = "Open an XML file."
                .Filter = "xml files|*.xml|All files|*.*"
                .FilterIndex = 1
                ' Errors while reading the saved folder are swallowed, so the dialog still opens
                ' with its default folder.
                Try
                    ' GetSetting reads the last path from the per-user VB settings, and Left keeps
                    ' it up to and including the last backslash. So C:\data\cfg.xml gives
                    ' C:\data\, and an empty value leaves the start folder empty.
                    sInitDir = GetSetting(My.Application.Info.AssemblyName, "LastURL", "LastURL", "")
                    idx = InStrRev(sInitDir, "\")
                    If idx > 0 Then
                        sInitDir = Left(sInitDir, idx)
                    End If
                    .InitialDirectory = sInitDir
                Catch ex As Exception

                End Try
                ' RestoreDirectory puts the process's current directory back after the dialog
                ' closes.
                .RestoreDirectory = True
                If .ShowDialog = DialogResult.OK Then
                    sFile = .FileName
                    ' An empty path or a file that does not exist ends the click with no message.
                    If sFile <> "" Then
                        Dim newFile As New IO.FileInfo(sFile)
                        If newFile.Exists Then
                            Dim oXmlDoc As New Xml.XmlDocument()
                            ' Load throws on malformed XML, and the outer Catch reports that error
                            ' with the type name.
                            oXmlDoc.Load(sFile)
                            MergeXML(oXmlDoc)
                            oXmlDoc = Nothing
                        End If
                    End If
                End If
            End With
            End Using

        Catch ex As Exception
            MsgBox(Me.GetType.ToString() & ", " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 on success, or 1 to 4 for an empty document, a missing extension, a missing base
    ''' node or a missing child list. On those early exits msg still holds only the type name, so
    ''' the final message box shows just that.
    ''' </summary>
    Private Function MergeXML(ByVal oXmlDoc As Xml.XmlDocument) As Integer
        Dim msg As String = Me.GetType.ToString

        Try
            Dim oRootNode As Xml.XmlNode = oXmlDoc.DocumentElement
            If oRootNode Is Nothing Then
                MergeXML = 1
                Exit Try
            End If
            Dim sNodeName As String = oRootNode.Name

            Dim pUID As New UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pProgMgr As ApProgworkMgr = m_pApp.FindExtensionByCLSID(pUID)
            If pProgMgr Is Nothing Then
                MergeXML = 2
                Exit Try
            End If
            ' The base node is found by the root-node name stored in the manager's resources,
            ' which is the same lookup ApSetTargetLocations uses to list nodes.
            Dim oXmlMgr As ApXMLCtrl.ApXmlMgr = pProgMgr.XMLMgr
            Dim oBaseNode As Xml.XmlNode = oXmlMgr.GetNodeByName _
                (pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName))
            If oBaseNode Is Nothing Then
                MergeXML = 3
                Exit Try
            End If
            Dim oNodes As Xml.XmlNodeList = oBaseNode.ChildNodes
            If oNodes Is Nothing Then
                MergeXML = 4
                Exit Try
            End If
            ' A base node with no children has no node of that name, so the loaded root is added.
            If Not oNodes Is Nothing Then
                Dim oConfigNode As Xml.XmlNode = Nothing
                Dim oNode As Xml.XmlNode
                Dim i As Integer
                ' Only the first child whose name matches the loaded root is used, and any later
                ' duplicates are left as they are. For a loaded root named Hydro and children A
                ' and Hydro, the loop stops at index 1.
                For i = 0 To oNodes.Count - 1
                    oNode = oNodes.Item(i)
                    If oNode.Name = sNodeName Then
                        oConfigNode = oNode
                        Exit For
                    End If
                Next
                If oConfigNode Is Nothing Then
                    ' ImportNode copies the loaded root and all its descendants into the MXD's XML
                    ' document, because a node belonging to the separately loaded file cannot be
                    ' appended to another document's tree.
                    CType(oBaseNode, Xml.XmlElement).AppendChild(pProgMgr.XMLInMXD.ImportNode(oRootNode, True))

                    msg = "ConfigNode: " & oRootNode.Name & " is added to the Configuration XML."
                Else
                    ' The call receives the MXD document, the existing node, a deep clone of the
                    ' loaded root and the literal TagName; UpdateAllNodes decides how the two are
                    ' combined.
                    oXmlMgr.UpdateAllNodes(pProgMgr.XMLInMXD, oConfigNode, oRootNode.CloneNode(True), "TagName")
                    msg = "ConfigNode: " & oRootNode.Name & " is merged into the Configuration XML."
                End If
            Else
                msg = pProgMgr.pUtils.GetMxdFullName(m_pApp) & " contains an empty configuration XML."
            End If
            MergeXML = 0
        Catch ex As Exception
            ' Errors are logged through ApConfig.Write2Log, and the exception text replaces the
            ' message shown in the closing box.
            ApConfig.Write2Log(Me.GetType.ToString & ":" & ex.Message, False, -1, True, "")
            msg = ex.Message
        End Try
        MsgBox(msg, , Me.GetType.ToString)
    End Function
End Class
