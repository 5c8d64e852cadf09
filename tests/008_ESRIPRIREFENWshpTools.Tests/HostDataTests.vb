' Builds a throwaway shapefile folder with a point class of three stored features, wraps it in a
' feature layer that belongs to no map and has no selection, and passes that layer to
' GetSelectionFeatureLayer. The call fills cursor, count, selection and all through its ByRef
' arguments and returns an error text, which must be empty. Walking the cursor confirms it yields
' the three features that the count reports.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.WshpTools

' The selection the prepro commands work on (GetSelectionFeatureLayer): with nothing selected in the layer every
' feature is taken, through an ID selection made in the scratch workspace whose factory the part creates by its CLSID.
Public Class HostDataTests

    <Fact>
    Public Sub SelectionOfALayerWithNothingSelected_TakesEveryFeature()
        Host.Session.Start()
        ' A GUID in N format (32 hex digits, no hyphens) gives each run a new folder, so
        ' CreateFeatureClass never meets a leftover CUPolygon.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hostdata008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("CUPolygon", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        ' Points (1, 1), (2, 2) and (3, 3) are each stored, which makes 3 the expected count.
        For i As Integer = 1 To 3
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = New PointClass With {.X = i, .Y = i}
            f.Store()
        Next
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = fc, .Name = "CUPolygon"}

        Dim cursor As IFeatureCursor = Nothing
        Dim count As Long
        Dim selection As ISelectionSet = Nothing
        Dim all As Boolean
        Assert.Equal("", ApConfig.GetSelectionFeatureLayer(layer, cursor, count, selection, all))
        Assert.True(all)
        Assert.Equal(3L, count)
        Dim n As Integer = 0
        While cursor.NextFeature() IsNot Nothing
            n += 1
        End While
        Assert.Equal(3, n)
    End Sub
End Class
