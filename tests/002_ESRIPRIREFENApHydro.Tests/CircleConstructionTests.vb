Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' The circle centres that the patch tools place over a polygon, and the count they report of them.
Public Class CircleConstructionTests

    <Fact>
    Public Sub ConstructCirclesDXDY_CountsTheCentresItStores()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "aphcirc_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim patch As IFeatureClass = NewClass(ws, "Patch", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim ring As IPointCollection = New PolygonClass
        Dim xs As Double() = {0, 0, 100, 100, 0}, ys As Double() = {0, 100, 100, 0, 0}
        For i As Integer = 0 To 4
            ring.AddPoint(New PointClass With {.X = xs(i), .Y = ys(i)})
        Next
        Dim f As IFeature = patch.CreateFeature()
        f.Shape = CType(ring, IGeometry)
        f.Store()
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = patch, .Name = "Patch"}
        Dim centres As IFeatureClass = NewClass(ws, "Centres", esriGeometryType.esriGeometryPoint, "FEATUREID")

        Dim nCircles As Integer = -1
        ApConfig.ConstructCirclesDXDY(layer, centres, 10, 0, 0, 0, IO.Path.Combine(dir, "Circles"), nCircles, 0)
        Assert.True(centres.FeatureCount(Nothing) > 0)
        Assert.Equal(centres.FeatureCount(Nothing), nCircles)
    End Sub

    ' A shapefile of that geometry with one integer field.
    Private Shared Function NewClass(ws As IFeatureWorkspace, name As String, kind As esriGeometryType, idField As String) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry,
                                           .GeometryDef_2 = New GeometryDefClass With {.GeometryType_2 = kind}})
        flds.AddField(New FieldClass With {.Name_2 = idField, .Type_2 = esriFieldType.esriFieldTypeInteger})
        Return ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
    End Function
End Class
