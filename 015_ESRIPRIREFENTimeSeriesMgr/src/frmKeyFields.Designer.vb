Namespace ESRI.PRIREFEN.TimeSeriesMgr
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKeyFields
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
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cboToKeyField As System.Windows.Forms.ComboBox
    Public WithEvents cboFromKeyField As System.Windows.Forms.ComboBox
    Public WithEvents lblKeyTo As System.Windows.Forms.Label
    Public WithEvents lblKeyFrom As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmKeyFields))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cboToKeyField = New System.Windows.Forms.ComboBox()
        Me.cboFromKeyField = New System.Windows.Forms.ComboBox()
        Me.lblKeyTo = New System.Windows.Forms.Label()
        Me.lblKeyFrom = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(363, 36)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(70, 25)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(363, 6)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(70, 25)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cboToKeyField
        '
        Me.cboToKeyField.BackColor = System.Drawing.SystemColors.Window
        Me.cboToKeyField.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboToKeyField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboToKeyField.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboToKeyField.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboToKeyField.Location = New System.Drawing.Point(221, 36)
        Me.cboToKeyField.Name = "cboToKeyField"
        Me.cboToKeyField.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboToKeyField.Size = New System.Drawing.Size(125, 22)
        Me.cboToKeyField.TabIndex = 3
        '
        'cboFromKeyField
        '
        Me.cboFromKeyField.BackColor = System.Drawing.SystemColors.Window
        Me.cboFromKeyField.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboFromKeyField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFromKeyField.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFromKeyField.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboFromKeyField.Location = New System.Drawing.Point(221, 9)
        Me.cboFromKeyField.Name = "cboFromKeyField"
        Me.cboFromKeyField.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboFromKeyField.Size = New System.Drawing.Size(125, 22)
        Me.cboFromKeyField.TabIndex = 1
        '
        'lblKeyTo
        '
        Me.lblKeyTo.BackColor = System.Drawing.SystemColors.Control
        Me.lblKeyTo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblKeyTo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblKeyTo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblKeyTo.Location = New System.Drawing.Point(6, 36)
        Me.lblKeyTo.Name = "lblKeyTo"
        Me.lblKeyTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblKeyTo.Size = New System.Drawing.Size(184, 19)
        Me.lblKeyTo.TabIndex = 2
        Me.lblKeyTo.Text = "lblKeyTo"
        '
        'lblKeyFrom
        '
        Me.lblKeyFrom.BackColor = System.Drawing.SystemColors.Control
        Me.lblKeyFrom.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblKeyFrom.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblKeyFrom.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblKeyFrom.Location = New System.Drawing.Point(6, 9)
        Me.lblKeyFrom.Name = "lblKeyFrom"
        Me.lblKeyFrom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblKeyFrom.Size = New System.Drawing.Size(184, 16)
        Me.lblKeyFrom.TabIndex = 0
        Me.lblKeyFrom.Text = "lblKeyFrom"
        '
        'frmKeyFields
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(447, 67)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cboToKeyField)
        Me.Controls.Add(Me.cboFromKeyField)
        Me.Controls.Add(Me.lblKeyTo)
        Me.Controls.Add(Me.lblKeyFrom)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmKeyFields"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Selct key fields for from and to layer."
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
End Namespace
