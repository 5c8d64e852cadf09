Namespace ESRI.PRIREFEN.TimeSeriesMgr
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTimeSteps
	Inherits System.Windows.Forms.Form
	'Windows Form Designer generated code

	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdReset As System.Windows.Forms.Button
	Public WithEvents chkSave As System.Windows.Forms.CheckBox
	Public CommonDialog1Color As System.Windows.Forms.ColorDialog
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents cboClassCount As System.Windows.Forms.ComboBox
	Public WithEvents lblEndColor As System.Windows.Forms.Label
	Public WithEvents lblStartColor As System.Windows.Forms.Label
	Public WithEvents _Label1_2 As System.Windows.Forms.Label
	Public WithEvents Frame3 As System.Windows.Forms.GroupBox
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Public WithEvents cmdHelp As System.Windows.Forms.Button
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents cboIntervals As System.Windows.Forms.ComboBox
	Public WithEvents cmdAuto As System.Windows.Forms.Button
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents Timer1 As System.Windows.Forms.Timer
	Public WithEvents cmdPreProcessing As System.Windows.Forms.Button
	Public WithEvents chkShowText As System.Windows.Forms.CheckBox
	Public WithEvents chkAuto As System.Windows.Forms.CheckBox
	Public WithEvents chkFullRange As System.Windows.Forms.CheckBox
	Public WithEvents cboTSTypeID As System.Windows.Forms.ComboBox
	Public WithEvents cmdUpdate As System.Windows.Forms.Button
	Public WithEvents cboTSDateTime As System.Windows.Forms.ComboBox
	Public WithEvents _Label1_1 As System.Windows.Forms.Label
	Public WithEvents _Label1_0 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTimeSteps))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdReset = New System.Windows.Forms.Button
        Me.chkSave = New System.Windows.Forms.CheckBox
        Me.cboClassCount = New System.Windows.Forms.ComboBox
        Me.lblEndColor = New System.Windows.Forms.Label
        Me.lblStartColor = New System.Windows.Forms.Label
        Me.cmdAuto = New System.Windows.Forms.Button
        Me.chkAuto = New System.Windows.Forms.CheckBox
        Me.chkFullRange = New System.Windows.Forms.CheckBox
        Me.CommonDialog1Color = New System.Windows.Forms.ColorDialog
        Me.Frame3 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me._Label1_2 = New System.Windows.Forms.Label
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.cboIntervals = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.cmdPreProcessing = New System.Windows.Forms.Button
        Me.chkShowText = New System.Windows.Forms.CheckBox
        Me.cboTSTypeID = New System.Windows.Forms.ComboBox
        Me.cmdUpdate = New System.Windows.Forms.Button
        Me.cboTSDateTime = New System.Windows.Forms.ComboBox
        Me._Label1_1 = New System.Windows.Forms.Label
        Me._Label1_0 = New System.Windows.Forms.Label
        Me.Frame3.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdReset
        '
        Me.cmdReset.BackColor = System.Drawing.SystemColors.Control
        Me.cmdReset.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdReset.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdReset.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdReset.Location = New System.Drawing.Point(369, 3)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdReset.Size = New System.Drawing.Size(53, 26)
        Me.cmdReset.TabIndex = 24
        Me.cmdReset.Text = "Reset"
        Me.ToolTip1.SetToolTip(Me.cmdReset, "Reset time series display management tables.")
        Me.cmdReset.UseVisualStyleBackColor = False
        '
        'chkSave
        '
        Me.chkSave.BackColor = System.Drawing.SystemColors.Control
        Me.chkSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSave.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSave.Location = New System.Drawing.Point(369, 32)
        Me.chkSave.Name = "chkSave"
        Me.chkSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSave.Size = New System.Drawing.Size(62, 19)
        Me.chkSave.TabIndex = 23
        Me.chkSave.Text = "Save"
        Me.ToolTip1.SetToolTip(Me.chkSave, "Save TS display to jpeg files.")
        Me.chkSave.UseVisualStyleBackColor = False
        '
        'cboClassCount
        '
        Me.cboClassCount.BackColor = System.Drawing.SystemColors.Window
        Me.cboClassCount.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboClassCount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboClassCount.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboClassCount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboClassCount.Location = New System.Drawing.Point(218, 16)
        Me.cboClassCount.Name = "cboClassCount"
        Me.cboClassCount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboClassCount.Size = New System.Drawing.Size(53, 22)
        Me.cboClassCount.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.cboClassCount, "Number of class breaks (used when AutoUpdate=true)")
        '
        'lblEndColor
        '
        Me.lblEndColor.BackColor = System.Drawing.Color.Red
        Me.lblEndColor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblEndColor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEndColor.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndColor.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblEndColor.Location = New System.Drawing.Point(80, 15)
        Me.lblEndColor.Name = "lblEndColor"
        Me.lblEndColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEndColor.Size = New System.Drawing.Size(72, 25)
        Me.lblEndColor.TabIndex = 22
        Me.lblEndColor.Text = "EndColor"
        Me.lblEndColor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblEndColor, "Double click to set color.")
        '
        'lblStartColor
        '
        Me.lblStartColor.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblStartColor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStartColor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStartColor.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartColor.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblStartColor.Location = New System.Drawing.Point(3, 15)
        Me.lblStartColor.Name = "lblStartColor"
        Me.lblStartColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartColor.Size = New System.Drawing.Size(72, 25)
        Me.lblStartColor.TabIndex = 21
        Me.lblStartColor.Text = "StartColor"
        Me.lblStartColor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblStartColor, "Double click to set color.")
        '
        'cmdAuto
        '
        Me.cmdAuto.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAuto.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAuto.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAuto.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAuto.Location = New System.Drawing.Point(186, 13)
        Me.cmdAuto.Name = "cmdAuto"
        Me.cmdAuto.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAuto.Size = New System.Drawing.Size(58, 25)
        Me.cmdAuto.TabIndex = 3
        Me.cmdAuto.Text = "Start"
        Me.ToolTip1.SetToolTip(Me.cmdAuto, "Start/Stop looping through time steps. (right-click to modify legend settings)")
        Me.cmdAuto.UseVisualStyleBackColor = False
        '
        'chkAuto
        '
        Me.chkAuto.BackColor = System.Drawing.SystemColors.Control
        Me.chkAuto.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAuto.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAuto.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAuto.Location = New System.Drawing.Point(273, 186)
        Me.chkAuto.Name = "chkAuto"
        Me.chkAuto.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAuto.Size = New System.Drawing.Size(82, 19)
        Me.chkAuto.TabIndex = 11
        Me.chkAuto.Text = "AutoUpdate"
        Me.ToolTip1.SetToolTip(Me.chkAuto, "Automatically update TOC and Renderer.")
        Me.chkAuto.UseVisualStyleBackColor = False
        '
        'chkFullRange
        '
        Me.chkFullRange.BackColor = System.Drawing.SystemColors.Control
        Me.chkFullRange.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFullRange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFullRange.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFullRange.Location = New System.Drawing.Point(156, 189)
        Me.chkFullRange.Name = "chkFullRange"
        Me.chkFullRange.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFullRange.Size = New System.Drawing.Size(97, 19)
        Me.chkFullRange.TabIndex = 7
        Me.chkFullRange.Text = "Use Full Range"
        Me.ToolTip1.SetToolTip(Me.chkFullRange, "Max,Min values come from all time steps (when chked), or from current step (not " & _
                "chked)")
        Me.chkFullRange.UseVisualStyleBackColor = False
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Controls.Add(Me.cmdCancel)
        Me.Frame3.Controls.Add(Me.cmdOK)
        Me.Frame3.Controls.Add(Me.cboClassCount)
        Me.Frame3.Controls.Add(Me.lblEndColor)
        Me.Frame3.Controls.Add(Me.lblStartColor)
        Me.Frame3.Controls.Add(Me._Label1_2)
        Me.Frame3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(3, 104)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(428, 46)
        Me.Frame3.TabIndex = 16
        Me.Frame3.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(360, 15)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(61, 25)
        Me.cmdCancel.TabIndex = 20
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(282, 15)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(61, 25)
        Me.cmdOK.TabIndex = 19
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        '_Label1_2
        '
        Me._Label1_2.BackColor = System.Drawing.SystemColors.Control
        Me._Label1_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label1_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label1_2.Location = New System.Drawing.Point(155, 18)
        Me._Label1_2.Name = "_Label1_2"
        Me._Label1_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label1_2.Size = New System.Drawing.Size(71, 19)
        Me._Label1_2.TabIndex = 18
        Me._Label1_2.Text = "N-Breaks:"
        Me._Label1_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.cmdClose)
        Me.Frame2.Controls.Add(Me.cmdHelp)
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(267, 55)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(164, 43)
        Me.Frame2.TabIndex = 15
        Me.Frame2.TabStop = False
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(94, 12)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(61, 25)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'cmdHelp
        '
        Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelp.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelp.Location = New System.Drawing.Point(16, 12)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdHelp.Size = New System.Drawing.Size(61, 25)
        Me.cmdHelp.TabIndex = 4
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cboIntervals)
        Me.Frame1.Controls.Add(Me.cmdAuto)
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(3, 55)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(259, 43)
        Me.Frame1.TabIndex = 13
        Me.Frame1.TabStop = False
        '
        'cboIntervals
        '
        Me.cboIntervals.BackColor = System.Drawing.SystemColors.Window
        Me.cboIntervals.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboIntervals.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIntervals.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboIntervals.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboIntervals.Location = New System.Drawing.Point(115, 14)
        Me.cboIntervals.Name = "cboIntervals"
        Me.cboIntervals.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboIntervals.Size = New System.Drawing.Size(50, 22)
        Me.cboIntervals.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(9, 17)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(100, 16)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Display Interval (s):"
        '
        'Timer1
        '
        Me.Timer1.Interval = 1
        '
        'cmdPreProcessing
        '
        Me.cmdPreProcessing.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPreProcessing.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdPreProcessing.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPreProcessing.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdPreProcessing.Location = New System.Drawing.Point(12, 177)
        Me.cmdPreProcessing.Name = "cmdPreProcessing"
        Me.cmdPreProcessing.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdPreProcessing.Size = New System.Drawing.Size(100, 25)
        Me.cmdPreProcessing.TabIndex = 12
        Me.cmdPreProcessing.Text = "Preprocessing"
        Me.cmdPreProcessing.UseVisualStyleBackColor = False
        '
        'chkShowText
        '
        Me.chkShowText.BackColor = System.Drawing.SystemColors.Control
        Me.chkShowText.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkShowText.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowText.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkShowText.Location = New System.Drawing.Point(273, 32)
        Me.chkShowText.Name = "chkShowText"
        Me.chkShowText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowText.Size = New System.Drawing.Size(90, 19)
        Me.chkShowText.TabIndex = 6
        Me.chkShowText.Text = "ShowText"
        Me.chkShowText.UseVisualStyleBackColor = False
        '
        'cboTSTypeID
        '
        Me.cboTSTypeID.BackColor = System.Drawing.SystemColors.Window
        Me.cboTSTypeID.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTSTypeID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTSTypeID.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTSTypeID.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTSTypeID.Location = New System.Drawing.Point(92, 6)
        Me.cboTSTypeID.Name = "cboTSTypeID"
        Me.cboTSTypeID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTSTypeID.Size = New System.Drawing.Size(271, 22)
        Me.cboTSTypeID.TabIndex = 0
        '
        'cmdUpdate
        '
        Me.cmdUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUpdate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUpdate.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUpdate.Location = New System.Drawing.Point(42, 189)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUpdate.Size = New System.Drawing.Size(85, 25)
        Me.cmdUpdate.TabIndex = 8
        Me.cmdUpdate.Text = "Update"
        Me.cmdUpdate.UseVisualStyleBackColor = False
        '
        'cboTSDateTime
        '
        Me.cboTSDateTime.BackColor = System.Drawing.SystemColors.Window
        Me.cboTSDateTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTSDateTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTSDateTime.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTSDateTime.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTSDateTime.Location = New System.Drawing.Point(92, 30)
        Me.cboTSDateTime.Name = "cboTSDateTime"
        Me.cboTSDateTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTSDateTime.Size = New System.Drawing.Size(176, 22)
        Me.cboTSDateTime.TabIndex = 1
        '
        '_Label1_1
        '
        Me._Label1_1.BackColor = System.Drawing.SystemColors.Control
        Me._Label1_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label1_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label1_1.Location = New System.Drawing.Point(6, 9)
        Me._Label1_1.Name = "_Label1_1"
        Me._Label1_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label1_1.Size = New System.Drawing.Size(80, 19)
        Me._Label1_1.TabIndex = 10
        Me._Label1_1.Text = "Parameter:"
        '
        '_Label1_0
        '
        Me._Label1_0.BackColor = System.Drawing.SystemColors.Control
        Me._Label1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label1_0.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label1_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label1_0.Location = New System.Drawing.Point(6, 33)
        Me._Label1_0.Name = "_Label1_0"
        Me._Label1_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label1_0.Size = New System.Drawing.Size(80, 19)
        Me._Label1_0.TabIndex = 9
        Me._Label1_0.Text = "Time Step:"
        '
        'frmTimeSteps
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(441, 160)
        Me.Controls.Add(Me.cmdReset)
        Me.Controls.Add(Me.chkSave)
        Me.Controls.Add(Me.Frame3)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdPreProcessing)
        Me.Controls.Add(Me.chkShowText)
        Me.Controls.Add(Me.chkAuto)
        Me.Controls.Add(Me.chkFullRange)
        Me.Controls.Add(Me.cboTSTypeID)
        Me.Controls.Add(Me.cmdUpdate)
        Me.Controls.Add(Me.cboTSDateTime)
        Me.Controls.Add(Me._Label1_1)
        Me.Controls.Add(Me._Label1_0)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTimeSteps"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Display Time Series"
        Me.TopMost = True
        Me.Frame3.ResumeLayout(False)
        Me.Frame2.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
