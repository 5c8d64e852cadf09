Option Strict Off
Option Explicit On

Partial Class ApEFMCircleForm

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDist As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDelta As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboAngles As System.Windows.Forms.ComboBox
    Friend WithEvents txtLevel As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LBLAPOUTPUT2 As System.Windows.Forms.Label
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtLevel = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboAngles = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDelta = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDist = New System.Windows.Forms.TextBox()
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.txtApOutput1 = New System.Windows.Forms.TextBox()
        Me.cboApInput2 = New System.Windows.Forms.ComboBox()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.cboApInput1 = New System.Windows.Forms.ComboBox()
        Me.txtApOutput2 = New System.Windows.Forms.TextBox()
        Me.LBLAPOUTPUT2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(266, 180)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(70, 20)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "OK"
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(342, 180)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(70, 20)
        Me.cmdHelp.TabIndex = 11
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(418, 180)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(70, 20)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtLevel)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.cboAngles)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtDelta)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtDist)
        Me.GroupBox1.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(485, 170)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        '
        'txtLevel
        '
        Me.txtLevel.Location = New System.Drawing.Point(436, 138)
        Me.txtLevel.Name = "txtLevel"
        Me.txtLevel.Size = New System.Drawing.Size(38, 20)
        Me.txtLevel.TabIndex = 31
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(248, 142)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Direction:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(363, 142)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 30
        Me.Label4.Text = "Min Level:"
        '
        'cboAngles
        '
        Me.cboAngles.FormattingEnabled = True
        Me.cboAngles.Location = New System.Drawing.Point(316, 138)
        Me.cboAngles.Name = "cboAngles"
        Me.cboAngles.Size = New System.Drawing.Size(41, 21)
        Me.cboAngles.TabIndex = 28
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(115, 142)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 13)
        Me.Label2.TabIndex = 27
        Me.Label2.Text = "Shift Distance:"
        '
        'txtDelta
        '
        Me.txtDelta.Location = New System.Drawing.Point(212, 138)
        Me.txtDelta.Name = "txtDelta"
        Me.txtDelta.Size = New System.Drawing.Size(30, 20)
        Me.txtDelta.TabIndex = 26
        Me.txtDelta.Text = "0"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 142)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Radius:"
        '
        'txtDist
        '
        Me.txtDist.Location = New System.Drawing.Point(73, 138)
        Me.txtDist.Name = "txtDist"
        Me.txtDist.Size = New System.Drawing.Size(36, 20)
        Me.txtDist.TabIndex = 22
        Me.txtDist.Text = "180"
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(16, 78)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(175, 12)
        Me.LBLAPOUTPUT1.TabIndex = 18
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(16, 49)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(175, 16)
        Me.LBLAPINPUT2.TabIndex = 16
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2:"
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(197, 78)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(277, 20)
        Me.txtApOutput1.TabIndex = 14
        Me.txtApOutput1.Text = "txtApOutput1"
        '
        'cboApInput2
        '
        Me.cboApInput2.Location = New System.Drawing.Point(197, 46)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(277, 21)
        Me.cboApInput2.TabIndex = 12
        Me.cboApInput2.Text = "cboApInput2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(16, 20)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(175, 16)
        Me.LBLAPINPUT1.TabIndex = 11
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'cboApInput1
        '
        Me.cboApInput1.Location = New System.Drawing.Point(197, 17)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(277, 21)
        Me.cboApInput1.TabIndex = 10
        Me.cboApInput1.Text = "cboApInput1"
        '
        'txtApOutput2
        '
        Me.txtApOutput2.Location = New System.Drawing.Point(197, 108)
        Me.txtApOutput2.Name = "txtApOutput2"
        Me.txtApOutput2.Size = New System.Drawing.Size(277, 20)
        Me.txtApOutput2.TabIndex = 24
        Me.txtApOutput2.Text = "txtApOutput2"
        '
        'LBLAPOUTPUT2
        '
        Me.LBLAPOUTPUT2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLAPOUTPUT2.Location = New System.Drawing.Point(16, 108)
        Me.LBLAPOUTPUT2.Name = "LBLAPOUTPUT2"
        Me.LBLAPOUTPUT2.Size = New System.Drawing.Size(175, 12)
        Me.LBLAPOUTPUT2.TabIndex = 25
        Me.LBLAPOUTPUT2.Text = "LBLAPOUTPUT2"
        '
        'ApEFMCircleForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(507, 213)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "ApEFMCircleForm"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
