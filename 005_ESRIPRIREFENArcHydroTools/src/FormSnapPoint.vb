' Written for this part from its caller (ToolPntDelineate.vb, ToolGlobalDelineation.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormSnapPoint
    Inherits ApPlainForm
    Friend radSnapYes As RadioButton = AddOption("radSnapYes", New RadioButton With {.Checked = True}, "Snap the point to a stream")
    Friend radSnapNo As RadioButton = AddOption("radSnapNo", New RadioButton, "Do not snap")
    Friend txtSnapNbCells As TextBox = AddOption("txtSnapNbCells", New TextBox, "Snap tolerance (number of cells)")
    Public Sub New()
        Me.Text = "Snap Point"
    End Sub
    Public ReadOnly Property bCancel As Boolean
        Get
            Return bCancelled
        End Get
    End Property
End Class
