Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

' The jobs of 008: the toolbar "Streamstats Setup" with its menu "Prepro Tools", the five commands clicked as the
' host clicks them, and the parameter operators made from their ProgIDs (as the configuration names them) and
' evaluated on a polygon.
Public Class WshpToolsTests

    <Fact>
    Public Sub Toolbar_HoldsDeleteAllAndTheMenu_WhoseItemsAreThePreproCommands()
        Host.Session.Start()
        Dim bar As IToolBarDef = New ApToolBar
        Dim ids As New List(Of String)
        For i As Integer = 0 To bar.ItemCount - 1
            Dim def As New Host.ItemDef
            bar.GetItemInfo(i, def)
            ids.Add(def.ID)
        Next
        Assert.Equal({"ESRI.PRIREFEN.WSHPTools.CmdDeleteAll", "ESRI.PRIREFEN.WSHPTools.MenuPrepro"}, ids)
        Assert.NotNull(Host.Session.Commands.FindItem(ids(0)).AsCommand)

        Dim menu As IMenuDef = New MenuPrepro
        For i As Integer = 0 To menu.ItemCount - 1
            Dim def As New Host.ItemDef
            menu.GetItemInfo(i, def)
            Assert.NotNull(Host.Session.Commands.FindItem(def.ID).AsCommand)
        Next
        Assert.Equal(3, menu.ItemCount)
    End Sub

    ' The Spatial Analyst licence is not available here, so the command stops at its own check.
    <Fact>
    Public Sub ComputeLocalParameters_StopsAtTheSpatialAnalystLicenceCheck()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.WSHPTools.CmdComputeLocalParameters").Click()
            Assert.Equal({"Spatial Analyst is required for this operation."}, w.Seen.Select(Function(d) d.Text))
        End Using
    End Sub

    ' Each preprocessing command asks for its layers on the layer form (closed here, as a cancel), and for nothing else
    ' first (Lines 3D and Regions check the target locations: the work geodatabase beside the document is made).
    <Theory>
    <InlineData("ESRI.PRIREFEN.WshpTools.CmdDeleteAll", "Delete All: GlobalWatershed | GlobalWatershedPoint")>
    <InlineData("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro", "Points 3D Prepro: Point2D | CUPolygon | Point3D")>
    <InlineData("ESRI.PRIREFEN.WshpTools.CmdLines3DPrepro", "Lines 3D Prepro: Line2D | CUPolygon | Line3D | Line3D")>
    <InlineData("ESRI.PRIREFEN.WshpTools.CmdRegionsPrepro", "Regions Prepro: RegionGrid | CUPolygon | HUCRegionTable | HUCRegionTable")>
    Public Sub PreproCommands_AskForTheirLayersOnTheLayerForm(progId As String, layerForm As String)
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem(progId).Click()
            Assert.Equal({layerForm}, w.Seen.Select(Function(d) d.ToString()))
        End Using
    End Sub

    Private Shared ReadOnly OpNames As String() = {"AreaOp", "BasinLengthOp", "CentroidXOp", "CentroidYOp", "CopyFieldOp",
        "DerivedParamOp", "ElevDiff2DLineOp", "GPToolOp", "GetFeatureFieldLineOp", "GetMultiFeatureFieldOp",
        "GetMultiPolyFieldPointOp", "GetPolyFieldPointOp", "LFPathOp", "LFPathPreproOp", "LatLineOp", "LatPointOp",
        "LineLengthLineOp", "LineLengthOp", "LonLineOp", "LonPointOp", "MainFlowPathOp", "PerimeterOp", "Point2DLineOp",
        "Point3DLineOp", "PointExtractOp", "PointPolyExtractOp", "PointXOp", "PointYOp", "RelLineLengthOp",
        "SinuosityLineOp", "Slope2DLineLineOp", "Slope2DLineOp", "Slope3DLineOp"}

    ' The configuration names the operators by ProgID; an unknown one gives Nothing.
    <Fact>
    Public Sub Operators_AreMadeFromTheirProgIDs_AnUnknownOneIsNothing()
        For Each op As String In OpNames
            Dim o As Object = ApConfigBasic.TryToCreateObject("ESRI.PRIREFEN.WSHPTools." & op)
            Assert.True(TypeOf o Is IWSHParamOp, op)
        Next
        Assert.Null(ApConfigBasic.TryToCreateObject("ESRI.PRIREFEN.WSHPTools.NoSuchOp"))
    End Sub

    ' A 3 x 2 rectangle in a coordinate system without units.
    Private Shared Function Rectangle() As IPolygon
        Dim pc As IPointCollection = New PolygonClass
        For Each xy As Double() In {New Double() {0, 0}, New Double() {0, 2}, New Double() {3, 2}, New Double() {3, 0}, New Double() {0, 0}}
            pc.AddPoint(New PointClass With {.X = xy(0), .Y = xy(1)})
        Next
        Return CType(pc, IPolygon)
    End Function

    Private Shared Function Evaluate(op As String, field As ApField, poly As IPolygon, data As dCollection) As Short
        Dim o As IWSHParamOp = CType(ApConfigBasic.TryToCreateObject("ESRI.PRIREFEN.WSHPTools." & op), IWSHParamOp)
        Return o.Evaluate(field, Nothing, Nothing, poly, data)
    End Function

    ' (The operators' values from the configuration: OperatorsTests.)
    <Fact>
    Public Sub Area_InAUnitWithoutCoordinateUnits_IsRefused()
        Dim data As New dCollection
        data.Add("", "MSG")
        Dim km2 As New ApField With {.TagName = "AREAKM2", .AdditionalParams = "UNITS=KM2"}
        Assert.Equal(1S, Evaluate("AreaOp", km2, Rectangle(), data))
        Assert.Contains("XY coordinate unit for the polygon is not set.", data.GetValueString("MSG", ""))
    End Sub

    <Fact>
    Public Sub LineLength_WithoutItsLineLayer_SaysTheLayerIsNotDefined()
        Dim data As New dCollection
        data.Add("", "MSG")
        Evaluate("LineLengthOp", New ApField With {.TagName = "STRLEN"}, Rectangle(), data)
        Assert.Equal(vbNewLine & "Length cannot be computed. Inputs Line Layer not defined in the XML.", data.GetValueString("MSG", ""))
    End Sub

    ' A derived parameter: its equation, with the related parameters put in, evaluated by the script control.
    Private Shared Function Derived(equation As String) As ApField
        Dim idx As New ApFields
        Dim da As ApField = idx.Create("DA", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble)
        da.Value = 12.5
        idx.Add(da, "DA")
        Dim layers As New ApLayers
        Dim rel As ApLayer = layers.Create("RelatedParams", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        rel.Fields.Add(rel.Fields.Create("DA", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble), "DA")
        layers.Add(rel, "RelatedParams")
        Dim field As New ApField With {.TagName = "Q", .AdditionalParams = "EQUATION=" & equation, .ApLayers = layers}
        Dim data As New dCollection
        data.Add("", "MSG") : data.Add(idx, "CAPFIELDS") : data.Add("%", "PARAMDELIMITER") : data.Add("1", "MOID") : data.Add("1", "OID")
        Assert.Equal(0S, Evaluate("DerivedParamOp", field, Nothing, data))
        Return field
    End Function

    <Fact>
    Public Sub DerivedParameter_ABadEquationGivesTheMarkerValue()
        Assert.Equal(-99999.0, CDbl(Derived("0.5*%DA%^").Value))
    End Sub

    ' The watershed's parameters go into the cells of the regression workbook (row and column from the field's
    ' R and C, else the fixed cell of its tag: AREA2MI is row 7, column 2), in the copy saved under the new name.
    ' A new folder with a polygon shapefile Wshed (field AREA2MI) holding the 3 x 2 rectangle, AREA2MI = 12.3456.
    Private Shared Function WatershedFeature(ByRef dir As String) As IFeature
        dir = IO.Path.Combine(IO.Path.GetTempPath(), "wshp008_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim area As IFieldEdit = New FieldClass
        area.Name_2 = "AREA2MI" : area.Type_2 = esriFieldType.esriFieldTypeDouble
        flds.AddField(area)
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Wshed", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        Dim f As IFeature = fc.CreateFeature()
        f.Shape = Rectangle()
        f.Value(fc.FindField("AREA2MI")) = 12.3456
        f.Store()
        Return f
    End Function

    <Fact>
    Public Sub ExportData_WritesTheParametersIntoTheCellsOfTheSavedWorkbook()
        Dim dir As String = Nothing
        Dim f As IFeature = WatershedFeature(dir)
        Dim template As String = IO.Path.Combine(dir, "regression.xls")
        IO.File.WriteAllText(template, "[Regression]" & vbLf)
        Dim saved As String = IO.Path.Combine(dir, "wshed1.xls")
        Dim fields As New ApFields
        fields.Add(fields.Create("AREA2MI", ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeDouble), "AREA2MI")
        Dim msg As String = ""
        ApConfigWSHP.ExportData(f, template, fields, "Regression", saved, msg)
        Assert.Equal("", msg)
        Assert.Equal({"[Regression]", "7" & vbTab & "2" & vbTab & "12.3456"}, IO.File.ReadAllLines(saved))
    End Sub
End Class
