<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormFindNextDownstreamJunction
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormFindNextDownstreamJunction))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cmdSelectAll = New System.Windows.Forms.Button
        Me.lstJunctionLayers = New System.Windows.Forms.ListBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboHydroIDField = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.radCoincidentYes = New System.Windows.Forms.RadioButton
        Me.radCoincidentNo = New System.Windows.Forms.RadioButton
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdSelectAll)
        Me.GroupBox1.Controls.Add(Me.lstJunctionLayers)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 62)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(302, 126)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Layers"
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Location = New System.Drawing.Point(230, 60)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(61, 23)
        Me.cmdSelectAll.TabIndex = 1
        Me.cmdSelectAll.Text = "Select All"
        Me.cmdSelectAll.UseVisualStyleBackColor = True
        '
        'lstJunctionLayers
        '
        Me.lstJunctionLayers.FormattingEnabled = True
        Me.lstJunctionLayers.Location = New System.Drawing.Point(6, 19)
        Me.lstJunctionLayers.Name = "lstJunctionLayers"
        Me.lstJunctionLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstJunctionLayers.Size = New System.Drawing.Size(213, 95)
        Me.lstJunctionLayers.TabIndex = 0
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cmdCancel)
        Me.GroupBox4.Controls.Add(Me.cmdHelp)
        Me.GroupBox4.Controls.Add(Me.cmdOK)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 360)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(302, 55)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(209, 18)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(114, 18)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(19, 18)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(3, 202)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(294, 59)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Common HydroID field for all junctions in the network (used to assign NextDownID " & _
            "in the junctions)"
        '
        'cboHydroIDField
        '
        Me.cboHydroIDField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHydroIDField.FormattingEnabled = True
        Me.cboHydroIDField.Location = New System.Drawing.Point(12, 237)
        Me.cboHydroIDField.Name = "cboHydroIDField"
        Me.cboHydroIDField.Size = New System.Drawing.Size(199, 21)
        Me.cboHydroIDField.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(6, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(302, 42)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Flow Direction must be set in the network for this tool to work properly. If flow" & _
            " direction has not been set, click Cancel. Otherwise click OK to continue."
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(6, 275)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(296, 56)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Do you want to use spatially coincident junctions from the same feature class if " & _
            "the downstream junction is in a different feature class? Selecting 'Yes' may slow" & _
            "n down the computation."
        '
        'radCoincidentYes
        '
        Me.radCoincidentYes.AutoSize = True
        Me.radCoincidentYes.Location = New System.Drawing.Point(66, 337)
        Me.radCoincidentYes.Name = "radCoincidentYes"
        Me.radCoincidentYes.Size = New System.Drawing.Size(43, 17)
        Me.radCoincidentYes.TabIndex = 8
        Me.radCoincidentYes.Text = "Yes"
        Me.radCoincidentYes.UseVisualStyleBackColor = True
        '
        'radCoincidentNo
        '
        Me.radCoincidentNo.AutoSize = True
        Me.radCoincidentNo.Checked = True
        Me.radCoincidentNo.Location = New System.Drawing.Point(186, 337)
        Me.radCoincidentNo.Name = "radCoincidentNo"
        Me.radCoincidentNo.Size = New System.Drawing.Size(39, 17)
        Me.radCoincidentNo.TabIndex = 9
        Me.radCoincidentNo.TabStop = True
        Me.radCoincidentNo.Text = "No"
        Me.radCoincidentNo.UseVisualStyleBackColor = True
        '
        'FormFindNextDownstreamJunction
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 416)
        Me.Controls.Add(Me.radCoincidentNo)
        Me.Controls.Add(Me.radCoincidentYes)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cboHydroIDField)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormFindNextDownstreamJunction"
        Me.Text = "Find Next Downstream Junction"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents lstJunctionLayers As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboHydroIDField As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents radCoincidentYes As System.Windows.Forms.RadioButton
    Friend WithEvents radCoincidentNo As System.Windows.Forms.RadioButton
End Class
