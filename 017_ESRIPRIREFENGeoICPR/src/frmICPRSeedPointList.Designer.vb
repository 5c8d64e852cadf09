Partial Class frmICPRSeedPointList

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
    Friend WithEvents cboICPRSeedPoint As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboICPRSeedPoint = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'cboICPRSeedPoint
        '
        Me.cboICPRSeedPoint.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboICPRSeedPoint.Location = New System.Drawing.Point(16, 8)
        Me.cboICPRSeedPoint.Name = "cboICPRSeedPoint"
        Me.cboICPRSeedPoint.Size = New System.Drawing.Size(116, 21)
        Me.cboICPRSeedPoint.TabIndex = 0
        '
        'frmICPRSeedPointList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(143, 36)
        Me.Controls.Add(Me.cboICPRSeedPoint)
        Me.Name = "frmICPRSeedPointList"
        Me.Text = "ICPR Seed Point List"
        Me.ResumeLayout(False)

    End Sub

End Class
