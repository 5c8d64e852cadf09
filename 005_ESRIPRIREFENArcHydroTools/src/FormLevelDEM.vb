' Written for this part from its caller (CmdLevelDEM.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormLevelDEM
    Inherits ApPlainForm
    Friend WithEvents cboFillField As ComboBox = AddOption("cboFillField", New ComboBox, "Fill elevation field")
    Friend txtFillElevOffset As TextBox = AddOption("txtFillElevOffset", New TextBox With {.Text = "0"}, "Fill elevation offset")
    Public Sub New()
        Me.Text = "Level DEM"
    End Sub
    ' The fill field is one of the Lake layer's fields (second input), or NONE.
    Private Sub FormLevelDEM_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If CboInputs.Count > 1 Then FillFields(cboFillField, "NONE", 1)
    End Sub
End Class
