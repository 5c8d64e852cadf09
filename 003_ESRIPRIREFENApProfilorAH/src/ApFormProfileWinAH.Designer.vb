Partial Class ApFormProfileWinAH
    Inherits System.Windows.Forms.Form

    'Overrides sub to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TChart1 As Steema.TeeChart.TChart
    Friend WithEvents Points1 As Steema.TeeChart.Styles.Points
    Friend WithEvents FastLine1 As Steema.TeeChart.Styles.FastLine
    Friend WithEvents Points2 As Steema.TeeChart.Styles.Points
    Friend WithEvents TChart2 As Steema.TeeChart.TChart
    Friend WithEvents FastLine2 As Steema.TeeChart.Styles.FastLine
    Friend WithEvents cboReturnYear As System.Windows.Forms.ComboBox
    Friend WithEvents btnSaveImage As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ApFormProfileWinAH))
        Me.TChart1 = New Steema.TeeChart.TChart()
        Me.Points1 = New Steema.TeeChart.Styles.Points()
        Me.FastLine1 = New Steema.TeeChart.Styles.FastLine()
        Me.Points2 = New Steema.TeeChart.Styles.Points()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.btnSaveImage = New System.Windows.Forms.Button()
        Me.cboReturnYear = New System.Windows.Forms.ComboBox()
        Me.TChart2 = New Steema.TeeChart.TChart()
        Me.FastLine2 = New Steema.TeeChart.Styles.FastLine()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TChart1
        '
        Me.TChart1.Aspect.ElevationFloat = 345.0R
        Me.TChart1.Aspect.RotationFloat = 345.0R
        Me.TChart1.Aspect.View3D = False
        Me.TChart1.Axes.Bottom.Automatic = True
        Me.TChart1.Axes.Bottom.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.Bottom.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Bottom.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Bottom.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Bottom.Title.Caption = "Distance"
        CType(Me.TChart1.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"Distance"}
        CType(Me.TChart1.Axes.Bottom.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Depth.Automatic = True
        Me.TChart1.Axes.Depth.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.Depth.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Depth.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Depth.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Axes.Depth.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Depth.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Depth.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.DepthTop.Automatic = True
        Me.TChart1.Axes.DepthTop.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Axes.DepthTop.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.DepthTop.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.DepthTop.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Left.Automatic = True
        Me.TChart1.Axes.Left.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.Left.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Left.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Left.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Left.Title.Caption = "Elevation"
        CType(Me.TChart1.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"Elevation"}
        CType(Me.TChart1.Axes.Left.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Right.Automatic = True
        Me.TChart1.Axes.Right.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.Right.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Right.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Right.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Axes.Right.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Right.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Right.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Right.Visible = False
        Me.TChart1.Axes.Top.Automatic = True
        Me.TChart1.Axes.Top.Grid.ZPosition = 0.0R
        CType(Me.TChart1.Axes.Top.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Top.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Top.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Axes.Top.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Axes.Top.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Axes.Top.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Axes.Top.Visible = False
        Me.TChart1.BackColor = System.Drawing.Color.White
        Me.TChart1.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TChart1.Dock = System.Windows.Forms.DockStyle.Fill
        CType(Me.TChart1.Footer, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Footer, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Footer, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Header, Steema.TeeChart.Title).AdjustFrame = False
        CType(Me.TChart1.Header, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Header, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Header, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"River Profile"}
        CType(Me.TChart1.Header, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Header, Steema.TeeChart.Drawing.Shape).Visible = False
        CType(Me.TChart1.Legend, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Legend, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Legend.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.Legend.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Legend.Title, Steema.TeeChart.Drawing.Shape).Pen.Visible = False
        CType(Me.TChart1.Legend.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Legend, Steema.TeeChart.Drawing.Shape).Visible = False
        Me.TChart1.Location = New System.Drawing.Point(0, 0)
        Me.TChart1.Name = "TChart1"
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Bevel.ColorTwo = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Bevel.Inner = Steema.TeeChart.Drawing.BevelStyles.Lowered
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Bevel.Outer = Steema.TeeChart.Drawing.BevelStyles.None
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Brush.Color = System.Drawing.Color.White
        Me.TChart1.Panel.MarginBottom = 2.0R
        Me.TChart1.Panel.MarginLeft = 1.0R
        Me.TChart1.Panel.MarginTop = 6.0R
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Pen.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Pen.Width = 2
        CType(Me.TChart1.Panel, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Series.Add(Me.Points1)
        Me.TChart1.Series.Add(Me.FastLine1)
        Me.TChart1.Series.Add(Me.Points2)
        Me.TChart1.Size = New System.Drawing.Size(1231, 359)
        CType(Me.TChart1.SubFooter, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.SubFooter, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.SubFooter, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.SubHeader, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart1.SubHeader, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.SubHeader, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.TabIndex = 1
        CType(Me.TChart1.Walls.Back, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart1.Walls.Back, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Walls.Bottom, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart1.Walls.Bottom, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Walls.Left, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart1.Walls.Left, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart1.Walls.Right, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart1.Walls.Right, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart1.Zoom.MinPixels = 8
        Me.TChart1.Zoom.Pen.Width = 2
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHead = Steema.TeeChart.Styles.ArrowHeadStyles.None
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHeadSize = 8
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Brush.Color = System.Drawing.Color.Black
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Distance = 0
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Draw3D = False
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Length = 0
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Style = Steema.TeeChart.Styles.PointerStyles.Rectangle
        CType(CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Marks.Style = Steema.TeeChart.Styles.MarksStyles.XY
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.Brush.Gradient.Transparency = CType(100, Byte)
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.Draw3D = False
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.HorizSize = 2
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.Style = Steema.TeeChart.Styles.PointerStyles.Circle
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.CustomPoint).Pointer.VertSize = 2
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).Title = "Points1"
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).XValues.DataMember = "X"
        CType(Me.TChart1.Series(0), Steema.TeeChart.Styles.Series).YValues.DataMember = "Y"
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.BaseLine).LinePen.Color = System.Drawing.Color.Red
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.BaseLine).LinePen.Width = 3
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHead = Steema.TeeChart.Styles.ArrowHeadStyles.None
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHeadSize = 8
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.Brush.Color = System.Drawing.Color.Black
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.Distance = 0
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.Draw3D = False
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.Length = 10
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks.Callout.Style = Steema.TeeChart.Styles.PointerStyles.Rectangle
        CType(CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).Title = "FastLine1"
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).XValues.DataMember = "X"
        CType(Me.TChart1.Series(1), Steema.TeeChart.Styles.Series).YValues.DataMember = "Y"
        Me.Points2.LinePen.Color = System.Drawing.Color.FromArgb(CType(CType(153, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHead = Steema.TeeChart.Styles.ArrowHeadStyles.None
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHeadSize = 8
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.Brush.Color = System.Drawing.Color.Black
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.Distance = 0
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.Draw3D = False
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.Length = 0
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks.Callout.Style = Steema.TeeChart.Styles.PointerStyles.Rectangle
        CType(CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.CustomPoint).Pointer.Brush.Color = System.Drawing.Color.Red
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.CustomPoint).Pointer.Pen.Color = System.Drawing.Color.FromArgb(CType(CType(153, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.CustomPoint).Pointer.Style = Steema.TeeChart.Styles.PointerStyles.Circle
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.CustomPoint).Pointer.Visible = True
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).Title = "point3"
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).XValues.DataMember = "X"
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).XValues.Order = Steema.TeeChart.Styles.ValueListOrder.Ascending
        CType(Me.TChart1.Series(2), Steema.TeeChart.Styles.Series).YValues.DataMember = "Y"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnSaveImage)
        Me.SplitContainer1.Panel1.Controls.Add(Me.TChart1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.cboReturnYear)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TChart2)
        Me.SplitContainer1.Size = New System.Drawing.Size(1231, 625)
        Me.SplitContainer1.SplitterDistance = 359
        Me.SplitContainer1.TabIndex = 2
        '
        'btnSaveImage
        '
        Me.btnSaveImage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveImage.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.btnSaveImage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveImage.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.btnSaveImage.Location = New System.Drawing.Point(0, 337)
        Me.btnSaveImage.Name = "btnSaveImage"
        Me.btnSaveImage.Size = New System.Drawing.Size(70, 20)
        Me.btnSaveImage.TabIndex = 2
        Me.btnSaveImage.Text = "Save"
        Me.btnSaveImage.UseVisualStyleBackColor = False
        '
        'cboReturnYear
        '
        Me.cboReturnYear.FormattingEnabled = True
        Me.cboReturnYear.Location = New System.Drawing.Point(0, 0)
        Me.cboReturnYear.Name = "cboReturnYear"
        Me.cboReturnYear.Size = New System.Drawing.Size(70, 21)
        Me.cboReturnYear.TabIndex = 1
        '
        'TChart2
        '
        Me.TChart2.Aspect.ElevationFloat = 345.0R
        Me.TChart2.Aspect.RotationFloat = 345.0R
        Me.TChart2.Aspect.View3D = False
        Me.TChart2.Aspect.ZoomText = False
        Me.TChart2.Axes.Bottom.Automatic = True
        Me.TChart2.Axes.Bottom.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.Bottom.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.Bottom.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Bottom.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Bottom.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Bottom.Title.Caption = "Distance"
        CType(Me.TChart2.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Bottom.Title, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"Distance"}
        CType(Me.TChart2.Axes.Bottom.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Depth.Automatic = True
        Me.TChart2.Axes.Depth.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.Depth.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.Depth.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Depth.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Depth.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Axes.Depth.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Depth.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Depth.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.DepthTop.Automatic = True
        Me.TChart2.Axes.DepthTop.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.DepthTop.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.DepthTop.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Axes.DepthTop.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.DepthTop.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.DepthTop.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Left.Automatic = True
        Me.TChart2.Axes.Left.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.Left.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.Left.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Left.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Left.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Left.Labels.ValueFormat = "#,##0"
        Me.TChart2.Axes.Left.Title.Caption = "Q (cfs)"
        CType(Me.TChart2.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Left.Title, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"Q (cfs)"}
        CType(Me.TChart2.Axes.Left.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Right.Automatic = True
        Me.TChart2.Axes.Right.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.Right.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.Right.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Right.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Right.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Axes.Right.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Right.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Right.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Axes.Top.Automatic = True
        Me.TChart2.Axes.Top.Grid.Style = System.Drawing.Drawing2D.DashStyle.Dash
        Me.TChart2.Axes.Top.Grid.ZPosition = 0.0R
        CType(Me.TChart2.Axes.Top.Labels, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Top.Labels, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Top.Labels, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Axes.Top.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Axes.Top.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Axes.Top.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.BackColor = System.Drawing.SystemColors.Window
        Me.TChart2.Cursor = System.Windows.Forms.Cursors.Default
        Me.TChart2.Dock = System.Windows.Forms.DockStyle.Fill
        CType(Me.TChart2.Footer, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Footer, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Footer, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Header, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Header, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Header, Steema.TeeChart.Drawing.TextShape).Lines = New String() {""}
        CType(Me.TChart2.Header, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Legend, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Legend, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.Shape).Brush.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.TextShape).Font.Bold = True
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.TextShape).Lines = New String() {"Flow Q"}
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.Shape).Pen.Visible = False
        CType(Me.TChart2.Legend.Title, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Legend, Steema.TeeChart.Drawing.Shape).Visible = False
        Me.TChart2.Location = New System.Drawing.Point(0, 0)
        Me.TChart2.Name = "TChart2"
        CType(Me.TChart2.Panel, Steema.TeeChart.Drawing.Shape).Bevel.Outer = Steema.TeeChart.Drawing.BevelStyles.None
        CType(Me.TChart2.Panel, Steema.TeeChart.Drawing.Shape).Brush.Color = System.Drawing.SystemColors.Window
        Me.TChart2.Panel.MarginBottom = 2.0R
        Me.TChart2.Panel.MarginLeft = 1.0R
        Me.TChart2.Panel.MarginTop = 3.0R
        CType(Me.TChart2.Panel, Steema.TeeChart.Drawing.Shape).Shadow.Brush.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        CType(Me.TChart2.Panel, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TChart2.Series.Add(Me.FastLine2)
        Me.TChart2.Size = New System.Drawing.Size(1231, 262)
        CType(Me.TChart2.SubFooter, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.SubFooter, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.SubFooter, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.SubHeader, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(Me.TChart2.SubHeader, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        CType(Me.TChart2.SubHeader, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.TabIndex = 0
        CType(Me.TChart2.Walls.Back, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart2.Walls.Back, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Walls.Bottom, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart2.Walls.Bottom, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Walls.Left, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart2.Walls.Left, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        CType(Me.TChart2.Walls.Right, Steema.TeeChart.Wall).AutoHide = False
        CType(Me.TChart2.Walls.Right, Steema.TeeChart.Drawing.Shape).Shadow.Visible = False
        Me.TChart2.Walls.View3D = False
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.BaseLine).LinePen.Color = System.Drawing.Color.Red
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.BaseLine).LinePen.Width = 2
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHead = Steema.TeeChart.Styles.ArrowHeadStyles.None
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.ArrowHeadSize = 8
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Brush.Color = System.Drawing.Color.Black
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Distance = 0
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Draw3D = False
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Length = 10
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks.Callout.Style = Steema.TeeChart.Styles.PointerStyles.Rectangle
        CType(CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Shadow.Visible = False
        CType(CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Marks, Steema.TeeChart.Drawing.TextShape).Font.Unit = System.Drawing.GraphicsUnit.World
        Me.FastLine2.Stairs = True
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).Title = "fastLine1"
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).XValues.DataMember = "X"
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).XValues.Order = Steema.TeeChart.Styles.ValueListOrder.Ascending
        CType(Me.TChart2.Series(0), Steema.TeeChart.Styles.Series).YValues.DataMember = "Y"
        '
        'ApFormProfileWinAH
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1231, 625)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ApFormProfileWinAH"
        Me.ShowInTaskbar = False
        Me.Text = "Profile Window"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
