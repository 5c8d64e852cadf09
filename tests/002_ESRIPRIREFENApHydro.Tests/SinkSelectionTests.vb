' Runs SinkSelection on two deranged polygons whose fill depths are 2.0 and 0.2, with a threshold
' of 0.5, while the thread culture is German. Only the deeper polygon should be flagged. The
' culture is changed just around the call and restored afterwards.
Imports System.Globalization
Imports System.Threading
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' SinkSelection on a shapefile of deranged polygons in a folder of the test's own, with a fractional fill depth
' threshold, on a machine whose culture writes numbers with a decimal comma.
Public Class SinkSelectionTests
    <Fact>
    Public Sub AFractionalDepthThreshold_UnderACommaCulture_FlagsTheDeeperPolygon()
        Dim dir As String = Nothing
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace(dir)
        ' Both squares start with ISSINK 0 and share the same fill area, volume and drainage area,
        ' so fill depth is the only value that differs.
        Dim fc As IFeatureClass = TestData.Shapefile(ws, "SinkPoly", esriGeometryType.esriGeometryPolygon, "ISSINK:I FILLDEPTH:D FILLAREA:D FILLVOLUME:D DRAINAREA:D",
                                                     {New Object() {TestData.Square(0, 0), 0, 2.0, 10.0, 5.0, 50.0},
                                                      New Object() {TestData.Square(20, 0), 0, 0.2, 10.0, 5.0, 50.0}})
        Dim layers As New ApLayers
        Dim layer As ApLayer = layers.Create("DerangedPoly", True)
        layer.pLayer = New FeatureLayerClass With {.FeatureClass = fc, .Name = "SinkPoly"}
        layer.Name = "SinkPoly"
        layer.TargetLocation = dir
        ' All five fields are created as doubles, each under its own name.
        For Each tag As String In {"ISSINK", "FILLDEPTH", "FILLAREA", "FILLVOLUME", "DRAINAREA"}
            layer.Fields.Add(layer.Fields.Create(tag, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, tag), tag)
        Next
        layers.Add(layer, "DerangedPoly")

        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim exMessage As String = ""
        Try
            ' de-DE writes 0.5 as "0,5" and 2.0 as "2,0".
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' Against the threshold of 0.5, the depth of 2.0 lies above it and 0.2 below it.
            ArcHydroOp.SinkSelection(layers, True, 0, 0.5, 0, 0, 0, Nothing, Nothing, exMessage)
        Finally
            ' Restoring the saved culture keeps other tests on this thread from running under
            ' de-DE.
            Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Equal("", exMessage)
        Assert.Equal(1, CInt(fc.GetFeature(0).Value(fc.FindField("ISSINK"))))
        Assert.Equal(0, CInt(fc.GetFeature(1).Value(fc.FindField("ISSINK"))))
    End Sub
End Class
