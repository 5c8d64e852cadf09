' Resolves where a geoprocessing tool's output belongs and records that location on the configured
' output layer; for feature and table outputs it also opens or creates the dataset and reconciles
' its fields. The caller's aplayer is first replaced by the configured output layer, and then the
' IGPValue type picks a feature, table or raster branch. Full paths are resolved with
' CreateDataElement, and a missing container is created only when it matches the configured or
' default location. Bare names go to the configured location, the saved map document's default
' geodatabase, or the geoprocessing workspace. Failures return False with text in exMessage, and
' every exit runs the Finally cleanup.
#Region "Imports"
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
#End Region

Partial Public Class ApConfigGP
    Inherits ApConfig

    'Update the aplayer based on the gpValue and create a layer
    Public Shared Function UpdateOutputApLayerWithData(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, _
                                                       ByVal mapElementName As String, _
                                                       ByVal gpValue As IGPValue, ByRef aplayer As ApLayer, _
                                                       ByRef exMessage As String, _
                                                       Optional ByRef spRef As ISpatialReference = Nothing, _
                                                       Optional ByVal bCleanupFC As Boolean = False) As Boolean
        ' pDs is reused twice: first for the container of a resolved feature element, then for the
        ' existence test of the target feature class. It is released in Finally. The spRef
        ' parameter is tested for Nothing only where a full feature path cannot yet be resolved;
        ' elsewhere it is simply passed to the create helpers.
        Dim pDs As IDataset = Nothing
        ' In the raster branch this holds the full output path minus its last segment, which is
        ' the folder or geodatabase that should contain the raster.
        Dim sMapElementName As String = ""

        Dim pWorkspace As IWorkspace = Nothing
        Dim pFdsDataset As IDataset = Nothing
        Dim fds2_gp As IFeatureDataset = Nothing
        Dim pFWS As IFeatureWorkspace = Nothing
        Dim pFD As IFeatureDataset = Nothing
        Dim outFeatureClass As IFeatureClass = Nothing
        Dim pFeatLay As IFeatureLayer = Nothing
        ' Becomes the feature dataset name when the resolved element sits inside one, or
        ' mapElementName for a bare-name output. It stays Nothing for a feature class that sits
        ' directly in a workspace.
        Dim outDataset As String = Nothing
        ' Receives the message from AddFieldAO when a required field cannot be added; that message
        ' is then appended to exMessage.
        Dim m_strAMsg As String = Nothing
        Dim m_strWorkspaceName As String = Nothing
        Dim m_strMxdDirectory As String = Nothing
        Dim m_strGdbDirectory As String = Nothing
        ' outRasterLocation and outRasterData are the container and the optional sub-dataset name
        ' handed to UpdateApLayer for raster outputs. outRasterData is empty when the whole path
        ' is the location.
        Dim outRasterLocation As String = ""
        Dim outRasterData As String = Nothing
        ' Passed to the raster-workspace and file-geodatabase create helpers.
        Dim bCreated As Boolean

        ' Starts False, so the Catch path and any exit that does not set it report failure.
        Dim bReturn As Boolean
        Dim gpUtils As IGPUtilities2 = Nothing

        Try
            ' An empty output value returns True at once, before GetApLayer runs, so aplayer and
            ' its fields are left exactly as passed.
            If gpValue.IsEmpty Then
                bReturn = True
                ' A GoTo out of the Try still runs the Finally block before reaching Exithere.
                ' Every early exit below relies on this for COM cleanup.
                GoTo Exithere
            End If

            ' The local gpUtils serves Workspace, OpenDatasetFromLocation, Exists and
            ' OpenTableFromString below, while data elements are built through the class's
            ' m_gpUtilities.
            gpUtils = New GPUtilities()

            Dim tagName As String
            Dim outWsName As String ' file name
            Dim sLocation As String
            Dim datasetName As String
            Dim GpVectorValue As String
            Dim vectorLocation As String
            Dim m_strMxdName As String
            Dim fields As ApFields

            tagName = aplayer.TagName
            Dim sDataSet As String = ""
            Dim outApLayer As ApLayer
            ' Asks GetApLayer for the output layer with the same tag under this config node and
            ' map element. The call passes the Output layer type, point geometry, and Nothing for
            ' both ApHas arguments.
            outApLayer = GetApLayer(apProgMgr, configNodeName, mapElementName, _
                                     tagName, sDataSet, True, _
                                     ApLayer.ApLayerType.Output, esriGeometryType.esriGeometryPoint, _
                                     ApLayer.ApHas.[Nothing], ApLayer.ApHas.[Nothing], Nothing)
            ' With no configured match, the incoming layer is used as is; a configured match
            ' inherits the caller's Index.
            If outApLayer Is Nothing Then
                outApLayer = aplayer
            Else
                outApLayer.Index = aplayer.Index
            End If
            ''Nov 9, 2006
            outApLayer.CanCreate = aplayer.CanCreate

            'if we pass an argument into the function with already defined Fields (by the tool), need to add them here
            For Each aplayerField As ApField In aplayer.Fields.Values
                ' Fields the tool already defined are merged by tag name. Missing ones are added
                ' as the same ApField object, and existing ones take the tool's MustExist value.
                Dim layerField As ApField = outApLayer.Fields.GetApFieldByTagName(aplayerField.TagName)
                If layerField Is Nothing Then
                    layerField = aplayerField
                    outApLayer.Fields.Add(aplayerField, aplayerField.TagName)
                End If
                ''Nov 10, 2006
                If Not layerField Is Nothing Then
                    layerField.MustExist = aplayerField.MustExist
                End If
            Next

            ' From here on, aplayer and outApLayer are the same object. Because aplayer is ByRef,
            ' the caller receives the resolved layer even if a later step fails.
            aplayer = outApLayer

            ' Feature outputs, given either as a layer value or as a feature class data element.
            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                ' A backslash marks a full catalog path. Text without one is a bare name, which
                ' the Else branch places in the configured, default or geoprocessing-workspace
                ' location.
                If gpValue.GetAsText.Contains("\") Then
                    Dim fc_gp As IDataElement = Nothing
                    Try
                        ' Any exception from CreateDataElement is treated as an unresolved path.
                        ' The code below then tries to open or create the missing geodatabase or
                        ' feature dataset and resolves the element again.
                        fc_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")
                    Catch ex As Exception
                        fc_gp = Nothing
                    End Try
                    If fc_gp Is Nothing Then
                        GpVectorValue = gpValue.GetAsText
                        ' The path is read as workspace\featuredataset\featureclass. For
                        ' C:\data\Out.gdb\FDS\Streams, the next steps give outfds_gp
                        ' C:\data\Out.gdb\FDS, GpVectorValue C:\data\Out.gdb and sLocation
                        ' C:\data. A path with fewer than three segments makes an index negative,
                        ' and the outer Catch then returns False with the exception text.
                        Dim vecSplits() As String = GpVectorValue.Split("\"c)
                        'Location
                        GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 1).Length - 1)
                        'FDS
                        Dim outfds_gp As String = GpVectorValue
                        GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 2).Length - 1)
                        ' Nothing here means the geodatabase could not be opened, which leads to
                        ' the create-or-fail logic further down.
                        pWorkspace = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace( _
                                    GpVectorValue, 0) ' geodatabase workspace
                        'geodatabase location
                        sLocation = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 3).Length - 1)
                        ' spRef is viewed through its resolution and tolerance interfaces. The
                        ' casts can come before the Nothing check because casting Nothing simply
                        ' yields Nothing.
                        Dim pSpatialReferenceResolution As ISpatialReferenceResolution
                        Dim pSpatialReferenceTolerance As ISpatialReferenceTolerance
                        'projection would be needed
                        'create environment
                        pSpatialReferenceResolution = spRef
                        pSpatialReferenceTolerance = spRef
                        ' A spatial reference is required on this path because a feature dataset
                        ' or geodatabase may have to be created for the output.
                        If spRef Is Nothing Then
                            exMessage = "The spatial reference is not set for the input(s)."
                            bReturn = False
                            GoTo Exithere
                        End If
                        ' Resets resolution and tolerance to their defaults on the spatial
                        ' reference object the caller passed in. The caller therefore sees the
                        ' change after return, and it applies to whatever is created with it.
                        pSpatialReferenceResolution.SetDefaultXYResolution()
                        pSpatialReferenceResolution.SetDefaultMResolution()
                        pSpatialReferenceResolution.SetDefaultZResolution()

                        pSpatialReferenceTolerance.SetDefaultMTolerance()
                        pSpatialReferenceTolerance.SetDefaultXYTolerance()
                        pSpatialReferenceTolerance.SetDefaultZTolerance()
                        ' The geodatabase could not be opened. Work out the default vector
                        ' location, and create the geodatabase only if the output's geodatabase
                        ' path is exactly that location.
                        If pWorkspace Is Nothing Then
                            Dim vectorLocation2 As String = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                            ' K_DefaultLocation inside the configured location means no explicit
                            ' target is set. The default then comes from the saved map document
                            ' or, failing that, from the geoprocessing workspace.
                            If vectorLocation2.Contains(ApConfigWork.K_DefaultLocation) Then
                                Dim bHasNothing As Boolean = False
                                If Not ApProgMgrInMap Is Nothing Then
                                    ' bHasNothing holds the result of IsDocumentSaved. When True,
                                    ' the default workspace sits beside the map document and is
                                    ' named after it.
                                    bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                    If bHasNothing Then
                                        m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                        If m_strMxdDirectory.EndsWith("\") Then
                                            m_strMxdDirectory = m_strMxdDirectory.Substring(0, m_strMxdDirectory.Length - 1)
                                        End If
                                        m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                        If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                            m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                        End If

                                        ' Location type 0 selects a personal geodatabase (.mdb);
                                        ' any other value selects a file geodatabase (.gdb). For a
                                        ' map document Basin.mxd in D:\proj with type 1, this
                                        ' yields D:\proj\Basin.gdb.
                                        Dim iConfigWorkspaceType As Integer = apProgMgr.GetLocationType(configNodeName, 0)
                                        Dim strSuffix As String = ""
                                        If iConfigWorkspaceType = 0 Then
                                            strSuffix = ".mdb"
                                        Else
                                            strSuffix = ".gdb"
                                        End If
                                        m_strWorkspaceName = m_strMxdName + strSuffix
                                        vectorLocation2 = m_strMxdDirectory + "\" + m_strWorkspaceName
                                    End If
                                End If

                                ' With no saved map document to derive from, the geoprocessing
                                ' workspace becomes the default. A plain folder workspace is
                                ' rejected, because a feature dataset needs a geodatabase.
                                If Not bHasNothing Then
                                    vectorLocation2 = m_gpUtilities.Workspace
                                    pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                            vectorLocation2, 0)
                                    If Not pWorkspace Is Nothing AndAlso pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                        exMessage = "The default vector location (" & vectorLocation2 & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                        bReturn = False
                                        GoTo Exithere
                                    End If
                                End If
                            End If

                            '' check to see if location to create the file geodatabase exists
                            If GpVectorValue = vectorLocation2 Then
                                m_strWorkspaceName = vecSplits(vecSplits.Length - 3)
                                ' The geodatabase name is the third segment from the end (Out.gdb
                                ' in the example), and sLocation is its parent folder. After
                                ' creation the data element is resolved again.
                                pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, sLocation, mapElementName, spRef)
                                If pWorkspace Is Nothing Then
                                    exMessage = "Cannot create output path location " + outfds_gp + "."
                                    bReturn = False
                                    GoTo Exithere
                                Else
                                    Try
                                        fc_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")
                                    Catch ex As Exception
                                        fc_gp = Nothing
                                    End Try
                                End If
                            Else
                                exMessage = "Output path location " + outfds_gp + " does not exist."
                                bReturn = False
                                GoTo Exithere
                            End If
                        Else
                            ' The geodatabase opened, so only the feature dataset can be missing;
                            ' it is the second segment from the end (FDS in the example). It is
                            ' looked up and, if absent, created with spRef.
                            datasetName = vecSplits(vecSplits.Length - 2)
                            ''for local geodatabases
                            pFdsDataset = CType(GetDatasetByName(0, GpVectorValue, datasetName, datasetName, esriDatasetType.esriDTFeatureDataset, pWorkspace, exMessage), IDataset)
                            If pFdsDataset Is Nothing Then
                                pFWS = pWorkspace
                                Try
                                    ' A creation error is kept in exMessage and combined with the
                                    ' not-exist message below, so the caller sees both.
                                    pFD = pFWS.CreateFeatureDataset(datasetName, spRef)
                                Catch ex As Exception
                                    exMessage = ex.Message
                                End Try
                                If pFD Is Nothing Then
                                    If exMessage <> "" Then
                                        exMessage = exMessage & vbCrLf & "Output path location " & outfds_gp & " does not exist."
                                    Else
                                        exMessage = "Output path location " & outfds_gp & " does not exist."
                                    End If

                                    bReturn = False
                                    GoTo Exithere
                                Else
                                    Try
                                        fc_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")
                                    Catch ex As Exception
                                        fc_gp = Nothing
                                    End Try

                                End If
                            End If
                        End If
                    End If

                    ' After all repair attempts, an element that is still unresolved means the
                    ' path cannot be used.
                    If fc_gp Is Nothing Then
                        exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                        bReturn = False
                        GoTo Exithere
                    End If
                    ' GetPath is treated as the element's container. If it opens as a feature
                    ' dataset, the dataset name is stripped: C:\data\Out.gdb\FDS gives
                    ' GpVectorValue C:\data\Out.gdb and outDataset FDS.
                    GpVectorValue = fc_gp.GetPath
                    pDs = gpUtils.OpenDatasetFromLocation(fc_gp.GetPath)
                    If TypeOf pDs Is IFeatureDataset Then
                        fds2_gp = CType(pDs, IFeatureDataset)
                        outDataset = fds2_gp.Name
                        GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - outDataset.Length - 1)
                    End If
                    ' outWsName is the output's own name and is later passed as both name
                    ' arguments of UpdateApLayerAndNode.
                    outWsName = fc_gp.Name
                Else
                    'create the output directory name
                    GpVectorValue = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                    If GpVectorValue.Contains(ApConfigWork.K_DefaultLocation) Then
                        Dim bHasNothing As Boolean = False
                        If Not ApProgMgrInMap Is Nothing Then
                            bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                            If bHasNothing Then
                                m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                If m_strMxdDirectory.EndsWith("\") Then
                                    m_strMxdDirectory = m_strMxdDirectory.Substring(0, m_strMxdDirectory.Length - 1)
                                End If
                                m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                    m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                End If

                                Dim iConfigWorkspaceType As Integer = apProgMgr.GetLocationType(configNodeName, 0)
                                Dim strSuffix As String = ""
                                If iConfigWorkspaceType = 0 Then
                                    strSuffix = ".mdb"
                                Else
                                    strSuffix = ".gdb"
                                End If
                                m_strWorkspaceName = m_strMxdName + strSuffix
                                ' The default geodatabase is created beside the saved map
                                ' document, and its path is written back with SetVectorLocation.
                                ' Later calls then find an explicit location instead of the
                                ' default marker.
                                pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, m_strMxdDirectory, mapElementName, spRef)
                                If Not pWorkspace Is Nothing Then
                                    GpVectorValue = pWorkspace.PathName
                                    apProgMgr.SetVectorLocation(configNodeName, GpVectorValue, mapElementName)
                                Else
                                    exMessage = "Could not create default vector location " + m_strMxdDirectory + "\" + m_strWorkspaceName + "."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                            End If
                        End If

                        ' With an unsaved document or no map context, the geoprocessing workspace
                        ' is used instead, and a folder workspace is rejected.
                        If Not bHasNothing Then
                            GpVectorValue = gpUtils.Workspace
                            pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                    GpVectorValue, 0)
                            If Not pWorkspace Is Nothing Then
                                If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                    exMessage = "The default vector location (" & GpVectorValue & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                                If GpVectorValue.EndsWith("\") Then
                                    GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - 1)
                                End If
                                ' Splits the workspace path into parent folder and name and hands
                                ' both to CreateTargetVectorWorkspace. For example,
                                ' E:\work\Hydro.gdb gives sLocation E:\work and name Hydro.gdb.
                                Dim vecSplits() As String = GpVectorValue.Split("\"c)
                                sLocation = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 1).Length - 1)
                                m_strWorkspaceName = vecSplits(vecSplits.Length - 1)
                                pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, sLocation, mapElementName, spRef)
                                If pWorkspace Is Nothing Then
                                    exMessage = "Cannot create default vector location " + GpVectorValue + "."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                            End If
                        End If

                    Else
                        ' An explicit configured location is first trimmed of a trailing
                        ' backslash. This makes the last split segment the workspace name rather
                        ' than an empty string.
                        If GpVectorValue.EndsWith("\") Then
                            GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - 1)
                        End If
                        Dim vecSplits() As String = GpVectorValue.Split("\"c)
                        sLocation = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 1).Length - 1)
                        m_strWorkspaceName = vecSplits(vecSplits.Length - 1)
                        pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, sLocation, mapElementName, spRef)
                        If pWorkspace Is Nothing Then
                            exMessage = "Cannot create default vector location " + GpVectorValue + "."
                            bReturn = False
                            GoTo Exithere
                        End If
                    End If

                    ' For bare-name outputs, mapElementName is recorded as the dataset and the
                    ' value text as the output name.
                    outDataset = mapElementName
                    outWsName = gpValue.GetAsText
                End If

                ' Records the resolved location, dataset and name on the layer and on its config
                ' node. This happens even when the layer must not be created, so the location is
                ' kept either way.
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, _
                                      outWsName, outWsName, _
                                      GpVectorValue, outDataset)
                ' CanCreate No or Nothing stops after the location is recorded. The method returns
                ' True without opening or creating the feature class.
                If aplayer.CanCreate = ApLayer.ApLayerCreation.No Or aplayer.CanCreate = ApLayer.ApLayerCreation.[Nothing] Then
                    bReturn = True
                    GoTo Exithere
                End If

                Try
                    Dim strLocation As String
                    ' The existence test builds TargetLocation, adds TargetDataset when it is set,
                    ' then adds the layer name. Any exception counts as not existing.
                    If Not aplayer.TargetDataset = "" Then
                        strLocation = (aplayer.TargetLocation + "\" + aplayer.TargetDataset)
                    Else
                        strLocation = aplayer.TargetLocation
                    End If
                    'Test if exists
                    pDs = gpUtils.OpenDatasetFromLocation(strLocation + "\" + aplayer.Name)
                Catch ex As Exception
                    pDs = Nothing
                End Try
                ' An existing dataset is reused. Otherwise a raster catalog or a feature class is
                ' created from the layer's definition, and those helpers fill exMessage on
                ' failure.
                If Not pDs Is Nothing Then
                    outFeatureClass = CType(pDs, IFeatureClass)
                ElseIf TypeOf gpValue Is IGPRasterCatalogLayer Or TypeOf gpValue Is IDERasterCatalog Then
                    outFeatureClass = CType(CreateRasterCatalogGP(aplayer, exMessage), IFeatureClass)
                Else
                    outFeatureClass = CreateFeatureClassGP(aplayer, exMessage, spRef)
                End If
                ' A failed open or create returns False, leaving the helper's message in
                ' exMessage.
                If outFeatureClass Is Nothing Then
                    bReturn = False
                    GoTo Exithere
                End If
                ' The feature class is wrapped in a new FeatureLayer named after the ApLayer and
                ' stored in aplayer.pLayer for the caller.
                pFeatLay = New FeatureLayer()
                pFeatLay.FeatureClass = outFeatureClass
                pFeatLay.Name = aplayer.Name
                aplayer.pLayer = pFeatLay
                fields = aplayer.Fields

                ' How the MustExist codes are used here: fields marked Required are forced to 3,
                ' meaning the field is added when missing, while 1 and 2 only report a missing
                ' field.
                For Each apFlds As ApField In outApLayer.Fields.Values
                    If apFlds.Required Then
                        apFlds.MustExist = 3
                    End If
                Next
                ' Fields from aplayer.Fields are merged by tag name. An existing field takes the
                ' incoming MustExist only if it is not Required, so the forced 3 above is kept.
                For Each layerFld As ApField In fields.Values
                    Dim aplayerField As ApField = outApLayer.Fields.GetApFieldByTagName(layerFld.TagName)
                    If aplayerField Is Nothing Then
                        aplayerField = layerFld
                        outApLayer.Fields.Add(layerFld, layerFld.TagName)
                    Else
                        ''added Nov 13, 2006
                        If Not aplayerField.Required Then   ''only update existence requirement for non-required fields
                            aplayerField.MustExist = layerFld.MustExist
                        End If
                    End If
                Next

                ''test the existence of the fields
                For Each layerFld As ApField In outApLayer.Fields.Values
                    ' A missing field with MustExist 1 or 2 is appended to exMessage but does not
                    ' change the result, so the method can return True with a non-empty exMessage.
                    ' FindField returns -1 when the name is absent.
                    If layerFld.MustExist = 2 OrElse layerFld.MustExist = 1 Then  ''2 = ValueRequired
                        If Not outFeatureClass.FindField(layerFld.Name) <> -1 Then
                            exMessage += vbCrLf & layerFld.Name & " does not exist for " & outApLayer.TagName & "!"
                        End If
                    End If

                    ' A missing field with MustExist 3 is added through AddFieldAO, which receives
                    ' the layer and the field's tag name. A failure only appends its message to
                    ' exMessage.
                    If layerFld.MustExist = 3 Then
                        If outFeatureClass.FindField(layerFld.Name) = -1 Then
                            If Not AddFieldAO(outFeatureClass, outApLayer, layerFld.TagName, m_strAMsg) Then
                                exMessage += vbCrLf & m_strAMsg
                            End If
                        End If
                    End If
                Next

            '*** tableViews
            ElseIf TypeOf gpValue Is IGPTableView Or TypeOf gpValue Is IDETable Then
                ' Table outputs follow the feature logic with one path level fewer. A table sits
                ' directly in its workspace, so there is no feature dataset to open or create.
                If gpValue.GetAsText.Contains("\") Then
                    Dim t_gp As IDataElement = Nothing
                    Try
                        t_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPTableViewType, "")
                    Catch ex As Exception
                        t_gp = Nothing
                    End Try
                    If t_gp Is Nothing Then
                        GpVectorValue = gpValue.GetAsText
                        ' For C:\data\Out.gdb\Gauges, the next step leaves GpVectorValue as
                        ' C:\data\Out.gdb, the workspace that must hold the table.
                        Dim vecSplits() As String = GpVectorValue.Split("\"c)
                        'location
                        GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 1).Length - 1)
                        pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                    GpVectorValue, 0) ' geodatabase workspace

                        ' The workspace is missing. The same default-location rules as for
                        ' features decide whether it may be created.
                        If pWorkspace Is Nothing Then
                            '' check to see if location to create the file geodatabase exists
                            ''can not open the file Geodatabase, try to create it
                            vectorLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                            If vectorLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                                Dim bHasNothing As Boolean = False
                                If Not ApProgMgrInMap Is Nothing Then
                                    bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                    If bHasNothing Then
                                        m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                        If m_strMxdDirectory.EndsWith("\") Then
                                            m_strMxdDirectory = m_strMxdDirectory.Substring(0, m_strMxdDirectory.Length - 1)
                                        End If
                                        m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                        If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                            m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                        End If
                                        Dim iConfigWorkspaceType As Integer = apProgMgr.GetLocationType(configNodeName, 0)
                                        Dim strSuffix As String = ""
                                        If iConfigWorkspaceType = 0 Then
                                            strSuffix = ".mdb"
                                        Else
                                            strSuffix = ".gdb"
                                        End If
                                        m_strWorkspaceName = m_strMxdName + strSuffix
                                        vectorLocation = m_strMxdDirectory + "\" + m_strWorkspaceName
                                    End If
                                End If
                                If Not bHasNothing Then
                                    vectorLocation = m_gpUtilities.Workspace
                                    pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                            vectorLocation, 0)
                                    If Not pWorkspace Is Nothing AndAlso pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                        exMessage = "The default vector location (" & vectorLocation & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                        bReturn = False
                                        GoTo Exithere
                                    End If
                                End If
                            End If

                            ' Creation is allowed only when the missing workspace equals the
                            ' resolved location. The workspace name is the second segment from the
                            ' end (Out.gdb) and sLocation is its parent (C:\data). An empty map
                            ' element name is passed.
                            If GpVectorValue = vectorLocation Then
                                m_strWorkspaceName = vecSplits(vecSplits.Length - 2)
                                sLocation = GpVectorValue.Substring(0, GpVectorValue.Length - m_strWorkspaceName.Length - 1)
                                pWorkspace = CreateTargetVectorWorkspace( _
                                                apProgMgr, m_strWorkspaceName, sLocation, "", spRef)
                                If pWorkspace Is Nothing Then
                                    exMessage = "Cannot create output path location " + GpVectorValue + "."
                                    bReturn = False
                                    GoTo Exithere
                                Else
                                    Try
                                        t_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPTableViewType, "")
                                    Catch ex As Exception
                                        t_gp = Nothing
                                    End Try
                                End If
                            Else
                                exMessage = "Output path location " + GpVectorValue + " does not exist."
                                bReturn = False
                                GoTo Exithere
                            End If
                        End If
                    End If

                    If t_gp Is Nothing Then
                        exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                        bReturn = False
                        GoTo Exithere
                    End If
                    ' The resolved element's path is used directly as the table's location.
                    GpVectorValue = t_gp.GetPath
                    outWsName = t_gp.Name
                Else
                    'create the output directory name
                    GpVectorValue = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                    vectorLocation = GpVectorValue
                    outWsName = gpValue.GetAsText
                    pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                GpVectorValue, 0)
                    If pWorkspace Is Nothing Then
                        If vectorLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                            Dim bHasNothing As Boolean = False
                            If Not ApProgMgrInMap Is Nothing Then
                                bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                If bHasNothing Then
                                    m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                    If m_strMxdDirectory.EndsWith("\") Then
                                        m_strMxdDirectory = m_strMxdDirectory.Substring(0, m_strMxdDirectory.Length - 1)
                                    End If
                                    m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                    If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                        m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                    End If
                                    Dim iConfigWorkspaceType As Integer = apProgMgr.GetLocationType(configNodeName, 0)
                                    Dim strSuffix As String = ""
                                    If iConfigWorkspaceType = 0 Then
                                        strSuffix = ".mdb"
                                    Else
                                        strSuffix = ".gdb"
                                    End If
                                    m_strWorkspaceName = m_strMxdName + strSuffix
                                    vectorLocation = m_strMxdDirectory + "\" + m_strWorkspaceName
                                    GpVectorValue = vectorLocation
                                    ' In the saved-document case, the default workspace is created
                                    ' immediately and recorded with SetVectorLocation, as in the
                                    ' feature branch.
                                    pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, m_strMxdDirectory, "", spRef)
                                    If Not pWorkspace Is Nothing Then
                                        GpVectorValue = pWorkspace.PathName
                                        apProgMgr.SetVectorLocation(configNodeName, GpVectorValue, mapElementName)
                                    Else
                                        exMessage = "Could not create default vector location " + m_strMxdDirectory + "\" + m_strWorkspaceName + "."
                                        bReturn = False
                                        GoTo Exithere
                                    End If
                                End If

                            End If
                            ' Without a saved document, the geoprocessing workspace becomes the
                            ' location, and a plain folder is rejected.
                            If Not bHasNothing Then
                                vectorLocation = m_gpUtilities.Workspace
                                GpVectorValue = vectorLocation
                                pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                        vectorLocation, 0)
                                If Not pWorkspace Is Nothing AndAlso pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                    exMessage = "The default vector location (" & vectorLocation & ") cannot be a directory. Modify the current geoprocessing workspace or set the Arc Hydro target locations."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                            End If
                        End If
                    Else
                        ' The configured location opened. It is reopened after trimming a trailing
                        ' backslash and, if that fails, created from its parent folder and last
                        ' segment without a spatial reference.
                        GpVectorValue = vectorLocation
                        If GpVectorValue.EndsWith("\") Then
                            GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - 1)
                        End If
                        pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace( _
                                                GpVectorValue, 0)
                        If pWorkspace Is Nothing Then
                            Dim vecSplits() As String = GpVectorValue.Split("\"c)
                            sLocation = GpVectorValue.Substring(0, GpVectorValue.Length - vecSplits(vecSplits.Length - 1).Length - 1)
                            m_strWorkspaceName = vecSplits(vecSplits.Length - 1)
                            pWorkspace = CreateTargetVectorWorkspace(apProgMgr, m_strWorkspaceName, sLocation, "", Nothing)
                        End If
                        If pWorkspace Is Nothing Then
                            exMessage = "Cannot create default vector location " + GpVectorValue + "."
                            bReturn = False
                            GoTo Exithere
                        End If
                    End If
                End If

                ' Both UpdateApLayer and UpdateApLayerAndNode receive the location with an empty
                ' dataset, since a table here never sits inside a feature dataset.
                UpdateApLayer(apProgMgr, aplayer, outWsName, outWsName, GpVectorValue, "")
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, _
                                     outWsName, outWsName, _
                                     GpVectorValue, "")
                ' As for feature outputs, CanCreate No or Nothing returns True right after the
                ' location is recorded.
                If aplayer.CanCreate = ApLayer.ApLayerCreation.No Or aplayer.CanCreate = ApLayer.ApLayerCreation.[Nothing] Then
                    bReturn = True
                    GoTo Exithere
                End If

                Dim pTableClass As ITable
                ' Existence is tested on the output value itself. An existing table is opened from
                ' TargetLocation plus name; otherwise CreateTableGP builds it and fills exMessage
                ' on failure.
                If gpUtils.Exists(gpValue) Then
                    pTableClass = gpUtils.OpenTableFromString(aplayer.TargetLocation + "\" + aplayer.Name)
                Else
                    pTableClass = CreateTableGP(aplayer, exMessage)
                End If

                ' A table that can be neither opened nor created ends the call with False.
                If pTableClass Is Nothing Then
                    bReturn = False
                    GoTo Exithere
                End If

                aplayer.pTable = pTableClass
                fields = aplayer.Fields

                outApLayer.TargetLocation = aplayer.TargetLocation
                outApLayer.Name = aplayer.Name

                ' The same field reconciliation as for feature classes is applied to the table:
                ' Required fields are forced to 3 and added if missing, while 1 and 2 are only
                ' reported.
                For Each apFlds As ApField In outApLayer.Fields.Values
                    If apFlds.Required Then
                        apFlds.MustExist = 3
                    End If
                Next
                For Each layerFld As ApField In fields.Values
                    Dim aplayerField As ApField = outApLayer.Fields.GetApFieldByTagName(layerFld.TagName)
                    If aplayerField Is Nothing Then
                        aplayerField = layerFld
                        outApLayer.Fields.Add(layerFld, layerFld.TagName)
                    Else
                        ''added Nov 13, 2006
                        If Not aplayerField.Required Then   ''only update existence requirement for non-required fields
                            aplayerField.MustExist = layerFld.MustExist
                        End If
                    End If
                Next
                ''test the existence of the fields
                For Each layerFld As ApField In outApLayer.Fields.Values
                    If layerFld.MustExist = 2 OrElse layerFld.MustExist = 1 Then  ' ValueRequired
                        If Not pTableClass.FindField(layerFld.Name) <> -1 Then
                            exMessage += vbCrLf & layerFld.Name & " does not exist for " & outApLayer.TagName & "!"
                        End If
                    End If

                    If layerFld.MustExist = 3 Then
                        If pTableClass.FindField(layerFld.Name) = -1 Then
                            If Not AddFieldAO(pTableClass, outApLayer, layerFld.TagName, m_strAMsg) Then
                                exMessage += vbCrLf & m_strAMsg
                            End If
                        End If
                    End If
                Next

            End If

            'This section is for a spatial data workspace and raster feature.
            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                ' Raster outputs are tested in a separate If that follows the feature and table
                ' branches. This branch only resolves and records a location; no raster is created
                ' here.
                If gpValue.GetAsText.Contains("\") Then
                    Dim r_gp As IDataElement = Nothing
                    Try
                        'The following line of code comes up with an exception when a filename is used as a dataset.
                        r_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerType, "")
                    Catch ex As Exception
                        r_gp = Nothing
                    End Try

                    ' The element could not be resolved. For C:\ras\fdr\grid1, the next step gives
                    ' sMapElementName C:\ras\fdr, the container that must exist. A .gdb container
                    ' is opened as a file geodatabase and anything else as a raster workspace.
                    If r_gp Is Nothing Then
                        GpVectorValue = gpValue.GetAsText
                        Dim RasSplits() As String = GpVectorValue.Split("\"c)
                        'Location

                        GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - RasSplits(RasSplits.Length - 1).Length - 1)
                        sMapElementName = GpVectorValue
                        If GpVectorValue.ToLower.EndsWith(".gdb") Then
                            pWorkspace = apProgMgr.pUtils.Try2OpenFileGDB(sMapElementName, 0)
                        Else
                            pWorkspace = apProgMgr.pUtils.OpenRasterWorkspace( _
                                sMapElementName) ' geodatabase workspace
                        End If
                        ' The container is missing. For a folder container, the parent (C:\ras) is
                        ' opened and the folder name (fdr) is kept as rdatasetName. A missing .gdb
                        ' is handled in the Else below.
                        If pWorkspace Is Nothing Then
                            '' check to see if location to create the file geodatabase exists
                            If Not GpVectorValue.ToLower.EndsWith(".gdb") Then ''for .gdb n/a
                                GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - RasSplits(RasSplits.Length - 2).Length - 1)
                                'Check workspace... create dataset?
                                pWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(GpVectorValue)
                                Dim rdatasetName As String = RasSplits(RasSplits.Length - 2)
                                ' Both levels are missing. The folder may be created only when its
                                ' parent is exactly the configured raster location.
                                If pWorkspace Is Nothing Then
                                    ' does not exists...  Does default location exist?

                                    If GpVectorValue = apProgMgr.GetRasterLocation(configNodeName, mapElementName) Then
                                        ' The folder named in the path (C:\ras\fdr) is created as
                                        ' a raster workspace and then resolved at RasExec.
                                        pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace(sMapElementName, bCreated)
                                        If Not pWorkspace Is Nothing Then
                                            GoTo RasExec
                                        Else
                                            exMessage = "Cannot create output path location " + sMapElementName + "."
                                            bReturn = False
                                            GoTo Exithere
                                        End If
                                    Else
                                        exMessage = "Output path location " + sMapElementName + " does not exist."
                                        bReturn = False
                                        GoTo Exithere
                                    End If
                                Else
                                    ' rasterlocation? , is it default? set to default and create workspace
                                    Dim outRasLocation As String = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                                    ' The configured raster location is trimmed of a trailing
                                    ' backslash. If it still holds the default marker, the parent
                                    ' folder is saved as the raster location so that the
                                    ' comparison below matches.
                                    If outRasLocation.EndsWith("\") Then
                                        outRasLocation = outRasLocation.Substring(0, (Len(outRasLocation) - 1))
                                    End If
                                    If outRasLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                                        apProgMgr.SetRasterLocation(configNodeName, GpVectorValue, mapElementName)
                                        outRasLocation = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                                    End If

                                    ' The comparison is trimmed and case-insensitive. When the
                                    ' parent is the raster location and the missing folder has the
                                    ' map element's name (fdr for map element fdr), the folder is
                                    ' created; a differently named folder is an error.
                                    If Trim(UCase(outRasLocation)) = Trim(UCase(GpVectorValue)) Then
                                        If Trim(UCase(rdatasetName)) = Trim(UCase(mapElementName)) Then
                                            pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace(sMapElementName, bCreated)
                                            GoTo RasExec
                                        Else
                                            exMessage = "Output path location " + sMapElementName + " does not exist."
                                            bReturn = False
                                            GoTo Exithere
                                        End If
                                    End If

                                    ' A parent that does not match the raster location still leads
                                    ' to RasExec, where CreateDataElement makes the final
                                    ' decision.
                                    If Not pWorkspace Is Nothing Then GoTo RasExec

                                    exMessage = "Output path location " + sMapElementName + " does not exist and is different from the default raster location."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                            Else

                                ' A missing file geodatabase may be created only when it equals
                                ' the configured raster location as an exact string. It is created
                                ' from its parent folder and its name with extension:
                                ' C:\ras\Out.gdb\grid1 gives C:\ras and Out.gdb.
                                Dim outRasLocation As String = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                                If outRasLocation.EndsWith("\") Then
                                    outRasLocation = outRasLocation.Substring(0, (Len(outRasLocation) - 1))
                                End If
                                'Check ours first
                                If GpVectorValue = outRasLocation Then 'We know it doesn't exist, let's create it
                                    'We know it doesn't look for default on this one...

                                    'And Try to create it to test
                                    pWorkspace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB( _
                                        sMapElementName.Substring(0, sMapElementName.Length - RasSplits(RasSplits.Length - 2).Length - 1), RasSplits(RasSplits.Length - 2), _
                                        apProgMgr.pApp.hWnd, bCreated, Nothing, True)
                                    If Not pWorkspace Is Nothing Then
                                        GoTo RasExec
                                    Else
                                        exMessage = "Cannot create output path location " + sMapElementName + "."
                                        bReturn = False
                                        GoTo Exithere
                                    End If

                                ElseIf outRasLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                                    'Does it contain default?
                                    'No, don't know if we can create gdb.
                                    'So default or nothing.
                                    'So try to change both gdb and raster to default... if no can do, returns nothing
                                    Dim bHasNothing As Boolean = False

                                    If Not ApProgMgrInMap Is Nothing Then
                                        bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                                        If bHasNothing Then
                                            m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                            If m_strMxdDirectory.EndsWith("\") Then
                                                m_strMxdDirectory = m_strMxdDirectory.Substring(0, m_strMxdDirectory.Length - 1)
                                            End If
                                            m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                            If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                                m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                            End If
                                            ' With raster location type 1, the default is a file
                                            ' geodatabase named after the saved map document. It
                                            ' is created only when the output's geodatabase is
                                            ' exactly that path, and the raster location is then
                                            ' saved.
                                            If apProgMgr.GetLocationType(configNodeName, 1) = 1 Then
                                                m_strWorkspaceName = m_strMxdName + ".gdb"
                                                m_strGdbDirectory = m_strMxdDirectory + "\" + m_strWorkspaceName
                                                If GpVectorValue = m_strGdbDirectory Then
                                                    pWorkspace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(m_strMxdDirectory, m_strMxdName, _
                                                                    apProgMgr.pApp.hWnd, bCreated, Nothing, True)
                                                    If Not pWorkspace Is Nothing Then
                                                        apProgMgr.SetRasterLocation(configNodeName, GpVectorValue, mapElementName)
                                                        GoTo RastestWs
                                                    Else
                                                        exMessage = "Output path location " + sMapElementName + " cannot be created."
                                                        bReturn = False
                                                        GoTo Exithere
                                                    End If
                                                Else
                                                    exMessage = "Output path location " + sMapElementName + " does not exist and is different from the default raster location " + m_strGdbDirectory + "."
                                                    bReturn = False
                                                    GoTo Exithere
                                                End If
                                            Else
                                                exMessage = "Output path location " + sMapElementName + " does not exist and is different from the default raster location " + m_strGdbDirectory + "."
                                                bReturn = False
                                                GoTo Exithere
                                            End If
                                        Else
                                            'OK we don't have .mxd saved... do nothing:
                                        End If
                                    End If

' RastestWs is also reached when no saved document exists. In that case GpVectorValue is set to
' the geoprocessing workspace, and control falls through to RasExec.
RastestWs:
                                    If Not bHasNothing Then 'Do the default based on default geoprocessing environment workspace
                                        GpVectorValue = gpUtils.Workspace
                                    End If

                                End If
                            End If
                        End If
' RasExec: every path that has not already failed, including one with an opened container, retries
' CreateDataElement. An element that stays unresolved is reported as an incorrect parameter.
RasExec:
                        Try
                            r_gp = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerType, "")
                        Catch ex As Exception
                            r_gp = Nothing
                        End Try
                        If r_gp Is Nothing Then
                            exMessage = "Incorrect output parameter " & gpValue.GetAsText & "."
                            bReturn = False
                            GoTo Exithere
                        End If
                    End If

                    ' The resolved path, trimmed of a trailing backslash, becomes the raster
                    ' location.
                    GpVectorValue = r_gp.GetPath
                    outWsName = r_gp.Name
                    If GpVectorValue.EndsWith("\") Then
                        GpVectorValue = GpVectorValue.Substring(0, Len(GpVectorValue) - 1)
                    End If

                    ' When the path ends with \mapElementName (case-insensitive), that last
                    ' segment is split off as the data part: C:\ras\fdr with map element fdr gives
                    ' location C:\ras and data fdr. Otherwise the whole path is the location and
                    ' the data is empty.
                    If Not mapElementName Is Nothing AndAlso Not mapElementName = "" Then
                        If GpVectorValue.ToLower.EndsWith("\" + mapElementName.ToLower) Then
                            outRasterLocation = GpVectorValue.Substring(0, (Len(GpVectorValue) - Len("\" + mapElementName)))
                            outRasterData = mapElementName
                        Else
                            outRasterLocation = GpVectorValue
                            outRasterData = ""
                        End If
                    Else
                        outRasterLocation = GpVectorValue
                        outRasterData = ""
                    End If

                Else
                    'create the output directory name
                    GpVectorValue = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                    ' Bare name: the raster goes into the configured raster location, or into a
                    ' default derived from the saved map document or the geoprocessing workspace.
                    If GpVectorValue.Contains(ApConfigWork.K_DefaultLocation) Then
                        Dim bHasNothing As Boolean = False

                        If Not ApProgMgrInMap Is Nothing Then
                            bHasNothing = apProgMgr.pUtils.IsDocumentSaved(ApProgMgrInMap.pApp, "", "", True)
                            If bHasNothing Then
                                m_strMxdDirectory = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                m_strMxdName = apProgMgr.pUtils.GetMxdName(apProgMgr.pApp)
                                If m_strMxdName.ToLower().EndsWith(".mxd") Then
                                    m_strMxdName = m_strMxdName.Substring(0, (Len(m_strMxdName) - 4))
                                End If
                                ''Try to set the location again.
                                If apProgMgr.GetLocationType(configNodeName, 1) = 1 Then
                                    ' Type 1 creates a geodatabase beside the map document and
                                    ' named after it. Any other type creates a folder named after
                                    ' the map element inside the document's folder, and the
                                    ' document folder itself becomes the location.
                                    m_strWorkspaceName = m_strMxdName + ".gdb"
                                    m_strGdbDirectory = m_strMxdDirectory + "\" + m_strWorkspaceName
                                    pWorkspace = CreateTargetVectorWorkspace( _
                                                        apProgMgr, m_strWorkspaceName, m_strMxdDirectory, mapElementName, spRef)
                                Else
                                    m_strGdbDirectory = m_strMxdDirectory
                                    pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace( _
                                                         m_strMxdDirectory + "\" + mapElementName, bCreated)
                                End If
                                If Not pWorkspace Is Nothing Then
                                    ' The location saved with SetRasterLocation is that
                                    ' geodatabase or document folder, with mapElementName as the
                                    ' data part.
                                    GpVectorValue = pWorkspace.PathName

                                    outRasterLocation = m_strGdbDirectory
                                    outRasterData = mapElementName
                                    apProgMgr.SetRasterLocation(configNodeName, m_strGdbDirectory, mapElementName)
                                Else
                                    exMessage = "Could not create default raster location " + m_strGdbDirectory + "."
                                    bReturn = False
                                    GoTo Exithere
                                End If
                            End If
                        End If
                        'If it doesnt work get the default geoproc env
                        If Not bHasNothing Then
                            ' With no saved document, the geoprocessing workspace is used. It must
                            ' be set and must open; otherwise the run stops with an instruction to
                            ' set one.
                            m_strGdbDirectory = gpUtils.Workspace
                            If m_strGdbDirectory = "" Then
                                exMessage = "You need to set either the geoprocessing Workspace or the Arc Hydro Raster Location before running the tool."
                                bReturn = False
                                GoTo Exithere
                            End If
                            If m_strGdbDirectory.EndsWith("\") Then
                                m_strGdbDirectory = m_strGdbDirectory.Substring(0, m_strGdbDirectory.Length - 1)
                            End If
                            pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(m_strGdbDirectory, 0)
                            If pWorkspace Is Nothing Then
                                exMessage = "Default geoprocessing workspace (" + m_strGdbDirectory + ") does not exist."
                                bReturn = False
                                GoTo Exithere
                            End If

                            outRasterLocation = m_strGdbDirectory
                            outRasterData = ""
                            ' A folder workspace gets a subfolder named after the map element to
                            ' hold the raster. For example, F:\rasters with map element Fdr
                            ' creates F:\rasters\Fdr, recorded as location F:\rasters and data
                            ' Fdr.
                            If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace( _
                                            m_strGdbDirectory + "\" + mapElementName, bCreated)

                                If pWorkspace Is Nothing Then
                                    exMessage = "Cannot create default raster location " + m_strGdbDirectory + "\" + mapElementName + "."
                                    bReturn = False
                                    GoTo Exithere
                                Else
                                    outRasterData = mapElementName

                                End If
                            End If
                        End If
                    Else 'It is not default... create it
                        ' An explicit raster location is trimmed and passed to
                        ' CreateRasterWorkspace, which must return a workspace. Folder workspaces
                        ' again get a subfolder named after the map element.
                        If GpVectorValue.EndsWith("\") Then
                            GpVectorValue = GpVectorValue.Substring(0, GpVectorValue.Length - 1)
                        End If

                        pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace(GpVectorValue, bCreated)
                        If pWorkspace Is Nothing Then
                            exMessage = "Cannot create default raster location " & GpVectorValue & "."
                            bReturn = False
                            GoTo Exithere
                        End If

                        outRasterLocation = GpVectorValue
                        outRasterData = ""

                        If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                            pWorkspace = apProgMgr.pUtils.CreateRasterWorkspace( _
                                        GpVectorValue + "\" + mapElementName, bCreated)
                            If pWorkspace Is Nothing Then
                                exMessage = "Cannot create default raster location " & GpVectorValue & "\" & mapElementName & "."
                                bReturn = False
                                GoTo Exithere
                            Else
                                outRasterLocation = GpVectorValue
                                outRasterData = mapElementName
                            End If
                        End If
                    End If

                    ' The value text is used as the raster's name.
                    outWsName = gpValue.GetAsText
                End If

                ' Records location and data both on the layer and on its config node. Raster
                ' outputs end here without any dataset being opened.
                UpdateApLayer(apProgMgr, aplayer, outWsName, outWsName, outRasterLocation, outRasterData)
                UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, _
                                     outWsName, outWsName, _
                                     outRasterLocation, outRasterData)
            End If

            ' Reached after any branch finishes. It is also reached when gpValue is none of the
            ' handled types, in which case only the layer swap and field merge above have taken
            ' effect.
            bReturn = True

        Catch ex As Exception
            ' Any exception returns False with the full exception text, including the index errors
            ' raised by paths with too few segments.
            exMessage = ex.ToString()
        Finally

            ' The new feature class and its FeatureLayer are released only when bCleanupFC is
            ' True, because aplayer.pLayer still refers to that layer for the caller. Releasing
            ' them by default would leave the caller holding released COM objects.
            If bCleanupFC = True Then
                If Not outFeatureClass Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(outFeatureClass)
                    outFeatureClass = Nothing
                End If
                If Not pFeatLay Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatLay)
                    pFeatLay = Nothing
                End If
            End If
            ' The dataset and workspace references held in these variables are released whenever
            ' set, so their COM references do not outlive the call.
            If Not pFD Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFD)
                pFD = Nothing
            End If
            If Not pFdsDataset Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFdsDataset)
                pFdsDataset = Nothing
            End If
            If Not pDs Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDs)
                pDs = Nothing
            End If
            If Not fds2_gp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fds2_gp)
                fds2_gp = Nothing
            End If
            If Not pFWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFWS)
                pFWS = Nothing
            End If
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            ' Forces a garbage collection and waits for finalizers. This makes runtime callable
            ' wrappers not released explicitly above also drop their COM references before the
            ' method returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
' Single exit point: bReturn is False unless a success path set it.
Exithere:
        Return bReturn
    End Function

End Class
