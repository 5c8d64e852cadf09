<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFeaturesToRaster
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFeaturesToRaster))
        Me.dgrdFeatures = New System.Windows.Forms.DataGridView()
        Me.colTag = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colFeatures = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colField = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutput = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtRefRaster = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.txtCellsize = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.dgrdFeatures, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgrdFeatures
        '
        Me.dgrdFeatures.AllowUserToOrderColumns = True
        Me.dgrdFeatures.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgrdFeatures.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colTag, Me.colFeatures, Me.colField, Me.colOutput})
        Me.dgrdFeatures.Location = New System.Drawing.Point(0, -1)
        Me.dgrdFeatures.Name = "dgrdFeatures"
        Me.dgrdFeatures.Size = New System.Drawing.Size(743, 205)
        Me.dgrdFeatures.TabIndex = 0
        '
        'colTag
        '
        Me.colTag.HeaderText = "Tag Name"
        Me.colTag.Name = "colTag"
        Me.colTag.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colTag.Width = 150
        '
        'colFeatures
        '
        Me.colFeatures.HeaderText = "Features"
        Me.colFeatures.Name = "colFeatures"
        Me.colFeatures.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colFeatures.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colFeatures.Width = 250
        '
        'colField
        '
        Me.colField.HeaderText = "Field Name"
        Me.colField.Name = "colField"
        Me.colField.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colField.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colField.Width = 150
        '
        'colOutput
        '
        Me.colOutput.HeaderText = "Output Name"
        Me.colOutput.Name = "colOutput"
        Me.colOutput.Width = 150
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(345, 277)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(56, 24)
        Me.btnHelp.TabIndex = 26
        Me.btnHelp.Text = "Help"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(425, 277)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(55, 24)
        Me.btnCancel.TabIndex = 25
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(265, 277)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(56, 24)
        Me.btnOK.TabIndex = 24
        Me.btnOK.Text = "OK"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(251, 263)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(240, 47)
        Me.GroupBox2.TabIndex = 27
        Me.GroupBox2.TabStop = False
        '
        'txtRefRaster
        '
        Me.txtRefRaster.Location = New System.Drawing.Point(24, 237)
        Me.txtRefRaster.Name = "txtRefRaster"
        Me.txtRefRaster.Size = New System.Drawing.Size(537, 20)
        Me.txtRefRaster.TabIndex = 28
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(21, 221)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(165, 13)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "Select a dataset for setting extent"
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(567, 234)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(37, 23)
        Me.cmdAdd.TabIndex = 30
        Me.cmdAdd.Text = "Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'txtCellsize
        '
        Me.txtCellsize.Location = New System.Drawing.Point(627, 237)
        Me.txtCellsize.Name = "txtCellsize"
        Me.txtCellsize.Size = New System.Drawing.Size(104, 20)
        Me.txtCellsize.TabIndex = 31
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(624, 221)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(111, 13)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "Cell Size in Data Units"
        '
        'frmFeaturesToRaster
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(743, 323)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtCellsize)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtRefRaster)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.dgrdFeatures)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFeaturesToRaster"
        Me.Text = "Select features for converting to raster"
        CType(Me.dgrdFeatures, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgrdFeatures As System.Windows.Forms.DataGridView
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents colTag As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colFeatures As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOutput As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtRefRaster As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents txtCellsize As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
