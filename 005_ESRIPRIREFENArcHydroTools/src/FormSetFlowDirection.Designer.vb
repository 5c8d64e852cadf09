<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSetFlowDirection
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSetFlowDirection))
		Me.GroupBox1 = New System.Windows.Forms.GroupBox()
		Me.cmdSelectAll = New System.Windows.Forms.Button()
		Me.lstEdgeLayers = New System.Windows.Forms.ListBox()
		Me.GroupBox2 = New System.Windows.Forms.GroupBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.cboFlowDirField = New System.Windows.Forms.ComboBox()
		Me.cboFlowDirType = New System.Windows.Forms.ComboBox()
		Me.GroupBox4 = New System.Windows.Forms.GroupBox()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdHelp = New System.Windows.Forms.Button()
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.GroupBox1.SuspendLayout()
		Me.GroupBox2.SuspendLayout()
		Me.GroupBox4.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.cmdSelectAll)
		Me.GroupBox1.Controls.Add(Me.lstEdgeLayers)
		Me.GroupBox1.Location = New System.Drawing.Point(6, 9)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(291, 148)
		Me.GroupBox1.TabIndex = 0
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Layers"
		'
		'cmdSelectAll
		'
		Me.cmdSelectAll.Location = New System.Drawing.Point(212, 74)
		Me.cmdSelectAll.Name = "cmdSelectAll"
		Me.cmdSelectAll.Size = New System.Drawing.Size(61, 23)
		Me.cmdSelectAll.TabIndex = 1
		Me.cmdSelectAll.Text = "Select All"
		Me.cmdSelectAll.UseVisualStyleBackColor = True
		'
		'lstEdgeLayers
		'
		Me.lstEdgeLayers.FormattingEnabled = True
		Me.lstEdgeLayers.Location = New System.Drawing.Point(11, 25)
		Me.lstEdgeLayers.Name = "lstEdgeLayers"
		Me.lstEdgeLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
		Me.lstEdgeLayers.Size = New System.Drawing.Size(183, 108)
		Me.lstEdgeLayers.TabIndex = 0
		'
		'GroupBox2
		'
		Me.GroupBox2.Controls.Add(Me.Label1)
		Me.GroupBox2.Controls.Add(Me.cboFlowDirField)
		Me.GroupBox2.Controls.Add(Me.cboFlowDirType)
		Me.GroupBox2.Location = New System.Drawing.Point(312, 14)
		Me.GroupBox2.Name = "GroupBox2"
		Me.GroupBox2.Size = New System.Drawing.Size(189, 143)
		Me.GroupBox2.TabIndex = 1
		Me.GroupBox2.TabStop = False
		Me.GroupBox2.Text = "Select Flow Direction"
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(7, 69)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(143, 13)
		Me.Label1.TabIndex = 1
		Me.Label1.Text = "Common Flow Direction Field"
		'
		'cboFlowDirField
		'
		Me.cboFlowDirField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboFlowDirField.FormattingEnabled = True
		Me.cboFlowDirField.Location = New System.Drawing.Point(10, 94)
		Me.cboFlowDirField.Name = "cboFlowDirField"
		Me.cboFlowDirField.Size = New System.Drawing.Size(162, 21)
		Me.cboFlowDirField.TabIndex = 2
		'
		'cboFlowDirType
		'
		Me.cboFlowDirType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboFlowDirType.FormattingEnabled = True
		Me.cboFlowDirType.Items.AddRange(New Object() {"WITH_DIGITIZED", "UNINITIALIZED", "AGAINST_DIGITIZED", "INDETERMINATE", "FLOWDIR_ATTRIBUTE"})
		Me.cboFlowDirType.Location = New System.Drawing.Point(10, 29)
		Me.cboFlowDirType.Name = "cboFlowDirType"
		Me.cboFlowDirType.Size = New System.Drawing.Size(162, 21)
		Me.cboFlowDirType.TabIndex = 4
		'
		'GroupBox4
		'
		Me.GroupBox4.Controls.Add(Me.cmdCancel)
		Me.GroupBox4.Controls.Add(Me.cmdHelp)
		Me.GroupBox4.Controls.Add(Me.cmdOK)
		Me.GroupBox4.Location = New System.Drawing.Point(6, 163)
		Me.GroupBox4.Name = "GroupBox4"
		Me.GroupBox4.Size = New System.Drawing.Size(495, 55)
		Me.GroupBox4.TabIndex = 3
		Me.GroupBox4.TabStop = False
		'
		'cmdCancel
		'
		Me.cmdCancel.Location = New System.Drawing.Point(317, 18)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
		Me.cmdCancel.TabIndex = 2
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdHelp
		'
		Me.cmdHelp.Location = New System.Drawing.Point(210, 18)
		Me.cmdHelp.Name = "cmdHelp"
		Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
		Me.cmdHelp.TabIndex = 1
		Me.cmdHelp.Text = "Help"
		Me.cmdHelp.UseVisualStyleBackColor = True
		'
		'cmdOK
		'
		Me.cmdOK.Location = New System.Drawing.Point(103, 18)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(75, 23)
		Me.cmdOK.TabIndex = 0
		Me.cmdOK.Text = "OK"
		Me.cmdOK.UseVisualStyleBackColor = True
		'
		'FormSetFlowDirection
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(504, 222)
		Me.Controls.Add(Me.GroupBox4)
		Me.Controls.Add(Me.GroupBox2)
		Me.Controls.Add(Me.GroupBox1)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "FormSetFlowDirection"
		Me.Text = "Set Flow Direction"
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox2.ResumeLayout(False)
		Me.GroupBox2.PerformLayout()
		Me.GroupBox4.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents lstEdgeLayers As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cboFlowDirField As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cboFlowDirType As System.Windows.Forms.ComboBox
End Class
