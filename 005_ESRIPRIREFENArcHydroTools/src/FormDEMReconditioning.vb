' Written for this part from its caller (CmdDEMReconditioning.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormDEMReconditioning
    Inherits ApPlainForm
    Friend txtStreamBuffer As TextBox = AddOption("txtStreamBuffer", New TextBox, "Stream buffer (cells)")
    Friend txtSmoothDrop As TextBox = AddOption("txtSmoothDrop", New TextBox, "Smooth drop/raise")
    Friend txtSharpDrop As TextBox = AddOption("txtSharpDrop", New TextBox, "Sharp drop/raise")
    Public Sub New()
        Me.Text = "DEM Reconditioning"
    End Sub
End Class
