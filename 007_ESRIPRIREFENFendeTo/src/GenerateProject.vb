' Creates a watershed sub-project in ArcMap from a chosen project's outlet and inlet points.
' OnClick runs the steps in a fixed order. GenerateProjectWp resolves the main project's layers
' for GenerateProjectWk, which delineates, confirms, stores and rasterizes the project area.
' OnClick then creates the new map and its target workspaces, and GenerateProjectLayersWp resolves
' the sub-project layers for GenerateProjectLayersWk, which clips the grids and derives streams,
' rivers, subbasins and points. The two workers share state through the m_ fields and
' configuration values, so the second cannot run on its own. Errors come back as text in a ByRef
' exMessage, where "20000" marks a cancel that is not shown.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' ArcMap command exposed to COM under the three GUIDs below. ArcMap calls OnCreate with the
''' application hook when it creates the command, and OnClick each time the user runs it. All
''' working state lives in the m_ fields, which OnClick's Finally clears again, so one click does
''' not depend on the previous one except through configuration values and m_threshold.
''' </summary>
<ComClass(GenerateProject.ClassId, GenerateProject.InterfaceId, GenerateProject.EventsId)> _
Public NotInheritable Class GenerateProject
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "D9F41493-70A2-4EB5-9EDF-224AA0568F7B" 'Command CLSID
    Public Const InterfaceId As String = "CC75E492-0D64-4BFC-839E-FB6E5F6D53DE" 'Command Interface Id
    Public Const EventsId As String = "B53A50C7-7C92-4B07-BA7B-D2767BCEC464"     'Event Interface Id
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly. It adds the class to the ArcMap commands
    ''' component category, which is how ArcMap finds the command; Unreg takes it out of that
    ''' category again.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the command
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Unregister the command
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Application hook saved by OnCreate. OnClick and both workers read the document, the window
    ''' handle for opening workspaces and the status bar through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Document, focus map, active view and graphics container, all refreshed at the start of
    ''' OnClick. OnClick later switches the focus map to the new project map, so
    ''' GenerateProjectLayersWk reads the document, map and view again before using them, while the
    ''' graphics container still belongs to the map that was active at the start.
    ''' </summary>
    Private m_doc As IMxDocument  'A ESRI.ArcGIS.ArcMapUI.MxDocument object
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_graphCon As IGraphicsContainer
    ''' <summary>
    ''' Created in OnClick, so both workers assume OnClick ran first; they call SetCursor(2) again
    ''' before each long step.
    ''' </summary>
    Private m_mousecursor As IMouseCursor 'Set mouse cursor to hourglass

    ''' <summary>
    ''' Helper instance made in the constructor and used for the preview graphic, layer expansion,
    ''' table copying and ID population; Shared members of the same class are called through the
    ''' class name instead.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions

    Private m_helpTopic As String
    ''' <summary>
    ''' Snap tolerance in cells set by OnCreate (5 when missing or non-numeric). GenerateProjectWk
    ''' multiplies it by the flow direction cell size to snap delineation points, and
    ''' GenerateProjectLayersWk by the flow accumulation cell size to snap copied project points
    ''' onto rivers.
    ''' </summary>
    Private m_snapCells As Integer
    ''' <summary>
    ''' Final project polygon set by GenerateProjectWk only after it has been saved on the project
    ''' area feature. GenerateProjectLayersWk uses its envelope as the map and analysis extent; both
    ''' that method's Finally and OnClick's Finally release it.
    ''' </summary>
    Private m_watershedGeom As IGeometry
    ''' <summary>
    ''' Grid of the project polygon made at the end of GenerateProjectWk. GenerateProjectLayersWk
    ''' uses it as the Con mask for the raw DEM, hydro DEM and flow direction clips and releases it
    ''' right after the third clip.
    ''' </summary>
    Private m_areaRaster As IRaster
    ''' <summary>
    ''' Shape copy of the project point being delineated. Each pass of the point loop overwrites it,
    ''' so after the loop it holds the last point visited, whatever its type.
    ''' </summary>
    Private m_outletPointGeom As IGeometry

    ''' <summary>
    ''' Full-extent rasters taken from the main project's resolved ApLayers by GenerateProjectWk.
    ''' OnClick builds the MainViewDEM layer from the raw DEM, GenerateProjectLayersWk clips all
    ''' five to the project area, and OnClick's Finally releases them after both workers are done.
    ''' </summary>
    Private m_rawDEMGeo As IGeoDataset
    Private m_hydroDEMGeo As IGeoDataset
    Private m_flowDirGeo As IGeoDataset
    Private m_flowAccGeo As IGeoDataset
    Private m_streamGeo As IGeoDataset
    ''' <summary>
    ''' Stream threshold chosen in GenerateProjectWk, either the saved value for Original Stream
    ''' Definition or the number typed into the threshold form. It is not reset between clicks, so
    ''' it keeps the previous value when neither path assigns one. GenerateProjectLayersWk uses it
    ''' for the stream grid, tags and the maximum area subdivision.
    ''' </summary>
    Private m_threshold As Double
    ''' <summary>
    ''' HydroID of the matched project area feature, set in GenerateProjectWk.
    ''' GenerateProjectLayersWp and GenerateProjectLayersWk append it to dataset and table names, so
    ''' project ID 12 gives Subbasin12, ProjectPoint12, River12 and BasinHeader12.
    ''' </summary>
    Private m_projectID As Long
    ''' <summary>
    ''' Main project's ProjectPoint ApLayer kept by GenerateProjectWk, because
    ''' GenerateProjectLayersWk gets a different projApLayers and still needs the source points and
    ''' their field indexes.
    ''' </summary>
    Private m_projectPointApLayer As ApLayer

    ''' <summary>
    ''' Creates the helper before OnCreate, so every later method can rely on it.
    ''' </summary>
    Public Sub New()

        m_hmsFunctions = New HMSFunctions

    End Sub

    ''' <summary>
    ''' Reads the help topic and the snap tolerance, measured in cells, from the GARNEMEX-GeoHMS
    ''' configuration.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' ArcMap passes the application as the hook; the assignment casts it to IApplication.
        m_app = hook

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory 'localize text
        m_caption = "Generate Project" 'localize text 
        m_message = "Generate Project" 'localize text
        ' Category and caption joined by an underscore form the unique command name, so a category
        ' X and the caption Generate Project give X_Generate Project.
        m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        m_toolTip = m_caption

        ' Loads the configuration before the parameters below are read. The return value is
        ' ignored here; OnClick loads it again and stops there if it fails.
        initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        ' Help topic from the GenerateProject parameters, falling back to the caption when empty;
        ' whatever is read, the assignment that follows sets the topic that both wrappers turn
        ' into the help link anchor.
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsHelpTopic), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        m_helpTopic = "Start New Project"
        ' Snap tolerance parsing: an empty value becomes 5, a non-numeric one such as abc also
        ' becomes 5, and a numeric string goes through CInt, so 4 stays 4 and 2.6 becomes 3.
        Dim snapCellsStr As String = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "SnapToleranceNumCells", "", "")
        snapCellsStr = IIf(snapCellsStr = "", 5, snapCellsStr)
        snapCellsStr = IIf(IsNumeric(snapCellsStr), snapCellsStr, 5)
        m_snapCells = CInt(snapCellsStr)

    End Sub

    ''' <summary>
    ''' Checks the preconditions, runs the delineation wrapper, creates the project map with its
    ''' vector and raster workspaces, stores their locations in the configuration and runs the layer
    ''' wrapper. Each stage ends the click on a non-empty message, which is shown unless it equals
    ''' 20000. The Finally releases the raster and geometry fields on every exit.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim fwsRawDEM As IFeatureWorkspace
        Dim fwsTables As IFeatureWorkspace
        Dim fGdbElevOK As Boolean
        Dim currRasterCanWrite As Boolean
        Dim projectName As String
        Dim vectorXmlDoc As XmlDocument

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_map.Expanded = False '(this is usually a default )
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer
            ' The wait cursor is set here for the checks and the first wrapper; the workers set it
            ' again before their long steps.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2) 'Set mouse to 'wait'
            Dim nonBlockExcpMssg As String = ""
            ' The document has to be saved before a project can be generated; otherwise the user
            ' is told and nothing else runs.
            If apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) = False Then
                nonBlockExcpMssg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(nonBlockExcpMssg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Reloads the configuration on every click so changes made since OnCreate are used; a
            ' failure ends the command before anything is created.
            If initConfig("BrinoDor.xml", False, "Ap", 0, "") = False Then
                nonBlockExcpMssg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(nonBlockExcpMssg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' newProjectForm supplies the project name, method, description and location choice
            ' that both workers read, so without it there is nothing to build.
            If newProjectForm Is Nothing Then
                MsgBox("No new project defined, start a new project and try again!")
                Exit Sub
            End If

            'Call the wrapper code
            Write2Log("GenerateProjectWp starts.", True, -1, True, "")
            ' Runs the delineation. On success the raster and geometry fields are filled, the
            ' project polygon is saved and the message stays empty. A non-empty message ends the
            ' click here, shown unless it is the 20000 marker returned when the user declines the
            ' preview.
            GenerateProjectWp(nonBlockExcpMssg)
            If nonBlockExcpMssg <> "" Then
                If nonBlockExcpMssg <> CStr(20000) Then
                    MsgBox(nonBlockExcpMssg, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

            'Create new map document for the project and rename main /subproject RawDEM
            projectName = newProjectForm.cboProjectName.Text
            ' The project name becomes the new map's name, so an existing element with that name
            ' stops the command before any map is created; the project polygon saved by the first
            ' wrapper stays saved.
            If apProgMgr.pUtils.ElementNameExist(m_doc, projectName) = True Then
                Dim existMessage As String = projectName & " already exists. Please remove the project and try again!"
                MsgBox(existMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Creates the project map and makes it the active view. m_map is read back from
            ' FocusMap, so everything after this, including GenerateProjectLayersWk, works on the
            ' new map.
            apProgMgr.pUtils.CreateMap(m_doc, projectName, True, projectName)
            m_map = apProgMgr.pUtils.GetMapByName(m_doc, projectName)
            m_doc.ActiveView = m_map
            m_doc.UpdateContents()
            m_map = m_doc.FocusMap

            ' Map element name of the new map, used as the base name of the sub-project
            ' geodatabase and raster folder and as the key under which their locations are stored.
            Dim mapElementNameStr As String = apProgMgr.pUtils.GetMapElementName(m_doc, projectName, Nothing)
            ' MainViewDEM is a hidden layer on the full, unclipped raw DEM added to the new map;
            ' GenerateProjectLayersWp lists MainViewDEM as its first ApLayer.
            Dim mainDemRasterLayer As IRasterLayer = New RasterLayer
            mainDemRasterLayer.CreateFromRaster(CType(m_rawDEMGeo, IRaster))
            mainDemRasterLayer.Visible = False
            mainDemRasterLayer.Name = "MainViewDEM"
            m_hmsFunctions.ExpandLayer(mainDemRasterLayer, False)
            apProgMgr.pUtils.AddLayer(m_app, mainDemRasterLayer)

            'Define subproject target location
            Dim subProjectTargetPath As String
            Dim subProjectTargetVectorLocation As String
            Dim subProjectWorkspace As IWorkspace
            ' Outside: the sub-project gets its own geodatabase in the folder chosen on the form,
            ' with unique ID tables created in it. Inside: it reuses the vector location already
            ' stored for the new map and that location's folder.
            If newProjectForm.rdoOutside.Checked Then
                ' Set variable to open a new database connection to create subproject feature classes
                subProjectTargetPath = newProjectForm.SubProjectTargetPath
                ' Ensures a trailing backslash so names can be appended directly; for example
                ' ...\proj becomes ...\proj\ and ...\proj\ is left as it is.
                subProjectTargetPath = IIf(Right(subProjectTargetPath, 1) = "\", subProjectTargetPath, subProjectTargetPath & "\")
                Dim vectorLocationType As XmlNode = Nothing
                Dim isFileGDBWorkspace As Boolean = False
                vectorXmlDoc = apProgMgr.XMLMgr.XMLDoc
                ' Vector location type from the program parameters. A missing node or the value 1
                ' selects a file geodatabase (.gdb); any other numeric value selects a personal
                ' geodatabase (.mdb). A non-numeric value makes CDbl throw into the outer Catch.
                vectorLocationType = vectorXmlDoc.SelectSingleNode("FrameworkConfig/GeoHMSConfig/ProgParams/LocationType/Vector[@Name='Vector']")
                If vectorLocationType Is Nothing Then
                    isFileGDBWorkspace = True
                Else
                    If CDbl(vectorLocationType.InnerXml) = 1 Then
                        isFileGDBWorkspace = True
                    End If
                End If
                vectorXmlDoc = Nothing
                If isFileGDBWorkspace Then
                    subProjectTargetVectorLocation = subProjectTargetPath & mapElementNameStr & ".gdb"
                    subProjectWorkspace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(subProjectTargetPath, mapElementNameStr, 0, fGdbElevOK, Nothing, True)
                Else
                    subProjectTargetVectorLocation = subProjectTargetPath & mapElementNameStr & ".mdb"
                    subProjectWorkspace = apProgMgr.pUtils.CreateMDBWorkSpace(mapElementNameStr, fGdbElevOK, subProjectTargetPath)
                End If

                ' Create LuHGID Table
                apProgMgr.CreateUniqueIdTables(subProjectWorkspace, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApCPPModuleName), pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApCppModuleExtensionName), "LAYERKEY", "HYDROID", "LAYERNAME", "")
                ' Records under the project name that this sub-project lives outside the main
                ' project (0); the other branch stores 1.
                apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "InsideMain", "0", projectName)
            Else
                subProjectTargetVectorLocation = apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
                ' The folder is everything up to and including the last backslash, so
                ' ...\work\main.gdb gives ...\work\; with no backslash InStrRev returns 0 and the
                ' folder is empty.
                subProjectTargetPath = Left(subProjectTargetVectorLocation, InStrRev(subProjectTargetVectorLocation, "\"))
                apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "InsideMain", "1", projectName)
            End If

            Try
                ' Creates the target folder when needed; any exception is swallowed, and the
                ' workspace opens that follow decide whether the path is usable.
                MakeSureDirectoryPathExists(subProjectTargetPath)
            Catch ex As Exception
            End Try

            ' Opens the main project's vector workspace and the sub-project's, then copies all
            ' attribute domains from the first to the second, so fields created or copied later
            ' can refer to the same domains.
            Dim sourceViewName As String = HMSConfig.MainProjectViewName
            Dim sourceVectorLocation As String = apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, sourceViewName)
            Dim ws As IWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(sourceVectorLocation, m_app.hWnd)
            fwsRawDEM = ws

            ' Reopens the sub-project workspace from its path, which also covers the inside case
            ' where no workspace object was created above.
            subProjectWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(subProjectTargetVectorLocation, m_app.hWnd)
            fwsTables = subProjectWorkspace
            ApFunctions.CopyAllDomains(fwsRawDEM, fwsTables)

            ' The vector location, and below it the raster location, are stored under the new map
            ' element name before GenerateProjectLayersWp resolves the sub-project layers for that
            ' map.
            apProgMgr.SetVectorLocation(HMSConfig.HMSConfigNodeName, subProjectTargetVectorLocation, mapElementNameStr)

            ' Raster Workspace
            Dim pRasterWorkspace As IRasterWorkspace = apProgMgr.pUtils.CreateRasterWorkspace(subProjectTargetPath & mapElementNameStr, currRasterCanWrite)
            ' Raster output goes into a folder named after the map element inside the target
            ' folder, so ...\work\ and the name P1 give ...\work\P1.
            apProgMgr.SetRasterLocation(HMSConfig.HMSConfigNodeName, subProjectTargetPath, mapElementNameStr)

            'Call the wrapper code
            Write2Log("generating projectLayersWP starts.", True, -1, True, "")
            ' Builds all sub-project layers. On success it returns the completion text in
            ' nonBlockExcpMssg, so the message box below appears after success as well as after
            ' failure.
            GenerateProjectLayersWp(nonBlockExcpMssg)
            ' The table of contents is switched to its first view and refreshed before the message
            ' check, so this happens whatever the outcome.
            Dim ctView As IContentsView = m_doc.ContentsView(0)
            m_doc.CurrentContentsView = ctView
            m_doc.UpdateContents()
            If nonBlockExcpMssg <> "" Then
                If nonBlockExcpMssg <> CStr(20000) Then
                    MsgBox(nonBlockExcpMssg, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

        Catch ex As Exception
            ' Only an exception carrying the 20000 marker is treated as a cancel. Instead of a
            ' message, the main view is activated, the project map is removed from the document
            ' and its node is removed from the map views configuration; any error during this
            ' rollback is ignored. Other exceptions are only shown.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Else
                Try
                    Dim pMapDelete As IMap = apProgMgr.pUtils.GetMapByName(m_doc, HMSConfig.MainProjectViewName)
                    m_doc.ActiveView = pMapDelete
                    pMapDelete = apProgMgr.pUtils.GetMapByName(m_doc, projectName)
                    If Not pMapDelete Is Nothing Then
                        m_doc.Maps.Remove(pMapDelete)
                        m_doc.UpdateContents()
                    End If
                    Dim mapViewsNode As XmlNode = apProgMgr.GetMapViewsNode(HMSConfig.HMSConfigNodeName)
                    Dim removeMapNode As XmlNode = apProgMgr.XMLMgr.GetChildNodeByName(mapViewsNode, projectName, True)
                    mapViewsNode.RemoveChild(removeMapNode)
                Catch ex2 As Exception
                End Try
            End If
        Finally
            ' Releases the rasters and geometries the workers left in the fields. This runs on
            ' every exit, including the early Exit Sub returns, so a failed run does not keep the
            ' source datasets referenced.
            If Not m_rawDEMGeo Is Nothing Then
                Marshal.ReleaseComObject(m_rawDEMGeo)
                m_rawDEMGeo = Nothing
            End If
            If Not m_hydroDEMGeo Is Nothing Then
                Marshal.ReleaseComObject(m_hydroDEMGeo)
                m_hydroDEMGeo = Nothing
            End If
            If Not m_flowDirGeo Is Nothing Then
                Marshal.ReleaseComObject(m_flowDirGeo)
                m_flowDirGeo = Nothing
            End If
            If Not m_flowAccGeo Is Nothing Then
                Marshal.ReleaseComObject(m_flowAccGeo)
                m_flowAccGeo = Nothing
            End If
            If Not m_streamGeo Is Nothing Then
                Marshal.ReleaseComObject(m_streamGeo)
                m_streamGeo = Nothing
            End If
            vectorXmlDoc = Nothing
            If Not m_areaRaster Is Nothing Then
                Marshal.ReleaseComObject(m_areaRaster)
                m_areaRaster = Nothing
            End If
            If Not m_watershedGeom Is Nothing Then
                Marshal.ReleaseComObject(m_watershedGeom)
                m_watershedGeom = Nothing
            End If
            If Not m_outletPointGeom Is Nothing Then
                Marshal.ReleaseComObject(m_outletPointGeom)
                m_outletPointGeom = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Describes the main project's inputs as ApLayers: six rasters and the Catchment,
    ''' AdjointCatchment, ProjectArea and ProjectPoint layers with their fields. apProgMgr resolves
    ''' them to real layers and the result is passed to GenerateProjectWk. Errors are returned in
    ''' exMessage; the function result is set only in the Catch.
    ''' </summary>
    Private Function GenerateProjectWp(ByRef exMessage As String) As String
        Try
            Dim projApLayers As New ApLayers
            Dim pApFields As ApFields
            Dim pField As ApField
            Dim pApLayer As ApLayer

            ' Each ApLayer is stored under its tag name, and GenerateProjectWk looks them up by
            ' these exact tag names, so renaming one here breaks the lookup there.
            pApLayer = projApLayers.Create("RawDEM", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = projApLayers.Create("HydroDEM", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = projApLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = projApLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = projApLayers.Create("StreamGrid", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = projApLayers.Create("StreamLink", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' Catchment
            pApLayer = projApLayers.Create("Catchment", True, ApLayer.ApLayerType.ApVectorType)
            ' Fields are added to the layer's ApFields and the collection is assigned back to the
            ' layer before the layer joins projApLayers; the same pattern repeats for every vector
            ' layer.
            pApFields = pApLayer.Fields
            pField = pApFields.Create("GRIDID", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' Adjoint Catchment
            pApLayer = projApLayers.Create("AdjointCatchment", True, ApLayer.ApLayerType.ApVectorType)
            pApFields = pApLayer.Fields
            pField = pApFields.Create("GRIDID", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            'Project Area
            pApLayer = projApLayers.Create("ProjectArea", True, ApLayer.ApLayerType.ApVectorType)
            pApFields = pApLayer.Fields
            ' HYDROID, NAME and ISDONE are the fields GenerateProjectWk uses: it finds the project
            ' by NAME, takes HYDROID as the project ID and sets ISDONE to 1 after saving the
            ' polygon.
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("NAME", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)


            ' Project Point
            pApLayer = projApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.ApVectorType)
            pApFields = pApLayer.Fields

            ' TYPE separates outlets (0) from inlets (1) in GenerateProjectWk's point loop, and
            ' PROJECTID links each point to a project area's HydroID.
            pField = pApFields.Create("TYPE", ApField.ApFieldMustExist.No, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("HYELEMTYPE", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("PROJECTID", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("ISINTERACTIVE", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("NAME", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("DESCRIPTION", ApField.ApFieldMustExist.No)
            pApFields.Add(pField, pField.TagName)

            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            Dim resultCollection As dCollection = Nothing
            Dim funcCollection As dCollection

            ' Copies the ApLayers node for the current map from HydroConfig into the node named by
            ' HMSConfig.HMSConfigNodeName before resolution; the source and target map names are
            ' the same.
            Dim sourceMapNameStr As String = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)
            HMSFunctions.try2CopyApLayersNode("HydroConfig", HMSConfig.HMSConfigNodeName, projApLayers, sourceMapNameStr, sourceMapNameStr, "", True)
            funcCollection = New dCollection

            ' funcCollection carries the settings for the layer resolution, each keyed by a
            ' resource string: caption, help link, help topic, debug level, target view and
            ' configuration node.
            funcCollection.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsCaption))
            ' The help link is the help file path followed by a page anchor built from the trimmed
            ' topic with spaces replaced, so Start New Project becomes #Start_New_Project.
            funcCollection.Add(AppPath() & helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsHelpFile))
            funcCollection.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsHelpTopic))
            funcCollection.Add(ProgDebugLevel, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApProgParamDebugLevel))
            funcCollection.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncParamTargetView))
            funcCollection.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncParamHydroConfigNode))

            ' Nothing means no definition could be obtained. Otherwise element 0 holds the
            ' resolved ApLayers and element 1 an ApError when resolution failed.
            resultCollection = apProgMgr.GetApLayersByCollection(projApLayers, funcCollection)
            If resultCollection Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Function
            End If

            projApLayers = resultCollection.GetValue(0)
            ' No layers and no error leave the Try without calling the worker and with exMessage
            ' unchanged.
            If projApLayers Is Nothing Then
                Dim pError As ApError
                pError = resultCollection.GetValue(1)
                If pError Is Nothing Then
                    Exit Try
                Else
                    exMessage = pError.Message
                    Exit Function
                End If
            End If


            ' The resolved collection replaces projApLayers, so the worker reads layers whose
            ' pLayer is already set.
            GenerateProjectWk(projApLayers, exMessage)

        Catch ex As Exception
            exMessage = ex.ToString
            GenerateProjectWp = exMessage
        End Try

    End Function

    ''' <summary>
    ''' Delineates the project area from its points, shows it for confirmation, obtains a threshold,
    ''' saves the polygon on the project area feature and rasterizes it. On success exMessage stays
    ''' empty and the source rasters, m_watershedGeom, m_areaRaster, m_projectID and
    ''' m_projectPointApLayer are set for GenerateProjectLayersWk. Every early return leaves a
    ''' message except the form cancel, and the Finally cleans up on all paths.
    ''' </summary>
    Private Function GenerateProjectWk(ByRef projApLayers As ApLayers, ByRef exMessage As String) As String
        Dim projectCursor As IFeatureCursor = Nothing
        Dim projectPointCursor As IFeatureCursor = Nothing
        Dim wshBoundaryIGeom As IGeometry = Nothing
        Dim wshBoundaryProjectPoints As IGeometry = Nothing
        Dim wshBoundaryTopoOp As ITopologicalOperator2 = Nothing
        Dim progressBar As IProgressDialog2 = Nothing
        Dim pStepPro As IStepProgressor = Nothing
        Dim pRasterAnalysisEnvironment As IRasterAnalysisEnvironment = Nothing
        Dim areaWorkspace As IWorkspace = Nothing
        ' i counts outlet points and j inlet points; both start at 0.
        Dim i, j As Long

        Try
            Dim catchmentApLayer As ApLayer
            Dim catchmentFeaClass As IFeatureClass
            Dim catchmentFeaLay As IFeatureLayer

            Dim adjointCatchmentApLayer As ApLayer
            Dim adjCatchmentFeaClass As IFeatureClass
            Dim adjCatchmentFeaLay As IFeatureLayer

            Dim projectPointApLayer As ApLayer
            Dim projectPointFeaClass As IFeatureClass
            Dim projectPointFeaLay As IFeatureLayer

            Dim projectAreaApLayer As ApLayer
            Dim projectAreaFeaClass As IFeatureClass
            Dim projectAreaFeaLaye As IFeatureLayer

            Dim field As ApField

            Dim projectQueryFilter As IQueryFilter
            Dim projectFeature As IFeature

            Dim projectPointQueryFilter As IQueryFilter
            Dim projectPointFeature As IFeature

            Dim wshBoundaryGeo As IGeometry
            Dim wshBoundaryArea As IArea
            Dim wshBoundaryTempGeom As IGeometry

            Dim pPnt As IPoint

            'Get the aplayers
            Dim pRawDEMApLayer As ApLayer = projApLayers.GetApLayerByTagName("RawDEM")
            Dim pRawDEMRasterLayer As IRasterLayer
            pRawDEMRasterLayer = pRawDEMApLayer.pLayer
            m_rawDEMGeo = pRawDEMRasterLayer.Raster

            Dim pHdemRasterLayer As IRasterLayer

            Dim pHdemApLayer As ApLayer = projApLayers.GetApLayerByTagName("HydroDEM")
            pHdemRasterLayer = pHdemApLayer.pLayer

            m_hydroDEMGeo = pHdemRasterLayer.Raster

            Dim pFlowDirGridApLayer As ApLayer = projApLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pFlowDirGridRasterLayer As IRasterLayer = pFlowDirGridApLayer.pLayer
            Dim pFlowDirection As IGeoDataset

            pFlowDirection = pFlowDirGridRasterLayer.Raster
            m_flowDirGeo = pFlowDirection

            Dim pFlowAccGeoDataset As IGeoDataset
            Dim pFlowAccGridApLayer As ApLayer = projApLayers.GetApLayerByTagName("FlowAccGrid")
            Dim pFlowAccGridRasterLayer As IRasterLayer = pFlowAccGridApLayer.pLayer
            pFlowAccGeoDataset = pFlowAccGridRasterLayer.Raster
            m_flowAccGeo = pFlowAccGeoDataset

            ' Define stream grid name
            Dim pStreamGridApLayer As ApLayer = projApLayers.GetApLayerByTagName("StreamGrid")
            Dim pStreamGridRasterLayer As IRasterLayer = pStreamGridApLayer.pLayer
            Dim pStreamGeoDataset As IGeoDataset = pStreamGridRasterLayer.Raster
            m_streamGeo = pStreamGeoDataset
            Dim sStreamLinkApLayer As ApLayer = projApLayers.GetApLayerByTagName("StreamLink")
            ' SnapStreamGrid is added as a second ApLayer pointing at the StreamLink layer, so the
            ' projApLayers passed to DelineateWatershed contains it.
            Dim pSnapStreamGridApLayer As ApLayer = projApLayers.Create("SnapStreamGrid", True)
            pSnapStreamGridApLayer.pLayer = sStreamLinkApLayer.pLayer
            projApLayers.Add(pSnapStreamGridApLayer, pSnapStreamGridApLayer.TagName)

            Dim pStreamGridRastLayer As IRasterLayer = pStreamGridApLayer.pLayer

            ' Assign Catchment Variable
            catchmentApLayer = projApLayers.GetApLayerByTagName("Catchment")
            catchmentFeaLay = catchmentApLayer.pLayer
            catchmentFeaClass = catchmentFeaLay.FeatureClass

            'Assign Adjoint Catchment Variable
            adjointCatchmentApLayer = projApLayers.GetApLayerByTagName("AdjointCatchment")
            adjCatchmentFeaLay = adjointCatchmentApLayer.pLayer
            adjCatchmentFeaClass = adjCatchmentFeaLay.FeatureClass

            ' Assign Project Point Variable
            projectPointApLayer = projApLayers.GetApLayerByTagName("ProjectPoint")
            ' Kept in a field because GenerateProjectLayersWk reads the source project points
            ' through it.
            m_projectPointApLayer = projectPointApLayer

            projectPointFeaLay = projectPointApLayer.pLayer
            projectPointFeaClass = projectPointFeaLay.FeatureClass

            'Assign Project Area Variable
            projectAreaApLayer = projApLayers.GetApLayerByTagName("ProjectArea")
            projectAreaFeaLaye = projectAreaApLayer.pLayer
            projectAreaFeaClass = projectAreaFeaLaye.FeatureClass

            ' Assign  project point type field to a variable (used in cursors below)
            field = projectPointApLayer.Fields.GetApFieldByTagName("TYPE")

            Dim projPntTypeFldIndex As Integer
            projPntTypeFldIndex = projectPointFeaClass.FindField(field.Name)

            'Find the project area by its name
            field = projectAreaApLayer.Fields.GetApFieldByTagName("NAME")
            projectQueryFilter = New QueryFilter
            Dim projNameOrID As String
            projNameOrID = CStr(newProjectForm.cboProjectName.Text)

            ' Finds the project area whose NAME equals the project chosen on the form. Single
            ' quotes are doubled for the SQL literal, so Mill's Creek becomes 'Mill''s Creek'.
            ' Only the first match is used.
            projectQueryFilter.WhereClause = field.Name & " = '" & Replace(projNameOrID, "'", "''") & "'"
            projectCursor = projectAreaFeaClass.Search(projectQueryFilter, False)
            projectFeature = projectCursor.NextFeature()
            If projectFeature Is Nothing Then
                exMessage = "Project area does not exist. Create a new project and try again!"
                Exit Function
            End If

            Dim prjNameFldIndex As Long
            'Get project hydro id field index 
            field = projectAreaApLayer.Fields.GetApFieldByTagName("HYDROID")
            prjNameFldIndex = projectAreaFeaClass.FindField(field.Name)

            ' A Null HydroID leaves nothing to match project points against, so the run stops.
            If IsDBNull(projectFeature.Value(prjNameFldIndex)) Then
                exMessage = "HydroID of the project area is Null!"
                Exit Function
            End If

            ' Query project points by project id
            field = projectPointApLayer.Fields.GetApFieldByTagName("PROJECTID")

            projectPointQueryFilter = New QueryFilter
            ' Points belong to the project when PROJECTID equals the area's HydroID; the value is
            ' inserted unquoted, for example PROJECTID = 12.
            projectPointQueryFilter.WhereClause = field.Name & " = " & projectFeature.Value(prjNameFldIndex)
            projectPointCursor = projectPointFeaClass.Search(projectPointQueryFilter, False)
            projectPointFeature = projectPointCursor.NextFeature

            ' The ID is stored both in HMSConfig.ProjectID and as the ActiveProjectID parameter.
            ' GenerateProjectLayersWp reads ActiveProjectID back, and the project point copy in
            ' GenerateProjectLayersWk filters on HMSConfig.ProjectID.
            m_projectID = projectFeature.Value(prjNameFldIndex)
            If Not IsDBNull(m_projectID) Then
                HMSConfig.ProjectID = m_projectID
                apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", CStr(m_projectID), "")
            End If

            ' At least one project point is required. The check comes after the ID is stored, so
            ' the ID is saved even when no point matches.
            If projectPointFeature Is Nothing Then
                exMessage = "Project area does not have matching project points!"
                Exit Function
            End If

            Dim identify As IIdentify
            ' Identify on the flow direction layer tells, for each point, whether it falls inside
            ' the data.
            identify = pFlowDirGridRasterLayer

            ' Open the catchment workspace
            areaWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(catchmentApLayer.TargetLocation, m_app.hWnd)

            'Get the catchment field name
            Dim fldGridId As ApField = catchmentApLayer.Fields.GetApFieldByTagName("GRIDID")
            Dim fldAdjCatchGridId As ApField = adjointCatchmentApLayer.Fields.GetApFieldByTagName("GRIDID")

            ' Resets the raster analysis environment from the raw DEM. A non-empty exMessage ends
            ' the method before anything is drawn or written.
            pRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(m_rawDEMGeo, exMessage, Nothing)
            If exMessage <> "" Then
                GenerateProjectWk = exMessage
                Exit Function
            Else
                pRasterAnalysisEnvironment.SetAsNewDefaultEnvironment()
            End If
            Dim cellSize As Object
            Dim snapCellSize As Double
            Dim rasterProperties As IRasterProps
            rasterProperties = pFlowDirection
            ' Cell size is the mean of the X and Y cell sizes of the flow direction raster, and
            ' the snap distance is that times m_snapCells; for example 30 and 30 with 5 cells give
            ' 150 map units.
            cellSize = (rasterProperties.MeanCellSize.X + rasterProperties.MeanCellSize.Y) / 2
            snapCellSize = cellSize * m_snapCells
            ' Progress Dialog
            Dim progressDlgFact As IProgressDialogFactory
            progressDlgFact = New ProgressDialogFactory
            ' Progress runs from 0 to 2 in steps of 1: one step before the point loop and one
            ' after it.
            progressBar = progressDlgFact.Create(Nothing, 0)
            progressBar.Title = m_caption
            pStepPro = progressBar
            pStepPro.MinRange = 0
            pStepPro.MaxRange = 2
            pStepPro.StepValue = 1

            pStepPro.Step()
            pStepPro.Message = "Delineating at inlets/outlets"
            progressBar.Animation = esriProgressAnimationTypes.esriProgressSpiral

            System.Threading.Thread.Sleep(100)

            ' Get selected point in the project point layer

            Do Until projectPointFeature Is Nothing
                ' Each matching project point is visited once. A point for which Identify returns
                ' Nothing is skipped without delineation; a point whose first identify result
                ' reads NoData stops the whole run.
                pPnt = projectPointFeature.Shape

                Dim pFlowDirIdBFArray As ESRI.ArcGIS.esriSystem.IArray
                pFlowDirIdBFArray = identify.Identify(pPnt)

                ' If it is not located outside of a data domain,
                If Not pFlowDirIdBFArray Is Nothing Then
                    Dim pRsIdentifyObj As IRasterIdentifyObj
                    pRsIdentifyObj = pFlowDirIdBFArray.Element(0)

                    If pRsIdentifyObj.MapTip = "NoData" Then
                        exMessage = "Project point(s) is outside of the data domain!"
                        Exit Function
                    End If

                    m_outletPointGeom = projectPointFeature.ShapeCopy

                    ' For Project Outlet Point
                    If projectPointFeature.Value(projPntTypeFldIndex) = 0 Then
                        ' Outlet (TYPE 0): the watershed above the point is delineated, snapping
                        ' within snapCellSize, and its POURWSH entry is the polygon. A second
                        ' outlet ends the run, so exactly one outlet is accepted.
                        m_mousecursor.SetCursor(2)
                        Dim bFWshBoundaryProDic As dCollection
                        bFWshBoundaryProDic = ArcHydroOp.DelineateWatershed(CType(m_outletPointGeom, IPoint), projApLayers, "", "", snapCellSize, 0, ProgDebugLevel, Nothing, Nothing, exMessage)
                        If bFWshBoundaryProDic Is Nothing Then
                            If exMessage = "" Then
                                exMessage = "The delineation did not return any shape."
                            End If
                            Exit Function
                        End If

                        m_mousecursor.SetCursor(2)
                        wshBoundaryIGeom = bFWshBoundaryProDic.GetValue("POURWSH")
                        i = i + 1

                        If i > 1 Then
                            exMessage = "More than one outlet point found!"
                            Exit Function
                        End If

                    End If

                    ' For inlet points
                    If projectPointFeature.Value(projPntTypeFldIndex) = 1 Then
                        ' Inlet (TYPE 1): each inlet's watershed is unioned into
                        ' wshBoundaryTopoOp, the first one seeding it directly, so three inlets
                        ' give the union of their three polygons.
                        m_mousecursor.SetCursor(2)
                        Dim bFWshBoundaryProDic As dCollection
                        bFWshBoundaryProDic = ArcHydroOp.DelineateWatershed(CType(m_outletPointGeom, IPoint), projApLayers, "", "", snapCellSize, 0, ProgDebugLevel, Nothing, Nothing, exMessage)
                        If bFWshBoundaryProDic Is Nothing Then
                            If exMessage = "" Then
                                exMessage = "The delineation did not return any shape."
                            End If
                            Exit Function
                        End If

                        wshBoundaryTempGeom = bFWshBoundaryProDic.GetValue("POURWSH")
                        If j = 0 Then
                            wshBoundaryTopoOp = wshBoundaryTempGeom
                        Else
                            Dim tempGeom As IGeometry
                            tempGeom = wshBoundaryTopoOp.Union(wshBoundaryTempGeom)
                            wshBoundaryTopoOp = tempGeom
                        End If
                        j = j + 1

                    End If
                End If
                projectPointFeature = projectPointCursor.NextFeature

            Loop

            ' Progress is closed after the loop and the variables cleared, so the Finally's
            ' Nothing checks skip them.
            pStepPro.Step()
            pStepPro.Hide()
            pStepPro = Nothing
            progressBar.HideDialog()
            progressBar = Nothing

            ' The inlet union is simplified before it is compared with the outlet watershed;
            ' Nothing back stops the run.
            If Not wshBoundaryTopoOp Is Nothing Then
                wshBoundaryTempGeom = wshBoundaryTopoOp
                wshBoundaryProjectPoints = HMSFunctions.SimplifyGeometry(wshBoundaryTempGeom)
                If wshBoundaryProjectPoints Is Nothing Then
                    exMessage = "Problem with geometry simplification!"
                    Exit Function
                End If
            End If

            ' An outlet watershed is required even when inlets exist.
            If wshBoundaryIGeom Is Nothing Then
                exMessage = "Watershed could not be delineated from the outlet point!"
                Exit Function
            End If

            ' Without inlets the outlet watershed becomes the project area. Inlets that touch or
            ' overlap it are cut out of it, provided their area is not larger than the outlet
            ' area. Inlets disjoint from it only produce a warning and are left out.
            If wshBoundaryProjectPoints Is Nothing Then
                wshBoundaryGeo = wshBoundaryIGeom
            Else
                ' Check if watershed delineated from the inlet point is within delineated watershed boundary
                Dim wshBoundaryRelationOp As IRelationalOperator
                wshBoundaryRelationOp = wshBoundaryProjectPoints
                If wshBoundaryRelationOp.Disjoint(wshBoundaryIGeom) = False Then

                    Dim area1 As IArea
                    Dim area2 As IArea
                    area1 = wshBoundaryProjectPoints
                    area2 = wshBoundaryIGeom
                    ' Example: an inlet area of 40 against an outlet area of 100 passes and the
                    ' Difference leaves the outlet polygon minus the overlap; 120 against 100
                    ' stops the run.
                    If area1.Area > area2.Area Then
                        exMessage = "Watershed delineated from the inlet point(s) is larger than the outlet watershed!"
                        Exit Function
                    End If

                    wshBoundaryTopoOp = wshBoundaryIGeom
                    wshBoundaryGeo = wshBoundaryTopoOp.Difference(wshBoundaryProjectPoints)
                Else
                    Dim warnMessage As String
                    warnMessage = "Watershed delineated from the inlet point(s) is not intersecting the outlet watershed!"
                    warnMessage = warnMessage & vbCrLf & "Watershed delineated from outlet point only."
                    MsgBox(warnMessage, MsgBoxStyle.Information, m_caption)
                    wshBoundaryGeo = wshBoundaryIGeom
                End If
            End If
            ' The resulting polygon goes through the same simplification; Nothing back means
            ' failure.
            wshBoundaryGeo = HMSFunctions.SimplifyGeometry(wshBoundaryGeo)
            If wshBoundaryGeo Is Nothing Then
                exMessage = "Problem with geometry simplification!"
                Exit Function
            End If

            ' Draw the watershed boundary graphic 
            Dim pRgbColor As IRgbColor
            ' Preview: a blue outline of width 2 with a blue diagonal cross fill. The view zooms
            ' to the polygon's envelope scaled by 1.2 about its centre, so 1000 by 500 becomes
            ' 1200 by 600.
            pRgbColor = apProgMgr.pUtils.GetRGBColor(0, 0, 255)
            Dim element As IElement
            element = m_hmsFunctions.CreatePolygonElement(wshBoundaryGeo, esriSimpleLineStyle.esriSLSSolid, 2, pRgbColor, esriSimpleFillStyle.esriSFSDiagonalCross, pRgbColor)

            Dim envelop As IEnvelope

            envelop = wshBoundaryGeo.Envelope
            envelop.Expand(1.2, 1.2, True)
            m_activeview.Extent = envelop

            ' Any earlier preview named DelineationWsh is removed first so only one is shown; the
            ' Finally removes this one too, so it lasts only until the method returns.
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "DelineationWsh")
            m_hmsFunctions.SetElementName(element, "DelineationWsh")
            m_graphCon.AddElement(element, 0)
            m_activeview.Refresh()

            rasterProperties = pFlowAccGeoDataset
            ' The size check uses the flow accumulation cell size: area divided by cell size
            ' squared must be at least 100. With 30 m cells, 80,000 m² is about 89 cells and is
            ' rejected, while 90,000 m² is exactly 100 and passes.
            cellSize = (rasterProperties.MeanCellSize.X + rasterProperties.MeanCellSize.Y) / 2
            ' Project area must cover at least 100 cells (i.e. 10 by 10)
            wshBoundaryArea = wshBoundaryGeo
            If wshBoundaryArea.Area / cellSize ^ 2 < 100 Then
                exMessage = "Delineated project area is too small. Try snapping on to a stream!"
                Exit Function
            End If


            Dim msgBoxRes As MsgBoxResult
            ' Declining returns the 20000 marker, on which OnClick ends without a message. Nothing
            ' has been written to the geodatabase at this point.
            msgBoxRes = MsgBox("Do you want to create a project for the area shown?", MsgBoxStyle.YesNo, m_caption)

            If msgBoxRes = MsgBoxResult.No Then
                exMessage = CStr(20000)
                Exit Function
            End If

            ' Original stream definition
            If StrComp(newProjectForm.cboMethod.Text, "Original Stream Definition", vbTextCompare) = 0 Then
                Dim threshold As String
                threshold = pStreamGridApLayer.GetTagValue("Threshold")

                If IsNumeric(threshold) = False Then
                    ' Get the recently saved threshold number
                    Dim mapElNameStr As String = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)
                    Dim hydroConfignode As XmlNode = apProgMgr.GetMapViewsNode(HMSConfig.C_HydroConfigNodeName)
                    Dim stringPath As String = apProgMgr.XMLMgr.GetFullPath(hydroConfignode)
                    Dim streamGridApLayer As ApLayer = apProgMgr.GetApLayerByTagName("StreamGrid", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApModuleNameXpath), stringPath & "/" & mapElNameStr & "/ApLayers/ApLayer")
                    If Not streamGridApLayer Is Nothing Then
                        threshold = streamGridApLayer.GetTagValue("Threshold")
                        If IsNumeric(threshold) = True Then
                            m_threshold = CDbl(threshold)
                            ' Save threshold to all project level layers
                            Try
                                pStreamGridApLayer.SetTagValue("Threshold", threshold)
                                catchmentApLayer.SetTagValue("Threshold", threshold)
                                sStreamLinkApLayer.SetTagValue("Threshold", threshold)

                                hydroConfignode = apProgMgr.GetMapViewsNode(HMSConfig.HMSConfigNodeName)
                                stringPath = apProgMgr.XMLMgr.GetFullPath(hydroConfignode)

                                streamGridApLayer = apProgMgr.GetApLayerByTagName("River", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApModuleNameXpath), stringPath & "/" & mapElNameStr & "/ApLayers/ApLayer")
                                If Not streamGridApLayer Is Nothing Then
                                    streamGridApLayer.SetTagValue("Threshold", threshold)
                                End If

                                streamGridApLayer = apProgMgr.GetApLayerByTagName("CatchmentGrid", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApModuleNameXpath), stringPath & "/" & mapElNameStr & "/ApLayers/ApLayer")
                                If Not streamGridApLayer Is Nothing Then
                                    streamGridApLayer.SetTagValue("Threshold", threshold)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Else
                    m_threshold = CDbl(threshold)
                End If
            Else
                'Get cell area
                Dim sr As ISpatialReference
                ' Other methods start from 1% of the cells in the project area, so 250,000 cells
                ' give 2,500, and let the user change it in frmStreamThreshold; the label depends
                ' on whether the method is Maximum Area.
                sr = rasterProperties.SpatialReference
                wshBoundaryArea = wshBoundaryGeo
                m_threshold = wshBoundaryArea.Area / (cellSize * cellSize)
                ' Change threshold to 1 % of the number of cells in the project area
                m_threshold = m_threshold * 0.01
                Dim frmStrmThrsh As New frmStreamThreshold(sr, m_threshold, 0.01, CDbl(cellSize))
                If StrComp(newProjectForm.cboMethod.Text, "Maximum Area", vbTextCompare) = 0 Then
                    frmStrmThrsh.lblHeader.Text = "Enter the maximum area of the subbasin:"
                Else
                    frmStrmThrsh.lblHeader.Text = "Enter stream threshold to initiate stream:"
                End If

                ' Close an existing instance of the form before showing the new one
                If Not ThresholdForm Is Nothing Then
                    ' Only one threshold form is kept: an open one is closed before the new one is
                    ' shown modally.
                    ThresholdForm.Close()
                End If

                ThresholdForm = frmStrmThrsh
                ThresholdForm.ShowDialog()
                If ThresholdForm Is Nothing Then Exit Function
                If ThresholdForm.bCancelled Then Exit Function
                ' The entered text becomes the threshold through implicit conversion, so the text
                ' box must hold a number.
                m_threshold = ThresholdForm.txtNumberofCells.Text
            End If

            ' The polygon is written in an edit session: the project area class is registered as
            ' versioned where possible, the shape and ISDONE = 1 are stored, and the edits are
            ' saved. m_watershedGeom is set only after the Store.
            Dim projareaDataset As IDataset = projectAreaFeaClass
            areaWorkspace = projareaDataset.Workspace
            ' Register areas fc as versioned
            apProgMgr.pUtils.Try2RegisterAsVersioned(projareaDataset, True)
            ApConfigWork.Editor.StartEditing(areaWorkspace)
            ' Start editing operations
            ApConfigWork.Editor.StartOperation()
            projectFeature.Shape = wshBoundaryGeo

            Dim isDoneFieldIndex As Long
            'Get is done field index 
            field = projectAreaApLayer.Fields.GetApFieldByTagName("ISDONE")
            isDoneFieldIndex = projectAreaFeaClass.FindField(field.Name)

            projectFeature.Value(isDoneFieldIndex) = 1
            ' save the feature
            projectFeature.Store()
            m_watershedGeom = wshBoundaryGeo
            'Stop editing operations
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' Convert the polygon to grid.
            m_mousecursor.SetCursor(2)
            envelop = m_watershedGeom.Envelope
            ' The extent is the polygon's envelope snapped to the raw DEM, and the cell size is
            ' read back from that environment, so the area grid lines up with the DEM.
            pRasterAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, envelop, m_rawDEMGeo)
            pRasterAnalysisEnvironment.SetAsNewDefaultEnvironment()

            Dim cellValue As Double
            pRasterAnalysisEnvironment.GetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, cellValue)
            Dim gridFullName As String
            ' The area raster is created at the RawDEM target location plus its dataset;
            ' GenerateProjectLayersWk uses it as the clipping mask.
            gridFullName = pRawDEMApLayer.TargetLocation & pRawDEMApLayer.TargetDataset
            m_areaRaster = HMSFunctions.ConvertGeometryToGrid(gridFullName, m_watershedGeom, cellValue, exMessage)
            Exit Function
        Catch ex As Exception
            ' An exception while editing stops the session without saving.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString
            GenerateProjectWk = exMessage
            Exit Function
        Finally
            ' Cleanup runs on every exit, including the early returns: the progress dialog, the
            ' inlet geometry operator, both cursors, the preview graphic, temporary feature
            ' classes, temp files and the analysis environment, which is reset before release.
            If Not progressBar Is Nothing Then
                progressBar.HideDialog()
                progressBar = Nothing
            End If
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
                pStepPro = Nothing
            End If
            If Not wshBoundaryTopoOp Is Nothing Then
                Marshal.ReleaseComObject(wshBoundaryTopoOp)
                wshBoundaryTopoOp = Nothing
            End If
            If Not projectCursor Is Nothing Then
                Marshal.ReleaseComObject(projectCursor)
                projectCursor = Nothing
            End If
            If Not projectPointCursor Is Nothing Then
                Marshal.ReleaseComObject(projectPointCursor)
                projectPointCursor = Nothing
            End If

            m_hmsFunctions.DeleteElementsByName(m_graphCon, "DelineationWsh")

            If Not areaWorkspace Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFeatureClasses(areaWorkspace, "shape", "")
            End If

            apProgMgr.pUtils.Try2RemoveTempFiles("", "")

            ' Dispose COM object
            If Not pRasterAnalysisEnvironment Is Nothing Then
                pRasterAnalysisEnvironment.Reset()
                Marshal.ReleaseComObject(pRasterAnalysisEnvironment)
                pRasterAnalysisEnvironment = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Sets HMSConfig.ProjectID from ActiveProjectID, describes the sub-project's layers, resolves
    ''' them for the project map that OnClick has just made the focus map and runs
    ''' GenerateProjectLayersWk.
    ''' </summary>
    Private Function GenerateProjectLayersWp(ByRef exMessage As String) As String
        Dim pApFields As ApFields
        Dim pField As ApField
        Dim pApLayer As ApLayer
        Dim projApLayers As ApLayers
        Dim resultCollection, funcCollection As dCollection
        Dim projectNumberStr As String
        projectNumberStr = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")
        ' An empty ActiveProjectID becomes 999; a non-numeric value leaves HMSConfig.ProjectID
        ' unchanged.
        projectNumberStr = IIf(projectNumberStr = "", 999, projectNumberStr)
        If IsNumeric(projectNumberStr) Then
            HMSConfig.ProjectID = CLng(projectNumberStr)
        End If

        Try
            projApLayers = New ApLayers
            ' MainView DEM
            pApLayer = projApLayers.Create("MainViewDEM", True, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' RawDEM
            pApLayer = projApLayers.Create("RawDEM", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' HydroDem
            pApLayer = projApLayers.Create("HydroDEM", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            'FlowDir
            pApLayer = projApLayers.Create("FlowDirGrid", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            'FlowAcc
            pApLayer = projApLayers.Create("FlowAccGrid", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' Stream
            pApLayer = projApLayers.Create("StreamGrid", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' StreamLink
            pApLayer = projApLayers.Create("StreamLink", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = projApLayers.Create("CatchmentGrid", False, ApLayer.ApLayerType.ApRasterType)
            projApLayers.Add(pApLayer, pApLayer.TagName)

            'subbasin
            pApLayer = projApLayers.Create("Subbasin", False, ApLayer.ApLayerType.ApVectorType, ApLayer.ApLayerCreation.ApCreateByUserSchema, Nothing, Nothing, Nothing, False, "Subbasin" & CStr(m_projectID), "Subbasin")
            pApFields = pApLayer.Fields
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            ' ProjectPoint is created from a template, while Subbasin and River use the user
            ' schema option.
            pApLayer = projApLayers.Create("ProjectPoint", False, ApLayer.ApLayerType.ApVectorType, ApLayer.ApLayerCreation.ApCreateByTemplate, Nothing, Nothing, Nothing, False, "ProjectPoint" & CStr(m_projectID), "ProjectPoint")
            pApFields = pApLayer.Fields
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("TYPE", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("HYELEMTYPE", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("PROJECTID", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("ISINTERACTIVE", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("NAME", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("DESCRIPTION", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = projApLayers.Create("River", False, ApLayer.ApLayerType.ApVectorType, ApLayer.ApLayerCreation.ApCreateByUserSchema, Nothing, Nothing, Nothing, False, "River" & CStr(m_projectID), "River")
            pApFields = pApLayer.Fields
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pField, pField.TagName)
            pApLayer.Fields = pApFields
            projApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sourceMapNameStr As String = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)

            ' The same node copy as in the first wrapper, but with TagName as the matching
            ' argument and False as the last one.
            HMSFunctions.try2CopyApLayersNode("HydroConfig", HMSConfig.HMSConfigNodeName, projApLayers, sourceMapNameStr, sourceMapNameStr, "TagName", False)

            funcCollection = New dCollection

            funcCollection.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsCaption))
            funcCollection.Add(AppPath() & helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsHelpFile))
            funcCollection.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFunctionsHelpTopic))
            funcCollection.Add(ProgDebugLevel, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApProgParamDebugLevel))
            funcCollection.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncParamTargetView))
            funcCollection.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncParamHydroConfigNode))

            ' Resolution and error handling follow the first wrapper: Nothing gives a fixed
            ' message, an ApError gives its message, and no layers without an error skip the
            ' worker.
            resultCollection = apProgMgr.GetApLayersByCollection(projApLayers, funcCollection)
            If resultCollection Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Function
            End If

            projApLayers = resultCollection.GetValue(0)
            If projApLayers Is Nothing Then
                Dim pError As ApError
                pError = resultCollection.GetValue(1)
                If pError Is Nothing Then
                    Exit Try
                Else
                    exMessage = pError.Message
                    Exit Function
                End If
            End If

            GenerateProjectLayersWk(projApLayers, exMessage)


        Catch ex As Exception
            exMessage = ex.ToString
            GenerateProjectLayersWp = exMessage
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Builds the sub-project from the fields set by GenerateProjectWk: clips four rasters, makes
    ''' stream, stream link and catchment grids, turns them into River and Subbasin feature classes
    ''' with IDs, prepares the BasinHeader table, copies and snaps the project points, copies model
    ''' tables and, for Maximum Area, subdivides subbasins. On success exMessage holds a completion
    ''' text, which OnClick shows.
    ''' </summary>
    Private Function GenerateProjectLayersWk(ByVal projApLayers As ApLayers, ByRef exMessage As String) As String

        Dim idCurs As ICursor = Nothing
        Dim polylineRiverDataset As IDataset = Nothing
        Dim projectSubbasinFeaLayer As IFeatureLayer = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pSimpleFillSym As ISimpleFillSymbol = Nothing
        Dim extractedFlowAccGeo As IGeoDataset = Nothing
        Dim extractedFlowDirGeo As IGeoDataset = Nothing
        Dim prjAdfFileInfo As FileInfo = Nothing
        Dim extractedHydroDEMGeo As IGeoDataset = Nothing
        Dim hydrologyOp As IHydrologyOp = Nothing
        Dim mathOp As ILogicalOp = Nothing
        Dim mathOpeninted As IMathOp = Nothing
        Dim pRasterAnalysisEnvironment As IRasterAnalysisEnvironment = Nothing
        Dim rasterMakerOp As IRasterMakerOp = Nothing
        Dim pFeatureClassStream As IFeatureClass = Nothing
        Dim checkStreamFeatureLayer As IFeatureLayer = Nothing
        Dim pRenderer As ISimpleRenderer = Nothing
        Dim maskFinalStreamGeoConditional As IGeoDataset = Nothing
        Dim polygonBasinDataset As IDataset = Nothing
        Dim pointTopoOp As ITopologicalOperator = Nothing
        Dim destFileInfo As FileInfo = Nothing
        Dim trackCancel As ITrackCancel = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFeatLayer As IGeoFeatureLayer = Nothing
        Dim pFeatureLayer2 As IFeatureLayer = Nothing
        Dim projWorkspace As IWorkspace = Nothing
        Dim catchmentGridApLayer As ApLayer = Nothing
        Dim riverPathMssg As String = Nothing
        Dim projectPointCursor As IFeatureCursor = Nothing
        Dim featureCount As Long
        Dim isInlet As Boolean

        'Create or load a geoprocessor
        Dim GP As IGeoProcessor = New GeoProcessor
        Dim gpUtils As IGPUtilities2 = New GPUtilities
        ' The geoprocessor's OverwriteOutput setting is saved here and restored in the Finally,
        ' because RasterToPolygon below turns it on.
        Dim successStatus As Boolean = GP.OverwriteOutput

        Try
            Dim pApFields As ApFields
            Dim field As ApField
            Dim conditionalOp As IConditionalOp
            Dim envelop As IEnvelope
            Dim targetFullPath As String
            Dim gridFullName As String
            Dim rasterDataset As IRasterDataset

            m_mousecursor.SetCursor(2)

            ' Setting up the new cell area environment for the grid operations
            Dim rp As IRasterProps
            rp = m_flowAccGeo
            Dim enviromentCell As Object
            enviromentCell = (rp.MeanCellSize.X + rp.MeanCellSize.Y) / 2
            ' Point snapping distance is the mean flow accumulation cell size times m_snapCells,
            ' or 3 cells when that is 0; 30 m cells with 5 give 150.
            Dim distanceToConsider As Double = enviromentCell * IIf(m_snapCells = 0, 3, m_snapCells)


            ' The project polygon's envelope becomes both the map extent and, below, the analysis
            ' extent, so every derived grid covers only that area. The document, map and view are
            ' read again because OnClick has switched to the new map.
            envelop = m_watershedGeom.Envelope
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_activeview.Extent = envelop
            m_activeview.Refresh()


            ' Setting up the initial cell area enviroment for result grid
            pRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(m_rawDEMGeo, exMessage, Nothing)
            If exMessage <> "" Then
                GenerateProjectLayersWk = exMessage
                Exit Function
            End If
            pRasterAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, envelop, m_rawDEMGeo)
            pRasterAnalysisEnvironment.SetAsNewDefaultEnvironment()

            conditionalOp = New RasterConditionalOp
            mathOp = New RasterMathOps

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Extracting raw dem grid..."

            ' Extract raw dem grid by area raster
            Dim extractedDEMGeo As IGeoDataset
            ' Con keeps raw DEM values where the area raster is true and NoData elsewhere.
            extractedDEMGeo = conditionalOp.Con(m_areaRaster, m_rawDEMGeo)

            Dim pColl As IRasterBandCollection
            Dim pBand As IRasterBand
            Dim pDataset As IDataset
            Dim prjAdfFileName As String
            ' Path of the raw DEM's prj.adf, built from its first band's workspace path and
            ' dataset name. When the file exists it is copied into the saved raw DEM and hydro DEM
            ' grid folders.
            pColl = m_rawDEMGeo
            pBand = pColl.Item(0)
            pDataset = pBand

            prjAdfFileName = pDataset.Workspace.PathName & pDataset.Name & "\prj.adf"

            If File.Exists(prjAdfFileName) Then
                prjAdfFileInfo = New FileInfo(prjAdfFileName)
            End If

            ' A clip is saved only when Con returned a raster. Each saved grid becomes a hidden
            ' layer passed through ExpandLayer(False), is added to the map and set as the
            ' ApLayer's pLayer; the same pattern repeats for every grid below.
            If TypeOf extractedDEMGeo Is IRaster Then

                Dim rawDEMRaster As IRaster
                rawDEMRaster = extractedDEMGeo
                Dim rawDEMApLayer As ApLayer
                rawDEMApLayer = projApLayers.GetApLayerByTagName("RawDEM")

                targetFullPath = rawDEMApLayer.TargetLocation & rawDEMApLayer.TargetDataset
                gridFullName = rawDEMApLayer.Name

                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(rawDEMRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then
                    ' Copy the prj.adf file along with the grid
                    If Not prjAdfFileInfo Is Nothing Then
                        ' Any prj.adf already at the destination is deleted first, because
                        ' FileInfo.CopyTo without overwrite throws when the target exists.
                        Dim destPathName As String = targetFullPath + "\" + gridFullName + "\" + prjAdfFileInfo.Name
                        destFileInfo = New FileInfo(destPathName)

                        ' Check and delete the existing file
                        If destFileInfo.Exists Then destFileInfo.Delete()
                        prjAdfFileInfo.CopyTo(destFileInfo.FullName)
                    End If
                    ' Set Raster Layer Properties
                    Dim rawDEMRasterLayer As IRasterLayer
                    rawDEMRasterLayer = New RasterLayer
                    rawDEMRasterLayer.CreateFromDataset(rasterDataset)
                    rawDEMRasterLayer.Visible = False
                    rawDEMRasterLayer.Name = gridFullName

                    m_hmsFunctions.ExpandLayer(rawDEMRasterLayer, False)

                    'Make raw Dem layer in the APLayer
                    rawDEMApLayer.pLayer = rawDEMRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, rawDEMRasterLayer)

                End If

            End If

            ' ###########################################################
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Extracting hydrodem grid..."

            ' Extract hydrodem grid
            extractedHydroDEMGeo = conditionalOp.Con(m_areaRaster, m_hydroDEMGeo)
            If TypeOf extractedHydroDEMGeo Is IRaster Then

                Dim hydroDEMRaster As IRaster
                hydroDEMRaster = extractedHydroDEMGeo
                Dim hydrodemApLayer As ApLayer
                hydrodemApLayer = projApLayers.GetApLayerByTagName("HydroDEM")

                targetFullPath = hydrodemApLayer.TargetLocation & hydrodemApLayer.TargetDataset

                'Save raster to workspace and reload it again
                gridFullName = hydrodemApLayer.Name
                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(hydroDEMRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then
                    ' Copy the prj.adf file along with the grid
                    If Not prjAdfFileInfo Is Nothing Then
                        Dim destPathName As String = targetFullPath + "\" + gridFullName + "\" + prjAdfFileInfo.Name
                        destFileInfo = New FileInfo(destPathName)

                        ' Check and delete the existing file
                        If destFileInfo.Exists Then destFileInfo.Delete()
                        prjAdfFileInfo.CopyTo(destFileInfo.FullName)
                    End If


                    'Set Raster Layer Properties
                    Dim hydroDEMRasterLayer As IRasterLayer
                    hydroDEMRasterLayer = New RasterLayer
                    hydroDEMRasterLayer.CreateFromDataset(rasterDataset)
                    hydroDEMRasterLayer.Visible = False
                    hydroDEMRasterLayer.Name = gridFullName

                    m_hmsFunctions.ExpandLayer(hydroDEMRasterLayer, False)

                    'Make hydro Dem layer in the APLayer
                    hydrodemApLayer.pLayer = hydroDEMRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, hydroDEMRasterLayer)
                End If

            End If

            ' ###########################################################
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Extracting flow direction grid..."


            ' Extract flow direction grid
            extractedFlowDirGeo = conditionalOp.Con(m_areaRaster, m_flowDirGeo)

            ' m_areaRaster is released after its last use; the flow accumulation and stream clips
            ' below are masked by the clipped flow direction instead.
            Marshal.ReleaseComObject(m_areaRaster)
            m_areaRaster = Nothing

            If TypeOf extractedFlowDirGeo Is IRaster Then

                Dim flowDirGridRaster As IRaster
                flowDirGridRaster = extractedFlowDirGeo
                Dim flowDirGridApLayer As ApLayer
                flowDirGridApLayer = projApLayers.GetApLayerByTagName("FlowDirGrid")

                targetFullPath = flowDirGridApLayer.TargetLocation & flowDirGridApLayer.TargetDataset

                'Save raster to workspace and reload it again
                gridFullName = flowDirGridApLayer.Name
                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(flowDirGridRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then
                    'Set Raster Layer Properties
                    Dim flowDirGridRasterLayer As IRasterLayer
                    flowDirGridRasterLayer = New RasterLayer
                    flowDirGridRasterLayer.CreateFromDataset(rasterDataset)
                    flowDirGridRasterLayer.Visible = False
                    flowDirGridRasterLayer.Name = gridFullName

                    m_hmsFunctions.ExpandLayer(flowDirGridRasterLayer, False)

                    'Make flow direction layer in the APLayer
                    flowDirGridApLayer.pLayer = flowDirGridRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, flowDirGridRasterLayer)

                End If

            End If

            ' ###########################################################
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Extracting flow accumulation grid..."

            ' Extract flow accumulation grid
            extractedFlowAccGeo = conditionalOp.Con(extractedFlowDirGeo, m_flowAccGeo)

            If TypeOf extractedFlowAccGeo Is IRaster Then

                Dim flowAccGridRaster As IRaster
                flowAccGridRaster = extractedFlowAccGeo
                Dim flowAccGridApLayer As ApLayer
                flowAccGridApLayer = projApLayers.GetApLayerByTagName("FlowAccGrid")

                targetFullPath = flowAccGridApLayer.TargetLocation & flowAccGridApLayer.TargetDataset

                'Save raster to workspace and reload it again
                gridFullName = flowAccGridApLayer.Name
                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(flowAccGridRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)
                If rasterDataset IsNot Nothing Then
                    'Set Raster Layer Properties
                    Dim flowAccGridRasterLayer As IRasterLayer
                    flowAccGridRasterLayer = New RasterLayer
                    flowAccGridRasterLayer.CreateFromDataset(rasterDataset)
                    flowAccGridRasterLayer.Visible = False
                    flowAccGridRasterLayer.Name = gridFullName

                    m_hmsFunctions.ExpandLayer(flowAccGridRasterLayer, False)

                    'Make flow accumulation layer in the APLayer
                    flowAccGridApLayer.pLayer = flowAccGridRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, flowAccGridRasterLayer)

                End If

            End If


            ' ###########################################################
            Dim streamGridApLayer As ApLayer
            streamGridApLayer = projApLayers.GetApLayerByTagName("StreamGrid")
            m_mousecursor.SetCursor(2)

            ' Index 0 clips the existing stream grid; any other method derives streams from
            ' m_threshold.
            If newProjectForm.cboMethod.SelectedIndex = 0 Then
                ' Extract stream grid
                m_app.StatusBar.Message(0) = "Extracting stream grid..."
                maskFinalStreamGeoConditional = conditionalOp.Con(extractedFlowDirGeo, m_streamGeo)
            Else
                ' Generate stream grid from the threshold
                m_app.StatusBar.Message(0) = "Generating stream grid..."
                m_mousecursor.SetCursor(2)
                Dim thresholdValue As IGeoDataset
                Dim greatThanGeo As IGeoDataset
                Dim thresholdRaster As IRaster

                Dim zeroRaster As IRaster
                Dim zeroGeo As IGeoDataset

                rasterMakerOp = New RasterMakerOp
                ' Stream cells are those where flow accumulation reaches the threshold:
                ' GreaterThan gives 1 where the threshold exceeds accumulation, SetNull turns
                ' those cells into NoData and gives 1 elsewhere, and Int makes the grid integer.
                ' With threshold 500, a cell of 499 becomes NoData and one of 500 becomes 1.
                thresholdValue = rasterMakerOp.MakeConstant(m_threshold, True)
                greatThanGeo = mathOp.GreaterThan(thresholdValue, extractedFlowAccGeo)
                zeroGeo = rasterMakerOp.MakeConstant(1, True)
                zeroRaster = zeroGeo
                maskFinalStreamGeoConditional = conditionalOp.SetNull(greatThanGeo, zeroGeo)
                thresholdRaster = maskFinalStreamGeoConditional

                mathOpeninted = New RasterMathOps
                maskFinalStreamGeoConditional = mathOpeninted.Int(maskFinalStreamGeoConditional)

            End If

            If TypeOf maskFinalStreamGeoConditional Is IRaster Then

                Dim streamGridRaster As IRaster
                streamGridRaster = maskFinalStreamGeoConditional

                streamGridApLayer = projApLayers.GetApLayerByTagName("StreamGrid")
                ' The threshold is recorded as a tag on the StreamGrid, StreamLink, CatchmentGrid,
                ' Subbasin and River layers.
                streamGridApLayer.SetTagValue("Threshold", CStr(m_threshold))

                targetFullPath = streamGridApLayer.TargetLocation & streamGridApLayer.TargetDataset
                gridFullName = streamGridApLayer.Name

                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(streamGridRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then
                    ' Set Raster Layer Properties
                    Dim tempStreamGridRasterLayer As IRasterLayer
                    tempStreamGridRasterLayer = New RasterLayer
                    tempStreamGridRasterLayer.CreateFromDataset(rasterDataset)
                    tempStreamGridRasterLayer.Visible = False
                    tempStreamGridRasterLayer.Name = gridFullName
                    m_hmsFunctions.ExpandLayer(tempStreamGridRasterLayer, False)

                    ' Make stream Grid in the APLayer
                    streamGridApLayer.pLayer = tempStreamGridRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, tempStreamGridRasterLayer)
                End If

            End If

            ' ###########################################################
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Generating stream link grid..."

            ' Generate stream link grid
            Dim maskFinalStreamGeo As IGeoDataset

            hydrologyOp = New RasterHydrologyOp
            ' StreamLink gives each stream segment between junctions its own value, using the
            ' clipped flow direction.
            maskFinalStreamGeo = hydrologyOp.StreamLink(maskFinalStreamGeoConditional, extractedFlowDirGeo)

            If TypeOf maskFinalStreamGeo Is IRaster Then
                Dim streamLinkGridRaster As IRaster
                streamLinkGridRaster = maskFinalStreamGeo
                Dim streamLinkApLayer As ApLayer
                streamLinkApLayer = projApLayers.GetApLayerByTagName("StreamLink")

                streamLinkApLayer.SetTagValue("Threshold", CStr(m_threshold))

                targetFullPath = streamLinkApLayer.TargetLocation & streamLinkApLayer.TargetDataset
                gridFullName = streamLinkApLayer.Name

                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(streamLinkGridRaster, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then
                    ' Create raster layer for the stream link grid
                    Dim streamLinkRasterLayer As IRasterLayer
                    streamLinkRasterLayer = New RasterLayer
                    streamLinkRasterLayer.CreateFromDataset(rasterDataset)
                    streamLinkRasterLayer.Visible = False
                    streamLinkRasterLayer.Name = gridFullName
                    m_hmsFunctions.ExpandLayer(streamLinkRasterLayer, False)
                    streamLinkApLayer.pLayer = streamLinkRasterLayer

                    apProgMgr.pUtils.AddLayer(m_app, streamLinkRasterLayer)

                End If
            End If


            ' ###########################################################
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Generating watershed grid..."

            Dim catchmentGeoDataset As IGeoDataset
            ' Watershed with the stream links as sources gives each link's contributing catchment,
            ' carrying the link's value, so catchments and links share IDs.
            catchmentGeoDataset = hydrologyOp.Watershed(extractedFlowDirGeo, maskFinalStreamGeo)

            m_mousecursor.SetCursor(2)
            If TypeOf catchmentGeoDataset Is IRaster Then
                Dim catchmentGridRast As IRaster
                catchmentGridRast = catchmentGeoDataset
                catchmentGridApLayer = projApLayers.GetApLayerByTagName("CatchmentGrid")
                targetFullPath = catchmentGridApLayer.TargetLocation & catchmentGridApLayer.TargetDataset
                gridFullName = catchmentGridApLayer.Name

                catchmentGridApLayer.SetTagValue("Threshold", CStr(m_threshold))

                rasterDataset = apProgMgr.pUtils.MakePermanentGrid(catchmentGridRast, targetFullPath, gridFullName, Nothing, "", Nothing, Nothing, False)

                If rasterDataset IsNot Nothing Then

                    'Create raster layer for the CatchmentGrid
                    Dim pCatchmentGridRasterLayer As IRasterLayer
                    pCatchmentGridRasterLayer = New RasterLayer
                    pCatchmentGridRasterLayer.CreateFromDataset(rasterDataset)
                    pCatchmentGridRasterLayer.Visible = False

                    pCatchmentGridRasterLayer.Name = gridFullName

                    m_hmsFunctions.ExpandLayer(pCatchmentGridRasterLayer, False)

                    'Make the catchment grid apLayer
                    catchmentGridApLayer.pLayer = pCatchmentGridRasterLayer
                    apProgMgr.pUtils.AddLayer(m_app, pCatchmentGridRasterLayer)

                End If
            End If

            ' Copy the project points of the main project to the subproject
            Dim projectPointApLayer As ApLayer
            Dim projectPointFeaLay As IFeatureLayer
            Dim projectPointFeaClass As IFeatureClass
            Dim srcProjectPointFeaLay As IFeatureLayer
            Dim srcProjectPointFeaClass As IFeatureClass

            projectPointApLayer = projApLayers.GetApLayerByTagName("ProjectPoint")
            projectPointFeaLay = projectPointApLayer.pLayer
            projectPointFeaClass = projectPointFeaLay.FeatureClass
            srcProjectPointFeaLay = m_projectPointApLayer.pLayer
            srcProjectPointFeaClass = srcProjectPointFeaLay.FeatureClass

            'Make sure field index are up to date before starting copy/update process
            pApFields = Nothing
            pApFields = projectPointApLayer.Fields
            pApFields.UpdateFieldsIndex(projectPointFeaClass)

            Dim fromProjNameFldIndex As Integer
            fromProjNameFldIndex = m_projectPointApLayer.Fields.GetApFieldByTagName("NAME").index

            Dim toProjNameFldIndex As Integer
            toProjNameFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("NAME").index

            Dim fromProjDescFldIndex As Integer
            fromProjDescFldIndex = m_projectPointApLayer.Fields.GetApFieldByTagName("DESCRIPTION").index
            Dim toProjDescFldIndex As Integer
            toProjDescFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("DESCRIPTION").index

            Dim fromProjIDFldIndex As Integer
            fromProjIDFldIndex = m_projectPointApLayer.Fields.GetApFieldByTagName("PROJECTID").index
            Dim toProjIDFldIndex As Integer
            toProjIDFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("PROJECTID").index

            Dim fromProjTypeFldIndex As Integer
            fromProjTypeFldIndex = m_projectPointApLayer.Fields.GetApFieldByTagName("TYPE").index
            Dim toProjTypeFldIndex As Integer
            toProjTypeFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("TYPE").index


            Dim fromProjectHydrElemTypeFldIndex As Integer
            fromProjectHydrElemTypeFldIndex = m_projectPointApLayer.Fields.GetApFieldByTagName("HYELEMTYPE").index
            Dim toProjectHydrElemTypeFldIndex As Integer
            toProjectHydrElemTypeFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("HYELEMTYPE").index

            Dim IsDoneFldIndex As Integer
            IsDoneFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("ISDONE").index
            Dim IsInteractiveFldIndex As Integer
            IsInteractiveFldIndex = projectPointApLayer.Fields.GetApFieldByTagName("ISINTERACTIVE").index

            ' Use system default value if there is no corresponding coded value in the domain
            Dim sinkCodeStr As String
            Dim sourceCodeStr As String
            Dim codedValDomainToSink As ICodedValueDomain

            codedValDomainToSink = projectPointFeaClass.Fields.Field(toProjectHydrElemTypeFldIndex).Domain
            If Not codedValDomainToSink Is Nothing Then
                sinkCodeStr = HMSFunctions.ReturnCodedValueDomainCode2(codedValDomainToSink, HMSConfig.C_SINK)
                sourceCodeStr = HMSFunctions.ReturnCodedValueDomainCode2(codedValDomainToSink, HMSConfig.C_SOURCE)
            Else
                ' Use default code
                sinkCodeStr = HMSConfig.C_SINK
                sourceCodeStr = HMSConfig.C_SOURCE
            End If

            ' Convert the stream link grid into the river feature class
            Dim riverApLayer As ApLayer
            riverApLayer = projApLayers.GetApLayerByTagName("River")
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Converting Stream Grid into River .."
            ' River output path from its ApLayer. StreamToFeature writes it from the stream link
            ' grid and flow direction without simplification, and the result is reopened from that
            ' path.
            Dim outRiverStrongPath As String = GDBHelper.GetApLayerFullPath(riverApLayer, riverPathMssg)
            Dim variantArray As IVariantArray
            variantArray = New VarArray

            variantArray.Add(maskFinalStreamGeo) ' Input stream link grid
            variantArray.Add(extractedFlowDirGeo) ' Input flow direction grid
            variantArray.Add(outRiverStrongPath) ' Output feature class
            variantArray.Add("NO_SIMPLIFY")

            GP.Execute("StreamToFeature_sa", variantArray, trackCancel)
            polylineRiverDataset = gpUtils.OpenDatasetFromLocation(outRiverStrongPath)
            projWorkspace = polylineRiverDataset.Workspace

            checkStreamFeatureLayer = New FeatureLayer
            checkStreamFeatureLayer.FeatureClass = polylineRiverDataset
            pFeatureClassStream = checkStreamFeatureLayer.FeatureClass

            'check the if the stream feature layer is created.
            If checkStreamFeatureLayer Is Nothing Then
                exMessage = "Could not assign the stream dataset to stream Feature Class!"
                Exit Function
            End If

            riverApLayer.pLayer = checkStreamFeatureLayer

            pApFields = New ApFields
            ' HydroID, NextDownID and DrainID are ensured on the River layer through AllFieldsOk
            ' before they are populated below.
            field = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 1)
            pApFields.Add(field, field.Name)
            field = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger, "NextDownID", "NextDownID", 8, 0, "NextDownID", 1)
            pApFields.Add(field, field.Name)
            field = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger, "DrainID", "DrainID", 8, 0, "DrainID", 0)
            pApFields.Add(field, field.Name)

            ' Add fields to the river layer
            Dim fieldsOk As Integer
            fieldsOk = apProgMgr.pUtils.AllFieldsOk(m_app, riverApLayer, pApFields, Nothing, "")

            ' Populate the river features with HydroID from Grid_code values
            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Assigning HydroID to river features..."

            Dim grdIdName As String
            ' HydroID is filled from GRID_CODE, the stream link value; an empty return means
            ' success here, as for FindNextDownstreamIDSameFCWk below.
            grdIdName = m_hmsFunctions.CallPopulateHydroIDGridID(m_app, riverApLayer, "GRID_CODE")

            If grdIdName <> "" Then
                exMessage = "Could not populate HydroID GridID!"
                Exit Function
            End If

            ' Populate River Layer with NextDown Id
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Assigning NextDownID to river features..."

            Dim fdName As String
            fdName = m_hmsFunctions.FindNextDownstreamIDSameFCWk(m_app, riverApLayer, m_caption)

            If fdName <> "" Then
                exMessage = "Could not populate NextDown ID!"
                Exit Function
            End If


            ' Subbasin polygons are made in a temporary vector workspace; any error text from
            ' opening it is replaced by a fixed message.
            Dim diWorkspace As IWorkspace = RasterHelper.GetTempVectorWorkspace(exMessage)
            If exMessage <> "" Then
                exMessage = "Could not open temporary vector workspace. Clean the Temp directory and try again!"
                Exit Function
            End If
            Dim tmpWorkLoc As String = diWorkspace.PathName & "\"
            Dim fname, fnameTmp As String

            ' GetTempFileName creates an empty temporary file and returns its path; only the name
            ' without extension is kept as a unique base name, and a second one is taken for the
            ' dissolve output.
            fnameTmp = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName())

            Dim subbasinFeatureApLayer As ApLayer = projApLayers.GetApLayerByTagName("Subbasin")

            m_mousecursor.SetCursor(2)

            ' Execute the RasterToPolygon function
            variantArray = New VarArray
            variantArray.Add(catchmentGeoDataset)
            variantArray.Add(tmpWorkLoc & fnameTmp)
            variantArray.Add("NO_SIMPLIFY")
            variantArray.Add("VALUE")

            ' Overwrite is enabled so an existing output with the same name does not stop the
            ' tool.
            GP.OverwriteOutput = True
            GP.Execute("RasterToPolygon_conversion", variantArray, trackCancel)

            ' Get the output dataset
            polygonBasinDataset = gpUtils.OpenDatasetFromLocation(tmpWorkLoc & fnameTmp)

            Dim checkSubbasinFeatureLayer As IFeatureLayer
            checkSubbasinFeatureLayer = New FeatureLayer
            checkSubbasinFeatureLayer.FeatureClass = polygonBasinDataset

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Dissolving subbasin features..."

            Dim dissolveFldName As String
            ' RasterToPolygon writes the cell value into gridcode, and dissolving on it merges all
            ' polygons of one catchment value into a single subbasin.
            dissolveFldName = "gridcode"

            fname = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName())
            pFeatureClass = GDBHelper.DissolveFeaturesGP(fnameTmp, fname, diWorkspace, dissolveFldName, exMessage)

            If pFeatureClass Is Nothing Then
                exMessage = "Could not dissolve the Polygon!"
                Exit Function
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Copy the dissolved subbasin features to target location..."

            ' The dissolved class is copied into the workspace of the River output under the
            ' Subbasin name and reopened from there; polylineRiverDataset is reused to hold that
            ' subbasin dataset.
            apProgMgr.pUtils.CopyFeatureClassWithData(m_app, pFeatureClass, subbasinFeatureApLayer.TargetDataset, subbasinFeatureApLayer.Name, projWorkspace, 0, Nothing)

            polylineRiverDataset = apProgMgr.pUtils.GetDatasetByName(0, "", subbasinFeatureApLayer.TargetDataset, subbasinFeatureApLayer.Name, esriDatasetType.esriDTFeatureClass, projWorkspace)
            pFeatureLayer2 = New FeatureLayer
            pFeatureLayer2.FeatureClass = polylineRiverDataset
            pFeatureClass = pFeatureLayer2.FeatureClass

            subbasinFeatureApLayer.pLayer = pFeatureLayer2
            subbasinFeatureApLayer.SetTagValue("Threshold", CStr(m_threshold))

            pApFields = New ApFields
            field = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 0)
            pApFields.Add(field, field.Name)
            field = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Yes, esriFieldType.esriFieldTypeInteger, "DrainID", "DrainID", 8, 0, "DrainID", 0)
            pApFields.Add(field, field.Name)

            'Add fields to the subbasin layer
            fieldsOk = apProgMgr.pUtils.AllFieldsOk(m_app, subbasinFeatureApLayer, pApFields, Nothing, "")

            ' Subbasin HydroIDs come from GRIDCODE, the catchment value; DrainID is then filled
            ' against the River layer, and a non-empty return from either call ends the method.
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Assigning HydroID to subbasin features..."

            ' HydroID on each subbasin
            grdIdName = m_hmsFunctions.CallPopulateHydroIDGridID(m_app, subbasinFeatureApLayer, "GRIDCODE")
            If grdIdName <> "" Then
                exMessage = "Could not populate HydroID GridID!"
                Exit Function
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Assigning DrainID to subbasin features..."
            grdIdName = m_hmsFunctions.PopulateDrainID(m_app, subbasinFeatureApLayer, riverApLayer)
            If grdIdName <> "" Then
                exMessage = "Could not populate DrainID!"
                Exit Function
            End If

            ' Add the stream to the map
            If TypeOf pFeatureClassStream Is IFeatureClass Then
                apProgMgr.pUtils.AddFeatureLayer(m_app, pFeatureClassStream, riverApLayer.Name, True, True)
                riverApLayer.SetTagValue("Threshold", CStr(m_threshold))
            End If

            ' Add subbasin
            If TypeOf pFeatureClass Is IFeatureClass Then

                ' Subbasins are drawn as hollow polygons with a 1.5 wide outline before the layer
                ' is added.
                pRenderer = New SimpleRenderer
                pFeatLayer = pFeatureLayer2

                pSimpleFillSym = New SimpleFillSymbol
                pSimpleFillSym.Style = esriSimpleFillStyle.esriSFSNull
                pSimpleFillSym.Outline.Width = 1.5
                pRenderer.Symbol = pSimpleFillSym
                pFeatLayer.Renderer = pRenderer
                pFeatureLayer2.Name = subbasinFeatureApLayer.Name
                apProgMgr.pUtils.AddFeatureLayer(m_app, pFeatureClass, subbasinFeatureApLayer.Name, True, True)
            End If

            'Open the workspaces to create the new basin header
            Dim sourceViewName As String
            Dim sourceVectorLoc As String
            Dim sourceWorkspace As IWorkspace
            Dim fwsTables As IFeatureWorkspace
            Dim fwsRawDEM As IFeatureWorkspace
            Dim baseHeaderTable As ITable
            Dim pRow As IRow
            Dim jColumn As Integer

            sourceViewName = HMSConfig.MainProjectViewName
            sourceVectorLoc = apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, sourceViewName)
            sourceWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(sourceVectorLoc, m_app.hWnd)
            fwsRawDEM = sourceWorkspace
            fwsTables = projWorkspace

            ' Copy domains to the project level geodatabase
            ApFunctions.CopyAllDomains(fwsRawDEM, fwsTables)

            ' When the project has no BasinHeader table yet, the main view's BasinHeader is copied
            ' under BasinHeader plus the project ID. The table is then reopened, and all header
            ' updates are skipped when it still cannot be opened.
            baseHeaderTable = m_hmsFunctions.OpenTable(fwsTables, "BasinHeader" & CStr(m_projectID))
            If baseHeaderTable Is Nothing Then
                'Open  the mainview BasinHeader Table
                baseHeaderTable = m_hmsFunctions.OpenTable(fwsRawDEM, "BasinHeader")
                If baseHeaderTable IsNot Nothing Then
                    m_hmsFunctions.CopyTableToWorkspace(fwsTables, baseHeaderTable, "BasinHeader" & CStr(m_projectID), Nothing)
                End If
            End If

            baseHeaderTable = m_hmsFunctions.OpenTable(fwsTables, "BasinHeader" & CStr(m_projectID))
            If baseHeaderTable IsNot Nothing Then
                idCurs = baseHeaderTable.Search(Nothing, False)
                pRow = idCurs.NextRow()

                ApConfigWork.Editor.StartEditing(projWorkspace)
                ApConfigWork.Editor.StartOperation()

                ' Only the first row is updated, or a new row is created when the table is empty;
                ' each column is written only when FindField finds it, that is at index 0 or more.
                If pRow Is Nothing Then
                    pRow = baseHeaderTable.CreateRow
                End If

                ' Place the name of the project area in the base header table
                jColumn = baseHeaderTable.FindField("NAME")
                If jColumn >= 0 Then
                    pRow.Value(jColumn) = newProjectForm.cboProjectName.Text
                End If

                jColumn = baseHeaderTable.FindField("DESCRIPTION")
                If jColumn >= 0 Then
                    pRow.Value(jColumn) = newProjectForm.txtDescription.Text
                End If

                ' Update the last modified date and time
                jColumn = baseHeaderTable.FindField("LASTDATE")
                ' LASTDATE receives today's date converted to text.
                If jColumn >= 0 Then pRow.Value(jColumn) = CStr(Today())

                jColumn = baseHeaderTable.FindField("LASTTIME")
                ' "HH" is a 24-hour clock, so 14:05:09 is stored as 14:05:09.
                ' LASTDATE uses the current culture's short date form.
                If jColumn >= 0 Then pRow.Value(jColumn) = System.DateTime.Now.ToString("HH:mm:ss")

                pRow.Store()

                'Stop editing
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(True)

                ' The header table is added to the focus map as a standalone table and registered
                ' in the configuration as a BasinHeader ApLayer for this map, pointing at the
                ' project workspace.
                Dim pStandAloneTableColl As IStandaloneTableCollection
                Dim pStandAloneTable As IStandaloneTable
                pStandAloneTableColl = m_doc.FocusMap
                pStandAloneTable = New StandaloneTable
                pStandAloneTable.Table = baseHeaderTable
                pStandAloneTable.Name = "BasinHeader" & CStr(m_projectID)

                pStandAloneTableColl.AddStandaloneTable(pStandAloneTable)

                Dim headerApLayers As ApLayers = New ApLayers
                Dim headerApLayer As ApLayer
                headerApLayer = headerApLayers.Create("BasinHeader", False, ApLayer.ApLayerType.ApTableType, ApLayer.ApLayerCreation.ApCreateByCopy, Nothing, Nothing, Nothing, False, "BasinHeader" & CStr(m_projectID))
                Dim targetMapName As String
                targetMapName = apProgMgr.GetElementName(m_map)
                headerApLayer.TargetLocation = projWorkspace.PathName

                ApConfigGP.UpdateApLayerAndNode(apProgMgr, HMSConfig.HMSConfigNodeName, targetMapName, headerApLayer, headerApLayer.Name, headerApLayer.AliasName, headerApLayer.TargetLocation, "")

            End If

            Dim riverLayer As ILayer
            Dim subbasinLayer As ILayer
            ' Render layers
            riverLayer = apProgMgr.pUtils.GetpLayerByName(m_doc.FocusMap, riverApLayer.Name, False)
            subbasinLayer = apProgMgr.pUtils.GetpLayerByName(m_doc.FocusMap, subbasinFeatureApLayer.Name, False)

            m_hmsFunctions.setApLayerRenderer(riverLayer, riverApLayer.TagName, Nothing, "")
            m_hmsFunctions.setApLayerRenderer(subbasinLayer, subbasinFeatureApLayer.TagName, Nothing, "")

            ' Copy the project points into the subproject project point feature class
            Dim projectPointQueryFilter As IQueryFilter
            Dim projectPointFeature As IFeature
            Dim rowsToDelete As ITable
            Dim newProjectPointFeature As IFeature
            Dim outletPoint As IPoint
            Dim outletFeature As IFeature

            projectPointQueryFilter = New QueryFilter
            ' Source points are those whose PROJECTID equals HMSConfig.ProjectID, as set in
            ' GenerateProjectLayersWp.
            projectPointQueryFilter.WhereClause = m_projectPointApLayer.Fields.GetApFieldByTagName("PROJECTID").Name & " = " & CStr(HMSConfig.ProjectID)

            projectPointCursor = srcProjectPointFeaClass.Search(projectPointQueryFilter, False)
            projectPointFeature = projectPointCursor.NextFeature

            ' Delete the existing records in the target project point feature class
            rowsToDelete = projectPointFeaClass
            Try
                If rowsToDelete.RowCount(Nothing) > 0 Then
                    rowsToDelete.DeleteSearchedRows(Nothing)
                End If
            Catch ex As Exception
            End Try

            ApConfigWork.Editor.StartEditing(projWorkspace)

            ' Start editing operations
            ApConfigWork.Editor.StartOperation()

            Do Until projectPointFeature Is Nothing
                ' Add the project points to the project point feature class
                newProjectPointFeature = projectPointFeaClass.CreateFeature()

                'Set current geometry
                newProjectPointFeature.Shape = projectPointFeature.ShapeCopy

                'Copy all the other fields to the newly created feature
                If projectPointFeature.Value(fromProjTypeFldIndex) = 0 Then
                    isInlet = False
                    newProjectPointFeature.Value(toProjTypeFldIndex) = 0
                    If sinkCodeStr <> "" Then
                        newProjectPointFeature.Value(toProjectHydrElemTypeFldIndex) = sinkCodeStr
                        outletPoint = CType(newProjectPointFeature.Shape, IPoint)
                        outletFeature = newProjectPointFeature
                    End If
                End If
                If projectPointFeature.Value(fromProjTypeFldIndex) = 1 Then
                    isInlet = True
                    newProjectPointFeature.Value(toProjTypeFldIndex) = 1
                    If sourceCodeStr <> "" Then newProjectPointFeature.Value(toProjectHydrElemTypeFldIndex) = sourceCodeStr
                End If

                ' Name, description and project ID are copied from the source point; ISDONE is set
                ' to 1 and ISINTERACTIVE to 0.
                newProjectPointFeature.Value(toProjNameFldIndex) = projectPointFeature.Value(fromProjNameFldIndex)
                newProjectPointFeature.Value(toProjDescFldIndex) = projectPointFeature.Value(fromProjDescFldIndex)

                newProjectPointFeature.Value(toProjIDFldIndex) = projectPointFeature.Value(fromProjIDFldIndex)
                newProjectPointFeature.Value(IsDoneFldIndex) = 1
                newProjectPointFeature.Value(IsInteractiveFldIndex) = 0

                newProjectPointFeature.Store()

                'Snap project point on to the river
                pointTopoOp = newProjectPointFeature.ShapeCopy
                Dim bufferGeom As IGeometry
                ' Snapping: the first river line intersecting a buffer of distanceToConsider
                ' around the point is used. Inlets move to its from point and outlets to its to
                ' point, and the feature is stored again; with no river in reach the point keeps
                ' its copied position.
                bufferGeom = pointTopoOp.Buffer(distanceToConsider)

                pFeatureCursor = GDBHelper.SpatialQuery(pFeatureClassStream, bufferGeom, esriSpatialRelEnum.esriSpatialRelIntersects, featureCount, exMessage)

                Dim newfeature As IFeature
                Dim connecctedPnt As IPoint
                newfeature = pFeatureCursor.NextFeature

                If Not newfeature Is Nothing Then
                    connecctedPnt = New ESRI.ArcGIS.Geometry.Point
                    Dim catchPolyLine As IPolyline
                    catchPolyLine = newfeature.ShapeCopy

                    If isInlet Then
                        catchPolyLine.QueryFromPoint(connecctedPnt)
                    Else
                        catchPolyLine.QueryToPoint(connecctedPnt)
                    End If

                    newProjectPointFeature.Shape = connecctedPnt
                    newProjectPointFeature.Store()

                End If

                ' The cursor is released on each pass, so only one spatial query cursor is open at
                ' a time.
                If Not pFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
                projectPointFeature = projectPointCursor.NextFeature

            Loop

            Marshal.ReleaseComObject(projectPointCursor)
            projectPointCursor = Nothing

            'Stop editing
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            m_hmsFunctions.setApLayerRenderer(projectPointFeaLay, projectPointApLayer.TagName, Nothing, "")
            m_app.StatusBar.Message(0) = "Copying model tables to project workspace..."


            ' Copy Table needed by HMS to the project geodatabase
            Dim tempNode As XmlNode = Nothing
            Dim modelTableNode As XmlNode = Nothing
            Dim retValue As Long
            modelTableNode = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "PrepareDataForModelExport", "ModelTables[@TagName='ModelTables']", "", "")
            Dim i As Long
            ' Each child of the ModelTables parameter of PrepareDataForModelExport describes one
            ' table copied into the project workspace.
            For i = 0 To modelTableNode.ChildNodes.Count - 1
                tempNode = modelTableNode.ChildNodes.Item(i)
                m_mousecursor.SetCursor(2)
                retValue = m_hmsFunctions.CopyModelTables(m_app, tempNode, projWorkspace)
            Next

            m_activeview.Refresh()
            m_app.StatusBar.Message(0) = ""
            System.Threading.Thread.Sleep(1000) 'Pause so the user can see the status bar message

            Dim catchmentFeatPath As String = catchmentGridApLayer.TargetLocation & catchmentGridApLayer.TargetDataset
            Dim rivervectorpath As String
            rivervectorpath = riverApLayer.TargetLocation & "\" & riverApLayer.TargetDataset
            Dim mapElementNameStr As String
            mapElementNameStr = apProgMgr.pUtils.GetMapElementName(m_doc, m_doc.FocusMap.Name, Nothing)

            ' Maximum Area: subbasins are subdivided inside an editor session using m_threshold as
            ' a whole number, so 2500.6 becomes 2501; a non-empty message from the subdivision
            ' ends the method.
            If StrComp(newProjectForm.cboMethod.Text, "Maximum Area", vbTextCompare) = 0 Then
                m_app.StatusBar.Message(0) = "Subdividing area to limit the maximum area..."

                ' Sub divide the subbasin
                polylineRiverDataset = pFeatureClass
                projWorkspace = polylineRiverDataset.Workspace
                ApConfig.startEditor(projWorkspace, Nothing)
                exMessage = HMSFunctions.SubbasinDivideByMaxCells(projApLayers, m_app, CLng(m_threshold), m_caption)
                ApConfig.stopEditor(projWorkspace, True, "")
                If exMessage <> "" Then
                    GenerateProjectLayersWk = exMessage
                    Exit Function
                End If

            End If

            m_doc.UpdateContents()
            m_activeview.Extent = envelop
            m_activeview.Refresh()

            ' Success also returns text, which OnClick shows in the same message box used for
            ' errors.
            exMessage = m_caption & " successfully completed."
            Exit Function
        Catch ex As Exception

            ' On an exception an open edit session is stopped without saving.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If

            exMessage = ex.ToString
            GenerateProjectLayersWk = exMessage
            Exit Function
        Finally

            ' Cleanup runs on every exit: COM objects are released, the temporary polygon output
            ' is deleted when possible, temp files are removed, the analysis environment is reset,
            ' and the geoprocessor's overwrite setting is restored.
            If Not pFeatureLayer2 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureLayer2)
                pFeatureLayer2 = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            If Not pFeatureClassStream Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClassStream)
                pFeatureClassStream = Nothing
            End If
            If Not checkStreamFeatureLayer Is Nothing Then
                Marshal.ReleaseComObject(checkStreamFeatureLayer)
                checkStreamFeatureLayer = Nothing
            End If
            If Not polylineRiverDataset Is Nothing Then
                Marshal.ReleaseComObject(polylineRiverDataset)
                polylineRiverDataset = Nothing
            End If
            If Not projWorkspace Is Nothing Then
                Marshal.ReleaseComObject(projWorkspace)
                projWorkspace = Nothing
            End If
            If Not m_areaRaster Is Nothing Then
                Marshal.ReleaseComObject(m_areaRaster)
                m_areaRaster = Nothing
            End If
            If Not m_watershedGeom Is Nothing Then
                Marshal.ReleaseComObject(m_watershedGeom)
                m_watershedGeom = Nothing
            End If
            If Not prjAdfFileInfo Is Nothing Then
                prjAdfFileInfo = Nothing
            End If
            If Not destFileInfo Is Nothing Then
                destFileInfo = Nothing
            End If
            If Not pointTopoOp Is Nothing Then
                Marshal.ReleaseComObject(pointTopoOp)
                pointTopoOp = Nothing
            End If
            If Not pSimpleFillSym Is Nothing Then
                Marshal.ReleaseComObject(pSimpleFillSym)
                pSimpleFillSym = Nothing
            End If
            If Not pRenderer Is Nothing Then
                Marshal.ReleaseComObject(pRenderer)
                pRenderer = Nothing
            End If
            If Not pFeatLayer Is Nothing Then
                Marshal.ReleaseComObject(pFeatLayer)
                pFeatLayer = Nothing
            End If

            ' Remove the intermediate datasets
            If Not polygonBasinDataset Is Nothing AndAlso polygonBasinDataset.CanDelete() Then
                polygonBasinDataset.Delete()
            End If
            If Not projectSubbasinFeaLayer Is Nothing Then
                polylineRiverDataset = projectSubbasinFeaLayer.FeatureClass
                If polylineRiverDataset.CanDelete() Then
                    polylineRiverDataset.Delete()
                End If
            End If
            If Not projectSubbasinFeaLayer Is Nothing Then
                Marshal.ReleaseComObject(projectSubbasinFeaLayer)
                projectSubbasinFeaLayer = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            If Not pFeatureLayer2 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureLayer2)
                pFeatureLayer2 = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not projectPointCursor Is Nothing Then
                Marshal.ReleaseComObject(projectPointCursor)
                projectPointCursor = Nothing
            End If
            If Not extractedHydroDEMGeo Is Nothing Then
                Marshal.ReleaseComObject(extractedHydroDEMGeo)
                extractedHydroDEMGeo = Nothing
            End If
            If Not extractedFlowDirGeo Is Nothing Then
                Marshal.ReleaseComObject(extractedFlowDirGeo)
                extractedFlowDirGeo = Nothing
            End If
            If Not extractedFlowAccGeo Is Nothing Then
                Marshal.ReleaseComObject(extractedFlowAccGeo)
                extractedFlowAccGeo = Nothing
            End If
            If Not maskFinalStreamGeoConditional Is Nothing Then
                Marshal.ReleaseComObject(maskFinalStreamGeoConditional)
                maskFinalStreamGeoConditional = Nothing
            End If
            If Not rasterMakerOp Is Nothing Then
                Marshal.ReleaseComObject(rasterMakerOp)
                rasterMakerOp = Nothing
            End If
            If Not mathOp Is Nothing Then
                Marshal.ReleaseComObject(mathOp)
                mathOp = Nothing
            End If
            If Not mathOp Is Nothing Then
                Marshal.ReleaseComObject(mathOp)
                mathOp = Nothing
            End If
            If Not mathOpeninted Is Nothing Then
                Marshal.ReleaseComObject(mathOpeninted)
                mathOpeninted = Nothing
            End If
            If Not hydrologyOp Is Nothing Then
                Marshal.ReleaseComObject(hydrologyOp)
                hydrologyOp = Nothing
            End If

            ' Clean up variables used in the cursor
            If Not idCurs Is Nothing Then
                Marshal.ReleaseComObject(idCurs)
                idCurs = Nothing
            End If

            apProgMgr.pUtils.Try2RemoveTempFiles("", "")

            ' Dispose COM object
            If Not pRasterAnalysisEnvironment Is Nothing Then
                pRasterAnalysisEnvironment.Reset()
                Marshal.ReleaseComObject(pRasterAnalysisEnvironment)
                pRasterAnalysisEnvironment = Nothing
            End If

            ' Restores the OverwriteOutput value read when the geoprocessor was created.
            GP.OverwriteOutput = successStatus

        End Try

    End Function
End Class
