<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHydroID
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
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
	Public WithEvents Text1 As System.Windows.Forms.TextBox
	Public WithEvents cmdApply As System.Windows.Forms.Button
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdHelp As System.Windows.Forms.Button
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents txtTargetLocation As System.Windows.Forms.TextBox
	Public WithEvents cboWorkspaces As System.Windows.Forms.ComboBox
	Public WithEvents _Label4_1 As System.Windows.Forms.Label
	Public WithEvents _Label4_0 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Me.components = New System.ComponentModel.Container()
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHydroID))
Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
Me.cmdApply = New System.Windows.Forms.Button()
Me.cmdCancel = New System.Windows.Forms.Button()
Me.cmdHelp = New System.Windows.Forms.Button()
Me.txtTargetLocation = New System.Windows.Forms.TextBox()
Me.Frame1 = New System.Windows.Forms.GroupBox()
Me.Text1 = New System.Windows.Forms.TextBox()
Me.Label1 = New System.Windows.Forms.Label()
Me.Frame2 = New System.Windows.Forms.GroupBox()
Me.cboWorkspaces = New System.Windows.Forms.ComboBox()
Me._Label4_1 = New System.Windows.Forms.Label()
Me._Label4_0 = New System.Windows.Forms.Label()
Me.TabControl1 = New System.Windows.Forms.TabControl()
Me.TabPage1 = New System.Windows.Forms.TabPage()
Me.lvHydroIDTable = New System.Windows.Forms.ListView()
Me.ctxMenuList = New System.Windows.Forms.ContextMenuStrip(Me.components)
Me.TabPage2 = New System.Windows.Forms.TabPage()
Me.lvLayerKeyTable = New System.Windows.Forms.ListView()
Me.Frame1.SuspendLayout
Me.Frame2.SuspendLayout
Me.TabControl1.SuspendLayout
Me.TabPage1.SuspendLayout
Me.TabPage2.SuspendLayout
Me.SuspendLayout
'
'cmdApply
'
Me.cmdApply.BackColor = System.Drawing.SystemColors.Control
Me.cmdApply.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdApply.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdApply.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdApply.Location = New System.Drawing.Point(188, 12)
Me.cmdApply.Name = "cmdApply"
Me.cmdApply.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdApply.Size = New System.Drawing.Size(64, 22)
Me.cmdApply.TabIndex = 11
Me.cmdApply.Text = "Apply"
Me.ToolTip1.SetToolTip(Me.cmdApply, "Apply the current RID (right_click to show the path of ApUniqueIDMgr)")
Me.cmdApply.UseVisualStyleBackColor = false
'
'cmdCancel
'
Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdCancel.Location = New System.Drawing.Point(91, 12)
Me.cmdCancel.Name = "cmdCancel"
Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdCancel.Size = New System.Drawing.Size(64, 22)
Me.cmdCancel.TabIndex = 8
Me.cmdCancel.Text = "Close"
Me.ToolTip1.SetToolTip(Me.cmdCancel, "Exit.")
Me.cmdCancel.UseVisualStyleBackColor = false
'
'cmdHelp
'
Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdHelp.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdHelp.Location = New System.Drawing.Point(21, 12)
Me.cmdHelp.Name = "cmdHelp"
Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdHelp.Size = New System.Drawing.Size(64, 22)
Me.cmdHelp.TabIndex = 7
Me.cmdHelp.Text = "Help"
Me.ToolTip1.SetToolTip(Me.cmdHelp, "Help.")
Me.cmdHelp.UseVisualStyleBackColor = false
'
'txtTargetLocation
'
Me.txtTargetLocation.AcceptsReturn = true
Me.txtTargetLocation.BackColor = System.Drawing.SystemColors.Window
Me.txtTargetLocation.Cursor = System.Windows.Forms.Cursors.IBeam
Me.txtTargetLocation.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtTargetLocation.ForeColor = System.Drawing.SystemColors.WindowText
Me.txtTargetLocation.Location = New System.Drawing.Point(121, 50)
Me.txtTargetLocation.MaxLength = 0
Me.txtTargetLocation.Name = "txtTargetLocation"
Me.txtTargetLocation.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.txtTargetLocation.Size = New System.Drawing.Size(337, 20)
Me.txtTargetLocation.TabIndex = 5
Me.txtTargetLocation.Text = "txtTargetlocation"
Me.ToolTip1.SetToolTip(Me.txtTargetLocation, "Project's Target Output Location.")
'
'Frame1
'
Me.Frame1.BackColor = System.Drawing.SystemColors.Control
Me.Frame1.Controls.Add(Me.Text1)
Me.Frame1.Controls.Add(Me.cmdApply)
Me.Frame1.Controls.Add(Me.Label1)
Me.Frame1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
Me.Frame1.Location = New System.Drawing.Point(3, 1)
Me.Frame1.Name = "Frame1"
Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Frame1.Size = New System.Drawing.Size(268, 40)
Me.Frame1.TabIndex = 9
Me.Frame1.TabStop = false
'
'Text1
'
Me.Text1.AcceptsReturn = true
Me.Text1.BackColor = System.Drawing.SystemColors.Window
Me.Text1.Cursor = System.Windows.Forms.Cursors.IBeam
Me.Text1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Text1.ForeColor = System.Drawing.SystemColors.WindowText
Me.Text1.Location = New System.Drawing.Point(127, 12)
Me.Text1.MaxLength = 0
Me.Text1.Name = "Text1"
Me.Text1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Text1.Size = New System.Drawing.Size(47, 20)
Me.Text1.TabIndex = 12
Me.Text1.Text = "0"
'
'Label1
'
Me.Label1.BackColor = System.Drawing.SystemColors.Control
Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
Me.Label1.Location = New System.Drawing.Point(9, 15)
Me.Label1.Name = "Label1"
Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Label1.Size = New System.Drawing.Size(118, 16)
Me.Label1.TabIndex = 13
Me.Label1.Text = "Assign Regional ID:"
'
'Frame2
'
Me.Frame2.BackColor = System.Drawing.SystemColors.Control
Me.Frame2.Controls.Add(Me.cmdCancel)
Me.Frame2.Controls.Add(Me.cmdHelp)
Me.Frame2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
Me.Frame2.Location = New System.Drawing.Point(277, 1)
Me.Frame2.Name = "Frame2"
Me.Frame2.Padding = New System.Windows.Forms.Padding(0)
Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Frame2.Size = New System.Drawing.Size(181, 40)
Me.Frame2.TabIndex = 6
Me.Frame2.TabStop = false
'
'cboWorkspaces
'
Me.cboWorkspaces.BackColor = System.Drawing.SystemColors.Window
Me.cboWorkspaces.Cursor = System.Windows.Forms.Cursors.Default
Me.cboWorkspaces.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
Me.cboWorkspaces.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cboWorkspaces.ForeColor = System.Drawing.SystemColors.WindowText
Me.cboWorkspaces.Location = New System.Drawing.Point(121, 77)
Me.cboWorkspaces.Name = "cboWorkspaces"
Me.cboWorkspaces.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cboWorkspaces.Size = New System.Drawing.Size(337, 22)
Me.cboWorkspaces.TabIndex = 0
'
'_Label4_1
'
Me._Label4_1.BackColor = System.Drawing.SystemColors.Control
Me._Label4_1.Cursor = System.Windows.Forms.Cursors.Default
Me._Label4_1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me._Label4_1.ForeColor = System.Drawing.SystemColors.ControlText
Me._Label4_1.Location = New System.Drawing.Point(4, 53)
Me._Label4_1.Name = "_Label4_1"
Me._Label4_1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me._Label4_1.Size = New System.Drawing.Size(112, 16)
Me._Label4_1.TabIndex = 10
Me._Label4_1.Text = "Target Location:"
'
'_Label4_0
'
Me._Label4_0.BackColor = System.Drawing.SystemColors.Control
Me._Label4_0.Cursor = System.Windows.Forms.Cursors.Default
Me._Label4_0.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me._Label4_0.ForeColor = System.Drawing.SystemColors.ControlText
Me._Label4_0.Location = New System.Drawing.Point(4, 80)
Me._Label4_0.Name = "_Label4_0"
Me._Label4_0.RightToLeft = System.Windows.Forms.RightToLeft.No
Me._Label4_0.Size = New System.Drawing.Size(112, 16)
Me._Label4_0.TabIndex = 2
Me._Label4_0.Text = "Select Workspace:"
'
'TabControl1
'
Me.TabControl1.Controls.Add(Me.TabPage1)
Me.TabControl1.Controls.Add(Me.TabPage2)
Me.TabControl1.Location = New System.Drawing.Point(3, 105)
Me.TabControl1.Name = "TabControl1"
Me.TabControl1.SelectedIndex = 0
Me.TabControl1.Size = New System.Drawing.Size(455, 156)
Me.TabControl1.TabIndex = 12
'
'TabPage1
'
Me.TabPage1.Controls.Add(Me.lvHydroIDTable)
Me.TabPage1.Location = New System.Drawing.Point(4, 23)
Me.TabPage1.Name = "TabPage1"
Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
Me.TabPage1.Size = New System.Drawing.Size(447, 129)
Me.TabPage1.TabIndex = 0
Me.TabPage1.Text = "ApUniqueID"
Me.TabPage1.UseVisualStyleBackColor = true
'
'lvHydroIDTable
'
Me.lvHydroIDTable.BackColor = System.Drawing.SystemColors.Window
Me.lvHydroIDTable.ContextMenuStrip = Me.ctxMenuList
Me.lvHydroIDTable.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lvHydroIDTable.ForeColor = System.Drawing.SystemColors.WindowText
Me.lvHydroIDTable.FullRowSelect = true
Me.lvHydroIDTable.Location = New System.Drawing.Point(3, 6)
Me.lvHydroIDTable.Name = "lvHydroIDTable"
Me.lvHydroIDTable.Size = New System.Drawing.Size(441, 120)
Me.lvHydroIDTable.TabIndex = 5
Me.lvHydroIDTable.UseCompatibleStateImageBehavior = false
Me.lvHydroIDTable.View = System.Windows.Forms.View.Details
'
'ctxMenuList
'
Me.ctxMenuList.Name = "ctxMenuList"
Me.ctxMenuList.Size = New System.Drawing.Size(61, 4)
'
'TabPage2
'
Me.TabPage2.Controls.Add(Me.lvLayerKeyTable)
Me.TabPage2.Location = New System.Drawing.Point(4, 23)
Me.TabPage2.Name = "TabPage2"
Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
Me.TabPage2.Size = New System.Drawing.Size(447, 129)
Me.TabPage2.TabIndex = 1
Me.TabPage2.Text = "LayerKeyTable"
Me.TabPage2.UseVisualStyleBackColor = true
'
'lvLayerKeyTable
'
Me.lvLayerKeyTable.BackColor = System.Drawing.SystemColors.Window
Me.lvLayerKeyTable.ContextMenuStrip = Me.ctxMenuList
Me.lvLayerKeyTable.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lvLayerKeyTable.ForeColor = System.Drawing.SystemColors.WindowText
Me.lvLayerKeyTable.FullRowSelect = true
Me.lvLayerKeyTable.Location = New System.Drawing.Point(2, 6)
Me.lvLayerKeyTable.Name = "lvLayerKeyTable"
Me.lvLayerKeyTable.Size = New System.Drawing.Size(442, 120)
Me.lvLayerKeyTable.TabIndex = 6
Me.lvLayerKeyTable.UseCompatibleStateImageBehavior = false
'
'frmHydroID
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 14!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.SystemColors.Control
Me.ClientSize = New System.Drawing.Size(465, 263)
Me.Controls.Add(Me.TabControl1)
Me.Controls.Add(Me.Frame1)
Me.Controls.Add(Me.Frame2)
Me.Controls.Add(Me.txtTargetLocation)
Me.Controls.Add(Me.cboWorkspaces)
Me.Controls.Add(Me._Label4_1)
Me.Controls.Add(Me._Label4_0)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
Me.Location = New System.Drawing.Point(10, 48)
Me.MaximizeBox = false
Me.MinimizeBox = false
Me.Name = "frmHydroID"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.ShowInTaskbar = false
Me.Text = "UniqueID Tables Manager "
Me.TopMost = true
Me.Frame1.ResumeLayout(false)
Me.Frame1.PerformLayout
Me.Frame2.ResumeLayout(false)
Me.TabControl1.ResumeLayout(false)
Me.TabPage1.ResumeLayout(false)
Me.TabPage2.ResumeLayout(false)
Me.ResumeLayout(false)
Me.PerformLayout

End Sub
	Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
	Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
	Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
	Public WithEvents lvHydroIDTable As System.Windows.Forms.ListView
	Public WithEvents lvLayerKeyTable As System.Windows.Forms.ListView
	Friend WithEvents ctxMenuList As System.Windows.Forms.ContextMenuStrip
#End Region 
End Class
