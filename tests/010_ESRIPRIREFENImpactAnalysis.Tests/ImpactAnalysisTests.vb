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
' loading ArcHydroTools.xml beside the parts (here with an Impact Analysis section), the command's OnCreate and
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
        IO.File.WriteAllText(ApConfig.AppPath() & "ArcHydroTools.xml",
            "<ArcHydroTools><ProgParams><LogFile>NOLOG</LogFile><Debug>0</Debug><ProgDebug>0</ProgDebug><ApFunctions>" &
            "<ApFunction TagName=""PointParams""><ApFields TagName=""ApFields""><ApField TagName=""ELEV"" Name=""ELEV"" Required=""True""/>" &
            "<ApField TagName=""SLOPE"" Name=""SLOPE""/></ApFields></ApFunction>" &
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

    ' A point shapefile layer with a NAME field holding the given names, one point each, added to the focus map.
    Private Shared Function AddSites(name As String, ParamArray names As String()) As IFeatureLayer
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
        Dim fc As IFeatureClass = ws.CreateFeatureClass(name, flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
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

    Private Shared Sub Dump(c As Control, ind As String)
        For Each x As Control In c.Controls
            Console.WriteLine(ind & x.GetType().Name & " " & x.Name & " [" & x.Text & "] vis=" & x.Visible)
            Dump(x, ind & "  ")
        Next
    End Sub

    Private Shared Sub PressOK(f As Form)
        Dim b As Control() = f.Controls.Find("cmdOK", True)
        If b.Length > 0 Then CType(b(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub Explore()
        Dim sites = AddSites("Sites", "Alpha", "Beta")
        CType(sites, IFeatureSelection).SelectFeatures(New QueryFilterClass With {.WhereClause = "NAME = 'Beta'"}, esriSelectionResultEnum.esriSelectionResultNew, False)
        For Each d In Click(New AHExportData, Sub(f)
                                                  Console.WriteLine("form " & f.GetType().Name)
                                                  If TypeOf f Is frmExportData Then Dump(f, "")
                                                  PressOK(f)
                                              End Sub)
            Console.WriteLine("   " & d.ToString())
        Next
        For Each fn In IO.Directory.GetFiles(Folder, "*", IO.SearchOption.AllDirectories)
            Console.WriteLine(fn)
        Next
    End Sub
End Class
