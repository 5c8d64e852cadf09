Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' Accumulate Shapes (MergeShape) as its commands call it: each area's target shape is its own merged with those of
' the areas that drain into it through the next-down field the user picked.
Public Class MergeShapeTests

    ' A polygon shapefile of 10 by 10 squares at the lower left corners given, with the integer fields and values.
    Private Shared Function Squares(ws As IFeatureWorkspace, name As String, fields As String(), rows As Integer()()) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each n As String In fields
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = n : f.Type_2 = esriFieldType.esriFieldTypeInteger
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each r As Integer() In rows
            Dim pc As IPointCollection = New PolygonClass
            Dim xs As Integer() = {0, 0, 10, 10, 0}, ys As Integer() = {0, 10, 10, 0, 0}
            For k As Integer = 0 To 4
                pc.AddPoint(New PointClass With {.X = r(0) + xs(k), .Y = r(1) + ys(k)})
            Next
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(pc, IGeometry)
            For i As Integer = 0 To fields.Length - 1
                feat.Value(fc.FindField(fields(i))) = r(i + 2)
            Next
            feat.Store()
        Next
        Return fc
    End Function

    <Fact>
    Public Sub ANextDownFieldOfAnotherName_IsTheOneTraced()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "merge002_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim areas = Squares(ws, "Areas", {"HYDROID", "DOWNID"}, New Integer()() {New Integer() {0, 0, 1, 3}, New Integer() {20, 0, 2, 3}, New Integer() {10, 20, 3, -1}})
        Dim acc = Squares(ws, "Acc", {"FEATUREID"}, New Integer()() {})
        Dim keep As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim mgr As New ApProgworkMgr
        ApConfigWork.pApProgMgr = If(keep, mgr)
        Dim field As String = "DOWNID", loops As Integer = 0
        ApHydroConfig.MergeShape(mgr, areas, areas, acc, Nothing, field, loops, True, False, "FEATUREID", Nothing, Nothing, False)
        Dim area As New Dictionary(Of Integer, Double)
        Dim cur As IFeatureCursor = acc.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            area(CInt(f.Value(acc.FindField("FEATUREID")))) = CType(f.Shape, IArea).Area
            f = cur.NextFeature()
        End While
        Assert.Equal({100.0, 100.0, 300.0}, {1, 2, 3}.Select(Function(id) If(area.ContainsKey(id), area(id), 0.0)))
    End Sub

End Class
