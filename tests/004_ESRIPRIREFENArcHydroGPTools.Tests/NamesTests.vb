Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 004 that ran into names the caller and the code it calls did not share (issue 19).
Partial Public Class ArcHydroGPToolsTests

    ' Accumulate Shapes: the output gets a row per catchment, keyed by the catchment's HYDROID in FEATUREID, whose
    ' shape is the catchment merged with those upstream of it (by NEXTDOWNID).
    <Fact>
    Public Sub AccumulateShapes_WritesEachCatchmentMergedWithItsUpstreamOnes()
        Dim dir As String = Data()
        Layer(Open(dir), "Catchment", {"HYDROID", "GRIDID", "NEXTDOWNID"}, {Box(0, 0), 1, 1, 3}, {Box(1, 0), 2, 2, 3}, {Box(0, 1, 2), 3, 3, -1})
        Dim lines As List(Of String) = Run("AccumulateShapes", dir, "{0}\Catchment.shp", "NextDownID", "{0}\Catchment.shp", "{0}\AccShapes.shp")
        Assert.Equal("Succeeded (AccumulateShapes).", lines.Last())
        Dim acc = Rows(dir, "AccShapes", "FEATUREID", "Shape").OrderBy(Function(r) CInt(r(0))).ToList()
        Assert.Equal({1, 2, 3}, acc.Select(Function(r) CInt(r(0))))
        Assert.Equal({1.0, 1.0, 6.0}, acc.Select(Function(r) Math.Round(CType(r(1), IArea).Area, 6)))
    End Sub

    ' Assign Unique ID: the rows without an ID in the field named get one each from the counter of that ID name;
    ' a row that has one keeps it.
    <Fact>
    Public Sub AssignUniqueID_GivesTheRowsWithoutAnIDOneEach()
        Dim dir As String = Data()
        Layer(Open(dir), "NoID", {"UNIQUEID"}, {Box(0, 0), Nothing}, {Box(1, 0), Nothing}, {Box(2, 0), 5})
        Dim lines As List(Of String) = Run("AssignUniqueID", dir, "{0}\NoID.shp", "UNIQUEID", "#")
        Assert.Equal("Succeeded (AssignUniqueID).", lines.Last())
        Dim ids = Rows(dir, "NoID", "UNIQUEID").Select(Function(r) r(0)).ToList()
        Assert.DoesNotContain(ids, Function(v) IsDBNull(v) OrElse v Is Nothing)
        Assert.Equal(5, CInt(ids(2)))
        Assert.Equal(3, ids.Select(Function(v) CInt(v)).Distinct().Count())
    End Sub

End Class
