<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmICPRLinkList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cboICPRLink As System.Windows.Forms.ComboBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboICPRLink = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'cboICPRLink
        '
        Me.cboICPRLink.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboICPRLink.Location = New System.Drawing.Point(19, 9)
        Me.cboICPRLink.Name = "cboICPRLink"
        Me.cboICPRLink.Size = New System.Drawing.Size(193, 24)
        Me.cboICPRLink.TabIndex = 0
        '
        'frmICPRLinkList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(224, 44)
        Me.Controls.Add(Me.cboICPRLink)
        Me.Name = "frmICPRLinkList"
        Me.Text = "ICPR Link List"
        Me.ResumeLayout(False)

    End Sub

End Class
