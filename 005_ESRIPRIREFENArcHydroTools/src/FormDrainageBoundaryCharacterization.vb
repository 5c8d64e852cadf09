' Written for this part from its caller (CmdDrainageBoundaryCharacterization.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormDrainageBoundaryCharacterization
    Inherits ApPlainForm
    Friend radSliceCount As RadioButton = AddOption("radSliceCount", New RadioButton With {.Checked = True}, "Define by slice count")
    Friend txtSliceCount As TextBox = AddOption("txtSliceCount", New TextBox, "Slice count")
    Friend radSliceIncrement As RadioButton = AddOption("radSliceIncrement", New RadioButton, "Define by slice increment")
    Friend txtSliceIncrement As TextBox = AddOption("txtSliceIncrement", New TextBox, "Slice increment")
    Friend txtExtrusion As TextBox = AddOption("txtExtrusion", New TextBox, "Extrusion")
    Friend txtZFactor As TextBox = AddOption("txtZFactor", New TextBox With {.Text = "1"}, "Z factor")
    Friend chkOverwrite As CheckBox = AddOption("chkOverwrite", New CheckBox, "Overwrite")
    Public Sub New()
        Me.Text = "Drainage Boundary Characterization"
    End Sub
End Class
