' Runs Node/Link Schema Generation twice and reads the log it writes to the temp folder. It checks
' that the second run replaces the log rather than appending to it. SchemaLayers builds fresh
' shapefile layers for each run, so the two runs share only the log file, which the test deletes
' at the end.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

' A log that an operation writes under a fixed name holds only the lines of its last run.
Public Class OperationLogTests
    ' ApHydroTests starts the application and loads the configuration that the operations' utilities need.
    Private Shared ReadOnly Started As New ApHydroTests

    ' The schema layers of Node/Link Schema Generation, each junction naming a NextDownID that no junction has.
    Private Shared Function SchemaLayers(junctions As Integer) As ApLayers
        Dim ws As IFeatureWorkspace = TestData.ShapefileWorkspace()
        Dim rows As New List(Of Object())
        For i As Integer = 0 To junctions - 1
            ' With three junctions the points sit at x 0, 10 and 20 and have HydroIDs 1, 2 and 3,
            ' so NextDownID 99 never matches any of them.
            rows.Add(New Object() {New PointClass With {.X = 10 * i, .Y = 0}, i + 1, 99, 1})
        Next
        TestData.Layer(ws, "SchemaJunction", esriGeometryType.esriGeometryPoint, {"HYDROID", "NEXTDOWNID", "SCHEMAROLE"}, rows.ToArray())
        TestData.Layer(ws, "SchemaNode", esriGeometryType.esriGeometryPoint, {"FEATUREID", "SRCTYPE", "HYDROID"})
        TestData.Layer(ws, "SchemaLink", esriGeometryType.esriGeometryPolyline, {"LINKTYPE", "FROMNODEID", "TONODEID"})
        Dim layers As New ApLayers
        For Each tagAndFields As String() In {New String() {"SchemaJunction", "HYDROID", "NEXTDOWNID", "SCHEMAROLE"},
                                              New String() {"SchemaNode", "FEATUREID", "SRCTYPE", "HYDROID"},
                                              New String() {"SchemaLink", "LINKTYPE", "FROMNODEID", "TONODEID"}}
            ' The layer tag is the feature class name, and each field tag is also the field's
            ' name.
            Dim lyr As ApLayer = layers.Create(tagAndFields(0))
            lyr.pLayer = New FeatureLayerClass With {.FeatureClass = ws.OpenFeatureClass(tagAndFields(0))}
            For Each t As String In tagAndFields.Skip(1)
                lyr.Fields.Add(lyr.Fields.Create(t))
            Next
            layers.Add(lyr, tagAndFields(0))
        Next
        Return layers
    End Function

    <Fact>
    Public Sub NodeLinkSchema_RunAgainWithFewerSkips_LogHoldsOnlyTheNewRun()
        Dim log As String = IO.Path.Combine(IO.Path.GetTempPath(), "SchemaGeneration.log")
        Try
            Dim ex As String = ""
            ArcHydroOp.GenerateNodeLinkSchema(SchemaLayers(3), 0, Nothing, Nothing, ex)
            ' The first run, with three junctions, leaves three lines.
            Assert.Equal(3, IO.File.ReadAllLines(log).Length)
            ex = ""
            ' One junction this time: if the log were appended to, it would hold four lines
            ' instead of one.
            ArcHydroOp.GenerateNodeLinkSchema(SchemaLayers(1), 0, Nothing, Nothing, ex)
            Assert.Contains("Some features were not processed", ex)
            Assert.Equal({"No matching junction in SchemaJunction for OID = 0"}, IO.File.ReadAllLines(log))
        Finally
            ' Deleting the log keeps an earlier run's lines from reaching the next test.
            IO.File.Delete(log)
        End Try
    End Sub
End Class
