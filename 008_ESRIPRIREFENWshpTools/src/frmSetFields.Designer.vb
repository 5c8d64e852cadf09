Friend Class frmSetFields
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents chkSameRegion As System.Windows.Forms.CheckBox
    Public WithEvents _StatusBar1_Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents StatusBar1 As System.Windows.Forms.StatusStrip
    Public WithEvents txtValue As System.Windows.Forms.TextBox
    Public WithEvents cmdHelp As System.Windows.Forms.Button
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents lvwFields As System.Windows.Forms.ListView
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSetFields))
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.chkSameRegion = New System.Windows.Forms.CheckBox
        Me.StatusBar1 = New System.Windows.Forms.StatusStrip
        Me._StatusBar1_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.Cancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lvwFields = New System.Windows.Forms.ListView
        Me.StatusBar1.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.ToolTip1.Active = True
        Me.chkSameRegion.Text = "Stream gages from the same region."
        Me.chkSameRegion.Size = New System.Drawing.Size(271, 19)
        Me.chkSameRegion.Location = New System.Drawing.Point(12, 195)
        Me.chkSameRegion.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.chkSameRegion, "When checked, include only the stream gages from the same region as that of water" & _
                "shed.")
        Me.chkSameRegion.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSameRegion.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSameRegion.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.chkSameRegion.BackColor = System.Drawing.SystemColors.Control
        Me.chkSameRegion.CausesValidation = True
        Me.chkSameRegion.Enabled = True
        Me.chkSameRegion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSameRegion.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSameRegion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSameRegion.Appearance = System.Windows.Forms.Appearance.Normal
        Me.chkSameRegion.TabStop = True
        Me.chkSameRegion.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.chkSameRegion.Visible = True
        Me.chkSameRegion.Name = "chkSameRegion"
        Me.StatusBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StatusBar1.Size = New System.Drawing.Size(308, 21)
        Me.StatusBar1.Location = New System.Drawing.Point(0, 276)
        Me.StatusBar1.TabIndex = 6
        Me.StatusBar1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusBar1.Name = "StatusBar1"
        Me._StatusBar1_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me._StatusBar1_Panel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me._StatusBar1_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._StatusBar1_Panel1.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me._StatusBar1_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar1_Panel1.Size = New System.Drawing.Size(96, 21)
        Me._StatusBar1_Panel1.AutoSize = False
        Me.txtValue.AutoSize = False
        Me.txtValue.Size = New System.Drawing.Size(76, 22)
        Me.txtValue.Location = New System.Drawing.Point(156, 54)
        Me.txtValue.TabIndex = 5
        Me.txtValue.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtValue.AcceptsReturn = True
        Me.txtValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtValue.BackColor = System.Drawing.SystemColors.Window
        Me.txtValue.CausesValidation = True
        Me.txtValue.Enabled = True
        Me.txtValue.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtValue.HideSelection = True
        Me.txtValue.ReadOnly = False
        Me.txtValue.MaxLength = 0
        Me.txtValue.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtValue.MultiLine = False
        Me.txtValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtValue.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtValue.TabStop = True
        Me.txtValue.Visible = True
        Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtValue.Name = "txtValue"
        Me.Frame1.Size = New System.Drawing.Size(241, 49)
        Me.Frame1.Location = New System.Drawing.Point(24, 219)
        Me.Frame1.TabIndex = 1
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Enabled = True
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Visible = True
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.Name = "Frame1"
        Me.cmdHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.Size = New System.Drawing.Size(70, 25)
        Me.cmdHelp.Location = New System.Drawing.Point(87, 15)
        Me.cmdHelp.TabIndex = 4
        Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.CausesValidation = True
        Me.cmdHelp.Enabled = True
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdHelp.TabStop = True
        Me.cmdHelp.Name = "cmdHelp"
        Me.Cancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Cancel.Text = "Cancel"
        Me.Cancel.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel.Size = New System.Drawing.Size(70, 25)
        Me.Cancel.Location = New System.Drawing.Point(159, 15)
        Me.Cancel.TabIndex = 3
        Me.Cancel.BackColor = System.Drawing.SystemColors.Control
        Me.Cancel.CausesValidation = True
        Me.Cancel.Enabled = True
        Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Cancel.TabStop = True
        Me.Cancel.Name = "Cancel"
        Me.cmdOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdOK.Text = "OK"
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Size = New System.Drawing.Size(70, 25)
        Me.cmdOK.Location = New System.Drawing.Point(15, 15)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.CausesValidation = True
        Me.cmdOK.Enabled = True
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.TabStop = True
        Me.cmdOK.Name = "cmdOK"
        Me.lvwFields.Size = New System.Drawing.Size(280, 187)
        Me.lvwFields.Location = New System.Drawing.Point(6, 3)
        Me.lvwFields.TabIndex = 0
        Me.lvwFields.LabelWrap = True
        Me.lvwFields.HideSelection = True
        Me.lvwFields.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwFields.BackColor = System.Drawing.SystemColors.Window
        Me.lvwFields.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwFields.LabelEdit = True
        Me.lvwFields.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lvwFields.Name = "lvwFields"
        Me.StatusBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._StatusBar1_Panel1})
        Me.Frame1.Controls.Add(Me.cmdHelp)
        Me.Frame1.Controls.Add(Me.Cancel)
        Me.Frame1.Controls.Add(Me.cmdOK)
        Me.StatusBar1.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
    End Sub
#End Region
End Class
