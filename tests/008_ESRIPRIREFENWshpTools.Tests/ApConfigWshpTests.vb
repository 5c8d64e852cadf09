Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' The shared work of ApConfig and ApConfigWSHP on a user's lines and features.
Public Class ApConfigWshpTests

    ' A closed line ends where it starts: there is no chord to turn, so its points stay where they are.
    <Fact>
    Public Sub RotateLine_OfAClosedLine_KeepsItsPoints()
        Dim line As IPointCollection = New PolylineClass
        For Each xy As Double() In {New Double() {1, 1}, New Double() {4, 5}, New Double() {1, 1}}
            line.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Dim sina, cosa As Double
        Dim rotated As IPointCollection = CType(ApConfig.RotateLine(CType(line, IPolyline), sina, cosa), IPointCollection)
        Assert.Equal(3, rotated.PointCount)
        Assert.Equal(4.0, rotated.Point(1).X, 6)
        Assert.Equal(5.0, rotated.Point(1).Y, 6)
    End Sub

    ' A point shapefile in dir with its features (shape, value of the integer field) when a field is given.
    Private Shared Function Shapefile(dir As String, name As String, field As String, ParamArray features As Object()()) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        If field <> "" Then flds.AddField(New FieldClass With {.Name_2 = field, .Type_2 = esriFieldType.esriFieldTypeInteger})
        Dim fc As IFeatureClass = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each f As Object() In features
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(f(0), IGeometry)
            feat.Value(fc.FindField(field)) = f(1)
            feat.Store()
        Next
        Return fc
    End Function

    ' The configured target layer names its GridID field; the new, empty class does not hold it yet: it is added,
    ' and each copied feature carries its grid code there.
    <Fact>
    Public Sub CopyFeaturesToEmptyFeatureClass_WritesTheGridCodes_IntoTheGridIDFieldItAdds()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "copy008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim source As IFeatureClass = Shapefile(dir, "Cells", "GRIDCODE",
            New Object() {New PointClass With {.X = 1, .Y = 1}, 7}, New Object() {New PointClass With {.X = 2, .Y = 2}, 9})
        Dim target As IFeatureClass = Shapefile(dir, "Catchment", "")
        Dim layers As New ApLayers
        Dim oApLayer As ApLayer = layers.Create("Catchment", False)
        oApLayer.pLayer = New FeatureLayerClass With {.FeatureClass = target, .Name = "Catchment"}
        oApLayer.Fields.Add(oApLayer.Fields.Create(ApConfigWSHP.FN_GRIDID, ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeDouble, "GridID"), "GridID")

        Assert.Equal(0, ApConfigWSHP.CopyFeaturesToEmptyFeatureClass(New ESRI.ArcGIS.Editor.Editor, Host.Session.Application, oApLayer, source, "GRIDCODE"))
        Dim gridID As Integer = target.FindField("GridID")
        Dim codes As New List(Of Integer)
        Dim cur As IFeatureCursor = target.Search(Nothing, False)
        Dim f As IFeature = cur.NextFeature()
        While f IsNot Nothing
            codes.Add(CInt(f.Value(gridID)))
            f = cur.NextFeature()
        End While
        Assert.Equal({7, 9}, codes)
    End Sub

    ' The regression sheet's database path and table name where the configuration gives them no cell: each goes to
    ' its own fixed cell, so the table name does not overwrite the path.
    <Fact>
    Public Sub GetFieldRowColumn_OfThePathAndTheTableName_GivesTwoCells()
        Dim fields As New ApFields
        Dim cells As New List(Of String)
        For Each tag As String In {"MDBPATH", "TABLENAME"}
            Dim r, c As Short
            ApConfigWSHP.GetFieldRowColumn(fields.Create(tag, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeString), r, c)
            cells.Add(r & "," & c)
        Next
        Assert.Equal({"33,2", "34,2"}, cells)
    End Sub

    ' The values of a field the table lacks (its index -1, as GetFieldIndex gives it): the failing read is raised,
    ' not skipped with every row's value left empty and success returned.
    <Fact>
    Public Sub FillIDvalCollection_OfAFieldTheTableLacks_Raises()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "fill008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim table As ITable = CType(Shapefile(dir, "Gages", "STAID", New Object() {New PointClass With {.X = 1, .Y = 1}, 7}), ITable)
        Dim values As New Collection
        Assert.ThrowsAny(Of Exception)(Function() ApConfigWSHP.FillIDvalCollection(table, table.FindField("STAID"), ApConfigWSHP.GetFieldIndex(table, "REGION"), values))
    End Sub

    ' A point snapped to an isolated data cell of the grid moves to the closest other data cell: here the one two
    ' cells to its right, on its own row, rather than the farther one on the diagonal.
    <Fact>
    Public Sub SnapToClosestOtherCellWithinPoly1_FindsTheCellOnItsRow()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "snap008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim n As String = "-9999 -9999 -9999 -9999"
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 5" & vbLf & "nrows 5" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf &
                             n & " 9" & vbLf & n & " -9999" & vbLf & "-9999 -9999 5 -9999 7" & vbLf & n & " -9999" & vbLf & n & " -9999" & vbLf)
        Dim dem As New RasterLayer
        dem.CreateFromFilePath(IO.Path.Combine(dir, "Dem.asc"))
        Dim p As IPoint = New PointClass With {.X = 2.5, .Y = 2.5}
        Assert.True(ApConfigWSHP.SnapToClosestOtherCellWithinPoly1(p, New PointClass With {.X = 2.5, .Y = 2.5}, dem, 1))
        Assert.Equal("4.5,2.5", p.X & "," & p.Y)
    End Sub
End Class
