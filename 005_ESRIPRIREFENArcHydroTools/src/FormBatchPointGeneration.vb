' Written for this part from its caller (ToolBatchPointGeneration.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormBatchPointGeneration
    Inherits ApPlainForm
    Friend txtName As TextBox = AddOption("txtName", New TextBox, "Name")
    Friend txtDescription As TextBox = AddOption("txtDescription", New TextBox, "Description")
    Friend cboBatchDone As ComboBox = AddOption("cboBatchDone", New ComboBox, "Batch done")
    Friend cboSnapOn As ComboBox = AddOption("cboSnapOn", New ComboBox, "Snap on")
    Friend cboSrcType As ComboBox = AddOption("cboSrcType", New ComboBox, "Source type")
    Public Sub New()
        Me.Text = "Batch Point Generation"
        cboBatchDone.Items.AddRange(New Object() {"0", "1"})
        cboSnapOn.Items.AddRange(New Object() {"0", "1"})
        cboSrcType.Items.AddRange(New Object() {"Outlet", "Inlet"})
    End Sub
    Public ReadOnly Property bCancel As Boolean
        Get
            Return bCancelled
        End Get
    End Property
End Class
