' Collects the path of a met file to be saved. The browse button opens a save dialog filtered to
' .met files and copies the chosen path into the text box. OK refuses an empty text box; otherwise
' it hides the form instead of closing it, so the form and its path stay readable through whatever
' still references it. Cancel, and any close the user starts, clear the shared
' HMSMetFileSelectionForms.MetFilePathForm reference.
Imports ESRI.PRIREFEN.ApFramework
Public Class frmMetFileSelection
    ''' <summary>
    ''' Path given by the creator, used only as the save dialog's starting directory.
    ''' </summary>
    Private m_sdefaultMetFile As String

    Public Sub New(ByVal defaultMetFile As String)
        m_sdefaultMetFile = defaultMetFile
        InitializeComponent()
    End Sub

    Private Sub btnOpenMet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenMet.Click
        ' Set the dialog settings.
        With dlgSaveFileDialog
            .DefaultExt = "met"
            .Filter = "Met files (*.met)|*.met"
            .FilterIndex = 1
            .InitialDirectory = m_sdefaultMetFile
            .Title = "Specify a met file for saving"
        End With

        'Verify if the met file is specified without cancel.
        If dlgSaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim pefilename As String = dlgSaveFileDialog.FileName
            ' A null file name shows a prompt and leaves the text box unchanged.
            If pefilename Is Nothing Then
                MsgBox("Please specify a met file for saving")
            Else
                Me.txtMetFile.Text = pefilename
            End If
        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Me.txtMetFile.Text = "" Then
            MsgBox("Please specify a met file for saving and try again!")
            Exit Sub
        Else
            ' Hide rather than Close keeps the entered path available to the caller.
            Me.Hide()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The reference is cleared before Close.
        HMSMetFileSelectionForms.MetFilePathForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName, "Nexrad", "")
    End Sub

    Private Sub frmMetFileSelection_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only user-initiated closes clear the shared reference; closes for other reasons leave it
        ' set.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSMetFileSelectionForms.MetFilePathForm = Nothing
        End If
    End Sub
End Class
