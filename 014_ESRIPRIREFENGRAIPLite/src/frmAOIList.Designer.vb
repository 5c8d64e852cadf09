Option Strict Off
Option Explicit On

Partial Public Class frmAOIList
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

    Friend WithEvents cboAOI As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboAOI = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'cboAOI
        '
        Me.cboAOI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAOI.Items.AddRange(New Object() {"Michigan", "Ohio"})
        Me.cboAOI.Location = New System.Drawing.Point(16, 8)
        Me.cboAOI.Name = "cboAOI"
        Me.cboAOI.Size = New System.Drawing.Size(80, 21)
        Me.cboAOI.TabIndex = 0
        '
        'frmAOIList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(146, 38)
        Me.Controls.Add(Me.cboAOI)
        Me.Name = "frmAOIList"
        Me.Text = "AOI List"
        Me.ResumeLayout(False)

    End Sub

End Class
