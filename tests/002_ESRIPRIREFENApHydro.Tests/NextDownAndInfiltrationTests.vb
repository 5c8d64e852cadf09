Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' Find Next Downstream Line on a stream that splits, run again as a user reruns it; and the Green-Ampt step of a dry
' soil, as the excess rain computation takes it.
Public Class NextDownAndInfiltrationTests
    ' ApHydroTests starts the application and loads the configuration that UpdateNextDownID's utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    ' Stream 1 (nodes 1 to 2) splits into streams 2 and 3, which both start at node 2.
    Private Shared Function SplitStreams() As IFeatureClass
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "nextdown_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each name As String In {"HYDROID", "FROMNODE", "TONODE", "NEXTDOWNID"}
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = name : f.Type_2 = esriFieldType.esriFieldTypeInteger
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Stream", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For Each s As Integer() In {New Integer() {1, 1, 2, 0, 10, 10, 10}, New Integer() {2, 2, 3, 10, 10, 0, 20}, New Integer() {3, 2, 4, 10, 10, 20, 20}}
            Dim line As IPointCollection = New PolylineClass
            line.AddPoint(New PointClass With {.X = s(3), .Y = s(4)})
            line.AddPoint(New PointClass With {.X = s(5), .Y = s(6)})
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(line, IGeometry)
            feat.Value(fc.FindField("HYDROID")) = s(0)
            feat.Value(fc.FindField("FROMNODE")) = s(1)
            feat.Value(fc.FindField("TONODE")) = s(2)
            feat.Store()
        Next
        Return fc
    End Function

    <Fact>
    Public Sub UpdateNextDownID_RunAgain_ReplacesTheFlowSplitRows()
        Dim fc As IFeatureClass = SplitStreams()
        Dim fsTable As ITable = Nothing
        For run As Integer = 1 To 2
            fsTable = Nothing
            Assert.True(ArcHydroOp.UpdateNextDownID(fc, fsTable, SplitValue:=1))
        Next
        ' The first branch is the stream's NextDownID; only the other one is a flow split row, once.
        Dim first As IFeature = fc.Search(New QueryFilterClass With {.WhereClause = "HYDROID = 1"}, False).NextFeature()
        Assert.Equal(2, CInt(first.Value(fc.FindField("NEXTDOWNID"))))
        Assert.Equal(1, fsTable.RowCount(Nothing))
        Dim row As IRow = fsTable.Search(Nothing, False).NextRow()
        Assert.Equal(1, CInt(row.Value(fsTable.FindField("FEATUREID"))))
        Assert.Equal(3, CInt(row.Value(fsTable.FindField("NEXTDOWNID"))))
    End Sub

    <Fact>
    Public Sub GreenAmpt_DrySoilStillInfiltratesOverTheStep()
        ' F = K*dt + phi*ln((F + phi)/phi) with phi = 1, K = 1, dt = 1 and nothing infiltrated yet.
        Dim f As Double = ArcHydroOp.GAndACumulativeInfiltrationNext(1, 1, 1, 0, 100)
        Assert.InRange(f - (1 + Math.Log(f + 1)), -0.001, 0.001)
        Assert.True(f > 1)
        ' A soil without suction (no storage left) takes K*dt.
        Assert.Equal(0.5, ArcHydroOp.GAndACumulativeInfiltrationNext(0, 0.5, 1, 0, 100))
    End Sub
End Class
