' 024's table tools on small dBASE tables, run as the host's geoprocessor runs them.
' Runs after the other tests of the part, alone: each run of a tool starts the session anew, which empties the map.
<CollectionDefinition("TableTools", DisableParallelization:=True)>
Public Class TableToolsCollection
End Class

<Collection("TableTools")>
Public Class TableToolsTests

    ' A SHRU table the map does not hold (picked from its folder) is still copied by each tool that copies it.
    <Theory>
    <InlineData("PctAreaReduction", "{0}\SHRU.dbf", "PCT", "{0}\SHRURedu.dbf", "MINPCT", "REDU", "{0}\Out.dbf")>
    <InlineData("MaxAreaReduction", "{0}\SHRU.dbf", "PCT", "REDU", "{0}\Out.dbf")>
    <InlineData("LookupReduction", "{0}\SHRU.dbf", "REDU", "PCT", "{0}\SHRURedu.dbf", "TOVAL", "{0}\Out.dbf")>
    <InlineData("ConsolidateRows", "{0}\SHRU.dbf", "PCT", "REDU", "{0}\Out.dbf")>
    Public Sub ReductionTools_CopyAShruTableThatIsNotInTheMap(tool As String, ParamArray values As String())
        Dim dir As String = Nothing
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = ShapefileWorkspace(dir)
        Layer(ws, "SHRU", Nothing, {"PCT", "REDU$"}, {50, "A"}, {20, "B"})
        Layer(ws, "SHRURedu", Nothing, {"REDU$", "MINPCT", "TOVAL$"}, {"B", 25, "A"})
        Assert.Equal("Succeeded (" & tool & ").", Run(tool, dir, {"SHRURedu"}, values).Last())
    End Sub

    ' Consolidation by two fields: one row per group holds the group's sum, also where two rows tie for the largest
    ' share and where a value holds a ';'. Maximum reduction: a row without a share takes no part of the spread.
    <Fact>
    Public Sub ConsolidateAndMaxReduction_KeepEachGroupsSum()
        Dim dir As String = Nothing
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = ShapefileWorkspace(dir)
        Layer(ws, "SHRU", Nothing, {"PCT", "REDU$", "SOILCODE$"}, {30, "A", "S1"}, {30, "A", "S1"}, {20, "B", "S1"}, {10, "C;x", "S3"}, {5, "C;x", "S3"})
        Layer(ws, "SHRUN", Nothing, {"PCT", "REDU$"}, {50, "A"}, {30, "A"}, {DBNull.Value, "A"}, {20, "B"})
        Assert.Equal("Succeeded (ConsolidateRows).", Run("ConsolidateRows", dir, {"SHRU"}, "{0}\SHRU.dbf", "PCT", "REDU;SOILCODE", "{0}\Cons.dbf").Last())
        Assert.Equal("A S1 60|B S1 20|C;x S3 15", Rows(dir, "Cons", "REDU SOILCODE PCT"))
        Assert.Equal("Succeeded (MaxAreaReduction).", Run("MaxAreaReduction", dir, {"SHRUN"}, "{0}\SHRUN.dbf", "PCT", "REDU", "{0}\Max.dbf").Last())
        Assert.Equal("A 80|A |B 20", Rows(dir, "Max", "REDU PCT"))
    End Sub

    ' Lookup reduction, consolidating: the share of the source category goes to the first row of the target category
    ' on top of that row's own share (A 50 onto B 20); the other target row keeps its own. A source category whose
    ' target has no row (D to C) keeps its rows.
    <Fact>
    Public Sub LookupReduction_AddsTheSourceShareToATargetRow()
        Dim dir As String = Nothing
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = ShapefileWorkspace(dir)
        Layer(ws, "SHRU", Nothing, {"PCT", "REDU$"}, {50, "A"}, {20, "B"}, {30, "B"}, {10, "D"})
        Layer(ws, "LU", Nothing, {"REDU$", "TOVAL$"}, {"A", "B"}, {"D", "C"})
        Assert.Equal("Succeeded (LookupReduction).", Run("LookupReduction", dir, {"SHRU", "LU"}, "{0}\SHRU.dbf", "REDU", "PCT", "{0}\LU.dbf", "TOVAL", "{0}\Look.dbf").Last())
        Assert.Equal("B 70|B 30|D 10", Rows(dir, "Look", "REDU PCT"))
    End Sub

    ' Hydric soil exclusion by region: a row is kept where it holds the largest hydric share of its own region.
    <Fact>
    Public Sub HydricSoilExclusion_TakesTheMaximumOfEachRegion()
        Dim dir As String = Nothing
        Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = ShapefileWorkspace(dir)
        Layer(ws, "SHRU", Nothing, {"PCT", "SOILCODE$", "REGION$"}, {50, "S1", "R1"}, {30, "S3", "R1"}, {30, "S1", "R2"})
        Layer(ws, "SoilComponent", Nothing, {"SOILCODE$", "HYDRIC", "REGION$"}, {"S1", 1, "R1"}, {"S3", 1, "R1"}, {"S1", 1, "R2"})
        Assert.Equal("Succeeded (HydricSoilExclusion).", Run("HydricSoilExclusion", dir, {"SHRU", "SoilComponent"}, "{0}\SHRU.dbf", "SOILCODE", "PCT", "{0}\SoilComponent.dbf", "HYDRIC", "{0}\Hydric.dbf", "REGION").Last())
        Assert.Equal("S1 R1 50|S1 R2 30", Rows(dir, "Hydric", "SOILCODE REGION PCT"))
    End Sub

    ' Runs the function with its values ("{0}" stands for the folder, written with backslashes as the host writes
    ' paths) and the folder's tables named in inMap in the focus map; gives the lines the geoprocessor prints.
    Private Shared Function Run(tool As String, dir As String, inMap As String(), ParamArray values As String()) As List(Of String)
        Host.Session.Start()
        For Each name As String In inMap
            CType(Host.Session.Document.FocusMap, ESRI.ArcGIS.Carto.IStandaloneTableCollection).AddStandaloneTable(
                New ESRI.ArcGIS.Carto.StandaloneTable With {.Table = Open(dir).OpenTable(name)})
        Next
        Dim lines As New List(Of String)
        Host.Geoprocessor.Run(tool, values.Select(Function(v) String.Format(v, dir.Replace("/", "\"))).ToArray(), AddressOf lines.Add)
        Return lines
    End Function

    Private Shared Function Open(dir As String) As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Return CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
    End Function

    ' The values of the fields of each row of the folder's table, space-separated, rows joined by '|'.
    Private Shared Function Rows(dir As String, table As String, fields As String) As String
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = Open(dir).OpenTable(table)
        Dim found As New List(Of String)
        Dim c As ESRI.ArcGIS.Geodatabase.ICursor = t.Search(Nothing, False)
        Dim r As ESRI.ArcGIS.Geodatabase.IRow = c.NextRow()
        While r IsNot Nothing
            found.Add(String.Join(" ", fields.Split(" "c).Select(Function(f) Convert.ToString(r.Value(t.FindField(f))))))
            r = c.NextRow()
        End While
        Return String.Join("|", found)
    End Function
End Class
