Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WebServices

' The jobs of 012: the two delineation tools as the host runs them (registration, OnCreate, OnClick, a click in the
' map), asking the local stand-in of the two web services; ArcHydroTools.xml's EPAWSDelineation setting points them
' at it. One class: the framework, the application and the loaded config are shared.
Partial Public Class WebServicesTests
    Private Shared ReadOnly Port As Integer = FreePort()
    Private Shared ReadOnly Service As New DelineationService.Server("http://127.0.0.1:" & Port & "/")
    Private Shared PointClass, ShedClass As IFeatureClass
    Private Shared ReadOnly App As AppRef = StartHost()

    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function NewClass(ws As IFeatureWorkspace, name As String, geomType As esriGeometryType, ParamArray fields As String()) As IFeatureClass
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = geomType
        gd.SpatialReference_2 = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        For Each f As String In fields
            Dim fe As IFieldEdit = New FieldClass
            fe.Name_2 = f
            fe.Type_2 = If(f.EndsWith("ID"), esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeString)
            flds.AddField(fe)
        Next
        Return ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    ' As the host: the config beside the framework (its vector location the test's folder), the framework's manager
    ' and the editor started with the application, the map (NAD83 degrees) holding the two layers the tools ask for
    ' (kept in the folder's dataset named after the map), the tools registered.
    Private Shared Function StartHost() As AppRef
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ws012_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim url As String = "http://127.0.0.1:" & Port & "/services/"
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ESRI.PRIREFEN.ApHydro.ApConfig).Assembly.Location), "ArcHydroTools.xml"),
            "<ArcHydroTools TagName='ArcHydroTools'><ProgParams><VectorLocation>" & dir & "</VectorLocation>" &
            "<RasterLocation>" & dir & "</RasterLocation><ApFunctions><ApFunction TagName='EPAWSDelineation'>" &
            "<EPAWSPointIndexing>" & url & "PointIndexingService</EPAWSPointIndexing>" &
            "<EPAWSDelineationEndPoint>" & url & "NavigationDelineationService</EPAWSDelineationEndPoint>" &
            "<MaxUpstreamDistance>25</MaxUpstreamDistance></ApFunction></ApFunctions></ProgParams></ArcHydroTools>")

        ApProgworkMgr.RegisterFunction(GetType(ApProgworkMgr))
        AppRef.Reset()
        Dim host As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(dir, "web.mxd"))
        Dim mgr As ApProgworkMgr = CType(Activator.CreateInstance(GetType(ApProgworkMgr)), ApProgworkMgr)
        Dim init As Object = host
        mgr.Startup(init)
        CType(mgr, IPersistVariant).Load(Nothing)
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        Dim editor As New ESRI.ArcGIS.Editor.Editor
        AppRef.AddExtension(editor, "esriEditor.Editor")
        editor.Startup(init)

        Dim map As IMap = CType(host.Document, IMxDocument).FocusMap
        map.SpatialReference = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)
        ' The framework looks for a map's output layers in the dataset named after the map (a folder here).
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, map.Name))
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(IO.Path.Combine(dir, map.Name), 0), IFeatureWorkspace)
        PointClass = NewClass(ws, "WatershedPoint", esriGeometryType.esriGeometryPoint, "HYDROID", "DRAINID", "NAME", "DESCRIPTION")
        ShedClass = NewClass(ws, "Watershed", esriGeometryType.esriGeometryPolygon, "HYDROID", "NAME", "DESCRIPTION")
        For Each fc As IFeatureClass In {PointClass, ShedClass}
            Dim layer As IFeatureLayer = New FeatureLayerClass
            layer.FeatureClass = fc
            layer.Name = fc.AliasName
            map.AddLayer(layer)
        Next

        IXDEZODelineate.RegisterFunction(GetType(IXDEZODelineate))
        IXDEZODelineateTopo.RegisterFunction(GetType(IXDEZODelineateTopo))
        Return host
    End Function

    ' The tool is picked (OnClick), then the map is pressed and released at (lon, lat): the view shows 0.8 by 0.6
    ' degrees on its 800 x 600 pixels, centred there. Returns the texts of the message boxes, answered in turn.
    Private Shared Function ClickAt(tool As BaseTool, lon As Double, lat As Double, ParamArray answers As DialogResult()) As List(Of String)
        While Service.Requests.TryDequeue(Nothing) : End While
        Dim env As IEnvelope = New EnvelopeClass
        env.PutCoords(lon - 0.4, lat - 0.3, lon + 0.4, lat + 0.3)
        CType(CType(App.Document, IMxDocument).FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.VisibleBounds = env
        Dim queue As New Queue(Of DialogResult)(answers)
        Using w As New Host.DialogWatcher()
            ' A message box to answer gets the button of the answer's name as the one the watcher presses.
            AddHandler w.DialogSeen, Sub(d)
                                         If Not d.IsMessageBox OrElse queue.Count = 0 Then Return
                                         Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                         Dim answer As String = queue.Dequeue().ToString()
                                         f.AcceptButton = f.Controls.OfType(Of Button)().First(Function(b) b.Text = answer)
                                     End Sub
            tool.OnClick()
            tool.OnMouseDown(1, 0, 400, 300)
            tool.OnMouseUp(1, 0, 400, 300)
            Return w.Seen.Select(Function(d) d.Text).ToList()
        End Using
    End Function

    Private Shared Function Created(Of T As {BaseTool, New})() As T
        Dim tool As New T
        tool.OnCreate(App)
        Assert.True(tool.Enabled)
        Assert.Contains(GetType(T).GUID, Registrations.Get("MxCommands"))
        Assert.Equal("EPAWS", tool.Category)
        Return tool
    End Function

    <Fact>
    Public Sub Topo_ClickOnAStream_AsksBothServices_PreviewsTheWatershed_AndSavesItWithItsPoint()
        Dim tool As IXDEZODelineateTopo = Created(Of IXDEZODelineateTopo)()

        ' Declined: both services were asked, nothing is saved.
        Assert.Equal({"Do you want to save the watershed?"}, ClickAt(tool, -97.503, 30.507, DialogResult.No))
        Dim asked As String() = Service.Requests.Select(Function(r) Uri.UnescapeDataString(r)).ToArray()
        Assert.Equal(2, asked.Length)
        Assert.StartsWith("/services/PointIndexingService?pGeometry=POINT(-97.50", asked(0))
        ' The cell 8249/12050 of 0.01 degrees, 70 % along; the distance is the setting's.
        Assert.StartsWith("/services/NavigationDelineationService?pNavigationType=UT&pStartComid=824912050&pStartMeasure=70.0&pMaxDistance=25&", asked(1))
        Assert.EndsWith("&optJSONPCallback=success", asked(1))
        Assert.Equal(0, ShedClass.FeatureCount(Nothing))

        ' Saved: the watershed (a 2.5 km square about the cell's centre) and the clicked point.
        Assert.Equal({"Do you want to save the watershed?"}, ClickAt(tool, -97.503, 30.507, DialogResult.Yes))
        Assert.Equal(1, ShedClass.FeatureCount(Nothing))
        Dim shed As IFeature = ShedClass.Search(Nothing, False).NextFeature()
        Assert.Equal("824912050", CStr(shed.Value(ShedClass.FindField("NAME"))))
        Dim box As IEnvelope = shed.Shape.Envelope
        Assert.Equal(-97.505, (box.XMin + box.XMax) / 2, 6)
        Assert.Equal(30.505, (box.YMin + box.YMax) / 2, 6)
        Assert.Equal(2.5 / 111, box.Width, 6)
        Dim pt As IFeature = PointClass.Search(Nothing, False).NextFeature()
        Assert.Equal("824912050 : 70.0", CStr(pt.Value(PointClass.FindField("DESCRIPTION"))))
        Assert.Equal(-97.503, CType(pt.Shape, IPoint).X, 6)
    End Sub

    <Fact>
    Public Sub Topo_PointOffTheStreams_ShowsTheServicesMessage_AndAnUnreachableServiceItsError()
        Dim tool As IXDEZODelineateTopo = Created(Of IXDEZODelineateTopo)()
        Dim before As Integer = ShedClass.FeatureCount(Nothing)
        ' The point indexing service finds no flowline: its status message is shown, the delineation is not asked.
        Assert.Equal({"No flowline found near the point."}, ClickAt(tool, 10.2, 50.1))
        Assert.Single(Service.Requests)

        ' No service answers at the set address: the web error is shown.
        Dim mgr As ApProgworkMgr = ApConfigWork.apProgMgr
        Dim node As String = ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("")
        Dim url As String = mgr.GetFunctionParam(node, "EPAWSDelineation", "EPAWSPointIndexing")
        mgr.SetFunctionParam(node, "EPAWSDelineation", "EPAWSPointIndexing", "http://127.0.0.1:" & FreePort() & "/PointIndexingService")
        Try
            Dim msgs As List(Of String) = ClickAt(tool, -97.503, 30.507)
            Assert.StartsWith("System.Net.WebException", msgs.Single())
        Finally
            mgr.SetFunctionParam(node, "EPAWSDelineation", "EPAWSPointIndexing", url)
        End Try
        Assert.Equal(before, ShedClass.FeatureCount(Nothing))
    End Sub

End Class
