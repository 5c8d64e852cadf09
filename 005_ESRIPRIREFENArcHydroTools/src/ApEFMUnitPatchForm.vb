' Written for this part from its caller (ApEFMUnitPatch.vb): the form's own file is not in the
' tree. Plain form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class ApEFMUnitPatchForm
    Inherits ApPlainForm
    Friend txtMaxR As TextBox = AddOption("txtMaxR", New TextBox, "Max radius")
    Friend txtMinR As TextBox = AddOption("txtMinR", New TextBox, "Min radius")
    Friend txtDelta As TextBox = AddOption("txtDelta", New TextBox, "Radius increment")
    Friend txtLevel As TextBox = AddOption("txtLevel", New TextBox, "Level")
    Public Sub New()
        Me.Text = "Construct Best Unit Patch"
    End Sub
End Class
