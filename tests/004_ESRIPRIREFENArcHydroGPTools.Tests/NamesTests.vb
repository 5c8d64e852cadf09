Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

' Jobs of 004 that ran into names the caller and the code it calls did not share.
Partial Public Class ArcHydroGPToolsTests

    ' Accumulate Shapes: the output gets a row per catchment, keyed by the catchment's HYDROID in FEATUREID, whose
    ' shape is the catchment merged with those upstream of it (by NEXTDOWNID).
    <Fact>
    Public Sub AccumulateShapes_WritesEachCatchmentMergedWithItsUpstreamOnes()
        Dim dir As String = Data()
        Layer(Open(dir), "Catchment", {"HYDROID", "GRIDID", "NEXTDOWNID"}, {Box(0, 0), 1, 1, 3}, {Box(1, 0), 2, 2, 3}, {Box(0, 1, 2), 3, 3, -1})
        Dim lines As List(Of String) = Run("AccumulateShapes", dir, "{0}\Catchment.shp", "NextDownID", "{0}\Catchment.shp", "{0}\AccShapes.shp")
        Assert.Equal("Succeeded (AccumulateShapes).", lines.Last())
        Dim acc = Rows(dir, "AccShapes", "FEATUREID", "Shape").OrderBy(Function(r) CInt(r(0))).ToList()
        Assert.Equal({1, 2, 3}, acc.Select(Function(r) CInt(r(0))))
        Assert.Equal({1.0, 1.0, 6.0}, acc.Select(Function(r) Math.Round(CType(r(1), IArea).Area, 6)))
    End Sub

    ' Assign Unique ID: the rows without an ID in the field named get one each from the counter of that ID name;
    ' a row that has one keeps it.
    <Fact>
    Public Sub AssignUniqueID_GivesTheRowsWithoutAnIDOneEach()
        Dim dir As String = Data()
        Layer(Open(dir), "NoID", {"UNIQUEID"}, {Box(0, 0), Nothing}, {Box(1, 0), Nothing}, {Box(2, 0), 5})
        Dim lines As List(Of String) = Run("AssignUniqueID", dir, "{0}\NoID.shp", "UNIQUEID", "#")
        Assert.Equal("Succeeded (AssignUniqueID).", lines.Last())
        Dim ids = Rows(dir, "NoID", "UNIQUEID").Select(Function(r) r(0)).ToList()
        Assert.DoesNotContain(ids, Function(v) IsDBNull(v) OrElse v Is Nothing)
        Assert.Equal(5, CInt(ids(2)))
        Assert.Equal(3, ids.Select(Function(v) CInt(v)).Distinct().Count())
    End Sub

    ' Drainage Line from Stream: the stream lines (their next-down table made first) are traced down the flow
    ' direction grid, the sink watershed and sink link grids taken as given; the tracing needs the Spatial Analyst
    ' extension, which is not available here, and the run ends with that message.
    <Fact>
    Public Sub DrainageLineFromStream_WithSinkGrids_EndsAtTheSpatialAnalystExtension()
        Dim dir As String = Data()
        IO.File.WriteAllText(IO.Path.Combine(dir, "Fdr.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "2 4" & vbLf & "1 4" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Sink.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                             "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "1 -9999" & vbLf & "-9999 -9999" & vbLf)
        Dim gdb As String = IO.Path.Combine(dir, "AH.gdb")
        IO.Directory.CreateDirectory(gdb)
        Layer(Open(gdb), "Stream", {"HYDROID", "FROMNODE", "TONODE", "NEXTDOWNID"}, {Line(0.5, 1.5, 1.5, 0.5), 1, 1, 2, 0}, {Line(1.5, 0.5, 1.5, 0), 2, 2, 3, 0})
        Run("FindNextDownstreamLine", dir, "{0}\AH.gdb\Stream")
        Dim text As String = String.Join(vbLf, Run("DrainageLineFromStream", dir, "{0}\Fdr.asc", "{0}\AH.gdb\Stream", "{0}\AH.gdb\DLOut", "{0}\Sink.asc", "{0}\Sink.asc"))
        Assert.Contains("The Spatial Analyst extension is not available", text)
        Assert.EndsWith("Failed to execute (DrainageLineFromStream).", text)
    End Sub

    ' Export to DSS: the time series of the features (TSTABLE, a dBASE table) with their variable's DSS names from
    ' the configuration go to the DSS file, which the HEC library writes: that Windows library is not here, and the
    ' run ends where the file is opened.
    <Fact>
    Public Sub ExportToDSS_TakesTheTimeSeriesTable_AndEndsAtTheDSSLibrary()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = Open(dir)
        Layer(ws, "Subwatershed", {"HYDROID"}, {Box(0, 0), 1}, {Box(1, 0), 2})
        Table(ws, "TS", {"FEATUREID", "VARID", "TSTIME@", "TSVALUE#"}, {1, 1, #1/1/2020#, 0.5}, {1, 1, #1/2/2020#, 0.7})
        Table(ws, "VarDef", {"HYDROID", "VARNAME$", "TIMESTEP", "TIMEUNITS$", "DATATYPE", "ISREGULAR", "VARUNITS$"}, {1, "Rain", 1, "Day", 1, 1, "in"})
        Dim lines As List(Of String) = Run("ExportToDSS", dir, "{0}\Subwatershed.shp", "{0}\TS.dbf", "{0}\VarDef.dbf", "1", "01/01/2020", "01/03/2020", "{0}\out.dss")
        Assert.Contains("Opening DSS file", lines)
        Assert.Contains("heclib50.dll", String.Join(vbLf, lines))
        Assert.Equal("Failed to execute (ExportToDSS).", lines.Last())
    End Sub

    ' Select Upstream Catchments using Preferential Link: the most downstream catchment (level 0) gets a new GROUPID,
    ' taken through Assign Unique ID from the counter of that ID name.
    <Fact>
    Public Sub SelectUpstreamCatchmentsUsingPrefLink_GivesTheOutletCatchmentAGroupID()
        Dim dir As String = Data()
        Dim ws As IFeatureWorkspace = Open(dir)
        Layer(ws, "Catchment", {"HYDROID", "NEXTDOWNID", "DRAINID", "JUNCTIONID", "GROUPID", "ISTERMINAL"},
              {Box(0, 0), 101, 102, 101, 301, Nothing, 0}, {Box(1, 0), 102, 103, 102, 302, Nothing, 1}, {Box(2, 0), 103, -1, 103, 303, Nothing, 1})
        Layer(ws, "PreferentialLink", {"HYDROID", "FNID", "TNID", "FEATUREID1", "FEATUREID2", "ISFLIPPED", "FEATUREID"},
              {Line(0.25, 0.25, 1, 0.5), 1101, 1201, 1202, 101, 102, 0, 501}, {Line(1.25, 0.25, 2, 0.5), 1102, 1203, 1204, 102, 103, 0, 503})
        Dim lines As List(Of String) = Run("SelectUpstreamCatchmentsUsingPreferentialLink", dir, "{0}\Catchment.shp", "{0}\PreferentialLink.shp", "OVERWRITE_YES")
        Dim outlet As Object = Rows(dir, "Catchment", "HYDROID", "GROUPID").Single(Function(r) CInt(r(0)) = 103)(1)
        Assert.False(IsDBNull(outlet) OrElse outlet Is Nothing, String.Join(vbLf, lines))
        Assert.True(CInt(outlet) > 0)
    End Sub

    ' A dBASE table of the workspace with the fields (whole numbers; a name ending in # a double, $ text, @ a date)
    ' and its rows.
    Private Shared Sub Table(ws As IFeatureWorkspace, name As String, fieldNames As String(), ParamArray rows As Object()())
        Dim flds As IFieldsEdit = New FieldsClass
        For Each f As String In fieldNames
            Dim fe As IFieldEdit = New FieldClass
            fe.Name_2 = f.TrimEnd("#"c, "$"c, "@"c)
            fe.Type_2 = If(f.EndsWith("#"), esriFieldType.esriFieldTypeDouble, If(f.EndsWith("$"), esriFieldType.esriFieldTypeString,
                           If(f.EndsWith("@"), esriFieldType.esriFieldTypeDate, esriFieldType.esriFieldTypeInteger)))
            flds.AddField(fe)
        Next
        Dim t As ITable = ws.CreateTable(name, flds, Nothing, Nothing, "")
        For Each values As Object() In rows
            Dim r As IRow = t.CreateRow()
            For i As Integer = 0 To fieldNames.Length - 1
                r.Value(t.FindField(fieldNames(i).TrimEnd("#"c, "$"c, "@"c))) = values(i)
            Next
            r.Store()
        Next
    End Sub

End Class
