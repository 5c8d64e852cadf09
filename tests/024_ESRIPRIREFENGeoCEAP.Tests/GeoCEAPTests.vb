Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.GeoCEAP

' The jobs of 024: the function factory with its ten GeoCEAP functions, run as the host's geoprocessor runs them
' (ParameterInfo, the values, Validate, Execute), and the Help command.
Public Class GeoCEAPTests

    Private Shared ReadOnly Tools As String() = {"GenerateReach", "ReachInletOutletArea", "StructureManagement",
        "ReservoirPondChar", "SHRUExpansion", "PctAreaReduction", "MaxAreaReduction", "LookupReduction",
        "ConsolidateRows", "HydricSoilExclusion"}

    ' The factory registers itself, lists the ten functions under the GeoCEAP category and makes each by its name;
    ' a name it does not know gives Nothing.
    <Fact>
    Public Sub Factory_IsRegistered_AndMakesItsTenFunctions()
        Host.Session.Start()
        Assert.Equal(Tools.Select(Function(t) "GeoCEAP Tools: " & t), Host.Geoprocessor.ListFunctions().Where(Function(s) s.StartsWith("GeoCEAP")))
        Dim f As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
        Dim names As IEnumGPName = f.GetFunctionNames()
        Dim n As IGPName = names.Next()
        While n IsNot Nothing
            Assert.Equal("GeoCEAP", n.Category)
            Assert.Equal(n.Name, f.GetFunction(n.Name).Name)
            n = names.Next()
        End While
        Assert.Null(f.GetFunction("NoSuchTool"))
        Assert.Null(f.GetFunctionName("NoSuchTool"))
    End Sub

    ' Without values, each function stops at its own validation: the layers its configuration does not describe
    ' are named, and every required value is asked for.
    <Theory>
    <InlineData("GenerateReach", "in_subwatershed_features", 5)>
    <InlineData("ReachInletOutletArea", "in_reach_features", 3)>
    <InlineData("StructureManagement", "in_reach_features", 3)>
    <InlineData("ReservoirPondChar", "in_subwatershed_features", 7)>
    <InlineData("SHRUExpansion", "in_shru_table", 7)>
    <InlineData("PctAreaReduction", "in_shru_table", 7)>
    <InlineData("MaxAreaReduction", "in_shru_table", 5)>
    <InlineData("LookupReduction", "in_shru_table", 8)>
    <InlineData("ConsolidateRows", "in_shru_table", 4)>
    <InlineData("HydricSoilExclusion", "in_shru_table", 7)>
    Public Sub Function_WithoutValues_StopsAtItsValidation(tool As String, firstInput As String, parameterCount As Integer)
        Host.Session.Start()
        Dim fn As IGPFunction = Host.Geoprocessor.Find(tool)
        Assert.True(fn.IsLicensed())
        Assert.Equal(parameterCount, fn.ParameterInfo.Count)
        Dim lines As New List(Of String)
        Dim msgs As IGPMessages = Host.Geoprocessor.Run(tool, New String() {}, AddressOf lines.Add)
        Assert.Equal(esriGPMessageSeverity.esriGPMessageSeverityError, msgs.MaxSeverity)
        Assert.Contains("Configuration for " & firstInput & " cannot be found in the configuration.: Value is required", String.Join(vbLf, lines))
        Assert.Equal("Failed to execute (" & tool & ").", lines.Last())
    End Sub

    ' Help opens the help file through the Windows help viewer, which is not here: the command says so itself.
    <Fact>
    Public Sub Help_ReportsTheMissingHelpViewer()
        Host.Session.Start()
        Using w As New Host.DialogWatcher
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.GeoCEAP.Help").Click()
            Assert.Equal("Help", w.Seen.Single().Title)
        End Using
    End Sub
End Class
