''' <summary>
''' Lets the user choose a root folder for the HMS project file through a folder browser and shows
''' the chosen path in txtLocation. The shared reference HMSSelectDirectoryForms.SelectDirectoryForm
''' is cleared when the user cancels or closes the window, so code holding it can tell the form is
''' gone.
''' </summary>
Public Class frmSelectDirectory

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Me.fldrDlg.Description = "Select Root Directory to Store HMS Project File"
        If Me.fldrDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim strPath As String = Me.fldrDlg.SelectedPath
            ' A blank selection leaves the earlier text in txtLocation unchanged.
            If strPath = "" Then Exit Sub
            Me.txtLocation.Text = strPath
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        'Close the form
        HMSSelectDirectoryForms.SelectDirectoryForm = Nothing
        Me.Close()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName, "HMS Project Setup", "")
    End Sub

    Private Sub SelectDirectory_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closes for other reasons, such as application exit, leave the shared reference set.
        If e.CloseReason = CloseReason.UserClosing Then
            'Do cleanup here
            HMSSelectDirectoryForms.SelectDirectoryForm = Nothing
        End If
    End Sub

End Class
