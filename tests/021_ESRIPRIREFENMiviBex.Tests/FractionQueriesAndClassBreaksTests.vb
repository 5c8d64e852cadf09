' Adds two tests to the MiviBex test class. One gives Preprocess Deposition every query except
' both fraction queries and expects the missing-fraction message as its only dialog. The other
' asks for an equal-interval class breaks renderer over totals of 0 and 5 and expects True and a
' class breaks renderer on the layer.
Partial Public Class MiviBexTests
    <Fact>
    Public Sub PreprocessDeposition_StopsWhenBothFractionQueriesAreMissing()
        SetQueries("DropTotal", "DROP TABLE DepositionTotal", "DropFraction", "DROP TABLE DepositionFraction",
                   "ComputeTotal", "SELECT 1", "SelectBoundaries", "SELECT 3")
        Assert.Equal("SQL query string to compute fraction is not defined in EPASQLString table in ArcHydro Schema Database!", Click(New ESRI.PRIREFEN.MiviBex.PreprocessDeposition).Single().Text)
    End Sub

    ' A deposition map whose lowest total is 0 still gets its class breaks.
    <Fact>
    Public Sub SetLayerClassBreaksRenderer_ClassifiesTotalsFromZero()
        Dim layer As ESRI.ArcGIS.Carto.IFeatureLayer = AddGridLayer("ZeroGrid")
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = layer.FeatureClass
        Dim f As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        f.Name_2 = "Total_Value" : f.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        fc.AddField(f)
        Dim feat As ESRI.ArcGIS.Geodatabase.IFeature = fc.Search(Nothing, False).NextFeature()
        feat.Value(fc.FindField("Total_Value")) = 0.0
        feat.Store()
        ' A second feature with the same square gives the field two distinct values, 0 and 5, so
        ' the lowest total is exactly zero and there is a range to classify.
        Dim other As ESRI.ArcGIS.Geodatabase.IFeature = fc.CreateFeature()
        other.Shape = feat.ShapeCopy
        other.Value(fc.FindField("Total_Value")) = 5.0
        other.Store()
        Dim doc = CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Try
            Assert.True(ESRI.PRIREFEN.MiviBex.ApConfigIXDEZO.SetLayerClassBreaksRenderer(doc, layer, "Total_Value", "Total_Value", 5, 0, "Equal Interval", 2))
            Assert.IsAssignableFrom(Of ESRI.ArcGIS.Carto.IClassBreaksRenderer)(CType(layer, ESRI.ArcGIS.Carto.IGeoFeatureLayer).Renderer)
        Finally
            ' The layer is removed in Finally, even when an assertion fails, so it does not stay
            ' in the shared focus map for later tests.
            doc.FocusMap.DeleteLayer(layer)
        End Try
    End Sub
End Class
