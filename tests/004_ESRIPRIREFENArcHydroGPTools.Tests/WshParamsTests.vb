Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase

' Accumulate Local Parameters offers the watershed parameters of the configuration (ArcHydroTools.xml, WshParams) whose
' ACCUMULATE names how they add up downstream, run as the host's geoprocessor runs it.
Public Class WshParamsTests

    ' AREA accumulates by SUM along NEXTDOWNID into the prefix and its name (ACC_AREA); the first feature (object ID 0)
    ' is one the function leaves aside, as it takes only positive object IDs.
    <Fact>
    Public Sub AccumulateLocalParameters_SumsTheConfiguredParameterDownstream()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cfg004_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        TestData.Layer(ws, "Cat", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, {"HYDROID", "NEXTDOWNID", "AREA"},
                       {Square(5, 5, 1), 9, 0, 1}, {Square(0, 0, 1), 1, 2, 5}, {Square(1, 0, 1), 2, 0, 7})
        Host.Session.Start()
        Dim lines As New List(Of String)
        Dim cat As String = dir.Replace("/", "\") & "\Cat.shp"
        Host.Geoprocessor.Run("AccumulateLocalParameters", New List(Of String) From {cat, "NEXTDOWNID", cat, "AREA", "#", "ACC_"}, AddressOf lines.Add)
        Assert.Equal("Succeeded (AccumulateLocalParameters).", lines.Last())
        Dim t As ITable = ws.OpenTable("Cat")
        Dim c As ICursor = t.Search(Nothing, False)
        Dim acc As New List(Of Double)
        Dim r As IRow = c.NextRow()
        While r IsNot Nothing
            acc.Add(If(IsDBNull(r.Value(t.FindField("ACC_AREA"))), 0, CDbl(r.Value(t.FindField("ACC_AREA")))))
            r = c.NextRow()
        End While
        Assert.Equal({0.0, 5.0, 12.0}, acc)
    End Sub

    ' Compute Subwatershed Parameters prefixes each parameter it computes once: DERIVED is computed from AREA, so
    ' choosing both with the prefix P_ gives the fields P_AREA and P_DERIVED.
    <Fact>
    Public Sub ComputeSubwatershedParameters_PrefixesAParameterAlsoRelatedToAnotherOnce()
        Host.Session.Start()
        Dim fn As ESRI.PRIREFEN.ArcHydroGPTools.AHComputeSubwatershedParameters = CType(New ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory().GetFunction("ComputeSubwatershedParameters"), ESRI.PRIREFEN.ArcHydroGPTools.AHComputeSubwatershedParameters)
        Assert.True(fn.ParameterInfo IsNot Nothing)
        Dim names As List(Of String) = fn.GetParamsToCompute("AREA;DERIVED", "P_").Values.Cast(Of ESRI.PRIREFEN.ApFramework.ApField)().Select(Function(f) f.Name).ToList()
        Assert.Equal({"P_AREA", "P_DERIVED"}, names.OrderBy(Function(n) n))
    End Sub
End Class
