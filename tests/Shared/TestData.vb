Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

' Test data and definitions shared by the VB test projects that link this file.
Public Module TestData

    ' The ids of the items of a toolbar or menu definition, in order.
    Public Function Items(def As Object) As List(Of String)
        Dim ids As New List(Of String)
        Dim count As Integer = If(TypeOf def Is IToolBarDef, CType(def, IToolBarDef).ItemCount, CType(def, IMenuDef).ItemCount)
        For i As Integer = 0 To count - 1
            Dim d As New Host.ItemDef
            If TypeOf def Is IToolBarDef Then CType(def, IToolBarDef).GetItemInfo(i, d) Else CType(def, IMenuDef).GetItemInfo(i, d)
            ids.Add(d.ID)
        Next
        Return ids
    End Function

    ' In a workspace or feature dataset, a shapefile of the geometry type (a dBASE table where there is none) with the fields (a name ending in $ is
    ' text, the others numbers) and its rows (the shape first for a shapefile).
    Public Sub Layer(ws As Object, name As String, geom As esriGeometryType?, fieldNames As String(), ParamArray rows As Object()())
        Dim flds As IFieldsEdit = New FieldsClass
        If geom.HasValue Then
            Dim gd As IGeometryDefEdit = New GeometryDefClass
            gd.GeometryType_2 = geom.Value
            Dim shp As IFieldEdit = New FieldClass
            shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
            flds.AddField(shp)
        End If
        For Each f As String In fieldNames
            Dim fe As IFieldEdit = New FieldClass
            fe.Name_2 = f.TrimEnd("$"c)
            fe.Type_2 = If(f.EndsWith("$"), esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeDouble)
            fe.Length_2 = 20
            flds.AddField(fe)
        Next
        Dim t As ITable = If(geom.HasValue, CType(ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), ITable),
                             ws.CreateTable(name, flds, Nothing, Nothing, ""))
        For Each values As Object() In rows
            Dim row As IRow = t.CreateRow()
            Dim v As IEnumerable(Of Object) = values
            If geom.HasValue Then CType(row, IFeature).Shape = CType(values(0), IGeometry) : v = values.Skip(1)
            For i As Integer = 0 To fieldNames.Length - 1
                row.Value(t.FindField(fieldNames(i).TrimEnd("$"c))) = v(i)
            Next
            row.Store()
        Next
    End Sub

    ' The square polygon of that size with its lower left corner at x, y.
    Public Function Square(x As Double, y As Double, size As Double) As IGeometry
        Dim pg As IPointCollection = New PolygonClass
        Dim xs As Double() = {x, x, x + size, x + size, x}, ys As Double() = {y, y + size, y + size, y, y}
        For i As Integer = 0 To 4
            pg.AddPoint(New PointClass With {.X = xs(i), .Y = ys(i)})
        Next
        Return CType(pg, IGeometry)
    End Function

    ' A shapefile workspace on a new folder of its own in the temporary folder; dir is set to that folder.
    Public Function ShapefileWorkspace(Optional ByRef dir As String = Nothing) As IFeatureWorkspace
        dir = IO.Path.Combine(IO.Path.GetTempPath(), "testdata_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
    End Function

    ' A shapefile in the workspace with the fields of the spec ("NAME:I" integer, ":D" double, else text) and its
    ' rows: the coordinates x1, y1, x2, y2, ... of the shape first (a point takes the first pair), then the values.
    Public Function Shapefile(ByVal ws As IFeatureWorkspace, ByVal name As String, ByVal kind As esriGeometryType, ByVal fieldSpec As String, ByVal rows As Object()()) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = kind
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim names As String() = fieldSpec.Split(" "c)
        For Each n As String In names
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = n.Split(":"c)(0)
            f.Type_2 = If(n.EndsWith(":I"), esriFieldType.esriFieldTypeInteger, If(n.EndsWith(":D"), esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeString))
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each row In rows
            Dim xy As Double() = CType(row(0), Double())
            Dim pc As IPointCollection = If(kind = esriGeometryType.esriGeometryPolygon, CType(New PolygonClass, IPointCollection), New PolylineClass)
            For k As Integer = 0 To xy.Length - 1 Step 2
                Dim p As IPoint = New PointClass
                p.PutCoords(xy(k), xy(k + 1))
                pc.AddPoint(p)
            Next
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = If(kind = esriGeometryType.esriGeometryPoint, CType(pc.Point(0), IGeometry), CType(pc, IGeometry))
            For k As Integer = 1 To row.Length - 1
                If row(k) IsNot Nothing Then feat.Value(fc.FindField(names(k - 1).Split(":"c)(0))) = row(k)
            Next
            feat.Store()
        Next
        Return fc
    End Function

    ' The corners of the 10 by 10 square with its lower left corner at x, y, as a closed ring of coordinates.
    Public Function Square(ByVal x As Double, ByVal y As Double) As Double()
        Return {x, y, x, y + 10, x + 10, y + 10, x + 10, y, x, y}
    End Function

End Module
