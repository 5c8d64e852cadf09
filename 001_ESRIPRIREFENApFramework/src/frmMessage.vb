Namespace ESRI.PRIREFEN.ApFramework
' The message window that ApUtilsGen.ShowMsgBox shows (missing from the tree): a read-only,
' scrollable text of the message with an OK button, titled with the caller's title.
Public Class frmMessage
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Public Sub New()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.txtMessage.Multiline = True
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMessage.WordWrap = True
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Name = "txtMessage"
        Me.btnOK.Text = "OK"
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ClientSize = New System.Drawing.Size(420, 240)
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.btnOK)
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.Name = "frmMessage"
        Me.Text = "Message"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>Puts the message (its line breaks kept) and the title on the form.</summary>
    Public Sub ShowMessage(ByVal strMsg As String, Optional ByVal sTitle As String = "")
        If strMsg Is Nothing Then strMsg = ""
        Me.txtMessage.Text = strMsg.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        Me.txtMessage.SelectionStart = 0
        Me.txtMessage.SelectionLength = 0
        If sTitle <> "" Then Me.Text = sTitle
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
End Namespace
