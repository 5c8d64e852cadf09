<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormHydroNetworkGeneration
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label()
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label()
        Me.LBLAPOUTPUT1 = New System.Windows.Forms.Label()
        Me.LBLAPOUTPUT2 = New System.Windows.Forms.Label()
        Me.lblNetworkName = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cboAPINPUT3 = New System.Windows.Forms.ComboBox()
        Me.cboAPINPUT2 = New System.Windows.Forms.ComboBox()
        Me.cboAPINPUT1 = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtNetworkName = New System.Windows.Forms.TextBox()
        Me.TXTAPOUTPUT2 = New System.Windows.Forms.TextBox()
        Me.TXTAPOUTPUT1 = New System.Windows.Forms.TextBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.AutoSize = True
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(9, 16)
        Me.LBLAPINPUT1.Name = "LBLAPINPUT1"
        Me.LBLAPINPUT1.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT1.TabIndex = 0
        Me.LBLAPINPUT1.Text = "LBLAPINPUT1"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.AutoSize = True
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(9, 52)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT2.TabIndex = 1
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2"
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.AutoSize = True
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(9, 88)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT3.TabIndex = 2
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3"
        '
        'LBLAPOUTPUT1
        '
        Me.LBLAPOUTPUT1.AutoSize = True
        Me.LBLAPOUTPUT1.Location = New System.Drawing.Point(9, 27)
        Me.LBLAPOUTPUT1.Name = "LBLAPOUTPUT1"
        Me.LBLAPOUTPUT1.Size = New System.Drawing.Size(91, 13)
        Me.LBLAPOUTPUT1.TabIndex = 3
        Me.LBLAPOUTPUT1.Text = "LBLAPOUTPUT1"
        '
        'LBLAPOUTPUT2
        '
        Me.LBLAPOUTPUT2.AutoSize = True
        Me.LBLAPOUTPUT2.Location = New System.Drawing.Point(9, 59)
        Me.LBLAPOUTPUT2.Name = "LBLAPOUTPUT2"
        Me.LBLAPOUTPUT2.Size = New System.Drawing.Size(91, 13)
        Me.LBLAPOUTPUT2.TabIndex = 4
        Me.LBLAPOUTPUT2.Text = "LBLAPOUTPUT2"
        '
        'lblNetworkName
        '
        Me.lblNetworkName.AutoSize = True
        Me.lblNetworkName.Location = New System.Drawing.Point(9, 91)
        Me.lblNetworkName.Name = "lblNetworkName"
        Me.lblNetworkName.Size = New System.Drawing.Size(78, 13)
        Me.lblNetworkName.TabIndex = 5
        Me.lblNetworkName.Text = "Network Name"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboAPINPUT3)
        Me.GroupBox2.Controls.Add(Me.cboAPINPUT2)
        Me.GroupBox2.Controls.Add(Me.cboAPINPUT1)
        Me.GroupBox2.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox2.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox2.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(305, 118)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        '
        'cboAPINPUT3
        '
        Me.cboAPINPUT3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAPINPUT3.FormattingEnabled = True
        Me.cboAPINPUT3.Location = New System.Drawing.Point(115, 84)
        Me.cboAPINPUT3.Name = "cboAPINPUT3"
        Me.cboAPINPUT3.Size = New System.Drawing.Size(160, 21)
        Me.cboAPINPUT3.TabIndex = 5
        '
        'cboAPINPUT2
        '
        Me.cboAPINPUT2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAPINPUT2.FormattingEnabled = True
        Me.cboAPINPUT2.Location = New System.Drawing.Point(115, 48)
        Me.cboAPINPUT2.Name = "cboAPINPUT2"
        Me.cboAPINPUT2.Size = New System.Drawing.Size(160, 21)
        Me.cboAPINPUT2.TabIndex = 4
        '
        'cboAPINPUT1
        '
        Me.cboAPINPUT1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAPINPUT1.FormattingEnabled = True
        Me.cboAPINPUT1.Location = New System.Drawing.Point(115, 12)
        Me.cboAPINPUT1.Name = "cboAPINPUT1"
        Me.cboAPINPUT1.Size = New System.Drawing.Size(160, 21)
        Me.cboAPINPUT1.TabIndex = 3
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtNetworkName)
        Me.GroupBox3.Controls.Add(Me.TXTAPOUTPUT2)
        Me.GroupBox3.Controls.Add(Me.TXTAPOUTPUT1)
        Me.GroupBox3.Controls.Add(Me.lblNetworkName)
        Me.GroupBox3.Controls.Add(Me.LBLAPOUTPUT1)
        Me.GroupBox3.Controls.Add(Me.LBLAPOUTPUT2)
        Me.GroupBox3.Location = New System.Drawing.Point(3, 127)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(305, 117)
        Me.GroupBox3.TabIndex = 7
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Hydro Network Definition"
        '
        'txtNetworkName
        '
        Me.txtNetworkName.Location = New System.Drawing.Point(115, 91)
        Me.txtNetworkName.Name = "txtNetworkName"
        Me.txtNetworkName.Size = New System.Drawing.Size(160, 20)
        Me.txtNetworkName.TabIndex = 8
        Me.txtNetworkName.Text = "ArcHydro"
        '
        'TXTAPOUTPUT2
        '
        Me.TXTAPOUTPUT2.Location = New System.Drawing.Point(115, 57)
        Me.TXTAPOUTPUT2.Name = "TXTAPOUTPUT2"
        Me.TXTAPOUTPUT2.Size = New System.Drawing.Size(160, 20)
        Me.TXTAPOUTPUT2.TabIndex = 7
        Me.TXTAPOUTPUT2.Text = "TXTAPOUTPUT2"
        '
        'TXTAPOUTPUT1
        '
        Me.TXTAPOUTPUT1.Location = New System.Drawing.Point(115, 23)
        Me.TXTAPOUTPUT1.Name = "TXTAPOUTPUT1"
        Me.TXTAPOUTPUT1.Size = New System.Drawing.Size(160, 20)
        Me.TXTAPOUTPUT1.TabIndex = 6
        Me.TXTAPOUTPUT1.Text = "TXTAPOUTPUT1"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmdCancel)
        Me.GroupBox4.Controls.Add(Me.cmdHelp)
        Me.GroupBox4.Controls.Add(Me.cmdOK)
        Me.GroupBox4.Location = New System.Drawing.Point(3, 245)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(305, 55)
        Me.GroupBox4.TabIndex = 8
        Me.GroupBox4.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(210, 19)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(115, 19)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(20, 19)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'FormHydroNetworkGeneration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(310, 305)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Name = "FormHydroNetworkGeneration"
        Me.Text = "Hydro Network Generation"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPOUTPUT1 As System.Windows.Forms.Label
    Friend WithEvents LBLAPOUTPUT2 As System.Windows.Forms.Label
    Friend WithEvents lblNetworkName As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cboAPINPUT1 As System.Windows.Forms.ComboBox
    Friend WithEvents cboAPINPUT2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboAPINPUT3 As System.Windows.Forms.ComboBox
    Friend WithEvents TXTAPOUTPUT1 As System.Windows.Forms.TextBox
    Friend WithEvents TXTAPOUTPUT2 As System.Windows.Forms.TextBox
    Friend WithEvents txtNetworkName As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
