Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ArcHydroGPTools

' Cutting a patch into unit patches (ApConfigGPSS.ProcessUnitPatchWithGeometryWK). Part of the class of 004's other tests.
Partial Public Class ArcHydroGPToolsTests

    ' Cut into units of at least 100 from its connecting point, whose neighbour patch is already done (its remainder
    ' of 40, below the minimum, or of 150, above it): the units written hold the patch's value and the neighbour's,
    ' each once.
    <Theory>
    <InlineData(40.0)>
    <InlineData(150.0)>
    Public Sub ProcessUnitPatchWithGeometryWK_WithADoneNeighbour_WritesEachValueOnce(neighbourSum As Double)
        Dim neighbour As New ApFPatch.ApConnPoint(New PointClass With {.X = 10, .Y = 5}, 2, 2) With
            {.IsDone = True, .ValueSum = neighbourSum, .pPoly = CType(TestData.Square(10, 0, 10), IPolygon)}
        Dim patch As ApFPatch = Nothing
        Dim sums As List(Of Double) = UnitPatchSums(neighbour, ApConfigGPSS.PatchProcessingType.MultipleUnits, patch)
        Assert.NotEmpty(sums)
        Assert.Equal(250 + neighbourSum, sums.Sum())
    End Sub

    ' A connecting point with no related point takes a unit with volume: the value cut from the patch is written.
    <Fact>
    Public Sub ProcessUnitPatchWithGeometryWK_SingleUnitWithVolume_WithNoRelatedPoint_WritesTheUnitItCuts()
        Dim patch As ApFPatch = Nothing
        Dim sums As List(Of Double) = UnitPatchSums(Nothing, ApConfigGPSS.PatchProcessingType.SingleUnitWithVolume, patch)
        Assert.True(patch.ValueSum < 250)
        Assert.Equal(250 - patch.ValueSum, sums.Sum())
    End Sub

    ' A unit with volume for a done neighbour (40) that needs more than the patch holds (300 - 40 > 250): the
    ' neighbour's remainder, which its own patch left to this one, is written as it is.
    <Fact>
    Public Sub ProcessUnitPatchWithGeometryWK_SingleUnitWithVolume_WhenThePatchHoldsTooLittle_WritesTheDoneNeighbour()
        Dim neighbour As New ApFPatch.ApConnPoint(New PointClass With {.X = 10, .Y = 5}, 2, 2) With
            {.IsDone = True, .ValueSum = 40, .pPoly = CType(TestData.Square(10, 0, 10), IPolygon)}
        Dim patch As ApFPatch = Nothing
        Assert.Equal({40.0}, UnitPatchSums(neighbour, ApConfigGPSS.PatchProcessingType.SingleUnitWithVolume, patch, 300))
    End Sub

    ' A 10 by 10 patch of 25 fitting points of 10 each (250), with a connecting point on its right side related to the
    ' neighbour given, processed in the mode given (units of at least the minimum, cells of 2, a mean of 2.5): the
    ' ValueSum of each unit patch written.
    Private Shared Function UnitPatchSums(neighbour As ApFPatch.ApConnPoint, mode As ApConfigGPSS.PatchProcessingType, ByRef patch As ApFPatch, Optional minimum As Double = 100) As List(Of Double)
        Host.Session.Start()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        Dim points As New List(Of Object())
        For x As Integer = 1 To 9 Step 2
            For y As Integer = 1 To 9 Step 2
                points.Add({New Double() {x, y}, 10.0})
            Next
        Next
        Dim fitPoints As IFeatureClass = TestData.Shapefile(ws, "FitPnt", esriGeometryType.esriGeometryPoint, "gridcode:D", points.ToArray())
        Dim units As IFeatureClass = TestData.Shapefile(ws, "UnitPatch", esriGeometryType.esriGeometryPolygon, "ValueSum:D FEATUREID:I ZoneID:I", New Object()() {})
        Dim patches As IFeatureClass = TestData.Shapefile(ws, "Patch", esriGeometryType.esriGeometryPolygon, "ValueSum:D", {New Object() {TestData.Square(0, 0), 250.0}})
        patch = New ApFPatch(patches.GetFeature(0), 1, minimum)
        Dim conn As New ApFPatch.ApConnPoint(New PointClass With {.X = 10, .Y = 5}, 1, 1) With {.RelatedPoint = neighbour}
        ApConfigGPSS.ProcessUnitPatchWithGeometryWK(patch, fitPoints, units, minimum, 2, 2.5, 0, , , conn, mode)
        Return Rows(dir, "UnitPatch", "ValueSum").Select(Function(r) CDbl(r(0))).ToList()
    End Function
End Class
