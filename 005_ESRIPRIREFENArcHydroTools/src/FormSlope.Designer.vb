<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSlope
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtApOutput1 = New System.Windows.Forms.TextBox
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cboSlopeType = New System.Windows.Forms.ComboBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboSlopeType)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(301, 123)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Slope Type"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(131, 90)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(161, 20)
        Me.txtApOutput1.TabIndex = 5
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.FormattingEnabled = True
        Me.cboApInput1.Location = New System.Drawing.Point(131, 16)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput1.TabIndex = 4
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.AutoSize = True
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(5, 91)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(91, 13)
        Me.LBLAPOUTPUT1.TabIndex = 1
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.AutoSize = True
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(5, 19)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT1.TabIndex = 0
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmdCancel)
        Me.GroupBox2.Controls.Add(Me.cmdHelp)
        Me.GroupBox2.Controls.Add(Me.cmdOK)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 132)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(301, 54)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(208, 18)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(115, 18)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(18, 18)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cboSlopeType
        '
        Me.cboSlopeType.FormattingEnabled = True
        Me.cboSlopeType.Items.AddRange(New Object() {"PERCENT_RISE", "DEGREE"})
        Me.cboSlopeType.Location = New System.Drawing.Point(131, 52)
        Me.cboSlopeType.Name = "cboSlopeType"
        Me.cboSlopeType.Size = New System.Drawing.Size(161, 21)
        Me.cboSlopeType.TabIndex = 9
        Me.cboSlopeType.Text = "PERCENT_RISE"
        '
        'FormSlope
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(309, 197)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormSlope"
        Me.Text = "Slope"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboSlopeType As System.Windows.Forms.ComboBox
End Class
