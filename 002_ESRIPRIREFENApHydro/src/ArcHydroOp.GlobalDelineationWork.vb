' Runs a point-based watershed delineation over global data: it reads tolerances, paths and layer
' lists from a configuration node, finds the unit polygon under the input point and hands
' everything to doGlobalDelineationWorkWorker. htParams is both input and output. Caller overrides
' such as GLOBALLAYERS, TARGETLAYERS and XMLCONFIG are read from it, and resolved settings, layers
' and feature classes are written back into it for the worker to read. When STOREWATERSHED is "1",
' an edit session is opened before the worker runs and closed in Finally, with the save depending
' on whether the run succeeded. Every opened COM object is released before the table is returned.
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports esriGeoprocessing = ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Reads the global delineation settings, finds the cataloguing unit under the input point,
    ''' loads the data and target layers and calls the delineation worker. If STOREWATERSHED is "1",
    ''' the watershed is stored inside an edit session. Results and messages are returned in htParams.
    ''' </summary>
    Public Shared Function doGlobalDelineationWork(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal htParams As Hashtable, Optional ByVal snapCells As String = "", Optional ByVal name As String = "", Optional ByVal desc As String = "", Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        ' Success flag that Finally passes to StopEditing. It becomes True only when the whole Try
        ' body completes, so each Exit Try and each caught exception leaves it False and any
        ' stored edits are discarded.
        Dim blnOK As Boolean
        Dim aLayers As ApLayers

        Dim pXMLNode As XmlNode

        Dim s_main_ws As IWorkspace
        Dim s_main_weditor As IWorkspaceEdit
        Dim s_main_ft As IFeatureWorkspace

        Dim s_cu_fc As IFeatureClass

        ' lngTimer1 times the whole call for log entries. lngTimer is reset after each stage so
        ' the progress messages report the time spent in that stage alone.
        Dim lngTimer1 As Long = DateTime.Now.Ticks, lngTimer As Long = DateTime.Now.Ticks
        Dim hucIndex As String
        Dim storeWatershed As Boolean
        Dim multiuserEditing As Boolean

        Dim TargetLayers As ApLayers, pApLayer As ApLayer
        Dim watershedLayer As ApLayer, watershedPointLayer As ApLayer
        Dim exWatershed As IFeatureClass, exWatershedPoint As IFeatureClass
        Dim progMgr As ApProgworkMgr

        Dim GlobalLayers As ApLayers
        Dim dataPath As String
        Dim AssignedTagName As String
        Dim dataPathFGdb As String
        Dim cuPolyField As ApField
        Dim globalSnapTolerance As Integer, searchTolerance As Double
        Dim linearRefSearchTolerance As Double, cleanThreshold As Double
        Dim strVal As String

        Dim flyr As IFeatureLayer
        Dim utils As esriGeoprocessing.IGPUtilities2
        Dim fromProjectionFileName As String
        Dim gdTransformArea As String
        Dim sr As ISpatialReference2
        Dim x_proj As IPoint
        Dim pointSR As ISpatialReference2

        Try

            utils = New esriGeoprocessing.GPUtilities
            ' Only the exact string "1" turns storing on; values such as "true" or "yes" leave it
            ' off.
            AssignedTagName = ApConfigBasic.HashtableGetString(htParams, "STOREWATERSHED", "")
            If AssignedTagName = "1" Then
                storeWatershed = True
            Else
                storeWatershed = False
            End If

            ' progMgr is shared configuration state. The ConfigNodeName assignment below changes
            ' it for every later call, not just this one.
            progMgr = ApConfigWork.apProgMgr
            ApConfigBasic.HashtableAddValue(htParams, "DateTime", DateTime.Now.ToString)


            Dim xmlFile As String, proc_root As String

            ' The config node is chosen in this order: the node named in the XMLCONFIG file, then
            ' the manager's current node. A non-blank result is written back to progMgr so later
            ' GetFunctionParam calls in this method read from it.
            xmlFile = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            If xmlFile = "" Then
                proc_root = progMgr.ConfigNodeName
            Else
                proc_root = ApConfig.ConfigNodeName(xmlFile)

            End If
            If proc_root = "" Then
                proc_root = progMgr.ConfigNodeName
            Else
                progMgr.ConfigNodeName = proc_root
            End If
            ' Bit 1 of ProgDebugLevel enables this log line, so a level of 3 logs and a level of 2
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log(proc_root & " loaded from xml file: " & progMgr.GetProgramParam(proc_root, ApConfigWork.K_DllPath) _
                & " loaded at " & progMgr.GetProgramParam(proc_root, "LoadedDateTime"), False, lngTimer1)
            End If

            ' The projection file name is put in htParams so the worker can read it; this method
            ' does not use it.
            fromProjectionFileName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "FromProjectionFileName")
            ApConfigBasic.HashtableAddValue(htParams, "FromProjectionFileName", fromProjectionFileName)

            Try
                ' A numeric snapCells argument overrides the configured SnapToleranceNumCells,
                ' which overrides the default of 6. The argument passes through CDbl and then
                ' CInt, which rounds half to even, so "3.7" gives 4 and "2.5" gives 2.
                If IsNumeric(snapCells) Then
                    globalSnapTolerance = CInt(CDbl(snapCells))
                Else
                    AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "SnapToleranceNumCells")
                    If IsNumeric(AssignedTagName) Then
                        globalSnapTolerance = CInt(AssignedTagName)
                    Else
                        globalSnapTolerance = 6
                    End If
                End If

            Catch ex As Exception
                globalSnapTolerance = 6
            End Try

            ' A missing or non-numeric SearchToleranceNumCells falls back to half a cell.
            Try
                AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "SearchToleranceNumCells")
                If IsNumeric(AssignedTagName) Then
                    searchTolerance = CDbl(AssignedTagName)
                Else
                    searchTolerance = 0.5
                End If

            Catch ex As Exception
                searchTolerance = 0.5
            End Try

            ' A missing or non-numeric LinearRefSearchToleranceNumCells falls back to 10 cells.
            Try
                AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "LinearRefSearchToleranceNumCells")
                If IsNumeric(AssignedTagName) Then
                    linearRefSearchTolerance = CDbl(AssignedTagName)
                Else
                    linearRefSearchTolerance = 10
                End If
            Catch ex As Exception
                linearRefSearchTolerance = 10
            End Try

            Try
                ' WebDebug is a shared setting, so a numeric value here changes debug logging for
                ' later calls as well. A missing or non-numeric value keeps the previous setting.
                AssignedTagName = ApConfigBasic.HashtableGetString(htParams, "WebDebug")
                If IsNumeric(AssignedTagName) Then
                    ApConfigBasic.WebDebug = CInt(AssignedTagName)
                End If
            Catch ex As Exception

            End Try
            ' Without a numeric CleanupThresholdNumCells, the threshold is 0.
            Try
                AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "CleanupThresholdNumCells")
                If IsNumeric(AssignedTagName) Then
                    cleanThreshold = CDbl(AssignedTagName)
                Else
                    cleanThreshold = 0
                End If
            Catch ex As Exception
                cleanThreshold = 0

            End Try
            ' The resolved tolerances are written back so the worker reads the same values chosen
            ' here, whether they came from the argument, the config or a default.
            ApConfigBasic.HashtableAddValue(htParams, "SnapToleranceNumCells", globalSnapTolerance, True)
            ApConfigBasic.HashtableAddValue(htParams, "SearchToleranceNumCells", searchTolerance, True)
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefSearchToleranceNumCells", linearRefSearchTolerance, True)
            ApConfigBasic.HashtableAddValue(htParams, "CleanupThresholdNumCells", cleanThreshold, True)

            dataPath = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "DataPath")
            ' Ensures a trailing backslash before the path is passed to the worker, so "D:\gd"
            ' becomes "D:\gd\" and "D:\gd\" stays unchanged.
            dataPathFGdb = IIf(Right(dataPath, 1) = "\", dataPath, dataPath & "\")
            ApConfigBasic.HashtableAddValue(htParams, "DataPath", dataPath, True)
            ' Caller-supplied GLOBALLAYERS take precedence. Only when they are absent is the
            ' global workspace opened and the GlobalLayers node read from the config.
            GlobalLayers = ApConfigBasic.HashtableGetValue(htParams, "GLOBALLAYERS", Nothing, True)
            If GlobalLayers Is Nothing Then
                dataPath = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "GlobalDataPath")
                ' When the workspace cannot be opened, the method stops here and the reason is
                ' reported in RETURNMSG.
                s_main_ft = progMgr.pUtils.OpenFeatureWorkspace(dataPath)
                If s_main_ft Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from " & dataPath, True)
                    ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & dataPath, True)
                    Exit Try
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", s_main_ft, True)
                End If
                pXMLNode = progMgr.GetFunctionParamNode(proc_root, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
                If Not pXMLNode Is Nothing Then
                    GlobalLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                End If
            Else
                ' The caller's layers are copied first so each duplicate check runs against the
                ' original set. GlobalLayers itself, which is the caller's object, then gains
                ' every configured layer whose TagName it did not already have.
                Dim tempGlobalLayers As New ApLayers
                For Each pApLayer In GlobalLayers.Values
                    tempGlobalLayers.Add(pApLayer, pApLayer.TagName)
                Next
                pXMLNode = progMgr.GetFunctionParamNode(proc_root, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
                If Not pXMLNode Is Nothing Then
                    Dim tempGlobalLayers2 As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                    If Not tempGlobalLayers2 Is Nothing Then
                        For Each pApLayer In tempGlobalLayers2.Values
                            AssignedTagName = pApLayer.TagName

                            Dim tempGlobalLayer As ApLayer = tempGlobalLayers.GetApLayerByTagName(pApLayer.TagName)
                            If tempGlobalLayer Is Nothing Then
                                AssignedTagName = pApLayer.TagName
                                GlobalLayers.Add(pApLayer, pApLayer.TagName)
                            Else
                                AssignedTagName = pApLayer.TagName
                            End If
                        Next
                    End If
                End If
            End If

            ' GlobalLayers is still Nothing when nothing was supplied and the config has no
            ' GlobalLayers node.
            If GlobalLayers Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find GlobalLayers" & _
                        " from path " & dataPath & ".", True)
                ApConfig.Write2Log("HUCPoly_ERR Cannot find GlobalLayers" & _
                            " from path " & dataPath & ">", True)
                Exit Try
            End If

            ' A CUPolygon layer is preferred: its feature class comes from the loaded map layer
            ' and the workspace comes from its TargetLocation. Otherwise the HUCPoly class is
            ' opened by name from the global workspace, which is opened here if the
            ' caller-supplied branch skipped it.
            pApLayer = GlobalLayers.GetApLayerByTagName("CUPolygon")

            If Not pApLayer Is Nothing Then
                flyr = pApLayer.pLayer
                If Not flyr Is Nothing Then
                    s_cu_fc = flyr.FeatureClass
                    s_main_ft = progMgr.pUtils.OpenFeatureWorkspace(pApLayer.TargetLocation)

                End If

            Else
                If s_main_ft Is Nothing Then
                    dataPath = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "GlobalDataPath")
                    s_main_ft = progMgr.pUtils.OpenFeatureWorkspace(dataPath)
                    If s_main_ft Is Nothing Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from path " & dataPath & ".", True)
                        ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from path " & dataPath & ".", True)
                        Exit Try
                    Else
                        ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", s_main_ft, True)
                    End If
                End If
                pApLayer = GlobalLayers.GetApLayerByTagName("HUCPoly")
                If Not pApLayer Is Nothing And Not s_main_ft Is Nothing Then
                    s_cu_fc = progMgr.pUtils.OpenFeatureClass(s_main_ft, Trim(pApLayer.Name))
                End If

            End If

            ' pApLayer at this point is the CUPolygon or HUCPoly layer when one was found, so its
            ' name appears in the message.
            If s_cu_fc Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & If(pApLayer Is Nothing, "HUCPoly", pApLayer.Name) & _
                        " from path " & dataPath & ".", True)
                ApConfig.Write2Log("HUCPoly_ERR Cannot find " & If(pApLayer Is Nothing, "HUCPoly", pApLayer.Name) & _
                            " from path " & dataPath & ".", True)
                Exit Try
            End If

            ' The unit polygons' spatial reference becomes the target for projecting the input
            ' point. The field indexes are refreshed against this class so the Name field index
            ' used in the point lookup is correct.
            sr = CType(s_cu_fc, IGeoDataset).SpatialReference
            pApLayer.Fields.UpdateFieldsIndex(s_cu_fc)
            cuPolyField = pApLayer.Fields.GetApFieldByName("Name")


            ApConfigBasic.HashtableAddValue(htParams, "HUCPoly", s_cu_fc, True)


            ' CU-prefixed tags win over HUC-prefixed ones, and whichever is found is stored under
            ' the HUC key. Nothing is stored when neither tag exists.
            pApLayer = GlobalLayers.GetApLayerByTagName("CUEdge")
            If pApLayer Is Nothing Then
                pApLayer = GlobalLayers.GetApLayerByTagName("HUCEdge")

            End If
            ApConfigBasic.HashtableAddValue(htParams, "HUCEdge", pApLayer, True)


            pApLayer = GlobalLayers.GetApLayerByTagName("CUJunction")
            If pApLayer Is Nothing Then
                pApLayer = GlobalLayers.GetApLayerByTagName("HUCJunction")
            End If
            ApConfigBasic.HashtableAddValue(htParams, "HUCJunction", pApLayer, True)

            ' The ExcludePoly and LinearRefLayer entries may be Nothing when those tags are absent
            ' from GlobalLayers.
            pApLayer = GlobalLayers.GetApLayerByTagName("ExcludePoly")
            ApConfigBasic.HashtableAddValue(htParams, "ExcludePoly", pApLayer, True)

            pApLayer = GlobalLayers.GetApLayerByTagName("LinearRefLayer")
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pApLayer, True)


            AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "LinearRefNetworkName")
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefNetworkName", AssignedTagName, True)


            AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "NetworkName")
            ApConfigBasic.HashtableAddValue(htParams, "NetworkName", AssignedTagName, True)

            AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", "RelationshipName")
            ApConfigBasic.HashtableAddValue(htParams, "RelationshipName", AssignedTagName, True)

            ' X and Y record the point as given, before any projection to the polygons' spatial
            ' reference.
            If Not pPoint Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "X", pPoint.X, True)
                ApConfigBasic.HashtableAddValue(htParams, "Y", pPoint.Y, True)
            End If

            ' The point is reprojected only when both spatial references exist and their names
            ' differ, for example a geographic input point against projected unit polygons. If
            ' projection throws, x_proj keeps the unprojected point. If pPoint is Nothing, the
            ' first access throws and x_proj stays Nothing.
            Try

                x_proj = pPoint
                pointSR = pPoint.SpatialReference
                gdTransformArea = ApConfigBasic.HashtableGetString(htParams, "GeoTransformationArea")

                If Not pointSR Is Nothing And Not sr Is Nothing AndAlso pointSR.Name <> sr.Name Then
                    x_proj = CType(GeometryHelper.projectGeo(CType(pPoint, IGeometry2), sr, gdTransformArea, ""), IPoint)
                End If
            Catch ex As Exception

            End Try

            ' This stops the run when there is no input point or when the projection returned
            ' nothing.
            If x_proj Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Projected point is nothing.", True)
                ApConfig.Write2Log("Projected point is nothing.", True)
                Exit Try
            End If
            ' hucIndex is the Name field value of the unit polygon containing the point. It
            ' identifies which unit's data the worker processes.
            hucIndex = GDBHelper.getFeatureIDUnderPoint(x_proj, s_cu_fc, cuPolyField.index)
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("Point.x, Point.y=" & x_proj.X & ", " & x_proj.Y & " hucindex, " & hucIndex, False)

            End If

            ' A blank result means the point lies outside every unit polygon, so HucUnitNotFound
            ' is returned with a fixed message.
            If Trim(hucIndex) = "" Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, True)

                AssignedTagName = ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "There is no cataloguing unit defined at the specified location.", True)
                Exit Try
            End If

            ' A configured DataLayers node is used as-is. Otherwise one layer is built per named
            ' parameter. Every name except SnapStreamGrid is required, and the first missing one
            ' ends the run. Because Hashtable enumeration order is unspecified, which missing name
            ' gets reported can vary.
            pXMLNode = progMgr.GetFunctionParamNode(proc_root, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            If Not pXMLNode Is Nothing Then
                aLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                Dim layerCount As Integer = aLayers.Count

            Else
                aLayers = New ApLayers
                Dim htLayerNames As New Hashtable
                htLayerNames.Add("FlowDirGrid", "FlowDirGrid")
                htLayerNames.Add("StreamGrid", "StreamGrid")
                htLayerNames.Add("SnapStreamGrid", "SnapStreamGrid")
                htLayerNames.Add("RawDEM", "RawDEM")
                htLayerNames.Add("Catchment", "Catchment")
                htLayerNames.Add("AdjointCatchment", "AdjointCatchment")
                Dim key As String, newLayer As ApLayer
                For Each key In htLayerNames.Keys
                    AssignedTagName = progMgr.GetFunctionParam(proc_root, "GlobalPointDelineation", key)
                    If AssignedTagName <> "" Then
                        newLayer = aLayers.Create(key)
                        newLayer.Name = AssignedTagName
                        aLayers.Add(newLayer, newLayer.TagName)
                    ElseIf key <> "SnapStreamGrid" Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", key & " not defined in configuration node " & proc_root & " under GlobalPointDelineation.", True)
                        ApConfig.Write2Log(key & " not defined in configuration under GlobalPointDelineation.", True)
                        Exit Try
                    End If
                Next

            End If


            'Load map layers (those have been displayed in the current map.
            TargetLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True)
            ' Caller-supplied TARGETLAYERS are used as given, without being matched to pMap and
            ' without per-tag entries in htParams. Configured ones are resolved against the map,
            ' and each is stored under its TagName.
            If TargetLayers Is Nothing Then
                pXMLNode = progMgr.GetFunctionParamNode(proc_root, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']")
                If (ApConfigBasic.WebDebug And 1) = 1 Then
                    ApConfig.Write2Log("pXMLNode is nothing=" & (pXMLNode Is Nothing) & "(pMap is Nothing)=" & (pMap Is Nothing), True, lngTimer1)
                End If
                If Not pXMLNode Is Nothing Then
                    TargetLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                    If (ApConfigBasic.WebDebug And 1) = 1 Then
                        ApConfig.Write2Log("(pMap is Nothing)=" & (pMap Is Nothing), True, lngTimer1)
                    End If
                    ApConfig.GetPLayers(pMap, TargetLayers, progMgr)
                    For Each pApLayer In TargetLayers.Values
                        ApConfigBasic.HashtableAddValue(htParams, pApLayer.TagName, pApLayer, True)
                        If (ApConfigBasic.WebDebug And 1) = 1 Then
                            ApConfig.Write2Log("(oApLayer.pLayer is Nothing)=" & (pApLayer.pLayer Is Nothing) & pApLayer.TagName & " , " & pApLayer.Name & ", " & pApLayer.AliasName, True, lngTimer1)
                        End If
                    Next
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "TargetLayers XML Node is not defined", True)
                    ApConfig.Write2Log("TargetLayers XML Node is not defined.", True)
                    Exit Try
                End If
            End If


            ' The watershed layer is looked up by tag, then by name. Its feature class comes from
            ' the map layer, or from FullDataPathFC when the layer is not loaded or reading it
            ' throws.
            watershedLayer = TargetLayers.GetApLayerByTagName("GlobalWatershed")
            If watershedLayer Is Nothing Then
                watershedLayer = TargetLayers.GetApLayerByName("GlobalWatershed")
            End If
            If Not watershedLayer Is Nothing Then

                flyr = watershedLayer.pLayer
                Try
                    If Not flyr Is Nothing Then
                        exWatershed = flyr.FeatureClass
                    End If
                Catch ex As Exception
                    exWatershed = Nothing
                End Try
                If exWatershed Is Nothing Then
                    exWatershed = utils.OpenFeatureClassFromString(watershedLayer.FullDataPathFC)
                End If


                If Not exWatershed Is Nothing Then
                    ' The field indexes are refreshed so the worker writes into the field
                    ' positions of this feature class.
                    watershedLayer.Fields.UpdateFieldsIndex(exWatershed)
                End If
            End If
            ' The point layer is resolved the same way as the watershed layer: by tag, then by
            ' name, then by opening its data path.
            watershedPointLayer = TargetLayers.GetApLayerByTagName("GlobalWatershedPoint")
            If watershedPointLayer Is Nothing Then
                watershedPointLayer = TargetLayers.GetApLayerByName("GlobalWatershedPoint")
            End If


            If Not watershedPointLayer Is Nothing Then

                flyr = watershedPointLayer.pLayer
                Try
                    If Not flyr Is Nothing Then
                        exWatershedPoint = flyr.FeatureClass
                    End If
                Catch ex As Exception
                    exWatershedPoint = Nothing
                End Try
                If exWatershedPoint Is Nothing Then
                    exWatershedPoint = utils.OpenFeatureClassFromString(watershedPointLayer.FullDataPathFC)
                End If


                If Not exWatershedPoint Is Nothing Then
                    watershedPointLayer.Fields.UpdateFieldsIndex(exWatershedPoint)
                End If

            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then

                ApConfig.Write2Log("fcWatershedPoint is nothing=" & (exWatershedPoint Is Nothing), False)
            End If

            ' The worker runs only when both output feature classes are open. When only the point
            ' class is missing, no RETURNMSG is added here.
            If Not (exWatershed Is Nothing Or exWatershedPoint Is Nothing) Then
                ApConfigBasic.HashtableAddValue(htParams, "GlobalWatershedPoint", watershedPointLayer, True)
                ApConfigBasic.HashtableAddValue(htParams, "GlobalWatershed", watershedLayer, True)
                If Not x_proj Is Nothing Then
                    ' The session is started before the worker so its writes fall inside it. A
                    ' versioned multiuser session is used when the workspace supports one.
                    ' Otherwise, including when the cast or the support check throws, a plain edit
                    ' session and edit operation are started.
                    If storeWatershed Then
                        s_main_ws = CType(exWatershed, IDataset).Workspace
                        s_main_weditor = CType(s_main_ws, IWorkspaceEdit)
                        Try

                            Dim mes_workspace As IMultiuserWorkspaceEdit = s_main_ws
                            multiuserEditing = False
                            If (mes_workspace.SupportsMultiuserEditSessionMode(esriMultiuserEditSessionMode.esriMESMVersioned)) Then
                                mes_workspace.StartMultiuserEditing(esriMultiuserEditSessionMode.esriMESMVersioned)
                                multiuserEditing = True
                            End If
                        Catch ex As Exception

                        End Try
                        If Not multiuserEditing Then
                            s_main_weditor.StartEditing(False)
                            s_main_weditor.StartEditOperation()
                        End If
                    End If
                    If Not messages Is Nothing Then
                        If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                            strVal = "Done. preparation to call worker. ddt=" & ApConfigBasic.GetDSMsg(lngTimer, , , "0.00", "s")
                            messages.AddMessage(strVal)
                            lngTimer = DateTime.Now.Ticks
                        End If
                    End If
                    ' The worker's returned table replaces htParams, so the results and messages
                    ' it sets are what this method returns.
                    htParams = doGlobalDelineationWorkWorker(x_proj, pMap, aLayers, dataPathFGdb, hucIndex, exWatershed, _
                           exWatershedPoint, s_main_ft, False, htParams, name, desc, messages)

                    If Not messages Is Nothing Then
                        If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                            strVal = "Done. after calling the worker. ddt=" & ApConfigBasic.GetDSMsg(lngTimer, , , "0.00", "s")
                            messages.AddMessage(strVal)
                            lngTimer = DateTime.Now.Ticks
                        End If
                    End If
                Else
                    If Not messages Is Nothing Then
                        messages.AddMessage("pPoint is Nothing")
                    End If
                    ApConfigBasic.HashtableAddValue(htParams, "pPoint is Nothing", pPoint Is Nothing, True)
                End If

            ElseIf (exWatershed Is Nothing) Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", If(watershedLayer Is Nothing, "GlobalWatershed", watershedLayer.Name) & " layer not found.", True)
            End If

            ' Reached only when no step exited early. Early exits skip this line and leave blnOK
            ' False.
            blnOK = True
        Catch ex As Exception

            ' The full exception text goes into RETURNMSG, and blnOK False makes Finally discard
            ' any stored edits.
            ApConfig.Write2Log("err_doGlobalDelineationWork:" & ex.ToString, True, lngTimer1)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.ToString & "DO GLOBALDELWORK", True)
            blnOK = False
        Finally

            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("ds_doGlobalDelineationWork", True, lngTimer1)
            End If

            Try
                ' For a plain session, the edit operation is stopped first and then editing stops,
                ' saving only when blnOK is True. A multiuser session skips the operation step and
                ' stops directly with blnOK.
                If storeWatershed Then
                    If Not s_main_weditor Is Nothing Then
                        Try
                            If Not multiuserEditing Then
                                s_main_weditor.StopEditOperation()
                            End If

                            ' If StopEditOperation throws, blnOK becomes False and SystemErr is
                            ' returned. blnOK, including a False left by a failed run, is what is
                            ' passed to StopEditing below.
                        Catch ex As Exception
                            blnOK = False

                            ApConfig.Write2Log("err_SavingEdit:" & ex.Message & ", " & ex.StackTrace, True, lngTimer1)
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Watershed could not be saved: " & ex.Message & vbCrLf & Date.Now(), True)
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                        End Try
                        If Not multiuserEditing Then
                            ApConfig.StopEditing(s_main_weditor, blnOK)
                        Else
                            s_main_weditor.StopEditing(blnOK)
                        End If
                        ' Each COM reference held by this method is released explicitly and set to
                        ' Nothing. This keeps the workspaces and feature classes from being held
                        ' until the garbage collector runs.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(s_main_weditor)
                        s_main_weditor = Nothing
                    End If
                End If
                If Not s_main_ws Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(s_main_ws)
                    s_main_ws = Nothing
                End If
                If Not s_cu_fc Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(s_cu_fc)
                    s_cu_fc = Nothing
                End If
                If Not s_main_ft Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(s_main_ft)
                    s_main_ft = Nothing
                End If
                If Not exWatershed Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(exWatershed)
                    exWatershed = Nothing
                End If
                If Not exWatershedPoint Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(exWatershedPoint)
                    exWatershedPoint = Nothing
                End If

            Catch ex As Exception
                ' Cleanup errors are only logged, so they never replace the result already in
                ' htParams.
                ApConfig.Write2Log("err_Finally:" & ex.Message & ", " & ex.StackTrace, True, lngTimer1)
            End Try
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("ds_doGlobalDelineationWork_AfterStopEditing", True, lngTimer1)
            End If
            ' Forcing a collection and waiting for finalizers lets any remaining COM wrappers from
            ' this call be finalized before the method returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        End Try

        ' Returns the worker's table when it ran; otherwise returns the input table with the
        ' settings and messages added above.
        Return htParams

    End Function

End Class
