Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ArcHydroGPTools

' Sorting the vertices of the lines of a path (ApConfigGPSS.SortLineVertices).
Public Class SortLineVerticesTests

    ' Two lines end to end, from a point on the first to a point on the second: the caller's table receives the
    ' sorted line of each of them, by its OID.
    <Fact>
    Public Sub SortLineVertices_GivesTheCallerTheSortedLineOfEachOID()
        Dim lines As New Hashtable From {{1L, ConfigurationTests.Line(0, 0, 10, 0)}, {2L, ConfigurationTests.Line(10, 0, 20, 0)}}
        Dim sorted As New Hashtable
        Dim path As IPolyline = ApConfigGPSS.SortLineVertices(New List(Of Long) From {1L, 2L}, lines, New PointClass With {.X = 2, .Y = 0}, New PointClass With {.X = 15, .Y = 0}, sorted)
        Assert.Equal(13.0, path.Length, 6)
        Assert.Equal({1L, 2L}, sorted.Keys.Cast(Of Long)().OrderBy(Function(k) k))
    End Sub
End Class
