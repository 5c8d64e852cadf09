' Starts a host application once for the whole class, then calls the ApHydro library's helpers and
' operations directly. Shared fields initialise in declaration order, so LogDir exists before App
' runs StartApp. Other test classes hold an ApHydroTests instance to make that same start happen
' before their own tests. Each test makes its input in a new temporary folder from NewFolder. It
' then checks return values, ByRef messages, or files the call leaves behind.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' The jobs of 002, a library: its operations as the other parts' commands call them, after ApConfig.init has loaded
' ArcHydroTools.xml from beside the dll with the host's application. Input data (a shapefile, an ASCII grid) is made
' by each test in a folder of its own.
Public Class ApHydroTests
    ''' <summary>
    ''' Declared before App, so the folder exists when StartApp uses it for the document path and
    ''' the log.
    ''' </summary>
    Private Shared ReadOnly LogDir As String = NewFolder()
    ''' <summary>
    ''' Friend, so other test classes in the assembly can reach the started application.
    ''' </summary>
    Friend Shared ReadOnly App As IApplication = StartApp()

    Private Shared Function NewFolder() As String
        ' The "N" format gives the GUID as 32 hex digits without dashes, so each call names a
        ' distinct folder under the temp path.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "aph002_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' As the host starts the suite: the application with the framework's extension, then a command's ApConfig.init.
    Private Shared Function StartApp() As IApplication
        ' Resets AppRef's shared state before the application for this start is created.
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(LogDir, "hydro.mxd"))
        Dim mgr As New ApProgworkMgr
        Dim init As Object = app
        mgr.Startup(init)
        ' The manager is started with the application and then registered under its ProgID string,
        ' so anything that looks up the extension by that name finds it.
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        CType(mgr, IPersistVariant).Load(Nothing)
        ' init runs after the manager has been registered and loaded; it is given LogDir as the
        ' folder for the log.
        ApConfig.init(app, "ArcHydroTools.xml", True, "Ap", LogDir)
        Return app
    End Function

    <Fact>
    Public Sub Init_LoadsTheConfigBesideTheDll_NamesItsNode_AndOpensTheLog()
        Assert.NotNull(App)
        ' AppPath is joined directly to the file name, so it ends with a separator.
        Assert.True(IO.File.Exists(ApConfig.AppPath() & "ArcHydroTools.xml"))
        Assert.True(ApConfig.XMLLoaded("ArcHydroTools.xml"))
        Assert.Equal("ArcHydroTools", ApConfig.ConfigNodeName("ArcHydroTools.xml"))
        ' The empty string is passed as the default; the ArcHydroTools node's LogFile parameter
        ' must read "LOG".
        Assert.Equal("LOG", ApConfigWork.apProgMgr.GetProgramParam("ArcHydroTools", "LogFile", ""))
        Assert.NotNull(ApConfig.pApLogger)
        ' Backslashes become slashes and doubled slashes collapse, so the prefix check holds
        ' however the path was joined.
        Assert.StartsWith(LogDir & "/LogFiles/", ApConfig.pApLogger.LogFileName.Replace("\", "/").Replace("//", "/"))
        Assert.True(IO.File.Exists(ApConfig.pApLogger.LogFileName))
        ' A config file that is nowhere is not loaded.
        Assert.False(ApConfig.XMLLoaded("NoSuchConfig.xml"))
    End Sub

    <Fact>
    Public Sub SpatialAnalystLicence_IsNotAvailable_SoTheOperationsAreRefused()
        Dim msg As String = ""
        ' No Spatial Analyst licence is available here, so msg receives the request to activate
        ' it.
        RasterHelper.CheckSpatialAnalystLicense(msg)
        Assert.Equal("Please activate Spatial Analyst license and try again!", msg)
    End Sub

    <Fact>
    Public Sub RasterHelper_OpensAnAsciiGrid_AndGivesItsCellSize_OrSaysTheFolderIsMissing()
        Dim dir As String = NewFolder()
        ' A 3 by 2 grid with 30-unit cells and one NODATA cell; the valid values run from 2 to 6.
        IO.File.WriteAllText(IO.Path.Combine(dir, "dem.asc"),
            "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 100" & vbLf & "yllcorner 200" & vbLf & "cellsize 30" & vbLf &
            "NODATA_value -9999" & vbLf & "5 4 3" & vbLf & "6 -9999 2" & vbLf)
        Dim msg As String = ""
        Dim ds As IRasterDataset = RasterHelper.OpenGridDataset(dir & "\", "dem.asc", msg)
        Assert.NotNull(ds)
        Dim raster As IRaster = ds.CreateDefaultRaster()
        ' 30 is the cellsize from the header, since both cell dimensions are equal.
        Assert.Equal(30.0, RasterHelper.GetMeanCellSize(raster, msg))
        Dim stats As IRasterStatistics = RasterHelper.GetRasterStatistics(raster, msg)
        ' The -9999 cell is left out of the statistics, so the minimum is 2 rather than -9999.
        Assert.Equal(2.0, stats.Minimum)
        Assert.Equal(6.0, stats.Maximum)

        Dim missing As String = IO.Path.Combine(dir, "nowhere")
        ' A folder that does not exist gives Nothing and a message naming that folder.
        Assert.Null(RasterHelper.OpenGridDataset(missing, "dem.asc", msg))
        Assert.Equal("Workspace " & missing & " does not exist.", msg)
    End Sub

    ' A point shapefile with a HYDROID field; the second feature has none yet.
    Private Shared Function HydroPoints(dir As String) As IFeatureClass
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim hid As IFieldEdit = New FieldClass
        hid.Name_2 = "HYDROID" : hid.Type_2 = esriFieldType.esriFieldTypeInteger
        flds.AddField(hid)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Junction", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        ' Point 0 sits at (0,0) with HYDROID 101. Point 1 sits at (10,10) and is stored without a
        ' HYDROID, so its field reads back as DBNull.
        For i As Integer = 0 To 1
            Dim f As IFeature = fc.CreateFeature()
            Dim p As IPoint = New PointClass
            p.PutCoords(10 * i, 10 * i)
            f.Shape = p
            If i = 0 Then f.Value(fc.FindField("HYDROID")) = 101
            f.Store()
        Next
        Return fc
    End Function

    <Fact>
    Public Sub GDBHelper_FindsTheFeatureWithoutHydroID_AndReadsTheIDUnderAPoint()
        Dim fc As IFeatureClass = HydroPoints(NewFolder())
        Dim idx As Integer = fc.FindField("HYDROID")
        ' The returned OID is fetched back to check that it names a real feature whose HYDROID is
        ' DBNull.
        Dim missingOid As Long = GDBHelper.CheckHydroID(fc, idx)
        Assert.Equal(CLng(fc.GetFeature(CInt(missingOid)).OID), missingOid)
        Assert.True(IsDBNull(fc.GetFeature(CInt(missingOid)).Value(idx)))
        Dim at As IPoint = New PointClass
        at.PutCoords(0, 0)
        ' The point (0,0) lies on feature 101, whose ID comes back as text; (50,50) touches no
        ' feature and gives "".
        Assert.Equal("101", GDBHelper.getFeatureIDUnderPoint(at, fc, idx))
        at.PutCoords(50, 50)
        Assert.Equal("", GDBHelper.getFeatureIDUnderPoint(at, fc, idx))
        ' A class that cannot be read gives the error code.
        Assert.Equal(-99L, GDBHelper.CheckHydroID(Nothing, idx))
    End Sub

    <Fact>
    Public Sub Dir8Op_GivesTheTwoNeighbouringFlowDirections()
        ' Both out-arguments start at -1, so a change shows that the call wrote them. E's
        ' neighbours are NE and SE; NE's are N and E.
        Dim l As Integer = -1, r As Integer = -1
        Assert.True(Dir8Op.GetAdjDir(Dir8Op.D8Values.E, l, r))
        Assert.Equal(CInt(Dir8Op.D8Values.NE), l)
        Assert.Equal(CInt(Dir8Op.D8Values.SE), r)
        Assert.True(Dir8Op.GetAdjDir(Dir8Op.D8Values.NE, l, r))
        Assert.Equal(CInt(Dir8Op.D8Values.N), l)
        Assert.Equal(CInt(Dir8Op.D8Values.E), r)
        ' No flow direction: the neighbours stay as they were.
        l = -1 : r = -1
        Assert.True(Dir8Op.GetAdjDir(0, l, r))
        Assert.Equal(-1, l)
        Assert.Equal(-1, r)
    End Sub

    <Fact>
    Public Sub GetStatistics_SummarisesValuesAsTheAccumulateToolsDo()
        Dim v As Double() = {2, 4, 4, 4, 5, 5, 7, 9}
        Assert.Equal(40.0, GDBHelper.GetStatistics(v, v.Length, ApHydroConfig.ApSummarizeOperation.ApSum))
        Assert.Equal(5.0, GDBHelper.GetStatistics(v, v.Length, ApHydroConfig.ApSummarizeOperation.ApAverage))
        ' The deviations from 5 square to 32; 32/7 is about 4.571, whose root is 2.138, so the
        ' divisor is n - 1.
        Assert.Equal(2.138, GDBHelper.GetStatistics(v, v.Length, ApHydroConfig.ApSummarizeOperation.ApStandardDeviation), 3)
        ' The mode is the value repeated most often: 4, three times.
        Assert.Equal(4.0, GDBHelper.GetStatistics(v, v.Length, ApHydroConfig.ApSummarizeOperation.ApMode))
        ' The median sorts the values it is given: 1,3,4,8 gives the mean of the two in the middle.
        Assert.Equal(3.5, GDBHelper.GetStatistics(New Double() {8, 1, 4, 3}, 4, ApHydroConfig.ApSummarizeOperation.ApMedian))
    End Sub
    <Fact>
    Public Sub OutsideProgramsAndNSS_RefuseWithTheirReasons()
        Dim dir As String = NewFolder()
        Dim complete As String = Nothing, sdf As String = Nothing
        ' A missing project file sets complete to the not-found message and sdf to "".
        ArcHydroOp.RunRAS(IO.Path.Combine(dir, "none.prj"), 0, Nothing, Nothing, complete, sdf)
        Assert.Equal("HEC-RAS project file " & IO.Path.Combine(dir, "none.prj") & " does not exist.", complete)
        Assert.Equal("", sdf)
        ' A project file that holds only a title line gets past the existence check; the run then
        ' reports that the plan was not computed.
        IO.File.WriteAllText(IO.Path.Combine(dir, "river.prj"), "Proj Title=river")
        ArcHydroOp.RunRAS(IO.Path.Combine(dir, "river.prj"), 0, Nothing, Nothing, complete, sdf)
        Assert.StartsWith("HEC-RAS did not compute the current plan", complete)
        Dim hmsMsg As String = ""
        ' basin.hms is never written, so the HMS run stops at its existence check.
        ArcHydroOp.RunHMS(IO.Path.Combine(dir, "basin.hms"), "01Jan2020", "02Jan2020", 60, "Run 1", 0, Nothing, Nothing, hmsMsg)
        Assert.Equal("HEC-HMS project file " & IO.Path.Combine(dir, "basin.hms") & " does not exist.", hmsMsg)
        ' The NSS parameters are zonal statistics: without Spatial Analyst the computation does not start.
        Dim msg As String = "", msg2 As String = ""
        ' With empty layer and field collections, the call returns 1 once the licence check fails.
        Assert.Equal(1, ArcHydroOp.ComputeNSSParameters(New ApLayers, New ApLayers, New dCollection, "ArcHydroTools", "NSS", msg2, msg, New ApFields, Nothing, True))
        Assert.Equal("Please activate Spatial Analyst license and try again!", msg)
    End Sub

    <Fact>
    Public Sub GreenAmpt_InfiltrationSolvesItsEquation_AndIntervalsConvertToHours()
        ' F = F0 + K*dt + phi*ln((F + phi)/(F0 + phi)) with phi = 1, K = 1, dt = 1, F0 = 1.
        Dim f As Double = ArcHydroOp.GAndACumulativeInfiltrationNext(1, 1, 1, 1, 100)
        ' With F0 = 1, K*dt = 1 and phi = 1, the equation becomes F = 2 + ln((F + 1)/2). The
        ' result, with 100 as the last argument, must satisfy it to within 0.001.
        Assert.InRange(f - (2 + Math.Log((f + 1) / 2)), -0.001, 0.001)
        ' One pass gives the first estimate.
        Assert.Equal(2.0, ArcHydroOp.GAndACumulativeInfiltrationNext(1, 1, 1, 1, 1))
        ' 90 minutes is 1.5 hours and 2 days is 48. Unit names match in any case, and an unknown
        ' unit gives 0.
        Assert.Equal(1.5, ArcHydroOp.GetTSIntervalInHourTS2(90, "minute"))
        Assert.Equal(48.0, ArcHydroOp.GetTSIntervalInHourTS2(2, "DAY"))
        Assert.Equal(0.0, ArcHydroOp.GetTSIntervalInHourTS2(2, "OTHER"))
    End Sub

    <Fact>
    Public Sub ParameterValues_AreFormattedAsTheReportsShowThem()
        ' An empty format and "AK" both round to three significant digits (1234.5 to 1230, 23.456
        ' to 23.5). "osw" rounds to a whole number, and "0.00" acts as a numeric format string.
        Assert.Equal("1230", ApHydroConfig.FormatParamValue(1234.5, ""))
        Assert.Equal("23.5", ApHydroConfig.FormatParamValue(23.456, "AK"))
        Assert.Equal("12346", ApHydroConfig.FormatParamValue(12345.6, "osw"))
        Assert.Equal("3.14", ApHydroConfig.FormatParamValue(3.14159, "0.00"))
        ' 0.0456 kept to two significant digits is 0.046.
        Assert.Equal(0.046, ApHydroConfig.SignificantDigits(0.0456, 2))
    End Sub

    <Fact>
    Public Sub SdfToXml_ConvertsTheRiverExport_OrReturnsWhyNot()
        Dim dir As String = NewFolder()
        Dim sdfFile As String = IO.Path.Combine(dir, "river.sdf")
        Dim xmlFile As String = IO.Path.Combine(dir, "river.xml")
        ' A minimal SDF file: a header giving FEET as the units, and a stream network with one
        ' endpoint.
        IO.File.WriteAllText(sdfFile,
            "BEGIN HEADER:" & vbLf & "  UNITS: FEET" & vbLf & "END HEADER:" & vbLf &
            "BEGIN STREAM NETWORK:" & vbLf & "  ENDPOINT: 10, 20, 0, 1" & vbLf & "END STREAM NETWORK:" & vbLf)
        Dim ex As String = ""
        ' On success the return value is a sentence that names the XML file.
        Assert.Equal("SDF is successfully converted to XML file " & xmlFile, ArcHydroOp.RunSDFToXML(sdfFile, xmlFile, 0, Nothing, Nothing, ex))
        Dim doc As New Xml.XmlDocument
        doc.Load(xmlFile)
        ' The header's UNITS value becomes the text of a HEADER/UNITS element, padded, hence the
        ' Trim.
        Assert.Equal("FEET", doc.SelectSingleNode("//HEADER/UNITS").InnerText.Trim())
        ' For a missing input, the returned text and the ByRef message are the same string, and
        ' both name the file.
        Dim missing As String = ArcHydroOp.RunSDFToXML(IO.Path.Combine(dir, "none.sdf"), xmlFile, 0, Nothing, Nothing, ex)
        Assert.Equal(ex, missing)
        Assert.Contains("none.sdf", ex)
    End Sub

    <Fact>
    Public Sub ApWebLayer_WritesItsSettingsAsXml_AndReadsThemBack()
        ' ExtraParams holds semicolon-separated key=value pairs; the ExcludedFields value is
        ' itself a comma-separated list.
        Dim layer As New ApWebLayer With {.Name = "Catchment", .TagName = "Catchment", .KeyField = "HYDROID", .LayerIndex = 3,
                                          .ExtraParams = "ExcludedFields=AREA,LEN;Units=ft"}
        Dim doc As New Xml.XmlDocument
        Dim node As Xml.XmlNode = layer.ToXMLNode(doc, Nothing)
        Assert.Equal("ApWebLayer", node.Name)
        Assert.Equal("HYDROID", node.Attributes("KeyField").Value)
        Dim back As New ApWebLayer
        ' LoadXMLNode restores the name, the index and ExtraParams; GetExtraParam and
        ' GetExcludedFields then split their values out of it.
        Assert.True(back.LoadXMLNode(node))
        Assert.Equal("Catchment", back.Name)
        Assert.Equal(3, back.LayerIndex)
        Assert.Equal("ft", back.GetExtraParam("Units"))
        Assert.Equal(New String() {"AREA", "LEN"}, back.GetExcludedFields())
    End Sub
    Private Shared Function Pt(x As Double, y As Double) As IPoint
        Dim p As IPoint = New PointClass
        p.PutCoords(x, y)
        Return p
    End Function

    <Fact>
    Public Sub GeometryHelper_PicksTheLongestPart_AndTellsWhetherTwoPointsShareACell()
        ' Three paths of lengths 3, 10 and 4 along the x axis, each one a separate part of the
        ' same polyline.
        Dim line As IGeometryCollection = New PolylineClass
        For Each len As Double In {3, 10, 4}
            Dim path As IPointCollection = New PathClass
            path.AddPoint(Pt(0, 0))
            path.AddPoint(Pt(len, 0))
            line.AddGeometry(CType(path, IGeometry))
        Next
        Assert.Equal(10.0, CType(GeometryHelper.GetLongestGeometry(line), ICurve).Length)
        ' With 0 and 100 and a cell size of 10, (25,95) and (29.9,91) share a cell, while (35,95)
        ' crosses x = 30 into the next column.
        Assert.True(GeometryHelper.CheckSameCell(0, 100, Pt(25, 95), Pt(29.9, 91), 10))
        Assert.False(GeometryHelper.CheckSameCell(0, 100, Pt(25, 95), Pt(35, 95), 10))
    End Sub
End Class
