' Written for this part from its caller (CmdStreamDefinition.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormStreamDefinition
    Inherits ApPlainForm
    Friend txtNumCells As TextBox = AddOption("txtNumCells", New TextBox, "Number of cells")
    Public Sub New()
        Me.Text = "Stream Definition"
    End Sub
End Class
