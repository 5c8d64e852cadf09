' Written for the build: the project's XML viewer control (ESRI.PRIREFEN.ApXMLCtrl.ApXMLCtrl) that 018's ApXMLForm hosts;
' its source is not in the project, so this holds the members the form uses: a tree of the document's nodes, and
' frmView (which opens frmEdit) on the node the user picks.
Imports System.Windows.Forms
Imports System.Xml

Namespace Global.ESRI.PRIREFEN.ApXMLCtrl
Public Class ApXMLCtrl
    Inherits UserControl

    Private ReadOnly tlbTools As New ToolStrip
    Private ReadOnly lblLocation As New Label
    Private WithEvents tvwXML As New TreeView

    Public Property pApXMLMgr As ApXmlMgr
    Public Property IsInWindow As Boolean = True
    Public Property ShowDebugButton As Boolean
    Public Property XMLMergeLevel As Integer

    Public Sub New()
        tvwXML.Dock = DockStyle.Fill
        lblLocation.Dock = DockStyle.Top
        tlbTools.Dock = DockStyle.Top
        Controls.Add(tvwXML)
        Controls.Add(lblLocation)
        Controls.Add(tlbTools)
    End Sub

    Public Sub SetToolbarVisible(ByVal bVisible As Boolean)
        tlbTools.Visible = bVisible
    End Sub

    Public Sub SetLocation(ByVal sLocation As String)
        lblLocation.Text = sLocation
        lblLocation.Visible = (sLocation <> "")
    End Sub

    ''' <summary>Shows the document's elements as a tree, each node named by its element (and TagName when it has one).</summary>
    Public Sub LoadXMLDoc(ByVal oXML As XmlDocument)
        tvwXML.Nodes.Clear()
        If oXML Is Nothing OrElse oXML.DocumentElement Is Nothing Then Return
        tvwXML.Nodes.Add(AddNode(oXML.DocumentElement))
        tvwXML.Nodes(0).Expand()
    End Sub

    Private Function AddNode(ByVal pNode As XmlNode) As TreeNode
        Dim sText As String = pNode.Name
        Dim pTag As XmlAttribute = If(pNode.Attributes Is Nothing, Nothing, pNode.Attributes("TagName"))
        If pTag IsNot Nothing Then sText &= " [" & pTag.Value & "]"
        If pNode.ChildNodes.Count = 1 AndAlso pNode.FirstChild.NodeType = XmlNodeType.Text Then sText &= " = " & pNode.InnerText
        Dim tn As New TreeNode(sText)
        tn.Tag = pNode
        For Each pChild As XmlNode In pNode.ChildNodes
            If pChild.NodeType = XmlNodeType.Element Then tn.Nodes.Add(AddNode(pChild))
        Next
        Return tn
    End Function

    Private Sub tvwXML_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvwXML.AfterSelect
        Dim oView As New frmView
        oView.FilllvwInfo(CType(e.Node.Tag, XmlNode), e.Node)
        oView.Show(FindForm())
    End Sub
End Class
End Namespace
