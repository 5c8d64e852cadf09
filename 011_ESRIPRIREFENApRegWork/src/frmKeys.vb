''' <summary>
''' Lets the user edit the search terms before a CUSTOMIZE search: init puts the terms into txtKeys
''' (comma-separated); OK keeps them, Cancel or closing the window sets bCancel.
''' </summary>
Public Class frmKeys
    Inherits System.Windows.Forms.Form

    Public bCancel As Boolean = True
    Friend WithEvents txtKeys As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
    Friend WithEvents bOK As New Button With {.Text = "OK", .Dock = DockStyle.Right}
    Friend WithEvents bCancelBtn As New Button With {.Text = "Cancel", .Dock = DockStyle.Right}

    Public Sub New()
        Dim pnl As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        pnl.Controls.Add(bOK)
        pnl.Controls.Add(bCancelBtn)
        Me.Controls.Add(txtKeys)
        Me.Controls.Add(pnl)
        Me.Text = "Search terms"
        Me.AcceptButton = bOK
        Me.CancelButton = bCancelBtn
    End Sub

    Public Sub init(ByVal lKeys As List(Of String))
        txtKeys.Text = String.Join(",", lKeys.ToArray())
    End Sub

    Private Sub bOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bOK.Click
        bCancel = False
        Me.Hide()
    End Sub

    Private Sub bCancelBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bCancelBtn.Click
        bCancel = True
        Me.Hide()
    End Sub
End Class
