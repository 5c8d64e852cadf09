Partial Class frmAOIPropertiesList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cboAOI As System.Windows.Forms.ComboBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboAOI = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'cboAOI
        '
        Me.cboAOI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAOI.Items.AddRange(New Object() {"All", "Drinking Water", "Fisheries"})
        Me.cboAOI.Location = New System.Drawing.Point(16, 8)
        Me.cboAOI.Name = "cboAOI"
        Me.cboAOI.Size = New System.Drawing.Size(80, 21)
        Me.cboAOI.TabIndex = 0
        '
        'frmAOIPropertiesList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(146, 38)
        Me.Controls.Add(Me.cboAOI)
        Me.Name = "frmAOIPropertiesList"
        Me.Text = "AOI List"
        Me.ResumeLayout(False)

    End Sub
End Class
