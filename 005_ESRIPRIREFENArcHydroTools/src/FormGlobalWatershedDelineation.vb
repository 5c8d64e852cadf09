' Written for this part from its caller (ToolGlobalDelineation.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormGlobalWatershedDelineation
    Inherits ApPlainForm
    Friend txtDatapath As TextBox = AddOption("txtDatapath", New TextBox With {.Width = 300}, "Data path")
    Public Sub New()
        Me.Text = "Global Watershed Delineation"
    End Sub
End Class
