Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' The parameter extraction's jobs as their commands call them (ExtractParams pieces).
Public Class ExtractParamsTests

    ' A new folder with a polygon shapefile Wshed holding one watershed.
    Private Shared Function WatershedFeature(ByRef dir As String) As IFeature
        dir = IO.Path.Combine(IO.Path.GetTempPath(), "extract008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Wshed", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim f As IFeature = fc.CreateFeature()
        f.Store()
        Return f
    End Function

    ' Calculate Regression (its commands show the message it returns) with a regression workbook that is not there:
    ' the message says which workbook could not be opened, instead of nothing.
    <Fact>
    Public Sub CalculateRegression_WithAMissingWorkbook_SaysWhyNothingWasExported()
        Dim dir As String = Nothing
        Dim f As IFeature = WatershedFeature(dir)
        Dim sOut As String = ""
        Dim sMsg As String = ""
        ExtractParams.CalculateRegression(f, IO.Path.Combine(dir, "regression.xls"), New ApFields, "Regression",
                                          IO.Path.Combine(dir, "wshed1.xls"), "Calculate Regression", sOut, sMsg)
        Assert.Contains("regression.xls", sMsg)
    End Sub

    ' A polygon shapefile with double fields and one feature (a unit square) for each row of values.
    Private Shared Function Features(ws As IFeatureWorkspace, name As String, fieldNames As String(), ParamArray rows As Double()()) As IFeature()
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each n As String In fieldNames
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = n : f.Type_2 = esriFieldType.esriFieldTypeDouble
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim result As New List(Of IFeature)
        For Each row As Double() In rows
            Dim pc As IPointCollection = New PolygonClass
            For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 1}, New Double() {1, 1}, New Double() {1, 0}, New Double() {0, 0}}
                pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
            Next
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = CType(pc, IGeometry)
            For i As Integer = 0 To fieldNames.Length - 1
                feat.Value(fc.FindField(fieldNames(i))) = row(i)
            Next
            feat.Store()
            result.Add(feat)
        Next
        Return result.ToArray()
    End Function

    ' The global aggregation of a global watershed (ComputeGlobalParameters gives it the watershed pair and the OIDs of
    ' the upstream units): each parameter of GlobalParameter takes its own OPERATION. A parameter that names none is
    ' reported as not computed instead of being summed like the parameter before it.
    <Fact>
    Public Sub GlobalAggregation_AParameterWithoutOperation_IsNotComputedWithThePreviousOne()
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim cfg As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
        Dim func As Xml.XmlNode = mgr.GetFunctionParamNode(cfg, "GlobalPointDelineation", "DataPath").ParentNode
        Dim globals As Xml.XmlElement = func.OwnerDocument.CreateElement("GlobalParameter")
        globals.InnerXml = "<Parameter TagName=""A"" INPUTFIELD=""HA"" OUTPUTFIELD=""A"" OPERATION=""SUM"" />" &
                           "<Parameter TagName=""B"" INPUTFIELD=""HB"" OUTPUTFIELD=""B"" />"
        func.AppendChild(globals)
        Try
            Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "extract008_" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(dir)
            Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
            ' The local watershed (A 1, B 2), the global one (A 0, B 0) and two upstream units.
            Dim wsh As IFeature() = Features(ws, "Wshed", {"A", "B"}, New Double() {1, 2}, New Double() {0, 0})
            Dim units As IFeature() = Features(ws, "HUCPoly", {"HA", "HB"}, New Double() {10, 20}, New Double() {5, 7})
            Dim fields As New ApFields
            For Each tag As String In {"A", "B"}
                Dim f As ApField = fields.Create(tag, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble)
                f.Required = True
                fields.Add(f, tag)
            Next
            Dim layers As New ApLayers
            Dim msg As String = ""
            ExtractParams.ComputeGlobalParametersInternal(mgr, fields, cfg, wsh(1), wsh(0), units(0).OID & "," & units(1).OID,
                                                          units(0).Class, layers.Create("GlobalWatershed"), layers.Create("HUCPoly"), msg, New dCollection)
            Assert.Equal(16.0, CDbl(wsh(1).Value(wsh(1).Fields.FindField("A"))))
            Assert.Equal(0.0, CDbl(wsh(1).Value(wsh(1).Fields.FindField("B"))))
            Assert.Contains("Computation of parameter B failed", msg)
        Finally
            func.RemoveChild(globals)
        End Try
    End Sub

    ' Weighted flows between two gages where the downstream gage lists a statistic only with a "W" suffix added (Q10W
    ' for Q10), which the weighting accepts: each statistic gets its row instead of the table being lost.
    <Fact>
    Public Sub GagesWeightedFlows_AStatisticWithTheWSuffixDownstream_GetsItsRow()
        Dim ht As New Hashtable From {{"AREA2MI", 200.0}, {"UpstreamStationArea", 100.0}, {"DownstreamStationArea", 300.0},
            {"UpstreamStationGageFlows", New Hashtable From {{"Q2", "50"}, {"Q10", "80"}}},
            {"DownstreamStationGageFlows", New Hashtable From {{"Q2", "210"}, {"Q10W", "300"}}}}
        ExtractParams.ComputeGagesWeightedFlows(Nothing, True, True, ht)
        Dim rows As String() = CType(ht("WeightedFlows"), String())
        Assert.Equal(3, rows.Length)
        Assert.Contains(rows, Function(r) r.StartsWith("|Q10|"))
    End Sub

    ' Weighted flows of a single gage that lists a statistic with the "W" suffix (Q10W for the regression's Q10): the
    ' equivalent years add the regression's years of Q10 to the gage's, instead of coming out blank.
    <Fact>
    Public Sub GagesWeightedFlows_OneGageWithTheWSuffix_AddsTheRegressionYears()
        Dim ht As New Hashtable From {{"AREA2MI", 110.0}, {"UpstreamStationArea", 100.0},
            {"UpstreamGageEstimatedFlows", New Hashtable From {{"Q10W", "80"}}}, {"UpstreamGageYears", New Hashtable From {{"Q10W", "20"}}},
            {"RegressionFlows", New Hashtable From {{"Q10", "100"}}}, {"RegressionYears", New Hashtable From {{"Q10", "10"}}}}
        ExtractParams.ComputeGagesWeightedFlows(Nothing, True, False, ht)
        Assert.EndsWith("|30", CType(ht("WeightedFlows"), String())(1))
    End Sub

    ' ComputeParams for a watershed point whose OID differs from the point it was delineated from: the watershed-area
    ' parameter is looked up under the StreamStats configuration and the result XML is built.
    <Fact>
    Public Sub ComputeParams_WithTwoDifferentOIDs_BuildsTheResultXML()
        Dim map As New ESRI.ArcGIS.Carto.Map
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim ht As Hashtable = New ExtractParams().ComputeParams(map, 1, 2, "GlobalWatershed", "AREA", New Hashtable)
        Assert.Contains("<OID>1</OID>", ApConfigBasic.HashtableGetString(ht, "RESULTXMLSTRING"))
    End Sub
End Class
