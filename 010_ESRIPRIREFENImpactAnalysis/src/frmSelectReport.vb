' Written for part 010 (the form is called but not in the tree): picks one of the reports
' (ApReport nodes, by TagName) under the configuration's ApReports node.
Public Class frmSelectReport
    Inherits System.Windows.Forms.Form

    ''' <summary>Stays True unless OK is pressed.</summary>
    Public bCancel As Boolean = True
    Friend WithEvents cboReportType As New ComboBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New(ByVal nodeReports As Xml.XmlNode, ByVal sActiveNode As String)
        Text = "Select Report"
        ClientSize = New Size(300, 80)
        cboReportType.DropDownStyle = ComboBoxStyle.DropDownList
        cboReportType.SetBounds(8, 10, 284, 24)
        cmdOK.Text = "OK" : cmdOK.SetBounds(136, 46, 75, 26)
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(217, 46, 75, 26)
        cboReportType.Name = "cboReportType" : cmdOK.Name = "cmdOK" : cmdCancel.Name = "cmdCancel"
        Controls.AddRange(New Control() {cboReportType, cmdOK, cmdCancel})
        AcceptButton = cmdOK : CancelButton = cmdCancel
        For Each n As Xml.XmlNode In nodeReports.SelectNodes("ApReport[@TagName]")
            cboReportType.Items.Add(n.Attributes("TagName").Value)
        Next
        If cboReportType.Items.Contains(sActiveNode) Then
            cboReportType.SelectedItem = sActiveNode
        ElseIf cboReportType.Items.Count > 0 Then
            cboReportType.SelectedIndex = 0
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        bCancel = (cboReportType.SelectedIndex < 0)
        Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub
End Class
