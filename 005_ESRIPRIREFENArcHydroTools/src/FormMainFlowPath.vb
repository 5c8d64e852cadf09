' Written for this part from its caller (CmdMainFlowPath.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormMainFlowPath
    Inherits ApPlainForm
    Friend txtNumCells As TextBox = AddOption("txtNumCells", New TextBox, "Small stream threshold (number of cells)")
    Public Sub New()
        Me.Text = "Main Flow Path"
    End Sub
End Class
