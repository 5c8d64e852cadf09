Partial Public Class frmHEPLayersList
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents cboHEPLayers As System.Windows.Forms.ComboBox
    Private components As System.ComponentModel.IContainer
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboHEPLayers = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cboHEPLayers
        '
        Me.cboHEPLayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHEPLayers.Location = New System.Drawing.Point(16, 8)
        Me.cboHEPLayers.Name = "cboHEPLayers"
        Me.cboHEPLayers.Size = New System.Drawing.Size(137, 21)
        Me.cboHEPLayers.TabIndex = 0
        '
        'frmHEPLayersList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(176, 38)
        Me.Controls.Add(Me.cboHEPLayers)
        Me.Name = "frmHEPLayersList"
        Me.Text = "HEP Layers List"
        Me.ResumeLayout(False)

    End Sub

End Class
