Partial Public Class ApUserForm
#Region " Windows Form Designer generated code "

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LBLAPOUTPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPINPUT4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCust As System.Windows.Forms.TextBox
    Friend WithEvents rbAM As System.Windows.Forms.RadioButton
    Friend WithEvents rbPM As System.Windows.Forms.RadioButton
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtCust = New System.Windows.Forms.TextBox()
        Me.LBLAPINPUT4 = New System.Windows.Forms.Label()
        Me.cboApInput4 = New System.Windows.Forms.ComboBox()
        Me.LBLAPOUTPUT2 = New System.Windows.Forms.Label()
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.txtApOutput2 = New System.Windows.Forms.TextBox()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.cboApInput3 = New System.Windows.Forms.ComboBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.rbAM = New System.Windows.Forms.RadioButton()
        Me.rbPM = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(238, 235)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(70, 20)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "OK"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(314, 235)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(70, 20)
        Me.cmdHelp.TabIndex = 11
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(390, 235)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(70, 20)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtCust)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT4)
        Me.GroupBox1.Controls.Add(Me.cboApInput4)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT2)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.cboApInput3)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(464, 213)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(288, 183)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "CustText:"
        '
        'txtCust
        '
        Me.txtCust.Location = New System.Drawing.Point(346, 180)
        Me.txtCust.Name = "txtCust"
        Me.txtCust.Size = New System.Drawing.Size(106, 20)
        Me.txtCust.TabIndex = 22
        '
        'LBLAPINPUT4
        '
        Me.LBLAPINPUT4.AutoSize = True
        Me.LBLAPINPUT4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT4.Location = New System.Drawing.Point(16, 114)
        Me.LBLAPINPUT4.Name = "LBLAPINPUT4"
        Me.LBLAPINPUT4.Size = New System.Drawing.Size(94, 13)
        Me.LBLAPINPUT4.TabIndex = 21
        Me.LBLAPINPUT4.Text = "LBLAPINPUT4:"
        '
        'cboApInput4
        '
        Me.cboApInput4.FormattingEnabled = True
        Me.cboApInput4.Location = New System.Drawing.Point(140, 111)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(312, 21)
        Me.cboApInput4.TabIndex = 20
        Me.cboApInput4.Text = "cboApInput4"
        '
        'LBLAPOUTPUT2
        '
        Me.LBLAPOUTPUT2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPOUTPUT2.Location = New System.Drawing.Point(16, 180)
        Me.LBLAPOUTPUT2.Name = "LBLAPOUTPUT2"
        Me.LBLAPOUTPUT2.Size = New System.Drawing.Size(116, 12)
        Me.LBLAPOUTPUT2.TabIndex = 19
        Me.LBLAPOUTPUT2.Text = "LBLAPOUTPUT2"
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(16, 154)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(116, 12)
        Me.LBLAPOUTPUT1.TabIndex = 18
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(16, 88)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(116, 16)
        Me.LBLAPINPUT3.TabIndex = 17
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3:"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(16, 56)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(116, 16)
        Me.LBLAPINPUT2.TabIndex = 16
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2:"
        '
        'txtApOutput2
        '
        Me.txtApOutput2.Location = New System.Drawing.Point(140, 180)
        Me.txtApOutput2.Name = "txtApOutput2"
        Me.txtApOutput2.Size = New System.Drawing.Size(142, 20)
        Me.txtApOutput2.TabIndex = 15
        Me.txtApOutput2.Text = "txtApOutput2"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(140, 154)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(312, 20)
        Me.txtApOutput1.TabIndex = 14
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput3
        '
        Me.cboApInput3.Location = New System.Drawing.Point(140, 84)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(312, 21)
        Me.cboApInput3.TabIndex = 13
        Me.cboApInput3.Text = "cboApInput3"
        '
        'cboApInput2
        '
        Me.cboApInput2.Location = New System.Drawing.Point(140, 52)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(312, 21)
        Me.cboApInput2.TabIndex = 12
        Me.cboApInput2.Text = "cboApInput2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(16, 20)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(116, 16)
        Me.LBLAPINPUT1.TabIndex = 11
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'cboApInput1
        '
        Me.cboApInput1.Location = New System.Drawing.Point(140, 16)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(312, 21)
        Me.cboApInput1.TabIndex = 10
        Me.cboApInput1.Text = "cboApInput1"
        '
        'rbAM
        '
        Me.rbAM.AutoSize = True
        Me.rbAM.Location = New System.Drawing.Point(13, 235)
        Me.rbAM.Name = "rbAM"
        Me.rbAM.Size = New System.Drawing.Size(41, 17)
        Me.rbAM.TabIndex = 14
        Me.rbAM.TabStop = True
        Me.rbAM.Text = "AM"
        Me.rbAM.UseVisualStyleBackColor = True
        '
        'rbPM
        '
        Me.rbPM.AutoSize = True
        Me.rbPM.Location = New System.Drawing.Point(60, 235)
        Me.rbPM.Name = "rbPM"
        Me.rbPM.Size = New System.Drawing.Size(41, 17)
        Me.rbPM.TabIndex = 15
        Me.rbPM.TabStop = True
        Me.rbPM.Text = "PM"
        Me.rbPM.UseVisualStyleBackColor = True
        '
        'ApUserForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(488, 267)
        Me.Controls.Add(Me.rbPM)
        Me.Controls.Add(Me.rbAM)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Name = "ApUserForm"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region
End Class
