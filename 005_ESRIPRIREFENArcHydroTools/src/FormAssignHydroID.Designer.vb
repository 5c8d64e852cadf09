<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAssignHydroID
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboMap = New System.Windows.Forms.ComboBox()
        Me.lblDataframe = New System.Windows.Forms.Label()
        Me.cmdSelectAll = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lstLayers = New System.Windows.Forms.ListBox()
        Me.cboWorkspace = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.radOverwriteYes = New System.Windows.Forms.RadioButton()
        Me.radOverwriteNo = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.radAllFeatures = New System.Windows.Forms.RadioButton()
        Me.radSelected = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboMap)
        Me.GroupBox1.Controls.Add(Me.lblDataframe)
        Me.GroupBox1.Controls.Add(Me.cmdSelectAll)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.lstLayers)
        Me.GroupBox1.Controls.Add(Me.cboWorkspace)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(302, 206)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'cboMap
        '
        Me.cboMap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMap.FormattingEnabled = True
        Me.cboMap.Location = New System.Drawing.Point(151, 17)
        Me.cboMap.Name = "cboMap"
        Me.cboMap.Size = New System.Drawing.Size(140, 21)
        Me.cboMap.TabIndex = 6
        '
        'lblDataframe
        '
        Me.lblDataframe.AutoSize = True
        Me.lblDataframe.Location = New System.Drawing.Point(10, 20)
        Me.lblDataframe.Name = "lblDataframe"
        Me.lblDataframe.Size = New System.Drawing.Size(56, 13)
        Me.lblDataframe.TabIndex = 5
        Me.lblDataframe.Text = "Dataframe"
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Location = New System.Drawing.Point(216, 132)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.cmdSelectAll.TabIndex = 4
        Me.cmdSelectAll.Text = "Select All"
        Me.cmdSelectAll.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 83)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Layers"
        '
        'lstLayers
        '
        Me.lstLayers.FormattingEnabled = True
        Me.lstLayers.Location = New System.Drawing.Point(7, 101)
        Me.lstLayers.Name = "lstLayers"
        Me.lstLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstLayers.Size = New System.Drawing.Size(195, 95)
        Me.lstLayers.TabIndex = 2
        '
        'cboWorkspace
        '
        Me.cboWorkspace.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboWorkspace.FormattingEnabled = True
        Me.cboWorkspace.Location = New System.Drawing.Point(84, 55)
        Me.cboWorkspace.Name = "cboWorkspace"
        Me.cboWorkspace.Size = New System.Drawing.Size(207, 21)
        Me.cboWorkspace.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 58)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Workspace"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmdCancel)
        Me.GroupBox2.Controls.Add(Me.cmdHelp)
        Me.GroupBox2.Controls.Add(Me.cmdOK)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 334)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(302, 53)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(217, 19)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdHelp
        '
        Me.cmdHelp.Location = New System.Drawing.Point(114, 19)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 1
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(11, 20)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.radOverwriteYes)
        Me.GroupBox3.Controls.Add(Me.radOverwriteNo)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 224)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(302, 48)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Overwrite Existing HydroID"
        '
        'radOverwriteYes
        '
        Me.radOverwriteYes.AutoSize = True
        Me.radOverwriteYes.Location = New System.Drawing.Point(171, 19)
        Me.radOverwriteYes.Name = "radOverwriteYes"
        Me.radOverwriteYes.Size = New System.Drawing.Size(43, 17)
        Me.radOverwriteYes.TabIndex = 1
        Me.radOverwriteYes.Text = "Yes"
        Me.radOverwriteYes.UseVisualStyleBackColor = True
        '
        'radOverwriteNo
        '
        Me.radOverwriteNo.AutoSize = True
        Me.radOverwriteNo.Checked = True
        Me.radOverwriteNo.Location = New System.Drawing.Point(10, 19)
        Me.radOverwriteNo.Name = "radOverwriteNo"
        Me.radOverwriteNo.Size = New System.Drawing.Size(39, 17)
        Me.radOverwriteNo.TabIndex = 0
        Me.radOverwriteNo.TabStop = True
        Me.radOverwriteNo.Text = "No"
        Me.radOverwriteNo.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.radAllFeatures)
        Me.GroupBox4.Controls.Add(Me.radSelected)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 278)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(302, 54)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Apply to"
        '
        'radAllFeatures
        '
        Me.radAllFeatures.AutoSize = True
        Me.radAllFeatures.Checked = True
        Me.radAllFeatures.Location = New System.Drawing.Point(171, 19)
        Me.radAllFeatures.Name = "radAllFeatures"
        Me.radAllFeatures.Size = New System.Drawing.Size(80, 17)
        Me.radAllFeatures.TabIndex = 1
        Me.radAllFeatures.TabStop = True
        Me.radAllFeatures.Text = "All Features"
        Me.radAllFeatures.UseVisualStyleBackColor = True
        '
        'radSelected
        '
        Me.radSelected.AutoSize = True
        Me.radSelected.Location = New System.Drawing.Point(7, 19)
        Me.radSelected.Name = "radSelected"
        Me.radSelected.Size = New System.Drawing.Size(111, 17)
        Me.radSelected.TabIndex = 0
        Me.radSelected.Text = "Selected Features"
        Me.radSelected.UseVisualStyleBackColor = True
        '
        'FormAssignHydroID
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(322, 391)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "FormAssignHydroID"
        Me.Text = "Assign Hydro ID"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboWorkspace As System.Windows.Forms.ComboBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lstLayers As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents radOverwriteNo As System.Windows.Forms.RadioButton
    Friend WithEvents radOverwriteYes As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents radSelected As System.Windows.Forms.RadioButton
    Friend WithEvents radAllFeatures As System.Windows.Forms.RadioButton
    Friend WithEvents cboMap As System.Windows.Forms.ComboBox
    Friend WithEvents lblDataframe As System.Windows.Forms.Label
End Class
