''' <summary>
''' Modal snap-distance dialog. OK hides it only when the text is numeric and leaves the shared
''' FRM_SNAP reference set, while Cancel clears that reference so the caller stops.
''' </summary>
Public Class frmSnap


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_SNAP = Nothing
        Me.Hide()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

            If Not IsNumeric(txtSnap.Text) Then
                MsgBox("Enter a numeric value for snap distance in data units")
                Exit Sub
            End If


            Me.Hide()
        End Sub

End Class
