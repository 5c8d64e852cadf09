<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.CLSCompliant(False)> _
Partial Class frmDeleteHEPs
    Inherits System.Windows.Forms.Form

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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.lblSelectedLayer = New System.Windows.Forms.Label
        Me.SplitContainer8 = New System.Windows.Forms.SplitContainer
        Me.btnDelete = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.DataGridViewSelLayer = New System.Windows.Forms.DataGridView
        Me.Del_SelLayer = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.OID_SelLayer = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.lblRelLayer1 = New System.Windows.Forms.Label
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.DataGridViewRelLayer1 = New System.Windows.Forms.DataGridView
        Me.Delete_RelLayer1 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.OID_RelLayer1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SplitContainer5 = New System.Windows.Forms.SplitContainer
        Me.lblRelLayer2 = New System.Windows.Forms.Label
        Me.SplitContainer6 = New System.Windows.Forms.SplitContainer
        Me.DataGridViewRelLayer2 = New System.Windows.Forms.DataGridView
        Me.Delete_RelLayer2 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.OID_RelLayer2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SplitContainer7 = New System.Windows.Forms.SplitContainer
        Me.lblSubElementTables = New System.Windows.Forms.Label
        Me.DataGridViewSubElem = New System.Windows.Forms.DataGridView
        Me.Delete_SubElem = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.TableName_SubElem = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.OID_SubElem = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.btnHelp = New System.Windows.Forms.Button
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer8.Panel2.SuspendLayout()
        Me.SplitContainer8.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.DataGridViewSelLayer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        CType(Me.DataGridViewRelLayer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer5.Panel1.SuspendLayout()
        Me.SplitContainer5.Panel2.SuspendLayout()
        Me.SplitContainer5.SuspendLayout()
        Me.SplitContainer6.Panel1.SuspendLayout()
        Me.SplitContainer6.Panel2.SuspendLayout()
        Me.SplitContainer6.SuspendLayout()
        CType(Me.DataGridViewRelLayer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer7.Panel1.SuspendLayout()
        Me.SplitContainer7.Panel2.SuspendLayout()
        Me.SplitContainer7.SuspendLayout()
        CType(Me.DataGridViewSubElem, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblSelectedLayer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer8)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(730, 485)
        Me.SplitContainer1.SplitterDistance = 27
        Me.SplitContainer1.TabIndex = 0
        '
        'lblSelectedLayer
        '
        Me.lblSelectedLayer.AutoSize = True
        Me.lblSelectedLayer.Location = New System.Drawing.Point(7, 8)
        Me.lblSelectedLayer.Name = "lblSelectedLayer"
        Me.lblSelectedLayer.Size = New System.Drawing.Size(78, 13)
        Me.lblSelectedLayer.TabIndex = 1
        Me.lblSelectedLayer.Text = "Selected Layer"
        '
        'SplitContainer8
        '
        Me.SplitContainer8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer8.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer8.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer8.Name = "SplitContainer8"
        '
        'SplitContainer8.Panel2
        '
        Me.SplitContainer8.Panel2.Controls.Add(Me.btnHelp)
        Me.SplitContainer8.Panel2.Controls.Add(Me.btnDelete)
        Me.SplitContainer8.Panel2.Controls.Add(Me.btnCancel)
        Me.SplitContainer8.Size = New System.Drawing.Size(730, 27)
        Me.SplitContainer8.SplitterDistance = 304
        Me.SplitContainer8.TabIndex = 3
        '
        'btnDelete
        '
        Me.btnDelete.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDelete.Location = New System.Drawing.Point(16, 4)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(59, 21)
        Me.btnDelete.TabIndex = 2
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnCancel.Location = New System.Drawing.Point(90, 4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(59, 21)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.DataGridViewSelLayer)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Size = New System.Drawing.Size(730, 454)
        Me.SplitContainer2.SplitterDistance = 77
        Me.SplitContainer2.TabIndex = 1
        '
        'DataGridViewSelLayer
        '
        Me.DataGridViewSelLayer.AllowUserToAddRows = False
        Me.DataGridViewSelLayer.AllowUserToDeleteRows = False
        Me.DataGridViewSelLayer.AllowUserToOrderColumns = True
        Me.DataGridViewSelLayer.AllowUserToResizeRows = False
        Me.DataGridViewSelLayer.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewSelLayer.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewSelLayer.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewSelLayer.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Del_SelLayer, Me.OID_SelLayer})
        Me.DataGridViewSelLayer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewSelLayer.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewSelLayer.Name = "DataGridViewSelLayer"
        Me.DataGridViewSelLayer.Size = New System.Drawing.Size(730, 77)
        Me.DataGridViewSelLayer.TabIndex = 0
        '
        'Del_SelLayer
        '
        Me.Del_SelLayer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Del_SelLayer.HeaderText = "Delete"
        Me.Del_SelLayer.Name = "Del_SelLayer"
        Me.Del_SelLayer.Width = 44
        '
        'OID_SelLayer
        '
        Me.OID_SelLayer.HeaderText = "OID"
        Me.OID_SelLayer.Name = "OID_SelLayer"
        Me.OID_SelLayer.ReadOnly = True
        Me.OID_SelLayer.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.OID_SelLayer.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.SplitContainer3.Panel1.Controls.Add(Me.lblRelLayer1)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Size = New System.Drawing.Size(730, 373)
        Me.SplitContainer3.SplitterDistance = 25
        Me.SplitContainer3.TabIndex = 0
        '
        'lblRelLayer1
        '
        Me.lblRelLayer1.AutoSize = True
        Me.lblRelLayer1.Location = New System.Drawing.Point(5, 7)
        Me.lblRelLayer1.Name = "lblRelLayer1"
        Me.lblRelLayer1.Size = New System.Drawing.Size(73, 13)
        Me.lblRelLayer1.TabIndex = 3
        Me.lblRelLayer1.Text = "Related Layer"
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.SplitContainer4.Panel1.Controls.Add(Me.DataGridViewRelLayer1)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.SplitContainer5)
        Me.SplitContainer4.Size = New System.Drawing.Size(730, 344)
        Me.SplitContainer4.SplitterDistance = 86
        Me.SplitContainer4.TabIndex = 0
        '
        'DataGridViewRelLayer1
        '
        Me.DataGridViewRelLayer1.AllowUserToAddRows = False
        Me.DataGridViewRelLayer1.AllowUserToDeleteRows = False
        Me.DataGridViewRelLayer1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewRelLayer1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewRelLayer1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Delete_RelLayer1, Me.OID_RelLayer1})
        Me.DataGridViewRelLayer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewRelLayer1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewRelLayer1.Name = "DataGridViewRelLayer1"
        Me.DataGridViewRelLayer1.Size = New System.Drawing.Size(730, 86)
        Me.DataGridViewRelLayer1.TabIndex = 0
        '
        'Delete_RelLayer1
        '
        Me.Delete_RelLayer1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Delete_RelLayer1.HeaderText = "Delete"
        Me.Delete_RelLayer1.Name = "Delete_RelLayer1"
        Me.Delete_RelLayer1.Width = 44
        '
        'OID_RelLayer1
        '
        Me.OID_RelLayer1.HeaderText = "OID"
        Me.OID_RelLayer1.Name = "OID_RelLayer1"
        Me.OID_RelLayer1.ReadOnly = True
        Me.OID_RelLayer1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'SplitContainer5
        '
        Me.SplitContainer5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer5.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer5.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer5.Name = "SplitContainer5"
        Me.SplitContainer5.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer5.Panel1
        '
        Me.SplitContainer5.Panel1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.SplitContainer5.Panel1.Controls.Add(Me.lblRelLayer2)
        '
        'SplitContainer5.Panel2
        '
        Me.SplitContainer5.Panel2.Controls.Add(Me.SplitContainer6)
        Me.SplitContainer5.Size = New System.Drawing.Size(730, 254)
        Me.SplitContainer5.SplitterDistance = 25
        Me.SplitContainer5.TabIndex = 0
        '
        'lblRelLayer2
        '
        Me.lblRelLayer2.AutoSize = True
        Me.lblRelLayer2.Location = New System.Drawing.Point(3, 7)
        Me.lblRelLayer2.Name = "lblRelLayer2"
        Me.lblRelLayer2.Size = New System.Drawing.Size(73, 13)
        Me.lblRelLayer2.TabIndex = 4
        Me.lblRelLayer2.Text = "Related Layer"
        '
        'SplitContainer6
        '
        Me.SplitContainer6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer6.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer6.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer6.Name = "SplitContainer6"
        Me.SplitContainer6.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer6.Panel1
        '
        Me.SplitContainer6.Panel1.Controls.Add(Me.DataGridViewRelLayer2)
        '
        'SplitContainer6.Panel2
        '
        Me.SplitContainer6.Panel2.Controls.Add(Me.SplitContainer7)
        Me.SplitContainer6.Size = New System.Drawing.Size(730, 225)
        Me.SplitContainer6.SplitterDistance = 77
        Me.SplitContainer6.TabIndex = 0
        '
        'DataGridViewRelLayer2
        '
        Me.DataGridViewRelLayer2.AllowUserToAddRows = False
        Me.DataGridViewRelLayer2.AllowUserToDeleteRows = False
        Me.DataGridViewRelLayer2.AllowUserToOrderColumns = True
        Me.DataGridViewRelLayer2.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewRelLayer2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewRelLayer2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Delete_RelLayer2, Me.OID_RelLayer2})
        Me.DataGridViewRelLayer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewRelLayer2.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewRelLayer2.Name = "DataGridViewRelLayer2"
        Me.DataGridViewRelLayer2.Size = New System.Drawing.Size(730, 77)
        Me.DataGridViewRelLayer2.TabIndex = 0
        '
        'Delete_RelLayer2
        '
        Me.Delete_RelLayer2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Delete_RelLayer2.HeaderText = "Delete"
        Me.Delete_RelLayer2.Name = "Delete_RelLayer2"
        Me.Delete_RelLayer2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Delete_RelLayer2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Delete_RelLayer2.Width = 63
        '
        'OID_RelLayer2
        '
        Me.OID_RelLayer2.HeaderText = "OID"
        Me.OID_RelLayer2.Name = "OID_RelLayer2"
        Me.OID_RelLayer2.ReadOnly = True
        '
        'SplitContainer7
        '
        Me.SplitContainer7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer7.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer7.Name = "SplitContainer7"
        Me.SplitContainer7.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer7.Panel1
        '
        Me.SplitContainer7.Panel1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.SplitContainer7.Panel1.Controls.Add(Me.lblSubElementTables)
        '
        'SplitContainer7.Panel2
        '
        Me.SplitContainer7.Panel2.Controls.Add(Me.DataGridViewSubElem)
        Me.SplitContainer7.Size = New System.Drawing.Size(730, 144)
        Me.SplitContainer7.SplitterDistance = 30
        Me.SplitContainer7.TabIndex = 0
        '
        'lblSubElementTables
        '
        Me.lblSubElementTables.AutoSize = True
        Me.lblSubElementTables.Location = New System.Drawing.Point(5, 7)
        Me.lblSubElementTables.Name = "lblSubElementTables"
        Me.lblSubElementTables.Size = New System.Drawing.Size(139, 13)
        Me.lblSubElementTables.TabIndex = 5
        Me.lblSubElementTables.Text = "Related SubElement Tables"
        '
        'DataGridViewSubElem
        '
        Me.DataGridViewSubElem.AllowUserToAddRows = False
        Me.DataGridViewSubElem.AllowUserToDeleteRows = False
        Me.DataGridViewSubElem.AllowUserToOrderColumns = True
        Me.DataGridViewSubElem.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewSubElem.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewSubElem.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Delete_SubElem, Me.TableName_SubElem, Me.OID_SubElem})
        Me.DataGridViewSubElem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewSubElem.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewSubElem.Name = "DataGridViewSubElem"
        Me.DataGridViewSubElem.Size = New System.Drawing.Size(730, 110)
        Me.DataGridViewSubElem.TabIndex = 0
        '
        'Delete_SubElem
        '
        Me.Delete_SubElem.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Delete_SubElem.HeaderText = "Delete"
        Me.Delete_SubElem.Name = "Delete_SubElem"
        Me.Delete_SubElem.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Delete_SubElem.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Delete_SubElem.Width = 63
        '
        'TableName_SubElem
        '
        Me.TableName_SubElem.HeaderText = "Table Name"
        Me.TableName_SubElem.Name = "TableName_SubElem"
        Me.TableName_SubElem.ReadOnly = True
        '
        'OID_SubElem
        '
        Me.OID_SubElem.HeaderText = "OID"
        Me.OID_SubElem.Name = "OID_SubElem"
        Me.OID_SubElem.ReadOnly = True
        '
        'btnHelp
        '
        Me.btnHelp.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnHelp.Location = New System.Drawing.Point(164, 4)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(59, 21)
        Me.btnHelp.TabIndex = 3
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = False
        '
        'frmDeleteHEPs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(730, 485)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "frmDeleteHEPs"
        Me.Text = "HEP Editor"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer8.Panel2.ResumeLayout(False)
        Me.SplitContainer8.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.DataGridViewSelLayer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        CType(Me.DataGridViewRelLayer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer5.Panel1.ResumeLayout(False)
        Me.SplitContainer5.Panel1.PerformLayout()
        Me.SplitContainer5.Panel2.ResumeLayout(False)
        Me.SplitContainer5.ResumeLayout(False)
        Me.SplitContainer6.Panel1.ResumeLayout(False)
        Me.SplitContainer6.Panel2.ResumeLayout(False)
        Me.SplitContainer6.ResumeLayout(False)
        CType(Me.DataGridViewRelLayer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer7.Panel1.ResumeLayout(False)
        Me.SplitContainer7.Panel1.PerformLayout()
        Me.SplitContainer7.Panel2.ResumeLayout(False)
        Me.SplitContainer7.ResumeLayout(False)
        CType(Me.DataGridViewSubElem, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents DataGridViewSelLayer As System.Windows.Forms.DataGridView
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblSelectedLayer As System.Windows.Forms.Label
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents lblRelLayer1 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents DataGridViewRelLayer1 As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer5 As System.Windows.Forms.SplitContainer
    Friend WithEvents lblRelLayer2 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer6 As System.Windows.Forms.SplitContainer
    Friend WithEvents DataGridViewRelLayer2 As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer7 As System.Windows.Forms.SplitContainer
    Friend WithEvents lblSubElementTables As System.Windows.Forms.Label
    Friend WithEvents DataGridViewSubElem As System.Windows.Forms.DataGridView
    Friend WithEvents Delete_RelLayer2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents OID_RelLayer2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Delete_SubElem As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents TableName_SubElem As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OID_SubElem As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Del_SelLayer As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents OID_SelLayer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Delete_RelLayer1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents OID_RelLayer1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SplitContainer8 As System.Windows.Forms.SplitContainer
    Friend WithEvents btnHelp As System.Windows.Forms.Button
End Class
