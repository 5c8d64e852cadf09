' Each test starts its own manager in a fresh temporary folder through the shared helpers, which
' LayerRequestTests and InputAndLocationFormsTests also call. A test writes the side file
' flood.xml before StartManager, because Load reads it while starting, and it loads any
' application config with LoadXml afterwards. Layer and location requests run inside
' Host.DialogWatcher, and its Seen list shows whether the input, save or location forms opened.
' HydroConfigXml is a format string whose {0} becomes the vector and raster location.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

' The jobs of 001: ApProgworkMgr started as the host starts it (its registration, Startup with the application,
' Load when the map opens), its settings and config look-ups, the input and location forms, ApLayer/ApLayers/ApFields
' on a shapefile layer of the map, and the licence checks. One class: the manager and the application are shared.
Public Class ApFrameworkTests
    ''' <summary>
    ''' Both placeholders take the same value, so the vector and raster locations are one folder.
    ''' The ZLimit of 5 and the ApDebug of 6 are the values the look-up test reads back, and the
    ''' single Catchment ApLayer is what GetApLayersViaPath finds.
    ''' </summary>
    Private Const HydroConfigXml As String =
        "<HydroConfig TagName='HydroConfig'><ProgParams><VectorLocation>{0}</VectorLocation><RasterLocation>{0}</RasterLocation>" &
        "<ApDebug>6</ApDebug><ApFunctions><ApFunction TagName='FillSinks'><ZLimit>5</ZLimit></ApFunction></ApFunctions></ProgParams>" &
        "<TemplateView TagName='TemplateView'><ApLayers TagName='ApLayers'><ApLayer TagName='Catchment' Name='Catchment' LayerType='0' />" &
        "</ApLayers></TemplateView></HydroConfig>"

    ' A new folder with a document path (flood.mxd) in it; the folder name is lower case, as the manager
    ' lower-cases the side file's name.
    Friend Shared Function NewFolder() As String
        ' A GUID without hyphens keeps the folders of repeated runs apart, so no test sees another
        ' test's side file or shapefile.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "apfw001_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' As the host: the part's registration, the application with the document, Startup, then Load as the map opens.
    Friend Shared Function StartManager(dir As String) As ApProgworkMgr
        ' Registration comes first so that the manager's GUID is listed under MxExtension, which
        ' the first test checks.
        ApProgworkMgr.RegisterFunction(GetType(ApProgworkMgr))
        AppRef.Reset()
        Dim app As New AppRef
        AppRef.SetDocumentPath(IO.Path.Combine(dir, "flood.mxd"))
        ' The manager is created through Activator, the way the host creates it, rather than with
        ' New.
        Dim mgr As ApProgworkMgr = CType(Activator.CreateInstance(GetType(ApProgworkMgr)), ApProgworkMgr)
        Dim init As Object = app
        mgr.Startup(init)
        ' Load is given Nothing; the manager then picks up flood.xml beside flood.mxd when that
        ' file exists, which is why tests write it before this call.
        CType(mgr, IPersistVariant).Load(Nothing)
        Return mgr
    End Function

    ' A polygon shapefile Catchment with an AREA field, put into the focus map as a feature layer.
    Friend Shared Function AddCatchmentLayer(dir As String, mgr As ApProgworkMgr) As IFeatureLayer
        ' The folder itself becomes the shapefile workspace, so Catchment lands beside flood.mxd
        ' and the side file.
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPolygon
        Dim shp As IFieldEdit = New FieldClass
        ' The layer has a polygon shape field plus one double AREA field, so requests for AREA
        ' find it and requests for SLOPE do not.
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim area As IFieldEdit = New FieldClass
        area.Name_2 = "AREA" : area.Type_2 = esriFieldType.esriFieldTypeDouble
        flds.AddField(area)
        Dim layer As IFeatureLayer = New FeatureLayerClass
        layer.FeatureClass = ws.CreateFeatureClass("Catchment", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
        layer.Name = "Catchment"
        ' The layer goes into the manager's focus map, and the binding test expects this very
        ' layer object back.
        mgr.pMap.AddLayer(layer)
        Return layer
    End Function

    ' The input layer Catchment the way a tool asks for it, with the fields it needs to exist.
    Private Shared Function AskForCatchment(mgr As ApProgworkMgr, verify As Integer, ParamArray fieldNames As String()) As dCollection
        Dim layers As New ApLayers
        ' True marks the layer as an input, and E_CanNotCreate means it must already exist.
        Dim input As ApLayer = layers.Create("Catchment", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
        For Each f As String In fieldNames
            input.Fields.Add(input.Fields.Create(f, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble), f)
        Next
        layers.Add(input, input.TagName)
        Dim params As New dCollection
        params.Add("HydroConfig", ApConfigWork.K_ConfigNodeName)
        params.Add("Catchment input", ApConfigWork.K_Title)
        ' Verify is passed as a string; with 0 the request completes without the form when
        ' everything is found.
        params.Add(CStr(verify), ApConfigWork.K_Verify)
        Return mgr.GetApLayersByCollection(layers, params)
    End Function

    <Fact>
    Public Sub StartedByTheHost_ReadsItsSettingsAndTheMapsSideFile_AndAnswersLookups()
        Dim dir As String = NewFolder()
        ' The side file holds a DefaultConfig and the HydroConfig under one FrameworkConfig root.
        IO.File.WriteAllText(IO.Path.Combine(dir, "flood.xml"),
            "<FrameworkConfig TagName='FrameworkConfig'><DefaultConfig TagName='DefaultConfig'><ProgParams><ApDebug>0</ApDebug></ProgParams></DefaultConfig>" &
            String.Format(HydroConfigXml, dir) & "</FrameworkConfig>")
        Dim mgr As ApProgworkMgr = StartManager(dir)

        Assert.Contains(GetType(ApProgworkMgr).GUID, Registrations.Get("MxExtension"))
        Assert.Same(mgr, ApConfigWork.pApProgMgr)
        Assert.Equal("TESTUIDTABLE", ApConfigWork.C_HYDROIDTABLENAME)
        Assert.Equal("LAYERKEYTABLE", ApConfigWork.C_LAYERKEYTABLENAME)
        Assert.Equal(dir, mgr.GetVectorLocation("HydroConfig"))
        Assert.Equal("5", mgr.GetFunctionParam("HydroConfig", "FillSinks", "ZLimit"))
        Assert.Equal(6, mgr.GetProgDebug("HydroConfig"))
        ' The path starts at the FrameworkConfig root, so HydroConfig is reached as a child of the
        ' side file's root.
        Assert.True(mgr.GetApLayersViaPath("FrameworkConfig/HydroConfig/TemplateView/ApLayers").ContainsKey("Catchment"))
    End Sub

    <Fact>
    Public Sub WithoutSideFile_BuildsTheDefaultConfig_LoadsAnApplicationConfig_AndMissingFilesOrNodesGiveNothing()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        ' With no side file, the manager still builds a document with a FrameworkConfig root and a
        ' DefaultConfig whose ApDebug is 0.
        Assert.Equal("FrameworkConfig", mgr.XMLMgr.XMLDoc.DocumentElement.Name)
        Assert.Equal("0", mgr.GetProgramParam("DefaultConfig", "ApDebug"))

        Dim appConfig As String = IO.Path.Combine(dir, "hydroconfig.xml")
        IO.File.WriteAllText(appConfig, String.Format(HydroConfigXml, dir))
        ' LoadXml returns the root name of the loaded file, and later look-ups use that name as
        ' their key.
        Assert.Equal("HydroConfig", mgr.LoadXml(appConfig))
        Assert.Equal(dir, mgr.GetProgramParam("HydroConfig", "VectorLocation"))

        ' Failures come back as empty strings and Nothing, not as exceptions: an absent file gives
        ' an empty name, an absent parameter an empty value, and an absent config path Nothing.
        Assert.Equal("", mgr.LoadXml(IO.Path.Combine(dir, "missing.xml")))
        Assert.Equal("", mgr.GetProgramParam("HydroConfig", "NoSuchParam"))
        Assert.Null(mgr.GetApLayersViaPath("FrameworkConfig/NoSuchConfig/TemplateView/ApLayers"))
    End Sub

    <Fact>
    Public Sub SideFileWithoutDefaultConfig_GetsTheDefaultsUnderItsOwnRoot_AndKeepsItsApplicationConfig()
        Dim dir As String = NewFolder()
        IO.File.WriteAllText(IO.Path.Combine(dir, "flood.xml"),
            "<FrameworkConfig TagName='FrameworkConfig'>" & String.Format(HydroConfigXml, dir) & "</FrameworkConfig>")
        Dim mgr As ApProgworkMgr = StartManager(dir)

        ' The side file has no DefaultConfig, yet the defaults are added under its existing root
        ' while its HydroConfig stays readable.
        Assert.Equal("0", mgr.GetProgramParam("DefaultConfig", "ApDebug"))
        Assert.Equal(dir, mgr.GetVectorLocation("HydroConfig"))
    End Sub

    ' A function asked for by a map is copied under the map's MapView the first time, and found there after.
    <Fact>
    Public Sub GetFunctionNode_ForAMap_CopiesTheFunctionUnderTheMapOnce()
        Dim dir As String = NewFolder()
        IO.File.WriteAllText(IO.Path.Combine(dir, "flood.xml"),
            "<FrameworkConfig TagName='FrameworkConfig'>" & String.Format(HydroConfigXml, dir) & "</FrameworkConfig>")
        Dim mgr As ApProgworkMgr = StartManager(dir)

        ' The space in the map name becomes an underscore in the MapView TagName, as the XPath
        ' below shows: Flood Map turns into Flood_Map.
        Dim first As Xml.XmlNode = mgr.GetFunctionNode("HydroConfig", "FillSinks", "Flood Map")
        Assert.Same(first, mgr.GetFunctionNode("HydroConfig", "FillSinks", "Flood Map"))
        ' Exactly one copy after two calls shows that the second call found the first copy instead
        ' of adding another.
        Assert.Equal(1, mgr.XMLMgr.XMLDoc.SelectNodes("//MapView[@TagName='Flood_Map']//ApFunction[@TagName='FillSinks']").Count)
    End Sub

    <Fact>
    Public Sub ALayerDefinitionsAdditionalParamsElement_ReachesTheLayersParameters()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        Dim appConfig As String = IO.Path.Combine(dir, "hydroconfig.xml")
        ' The self-closing ApLayer is replaced by one with an AdditionalParams child holding
        ' USEINDEXLAYER=1.
        IO.File.WriteAllText(appConfig, String.Format(HydroConfigXml, dir).Replace("LayerType='0' />",
            "LayerType='0'><AdditionalParams>USEINDEXLAYER=1</AdditionalParams></ApLayer>"))
        mgr.LoadXml(appConfig)

        Dim layer As ApLayer = mgr.GetApLayersViaPath("FrameworkConfig/HydroConfig/TemplateView/ApLayers")("Catchment")
        ' The text is split on semicolons into pairs and each pair on the equals sign, so the key
        ' USEINDEXLAYER yields the string 1.
        Assert.Equal("1", layer.GetAdditionalParams("", ";", "=", False).GetValueString("USEINDEXLAYER", ""))
    End Sub

    <Fact>
    Public Sub ApField_ReadBackFromItsXml_KeepsItsFieldType()
        Dim f As ApField = New ApFields().Create("AREA", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble)
        Dim doc As New Xml.XmlDocument
        ' The field makes a round trip through its XML text, and its double type must survive that
        ' trip.
        doc.LoadXml(f.ToXMLString())
        Dim pBack As New ApField
        pBack.LoadXMLNode(doc.DocumentElement)
        Assert.Equal(esriFieldType.esriFieldTypeDouble, pBack.FieldType)
    End Sub

    <Fact>
    Public Sub GetApLayersByCollection_BindsTheShapefileLayerOfTheMap_AndChecksItsFields()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        Dim layer As IFeatureLayer = AddCatchmentLayer(dir, mgr)
        ' The workspace path of the new shapefile becomes the vector location, so the config
        ' points at the folder that holds the layer.
        mgr.LoadXml(WriteHydroConfig(dir, CType(layer.FeatureClass, IDataset).Workspace.PathName))

        Dim result As dCollection
        Using w As New Host.DialogWatcher
            result = AskForCatchment(mgr, 0, "AREA")
            Assert.Empty(w.Seen)
        End Using
        ' Item 0 of the result holds the bound ApLayers, while item 1 holds the ApError when the
        ' request fails.
        Dim bound As ApLayer = CType(result.GetValue(0), ApLayers)("Catchment")
        Assert.Same(layer, bound.pLayer)
        Assert.True(bound.Fields("AREA").FieldExist)
    End Sub

    <Fact>
    Public Sub GetApLayersByCollection_AMissingField_OpensTheInputForm_AndCancelGivesAnApError()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        Dim layer As IFeatureLayer = AddCatchmentLayer(dir, mgr)
        mgr.LoadXml(WriteHydroConfig(dir, CType(layer.FeatureClass, IDataset).Workspace.PathName))

        Dim result As dCollection
        Using w As New Host.DialogWatcher
            ' SLOPE is not in the shapefile, so the form opens with the request's title and names
            ' Catchment.
            result = AskForCatchment(mgr, 0, "AREA", "SLOPE")
            Assert.Contains(w.Seen, Function(d) d.Title = "Catchment input" AndAlso d.Text.Contains("Catchment"))
        End Using
        Assert.IsType(Of ApError)(result.GetValue(1))
    End Sub

    <Fact>
    Public Sub GetApLayersByCollection_AnOutputTableThatCannotBePrepared_OpensTheInputForm()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        mgr.LoadXml(WriteHydroConfig(dir, dir))
        ' An edit session is open; the output table manager asks to save it, and Cancel stops it.
        Dim editor As New ESRI.ArcGIS.Editor.Editor
        AppRef.AddExtension(editor, "esriEditor.Editor")
        editor.StartEditing(Nothing)

        Dim layers As New ApLayers
        ' This is an output table that may be created or appended to silently, and preparing it
        ' runs into the open edit session.
        Dim output As ApLayer = layers.Create("Outlets", False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent)
        layers.Add(output, output.TagName)
        Dim params As New dCollection
        params.Add("HydroConfig", ApConfigWork.K_ConfigNodeName)
        params.Add("Outlets output", ApConfigWork.K_Title)
        params.Add("0", ApConfigWork.K_Verify)
        Using w As New Host.DialogWatcher With {.PressDefaultButton = False}
            mgr.GetApLayersByCollection(layers, params)
            Assert.Contains(w.Seen, Function(d) d.Text.Contains("Save the Edits?"))
            Assert.Contains(w.Seen, Function(d) d.Title = "Outlets output")
        End Using
    End Sub

    <Fact>
    Public Sub VerifyTargetLocation_WhenAsked_OpensTheBrowseLocationForm()
        Dim dir As String = NewFolder()
        Dim mgr As ApProgworkMgr = StartManager(dir)
        mgr.LoadXml(WriteHydroConfig(dir, dir))
        Using w As New Host.DialogWatcher
            ' Verify 1 opens the form even with valid locations; its caption names the config, its
            ' text shows the current folder, and the call returns False.
            Assert.False(mgr.VerifyTargetLocation(1, "HydroConfig"))
            Assert.Contains(w.Seen, Function(d) d.Title = "Set target locations for HydroConfig" AndAlso d.Text.Contains(dir))
        End Using
    End Sub

    <Fact>
    Public Sub VerifyTargetLocation_OnAnUnsavedMap_AsksToSaveAndFails()
        ' A document folder ending in untitled.tmp makes the map count as unsaved, so even verify
        ' 0 fails with a request to save the session.
        Dim dir As String = IO.Path.Combine(NewFolder(), "untitled.tmp")
        IO.Directory.CreateDirectory(dir)
        Dim mgr As ApProgworkMgr = StartManager(dir)
        mgr.LoadXml(WriteHydroConfig(dir, dir))
        Using w As New Host.DialogWatcher
            Assert.False(mgr.VerifyTargetLocation(0, "HydroConfig"))
            Assert.Contains(w.Seen, Function(d) d.Text.Contains("Please save the ArcMap session"))
        End Using
    End Sub

    <Fact>
    Public Sub ChkDate_ADateAfter2009_IsValid()
        Dim year As Short
        ' The year comes back through the ByRef argument as a Short.
        Assert.True(New ApUtilsGen().ChkDate("02/29/2024", year))
        Assert.Equal(2024S, year)
    End Sub

    <Fact>
    Public Sub DCollection_AddUnderAKeyAlreadyThere_ReturnsFalseAndKeepsTheFirstValue()
        Dim d As New dCollection
        ' Add reports success as a Boolean; a second value under IDNAME is refused rather than
        ' replacing the first.
        Assert.True(d.Add("HYDROID", "IDNAME"))
        Assert.False(d.Add("OTHER", "IDNAME"))
        Assert.Equal("HYDROID", d.GetValue("IDNAME"))
    End Sub

    <Fact>
    Public Sub LicenceChecks_AnswerNotAvailable()
        Dim utils As New ApUtilsGen
        ' No licence is available in the tests, so both checks answer False.
        Assert.False(utils.IsLicensed(esriProductCode.esriProductCodeProfessional))
        Assert.False(utils.CheckSpatialAnalystLicense())
    End Sub

    ''' <summary>
    ''' Writes hydroconfig.xml with the given vector and raster location and returns its path for
    ''' LoadXml.
    ''' </summary>
    Friend Shared Function WriteHydroConfig(dir As String, vectorLocation As String) As String
        Dim f As String = IO.Path.Combine(dir, "hydroconfig.xml")
        IO.File.WriteAllText(f, String.Format(HydroConfigXml, vectorLocation))
        Return f
    End Function
End Class
