<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormComputeGlobalParameters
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormComputeGlobalParameters))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtGlobalDatapath = New System.Windows.Forms.TextBox
        Me.cboApInput2 = New System.Windows.Forms.ComboBox
        Me.cboApInput1 = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.LBLAPINPUT2 = New System.Windows.Forms.Label
        Me.LBLAPINPUT1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnBrowse)
        Me.GroupBox1.Controls.Add(Me.txtGlobalDatapath)
        Me.GroupBox1.Controls.Add(Me.cboApInput2)
        Me.GroupBox1.Controls.Add(Me.cboApInput1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT2)
        Me.GroupBox1.Controls.Add(Me.LBLAPINPUT1)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(374, 136)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'txtGlobalDatapath
        '
        Me.txtGlobalDatapath.Location = New System.Drawing.Point(152, 97)
        Me.txtGlobalDatapath.Name = "txtGlobalDatapath"
        Me.txtGlobalDatapath.Size = New System.Drawing.Size(174, 20)
        Me.txtGlobalDatapath.TabIndex = 5
        '
        'cboApInput2
        '
        Me.cboApInput2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput2.FormattingEnabled = True
        Me.cboApInput2.Location = New System.Drawing.Point(152, 57)
        Me.cboApInput2.Name = "cboApInput2"
        Me.cboApInput2.Size = New System.Drawing.Size(174, 21)
        Me.cboApInput2.TabIndex = 4
        '
        'cboApInput1
        '
        Me.cboApInput1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboApInput1.FormattingEnabled = True
        Me.cboApInput1.Location = New System.Drawing.Point(152, 17)
        Me.cboApInput1.Name = "cboApInput1"
        Me.cboApInput1.Size = New System.Drawing.Size(174, 21)
        Me.cboApInput1.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 100)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Global Data Path"
        '
        'LBLAPINPUT2
        '
        Me.LBLAPINPUT2.AutoSize = True
        Me.LBLAPINPUT2.Location = New System.Drawing.Point(10, 60)
        Me.LBLAPINPUT2.Name = "LBLAPINPUT2"
        Me.LBLAPINPUT2.Size = New System.Drawing.Size(79, 13)
        Me.LBLAPINPUT2.TabIndex = 1
        Me.LBLAPINPUT2.Text = "LBLAPINPUT2"
        '
        'LBLAPINPUT1
        '
        Me.LBLAPINPUT1.AutoSize = True
        Me.LBLAPINPUT1.Location = New System.Drawing.Point(10, 20)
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
        Me.GroupBox2.Location = New System.Drawing.Point(3, 139)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(374, 41)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(255, 13)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(55, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(160, 13)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(55, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(65, 13)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(55, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(344, 97)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(24, 23)
        Me.btnBrowse.TabIndex = 6
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'FormComputeGlobalParameters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(381, 187)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormComputeGlobalParameters"
        Me.Text = "Compute Global Parameters"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGlobalDatapath As System.Windows.Forms.TextBox
    Friend WithEvents cboApInput2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboApInput1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT2 As System.Windows.Forms.Label
    Friend WithEvents LBLAPINPUT1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
End Class
