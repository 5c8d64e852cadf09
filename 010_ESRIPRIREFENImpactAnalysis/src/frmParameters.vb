' Written for part 010 (the form is called but not in the tree): lists the point parameters of
' the configuration; the checked ones are marked Required, the ones the command computes.
Public Class frmParameters
    Inherits System.Windows.Forms.Form

    ''' <summary>Stays True unless OK is pressed.</summary>
    Public bCancel As Boolean = True
    Public cApFields As ApFields
    Friend WithEvents clbParams As New CheckedListBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New(ByVal pApFields As ApFields, ByVal iMode As Integer)
        cApFields = pApFields
        Text = "Compute Point Parameters"
        ClientSize = New Size(320, 280)
        clbParams.SetBounds(8, 8, 304, 226)
        clbParams.CheckOnClick = True
        cmdOK.Text = "OK" : cmdOK.SetBounds(156, 244, 75, 26)
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(237, 244, 75, 26)
        clbParams.Name = "clbParams" : cmdOK.Name = "cmdOK" : cmdCancel.Name = "cmdCancel"
        Controls.AddRange(New Control() {clbParams, cmdOK, cmdCancel})
        AcceptButton = cmdOK : CancelButton = cmdCancel
        For Each pApField As ApField In cApFields.Values
            clbParams.Items.Add(pApField.TagName, pApField.Required)
        Next
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim i As Integer = 0
        For Each pApField As ApField In cApFields.Values
            pApField.Required = clbParams.GetItemChecked(i)
            i += 1
        Next
        bCancel = False
        Hide()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub
End Class
