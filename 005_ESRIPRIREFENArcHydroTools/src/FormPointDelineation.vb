' Written for this part from its caller (ToolPntDelineate.vb, ToolGlobalDelineation.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormPointDelineation
    Inherits ApPlainForm
    Friend txtName As TextBox = AddOption("txtName", New TextBox, "Name")
    Friend txtDescription As TextBox = AddOption("txtDescription", New TextBox, "Description")
    Public Sub New()
        Me.Text = "Point Delineation"
    End Sub
    Public ReadOnly Property bCancel As Boolean
        Get
            Return bCancelled
        End Get
    End Property
End Class
