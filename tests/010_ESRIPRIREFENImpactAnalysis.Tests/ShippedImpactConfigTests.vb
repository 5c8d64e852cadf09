Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ImpactAnalysis

' What the shipped ArcHydroTools.xml gives Compute Point Parameters, Impact Delineation and Generate Impact Trace:
' the point parameters, the units' data layers and the trace network's line layer; the folders a user
' fills in are made here (the global data, the units' data, the network's units).
Partial Public Class ImpactAnalysisTests
    Private Const Functions As String = "FrameworkConfig/ArcHydroTools/ProgParams/ApFunctions"
    Private Const GlobalDataPath As String = Functions & "/ApFunction[@TagName='GlobalPointDelineation']/GlobalDataPath"
    Private Const NetDataPath As String = "/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='NHDTrace']/ApLayers[@TagName='HYDRO_NET']/DataPath"

    Private Shared Function Node(path As String) As Xml.XmlNode
        Return Cfg("").OwnerDocument.SelectSingleNode(path)
    End Function

    ' The user's folders: the global data is the layers' own folder (its CUPolygon), the unit CU1's grids and
    ' geodatabase under cu, the network's unit CU1's geodatabase under net (without its line layer).
    Private Shared Sub FillIn(d As String)
        Dim m As IMap = CType(App.Document, IMxDocument).FocusMap
        Before = Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i)).ToList()
        Dim cu As String = IO.Path.Combine(d, "cu", "CU1")
        IO.Directory.CreateDirectory(IO.Path.Combine(cu, "CU1.gdb"))
        For Each g As String() In {New String() {"Fdr", "16 16 16 16 16"}, New String() {"Str", "1 1 1 1 1"}, New String() {"Dem", "10 20 30 40 50"}}
            IO.File.WriteAllText(IO.Path.Combine(cu, g(0) & ".asc"), "ncols 5" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf &
                                 "cellsize 1" & vbLf & "NODATA_value -9999" & vbLf & g(1) & vbLf & g(1) & vbLf)
        Next
        Dim gdb = New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(cu, "CU1.gdb"), 0)
        For Each n As String In {"Catchment", "AdjointCatchment"}
            TestData.Layer(gdb, n, esriGeometryType.esriGeometryPolygon, {"GRIDID"}, New Object() {TestData.Square(0, 0, 2), 1})
        Next
        Dim net As String = IO.Path.Combine(d, "net", "CU1", "CU1.gdb")
        IO.Directory.CreateDirectory(net)
        Node(GlobalDataPath).InnerText = d
        Cfg("/ApFunctionDataset[@TagName='ImpactAnalysis']/ApFunction[@TagName='GlobalPointDelineation']/DataPath").InnerText = IO.Path.Combine(d, "cu") & "/"
        Cfg(NetDataPath).InnerText = IO.Path.Combine(d, "net") & "/"
        ' the map in the layers' coordinate system, as the host gives a map its first layer's
        Dim map As IMap = CType(App.Document, IMxDocument).FocusMap
        map.SpatialReference = CType(CType(map.Layer(map.LayerCount - 1), IFeatureLayer).FeatureClass, IGeoDataset).SpatialReference
    End Sub

    Private Shared Before As List(Of ILayer)

    ' The folders emptied again, the map without the layers the job added.
    Private Shared Sub Unfill()
        Dim m As IMap = CType(App.Document, IMxDocument).FocusMap
        For Each l As ILayer In Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i)).Except(Before).ToList()
            m.DeleteLayer(l)
        Next
        Node(GlobalDataPath).InnerText = ""
        Cfg(NetDataPath).InnerText = ""
        CType(App.Document, IMxDocument).FocusMap.SpatialReference = Nothing
    End Sub

    ' Compute Point Parameters offers the shipped point parameters; with the geoprocessing result unchecked, the
    ' selected point gets its latitude and longitude by 008's operators.
    <Fact>
    Public Sub Shipped_AHComputePointParameter_WritesTheLatitudeAndLongitude()
        Dim mine As Xml.XmlNode = Node(Functions & "/ApFunction[@TagName='PointParams']")
        Dim shipped As New Xml.XmlDocument
        shipped.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ImpactAnalysisTests).Assembly.Location), "Shipped", "ArcHydroTools.xml"))
        Dim theirs As Xml.XmlNode = mine.OwnerDocument.ImportNode(shipped.SelectSingleNode("ArcHydroTools/ProgParams/ApFunctions/ApFunction[@TagName='PointParams']"), True)
        mine.ParentNode.ReplaceChild(theirs, mine)
        Dim offered As New List(Of String)
        Dim values As Double() = Nothing
        Try
            Dim seen = OnShipped(Function(d)
                                     Dim r = Click(New AHComputePointParameter,
                                         Sub(f)
                                             If TypeOf f Is frmParameters Then
                                                 Dim clb = Ctl(Of CheckedListBox)(f, "clbParams")
                                                 offered.AddRange(clb.Items.Cast(Of Object).Select(Function(i) i.ToString()))
                                                 clb.SetItemChecked(offered.IndexOf("PTRESULT"), False)
                                                 PressOK(f)
                                             Else
                                                 Pick("ImpactPoint")(f)
                                             End If
                                         End Sub)
                                     Dim fc = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(d, 0), IFeatureWorkspace).OpenFeatureClass("ImpactPoint")
                                     values = {CDbl(fc.GetFeature(0).Value(fc.FindField("POINTLAT"))), CDbl(fc.GetFeature(0).Value(fc.FindField("POINTLON")))}
                                     Return r
                                 End Function, ImpactPoint)
            Assert.Equal({"PTRESULT", "POINTLAT", "POINTLON"}, offered)
            Assert.Equal("Compute Point Parameters: Compute Point Parameters successfully completed!", seen.Last().ToString())
            Assert.Equal({0.5, 1.5}, values)
        Finally
            theirs.ParentNode.ReplaceChild(mine, theirs)
        End Try
    End Sub

    ' Impact Delineation, the global data filled in: the click's unit (CUPolygon's NAME) is found in the global
    ' workspace, and the shipped data layers of the unit (its Fdr, Str and Dem grids, its Catchment and
    ' AdjointCatchment) are opened and the point identified on them; the delineation then ends at the temporary
    ' folder's lookup, a Windows call not here (before the Spatial Analyst's watershed).
    <Fact>
    Public Sub Shipped_ImpactDelineation_DelineatesFromTheGlobalData_UpToTheTemporaryFolder()
        Dim msg As String = Nothing
        OnShipped(Function(d)
                      FillIn(d)
                      Try
                          Dim tool As New ImpactDelineation
                          Dim r = Click(tool, Pick("CUPolygon"))
                          Dim ht As New Hashtable From {{"XMLCONFIG", "ArcHydroTools.xml"}, {"SearchTolScale", 80.0}, {"SearchTolScaleGeo", 0.05},
                              {"CustomFunctionNode", Datasets & "/ApFunctionDataset[@TagName='ImpactAnalysis']"},
                              {"GLOBALLAYERS", GetType(ImpactDelineation).GetField("m_apLayers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(tool)}}
                          msg = CStr(ApConfigImpact.doGlobalDelineationWork(New PointClass With {.X = 1.5, .Y = 0.5}, CType(App.Document, IMxDocument).FocusMap, True, ht)("RETURNMSG"))
                          Return r
                      Finally
                          Unfill()
                      End Try
                  End Function, CUPolygon)
        Assert.StartsWith("Delineation Error: kernel32", msg)
    End Sub

    ' Generate Impact Trace, the folders filled in: the point's network unit (NetworkPoly's NAME) lacking the
    ' shipped line layer HydroEdge, the command says so; with it, the trace goes on to the line's geometric network,
    ' which the stand-in has not (it ends there), and the command stores the point's trace row.
    <Fact>
    Public Sub Shipped_GenerateImpactTrace_FindsTheNetworksLineLayer()
        Dim netPoly As Object() = {"NetworkPoly", esriGeometryType.esriGeometryPolygon, New String() {"NAME$"}, New Object()() {New Object() {TestData.Square(0, 0, 8), "CU1"}}}
        Dim edge As IPointCollection = New PolylineClass
        edge.AddPoint(New PointClass With {.X = -20, .Y = 0.5}) : edge.AddPoint(New PointClass With {.X = 2.5, .Y = 0.5})
        Dim ids As New List(Of Integer)
        Dim runs As New List(Of String())
        OnShipped(Function(d)
                      Try
                          FillIn(d)
                          runs.Add(Texts(Click(New GenerateImpactTrace, Pick("ImpactPoint", "NetworkPoly", "CUPolygon"))))
                          TestData.Layer(New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(d, "net", "CU1", "CU1.gdb"), 0), "HydroEdge", esriGeometryType.esriGeometryPolyline, {"HYDROID"}, New Object() {edge, 201})
                          Dim r = Click(New GenerateImpactTrace, Pick("ImpactPoint", "NetworkPoly", "CUPolygon"))
                          runs.Add(Texts(r))
                          Dim map As IMap = CType(App.Document, IMxDocument).FocusMap
                          Dim trace = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).OfType(Of IFeatureLayer)().First(Function(l) l.Name = "ImpactTrace").FeatureClass
                          Dim c = trace.Search(Nothing, False)
                          Dim f As IFeature = c.NextFeature()
                          While f IsNot Nothing
                              ids.Add(CInt(f.Value(trace.FindField("IMPACTID")))) : f = c.NextFeature()
                          End While
                          Return r
                      Finally
                          Unfill()
                      End Try
                  End Function, ImpactPoint, CUPolygon, netPoly)
        Assert.StartsWith("Generate Impact Trace: Linear reference layer HydroEdge not found in workspace ", runs(0)(1))
        Assert.EndsWith("CU1.gdb.", runs(0)(1))
        Assert.StartsWith("Generate Impact Trace: System.NullReferenceException", runs(1)(1))
        Assert.Contains("doRaindropTrace", runs(1)(1))
        Assert.Equal("Generate Impact Trace: Generate Impact Trace successfully completed", runs(1).Last())
        Assert.Equal({31}, ids)
    End Sub
End Class
