<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccumulateShape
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
	Public WithEvents cboSourceFC As System.Windows.Forms.ComboBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdHelp As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents cboNextDownField As System.Windows.Forms.ComboBox
	Public WithEvents cboNextDownFC As System.Windows.Forms.ComboBox
	Public WithEvents cboNetworkFC As System.Windows.Forms.ComboBox
	Public WithEvents optNextDownID As System.Windows.Forms.RadioButton
	Public WithEvents optNetworkFC As System.Windows.Forms.RadioButton
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents lblLayerNID As System.Windows.Forms.Label
	Public WithEvents fraTraceType As System.Windows.Forms.GroupBox
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAccumulateShape))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboSourceFC = New System.Windows.Forms.ComboBox()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.fraTraceType = New System.Windows.Forms.GroupBox()
        Me.cboNextDownField = New System.Windows.Forms.ComboBox()
        Me.cboNextDownFC = New System.Windows.Forms.ComboBox()
        Me.cboNetworkFC = New System.Windows.Forms.ComboBox()
        Me.optNextDownID = New System.Windows.Forms.RadioButton()
        Me.optNetworkFC = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblLayerNID = New System.Windows.Forms.Label()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.chkApplyRank = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Frame2.SuspendLayout()
        Me.fraTraceType.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboSourceFC
        '
        Me.cboSourceFC.BackColor = System.Drawing.SystemColors.Window
        Me.cboSourceFC.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboSourceFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceFC.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboSourceFC.Location = New System.Drawing.Point(200, 120)
        Me.cboSourceFC.Name = "cboSourceFC"
        Me.cboSourceFC.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboSourceFC.Size = New System.Drawing.Size(177, 21)
        Me.cboSourceFC.TabIndex = 12
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.cmdCancel)
        Me.Frame2.Controls.Add(Me.cmdHelp)
        Me.Frame2.Controls.Add(Me.cmdOK)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(8, 162)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(385, 49)
        Me.Frame2.TabIndex = 5
        Me.Frame2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(246, 15)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(83, 25)
        Me.cmdCancel.TabIndex = 8
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdHelp
        '
        Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelp.Location = New System.Drawing.Point(157, 15)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdHelp.Size = New System.Drawing.Size(83, 25)
        Me.cmdHelp.TabIndex = 7
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(68, 15)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(83, 25)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'fraTraceType
        '
        Me.fraTraceType.BackColor = System.Drawing.SystemColors.Control
        Me.fraTraceType.Controls.Add(Me.cboNextDownField)
        Me.fraTraceType.Controls.Add(Me.cboNextDownFC)
        Me.fraTraceType.Controls.Add(Me.cboNetworkFC)
        Me.fraTraceType.Controls.Add(Me.optNextDownID)
        Me.fraTraceType.Controls.Add(Me.optNetworkFC)
        Me.fraTraceType.Controls.Add(Me.Label2)
        Me.fraTraceType.Controls.Add(Me.lblLayerNID)
        Me.fraTraceType.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraTraceType.Location = New System.Drawing.Point(8, 8)
        Me.fraTraceType.Name = "fraTraceType"
        Me.fraTraceType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraTraceType.Size = New System.Drawing.Size(385, 92)
        Me.fraTraceType.TabIndex = 0
        Me.fraTraceType.TabStop = False
        Me.fraTraceType.Text = "Trace Definition"
        '
        'cboNextDownField
        '
        Me.cboNextDownField.BackColor = System.Drawing.SystemColors.Window
        Me.cboNextDownField.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboNextDownField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextDownField.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboNextDownField.Location = New System.Drawing.Point(192, 48)
        Me.cboNextDownField.Name = "cboNextDownField"
        Me.cboNextDownField.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboNextDownField.Size = New System.Drawing.Size(175, 21)
        Me.cboNextDownField.TabIndex = 9
        '
        'cboNextDownFC
        '
        Me.cboNextDownFC.BackColor = System.Drawing.SystemColors.Window
        Me.cboNextDownFC.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboNextDownFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextDownFC.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboNextDownFC.Location = New System.Drawing.Point(192, 21)
        Me.cboNextDownFC.Name = "cboNextDownFC"
        Me.cboNextDownFC.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboNextDownFC.Size = New System.Drawing.Size(175, 21)
        Me.cboNextDownFC.TabIndex = 4
        '
        'cboNetworkFC
        '
        Me.cboNetworkFC.BackColor = System.Drawing.SystemColors.Window
        Me.cboNetworkFC.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboNetworkFC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNetworkFC.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboNetworkFC.Location = New System.Drawing.Point(392, 27)
        Me.cboNetworkFC.Name = "cboNetworkFC"
        Me.cboNetworkFC.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboNetworkFC.Size = New System.Drawing.Size(217, 21)
        Me.cboNetworkFC.TabIndex = 3
        Me.cboNetworkFC.Visible = False
        '
        'optNextDownID
        '
        Me.optNextDownID.BackColor = System.Drawing.SystemColors.Control
        Me.optNextDownID.Checked = True
        Me.optNextDownID.Cursor = System.Windows.Forms.Cursors.Default
        Me.optNextDownID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optNextDownID.Location = New System.Drawing.Point(392, 48)
        Me.optNextDownID.Name = "optNextDownID"
        Me.optNextDownID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optNextDownID.Size = New System.Drawing.Size(177, 25)
        Me.optNextDownID.TabIndex = 2
        Me.optNextDownID.TabStop = True
        Me.optNextDownID.Text = "Feature Layer with NextDownID:"
        Me.optNextDownID.UseVisualStyleBackColor = False
        Me.optNextDownID.Visible = False
        '
        'optNetworkFC
        '
        Me.optNetworkFC.BackColor = System.Drawing.SystemColors.Control
        Me.optNetworkFC.Cursor = System.Windows.Forms.Cursors.Default
        Me.optNetworkFC.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optNetworkFC.Location = New System.Drawing.Point(392, 4)
        Me.optNetworkFC.Name = "optNetworkFC"
        Me.optNetworkFC.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optNetworkFC.Size = New System.Drawing.Size(145, 17)
        Me.optNetworkFC.TabIndex = 1
        Me.optNetworkFC.TabStop = True
        Me.optNetworkFC.Text = "Network Layer:"
        Me.optNetworkFC.UseVisualStyleBackColor = False
        Me.optNetworkFC.Visible = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(71, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(106, 17)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "NextDownID Field"
        '
        'lblLayerNID
        '
        Me.lblLayerNID.BackColor = System.Drawing.SystemColors.Control
        Me.lblLayerNID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLayerNID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLayerNID.Location = New System.Drawing.Point(7, 24)
        Me.lblLayerNID.Name = "lblLayerNID"
        Me.lblLayerNID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLayerNID.Size = New System.Drawing.Size(170, 16)
        Me.lblLayerNID.TabIndex = 10
        Me.lblLayerNID.Text = "Feature Layer with NextDownID"
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.chkApplyRank)
        Me.Frame1.Controls.Add(Me.Label3)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 104)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(385, 52)
        Me.Frame1.TabIndex = 14
        Me.Frame1.TabStop = False
        Me.Frame1.Text = "Source for Accumulation"
        '
        'chkApplyRank
        '
        Me.chkApplyRank.AutoSize = True
        Me.chkApplyRank.Location = New System.Drawing.Point(10, 19)
        Me.chkApplyRank.Name = "chkApplyRank"
        Me.chkApplyRank.Size = New System.Drawing.Size(81, 17)
        Me.chkApplyRank.TabIndex = 16
        Me.chkApplyRank.Text = "Apply Rank"
        Me.chkApplyRank.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(106, 19)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(80, 17)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Source Layer"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(24, 112)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(137, 17)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Source Feature Layer"
        '
        'frmAccumulateShape
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(407, 221)
        Me.Controls.Add(Me.cboSourceFC)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.fraTraceType)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 25)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAccumulateShape"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Accumulate Shapes"
        Me.Frame2.ResumeLayout(False)
        Me.fraTraceType.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkApplyRank As CheckBox
#End Region
End Class
