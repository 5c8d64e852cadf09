' Written for this part from its caller (CmdCreateDrainageLineStructures.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormDrainageLineStructures
    Inherits ApPlainForm
    Friend cboDivFlagField As ComboBox = AddOption("cboDivFlagField", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, "Divergence flag field")
    Friend chkClearRightAngles As CheckBox = AddOption("chkClearRightAngles", New CheckBox, "Clear right angles")
    Friend chkUseRasterExtent As CheckBox = AddOption("chkUseRasterExtent", New CheckBox, "Use raster extent")
    Public Sub New()
        Me.Text = "Create Drainage Line Structures"
    End Sub
    ' The flag field is one of the Stream layer's fields (second input), or Null.
    Private Sub FormDrainageLineStructures_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If CboInputs.Count > 1 Then FillFields(cboDivFlagField, "Null", 1) Else cboDivFlagField.Items.Add("Null") : cboDivFlagField.SelectedIndex = 0
    End Sub
End Class
