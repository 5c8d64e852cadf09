Imports System.Reflection
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApProfilorAH
Imports Steema.TeeChart

' The jobs of 003 as the start program runs them: the toolbar, the profile window (its dockable window and form) and
' the three profile tools, which ask for their layers, show the window and profile the clicked river (with the model's
' water levels and flows), the clicked line or the hand-drawn line over a DEM; an unsaved map is refused.
Partial Public Class ApProfilorTests
    Private Const ProfileWinId As String = "{afd649eb-1c5d-46f9-acfa-6c6f11f27bf6}"

    Private Shared Function Ctl(Of T As Control)(frm As Control, name As String) As T
        Return DirectCast(frm.Controls.Find(name, True)(0), T)
    End Function

    ' The start program's session with the map document river.mxd in a new folder (unsaved: no document file yet).
    Private Shared Function StartSession(Optional saved As Boolean = True) As String
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "prof003_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, If(saved, "river.mxd", "Untitled")))
        Return dir
    End Function

    Private Shared Function ProfileWindow() As Host.DockableWindow
        Return Host.Session.DockableWindows.Single(Function(d) d.Type Is GetType(ApLineProfileWinAH))
    End Function

    Private Shared Function Pt(x As Double, y As Double, Optional z As Double = 0) As IPoint
        Dim p As IPoint = New PointClass
        CType(p, IZAware).ZAware = True
        p.X = x : p.Y = y : p.Z = z
        Return p
    End Function

    ' Closes the modal layer form a tool opens by pressing its OK, after picking for each layer asked for the map's layer
    ' of the same name where the form offers it.
    Private NotInheritable Class LayerFormOk
        Implements IDisposable
        Public ReadOnly Titles As New List(Of String)
        Private WithEvents mTimer As New Timer With {.Interval = 100}
        Public Sub New()
            mTimer.Start()
        End Sub
        Private Sub Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If TypeOf f Is ApForm AndAlso f.Modal AndAlso f.Visible Then
                    Titles.Add(f.Text)
                    For Each lbl As Control In f.Controls.Cast(Of Control).Where(Function(c) c.Name.StartsWith(ApForm.K_LBLAPINPUT)).ToArray()
                        Dim cbo As ComboBox = Ctl(Of ComboBox)(f, ApForm.K_CboApInput & lbl.Name.Substring(ApForm.K_LBLAPINPUT.Length))
                        If cbo.Items.Contains(lbl.Text) Then cbo.SelectedItem = lbl.Text
                    Next
                    Ctl(Of Button)(f, "cmdOK").PerformClick()
                End If
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            mTimer.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub Toolbar_OffersTheThreeRegisteredTools()
        Host.Session.Start()
        Dim bar As IToolBarDef = New ApToolbarProfilor
        For i As Integer = 0 To bar.ItemCount - 1
            Dim def As New Host.ItemDef
            bar.GetItemInfo(i, def)
            Assert.True(Host.Session.Commands.FindItem(def.ID).IsTool)
        Next
        Assert.Equal(3, bar.ItemCount)
    End Sub

    <Fact>
    Public Sub ProfileWindow_MadeFromItsDefinition_ShowsTheProfileFormWithItsSampleLine()
        Host.Session.Start()
        Dim w As ESRI.ArcGIS.Framework.IDockableWindow = New ESRI.ArcGIS.Framework.AppRef().GetDockableWindow(New ESRI.ArcGIS.esriSystem.UID With {.Value = ProfileWinId})
        w.Show(True)
        Assert.True(w.IsVisible())
        Dim frm As ApFormProfileWinAH = Assert.IsType(Of ApFormProfileWinAH)(CType(w, Host.DockableWindow).UserData)
        ' The constructor and the Load handler each add the 30-point sample line (Load does not clear it first).
        Assert.Equal(60, Ctl(Of TChart)(frm, "TChart1").Series(0).Count)
        w.Show(False)
    End Sub

    <Fact>
    Public Sub ProfileForm_DrawsTheProfileAndWaterLevels_AClickOnALevelReportsItsFlow_AndAZOnlyProfileHidesTheFlows()
        StartSession()
        Dim frm As New ApFormProfileWinAH
        frm.Show()
        frm.init(ApConfigWork.pApProgMgr, 3)
        Dim z As IPointCollection = New PolylineClass, xy As IPointCollection = New PolylineClass
        For i As Integer = 0 To 4
            z.AddPoint(Pt(i * 10, 20 - i, 20 - i))
            xy.AddPoint(Pt(100 + i, 200))
        Next
        Dim levels As New List(Of ApFlowItem) From {
            New ApFlowItem With {.ReturnYear = 100, .BasePointPosition = 35, .ZValue = 19.5, .QValue = 310, .HydroID = 7},
            New ApFlowItem With {.ReturnYear = 100, .BasePointPosition = 15, .ZValue = 21, .QValue = 300, .HydroID = 7}}
        Dim byYear As New Dictionary(Of Integer, List(Of ApFlowItem)) From {{100, levels}}
        frm.setPoints(z, xy, byYear, byYear)

        Dim chart As TChart = Ctl(Of TChart)(frm, "TChart1")
        Assert.Equal(5, chart.Series.Count)
        Assert.Equal({"All", "100"}, Ctl(Of ComboBox)(frm, "cboReturnYear").Items.Cast(Of Object).Select(Function(o) CStr(o)))
        Assert.Equal(2, Ctl(Of TChart)(frm, "TChart2").Series.Count)

        ' The water levels are sorted along the profile: the second point is the level at 35.
        Dim lvl As Steema.TeeChart.Styles.Series = chart.Series(4)
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chart,
            {New MouseEventArgs(MouseButtons.Left, 1, lvl.CalcXPos(1), lvl.CalcYPos(1), 0)})
        Assert.Equal("Z=19.50, Q=310.0, ReturnPeriod=100 yrs, River.HydroID=7", CType(Host.Session.Application.StatusBar, ESRI.ArcGIS.Framework.StatusBar).Message)

        frm.setPointsFH(z, xy)
        Assert.True(Ctl(Of SplitContainer)(frm, "SplitContainer1").Panel2Collapsed)
        Assert.Equal(3, chart.Series.Count)
        frm.Close()
    End Sub

    <Theory>
    <InlineData("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile", "River Z/Q Profiles.: Model | Line2Profile | XLine | RawDEM")>
    <InlineData("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS", "Polyline Profile: Line2Profile | RawDEM")>
    <InlineData("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand", "Hand-draw a polyline to profile: HydroDEM")>
    Public Sub ProfileTool_AsksForItsLayers_AndShowsTheProfileWindow(toolId As String, layerForm As String)
        StartSession()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(toolId).Click()
            Assert.Equal({layerForm}, w.Seen.Select(Function(d) d.ToString()))
        End Using
        Assert.True(ProfileWindow().IsVisible())
        ProfileWindow().Show(False)
    End Sub

    <Fact>
    Public Sub ProfileTool_OnAnUnsavedMap_AsksToSaveIt()
        StartSession(False)
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile").Click()
            Assert.Equal({"Please save the ArcMap document before continuing."}, w.Seen.Select(Function(d) d.Text))
        End Using
        Assert.False(ProfileWindow().Made AndAlso ProfileWindow().IsVisible())
    End Sub

    <Fact>
    Public Sub Freehand_OnAnUnsavedMap_ALineDrawnAfterTheRefusalOnlyReportsOnTheStatusBar()
        StartSession(False)
        Dim tool As Host.CommandItem = Host.Session.Commands.FindItem("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand")
        Using w As New Host.DialogWatcher
            tool.Click()
            Assert.Equal({"Please save the ArcMap document before continuing."}, w.Seen.Select(Function(d) d.Text))
        End Using
        Dim line As IPointCollection = New PolylineClass
        line.AddPoint(Pt(5, 5))
        line.AddPoint(Pt(45, 5))
        RubberLine.Pending.Enqueue(CType(line, IPolyline))
        CType(tool.Command, ITool).OnMouseDown(1, 0, 0, 0)
        Assert.StartsWith("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand, ", CType(Host.Session.Application.StatusBar, ESRI.ArcGIS.Framework.StatusBar).Message)
    End Sub

    ' A DEM (ESRI ASCII grid, one row of five 10-unit cells from 10 to 14) put into the focus map under a name.
    Private Shared Sub AddDem(dir As String, name As String)
        Dim asc As String = IO.Path.Combine(dir, name.ToLower() & ".asc")
        IO.File.WriteAllText(asc, "ncols 5" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                                  "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "10 11 12 13 14" & vbLf)
        Dim dem As New RasterLayer
        dem.CreateFromFilePath(asc)
        dem.Name = name
        Host.Session.Document.FocusMap.AddLayer(dem)
    End Sub

    ' A polyline shapefile layer with one line and the given numeric fields' values, put into the focus map.
    Private Shared Function AddLineLayer(dir As String, layerName As String, x0 As Double, y0 As Double, x1 As Double, y1 As Double,
                                         ParamArray values As Object()) As IFeatureLayer
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
        Dim flds As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
        Dim gd As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        Dim shp As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, ESRI.ArcGIS.Geodatabase.IGeometryDef)
        flds.AddField(shp)
        For i As Integer = 0 To values.Length - 1 Step 2
            Dim f As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
            f.Name_2 = CStr(values(i)) : f.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
            flds.AddField(f)
        Next
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.Name = layerName}
        layer.FeatureClass = ws.CreateFeatureClass(layerName & "_shp", flds, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")
        Dim line As IPointCollection = New PolylineClass
        line.AddPoint(Pt(x0, y0))
        line.AddPoint(Pt(x1, y1))
        Dim feature As ESRI.ArcGIS.Geodatabase.IFeature = layer.FeatureClass.CreateFeature()
        feature.Shape = CType(line, IGeometry)
        For i As Integer = 0 To values.Length - 1 Step 2
            feature.Value(feature.Fields.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feature.Store()
        Host.Session.Document.FocusMap.AddLayer(layer)
        Return layer
    End Function

    ' The screen shows the map 1:1 (a pixel a map unit, y counted down from the top of a 600-pixel frame).
    Private Shared Sub ShowMapOneToOne()
        Dim env As IEnvelope = New EnvelopeClass
        env.PutCoords(0, 0, 800, 600)
        CType(Host.Session.Document.FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
    End Sub

    Private Shared Function ClickTool(id As String, expectedForm As String) As ITool
        Dim tool As Host.CommandItem = Host.Session.Commands.FindItem(id)
        Using ok As New LayerFormOk
            tool.Click()
            Assert.Equal({expectedForm}, ok.Titles)
        End Using
        Return CType(tool.Command, ITool)
    End Function

    <Fact>
    Public Sub LineProfile_ProfilesTheClickedRiverWithTheModelsWaterLevelsAndFlows()
        Dim dir As String = StartSession()
        AddDem(dir, "RawDEM")
        ' The river (HydroID 7) and a cross line on it with the model B's 100-year elevation; the river holds its flow.
        AddLineLayer(dir, "Line2Profile", 5, 5, 45, 5, "HYDROID", 7.0, "B_Q100", 500.0)
        AddLineLayer(dir, "XLine", 25, 0, 25, 10, "RiverID", 7.0, "B_Z100", 16.5)
        ShowMapOneToOne()
        ClickTool("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile", "River Z/Q Profiles.").OnMouseUp(1, 0, 20, 595)

        Dim frm As Control = CType(ProfileWindow().UserData, Control)
        Dim levels As Steema.TeeChart.Styles.Series = Ctl(Of TChart)(frm, "TChart1").Series.Last()
        Assert.Equal({"20:16.5"}, Enumerable.Range(0, levels.Count).Select(Function(i) levels(i).X & ":" & levels(i).Y))
        Assert.Equal({500.0, 500.0}, Enumerable.Range(0, 2).Select(Function(i) Ctl(Of TChart)(frm, "TChart2").Series(1)(i).Y))
        ProfileWindow().Show(False)
    End Sub

    Private Shared Function ProfileOnTheWindow() As Steema.TeeChart.Styles.Series
        Return Ctl(Of TChart)(CType(ProfileWindow().UserData, Control), "TChart1").Series(0)
    End Function

    <Fact>
    Public Sub LineProfileS_ProfilesTheClickedLineOverTheDem()
        Dim dir As String = StartSession()
        AddDem(dir, "RawDEM")
        AddLineLayer(dir, "Line2Profile", 5, 5, 45, 5)
        ShowMapOneToOne()
        ClickTool("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS", "Polyline Profile").OnMouseUp(1, 0, 20, 595)

        ' The line's vertices on the DEM, the profile running from its end (the tool profiles from downstream).
        Dim profile As Steema.TeeChart.Styles.Series = ProfileOnTheWindow()
        Assert.Equal({14.0, 10.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).Y))
        ' Each at its distance from that end along the 40-unit line.
        Assert.Equal({0.0, 40.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).X))
        ProfileWindow().Show(False)
    End Sub

    <Fact>
    Public Sub Freehand_ProfilesTheDrawnLineOverTheDem()
        Dim dir As String = StartSession()
        AddDem(dir, "HydroDEM")

        Dim tool As ITool = ClickTool("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand", "Hand-draw a polyline to profile")
        Dim line As IPointCollection = New PolylineClass
        line.AddPoint(Pt(5, 5))
        line.AddPoint(Pt(45, 5))
        RubberLine.Pending.Enqueue(CType(line, IPolyline))
        tool.OnMouseDown(1, 0, 0, 0)

        Dim profile As Steema.TeeChart.Styles.Series = ProfileOnTheWindow()
        Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).X))
        Assert.Equal({10.0, 11.0, 12.0, 13.0, 14.0}, Enumerable.Range(0, profile.Count).Select(Function(i) profile(i).Y))
        ProfileWindow().Show(False)
    End Sub
End Class
