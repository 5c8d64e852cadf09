<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormBuildWalls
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtBreachLineBuffer = New System.Windows.Forms.TextBox()
        Me.txtInnerWallBuffer = New System.Windows.Forms.TextBox()
        Me.txtInnerWallHeight = New System.Windows.Forms.TextBox()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.cboApInput4 = New System.Windows.Forms.ComboBox()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT4 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtBreachLineBuffer)
        Me.GroupBox1.Controls.Add(Me.txtInnerWallBuffer)
        Me.GroupBox1.Controls.Add(Me.txtInnerWallHeight)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.cboApInput4)
        Me.GroupBox1.Controls.Add(Me.cboApInput3)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT4)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(346, 303)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'txtBreachLineBuffer
        '
        Me.txtBreachLineBuffer.Location = New System.Drawing.Point(239, 268)
        Me.txtBreachLineBuffer.Name = "txtBreachLineBuffer"
        Me.txtBreachLineBuffer.Size = New System.Drawing.Size(100, 20)
        Me.txtBreachLineBuffer.TabIndex = 15
        Me.txtBreachLineBuffer.Text = "0"
        '
        'txtInnerWallBuffer
        '
        Me.txtInnerWallBuffer.Location = New System.Drawing.Point(239, 234)
        Me.txtInnerWallBuffer.Name = "txtInnerWallBuffer"
        Me.txtInnerWallBuffer.Size = New System.Drawing.Size(100, 20)
        Me.txtInnerWallBuffer.TabIndex = 14
        Me.txtInnerWallBuffer.Text = "0"
        '
        'txtInnerWallHeight
        '
        Me.txtInnerWallHeight.Location = New System.Drawing.Point(239, 200)
        Me.txtInnerWallHeight.Name = "txtInnerWallHeight"
        Me.txtInnerWallHeight.Size = New System.Drawing.Size(100, 20)
        Me.txtInnerWallHeight.TabIndex = 13
        Me.txtInnerWallHeight.Text = "500"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(164, 155)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(175, 20)
        Me.txtApOutput1.TabIndex = 12
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput4
        '
        Me.cboApInput4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput4.FormattingEnabled = True
        Me.cboApInput4.Location = New System.Drawing.Point(164, 121)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(175, 21)
        Me.cboApInput4.TabIndex = 11
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.FormattingEnabled = True
        Me.cboApInput3.Location = New System.Drawing.Point(164, 87)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(175, 21)
        Me.cboApInput3.TabIndex = 10
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.FormattingEnabled = True
        Me.cboApInput2.Location = New System.Drawing.Point(164, 53)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(175, 21)
        Me.cboApInput2.TabIndex = 9
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.FormattingEnabled = True
        Me.cboApInput1.Location = New System.Drawing.Point(164, 19)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(175, 21)
        Me.cboApInput1.TabIndex = 8
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 272)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(175, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Breach Line Buffer (number of cells)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(17, 238)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(166, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Inner Wall Buffer (number of cells)"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 204)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(152, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Inner Wall Height (DEM Z-unit)"
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.AutoSize = True
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(7, 156)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(91, 13)
        Me.LBLAPOUTPUT1.TabIndex = 4
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPINPUT4
        '
        Me.LBLAPINPUT4.AutoSize = True
        Me.LBLAPINPUT4.Location = New System.Drawing.Point(7, 123)
        Me.LBLAPINPUT4.Name = "LBLAPINPUT4"
        Me.LBLAPINPUT4.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT4.TabIndex = 3
        Me.LBLAPINPUT4.Text = "LBLAPINPUT4"
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.AutoSize = True
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(7, 90)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT3.TabIndex = 2
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.AutoSize = True
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(7, 57)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT2.TabIndex = 1
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.AutoSize = True
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(7, 24)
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
        Me.GroupBox2.Location = New System.Drawing.Point(6, 313)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(346, 50)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(234, 20)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(136, 20)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(38, 20)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'FormBuildWalls
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 370)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormBuildWalls"
        Me.Text = "Build Walls"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtBreachLineBuffer As System.Windows.Forms.TextBox
    Friend WithEvents txtInnerWallBuffer As System.Windows.Forms.TextBox
    Friend WithEvents txtInnerWallHeight As System.Windows.Forms.TextBox
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT4 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
End Class
