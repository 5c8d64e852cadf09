' Written for part 010 (the form is called but not in the tree): picks one of the export
' profiles (ApExport nodes, by TagName) under the configuration's ApExports node.
Public Class frmSelectDataExport
    Inherits System.Windows.Forms.Form

    ''' <summary>Stays True unless OK is pressed.</summary>
    Public bCancel As Boolean = True
    Friend WithEvents cboExportType As New ComboBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New(ByVal nodeExports As Xml.XmlNode, ByVal sActiveNode As String)
        Text = "Select Data Export"
        ClientSize = New Size(300, 80)
        cboExportType.DropDownStyle = ComboBoxStyle.DropDownList
        cboExportType.SetBounds(8, 10, 284, 24)
        cmdOK.Text = "OK" : cmdOK.SetBounds(136, 46, 75, 26)
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(217, 46, 75, 26)
        cboExportType.Name = "cboExportType" : cmdOK.Name = "cmdOK" : cmdCancel.Name = "cmdCancel"
        Controls.AddRange(New Control() {cboExportType, cmdOK, cmdCancel})
        AcceptButton = cmdOK : CancelButton = cmdCancel
        For Each n As Xml.XmlNode In nodeExports.SelectNodes("ApExport[@TagName]")
            cboExportType.Items.Add(n.Attributes("TagName").Value)
        Next
        If cboExportType.Items.Contains(sActiveNode) Then
            cboExportType.SelectedItem = sActiveNode
        ElseIf cboExportType.Items.Count > 0 Then
            cboExportType.SelectedIndex = 0
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        bCancel = (cboExportType.SelectedIndex < 0)
        Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub
End Class
