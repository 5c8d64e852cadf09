Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.WebServices

' The delineation tools on a machine whose locale writes a decimal comma, and a declined watershed.
Partial Public Class WebServicesTests

    ' Runs the action under the German locale (decimal comma), as on such a machine.
    Private Shared Sub UnderDecimalComma(action As Action)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ' The point is sent with decimal points and the returned vertices are read as written: the saved watershed is the
    ' 2.5 km square about the clicked cell's centre.
    <Fact>
    Public Sub Topo_UnderADecimalCommaLocale_SavesTheWatershedAtTheClickedCell()
        Dim tool As IXDEZODelineateTopo = Created(Of IXDEZODelineateTopo)()
        CType(ShedClass, ITable).DeleteSearchedRows(Nothing)
        CType(PointClass, ITable).DeleteSearchedRows(Nothing)
        Try
            UnderDecimalComma(Sub() Assert.Equal({"Do you want to save the watershed?"}, ClickAt(tool, -97.503, 30.507, DialogResult.Yes)))
            Assert.StartsWith("/services/PointIndexingService?pGeometry=POINT(-97.503", Uri.UnescapeDataString(Service.Requests.First()))
            Assert.Equal(1, ShedClass.FeatureCount(Nothing))
            Dim box As IEnvelope = ShedClass.Search(Nothing, False).NextFeature().Shape.Envelope
            Assert.Equal(-97.505, (box.XMin + box.XMax) / 2, 6)
            Assert.Equal(30.505, (box.YMin + box.YMax) / 2, 6)
            Assert.Equal(2.5 / 111, box.Width, 6)
        Finally
            CType(ShedClass, ITable).DeleteSearchedRows(Nothing)
            CType(PointClass, ITable).DeleteSearchedRows(Nothing)
        End Try
    End Sub

    ' The old tool sends the point with decimal points too, and gets the COMID and measure of the clicked cell.
    <Fact>
    Public Sub OldDelineate_UnderADecimalCommaLocale_GetsTheCOMIDOfTheClickedPoint()
        Dim tool As IXDEZODelineate = Created(Of IXDEZODelineate)()
        Dim msgs As List(Of String) = Nothing
        UnderDecimalComma(Sub() msgs = ClickAt(tool, -97.503, 30.507))
        Assert.StartsWith("/services/PointIndexingService?pGeometry=POINT(-97.503", Uri.UnescapeDataString(Service.Requests.First()))
        Assert.DoesNotContain("COMID could not be retrieved.", msgs)
        Assert.Equal("Sending request to IXDEZO Navigation Delineation Service for COMID=824912050 and measure=70.0...", App.StatusBar.Message(0))
    End Sub

    ' Declined: the previewed watershed and the clicked point leave the map.
    <Fact>
    Public Sub Topo_Declined_RemovesThePreviewAndThePoint()
        Dim tool As IXDEZODelineateTopo = Created(Of IXDEZODelineateTopo)()
        Dim graphics As IGraphicsContainer = CType(CType(App.Document, IMxDocument).FocusMap, IActiveView).GraphicsContainer
        graphics.DeleteAllElements()
        Assert.Equal({"Do you want to save the watershed?"}, ClickAt(tool, -97.503, 30.507, DialogResult.No))
        graphics.Reset()
        Assert.Null(graphics.Next())
    End Sub

End Class
