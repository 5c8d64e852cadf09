Namespace ESRI.PRIREFEN.TimeSeriesMgr
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTypeID
#Region "Windows Form Designer generated code "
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
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdTSTypeID As System.Windows.Forms.Button
	Public WithEvents cboTSTypeID As System.Windows.Forms.ComboBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdTSTypeID = New System.Windows.Forms.Button()
        Me.cboTSTypeID = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(411, 12)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(55, 25)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdTSTypeID
        '
        Me.cmdTSTypeID.BackColor = System.Drawing.SystemColors.Control
        Me.cmdTSTypeID.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdTSTypeID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdTSTypeID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdTSTypeID.Location = New System.Drawing.Point(354, 12)
        Me.cmdTSTypeID.Name = "cmdTSTypeID"
        Me.cmdTSTypeID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdTSTypeID.Size = New System.Drawing.Size(55, 25)
        Me.cmdTSTypeID.TabIndex = 2
        Me.cmdTSTypeID.Text = "OK"
        Me.cmdTSTypeID.UseVisualStyleBackColor = False
        '
        'cboTSTypeID
        '
        Me.cboTSTypeID.BackColor = System.Drawing.SystemColors.Window
        Me.cboTSTypeID.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTSTypeID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTSTypeID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTSTypeID.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTSTypeID.Location = New System.Drawing.Point(105, 12)
        Me.cboTSTypeID.Name = "cboTSTypeID"
        Me.cboTSTypeID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTSTypeID.Size = New System.Drawing.Size(241, 22)
        Me.cboTSTypeID.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(6, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(94, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select TS Type:"
        '
        'frmTypeID
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(473, 45)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdTSTypeID)
        Me.Controls.Add(Me.cboTSTypeID)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTypeID"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Time Series Transform - TypeID"
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
End Namespace
