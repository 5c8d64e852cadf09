<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormBatchGlobalWatershedDelineation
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
        Me.txtApOutput2 = New System.Windows.Forms.TextBox
        Me.txtApOutput1 = New System.Windows.Forms.TextBox
        Me.LBLApOutput2 = New System.Windows.Forms.Label
        Me.LBLApOutput1 = New System.Windows.Forms.Label
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.txtDatapath = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.LBLAPINPUT4 = New System.Windows.Forms.Label
        Me.cboApInput4 = New System.Windows.Forms.ComboBox
        Me.cboApInput3 = New System.Windows.Forms.ComboBox
        Me.cboApInput2 = New System.Windows.Forms.ComboBox
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.lblSearchTolerance = New System.Windows.Forms.Label
        Me.LBLAPINPUT3 = New System.Windows.Forms.Label
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtApOutput2)
        Me.GroupBox1.Controls.Add(Me.txtApOutput1)
        Me.GroupBox1.Controls.Add(Me.LBLApOutput2)
        Me.GroupBox1.Controls.Add(Me.LBLApOutput1)
        Me.GroupBox1.Controls.Add(Me.btnBrowse)
        Me.GroupBox1.Controls.Add(Me.txtDatapath)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT4)
        Me.GroupBox1.Controls.Add(Me.cboApInput4)
        Me.GroupBox1.Controls.Add(Me.cboApInput3)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.lblSearchTolerance)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(340, 271)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'txtApOutput2
        '
        Me.txtApOutput2.Location = New System.Drawing.Point(131, 230)
        Me.txtApOutput2.Name = "txtApOutput2"
        Me.txtApOutput2.Size = New System.Drawing.Size(161, 20)
        Me.txtApOutput2.TabIndex = 20
        '
        'txtApOutput1
        '
        Me.txtApOutput1.Location = New System.Drawing.Point(131, 195)
        Me.txtApOutput1.Name = "txtApOutput1"
        Me.txtApOutput1.Size = New System.Drawing.Size(161, 20)
        Me.txtApOutput1.TabIndex = 19
        '
        'LBLApOutput2
        '
        Me.LBLApOutput2.AutoSize = True
        Me.LBLApOutput2.Location = New System.Drawing.Point(7, 235)
        Me.LBLApOutput2.Name = "LBLApOutput2"
        Me.LBLApOutput2.Size = New System.Drawing.Size(91, 13)
        Me.LBLApOutput2.TabIndex = 18
        Me.LBLApOutput2.Text = "LBLAPOUTPUT2"
        '
        'LBLApOutput1
        '
        Me.LBLApOutput1.AutoSize = True
        Me.LBLApOutput1.Location = New System.Drawing.Point(7, 199)
        Me.LBLApOutput1.Name = "LBLApOutput1"
        Me.LBLApOutput1.Size = New System.Drawing.Size(91, 13)
        Me.LBLApOutput1.TabIndex = 17
        Me.LBLApOutput1.Text = "LBLAPOUTPUT1"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(299, 162)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowse.TabIndex = 16
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'txtDatapath
        '
        Me.txtDatapath.Location = New System.Drawing.Point(131, 160)
        Me.txtDatapath.Name = "txtDatapath"
        Me.txtDatapath.Size = New System.Drawing.Size(161, 20)
        Me.txtDatapath.TabIndex = 15
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 163)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Datapath"
        '
        'LBLAPINPUT4
        '
        Me.LBLAPINPUT4.AutoSize = True
        Me.LBLAPINPUT4.Location = New System.Drawing.Point(5, 127)
        Me.LBLAPINPUT4.Name = "LBLAPINPUT4"
        Me.LBLAPINPUT4.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT4.TabIndex = 13
        Me.LBLAPINPUT4.Text = "LBLAPINPUT4"
        '
        'cboApInput4
        '
        Me.cboApInput4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput4.FormattingEnabled = True
        Me.cboApInput4.Location = New System.Drawing.Point(131, 124)
        Me.cboApInput4.Name = "cboApInput4"
        Me.cboApInput4.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput4.TabIndex = 12
        '
        'cboApInput3
        '
        Me.cboApInput3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput3.FormattingEnabled = True
        Me.cboApInput3.Location = New System.Drawing.Point(131, 88)
        Me.cboApInput3.Name = "cboApInput3"
        Me.cboApInput3.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput3.TabIndex = 10
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.FormattingEnabled = True
        Me.cboApInput2.Location = New System.Drawing.Point(131, 52)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(161, 21)
        Me.cboApInput2.TabIndex = 9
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
        'lblSearchTolerance
        '
        Me.lblSearchTolerance.AutoSize = True
        Me.lblSearchTolerance.Location = New System.Drawing.Point(5, 201)
        Me.lblSearchTolerance.Name = "lblSearchTolerance"
        Me.lblSearchTolerance.Size = New System.Drawing.Size(10, 13)
        Me.lblSearchTolerance.TabIndex = 3
        Me.lblSearchTolerance.Text = "."
        '
        'LBLAPINPUT3
        '
        Me.LBLAPINPUT3.AutoSize = True
        Me.LBLAPINPUT3.Location = New System.Drawing.Point(5, 91)
        Me.LBLAPINPUT3.Name = "LBLAPINPUT3"
        Me.LBLAPINPUT3.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT3.TabIndex = 2
        Me.LBLAPINPUT3.Text = "LBLAPINPUT3"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.AutoSize = True
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(5, 55)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT2.TabIndex = 1
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2"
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
        Me.GroupBox2.Location = New System.Drawing.Point(3, 280)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(340, 53)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(228, 19)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(135, 19)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(38, 19)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'FormBatchGlobalWatershedDelineation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(347, 340)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormBatchGlobalWatershedDelineation"
        Me.Text = "Batch Global Watershed Delineation"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearchTolerance As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cboApInput3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents txtApOutput2 As System.Windows.Forms.TextBox
    Friend WithEvents txtApOutput1 As System.Windows.Forms.TextBox
    Friend WithEvents LBLApOutput2 As System.Windows.Forms.Label
    Friend WithEvents LBLApOutput1 As System.Windows.Forms.Label
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents txtDatapath As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT4 As System.Windows.Forms.Label
    Friend WithEvents cboApInput4 As System.Windows.Forms.ComboBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
End Class
