' Lets the user pick an existing HMS file to import through a file dialog and puts its full path
' in txtLocation. Cancelling or a user close clears the shared reference
' HMSSelectFileForms.SelectFileLocation so other code can tell the form is gone; the import lets
' DialogResult and CloseReason be used unqualified.
Imports System.Windows.Forms

Public Class frmSelectFileLocation

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Me.fileDlg.Title = "Select the HMS file for importing"
        If Me.fileDlg.ShowDialog = DialogResult.OK Then
            Dim strLongPath As String
            strLongPath = Me.fileDlg.FileName
            ' A blank file name keeps whatever path txtLocation already held.
            If strLongPath = "" Then Exit Sub
            Me.txtLocation.Text = strLongPath
        End If

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName, "Import HMS File", "")
    End Sub

    Private Sub SelectFileLocation_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            'Do cleanup here
            HMSSelectFileForms.SelectFileLocation = Nothing
        End If
    End Sub

    Private Sub SelectFileLocation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub cmbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCancel.Click
        ' The shared reference is cleared before Close, as the FormClosing handler also does for
        ' user closes.
        HMSSelectFileForms.SelectFileLocation = Nothing
        Me.Close()
    End Sub
End Class
