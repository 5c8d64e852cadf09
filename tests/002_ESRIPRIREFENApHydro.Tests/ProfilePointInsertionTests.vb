Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' ArcHydroOp.InsertPoints as the profiles call it: points added between a line's samples, the asked number of
' intervals a segment, fewer where that would put them less than a cell apart.
Public Class ProfilePointInsertionTests
    <Fact>
    Public Sub AShortSegment_DoesNotCutTheIntervalsOfTheLongSegmentAfterIt()
        ' Samples at 0, 100 and 1100 along a straight line, five intervals, cells of 30: the first segment takes
        ' three intervals (100 / 30), the second its five.
        Dim line As IPointCollection = New PolylineClass
        Dim samples As New List(Of PointElev)
        For Each s As Double In {0.0, 100.0, 1100.0}
            line.AddPoint(New PointClass With {.X = s, .Y = 0})
            samples.Add(New PointElev With {.X = s, .Y = 0, .S = s, .IsUserPoint = True})
        Next
        Dim result As List(Of PointElev) = ArcHydroOp.InsertPoints(CType(line, IPolyline), samples, 5, 30)
        Assert.Equal({0.0, 33.33, 66.67, 100.0, 300.0, 500.0, 700.0, 900.0, 1100.0}, result.Select(Function(p) Math.Round(p.S, 2)).ToArray())
        Assert.Equal(700.0, result(6).X, 6)
    End Sub
End Class
