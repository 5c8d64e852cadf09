''' <summary>
''' Written for the build: the field picker the floodplain commands show (no piece of the part declared it).
''' init lists the names of the given fields; the user selects one or more (ListBox1) and presses OK, or
''' Cancel, which sets bCancelled. The callers read ListBox1.SelectedIndices and close the form.
''' </summary>
Public Class frmFieldPicker
    Inherits System.Windows.Forms.Form

    Public bCancelled As Boolean
    Friend WithEvents ListBox1 As New ListBox With {.Name = "ListBox1", .SelectionMode = SelectionMode.MultiExtended, .Dock = DockStyle.Fill}
    Friend WithEvents cmdOK As New Button With {.Name = "cmdOK", .Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
    Friend WithEvents cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Select Fields"
        Controls.Add(ListBox1) : Controls.Add(cmdOK) : Controls.Add(cmdCancel)
        AcceptButton = cmdOK : CancelButton = cmdCancel
    End Sub

    Public Sub init(ByVal cApFields As ApFields)
        ListBox1.Items.Clear()
        For Each cField As ApField In cApFields.Values
            ListBox1.Items.Add(cField.Name)
        Next
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        bCancelled = True
    End Sub

    Private Sub frmFieldPicker_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult <> DialogResult.OK Then bCancelled = True
    End Sub
End Class
