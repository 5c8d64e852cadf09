' Builds inputs in a fresh temporary folder (shapefiles, dBASE tables, an ASCII grid), then runs
' each tool by name through Host.Geoprocessor with its parameters as strings. The tests check the
' joined messages, the files written and the dialogs that Host.DialogWatcher saw. The proxy test
' answers one SOAP request with a local HttpListener. The folders are not deleted afterwards.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

' The jobs of 013 as the start program runs them: its function factory's six tools (through the host's geoprocessor),
' the web service proxy against a local listener, and the map service command.
Public Class ApUtilsToolsTests

    ''' <summary>
    ''' A folder named after a new GUID keeps each test's files apart from those of other tests and
    ''' other runs.
    ''' </summary>
    Private Shared Function NewDir() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "aput013_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Fld(name As String, type As esriFieldType) As IField
        Dim f As IFieldEdit = New FieldClass
        f.Name_2 = name : f.Type_2 = type
        Return f
    End Function

    ' A shapefile (or, with Nothing as geometry type, a dBASE table) in dir with the fields and the rows given.
    Private Shared Function MakeTable(dir As String, name As String, geomType As esriGeometryType?, fields As IField(), rows As Object()()) As ITable
        ' A shapefile workspace on dir, so a feature class becomes name.shp and a table becomes
        ' name.dbf.
        Dim ws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        ' A Shape field is added only for a geometry type, ahead of the given fields, which moves
        ' every row value one place to the right.
        If geomType.HasValue Then
            Dim gd As IGeometryDefEdit = New GeometryDefClass
            gd.GeometryType_2 = geomType.Value
            Dim shp As IFieldEdit = CType(Fld("Shape", esriFieldType.esriFieldTypeGeometry), IFieldEdit)
            shp.GeometryDef_2 = CType(gd, IGeometryDef)
            flds.AddField(shp)
        End If
        For Each f As IField In fields
            flds.AddField(f)
        Next
        ' Both kinds are handled as ITable so the rows below are filled the same way.
        Dim t As ITable = If(geomType.HasValue, CType(ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), ITable), ws.CreateTable(name, flds, Nothing, Nothing, ""))
        For Each values As Object() In rows
            Dim r As IRow = t.CreateRow()
            For i As Integer = 0 To values.Length - 1
                ' Geometry goes to Shape and Nothing leaves the field unset. For the row {Pt(0,0),
                ' 11, Nothing, Nothing} with fields HYDROID, TSVALUE and TSDESC, index 1 maps to
                ' fields(0) and sets HYDROID to 11, while indexes 2 and 3 are skipped.
                If TypeOf values(i) Is IGeometry Then
                    CType(r, IFeature).Shape = CType(values(i), IGeometry)
                ElseIf values(i) IsNot Nothing Then
                    r.Value(r.Fields.FindField(fields(i - If(geomType.HasValue, 1, 0)).Name)) = values(i)
                End If
            Next
            r.Store()
        Next
        Return t
    End Function

    Private Shared Function Pt(x As Double, y As Double) As IPoint
        Return New PointClass With {.X = x, .Y = y}
    End Function

    Private Shared Function Line(ParamArray xy As Double()) As IPolyline
        Dim pc As IPointCollection = New PolylineClass
        ' The values are read as x,y pairs, so Line(0.5, 2.5, 10.5, 2.5) gives a two-vertex
        ' polyline; an odd count throws at xy(i + 1).
        For i As Integer = 0 To xy.Length - 1 Step 2
            pc.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return CType(pc, IPolyline)
    End Function

    ' Runs a tool of the registered factory as the start's geoprocessor does (parameters, values, validation with
    ' and without the update, execution) and returns what it wrote.
    Private Shared Function RunTool(tool As String, ParamArray values As String()) As String
        Host.Session.Start()
        Dim lines As New List(Of String)
        ' Each message the run writes is passed to lines.Add, and the lines are joined with LF so
        ' tests can search the whole text.
        Host.Geoprocessor.Run(tool, values, AddressOf lines.Add)
        Return String.Join(vbLf, lines)
    End Function

    <Fact>
    Public Sub Factory_IsRegistered_AndMakesItsSixTools()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            For Each tool As String In {"CopyDomains", "DownloadTimeSeriesData", "ExportDataCartToXML", "PointTSValueto3DLine", "Convert3DLineToRaster", "UpdateTSValueonPoints"}
                ' The lookup goes by name, and both the function's Name and its IGPName must give
                ' that name back.
                Dim fn As IGPFunction = Host.Geoprocessor.Find(tool)
                Assert.Equal(tool, fn.Name)
                Assert.Equal(tool, CType(fn.FullName, IGPName).Name)
            Next
            Assert.Empty(w.Seen)
        End Using
        ' The factory returns Nothing for a tool name it does not make.
        Assert.Null(New ESRI.PRIREFEN.ApUtilsTools.ApGPFunctionFactory().GetFunction("ApSetUniqueID"))
    End Sub

    <Fact>
    Public Sub CopyDomains_CopiesTheDomainsTheTargetLacks()
        Dim src As String = NewDir(), dst As String = NewDir()
        Dim d As ICodedValueDomain = New CodedValueDomainClass
        CType(d, IDomain).Name = "Landuse"
        d.AddCode(1, "Forest")
        CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(src, 0), IWorkspaceDomains).AddDomain(CType(d, IDomain))
        Dim lines As New List(Of String)
        Using w As New Host.DialogWatcher
            Host.Session.Start()
            ' Run is called inside the watcher here, unlike in RunTool, because the count of
            ' copied domains is shown in a message box rather than written as a message.
            Host.Geoprocessor.Run("CopyDomains", {src, dst}, AddressOf lines.Add)
            Assert.StartsWith("1 domains copied.", w.Seen.Single().Text)
        End Using
        Assert.NotNull(CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dst, 0), IWorkspaceDomains).DomainByName("Landuse"))
    End Sub

    <Fact>
    Public Sub ExportDataCartToXML_WritesEachRowAsADataItem()
        Dim dir As String = NewDir()
        MakeTable(dir, "cart", Nothing, {Fld("SITECODE", esriFieldType.esriFieldTypeString), Fld("VARCODE", esriFieldType.esriFieldTypeString)},
                  {New Object() {"S1", "Q"}, New Object() {"S2", "H"}})
        Dim xmlPath As String = IO.Path.Combine(dir, "cart.xml")
        Dim msgs As String = RunTool("ExportDataCartToXML", IO.Path.Combine(dir, "cart.dbf"), xmlPath)
        Assert.Contains("2 record(s) saved to", msgs)
        Dim doc As New Xml.XmlDocument
        doc.Load(xmlPath)
        ' One DataItem per row, with SITECODE values in row order.
        Assert.Equal({"S1", "S2"}, doc.SelectNodes("/DataCart/DataItem/SITECODE").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub UpdateTSValueonPoints_WritesTheSeriesValueOfTheTimeToEachPoint()
        Dim dir As String = NewDir()
        Dim points As IFeatureClass = CType(MakeTable(dir, "gauges", esriGeometryType.esriGeometryPoint,
            {Fld("HYDROID", esriFieldType.esriFieldTypeInteger), Fld("TSVALUE", esriFieldType.esriFieldTypeDouble), Fld("TSDESC", esriFieldType.esriFieldTypeString)},
            {New Object() {Pt(0, 0), 11, Nothing, Nothing}, New Object() {Pt(5, 0), 12, Nothing, Nothing}}), IFeatureClass)
        ' The series rows are (feature 11, variable 3, Jan 2, 4.5), (11, 3, Jan 3, 9.0) and (11,
        ' 4, Jan 2, 7.0); variable 3 at Jan 2 selects only 4.5, and gauge 12 has no rows at all.
        MakeTable(dir, "ts", Nothing, {Fld("FEATUREID", esriFieldType.esriFieldTypeInteger), Fld("VARID", esriFieldType.esriFieldTypeInteger), Fld("TSTIME", esriFieldType.esriFieldTypeDate), Fld("TSVALUE", esriFieldType.esriFieldTypeDouble)},
                  {New Object() {11, 3, #1/2/2020#, 4.5}, New Object() {11, 3, #1/3/2020#, 9.0}, New Object() {11, 4, #1/2/2020#, 7.0}})
        ' the time as the tool lists it (its text of the series' dates)
        Dim msgs As String = RunTool("UpdateTSValueonPoints", IO.Path.Combine(dir, "gauges.shp"), IO.Path.Combine(dir, "ts.dbf"), "3", CStr(#1/2/2020#))
        Assert.Contains("Updating Completed", msgs)
        Dim vals As New List(Of Object)
        Dim c As IFeatureCursor = points.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        Do While f IsNot Nothing
            vals.Add(f.Value(f.Fields.FindField("TSVALUE")))
            f = c.NextFeature()
        Loop
        ' Gauge 11 gets the 4.5 of variable 3 at that time, not the 9.0 of Jan 3 or the 7.0 of
        ' variable 4.
        Assert.Equal(4.5, CDbl(vals(0)))
        ' Gauge 12 has no series row, so its TSVALUE stays empty, which can read back as DBNull or
        ' Nothing.
        Assert.True(IsDBNull(vals(1)) OrElse vals(1) Is Nothing)

        ' a time the series of the variable does not hold is not in the tool's list: the run is refused
        Assert.Contains("Failed to execute", RunTool("UpdateTSValueonPoints", IO.Path.Combine(dir, "gauges.shp"), IO.Path.Combine(dir, "ts.dbf"), "3", CStr(#1/9/2020#)))
    End Sub

    <Fact>
    Public Sub PointTSValueto3DLine_GivesTheLinesTheGaugeOrRasterLevels_AndConvert3DLineToRasterStopsAtTheLicence()
        Dim dir As String = NewDir()
        ' line 1 between two gauges, line 2 on the raster without a gauge, line 3 off both; a gauge far from every line
        MakeTable(dir, "rivers", esriGeometryType.esriGeometryPolyline, {Fld("HYDROID", esriFieldType.esriFieldTypeInteger), Fld("NEXTDOWNID", esriFieldType.esriFieldTypeInteger)},
                  {New Object() {Line(0.5, 2.5, 10.5, 2.5), 1, -1}, New Object() {Line(0.5, 0.5, 1.5, 0.5), 2, -1}, New Object() {Line(50, 50, 60, 50), 3, -1}})
        MakeTable(dir, "gauges", esriGeometryType.esriGeometryPoint, {Fld("TSVALUE", esriFieldType.esriFieldTypeDouble)},
                  {New Object() {Pt(0.5, 2.5), 10.0}, New Object() {Pt(10.5, 2.5), 20.0}, New Object() {Pt(5, 40), 99.0}})
        Dim asc As String = IO.Path.Combine(dir, "dem.asc")
        IO.File.WriteAllText(asc, "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "3 4")
        Dim out3D As String = IO.Path.Combine(dir, "out", "rivers3d.shp")
        Dim msgs As String = RunTool("PointTSValueto3DLine", IO.Path.Combine(dir, "gauges.shp"), IO.Path.Combine(dir, "rivers.shp"), asc, out3D)
        Assert.Contains("WARNING: No water level for line ", msgs)
        Assert.Contains("Succeeded", msgs)
        Dim fc As IFeatureClass = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass().OpenFeatureClassFromString(out3D)
        Dim levels As New List(Of Double)
        Dim c As IFeatureCursor = fc.Search(Nothing, False)
        Dim f As IFeature = c.NextFeature()
        Do While f IsNot Nothing
            ' Collects FROMZ and TOZ for each output line, in cursor order.
            levels.Add(CDbl(f.Value(fc.FindField("FROMZ")))) : levels.Add(CDbl(f.Value(fc.FindField("TOZ"))))
            f = c.NextFeature()
        Loop
        Assert.Equal({10.0, 20.0, 3.0, 4.0}, levels)

        ' the raster of the 3D lines needs the Spatial Analyst licence, which is not available: the tool stops at its check
        msgs = RunTool("Convert3DLineToRaster", asc, out3D, IO.Path.Combine(dir, "wl.asc"))
        ' The run ends at the licence message and no output grid is created.
        Assert.Contains("Spatial Analyst license", msgs)
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "wl.asc")))
    End Sub

    <Fact>
    Public Sub DownloadTimeSeriesData_AnEmptyCartDownloadsNothing_AndATablesCartStopsWithoutTheSchemaDatabase()
        Dim dir As String = NewDir()
        ' no cart file: nothing to download, nothing made
        Dim msgs As String = RunTool("DownloadTimeSeriesData", "XML File", "#", IO.Path.Combine(dir, "cart.xml"), IO.Path.Combine(dir, "out.mdb"))
        ' "#" leaves the table parameter unset; with no cart.xml there is nothing to process, so
        ' the run succeeds without reaching the schema database.
        Assert.Contains("Succeeded", msgs)
        Assert.DoesNotContain("SchemaDB", msgs)
        ' Neither the cart file nor the output database was created.
        Assert.Empty(IO.Directory.GetFiles(dir))
        ' the cart made from a table's rows; the local download then needs its schema database beside the tool
        MakeTable(dir, "cart", Nothing, {Fld("SITECODE", esriFieldType.esriFieldTypeString)}, {New Object() {"S1"}})
        ' Here the cart comes from the table's single row, and "#" leaves the XML path unset.
        msgs = RunTool("DownloadTimeSeriesData", "Layer/Table", IO.Path.Combine(dir, "cart.dbf"), "#", IO.Path.Combine(dir, "out.mdb"))
        Assert.Contains("Processing 1 record(s) from", msgs)
        ' With one record to fetch, the run needs DownloadSchema.mdb and stops because it is
        ' missing.
        Assert.Contains("DownloadSchema.mdb does not exist.", msgs)
    End Sub

    <Fact>
    Public Sub HydroOpProxy_SendsTheCartToTheServiceAtItsSetting_AndReadsTheAnswer()
        Dim ws As New ESRI.PRIREFEN.ApUtilsTools.ApHydroWS.HydroOp()
        ' The listener prefix is the proxy's own URL up to and including its last "/", so the
        ' proxy's request reaches this listener; HttpListener requires a prefix that ends in "/".
        Dim prefix As String = ws.Url.Substring(0, ws.Url.LastIndexOf("/"c) + 1)
        Using listener As New Net.HttpListener
            listener.Prefixes.Add(prefix)
            listener.Start()
            Dim request As String = Nothing
            ' Serves exactly one request: it keeps the body and answers with a fixed SOAP envelope
            ' whose result is 1 and whose sUrlData is the URL checked below.
            Dim served = Threading.Tasks.Task.Run(Sub()
                                                      Dim ctx As Net.HttpListenerContext = listener.GetContext()
                                                      request = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                                                      Dim answer As Byte() = Text.Encoding.UTF8.GetBytes(
                                                          "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                                                          "<DownloadDataResponse xmlns=""HydroViewer""><DownloadDataResult>1</DownloadDataResult><sUrlData>http://127.0.0.1/out.mdb</sUrlData><sMsg>ok</sMsg></DownloadDataResponse></soap:Body></soap:Envelope>")
                                                      ctx.Response.ContentType = "text/xml; charset=utf-8"
                                                      ctx.Response.OutputStream.Write(answer, 0, answer.Length)
                                                      ctx.Response.Close()
                                                  End Sub)
            Dim sUrl As String = "", sMsg As String = ""
            ' DownloadData returns the envelope's result and fills sUrl from sUrlData.
            Assert.Equal(1, ws.DownloadData("u", "c", "e", "<DataCart/>", sUrl, sMsg))
            ' Waiting for the task ensures request has been assigned before it is read.
            served.Wait()
            ' The cart XML travels escaped as the text of the sXML element.
            Assert.Contains("<sXML>&lt;DataCart/&gt;</sXML>", request)
            Assert.Equal("http://127.0.0.1/out.mdb", sUrl)
        End Using
        ' no service listening: the call fails
        Assert.ThrowsAny(Of Exception)(Function() ws.GetDateTime())
    End Sub

    <Fact>
    Public Sub MapServiceLayer2XML_Click_StopsWhereTheFrameworkDecides()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            ' The command is looked up by its name in the session's commands and clicked. Any
            ' message boxes may appear, but none may contain exception text.
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.ApUtilsTools.ApMapServiceLayer2XML").Click()
            Assert.All(w.Seen, Sub(d) Assert.DoesNotContain("Exception", d.Text))
        End Using
    End Sub
End Class
