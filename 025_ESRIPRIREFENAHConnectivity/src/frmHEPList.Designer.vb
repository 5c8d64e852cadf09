Partial Class frmHEPList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cboHEP As System.Windows.Forms.ComboBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboHEP = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cboHEP
        '
        Me.cboHEP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHEP.Location = New System.Drawing.Point(19, 9)
        Me.cboHEP.Name = "cboHEP"
        Me.cboHEP.Size = New System.Drawing.Size(130, 24)
        Me.cboHEP.TabIndex = 0
        '
        'frmHEPList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(159, 38)
        Me.Controls.Add(Me.cboHEP)
        Me.Name = "frmHEPList"
        Me.Text = "HEP List"
        Me.ResumeLayout(False)

    End Sub

End Class
