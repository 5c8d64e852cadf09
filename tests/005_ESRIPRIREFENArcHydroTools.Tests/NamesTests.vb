Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 005 whose outputs were declared under names the framework would not create.
Partial Public Class ArcHydroToolsTests

    ' Drainage Boundary Characterization: the elevation-width-area table it creates in the document's geodatabase
    ' gets, for each 3D line, a row per slice of its height (the first at the bottom) keyed by the line's HYDROID.
    <Fact>
    Public Sub DrainageBoundaryCharacterization_WritesTheSlicesOfEachLine()
        Lines3D("Line3D", "HYDROID:I", {0, 0, 10, 0, 10, 20}, 901)
        Dim seen = Run("CmdDrainageBoundaryCharacterization", Sub(f) If f.GetType().Name = "FormDrainageBoundaryCharacterization" Then Accept(f, "txtSliceCount", "2", "txtExtrusion", "5", "TXTAPOUTPUT1", "BndE"))
        AssertSeen(seen, "Drainage Boundary Characterization successfully completed.")
        Dim t As ITable = Gdb().OpenTable("BndE")
        Assert.True(t.RowCount(Nothing) > 1)
        Dim c As ICursor = t.Search(Nothing, False)
        Dim r As IRow = c.NextRow()
        Assert.Equal("901", CStr(r.Value(t.FindField("FEATUREID"))))
        Assert.Equal(10.0, CDbl(r.Value(t.FindField("BOTTOMELEV"))))
    End Sub

    ' Drainage Boundary Definition: its boundary and connectivity outputs are created, and the job goes on to the
    ' host's Dissolve tool, which the stand-in does not have: the run ends there with that message.
    <Fact>
    Public Sub DrainageBoundaryDefinition_CreatesItsOutputs_AndEndsAtTheHostsDissolve()
        Dim d As String = NewFolder()
        Shapes("DrainageArea", esriGeometryType.esriGeometryPolygon, "HYDROID:I ISPITTED:I", {New Object() {Square(0, 0), 1, 0}, New Object() {Square(10, 0), 2, 0}}, dir:=d)
        IO.File.WriteAllText(IO.Path.Combine(d, "Dem.asc"), "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "5 3" & vbLf)
        Host.LayerLoader.Add(App, IO.Path.Combine(d, "Dem.asc"))
        Dim seen = Run("CmdDrainageBoundaryDefinition", Sub(f) If f.GetType().Name = "frmInputs" Then Accept(f, "CBOAPINPUT1", "DrainageArea", "TXTAPOUTPUT1", "DBnd", "TXTAPOUTPUT2", "DConn"))
        AssertSeen(seen, "Dissolve_management is not available")
        Assert.Equal(0, Gdb().OpenTable("DConn").RowCount(Nothing))
    End Sub

    ' Flow Path Parameters from 3D Line: the line's parameters are written, and its 10 and 85 percent points go to
    ' the point class it creates, with their elevations.
    <Fact>
    Public Sub FlowPathParametersfrom3DLine_WritesThe1085Points()
        Lines3D("LFP3D", "DRAINID:I LENGTHMI:D SLPFM:D SLP1085FM:D SLP:D SLP1085:D ELEVUP:D ELEVDS:D ELEV10:D ELEV85:D", {0, 100, 110, 0, 0, 10}, 401)
        Dim seen = Run("CmdFlowPathParametersfrom3DLine", Sub(f) If f.GetType().Name = "frmInputs" Then Accept(f, "TXTAPOUTPUT1", "S1085"))
        AssertSeen(seen, "Flow Path Parameters from 3D Line successfully completed.")
        Dim pts As IFeatureClass = CType(Gdb().OpenFeatureClass("Layers\S1085"), IFeatureClass)
        Assert.Equal({"10PNT", "85PNT"}, Values(pts, "NAME").Select(Function(v) CStr(v)))
        Assert.Equal({20.0, 95.0}, Values(pts, "ELEV").Select(Function(v) Math.Round(CDbl(v), 6)))
    End Sub

    ' The document's geodatabase, where the layer form creates the outputs.
    Private Shared Function Gdb() As IFeatureWorkspace
        Return CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(Dir, "ah.gdb"), 0), IFeatureWorkspace)
    End Function

    Private Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_15N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    ' A shapefile of one 3D line (x, y, z triples, in metres of a projected coordinate system) with the fields ("NAME:I", "NAME:D"), the first holding id, the
    ' others 0, made in a new folder as the only layer of the focus map.
    Private Shared Sub Lines3D(ByVal name As String, ByVal fieldSpec As String, ByVal xyz As Double(), ByVal id As Integer)
        Dim d As String = NewFolder()
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        gd.HasZ_2 = True
        gd.SpatialReference_2 = New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJ(Utm)
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim names As String() = fieldSpec.Split(" "c)
        For Each n As String In names
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = n.Split(":"c)(0)
            f.Type_2 = If(n.EndsWith(":I"), esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim pc As IPointCollection = New PolylineClass
        CType(pc, IZAware).ZAware = True
        For i As Integer = 0 To xyz.Length - 1 Step 3
            pc.AddPoint(New PointClass With {.X = xyz(i), .Y = xyz(i + 1), .Z = xyz(i + 2), .ZAware = True})
        Next
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = CType(pc, IGeometry)
        feat.Value(fc.FindField(names(0).Split(":"c)(0))) = id
        For k As Integer = 1 To names.Length - 1
            feat.Value(fc.FindField(names(k).Split(":"c)(0))) = 0
        Next
        feat.Store()
        Host.Session.Document.FocusMap.ClearLayers()
        Host.LayerLoader.Add(App, IO.Path.Combine(d, name & ".shp"))
    End Sub

End Class
