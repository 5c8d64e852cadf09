' Written for this part from its caller (CmdFillSinks.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormFillSinks
    Inherits ApPlainForm
    Friend radFillAll As RadioButton = AddOption("radFillAll", New RadioButton With {.Checked = True}, "Fill all")
    Friend radFillLimit As RadioButton = AddOption("radFillLimit", New RadioButton, "Fill up to the limit")
    Friend txtFillLimit As TextBox = AddOption("txtFillLimit", New TextBox, "Fill limit")
    Friend chkUseIsSink As CheckBox = AddOption("chkUseIsSink", New CheckBox, "Use IsSink field")
    Public Sub New()
        Me.Text = "Fill Sinks"
    End Sub
End Class
