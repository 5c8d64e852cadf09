Namespace ESRI.PRIREFEN.TimeSeriesMgr
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSCurveExport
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
	Public WithEvents cmdHelp As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents chkApplySorting As System.Windows.Forms.CheckBox
    Public WithEvents cboDecimal As System.Windows.Forms.ComboBox
    Public WithEvents cmdBrowseTarget As System.Windows.Forms.Button
    Public WithEvents txtOutput As System.Windows.Forms.TextBox
	Public WithEvents cboTSTypeS As System.Windows.Forms.ComboBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSCurveExport))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.cmdHelp = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.chkApplySorting = New System.Windows.Forms.CheckBox
		Me.cboDecimal = New System.Windows.Forms.ComboBox
		Me.cmdBrowseTarget = New System.Windows.Forms.Button
		Me.txtOutput = New System.Windows.Forms.TextBox
		Me.cboTSTypeS = New System.Windows.Forms.ComboBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.cmdHelp)
		Me.Frame1.Controls.Add(Me.cmdOK)
		Me.Frame1.Controls.Add(Me.cmdCancel)
		Me.Frame1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(78, 99)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(280, 49)
		Me.Frame1.TabIndex = 8
		Me.Frame1.TabStop = False
		Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
		Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdHelp.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdHelp.Location = New System.Drawing.Point(114, 15)
		Me.cmdHelp.Name = "cmdHelp"
		Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdHelp.Size = New System.Drawing.Size(60, 26)
		Me.cmdHelp.TabIndex = 11
		Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = False
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(42, 15)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(66, 26)
		Me.cmdOK.TabIndex = 10
		Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(180, 15)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(57, 26)
		Me.cmdCancel.TabIndex = 9
		Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
		Me.chkApplySorting.BackColor = System.Drawing.SystemColors.Control
		Me.chkApplySorting.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkApplySorting.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkApplySorting.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkApplySorting.Location = New System.Drawing.Point(238, 75)
		Me.chkApplySorting.Name = "chkApplySorting"
		Me.chkApplySorting.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkApplySorting.Size = New System.Drawing.Size(184, 19)
		Me.chkApplySorting.TabIndex = 7
		Me.chkApplySorting.Text = "Apply Sorting on Time "
        Me.chkApplySorting.UseVisualStyleBackColor = False
		Me.cboDecimal.BackColor = System.Drawing.SystemColors.Window
		Me.cboDecimal.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboDecimal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboDecimal.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboDecimal.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboDecimal.Location = New System.Drawing.Point(145, 72)
		Me.cboDecimal.Name = "cboDecimal"
		Me.cboDecimal.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboDecimal.Size = New System.Drawing.Size(67, 22)
		Me.cboDecimal.TabIndex = 6
		Me.cmdBrowseTarget.BackColor = System.Drawing.SystemColors.Control
		Me.cmdBrowseTarget.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdBrowseTarget.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdBrowseTarget.Location = New System.Drawing.Point(421, 42)
		Me.cmdBrowseTarget.Name = "cmdBrowseTarget"
		Me.cmdBrowseTarget.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdBrowseTarget.Size = New System.Drawing.Size(31, 24)
		Me.cmdBrowseTarget.TabIndex = 4
		Me.cmdBrowseTarget.Text = "..."
        Me.cmdBrowseTarget.UseVisualStyleBackColor = False
		Me.txtOutput.AcceptsReturn = True
		Me.txtOutput.BackColor = System.Drawing.SystemColors.Window
		Me.txtOutput.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtOutput.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtOutput.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtOutput.Location = New System.Drawing.Point(145, 42)
		Me.txtOutput.MaxLength = 0
		Me.txtOutput.Name = "txtOutput"
		Me.txtOutput.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtOutput.Size = New System.Drawing.Size(271, 20)
		Me.txtOutput.TabIndex = 3
		Me.txtOutput.Text = "txtOutput"
		Me.cboTSTypeS.BackColor = System.Drawing.SystemColors.Window
		Me.cboTSTypeS.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboTSTypeS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboTSTypeS.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboTSTypeS.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboTSTypeS.Location = New System.Drawing.Point(145, 15)
		Me.cboTSTypeS.Name = "cboTSTypeS"
		Me.cboTSTypeS.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboTSTypeS.Size = New System.Drawing.Size(307, 22)
		Me.cboTSTypeS.TabIndex = 0
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("NSimSun", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(6, 75)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(122, 19)
		Me.Label1.TabIndex = 5
		Me.Label1.Text = "Number of Decimals"
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(6, 45)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(104, 18)
		Me.Label3.TabIndex = 2
		Me.Label3.Text = "Export Directory:"
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(6, 17)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(104, 16)
		Me.Label2.TabIndex = 1
		Me.Label2.Text = "Source TS Type:"
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(460, 156)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.chkApplySorting)
		Me.Controls.Add(Me.cboDecimal)
		Me.Controls.Add(Me.cmdBrowseTarget)
		Me.Controls.Add(Me.txtOutput)
		Me.Controls.Add(Me.cboTSTypeS)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 25)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmSCurveExport"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "Export SCurve"
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
End Namespace
