' Writes squares into a shapefile of exclusion zones and queries them. CheckExcludeZone reports by
' reference whether delineation may go on and which code applied, and returns the reasons it
' collected. GetIntersectedGeometry returns what is left of an area once the zones are taken out.
' Each test opens its own workspace, so the shapefile name can repeat.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' The exclusion zone check before a delineation, at a point in a zone without a code and in a zone with code 1.
Public Class ExcludeZoneTests

    <Fact>
    Public Sub CheckExcludeZone_ZoneWithoutCodeBesideBlockingZone_BlocksAndKeepsBothReasons()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Exclude", esriGeometryType.esriGeometryPolygon, "REASON CODE:I",
                       {New Object() {TestData.Square(0, 0), "Lake", Nothing}, New Object() {TestData.Square(0, 0), "Dam", 1}})
        Dim pt As IPoint = New PointClass
        pt.PutCoords(5, 5)
        ' The flag starts True and the code starts at -1, so the asserts show that the call itself
        ' cleared the one and wrote the other.
        Dim bDelineate As Boolean = True
        Dim code As Integer = -1
        ' Point (5, 5) lies in both squares, so both zones are hit; the expected string lists
        ' their reasons in the order the rows were written, joined by a semicolon.
        Dim reason As String = GeometryHelper.CheckExcludeZone(pt, fc, fc.FindField("REASON"), fc.FindField("CODE"), bDelineate, code)
        Assert.False(bDelineate)
        Assert.Equal("Lake;Dam", reason)
        Assert.Equal(1, code)
    End Sub

    <Fact>
    Public Sub CheckExcludeZone_ZoneWithoutReasonFirst_StillReadsTheBlockingZone()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Exclude", esriGeometryType.esriGeometryPolygon, "REASON CODE:I",
                       {New Object() {TestData.Square(0, 0), Nothing, Nothing}, New Object() {TestData.Square(0, 0), "Dam", 1}})
        Dim pt As IPoint = New PointClass
        pt.PutCoords(5, 5)
        Dim bDelineate As Boolean = True
        Dim code As Integer = -1
        ' Here the first zone's reason is null, and the expected result holds only "Dam": the
        ' empty reason adds neither an entry nor a separator.
        Dim reason As String = GeometryHelper.CheckExcludeZone(pt, fc, fc.FindField("REASON"), fc.FindField("CODE"), bDelineate, code)
        Assert.False(bDelineate)
        Assert.Equal("Dam", reason)
        Assert.Equal(1, code)
    End Sub

    ' The area left after the exclusion zones: a zone that only touches the area takes nothing from it.
    <Fact>
    Public Sub GetIntersectedGeometry_ZoneOnlyTouchingTheArea_KeepsTheWholeArea()
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "Exclude", esriGeometryType.esriGeometryPolygon, "REASON",
                       {New Object() {TestData.Square(10, 0), "Lake"}})
        ' The zone square starts at x = 10, where the 10-unit area square ends, so the two share
        ' only an edge and the full 10 by 10 = 100 is kept, compared to six decimal places.
        Dim left As IGeometry = GeometryHelper.GetIntersectedGeometry(TestData.Square(0, 0, 10), fc)
        Assert.False(left.IsEmpty)
        Assert.Equal(100.0, CType(left, IArea).Area, 6)
    End Sub

End Class
