' Written for part 010 (the form is called but not in the tree): the output of a data export:
' its type (0 shapefiles in a folder, 1 a personal geodatabase), folder and spatial reference.
Public Class frmExportData
    Inherits System.Windows.Forms.Form

    ''' <summary>Stays True unless OK is pressed.</summary>
    Public bCancel As Boolean = True
    ''' <summary>The spatial reference of the output; the caller sets the key layer's.</summary>
    Public m_SpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
    Friend WithEvents cboExportType As New ComboBox
    Friend WithEvents txtOutputPath As New TextBox
    Friend WithEvents txtSpatialRef As New TextBox
    Friend WithEvents cmdBrowse As New Button
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New()
        Text = "Export Data"
        ClientSize = New Size(400, 140)
        cboExportType.DropDownStyle = ComboBoxStyle.DropDownList
        cboExportType.Items.AddRange(New Object() {"Shapefiles", "Personal Geodatabase"})
        cboExportType.SelectedIndex = 0
        cboExportType.SetBounds(8, 10, 384, 24)
        txtOutputPath.SetBounds(8, 40, 350, 24)
        cmdBrowse.Text = "..." : cmdBrowse.SetBounds(362, 40, 30, 24)
        txtSpatialRef.SetBounds(8, 70, 384, 24)
        txtSpatialRef.ReadOnly = True
        cmdOK.Text = "OK" : cmdOK.SetBounds(236, 106, 75, 26)
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(317, 106, 75, 26)
        cboExportType.Name = "cboExportType" : txtOutputPath.Name = "txtOutputPath" : txtSpatialRef.Name = "txtSpatialRef" : cmdBrowse.Name = "cmdBrowse" : cmdOK.Name = "cmdOK" : cmdCancel.Name = "cmdCancel"
        Controls.AddRange(New Control() {cboExportType, txtOutputPath, cmdBrowse, txtSpatialRef, cmdOK, cmdCancel})
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowse.Click
        Using dlg As New FolderBrowserDialog
            dlg.SelectedPath = txtOutputPath.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtOutputPath.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        bCancel = False
        Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub
End Class
