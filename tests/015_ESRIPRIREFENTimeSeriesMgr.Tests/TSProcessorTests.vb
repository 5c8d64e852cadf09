Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.TimeSeriesMgr

' The time series processor: the display's step tables, the scaled curves and the value transfer.
Partial Public Class TimeSeriesMgrTests

    ' The rows of a dBASE table in dir, each "name=value ..." over the given fields, in table order.
    Private Shared Function Rows46(dir As String, table As String, ParamArray fields As String()) As List(Of String)
        Dim t As ITable = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace).OpenTable(table)
        Dim rows As New List(Of String)
        Dim cur As ICursor = t.Search(Nothing, False)
        Dim r As IRow = cur.NextRow()
        While r IsNot Nothing
            rows.Add(String.Join(" ", fields.Select(Function(f) f & "=" & CStr(r.Value(t.FindField(f))))))
            r = cur.NextRow()
        End While
        Return rows
    End Function

    ' Area 6 has only the first of area 5's two steps: its row of the display's step table gets its own first value
    ' and the filler (0) for the second, not area 5's second value.
    <Fact>
    Public Sub TSDisplay_StepTableRowOfAnAreaWithFewerStepsHoldsOnlyItsOwnValues()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartApp(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        TestData.Layer(ws, "Subbasins", esriGeometryType.esriGeometryPolygon, {"HYDROID", "DISPFIELD"}, {TestData.Square(0, 0, 10), 5, 0.0}, {TestData.Square(10, 0, 10), 6, 0.0})
        CType(app.Document, IMxDocument).FocusMap.AddLayer(New FeatureLayerClass With {.Name = "Subbasins", .FeatureClass = ws.OpenFeatureClass("Subbasins")})
        AddTable(app, dir, "TIMESERIES", {"FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate, "TSVALUE", esriFieldType.esriFieldTypeDouble},
                 New Object() {5, 2, #1/1/2020#, 0.25}, New Object() {5, 2, #1/2/2020#, 0.5}, New Object() {6, 2, #1/1/2020#, 0.75})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString}, New Object() {2, "Rain"})

        ' The configuration has the display's function (where the steps' value range is kept), as the user's would.
        Click(New CmdTSDisplay, app,
            Sub(f)
                ApConfigWork.pApProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//ArcHydroTools/ProgParams/ApFunctions").InnerXml &= "<ApFunction TagName=""TimeSeriesDisplay"" />"
                ChooseSameNamedLayers(f, "Target Layer", "Subbasins", "TSTABLE", "TIMESERIES")
            End Sub)
        Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "frmTimeSteps").Close()

        Assert.Equal({"FEATUREID=5 TSFLD1=0.25 TSFLD2=0.5", "FEATUREID=6 TSFLD1=0.75 TSFLD2=0"}, Rows46(dir, "TSSubbasins2TB1", "FEATUREID", "TSFLD1", "TSFLD2"))
    End Sub

    ' Area 6 has no design value: it gets no scaled curve, not one scaled by area 5's value.
    <Fact>
    Public Sub SCurve_AreaWithoutADesignValueGetsNoCurve()
        Dim dir As String = NewFolder()
        Dim app As IApplication = StartSession(dir)
        AddPolygons(app, dir, "HydroResponseUnit", {"HYDROID", "DESIGNRAIN", "REGION"}, {TestData.Square(0, 0, 10), 5, 2.0, 1}, {TestData.Square(10, 0, 10), 6, DBNull.Value, 1})
        AddTable(app, dir, "TSTABLE", TSFields, New Object() {1, 2, #1/1/2020#, 0.25}, New Object() {1, 2, #1/2/2020#, 0.5})
        AddTable(app, dir, "VariableDefinition", {"HYDROID", esriFieldType.esriFieldTypeInteger, "VARNAME", esriFieldType.esriFieldTypeString},
                 New Object() {2, "Design rain"}, New Object() {4, "Scaled rain"})
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "ts.gdb"))
        Dim target As ITable = AddTable(app, IO.Path.Combine(dir, "ts.gdb"), "TSTARGET", TSFields)
        CType(CType(app.Document, IMxDocument).FocusMap, ITableCollection).RemoveTable(target)

        ClickItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurve", "cboTSTypeS", "2 [Design rain]", "cboTSTypeT", "4 [Scaled rain]",
                  "cboDesignFields", "DESIGNRAIN", "cboRegionID", "REGION")

        Assert.Equal({"5 4 01/01 0.5", "5 4 01/02 1"}, TargetRows(dir))
    End Sub

    ' The value transfer of the processor (type 2 from TSTABLE into TSTARGET through the pieces of TSINT).
    Private Shared Function Transfer46(dir As String, append As String) As Integer
        Dim p As New TSProcessor With {.ProgworkMgr = ApConfigWork.pApProgMgr}
        Using New Host.DialogWatcher
            Return p.DoTSIDValueTransfer(dir, "TSFROM", "TSTO", "TSINT", "TSTABLE", "TSTARGET", "HYDROID", "HYDROID", "2", "1", "", append)
        End Using
    End Function

    ' Areas whose key comes after more fields than the pieces have: each area gets its weighted values.
    <Fact>
    Public Sub ValueTransfer_AreasWithMoreFieldsThanThePiecesGetTheirValues()
        Dim dir As String = NewFolder()
        StartApp(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        TestData.Layer(ws, "TSTO", esriGeometryType.esriGeometryPolygon, {"NAME$", "AREA", "SLOPE", "LENGTH", "HYDROID"}, {TestData.Square(0, 0, 20), "North", 400.0, 0.1, 20.0, 9})
        TestData.Layer(ws, "TSINT", esriGeometryType.esriGeometryPolygon, {"KEYFROM", "KEYTO", "PCTFROM", "PCTTO"}, {TestData.Square(0, 0, 10), 7, 9, 1, 0.25}, {TestData.Square(10, 0, 10), 8, 9, 1, 0.25})
        TestData.Layer(ws, "TSTABLE", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE"}, {7, 2, "01/01/2020", 10.0}, {8, 2, "01/01/2020", 20.0})
        TestData.Layer(ws, "TSTARGET", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE"})

        Assert.Equal(0, Transfer46(dir, "1"))
        Assert.Equal({"FEATUREID=9 VARID=2 TSTIME=01/01/2020 TSVALUE=15"}, Rows46(dir, "TSTARGET", "FEATUREID", "VARID", "TSTIME", "TSVALUE"))
    End Sub

    ' Pieces without their share field: nothing is transferred, and the target's rows stay, also when clearing.
    <Fact>
    Public Sub ValueTransfer_WithPiecesLackingAField_LeavesTheTargetAsItWas()
        Dim dir As String = NewFolder()
        StartApp(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        TestData.Layer(ws, "TSTO", esriGeometryType.esriGeometryPolygon, {"HYDROID"}, {TestData.Square(0, 0, 20), 9})
        TestData.Layer(ws, "TSINT", esriGeometryType.esriGeometryPolygon, {"KEYFROM", "KEYTO", "PCTFROM"}, {TestData.Square(0, 0, 10), 7, 9, 1})
        TestData.Layer(ws, "TSTABLE", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE"}, {7, 2, "01/01/2020", 10.0})
        TestData.Layer(ws, "TSTARGET", Nothing, {"FEATUREID", "VARID", "TSTIME$", "TSVALUE"}, {3, 2, "01/01/2020", 4.0})

        Transfer46(dir, "0")

        Assert.Equal({"FEATUREID=3 VARID=2 TSTIME=01/01/2020 TSVALUE=4"}, Rows46(dir, "TSTARGET", "FEATUREID", "VARID", "TSTIME", "TSVALUE"))
    End Sub

End Class
