Namespace ESRI.PRIREFEN.TimeSeriesMgr
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSCurveAcc
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents chkStandard As System.Windows.Forms.CheckBox
    Public WithEvents cmdGetDateT As System.Windows.Forms.Button
    Public WithEvents cmdGetDateS As System.Windows.Forms.Button
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents txtEndDate As System.Windows.Forms.TextBox
    Public WithEvents txtStartDate As System.Windows.Forms.TextBox
    Public WithEvents cmdHelp As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents cboTSTypeS As System.Windows.Forms.ComboBox
    Public WithEvents cboTSTypeT As System.Windows.Forms.ComboBox
    Public WithEvents chkOverwrite As System.Windows.Forms.CheckBox
    Public WithEvents lblEndDate As System.Windows.Forms.Label
    Public WithEvents lblStartDate As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
	'注意:  以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSCurveAcc))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.chkStandard = New System.Windows.Forms.CheckBox()
		Me.cmdGetDateT = New System.Windows.Forms.Button()
		Me.cmdGetDateS = New System.Windows.Forms.Button()
		Me.cmdAdd = New System.Windows.Forms.Button()
		Me.txtEndDate = New System.Windows.Forms.TextBox()
		Me.txtStartDate = New System.Windows.Forms.TextBox()
		Me.Frame1 = New System.Windows.Forms.GroupBox()
		Me.cmdHelp = New System.Windows.Forms.Button()
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cboTSTypeS = New System.Windows.Forms.ComboBox()
		Me.cboTSTypeT = New System.Windows.Forms.ComboBox()
		Me.chkOverwrite = New System.Windows.Forms.CheckBox()
		Me.lblEndDate = New System.Windows.Forms.Label()
		Me.lblStartDate = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		'
		'chkStandard
		'
		Me.chkStandard.BackColor = System.Drawing.SystemColors.Control
		Me.chkStandard.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkStandard.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkStandard.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkStandard.Location = New System.Drawing.Point(3, 120)
		Me.chkStandard.Name = "chkStandard"
		Me.chkStandard.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkStandard.Size = New System.Drawing.Size(149, 22)
		Me.chkStandard.TabIndex = 16
		Me.chkStandard.Text = "Using Standard Curve"
        Me.ToolTip1.SetToolTip(Me.chkStandard, "Use standard (FeatureID=0) when a drainage polygon does not have entries in the s" &
                "ource TS table.")
        Me.chkStandard.UseVisualStyleBackColor = False
		'
		'cmdGetDateT
		'
		Me.cmdGetDateT.BackColor = System.Drawing.SystemColors.Control
		Me.cmdGetDateT.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdGetDateT.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdGetDateT.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdGetDateT.Location = New System.Drawing.Point(393, 36)
		Me.cmdGetDateT.Name = "cmdGetDateT"
		Me.cmdGetDateT.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdGetDateT.Size = New System.Drawing.Size(61, 22)
		Me.cmdGetDateT.TabIndex = 15
		Me.cmdGetDateT.Text = "GetDate"
		Me.ToolTip1.SetToolTip(Me.cmdGetDateT, "Get Start/End Dates of the Target Table.")
		Me.cmdGetDateT.UseVisualStyleBackColor = False
		'
		'cmdGetDateS
		'
		Me.cmdGetDateS.BackColor = System.Drawing.SystemColors.Control
		Me.cmdGetDateS.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdGetDateS.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdGetDateS.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdGetDateS.Location = New System.Drawing.Point(393, 9)
		Me.cmdGetDateS.Name = "cmdGetDateS"
		Me.cmdGetDateS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdGetDateS.Size = New System.Drawing.Size(61, 22)
		Me.cmdGetDateS.TabIndex = 14
		Me.cmdGetDateS.Text = "GetDate"
		Me.ToolTip1.SetToolTip(Me.cmdGetDateS, "Get Start/End Dates of the Source Table.")
		Me.cmdGetDateS.UseVisualStyleBackColor = False
		'
		'cmdAdd
		'
		Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAdd.Location = New System.Drawing.Point(348, 36)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAdd.Size = New System.Drawing.Size(41, 21)
		Me.cmdAdd.TabIndex = 13
		Me.cmdAdd.Text = "Add"
		Me.cmdAdd.UseVisualStyleBackColor = False
		'
		'txtEndDate
		'
		Me.txtEndDate.AcceptsReturn = True
		Me.txtEndDate.BackColor = System.Drawing.SystemColors.Window
		Me.txtEndDate.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtEndDate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtEndDate.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtEndDate.Location = New System.Drawing.Point(279, 93)
		Me.txtEndDate.MaxLength = 0
		Me.txtEndDate.Name = "txtEndDate"
		Me.txtEndDate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtEndDate.Size = New System.Drawing.Size(163, 20)
		Me.txtEndDate.TabIndex = 12
		Me.txtEndDate.Text = "txtEndDate"
		'
		'txtStartDate
		'
		Me.txtStartDate.AcceptsReturn = True
		Me.txtStartDate.BackColor = System.Drawing.SystemColors.Window
		Me.txtStartDate.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtStartDate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtStartDate.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtStartDate.Location = New System.Drawing.Point(279, 63)
		Me.txtStartDate.MaxLength = 0
		Me.txtStartDate.Name = "txtStartDate"
		Me.txtStartDate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtStartDate.Size = New System.Drawing.Size(163, 20)
		Me.txtStartDate.TabIndex = 11
		Me.txtStartDate.Text = "txtStartDate"
		'
		'Frame1
		'
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.cmdHelp)
		Me.Frame1.Controls.Add(Me.cmdOK)
		Me.Frame1.Controls.Add(Me.cmdCancel)
		Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(158, 122)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(231, 49)
		Me.Frame1.TabIndex = 5
		Me.Frame1.TabStop = False
		'
		'cmdHelp
		'
		Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
		Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdHelp.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdHelp.Location = New System.Drawing.Point(90, 15)
		Me.cmdHelp.Name = "cmdHelp"
		Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdHelp.Size = New System.Drawing.Size(60, 26)
		Me.cmdHelp.TabIndex = 8
		Me.cmdHelp.Text = "Help"
		Me.cmdHelp.UseVisualStyleBackColor = False
		'
		'cmdOK
		'
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(18, 15)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(66, 26)
		Me.cmdOK.TabIndex = 7
		Me.cmdOK.Text = "OK"
		Me.cmdOK.UseVisualStyleBackColor = False
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(156, 15)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(57, 26)
		Me.cmdCancel.TabIndex = 6
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = False
		'
		'cboTSTypeS
		'
		Me.cboTSTypeS.BackColor = System.Drawing.SystemColors.Window
		Me.cboTSTypeS.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboTSTypeS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboTSTypeS.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboTSTypeS.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboTSTypeS.Location = New System.Drawing.Point(113, 9)
		Me.cboTSTypeS.Name = "cboTSTypeS"
		Me.cboTSTypeS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboTSTypeS.Size = New System.Drawing.Size(274, 22)
		Me.cboTSTypeS.TabIndex = 2
		'
		'cboTSTypeT
		'
		Me.cboTSTypeT.BackColor = System.Drawing.SystemColors.Window
		Me.cboTSTypeT.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboTSTypeT.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboTSTypeT.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboTSTypeT.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboTSTypeT.Location = New System.Drawing.Point(114, 36)
		Me.cboTSTypeT.Name = "cboTSTypeT"
		Me.cboTSTypeT.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboTSTypeT.Size = New System.Drawing.Size(229, 22)
		Me.cboTSTypeT.TabIndex = 1
		'
		'chkOverwrite
		'
		Me.chkOverwrite.BackColor = System.Drawing.SystemColors.Control
		Me.chkOverwrite.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkOverwrite.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkOverwrite.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkOverwrite.Location = New System.Drawing.Point(3, 147)
		Me.chkOverwrite.Name = "chkOverwrite"
		Me.chkOverwrite.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkOverwrite.Size = New System.Drawing.Size(159, 19)
		Me.chkOverwrite.TabIndex = 0
		Me.chkOverwrite.Text = "Overwrite Existing"
		Me.chkOverwrite.UseVisualStyleBackColor = False
		'
		'lblEndDate
		'
		Me.lblEndDate.BackColor = System.Drawing.SystemColors.Control
		Me.lblEndDate.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblEndDate.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblEndDate.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblEndDate.Location = New System.Drawing.Point(6, 93)
		Me.lblEndDate.Name = "lblEndDate"
		Me.lblEndDate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblEndDate.Size = New System.Drawing.Size(269, 18)
		Me.lblEndDate.TabIndex = 10
		Me.lblEndDate.Text = "End Date:"
		'
		'lblStartDate
		'
		Me.lblStartDate.BackColor = System.Drawing.SystemColors.Control
		Me.lblStartDate.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblStartDate.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStartDate.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblStartDate.Location = New System.Drawing.Point(6, 69)
		Me.lblStartDate.Name = "lblStartDate"
		Me.lblStartDate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblStartDate.Size = New System.Drawing.Size(269, 18)
		Me.lblStartDate.TabIndex = 9
		Me.lblStartDate.Text = "Start Date:"
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(6, 11)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(104, 16)
		Me.Label2.TabIndex = 4
		Me.Label2.Text = "Source TS Type:"
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(6, 39)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(104, 18)
		Me.Label3.TabIndex = 3
		Me.Label3.Text = "Target TS Type:"
		'
		'frmSCurveAcc
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(468, 179)
		Me.Controls.Add(Me.chkStandard)
		Me.Controls.Add(Me.cmdGetDateT)
		Me.Controls.Add(Me.cmdGetDateS)
		Me.Controls.Add(Me.cmdAdd)
		Me.Controls.Add(Me.txtEndDate)
		Me.Controls.Add(Me.txtStartDate)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.cboTSTypeS)
		Me.Controls.Add(Me.cboTSTypeT)
		Me.Controls.Add(Me.chkOverwrite)
		Me.Controls.Add(Me.lblEndDate)
		Me.Controls.Add(Me.lblStartDate)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label3)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 25)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmSCurveAcc"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "Accumulate SCurve"
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
End Namespace
