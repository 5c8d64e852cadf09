' The definition and selection clauses of a layer reach the layer with the case of their text literals.
Partial Public Class MapExporterTests

    <Fact>
    Public Sub ExportMap_DefinitionKeepsTheCaseOfItsLiterals()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "mapexp023_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        MakeRoads(dir)
        Dim doc As New ESRI.ArcGIS.ArcMapUI.MxDocument
        Dim layer As New ESRI.ArcGIS.Carto.FeatureLayer With {.Name = "Roads"}
        doc.FocusMap.AddLayer(layer)
        Dim outName = "map023_" & Guid.NewGuid().ToString("N") & ".pdf"
        ' The layer string is name;path;definition;selection, so 'Main Street' must arrive
        ' unchanged as the definition, and NAME='A' selects one of the two roads, A and B.
        Dim result = New ESRI.PRIREFEN.AHMapExporter.MapExporter().ExportMap("", outName, "Roads;" & dir & "\roads;NAME<>'Main Street';NAME='A'", "", "", "", pMxDoc:=doc)
        Assert.Equal("NAME<>'Main Street'", layer.DefinitionExpression)
        Assert.Equal(1, layer.SelectionSet.Count)
        ' The result is the path of the written file, which is removed together with the data
        ' folder.
        IO.File.Delete(result)
        IO.Directory.Delete(dir, True)
    End Sub
End Class
