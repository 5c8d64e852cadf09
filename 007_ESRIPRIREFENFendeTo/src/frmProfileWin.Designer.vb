<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileWin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents TChart1 As Steema.TeeChart.TChart
    Friend WithEvents Points1 As Steema.TeeChart.Styles.Points
    Friend WithEvents FastLine1 As Steema.TeeChart.Styles.FastLine
    Friend WithEvents Points2 As Steema.TeeChart.Styles.Points

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProfileWin))
        Me.TChart1 = New Steema.TeeChart.TChart
        Me.Points1 = New Steema.TeeChart.Styles.Points
        Me.FastLine1 = New Steema.TeeChart.Styles.FastLine
        Me.Points2 = New Steema.TeeChart.Styles.Points
        Me.SuspendLayout()
        '
        'TChart1
        '
        Me.TChart1.Aspect.View3D = False
        Me.TChart1.Axes.Bottom.Title.Caption = "Distance"
        Me.TChart1.Axes.Bottom.Title.Lines = New String() {"Distance"}
        Me.TChart1.Axes.Left.Title.Caption = "Elevation"
        Me.TChart1.Axes.Left.Title.Lines = New String() {"Elevation"}
        Me.TChart1.BackColor = System.Drawing.Color.Transparent
        Me.TChart1.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TChart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TChart1.Header.AdjustFrame = False
        Me.TChart1.Header.Lines = New String() {"River Profile"}
        Me.TChart1.Header.Visible = False
        Me.TChart1.Legend.Visible = False
        Me.TChart1.Location = New System.Drawing.Point(0, 0)
        Me.TChart1.Name = "TChart1"
        Me.TChart1.Panel.Bevel.ColorTwo = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TChart1.Panel.Bevel.Inner = Steema.TeeChart.Drawing.BevelStyles.Lowered
        Me.TChart1.Panel.Bevel.Outer = Steema.TeeChart.Drawing.BevelStyles.None
        Me.TChart1.Panel.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TChart1.Panel.MarginBottom = 1
        Me.TChart1.Panel.MarginLeft = 1
        Me.TChart1.Panel.Pen.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TChart1.Panel.Pen.Width = 2
        Me.TChart1.Series.Add(Me.Points1)
        Me.TChart1.Series.Add(Me.FastLine1)
        Me.TChart1.Series.Add(Me.Points2)
        Me.TChart1.Size = New System.Drawing.Size(1000, 502)
        Me.TChart1.TabIndex = 1
        Me.TChart1.Zoom.MinPixels = 8
        Me.TChart1.Zoom.Pen.Width = 2
        '
        'Points1
        '
        Me.Points1.Marks.Style = Steema.TeeChart.Styles.MarksStyles.XY
        Me.Points1.Pointer.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Points1.Pointer.Brush.Gradient.Transparency = 100
        Me.Points1.Pointer.Draw3D = False
        Me.Points1.Pointer.HorizSize = 2
        Me.Points1.Pointer.Style = Steema.TeeChart.Styles.PointerStyles.Circle
        Me.Points1.Pointer.VertSize = 2
        Me.Points1.Title = "Points1"
        '
        'FastLine1
        '
        Me.FastLine1.LinePen.Color = System.Drawing.Color.Red
        Me.FastLine1.Title = "FastLine1"
        '
        'Points2
        '
        Me.Points2.Pointer.Brush.Color = System.Drawing.Color.Red
        Me.Points2.Pointer.Style = Steema.TeeChart.Styles.PointerStyles.Circle
        Me.Points2.Title = "Points2"
        '
        'frmProfileWin
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(1000, 502)
        Me.Controls.Add(Me.TChart1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmProfileWin"
        Me.ShowInTaskbar = False
        Me.Text = "frmProfileWin"
        Me.ResumeLayout(False)

    End Sub

End Class
