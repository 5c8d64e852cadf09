' Each test builds its input in a fresh shapefile workspace, using the Lines helper for line
' classes, and reads back one ApHydroConfig result. The results are the parts of traced lines past
' a point, a failed ID trace that returns Nothing and logs, a profile left unchanged by smoothing,
' and parameter values as report strings. Only the log test needs the started application.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' Results of ApHydroConfig that a user reads: the lines traced to a raindrop point, a failed trace's log line, a
' smoothed profile and the formatted parameter values of a report.
Public Class HydroConfigResultTests

    Private Shared Function Pt(x As Double, y As Double) As IPoint
        Dim p As IPoint = New PointClass
        p.PutCoords(x, y)
        Return p
    End Function

    ' A line shapefile holding the given two-point lines; returns their OIDs.
    Private Shared Function Lines(ends As Double()(), ByRef fc As IFeatureClass) As List(Of Long)
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        ' Each row is given only its geometry; the callers take oids(0) and oids(1) as the first
        ' and second lines passed in.
        fc = TestData.Shapefile(ws, "River", esriGeometryType.esriGeometryPolyline, "HYDROID:I", ends.Select(Function(e) New Object() {e}).ToArray())
        Dim oids As New List(Of Long)
        Dim cur As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            oids.Add(f.OID)
            f = cur.NextFeature()
        End While
        Return oids
    End Function

    <Fact>
    Public Sub TracedLinesCrossingTheRaindropPoint_EachKeepTheirOwnPartAfterThePoint()
        Dim fc As IFeatureClass = Nothing
        Dim oids As List(Of Long) = Lines({New Double() {-10, 0, 10, 0}, New Double() {0, -10, 0, 10}}, fc)
        ' The two lines cross at (0, 0). The returned table is keyed by OID, and each value holds
        ' that line's part from the point onward, so it has two points and ends at x = 10 or y =
        ' 10.
        Dim parts As Hashtable = ApHydroConfig.GetTracePolylines(Pt(0, 0), fc, oids, False, True)
        Dim east As IPointCollection = CType(parts(oids(0)), IPointCollection)
        Dim north As IPointCollection = CType(parts(oids(1)), IPointCollection)
        Assert.Equal(2, east.PointCount)
        Assert.Equal(10.0, east.Point(1).X)
        Assert.Equal(2, north.PointCount)
        Assert.Equal(10.0, north.Point(1).Y)
    End Sub

    <Fact>
    Public Sub TraceOnLinesWithoutANextDownIDField_WritesItsFailureToTheLog()
        ' ApHydroTests starts the application, whose ApConfig.init opens the log.
        Assert.NotNull(ApHydroTests.App)
        Dim fc As IFeatureClass = Nothing
        Dim oids As List(Of Long) = Lines({New Double() {0, 0, 10, 0}}, fc)
        ' The class has HYDROID but no NEXTDOWNID, so FindField gives -1 for the next-down index;
        ' the trace must return Nothing and leave a line naming TraceByIDs in the log file.
        Assert.Null(ApHydroConfig.TraceByIDs(fc.GetFeature(CInt(oids(0))), fc.FindField("HYDROID"), fc.FindField("NEXTDOWNID"), True, Nothing, -1))
        Assert.Contains("TraceByIDs ", IO.File.ReadAllText(ApConfig.pApLogger.LogFileName))
    End Sub

    <Fact>
    Public Sub ProfileSmoothedFromAReversingPoint_KeepsThePointsInTheirOrder()
        ' Falling from point 1 toward both ends, so nothing needs smoothing.
        Dim zs As Double() = {9, 10, 8, 7, 6}
        Dim pts As New List(Of PointElev)
        For i As Integer = 0 To zs.Length - 1
            pts.Add(New PointElev With {.X = i, .Y = 0, .Z = zs(i), .S = i})
        Next
        Dim smoothed As List(Of PointElev) = Nothing
        ' Point 0 (Z 9) sits below point 1 (Z 10), so the profile rises at its start; the asserts
        ' check that the result still runs from X 0 to 4 with the given Zs.
        Assert.True(ApHydroConfig.SmoothListofPoints(pts, smoothed, "", False, 1))
        Assert.Equal(New Double() {0, 1, 2, 3, 4}, smoothed.Select(Function(p) p.X).ToArray())
        Assert.Equal(zs, smoothed.Select(Function(p) p.Z).ToArray())
    End Sub

    <Fact>
    Public Sub ReportValues_KeepTheirDecimals_AndBelowOneTheirSignificantDigits()
        ' With tag OSW, 2.5 keeps two decimals; 0.5678 is below one and is rounded to three
        ' significant digits, giving 0.568.
        Assert.Equal("2.50", ApHydroConfig.FormatParamValue(2.5, "OSW"))
        Assert.Equal("0.568", ApHydroConfig.FormatParamValue(0.5678, ""))
    End Sub
End Class
