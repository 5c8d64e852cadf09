<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ApXMLForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ApXMLForm))
        Me.ApXMLCtrl1 = New ESRI.PRIREFEN.ApXMLCtrl.ApXMLCtrl
        Me.SuspendLayout()
        '
        'ApXMLCtrl1
        '
        Me.ApXMLCtrl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ApXMLCtrl1.Location = New System.Drawing.Point(0, 0)
        Me.ApXMLCtrl1.Name = "ApXMLCtrl1"
        Me.ApXMLCtrl1.ShowDebugButton = False
        Me.ApXMLCtrl1.Size = New System.Drawing.Size(611, 436)
        Me.ApXMLCtrl1.TabIndex = 0
        Me.ApXMLCtrl1.XMLMergeLevel = 0
        '
        'ApXMLForm
        '
        Me.ClientSize = New System.Drawing.Size(611, 436)
        Me.Controls.Add(Me.ApXMLCtrl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ApXMLForm"
        Me.Text = "XMLViewer - ApUtilities"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ApXMLCtrl1 As ESRI.PRIREFEN.ApXMLCtrl.ApXMLCtrl
End Class
