' Creates parameter operators from their ProgIDs and calls Evaluate with an ApField, optional
' shape arguments and a dCollection keyed by names such as MSG, CAPFIELDS and PROGMGR. The result
' is read from three places: the returned status, the field's Value and the text left in MSG.
' Derived builds the smallest field index and related-layer set that DerivedParamOp needs to
' substitute a %DA% value. The shapefile helper and inline ASCII grids provide the data, and for
' ELEVDIFF the configuration's own layers are resolved in that folder. Points 3D Prepro is clicked
' twice through the host: a first bare run, then a run after its DataPath is redirected, with the
' input combos set by a handler.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' Parameter operators made from their ProgIDs and evaluated as ExtractParams does, and Points 3D Prepro as the host
' clicks it: the values they write (or refuse to write) on plain input.
Public Class ParameterOpsTests

    Private Shared Function Op(name As String) As IWSHParamOp
        ' The ProgID is the namespace prefix plus the class name, for example
        ' ESRI.PRIREFEN.WSHPTools.AreaOp; the cast lets every operator be called through the same
        ' Evaluate.
        Return CType(ApConfigBasic.TryToCreateObject("ESRI.PRIREFEN.WSHPTools." & name), IWSHParamOp)
    End Function

    ' A derived parameter Q of the equation, with the related parameter DA (of the given value) put in.
    Private Shared Function Derived(equation As String, da As Double) As String
        Dim idx As New ApFields
        Dim fda As ApField = idx.Create("DA", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble)
        ' CStr follows the current culture, so -2 is stored as "-2" and, under de-DE, 12.5 as
        ' "12,5".
        fda.Value = CStr(da)
        idx.Add(fda, "DA")
        Dim layers As New ApLayers
        ' The related parameter names are declared as the fields of a layer tagged RelatedParams,
        ' while the value itself sits in the CAPFIELDS index built above.
        Dim rel As ApLayer = layers.Create("RelatedParams", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        rel.Fields.Add(rel.Fields.Create("DA", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble), "DA")
        layers.Add(rel, "RelatedParams")
        ' EQUATION is the only setting; the "%" given as PARAMDELIMITER matches the marks around
        ' DA in equations such as %DA%^2.
        Dim field As New ApField With {.TagName = "Q", .AdditionalParams = "EQUATION=" & equation, .ApLayers = layers}
        Dim data As New dCollection
        data.Add("", "MSG") : data.Add(idx, "CAPFIELDS") : data.Add("%", "PARAMDELIMITER") : data.Add("1", "MOID") : data.Add("1", "OID")
        ' The returned status is ignored here; the tests judge only the value written on the
        ' field.
        Op("DerivedParamOp").Evaluate(field, Nothing, Nothing, Nothing, data)
        Return field.Value
    End Function

    ' A negative value squared is positive: the value goes in as one term, not as "-2^2" (-4).
    <Fact>
    Public Sub DerivedParameter_ANegativeValueRaisedToAPower_KeepsItsSign()
        ' If -2 were pasted in as text, "-2^2" would evaluate as -(2^2) = -4; the expected 4
        ' requires the value to be squared as a single term.
        Assert.Equal(4.0, CDbl(Derived("%DA%^2", -2)))
    End Sub

    ' With a comma as decimal separator, the commas between a function's arguments stay commas.
    <Fact>
    Public Sub DerivedParameter_InACommaCulture_KeepsTheArgumentsOfAFunction()
        ' The thread culture is saved and restored in Finally, so a failed assert does not leave
        ' de-DE on the thread for later tests.
        Dim before As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' 12.5 / 3 = 4.1666..., which rounds to 4.17 at 2 places; the DA text is "12,5" here,
            ' so that comma is a decimal comma while the one before 2 must still separate ROUND's
            ' arguments.
            Assert.Equal(4.17, CDbl(Derived("ROUND(%DA%/3,2)", 12.5)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    ' A polygon in a geographic coordinate system (degrees) has no metres for a square-kilometre area: refused, no value.
    <Fact>
    Public Sub Area_InSquareKilometresOfAGeographicPolygon_IsRefused()
        Dim pc As IPointCollection = New PolygonClass
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 2}, New Double() {3, 2}, New Double() {3, 0}, New Double() {0, 0}}
            pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Dim poly As IPolygon = CType(pc, IPolygon)
        ' The 3 x 2 rectangle (area 6) gets a geographic system, so its units are degrees.
        poly.SpatialReference = New SpatialReferenceEnvironmentClass().CreateGeographicCoordinateSystem(esriSRGeoType.esriSRGeo_NAD1983)
        Dim data As New dCollection
        data.Add("", "MSG")
        ' With no layers and only UNITS=KM2, AreaOp works from the polygon passed as its fourth
        ' argument.
        Dim km2 As New ApField With {.TagName = "AREAKM2", .AdditionalParams = "UNITS=KM2"}
        ' Status 1 is the refusal: Value stays Nothing and the reason goes into MSG.
        Assert.Equal(1S, Op("AreaOp").Evaluate(km2, Nothing, Nothing, poly, data))
        Assert.Null(km2.Value)
        Assert.Equal("XY coordinate unit for the polygon is not set.", data.GetValueString("MSG", ""))
    End Sub

    ' A shapefile in dir (with Z when hasZ) with double or text fields and, when a shape is given, one feature with the values.
    Private Shared Function Add(dir As String, name As String, type As esriGeometryType, hasZ As Boolean, shape As IGeometry, ParamArray values As Object()) As IFeature
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        ' No spatial reference is set on the geometry definition, so these classes carry none.
        gd.GeometryType_2 = type : gd.HasZ_2 = hasZ
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        For i As Integer = 0 To values.Length - 1 Step 2
            ' The value's type picks the field type: a String such as "" makes a text field and
            ' anything else a double, which is how NAME becomes text in CUPolygon.
            flds.AddField(New FieldClass With {.Name_2 = CStr(values(i)), .Type_2 = If(TypeOf values(i + 1) Is String, esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeDouble)})
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        ' Without a shape only the empty class is made, and the caller adds its own features.
        If shape Is Nothing Then Return Nothing
        Dim feat As IFeature = fc.CreateFeature()
        feat.Shape = shape
        For i As Integer = 0 To values.Length - 1 Step 2
            feat.Value(fc.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feat.Store()
        ' The stored feature is read back by OID, so the caller gets the row as saved.
        Return fc.GetFeature(feat.OID)
    End Function

    ' The configuration's ELEVDIFF (stream Stream, grid Dem) asked in feet, on a grid without a coordinate system: the
    ' feet cannot be had, so it is refused with the reason, and no value in the grid's own units is written as feet.
    <Fact>
    Public Sub ElevDiff_InAUnitTheGridCannotGive_IsRefused()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "elevdiff008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim rect As IPointCollection = New PolygonClass
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 2}, New Double() {3, 2}, New Double() {3, 0}, New Double() {0, 0}}
            rect.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Dim line As IPointCollection = New PolylineClass
        line.AddPoint(New PointClass With {.X = 2.5, .Y = 0.5}) : line.AddPoint(New PointClass With {.X = 0.5, .Y = 0.5})
        Dim wshed As IFeature = Add(dir, "Wshed", esriGeometryType.esriGeometryPolygon, False, CType(rect, IGeometry), "HYDROID", 1.0)
        ' The stream runs from (2.5, 0.5) to (0.5, 0.5); on the bottom grid row these cells hold
        ' 60 and 40, a difference of 20 in the grid's own units, which must not be written as
        ' feet.
        Add(dir, "Stream", esriGeometryType.esriGeometryPolyline, False, CType(line, IGeometry), "DRAINID", 1.0)
        ' No projection file is written next to Dem.asc, so the grid has no coordinate system from
        ' which feet could be had.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Dem.asc"), "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "10 20 30" & vbLf & "40 50 60" & vbLf)

        ' initConfig comes first because pApProgMgr, read next, is filled from the loaded
        ' configuration.
        ApConfig.initConfig("ArcHydroTools.xml")
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim fields As ApFields = mgr.GetApFields(mgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "WshParams", "ApFields[@TagName='ApFields']"))
        Dim field As ApField = fields.GetApFieldByTagName("ELEVDIFF")
        For Each l As ApLayer In field.ApLayers.Values
            ' Each layer of the parameter is looked up by name in the data folder without a map.
            ApConfig.FindpLayer4ApLayerWithoutMap(l, "", dir)
        Next
        ' The extra setting is appended after a ";" to the configuration's own settings.
        field.AdditionalParams &= ";UNITS=FT"
        Dim data As New dCollection
        data.Add("", "MSG") : data.Add(mgr, "PROGMGR") : data.Add(wshed, "LOCALFEATURE") : data.Add(wshed, "MFEATURE")
        Assert.Equal(1S, Op("ElevDiff2DLineOp").Evaluate(field, Nothing, Nothing, Nothing, data))
        Assert.Null(field.Value)
        ' MSG was empty, so the reason starts with the line break the operator puts before it.
        Assert.Equal(vbCrLf & "XY coordinate unit is not set ", data.GetValueString("MSG", ""))
    End Sub

    ' Points 3D Prepro with the first point in a cataloging unit whose NAME is empty (null) and the second in CU1: the
    ' first is reported and skipped, the second still gets its 3D point.
    <Fact>
    Public Sub Points3DPrepro_AUnitWithoutName_IsReportedAndTheNextPointStillWritten()
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "p3dnull008_" & Guid.NewGuid().ToString("N"))
        ' The DEM sits in a subfolder named after the unit CU1, under the cu folder that DataPath
        ' is later pointed at.
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "cu", "CU1"))
        ' In this 2 x 2 grid the top row (y 1 to 2) holds 10 and 20, so the point (1.5, 1.5) falls
        ' on 20.
        IO.File.WriteAllText(IO.Path.Combine(dir, "cu", "CU1", "DEM.asc"), "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & "10 20" & vbLf & "30 40" & vbLf)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        ' The three classes are created empty; their features are added below, and Point3D is made
        ' with Z so that the command can write into it.
        Add(dir, "Point2D", esriGeometryType.esriGeometryPoint, False, Nothing, "HYDROID", 0.0)
        Add(dir, "CUPolygon", esriGeometryType.esriGeometryPolygon, False, Nothing, "NAME", "")
        Add(dir, "Point3D", esriGeometryType.esriGeometryPoint, True, Nothing, "POINT2DID", 0.0)
        Dim pts As IFeatureClass = ws.OpenFeatureClass("Point2D")
        ' Point 301 at (3.5, 1.5) lies in the unit spanning x 2 to 4, and point 302 at (1.5, 1.5)
        ' lies in CU1.
        For Each xyId As Double() In {New Double() {3.5, 1.5, 301}, New Double() {1.5, 1.5, 302}}
            Dim f As IFeature = pts.CreateFeature()
            f.Shape = New PointClass With {.X = xyId(0), .Y = xyId(1)}
            f.Value(pts.FindField("HYDROID")) = xyId(2)
            f.Store()
        Next
        Dim cus As IFeatureClass = ws.OpenFeatureClass("CUPolygon")
        ' The unit spanning x 2 to 4 is created first and gets no NAME, so it is stored as feature
        ' 0 with a null name, as the expected message says.
        For Each x0 As Double In {2.0, 0.0}
            Dim pc As IPointCollection = New PolygonClass
            For Each xy As Double() In {New Double() {x0, 0}, New Double() {x0, 2}, New Double() {x0 + 2, 2}, New Double() {x0 + 2, 0}, New Double() {x0, 0}}
                pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
            Next
            Dim f As IFeature = cus.CreateFeature()
            f.Shape = CType(pc, IGeometry)
            If x0 = 0.0 Then f.Value(cus.FindField("NAME")) = "CU1"
            f.Store()
        Next
        For Each name As String In {"Point2D", "CUPolygon", "Point3D"}
            Host.LayerLoader.Add(Host.Session.Application, IO.Path.Combine(dir, name & ".shp"))
        Next
        Using w As New Host.DialogWatcher
            ' This first click has no handler, and the configuration node is read only after it.
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro").Click()
        End Using
        Dim mgr As ApProgworkMgr = ApConfigWork.pApProgMgr
        Dim fns As Xml.XmlNode = mgr.XMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & mgr.ConfigNodeName & "/ProgParams/ApFunctions")
        ' DataPath ends in a backslash and points at dir\cu\, where the CU1 subfolder holds the
        ' DEM.
        fns.SelectSingleNode("ApFunction[@TagName='GlobalPointDelineation']/DataPath").InnerText = IO.Path.Combine(dir, "cu") & "\"

        Dim seen As IList(Of Host.DialogWatcher.Dialog)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim form As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal)
                                         If Not TypeOf form Is frmInputs Then Return
                                         For Each c As ComboBox In CType(form, frmInputs).CboInputs
                                             ' A combo whose Tag names a loaded layer gets that
                                             ' layer selected, so each input is bound to the
                                             ' shapefile of the same name before OK is pressed.
                                             If c.Tag IsNot Nothing AndAlso c.Items.Contains(c.Tag.Name) Then c.SelectedItem = c.Tag.Name
                                         Next
                                         CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro").Click()
            ' Seen is copied before the watcher is disposed at the end of Using.
            seen = w.Seen
        End Using

        Assert.Contains(seen, Function(d) d.Text.StartsWith("Null value found for NAME in CUPolygon for feature 0."))
        Dim point3D As IFeatureClass = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).OpenFeatureClass("Point3D")
        Dim cursor As IFeatureCursor = point3D.Search(Nothing, False)
        Dim p As IFeature = cursor.NextFeature()
        ' The first row written belongs to point 302, with Z 20 taken from the grid cell computed
        ' above.
        Assert.Equal(302, CInt(p.Value(point3D.FindField("POINT2DID"))))
        Assert.Equal(20.0, CType(p.Shape, IPoint).Z)
        ' No second row exists, so point 301 in the unnamed unit was skipped rather than written.
        Assert.Null(cursor.NextFeature())
    End Sub

End Class
