Imports ESRI.PRIREFEN.WebServices

' The old delineation tool asks the point indexing service for the COMID and measure of the clicked point.
Partial Public Class WebServicesTests

    ' Its navigation service's address is the public one written in the code, which does not answer here: the tool
    ' ends at that request's web error, after the point indexing gave the COMID it sends.
    <Fact>
    Public Sub OldDelineate_AsksThePointIndexingService_ThenItsNavigationService()
        Dim tool As IXDEZODelineate = Created(Of IXDEZODelineate)()
        Dim msgs As List(Of String) = ClickAt(tool, -97.503, 30.507)
        Assert.StartsWith("/services/PointIndexingService?pGeometry=POINT(-97.50", Uri.UnescapeDataString(Service.Requests.Single()))
        Assert.DoesNotContain("COMID could not be retrieved.", msgs)
        Assert.Equal("Sending request to IXDEZO Navigation Delineation Service for COMID=824912050 and measure=70.0...", App.StatusBar.Message(0))
    End Sub

End Class
