Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.MiviBex

' Data Management and Clear Display in a session of the start program, on what ships beside
' the part: the suite's ArcHydroTools.xml (its MiviBex control layers) and lyrfiles\ModelGrid.lyr.
Public Class ShippedFilesTests

    ' Clicks the command in a session with a saved document whose map holds a polygon layer ModelGrid (given
    ' renderer) and answers its layer form with OK. The framework keeps the configuration it loaded by file name and
    ' MiviBexTests writes its own under that name, so the shipped one is put beside the part and loaded afresh; the
    ' file and the name kept before come back afterwards.
    Private Shared Function Click(id As String, renderer As IFeatureRenderer, ByRef grid As IGeoFeatureLayer) As List(Of Host.DialogWatcher.Dialog)
        Host.Session.Start()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "shipped021_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Host.Session.OpenDocument(IO.Path.Combine(dir, "dep.mxd"))
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        grid = New FeatureLayerClass With {.FeatureClass = ws.CreateFeatureClass("ModelGrid", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), .Name = "ModelGrid", .Renderer = renderer}
        Host.Session.Document.FocusMap.AddLayer(grid)

        Dim cfg As String = ApConfig.AppPath() & "ArcHydroTools.xml"
        Dim kept As String = IO.File.ReadAllText(cfg)
        Dim node As Object = ApConfigWork.htConfigs("ArcHydroTools.xml")
        IO.File.Copy(IO.Path.Combine(Host.PartLoader.FindRepositoryRoot(), "002_ESRIPRIREFENApHydro", "src", "ArcHydroTools.xml"), cfg, True)
        ApConfigWork.htConfigs.Remove("ArcHydroTools.xml")
        Try
            Using w As New Host.DialogWatcher()
                AddHandler w.DialogSeen, Sub(d)
                                             Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                             DirectCast(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End Sub
                Host.Session.Commands.FindItem(id).Click()
                Return w.Seen.ToList()
            End Using
        Finally
            IO.File.WriteAllText(cfg, kept)
            ApConfigWork.htConfigs.Remove("ArcHydroTools.xml")
            If node IsNot Nothing Then ApConfigWork.htConfigs("ArcHydroTools.xml") = node
        End Try
    End Function

    <Fact>
    Public Sub DataManagement_OffersTheShippedControlLayerModelGrid()
        Dim grid As IGeoFeatureLayer = Nothing
        Dim seen = Click("ESRI.PRIREFEN.MiviBex.DataManagement", Nothing, grid)
        Assert.Equal("Data Management: Model Grid", seen.Single().ToString())
    End Sub

    <Fact>
    Public Sub ClearDisplay_ResetsTheModelGridsDepositionRendererToTheShippedLayerFiles()
        ' The deposition display leaves a class breaks renderer on the model grid.
        Dim grid As IGeoFeatureLayer = Nothing
        Dim seen = Click("ESRI.PRIREFEN.MiviBex.ClearDisplay", New ClassBreaksRendererClass, grid)
        Assert.Equal({"Clear Display"}, seen.Select(Function(d) d.Title))
        Assert.IsType(Of SimpleRenderer)(grid.Renderer)
    End Sub

End Class
