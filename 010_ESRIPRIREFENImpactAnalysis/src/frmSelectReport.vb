' Written for part 010 (the forms are called but not in the tree): picks one of the child nodes,
' by TagName, of a configuration node: a report (ApReport under ApReports) or, as
' frmSelectDataExport, an export profile (ApExport under ApExports).
Public Class frmSelectReport
    Inherits System.Windows.Forms.Form

    ''' <summary>Stays True unless OK is pressed.</summary>
    Public bCancel As Boolean = True
    ''' <summary>
    ''' The list holds the TagName values of the parent's matching children. frmSelectDataExport
    ''' exposes this same combo box as cboExportType, so the choice sits in this one control for
    ''' both forms.
    ''' </summary>
    Friend WithEvents cboReportType As New ComboBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Chains to the shared constructor with the child element name ApReport, so only ApReport
    ''' children of nodeReports are offered.
    ''' </summary>
    Public Sub New(ByVal nodeReports As Xml.XmlNode, ByVal sActiveNode As String)
        Me.New(nodeReports, sActiveNode, "ApReport", "Select Report")
    End Sub

    Protected Sub New(ByVal nodeParent As Xml.XmlNode, ByVal sActiveNode As String, ByVal sChildName As String, ByVal sTitle As String)
        Text = sTitle
        ClientSize = New Size(300, 80)
        cboReportType.DropDownStyle = ComboBoxStyle.DropDownList
        cboReportType.SetBounds(8, 10, 284, 24)
        cmdOK.Text = "OK" : cmdOK.SetBounds(136, 46, 75, 26)
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(217, 46, 75, 26)
        cboReportType.Name = "cboReportType" : cmdOK.Name = "cmdOK" : cmdCancel.Name = "cmdCancel"
        Controls.AddRange(New Control() {cboReportType, cmdOK, cmdCancel})
        AcceptButton = cmdOK : CancelButton = cmdCancel
        ' The XPath selects direct children named sChildName that carry a TagName attribute, for
        ' example ApReport[@TagName], so the attribute lookup on the next line always finds one.
        For Each n As Xml.XmlNode In nodeParent.SelectNodes(sChildName & "[@TagName]")
            cboReportType.Items.Add(n.Attributes("TagName").Value)
        Next
        ' A name matching sActiveNode is preselected, otherwise the first entry; with no entries
        ' SelectedIndex stays -1.
        If cboReportType.Items.Contains(sActiveNode) Then
            cboReportType.SelectedItem = sActiveNode
        ElseIf cboReportType.Items.Count > 0 Then
            cboReportType.SelectedIndex = 0
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' With an empty list nothing can be selected, so OK then leaves bCancel True, the same
        ' result as Cancel.
        bCancel = (cboReportType.SelectedIndex < 0)
        Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub
End Class

Public Class frmSelectDataExport
    Inherits frmSelectReport

    Public Sub New(ByVal nodeExports As Xml.XmlNode, ByVal sActiveNode As String)
        MyBase.New(nodeExports, sActiveNode, "ApExport", "Select Data Export")
    End Sub

    Friend ReadOnly Property cboExportType As ComboBox
        Get
            Return cboReportType
        End Get
    End Property
End Class
