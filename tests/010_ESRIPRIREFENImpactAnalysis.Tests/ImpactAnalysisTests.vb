Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ImpactAnalysis
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig

' The jobs of 010 run as the host runs them: the application with the framework's extension and ApConfig.init
' loading ArcHydroTools.xml beside the parts (here the shipped one with a test section), the command's OnCreate and
' OnClick, the dialogs closed (or answered) by the start program's DialogWatcher.
Public Class ImpactAnalysisTests
    Private Shared ReadOnly Folder As String = NewFolder()
    Private Shared ReadOnly App As IApplication = StartApp()

    Private Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "imp010_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function StartApp() As IApplication
        WriteConfig(
            "<ArcHydroTools><ProgParams><LogFile>NOLOG</LogFile><Debug>0</Debug><ProgDebug>0</ProgDebug><ApFunctions>" &
            "<ApFunction TagName=""PointParams""><ApFields TagName=""ApFields""><ApField TagName=""ELEV"" Name=""ELEV"" Required=""True"" AdditionalParams=""COMPMETHOD=D;CUSTOPNAME=ESRI.PRIREFEN.WSHPTools.DerivedParamOp;EQUATION=6*7""/>" &
            "<ApField TagName=""SLOPE"" Name=""SLOPE"" Required=""False"" AdditionalParams=""COMPMETHOD=S;CUSTOPNAME=ESRI.PRIREFEN.WSHPTools.NoSuchOp""/></ApFields></ApFunction>" &
            "<ApFunction TagName=""GenerateReport""><ApReports ActiveNode=""Impact""><ReportLocation>" & Folder & "</ReportLocation>" &
            "<ApReport TagName=""Impact""><ApFields TagName=""Bookmarks""><ApField TagName=""SITE"" Name=""NAME""><ApLayers>" &
            "<ApLayer TagName=""REPORTLAYER"" Name=""Sites"" LayerType=""0"" ShapeType=""1""><ApFields><ApField TagName=""NAME"" Name=""NAME""/></ApFields></ApLayer>" &
            "</ApLayers></ApField></ApFields></ApReport></ApReports></ApFunction>" &
            "<ApFunction TagName=""ExportData""><ExportDir>" & Folder & "/export</ExportDir><OutputType>0</OutputType><ApExports ActiveNode=""Sites""><ApExport TagName=""Sites""><ApLayers>" &
            "<ApLayer TagName=""Sites"" Name=""Sites"" LayerType=""0"" ShapeType=""1""><ApFields><ApField TagName=""NAME"" Name=""NAME""/></ApFields></ApLayer>" &
            "</ApLayers></ApExport></ApExports></ApFunction></ApFunctions>" &
            "<ApFunctionConfigs><ApFunctionConfig Name=""ImpactAnalysis""><ApFunctionDatasets ActiveNode=""Test""><ApFunctionDataset TagName=""Test"">" &
            "<ApFunction TagName=""DataMgtImpactAnalysis""><ApLayers TagName=""ControlLayers""><ApLayer TagName=""CUPolygon"" Name=""CUPolygon"" LayerType=""0"" ShapeType=""4""/></ApLayers></ApFunction>" &
            "<ApFunction TagName=""GlobalPointDelineation""><DataPath>" & Folder & "</DataPath><ProjectMgr>PM</ProjectMgr></ApFunction>" &
            "<ApFunction TagName=""GenerateReport""><ApReports ActiveNode=""Impact""><ApReport TagName=""Impact""><Template>" & Folder & "/impact.txt</Template>" &
            "<ReportLocation>" & Folder & "/out</ReportLocation><ApFields><ApField TagName=""SITE"" Name=""NAME""><ApLayers>" &
            "<ApLayer TagName=""REPORTLAYER"" Name=""Sites"" LayerType=""0"" ShapeType=""1""><ApFields><ApField TagName=""NAME"" Name=""NAME""/></ApFields></ApLayer>" &
            "</ApLayers></ApField><ApField TagName=""OWNER"" Name=""OWNER""/></ApFields></ApReport></ApReports></ApFunction>" &
            "</ApFunctionDataset></ApFunctionDatasets></ApFunctionConfig></ApFunctionConfigs></ProgParams></ArcHydroTools>")
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(Folder, "impact.mxd"))
        Dim mgr As New ApProgworkMgr
        Dim init As Object = app
        mgr.Startup(init)
        AppRef.AddExtension(mgr, "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr")
        Dim editor As New ESRI.ArcGIS.Editor.Editor
        AppRef.AddExtension(editor, ESRI.ArcGIS.Editor.Editor.ExtensionName, "esriEditor.Editor", "esriCore.Editor")
        editor.Startup(init)
        CType(mgr, IPersistVariant).Load(Nothing)
        ApConfig.init(app, "ArcHydroTools.xml", False, "Ap", Folder)
        Return app
    End Function

    ' Writes the configuration beside the parts: the shipped ArcHydroTools.xml with these tests' settings, their
    ' ApFunctions entries replacing the shipped ones of the same TagName and their Impact Analysis dataset added
    ' beside the shipped one and active (ShippedConfigTests makes the shipped one active for its tests).
    Private Shared Sub WriteConfig(own As String)
        Dim cfg As New Xml.XmlDocument
        cfg.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ImpactAnalysisTests).Assembly.Location), "Shipped", "ArcHydroTools.xml"))
        Dim mine As New Xml.XmlDocument
        mine.LoadXml(own)
        Dim pp As Xml.XmlNode = cfg.SelectSingleNode("ArcHydroTools/ProgParams")
        For Each n As String In {"LogFile", "Debug", "ProgDebug"}
            pp.SelectSingleNode(n).InnerText = mine.SelectSingleNode("ArcHydroTools/ProgParams/" & n).InnerText
        Next
        For Each fn As Xml.XmlNode In mine.SelectNodes("ArcHydroTools/ProgParams/ApFunctions/ApFunction")
            Dim old As Xml.XmlNode = pp.SelectSingleNode("ApFunctions/ApFunction[@TagName='" & fn.Attributes("TagName").Value & "']")
            If old IsNot Nothing Then old.ParentNode.RemoveChild(old)
            pp.SelectSingleNode("ApFunctions").AppendChild(cfg.ImportNode(fn, True))
        Next
        Dim sets As Xml.XmlNode = pp.SelectSingleNode("ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets")
        Dim mySets As Xml.XmlNode = mine.SelectSingleNode("//ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets")
        sets.AppendChild(cfg.ImportNode(mySets.FirstChild, True))
        sets.Attributes("ActiveNode").Value = mySets.Attributes("ActiveNode").Value
        cfg.Save(ApConfig.AppPath() & "ArcHydroTools.xml")
    End Sub

    ' Clicks the command with the watcher on; onDialog may answer a dialog before the watcher closes it.
    Private Shared Function Click(cmd As ICommand, Optional onDialog As Action(Of Form) = Nothing) As List(Of Host.DialogWatcher.Dialog)
        cmd.OnCreate(App)
        Using w As New Host.DialogWatcher()
            If onDialog IsNot Nothing Then
                AddHandler w.DialogSeen, Sub(d) onDialog(Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Visible AndAlso f.Modal))
            End If
            cmd.OnClick()
            Return w.Seen.ToList()
        End Using
    End Function

    Private Shared Function Ctl(Of T As Control)(frm As Form, name As String) As T
        Return DirectCast(frm.Controls.Find(name, True)(0), T)
    End Function

    ' A point shapefile layer (fields NAME, HYDROID, ELEV) with the given names at (0, 0), (1, 1)..., added to the focus map.
    Private Shared Function AddSites(file As String, name As String, ParamArray names As String()) As IFeatureLayer
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(Folder, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim nm As IFieldEdit = New FieldClass
        nm.Name_2 = "NAME" : nm.Type_2 = esriFieldType.esriFieldTypeString : nm.Length_2 = 50
        flds.AddField(nm)
        For Each fld As String() In {New String() {"HYDROID", "1"}, New String() {"ELEV", "3"}, New String() {"SLOPE", "3"}}
            Dim f As IFieldEdit = New FieldClass
            f.Name_2 = fld(0) : f.Type_2 = CType(CInt(fld(1)), esriFieldType)
            flds.AddField(f)
        Next
        Dim fc As IFeatureClass = ws.CreateFeatureClass(file, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        For i As Integer = 0 To names.Length - 1
            Dim feat As IFeature = fc.CreateFeature()
            feat.Shape = New PointClass With {.X = i, .Y = i}
            feat.Value(fc.FindField("NAME")) = names(i)
            feat.Store()
        Next
        Dim layer As IFeatureLayer = New FeatureLayerClass With {.FeatureClass = fc, .Name = name}
        CType(App.Document, IMxDocument).FocusMap.AddLayer(layer)
        Return layer
    End Function

    Private Shared Sub PressOK(f As Form)
        Dim b As Control() = f.Controls.Find("cmdOK", True)
        If b.Length > 0 Then CType(b(0), Button).PerformClick()
    End Sub

    Private Shared Sites As IFeatureLayer = AddSites("Sites", "Sites", "Alpha", "Beta")

    Private Shared Sub SelectSites(where As String)
        CType(Sites, IFeatureSelection).SelectFeatures(New QueryFilterClass With {.WhereClause = where}, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub

    Private Shared Function Texts(seen As List(Of Host.DialogWatcher.Dialog)) As String()
        Return seen.Select(Function(d) d.ToString()).ToArray()
    End Function

    ' ---- the toolbar and the menu ----

    <Fact>
    Public Sub ToolbarAndMenu_RegisterAndHoldThePartsCommandsAndTools()
        ImpactTools.Reg("HKEY_CLASSES_ROOT\CLSID\{a8acbf63-df19-45de-96e5-89688e35ce01}")
        Assert.Contains(GetType(ImpactTools).GUID, Registrations.Get("MxCommandBars"))
        Dim ids As New List(Of String)
        For Each bar As Object In {New ImpactTools, New MenuImpactAnalysis}
            For i As Integer = 0 To CInt(bar.ItemCount) - 1
                Dim item As New Host.ItemDef
                bar.GetItemInfo(i, item)
                ids.Add(item.ID)
            Next
        Next
        Assert.Equal({"MenuImpactAnalysis", "ImpactDelineation", "ImpactTrace", "GenerateReport", "ExportData", "Help",
                      "DataManagement", "ComputePointParameter", "ComputeWshdParameter", "GenerateImpactTrace"},
                     ids.Select(Function(id) id.Replace("ESRI.PRIREFEN.ImpactAnalysis.", "")).ToArray())
        Assert.All(ids, Sub(id) Assert.NotNull(GetType(ImpactTools).Assembly.GetType(id)))
    End Sub

    ' ---- commands stopping at their own checks ----

    <Theory>
    <InlineData(GetType(ComputePointParameter), "PointParams node not defined under ApFunctions!")>
    <InlineData(GetType(ComputeWshdParameter), "WshParams node not defined under ApFunctions!")>
    <InlineData(GetType(ExportData), "ExportData node not defined under ApFunctions!")>
    Public Sub Commands_WhoseConfigNodeIsMissing_SaySo(cmd As Type, message As String)
        Assert.Equal({"ESRI.PRIREFEN.ImpactAnalysis: " & message}, Texts(Click(CType(Activator.CreateInstance(cmd), ICommand))))
    End Sub

    ' The help viewer is a Windows library, not here: the command shows the failure under its caption.
    <Fact>
    Public Sub Help_ShowsWhyTheHelpFileDidNotOpen()
        Dim seen = Click(New Help)
        Assert.Equal("Help", Assert.Single(seen).Title)
    End Sub

    ' ---- commands asking for their layers ----

    <Theory>
    <InlineData(GetType(DataManagement), "Data Management", "CUPolygon")>
    <InlineData(GetType(ImpactTrace), "Impact Trace", "NetworkPoly | CUPolygon | CUImpactTrace | CUTracePath")>
    <InlineData(GetType(GenerateImpactTrace), "Generate Impact Trace", "NetworkPoly | CUPolygon | CUImpactTrace | CUTracePath")>
    Public Sub Commands_AskForTheirLayersOnTheLayerForm(cmd As Type, title As String, layers As String)
        Assert.Contains(Click(CType(Activator.CreateInstance(cmd), ICommand)), Function(d) d.Title = title AndAlso d.Text.Contains(layers))
    End Sub

    ' The tool asks for its layers when picked; a click in the map asks for the impact point's name on
    ' frmImpactDelineation, with the project manager from the configuration. Cancelled, nothing else happens.
    <Fact>
    Public Sub ImpactDelineation_AsksForItsLayers_ThenAClickAsksForTheImpactPoint()
        Dim tool As New ImpactDelineation
        Assert.Contains(Click(tool), Function(d) d.Title = "Impact Delineation" AndAlso d.Text.StartsWith("CUPolygon | Impact Point"))
        Dim pm As String = ""
        Using w As New Host.DialogWatcher()
            AddHandler w.DialogSeen, Sub(d) pm = Ctl(Of TextBox)(Application.OpenForms.OfType(Of frmImpactDelineation)().Single(), "txtPM").Text
            tool.OnMouseDown(1, 0, 10, 10)
            tool.OnMouseUp(1, 0, 10, 10)
            Assert.Single(w.Seen)
        End Using
        Assert.Equal("PM", pm)
    End Sub

    ' The parameters of the configuration are offered checked as they are required; the ones checked are then
    ' computed, and the layers they need asked for (the form is cancelled here).
    ' The parameters of the configuration are offered checked as they are required. Each one checked is computed
    ' by the operator its CUSTOPNAME names, made by that name: ELEV by the derived-parameter operator (its EQUATION
    ' evaluated by the script control) into every point, as none is selected; SLOPE's operator does not exist,
    ' which the command says.
    <Fact>
    Public Sub AHComputePointParameter_ComputesTheCheckedParameters_WithTheOperatorsTheConfigNames()
        Dim points As IFeatureLayer = AddSites("ImpactPoint", "Impact Point", "P1", "P2")
        Dim offered As New List(Of String)
        Dim seen = Click(New AHComputePointParameter,
            Sub(f)
                If TypeOf f Is frmParameters Then
                    Dim clb = Ctl(Of CheckedListBox)(f, "clbParams")
                    For i As Integer = 0 To clb.Items.Count - 1
                        offered.Add(clb.Items(i).ToString() & "=" & clb.GetItemChecked(i))
                    Next
                    clb.SetItemChecked(1, True)
                End If
                PressOK(f)
            End Sub)
        Assert.Equal({"ELEV=True", "SLOPE=False"}, offered)
        Assert.Equal({"Compute Point Parameters", "Compute Point Parameters"}, seen.Take(2).Select(Function(d) d.Title).ToArray())
        Assert.Equal({"Compute Point Parameters: Custom operation ESRI.PRIREFEN.WSHPTools.NoSuchOp used to compute parameter SLOPE not found. This parameter will not be computed.",
                      "Compute Point Parameters: There are no selected features in the layer ImpactPoint." & vbCrLf & "Do you want to process all the features?",
                      "Compute Point Parameters: Compute Point Parameters successfully completed!"}, Texts(seen).Skip(2).ToArray())
        Dim fc As IFeatureClass = points.FeatureClass
        Assert.Equal({42.0, 42.0}, {CDbl(fc.GetFeature(0).Value(fc.FindField("ELEV"))), CDbl(fc.GetFeature(1).Value(fc.FindField("ELEV")))})
        CType(App.Document, IMxDocument).FocusMap.DeleteLayer(points)
    End Sub

    ' ---- export and reports ----

    ' The export wants one selected feature; the chosen profile's layers are then written as shapefiles named
    ' after the feature into the folder of the configuration.
    <Fact>
    Public Sub AHExportData_WritesTheSelectedFeatureAsShapefiles_OnlyOneFeatureAtATime()
        Dim export As String = IO.Path.Combine(Folder, "export")
        IO.Directory.CreateDirectory(export)
        SelectSites("NAME <> ''")
        Assert.Contains("Export Data: You must select one and only one feature to process from Sites." & vbCrLf & "Please select one feature and rerun the function.",
                        Texts(Click(New AHExportData, AddressOf PressOK)))
        SelectSites("NAME = 'Beta'")
        Dim seen = Click(New AHExportData, AddressOf PressOK)
        Assert.Equal({"Select Data Export: ", "Export Data: Sites", "Export Data: " & export & " | Unknown", "Export Data: Export Data successfully completed!"}, Texts(seen))
        Dim shp As String = Assert.Single(IO.Directory.GetFiles(export, "Beta_*_Sites.shp"))
        Dim fc As IFeatureClass = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(export, 0), IFeatureWorkspace).OpenFeatureClass(IO.Path.GetFileNameWithoutExtension(shp))
        Assert.Equal(1, fc.FeatureCount(Nothing))
        Assert.Equal("Beta", fc.GetFeature(fc.Search(Nothing, False).NextFeature().OID).Value(fc.FindField("NAME")))
    End Sub

    ' The exported map's background, the colour of its corner, is made transparent: the picture is written again
    ' as a GIF, a format that can keep the transparency (a BMP cannot).
    <Fact>
    Public Sub MakeBackgroundTransparent_WritesTheExportedBmpAgainAsAGif()
        Dim file As String = IO.Path.Combine(Folder, "map.bmp")
        Using bmp As New Drawing.Bitmap(4, 4)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp) : g.Clear(Drawing.Color.White) : End Using
            bmp.SetPixel(2, 2, Drawing.Color.Black)
            bmp.Save(file, Drawing.Imaging.ImageFormat.Bmp)
        End Using
        ImpactUtilities.MakeBackgroundTransparent(file)
        Using result As New Drawing.Bitmap(file)
            Assert.Equal(Drawing.Imaging.ImageFormat.Gif.Guid, result.RawFormat.Guid)
        End Using
    End Sub

    ' A picture resized to a height (in inches at the given dots per inch) gets that height, its width in
    ' proportion: 200 x 100 pixels at 100 dpi (2 x 1 in) made 0.5 in high is 100 x 50 pixels.
    <Fact>
    Public Sub ResizeImage_ScalesToTheRequestedHeight()
        Dim file As String = IO.Path.Combine(Folder, "wide.bmp")
        Using bmp As New Drawing.Bitmap(200, 100) : bmp.Save(file, Drawing.Imaging.ImageFormat.Bmp) : End Using
        Using result As New Drawing.Bitmap(ImpactUtilities.ResizeImage(file, 100, 100, 0.5))
            Assert.Equal({100, 50}, {result.Width, result.Height})
        End Using
    End Sub

    ' The report of the selected feature: Word fills the template's bookmarks (TITLE, SITE from the report
    ' layer) and adds the bookmark the template lacks, OWNER, which has no value: the command names it.
    <Fact>
    Public Sub GenerateReport_WritesTheReportFromTheTemplate_AndNamesTheEmptyBookmark()
        IO.File.WriteAllText(IO.Path.Combine(Folder, "impact.txt"), "[[TITLE]]" & vbLf & "Site: [[SITE]]" & vbLf)
        SelectSites("NAME = 'Beta'")
        Dim seen = Click(New GenerateReport, AddressOf PressOK)
        Dim report As String = Assert.Single(IO.Directory.GetFiles(IO.Path.Combine(Folder, "out"), "ImpactAnalysisReport_1_*.doc"))
        Assert.Equal("Impact Analysis Report" & vbLf & "Site: Beta" & vbLf & "OWNER: " & vbCrLf, IO.File.ReadAllText(report))
        Assert.Equal("Generate Impact Report: Sites", seen(0).ToString())
        Assert.Contains("has no value for bookmark(s) OWNER.", seen(1).Text)
        Assert.Equal("Generate Impact Report: Generate Report successfully completed!", seen(2).ToString())
    End Sub

    ' The report type is picked first (cancelled: nothing more); then the layers, and the reports are made in the
    ' configured folder. That folder is checked through Windows libraries not here, so the summary says why no
    ' report was written.
    <Fact>
    Public Sub AHGenerateReport_PicksTheReport_ThenItsLayers_AndSumsUp()
        Assert.Equal({"Select Report: "}, Texts(Click(New AHGenerateReport)))
        SelectSites("NAME = 'Beta'")
        Dim seen = Click(New AHGenerateReport, AddressOf PressOK)
        Assert.Equal({"Select Report", "Generate Report", "Impact Report"}, seen.Select(Function(d) d.Title).ToArray())
        Assert.Contains("Sites", seen(1).Text)
    End Sub
End Class
