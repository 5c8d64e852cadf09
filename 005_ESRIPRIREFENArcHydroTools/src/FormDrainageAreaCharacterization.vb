' Written for this part from its caller (CmdDrainageAreaCharacterization.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormDrainageAreaCharacterization
    Inherits ApPlainForm
    Friend radSliceCount As RadioButton = AddOption("radSliceCount", New RadioButton With {.Checked = True}, "Define by slice count")
    Friend txtSliceCount As TextBox = AddOption("txtSliceCount", New TextBox, "Slice count")
    Friend radSliceIncrement As RadioButton = AddOption("radSliceIncrement", New RadioButton, "Define by slice increment")
    Friend txtSliceIncrement As TextBox = AddOption("txtSliceIncrement", New TextBox, "Slice increment")
    Friend txtExtrusion As TextBox = AddOption("txtExtrusion", New TextBox, "Extrusion")
    Friend chkOverwrite As CheckBox = AddOption("chkOverwrite", New CheckBox, "Overwrite")
    Public Sub New()
        Me.Text = "Drainage Area Characterization"
    End Sub
End Class
