<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHMSElementList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cboElements As System.Windows.Forms.ComboBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboElements = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cboElements
        '
        Me.cboElements.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElements.Location = New System.Drawing.Point(16, 8)
        Me.cboElements.Name = "cboElements"
        Me.cboElements.Size = New System.Drawing.Size(108, 21)
        Me.cboElements.TabIndex = 0
        '
        'frmElementList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(132, 38)
        Me.Controls.Add(Me.cboElements)
        Me.Name = "frmElementList"
        Me.Text = "HMS Elements"
        Me.ResumeLayout(False)

    End Sub

End Class
