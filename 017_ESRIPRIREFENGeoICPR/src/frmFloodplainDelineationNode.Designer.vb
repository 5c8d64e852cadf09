<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFloodplainDelineationNode
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPINPUT4 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT5 As System.Windows.Forms.Label
    Friend WithEvents cboApInput5 As System.Windows.Forms.ComboBox
    Friend WithEvents chkIncludeDisconnected As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LBLAPINPUT5 = New System.Windows.Forms.Label()
        Me.cboApInput5 = New System.Windows.Forms.ComboBox()
        Me.LBLAPINPUT4 = New System.Windows.Forms.Label()
        Me.cboApInput4 = New System.Windows.Forms.ComboBox()
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.chkIncludeDisconnected = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(133, 245)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(56, 27)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "OK"
        '
        'cmdHelp
        '
        Me.cmdHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.Location = New System.Drawing.Point(209, 245)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(56, 27)
        Me.cmdHelp.TabIndex = 11
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(285, 245)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(56, 27)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkIncludeDisconnected)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT5)
        Me.GroupBox1.Controls.Add(Me.cboApInput5)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT4)
        Me.GroupBox1.Controls.Add(Me.cboApInput4)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.cboApInput3)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(464, 225)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        '
        'LBLAPINPUT5
        '
        Me.LBLAPINPUT5.AutoSize = True
        Me.LBLAPINPUT5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT5.Location = New System.Drawing.Point(16, 146)
        Me.LBLAPINPUT5.Name = "LBLAPINPUT5"
        Me.LBLAPINPUT5.Size = New System.Drawing.Size(82, 13)
        Me.LBLAPINPUT5.TabIndex = 23
        Me.LBLAPINPUT5.Text = "LBLAPINPUT5:"
        '
        'cboApInput5
        '
        Me.cboApInput5.FormattingEnabled = True
        Me.cboApInput5.Location = New System.Drawing.Point(223, 140)
        Me.cboApInput5.Name = "cboApInput5"
        Me.cboApInput5.Size = New System.Drawing.Size(229, 21)
        Me.cboApInput5.TabIndex = 22
        Me.cboApInput5.Text = "cboApInput5"
        '
        'LBLAPINPUT4
        '
        Me.LBLAPINPUT4.AutoSize = True
        Me.LBLAPINPUT4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT4.Location = New System.Drawing.Point(16, 115)
        Me.LBLAPINPUT4.Name = "LBLAPINPUT4"
        Me.LBLAPINPUT4.Size = New System.Drawing.Size(82, 13)
        Me.LBLAPINPUT4.TabIndex = 21
        Me.LBLAPINPUT4.Text = "LBLAPINPUT4:"
        '
        'cboApInput4
        '
        Me.cboApInput4.FormattingEnabled = True
        Me.cboApInput4.Location = New System.Drawing.Point(223, 109)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(229, 21)
        Me.cboApInput4.TabIndex = 20
        Me.cboApInput4.Text = "cboApInput4"
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(16, 176)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(186, 20)
        Me.LBLAPOUTPUT1.TabIndex = 18
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(16, 82)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(186, 20)
        Me.LBLAPINPUT3.TabIndex = 17
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3:"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(16, 49)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(186, 20)
        Me.LBLAPINPUT2.TabIndex = 16
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2:"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(223, 171)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(229, 20)
        Me.txtApOutput1.TabIndex = 14
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput3
        '
        Me.cboApInput3.Location = New System.Drawing.Point(223, 78)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(229, 21)
        Me.cboApInput3.TabIndex = 13
        Me.cboApInput3.Text = "cboApInput3"
        '
        'cboApInput2
        '
        Me.cboApInput2.Location = New System.Drawing.Point(223, 47)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(229, 21)
        Me.cboApInput2.TabIndex = 12
        Me.cboApInput2.Text = "cboApInput2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(16, 16)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(186, 20)
        Me.LBLAPINPUT1.TabIndex = 11
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'cboApInput1
        '
        Me.cboApInput1.Location = New System.Drawing.Point(223, 16)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(229, 21)
        Me.cboApInput1.TabIndex = 10
        Me.cboApInput1.Text = "cboApInput1"
        '
        'chkIncludeDisconnected
        '
        Me.chkIncludeDisconnected.AutoSize = True
        Me.chkIncludeDisconnected.Checked = True
        Me.chkIncludeDisconnected.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeDisconnected.Location = New System.Drawing.Point(16, 202)
        Me.chkIncludeDisconnected.Name = "chkIncludeDisconnected"
        Me.chkIncludeDisconnected.Size = New System.Drawing.Size(186, 17)
        Me.chkIncludeDisconnected.TabIndex = 14
        Me.chkIncludeDisconnected.Text = "Include Disconnected Floodplains"
        Me.chkIncludeDisconnected.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(8, 230)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(464, 48)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        '
        'frmFloodplainDelineationNode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(475, 281)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Name = "frmFloodplainDelineationNode"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
