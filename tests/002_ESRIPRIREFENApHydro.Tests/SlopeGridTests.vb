Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The slope grid of a DEM where the slope tool cannot run (no Spatial Analyst here): the caller must learn of it.
Public Class SlopeGridTests

    <Fact>
    Public Sub GenerateSlope_SlopeToolFails_ReportsTheError()
        Dim layers As New ApLayers
        LineElevationTests.DemFolder(layers)
        layers.Add(layers.Create("WshSlope"), "WshSlope")

        Dim msg As String = ""
        ArcHydroOp.GenerateSlope(layers, "PERCENT_RISE", Nothing, Nothing, msg)

        Assert.NotEqual("", msg)
    End Sub

End Class
