<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmView
    Inherits System.Windows.Forms.Form

    '窗体重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmView))
        Me.lvwInfo = New System.Windows.Forms.ListView()
        Me.ctxMenuLvwInfo = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtEditor = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lvwInfo
        '
        Me.lvwInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwInfo.ContextMenuStrip = Me.ctxMenuLvwInfo
        Me.lvwInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwInfo.FullRowSelect = True
        Me.lvwInfo.GridLines = True
        Me.lvwInfo.HideSelection = False
        Me.lvwInfo.HoverSelection = True
        Me.lvwInfo.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1})
        Me.lvwInfo.Location = New System.Drawing.Point(1, 1)
        Me.lvwInfo.MultiSelect = False
        Me.lvwInfo.Name = "lvwInfo"
        Me.lvwInfo.Size = New System.Drawing.Size(355, 259)
        Me.lvwInfo.TabIndex = 0
        Me.lvwInfo.UseCompatibleStateImageBehavior = False
        Me.lvwInfo.View = System.Windows.Forms.View.List
        '
        'ctxMenuLvwInfo
        '
        Me.ctxMenuLvwInfo.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.ctxMenuLvwInfo.Name = "ctxMenuLvwInfo"
        Me.ctxMenuLvwInfo.Size = New System.Drawing.Size(61, 4)
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(133, 266)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 27)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtEditor
        '
        Me.txtEditor.Location = New System.Drawing.Point(157, 106)
        Me.txtEditor.Name = "txtEditor"
        Me.txtEditor.Size = New System.Drawing.Size(100, 20)
        Me.txtEditor.TabIndex = 2
        '
        'frmView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 302)
        Me.Controls.Add(Me.txtEditor)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lvwInfo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmView"
        Me.Text = "Attribute Editor"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lvwInfo As System.Windows.Forms.ListView
    Friend WithEvents ctxMenuLvwInfo As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents txtEditor As System.Windows.Forms.TextBox
End Class
