' Fills a drop-down list with HMS element names read from the BrinoDor.xml configuration. Each
' name is the Name attribute of a child of the HMSElements parameter node under AddHMSElements.
' Choosing an element creates a shortcut command bar, shows the choice through apProgMgr.SetMsg
' and signals completionNotify when one is set. init must run before the list has any entries.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Xml
Imports System.IO

Partial Public Class frmHMSElementList
    Inherits System.Windows.Forms.Form
    Private m_doc As IMxDocument
    Private mxDoc_OpenDocumentEvt As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_OpenDocumentEventHandler
    Private mxDoc_ActiveViewChanged As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler
    ''' <summary>
    ''' This is optional; when it is Nothing, a selection only shows a message.
    ''' </summary>
    Public completionNotify As ICompletionNotify

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "Form functions"
    Private Sub LayerRolesForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Public Function init() As Boolean
        ' Errors here, such as a missing file, a missing node or an empty element list, are
        ' reported and init returns False.
        Try
            m_doc = apProgMgr.pMxDoc
            RerouteEvents()
            ' Clearing first stops a repeated init from adding the names twice.
            cboElements.Items.Clear()

            apProgMgr.LoadXml(AppPath() & "BrinoDor.xml")
            Dim paramNode As XmlNode
            Dim layerNode As XmlNode
            paramNode = apProgMgr.GetFunctionParamNode(HMSConfigNodeName, "AddHMSElements", "HMSElements", "", "")
            Dim i As Integer
            For i = 0 To paramNode.ChildNodes.Count - 1
                layerNode = paramNode.ChildNodes.Item(i)
                ' A child without a Name attribute raises an exception here, which the Catch below
                ' reports.
                cboElements.Items.Add(layerNode.Attributes.GetNamedItem("Name").InnerXml)
            Next
            ' Moving from no selection to index 0 raises SelectedIndexChanged, so completionNotify
            ' is already signalled during init if it was set beforehand.
            cboElements.SelectedIndex = 0
            init = True

        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.ToString)
            init = False
        Finally

        End Try

    End Function

    Private Sub handleEvents()

    End Sub

#End Region

    Private Sub cboHEP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboElements.SelectedIndexChanged
        Try

            Dim pCBars As ICommandBars
            Dim pCBar As ICommandBar
            Dim pCmdItem As ESRI.ArcGIS.Framework.ICommandItem
            Dim aryCmdItem(2) As ESRI.ArcGIS.Framework.ICommandItem
            pCBars = apProgMgr.pApp.Document.CommandBars
            ' A new "CreateHMSElements" shortcut bar is created each time the selection changes.
            pCBar = pCBars.Create("CreateHMSElements", esriCmdBarType.esriCmdBarTypeShortcutMenu)
            apProgMgr.SetMsg("You selected: " & cboElements.Text)


            If Not completionNotify Is Nothing Then
                completionNotify.SetComplete()
            End If

        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.ToString)
        End Try

    End Sub

End Class
