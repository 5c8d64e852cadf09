Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' ApConfig's edits of a user's data (a shapefile and a dBASE table, each test in a folder of its own). They need no
' ApConfig.init: ApHydroTests makes it once for the suite, with its own log folder.
Public Class ApConfigDataEditTests
    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "apcde_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Field(name As String, type As esriFieldType) As IField
        Dim f As IFieldEdit = New FieldClass
        f.Name_2 = name : f.Type_2 = type
        Return f
    End Function

    Private Shared Function NewClass(dir As String, name As String, geomType As esriGeometryType, ParamArray fields As IField()) As IFeatureClass
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = geomType
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each f As IField In fields
            flds.AddField(f)
        Next
        Return ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As IPolyline
        Dim pl As IPointCollection = New PolylineClass
        Dim p As IPoint = New PointClass
        p.PutCoords(x1, y1)
        pl.AddPoint(p)
        p = New PointClass
        p.PutCoords(x2, y2)
        pl.AddPoint(p)
        Return CType(pl, IPolyline)
    End Function

    <Fact>
    Public Sub SetFromToNode_JoinsReachesThatMeet_WhenOneReachHasNoLength()
        Dim fc As IFeatureClass = NewClass(NewFolder(), "Reach", esriGeometryType.esriGeometryPolyline,
                                           Field("FROM_NODE", esriFieldType.esriFieldTypeInteger), Field("TO_NODE", esriFieldType.esriFieldTypeInteger))
        For Each ln As IPolyline In {Line(0, 0, 10, 0), Line(10, 0, 20, 0), Line(30, 0, 30, 0)}
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = ln
            f.Store()
        Next
        ApConfig.SetFromToNode(fc)
        Dim iFrom As Integer = fc.FindField("FROM_NODE"), iTo As Integer = fc.FindField("TO_NODE")
        Dim cur As IFeatureCursor = fc.Search(Nothing, False)
        Dim first As IFeature = cur.NextFeature()
        Dim second As IFeature = cur.NextFeature()
        ' The second reach starts where the first ends: one node.
        Assert.Equal(CInt(first.Value(iTo)), CInt(second.Value(iFrom)))
        Assert.NotEqual(CInt(second.Value(iFrom)), CInt(second.Value(iTo)))
    End Sub

    <Fact>
    Public Sub GetClosestFeature_GivesTheDistanceOfTheFeatureItReturns()
        Dim fc As IFeatureClass = NewClass(NewFolder(), "River", esriGeometryType.esriGeometryPolyline,
                                           Field("HYDROID", esriFieldType.esriFieldTypeInteger))
        For Each y As Double In {1, 3}
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = Line(0, y, 10, y)
            f.Value(fc.FindField("HYDROID")) = CInt(y)
            f.Store()
        Next
        Dim pt As IPoint = New PointClass
        pt.PutCoords(5, 0)
        Dim dAway As Double = -1
        Dim nearest As IFeature = ApConfig.GetClosestFeature(pt, fc, 10, dAway)
        Assert.Equal(1, CInt(nearest.Value(fc.FindField("HYDROID"))))
        Assert.Equal(1.0, dAway, 6)
    End Sub

    <Fact>
    Public Sub GetFCFullPath_NamesTheClassByItsDatasetName_NotItsAlias()
        Dim dir As String = NewFolder()
        Dim fc As IFeatureClass = NewClass(dir, "Streams", esriGeometryType.esriGeometryPolyline)
        CType(fc, IClassSchemaEdit).AlterAliasName("River lines")
        Dim wks As String = ""
        Dim full As String = ApConfig.GetFCFullPath(fc, wks)
        Assert.Equal(wks & "Streams", full)
    End Sub

    <Fact>
    Public Sub CopyTable2FC_CopiesAColumnWhoseNameDiffersOnlyInCase()
        Dim dir As String = NewFolder()
        Dim fc As IFeatureClass = NewClass(dir, "Station", esriGeometryType.esriGeometryPoint,
                                           Field("HYDROID", esriFieldType.esriFieldTypeInteger))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim tflds As IFieldsEdit = New FieldsClass
        tflds.AddField(Field("OID", esriFieldType.esriFieldTypeOID))
        tflds.AddField(Field("HydroID", esriFieldType.esriFieldTypeInteger))
        tflds.AddField(Field("X", esriFieldType.esriFieldTypeDouble))
        tflds.AddField(Field("Y", esriFieldType.esriFieldTypeDouble))
        Dim tbl As ITable = ws.CreateTable("StationPts", tflds, Nothing, Nothing, "")
        Dim r As IRow = tbl.CreateRow()
        r.Value(tbl.FindField("HydroID")) = 42
        r.Value(tbl.FindField("X")) = 5.0
        r.Value(tbl.FindField("Y")) = 7.0
        r.Store()
        Assert.Equal(1, ApConfig.CopyTable2FC(fc, tbl, True, "X", "Y", Nothing))
        Dim f As IFeature = fc.Search(Nothing, False).NextFeature()
        Assert.Equal(42, CInt(f.Value(fc.FindField("HYDROID"))))
        Assert.Equal(5.0, CType(f.Shape, IPoint).X)
    End Sub
End Class
