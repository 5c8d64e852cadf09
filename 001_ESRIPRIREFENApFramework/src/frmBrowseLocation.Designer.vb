Namespace ESRI.PRIREFEN.ApFramework
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrowseLocation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBrowseLocation))
        Me.optApplication = New System.Windows.Forms.RadioButton()
        Me.optMapLevel = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboMaps = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtRasterLocation = New System.Windows.Forms.TextBox()
        Me.txtVectorLocation = New System.Windows.Forms.TextBox()
        Me.cmdBrowseRaster = New System.Windows.Forms.Button()
        Me.cmdBrowseVector = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'optApplication
        '
        Me.optApplication.AutoSize = True
        Me.optApplication.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optApplication.Location = New System.Drawing.Point(11, 12)
        Me.optApplication.Name = "optApplication"
        Me.optApplication.Size = New System.Drawing.Size(88, 17)
        Me.optApplication.TabIndex = 0
        Me.optApplication.TabStop = True
        Me.optApplication.Text = "Application"
        Me.optApplication.UseVisualStyleBackColor = True
        '
        'optMapLevel
        '
        Me.optMapLevel.AutoSize = True
        Me.optMapLevel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optMapLevel.Location = New System.Drawing.Point(112, 12)
        Me.optMapLevel.Name = "optMapLevel"
        Me.optMapLevel.Size = New System.Drawing.Size(84, 17)
        Me.optMapLevel.TabIndex = 1
        Me.optMapLevel.TabStop = True
        Me.optMapLevel.Text = "Map Level"
        Me.optMapLevel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(202, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Map Name:"
        '
        'cboMaps
        '
        Me.cboMaps.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMaps.FormattingEnabled = True
        Me.cboMaps.Location = New System.Drawing.Point(279, 11)
        Me.cboMaps.Name = "cboMaps"
        Me.cboMaps.Size = New System.Drawing.Size(190, 21)
        Me.cboMaps.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Raster Data:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(8, 68)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Vector Data:"
        '
        'txtRasterLocation
        '
        Me.txtRasterLocation.Location = New System.Drawing.Point(94, 42)
        Me.txtRasterLocation.Name = "txtRasterLocation"
        Me.txtRasterLocation.Size = New System.Drawing.Size(331, 20)
        Me.txtRasterLocation.TabIndex = 7
        '
        'txtVectorLocation
        '
        Me.txtVectorLocation.Location = New System.Drawing.Point(94, 69)
        Me.txtVectorLocation.Name = "txtVectorLocation"
        Me.txtVectorLocation.Size = New System.Drawing.Size(331, 20)
        Me.txtVectorLocation.TabIndex = 8
        '
        'cmdBrowseRaster
        '
        Me.cmdBrowseRaster.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseRaster.Image = CType(resources.GetObject("cmdBrowseRaster.Image"), System.Drawing.Image)
        Me.cmdBrowseRaster.Location = New System.Drawing.Point(431, 40)
        Me.cmdBrowseRaster.Name = "cmdBrowseRaster"
        Me.cmdBrowseRaster.Size = New System.Drawing.Size(38, 22)
        Me.cmdBrowseRaster.TabIndex = 10
        Me.cmdBrowseRaster.UseVisualStyleBackColor = True
        '
        'cmdBrowseVector
        '
        Me.cmdBrowseVector.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseVector.Image = CType(resources.GetObject("cmdBrowseVector.Image"), System.Drawing.Image)
        Me.cmdBrowseVector.Location = New System.Drawing.Point(431, 67)
        Me.cmdBrowseVector.Name = "cmdBrowseVector"
        Me.cmdBrowseVector.Size = New System.Drawing.Size(38, 22)
        Me.cmdBrowseVector.TabIndex = 11
        Me.cmdBrowseVector.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdOK)
        Me.GroupBox1.Controls.Add(Me.cmdHelp)
        Me.GroupBox1.Location = New System.Drawing.Point(121, 96)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 51)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(176, 17)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(70, 23)
        Me.cmdCancel.TabIndex = 19
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(21, 17)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(71, 24)
        Me.cmdOK.TabIndex = 17
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.Location = New System.Drawing.Point(99, 17)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(70, 23)
        Me.cmdHelp.TabIndex = 18
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'frmBrowseLocation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(501, 159)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdBrowseVector)
        Me.Controls.Add(Me.cmdBrowseRaster)
        Me.Controls.Add(Me.txtVectorLocation)
        Me.Controls.Add(Me.txtRasterLocation)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboMaps)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.optMapLevel)
        Me.Controls.Add(Me.optApplication)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBrowseLocation"
        Me.Text = "frmBrowseLocation"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents optApplication As System.Windows.Forms.RadioButton
    Friend WithEvents optMapLevel As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboMaps As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtRasterLocation As System.Windows.Forms.TextBox
    Friend WithEvents txtVectorLocation As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowseRaster As System.Windows.Forms.Button
    Friend WithEvents cmdBrowseVector As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
End Class
End Namespace
