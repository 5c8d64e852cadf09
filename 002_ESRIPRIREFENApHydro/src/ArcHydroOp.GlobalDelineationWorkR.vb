' Delineates the watershed draining to a clicked point and, when asked, merges it with the
' upstream hydrologic units found by tracing a geometric network. The function opens the per-HUC
' raster and vector workspaces, projects the point and snaps it to a stream grid, then runs a
' local delineation against the catchment layers. It then optionally stores point and polygon
' features, traces upstream from the edge nearest the pour point, and unions the related HUC
' polygons into one global polygon. Every outcome is reported through htParams, which is both the
' input parameter bag and the returned result. COM objects are released in the Finally block.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Delineates the watershed draining to ipPoint and returns htParams with the results.
    ''' RETURNCODE is HucUnitNotFound when the HUC workspaces cannot be opened, SystemErr on any
    ''' exception or an empty local delineation, and Success otherwise. Success is also returned
    ''' when no network edge or upstream unit is found. Results go under CELLSIZE,
    ''' GLOBALWATERSHEDPOLY, GLOBALWATERSHEDPOINT and
    ''' SelectUpstream.Count. When features are stored, PNTOID, LOID and RELATEDOIDS are also set.
    ''' </summary>
    Public Shared Function DoGlobalDelineationWorkR(ByVal ipPoint As IPoint, ByVal pMap As IMap, _
                             ByVal cApLayersLocal As ApLayers, _
                             ByVal DataPath As String, ByVal HucIndex As String, _
                             ByVal ipGlobalWorkspace As IFeatureWorkspace, _
                             ByVal bNeedProjection As Boolean, _
                             ByVal htParams As Hashtable, _
                             Optional ByVal fcWatershed As IFeatureClass = Nothing, _
                             Optional ByVal fcWaterPoint As IFeatureClass = Nothing, _
                             Optional ByVal name As String = "", _
                             Optional ByVal desc As String = "", _
                             Optional ByRef messages As IGPMessages = Nothing) As Hashtable

        ' Two tick counters are kept. lRegionStartTimeTmr stays fixed for the whole call and feeds
        ' the cumulative trace log lines. lStartTimeTmr is reset after each debug message, so
        ' every "ddt=" figure covers only the step just finished (ticks divided by 10000000 give
        ' seconds).
        Dim lRegionStartTimeTmr As Long = Date.Now.Ticks
        Dim lStartTimeTmr As Long = Date.Now.Ticks
        Dim pProgWork As ApProgworkMgr
        Dim sMsg As String
        Dim sRasterPath As String
        Dim sVectorPath As String
        Dim pWorkspace As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pRasterWorkspace As IRasterWorkspace2
        Dim pSdeRasterWorkspace As IRasterWorkspace2
        Dim pSdeWorkspace As IWorkspace
        Dim pAdjointCatchment As IFeatureClass
        Dim pCatchment As IFeatureClass
        Dim pFlowAccGrid As IGeoDataset
        Dim pFdrDataset As IRasterDataset
        Dim pStrDataset As IRasterDataset
        Dim pSnapStrDataset As IRasterDataset
        Dim pDSet As IDataset
        Dim pSearchShape As IGeometry
        Dim pUpStreamFea As IGeometry
        Dim oFdrLayer As ApLayer
        Dim oStrLayer As ApLayer
        Dim oSnapStrLayer As ApLayer
        Dim cApLayerBaseMap As ApLayer
        Dim pFlowdirLayer As IRasterLayer
        Dim pStrRasterLayer As IRasterLayer
        Dim pSnapStrRasterLayer As IRasterLayer
        ' Default snap radius in cells. It applies when the point is not on the snap stream grid
        ' and SnapToleranceNumCells cannot be read.
        Dim dSnapToleranceNumCells As Double = 6
        Dim ID As IIdentify
        Dim pIArray As IArray
        Dim dSnapDistance As Double
        Dim iSnapNumCells As Integer
        Dim lRetCode As Integer
        Dim lCellSize As Double
        Dim pRasterProps As IRasterProps
        Dim pNewPointProjected As IPoint
        Dim sTempLocation As String
        Dim pTempWorkspace As IWorkspace
        Dim cApLayerWatershedPoint As ApLayer
        Dim cApLayerWatershed As ApLayer
        Dim cApHUCFld As ApField
        Dim cApNameFld As ApField
        Dim cApDescFld As ApField
        Dim cApHydroIDFld As ApField
        Dim cApLatFld As ApField
        Dim cApLonFld As ApField
        Dim cApLip As ApField     'LINEARREFCODE
        Dim cApLipMeasure As ApField    'MEASURE
        Dim cApWshHydroIDFld As ApField
        Dim cApWatershedDrainID As ApField
        Dim cApWatershedName As ApField
        Dim cApWatershedDescription As ApField
        Dim cApRelatedOID As ApField
        Dim cApWatershwedIDFld As ApField
        Dim cWarning As ApField
        Dim cEdited As ApField
        Dim oDrainID As Object
        Dim lSelectionSet As Integer
        Dim pWshPol As IGeometry
        Dim pPourPointFeature As IGeometry
        Dim pNC As IFeatureClass
        Dim pWJunctions As IFeatureClass
        Dim pHUCPoly As IFeatureClass
        Dim sDate As String
        Dim sStoreWatershedString As String
        Dim sNetworkName As String
        Dim sRelationshipClassName As String
        Dim sError As String
        Dim pGeoNetwork As IGeometricNetwork
        Dim pThisTopoOp As ITopologicalOperator
        ' Reused later as the network search tolerance in cells. The value 0.5 is always
        ' overwritten before use: it becomes the hashtable value, or 1 on failure or zero.
        Dim dSnapTolerance As Double = 0.5
        Dim dSnapDist As Double
        Dim pNE As IFeature
        Dim dMeasure As Double
        Dim sOIDS As String
        Dim pJunctionEIDs As IEnumNetEID
        Dim pEdgeEIDs As IEnumNetEID
        Dim pUIDGen As ApUIDGen
        Dim lHydroID_W As Long
        Dim sFromProjection As String
        Dim pGeoProjectionFile As ISpatialReference2
        Dim pInputSpatialReference As ISpatialReference2
        Dim pSpatialRefFactory As ISpatialReferenceFactory
        Dim pSpatialFilter As ISpatialFilter
        Dim pCatPolyCursor As IFeatureCursor
        Dim pCatPolyFeature As IFeature
        Dim pCatchmentPolygon As IPolygon
        Dim pAnalysisEnvSetter As IRasterAnalysisEnvironment
        Dim dCleanupThresholdAreaSqMeters As Double
        ' Stays 0 unless CleanupThresholdNumCells is supplied. A 0 here gives a cleanup area of 0
        ' square map units.
        Dim lGWCleanupThresholdNumCells As Long = 0
        Dim lTraceLevel As Integer
        Dim pGlobleTemplateWorkspace As IFeatureWorkspace
        Dim bStoreWatershed As Boolean
        Dim tmpWsp As IWorkspace2
        Dim bnew As Boolean
        Dim pGlobalWtrShp As IFeature
        Dim nWatershedPointFeature As IFeature
        Dim pGWatershedFeature As IFeature
        Dim pEdgeFeature As IFeature
        Dim pRelationshipClass As IRelationshipClass
        Dim pRelClasses As IEnumRelationshipClass
        Dim pRelClass As IRelationshipClass
        Dim pNewFeatureDict As dCollection
        Dim dQMeasure As Double
        Dim dQDistFromCurve As Double
        Dim bRightSide1 As Boolean
        Dim sRiverOID As String

        Try
            ' RIVERLINEOID is only copied into the stored watershed descriptions as "
            ' RIVOID:<oid>". An absent key leaves that suffix empty.
            sRiverOID = ApConfigBasic.HashtableGetString(htParams, "RIVERLINEOID", "")
            sStoreWatershedString = ApConfigBasic.HashtableGetString(htParams, "STOREWATERSHED", "")
            ' Storing is switched off only by the exact string "0". Any other value, including the
            ' default returned for a missing key, turns it on. The two ApLayer definitions are
            ' fetched only in that case, and the storage block below relies on them being set.
            If sStoreWatershedString <> "0" Then
                bStoreWatershed = True
                cApLayerWatershedPoint = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershedPoint", Nothing, True)
                cApLayerWatershed = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershed", Nothing, True)
            Else
                bStoreWatershed = False
            End If

            pProgWork = ApConfigWork.apProgMgr

            sFromProjection = ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", "")
            ' A projection text supplied by the caller forces projection on, whatever
            ' bNeedProjection was passed as.
            If sFromProjection <> "" Then
                bNeedProjection = True
            End If
            ' Ensures DataPath ends with a backslash so the concatenations below form valid paths.
            ' For DataPath "X" and HucIndex "H", the raster path becomes "X\H" and the vector path
            ' becomes "X\H\H.gdb".
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath & "\")

            sRasterPath = DataPath & HucIndex
            sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".gdb"
            If (lTraceLevel And 2) = 2 Then
                ApConfig.Write2Log("sRasterPath " & sRasterPath, False, -1, True, "", Nothing)
                ApConfig.Write2Log("sVectorPath  " & sVectorPath, False, -1, True, "", Nothing)
            End If
            ' A file geodatabase is tried first. If it cannot be opened, sVectorPath is rewritten
            ' to the personal geodatabase "X\H\H.mdb", so the error message below reports
            ' whichever path was tried last.
            tmpWsp = pProgWork.pUtils.Try2OpenFileGDB(sVectorPath, 0)
            If tmpWsp Is Nothing Then
                ' try to open access workspace
                sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".mdb"
                pFeatureWorkspace = pProgWork.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
            Else
                pFeatureWorkspace = tmpWsp
            End If

            pRasterWorkspace = pProgWork.pUtils.OpenRasterWorkspace(sRasterPath)
            pWorkspace = pRasterWorkspace
            ' A second raster workspace under the "Layers" subfolder serves as a fallback location
            ' for the grids. It is not required: only the feature and main raster workspaces are
            ' checked below.
            pSdeRasterWorkspace = pProgWork.pUtils.OpenRasterWorkspace(sRasterPath & "\Layers")
            pSdeWorkspace = pSdeRasterWorkspace

            If pFeatureWorkspace Is Nothing Or pRasterWorkspace Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC " & HucIndex & " (vector path: " & sVectorPath & ", raster path: " & sRasterPath & ").", True)
                If (lTraceLevel And 2) = 2 Then
                    ApConfig.Write2Log("pFeatureWorkspace Is Nothing " & (pFeatureWorkspace Is Nothing) & " or pRasterWorkspace Is Nothing " & (pRasterWorkspace Is Nothing), False, -1, True, "", Nothing)
                End If
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, True)
                ' Exit Try jumps to Finally and skips the Success assignment at the end, so
                ' HucUnitNotFound remains the return code.
                Exit Try
            End If

            Try
                ' Flow direction is mandatory. The dataset is looked up in the main raster
                ' workspace and then in the Layers workspace. The Catch replaces any exception
                ' raised here, including the detailed one above, with a generic message, and the
                ' outer Catch turns that into SystemErr.
                oFdrLayer = cApLayersLocal.GetApLayerByTagName("FlowDirGrid")
                pFdrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oFdrLayer.Name), pWorkspace.PathName, pRasterWorkspace)
                If (lTraceLevel And 2) = 2 AndAlso Not oFdrLayer Is Nothing Then
                    ApConfig.Write2Log(oFdrLayer.Name & " " & pWorkspace.PathName, False, -1, True, "", Nothing)
                    ApConfig.Write2Log("pFdrDataset Is Nothing " & (pFdrDataset Is Nothing), False, -1, True, "", Nothing)
                End If
                If pFdrDataset Is Nothing Then
                    'search in sde raster workspace
                    If Not pSdeWorkspace Is Nothing Then
                        pFdrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oFdrLayer.Name), pSdeWorkspace.PathName, pSdeRasterWorkspace)
                    End If
                    If pFdrDataset Is Nothing Then
                        Throw New ApplicationException("Problem with: FlowDirGrid. oaplayer is nothing " & oFdrLayer.Name & " or pworkspace is nothing " & sRasterPath & ".")
                    End If
                End If
            Catch ex As Exception
                Throw New ApplicationException("Problem with:FlowDirGrid")
            End Try

            Try
                ' The stream grid is mandatory, with the same two-workspace lookup as the flow
                ' direction grid.
                oStrLayer = cApLayersLocal.GetApLayerByTagName("StreamGrid")
                pStrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oStrLayer.Name), pWorkspace.PathName, pRasterWorkspace)

                If pStrDataset Is Nothing AndAlso Not pSdeWorkspace Is Nothing Then
                    'search in sde raster workspace
                    pStrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oStrLayer.Name), pSdeWorkspace.PathName, pSdeRasterWorkspace)
                End If
                If pStrDataset Is Nothing Then
                    Throw New ApplicationException("Problem with:StreamGrid")
                End If

            Catch ex As Exception
                Throw New ApplicationException("Problem with:StreamGrid")
            End Try

            Try
                ' The snap stream grid is optional. If it is in neither workspace, or any step
                ' fails, the stream grid takes its place, so later code can always use
                ' pSnapStrDataset.
                oSnapStrLayer = cApLayersLocal.GetApLayerByTagName("SnapStreamGrid")
                pSnapStrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oSnapStrLayer.Name), pWorkspace.PathName, pRasterWorkspace)

                If pSnapStrDataset Is Nothing Then
                    'search in sde raster workspace
                    If Not pSdeWorkspace Is Nothing Then
                        pSnapStrDataset = pProgWork.pUtils.OpenRasterDataset(Trim(oSnapStrLayer.Name), pSdeWorkspace.PathName, pSdeRasterWorkspace)
                    End If
                    If pSnapStrDataset Is Nothing Then
                        oSnapStrLayer = oStrLayer
                        pSnapStrDataset = pStrDataset
                    End If
                End If

            Catch ex As Exception
                oSnapStrLayer = oStrLayer
                pSnapStrDataset = pStrDataset
            End Try

            ' From here pWorkspace refers to the vector workspace. The unique ID tables and
            ' HydroID generation below depend on this switch.
            pWorkspace = pFeatureWorkspace

            Try
                ' Catchment and AdjointCatchment are both required and are opened from the HUC's
                ' own feature workspace. Catchment also supplies the input spatial reference and
                ' the analysis extent.
                cApLayerBaseMap = cApLayersLocal.GetApLayerByTagName("Catchment")
                pCatchment = pProgWork.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(cApLayerBaseMap.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:Catchment")
            End Try

            Try
                cApLayerBaseMap = cApLayersLocal.GetApLayerByTagName("AdjointCatchment")
                pAdjointCatchment = pProgWork.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(cApLayerBaseMap.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:AdjointCatchment")
            End Try

            pStrRasterLayer = New RasterLayerClass()
            pStrRasterLayer.CreateFromDataset(pStrDataset)

            pSnapStrRasterLayer = New RasterLayerClass()
            pSnapStrRasterLayer.CreateFromDataset(pSnapStrDataset)

            If Not pFdrDataset Is Nothing Then
                ' pFlowAccGrid holds the default raster of the flow direction dataset. It is later
                ' used only for its cell size and as the analysis environment template.
                pFlowAccGrid = pFdrDataset.CreateDefaultRaster()
                pFlowdirLayer = New RasterLayerClass()
                pFlowdirLayer.CreateFromDataset(pFdrDataset)
                ' The flow direction layer is used first as an identify target, to test whether
                ' the point falls inside the data at all.
                ID = pFlowdirLayer
            Else
                Throw New ApplicationException("Problem with flowdirection layer.")
            End If

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Done. Setting PU layers.  ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            ' The catchment feature class's spatial reference is treated as the coordinate system
            ' of the HUC data that the point must be brought into.
            pInputSpatialReference = CType(pCatchment, IGeoDataset).SpatialReference

            'Compare projection file as input to workspace coordinate system
            If sFromProjection <> "" Then
                Try
                    ' A projection text that cannot be parsed is silently dropped. The map's
                    ' spatial reference is then used, if a map was passed.
                    pSpatialRefFactory = New SpatialReferenceEnvironmentClass()
                    pGeoProjectionFile = pSpatialRefFactory.CreateESRISpatialReferenceFromPRJ(sFromProjection)
                Catch ex As Exception
                    pGeoProjectionFile = Nothing
                End Try
            End If
            If pGeoProjectionFile Is Nothing AndAlso Not pMap Is Nothing Then
                pGeoProjectionFile = pMap.SpatialReference
            End If
            If bNeedProjection = True Then
                ' Projection happens only when both references exist and their names differ. Two
                ' references with equal names are taken as the same system and the point is left
                ' as given.
                If Not pGeoProjectionFile Is Nothing And pInputSpatialReference IsNot Nothing Then
                    If pGeoProjectionFile.Name <> pInputSpatialReference.Name Then
                        ipPoint = GeometryHelper.doProjection1(ipPoint, pInputSpatialReference, pGeoProjectionFile, ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", ""), ApConfigBasic.HashtableGetString(htParams, "FromProjectionFileName", ""), Nothing)
                    End If
                End If
            End If

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Done projecting point. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            If (lTraceLevel And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: after doprojection", False, -1, True, "", Nothing)
            End If

            'Check whether point is outside data, need identifier
            pIArray = ID.Identify(ipPoint)

            If pIArray Is Nothing Then
                Throw New ApplicationException("Point: x = " & ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
            End If

            If (lTraceLevel And 2) = 2 Then
                ApConfig.Write2Log("Check whether point is on river", False, -1, True, "", Nothing)
            End If

            Try
                ' A tolerance that cannot be read falls back to 6 cells rather than stopping the
                ' run.
                dSnapToleranceNumCells = ApConfigBasic.HashtableGetInteger(htParams, "SnapToleranceNumCells", CInt(dSnapToleranceNumCells))
            Catch ex As Exception
                dSnapToleranceNumCells = 6
            End Try

            'Check whether the point is on a stream
            ID = pSnapStrRasterLayer
            pIArray = ID.Identify(ipPoint)
            If Not pIArray Is Nothing Then
                If CType(pIArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    iSnapNumCells = CInt(dSnapToleranceNumCells)
                Else
                    iSnapNumCells = 0
                End If
            Else
                iSnapNumCells = CInt(dSnapToleranceNumCells)
            End If

            pRasterProps = pFlowAccGrid
            ' The mean cell size is kept unrounded, so a size below 0.5 map units still snaps.
            lCellSize = pRasterProps.MeanCellSize().X
            ApConfigBasic.HashtableAddValue(htParams, "CELLSIZE", lCellSize, False)

            ' Example: a 30-unit cell with the default tolerance gives a search radius of 30 * 6 =
            ' 180 map units. A point already on a stream gives 30 * 0 = 0.
            dSnapDistance = lCellSize * iSnapNumCells

            'Get temporary folder
            sTempLocation = pProgWork.GetProgramParam(pProgWork.ConfigNodeName, "TempLocation", "")

            Try
                If sTempLocation <> "" Then
                    sTempLocation = IIf(Right(sTempLocation, 1) = "\", sTempLocation, sTempLocation & "\")
                    sTempLocation = sTempLocation & ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                    sTempLocation = IIf(Right(sTempLocation, 1) = "\", sTempLocation, sTempLocation & "\")
                    If Not Directory.Exists(sTempLocation) Then Directory.CreateDirectory(sTempLocation)
                    pTempWorkspace = pProgWork.pUtils.OpenVectorWorkSpace(sTempLocation, 0)
                End If
            Catch

            End Try

            ' With no configured or usable TempLocation, the raster helper's temp workspace folder
            ' is used instead.
            If pTempWorkspace Is Nothing Then
                sTempLocation = RasterHelper.GetTempRasterWorkspace("")
                sTempLocation = IIf(Right(sTempLocation, 1) = "\", sTempLocation, sTempLocation & "\")
                pTempWorkspace = pProgWork.pUtils.OpenVectorWorkSpace(sTempLocation, 0)
            End If

            ' The vector workspace opened above only decides which folder is used. It is released
            ' and replaced by the file geodatabase AHTemp.gdb in that folder, which receives the
            ' snapping and analysis outputs.
            If Not pTempWorkspace Is Nothing Then Marshal.ReleaseComObject(pTempWorkspace)
            pTempWorkspace = New ApUtilsGen().Try2OpenOrCreateFileGDB(sTempLocation, "AHTemp.gdb", 0, bnew, Nothing, True)

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Before snapping. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            ' A zero distance keeps the point as given. This happens when the point is already on
            ' a stream or the tolerance is 0.
            If dSnapDistance = 0 Then
                pNewPointProjected = ipPoint
            Else
                ' The point is moved to a cell of the snap stream grid within dSnapDistance.
                ' Intermediate output goes to the temp geodatabase. lRetCode receives a code but
                ' is not inspected afterwards.
                pNewPointProjected = RasterHelper.SnapToGrid(ipPoint, CType(pSnapStrDataset, IGeoDataset), dSnapDistance, pTempWorkspace, lRetCode, messages, True, 0)
            End If

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Done. Snapping to raster stream. dSnapDist=" & dSnapDistance & " ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            ' From here ipPoint and pNewPointProjected hold the same snapped point, and every
            ' later step uses it.
            ipPoint = pNewPointProjected
            ID = pStrRasterLayer
            pIArray = ID.Identify(pNewPointProjected)
            If Not pIArray Is Nothing Then
                If CType(pIArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                End If
            End If
            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Done setting up all the layers, rasters, and snap grids etc: " & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            ' Finds the catchment polygon containing the snapped point and limits raster analysis
            ' to its envelope, writing outputs to the temp geodatabase. If no catchment intersects
            ' the point, the analysis environment is left as it was. Only the first intersecting
            ' catchment is used.
            pSpatialFilter = New SpatialFilterClass()
            pSpatialFilter.Geometry = pNewPointProjected
            pSpatialFilter.GeometryField = pCatchment.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pCatPolyCursor = pCatchment.Search(pSpatialFilter, False)
            pCatPolyFeature = pCatPolyCursor.NextFeature()
            If Not pCatPolyFeature Is Nothing Then
                pCatchmentPolygon = pCatPolyFeature.Shape
                pAnalysisEnvSetter = pProgWork.pUtils.SetAnalysisEnvironment(pFlowAccGrid, pCatchmentPolygon.Envelope)
                pAnalysisEnvSetter.OutWorkspace = pTempWorkspace
            End If

            ' The search cursor is released at once so the catchment class is not held open during
            ' the long delineation. Setting it to Nothing also keeps the Finally block from
            ' releasing it twice.
            If Not pCatPolyCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatPolyCursor)
                pCatPolyCursor = Nothing
            End If

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Done CatPolyFound. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            'Find out if the user specified a threshold value here
            Try
                lGWCleanupThresholdNumCells = ApConfigBasic.HashtableGetInteger(htParams, "CleanupThresholdNumCells", CInt(lGWCleanupThresholdNumCells))
            Catch ex As Exception
                lGWCleanupThresholdNumCells = 0
            End Try

            ' The threshold is converted from cells to area. Example: 10 cells of 30 units give 10
            ' * 30 * 30 = 9000 square map units. The default of 0 cells gives 0.
            dCleanupThresholdAreaSqMeters = lGWCleanupThresholdNumCells * lCellSize * lCellSize

            ' The local delineation runs from the snapped point on the flow direction and stream
            ' layers, relating Catchment and AdjointCatchment through their GRIDID fields. It
            ' returns a collection keyed by POURWSH (the watershed polygon) and POURPNT (the pour
            ' point), or Nothing. sMsg is checked afterwards for a message from this call.
            Dim cWshAry As dCollection = GeometryHelper.WshDelineationFromPointAndAdjointCatchment(pFlowdirLayer, pFdrDataset.CompleteName, _
                                                                                                   pStrRasterLayer, _
                                                                                                   pNewPointProjected, _
                                                                                                   pCatchment, pAdjointCatchment, _
                                                                                                   "GRIDID", "GRIDID", _
                                                                                                   sMsg, _
                                                                                                   dCleanupThresholdAreaSqMeters, _
                                                                                                   messages, "", "")
            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "Local delineation done. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                messages.AddMessage(sMsg)
                lStartTimeTmr = Date.Now.Ticks
            End If

            ' An empty result ends the run here with SystemErr and its message in htParams.
            If cWshAry Is Nothing Then
                If sMsg <> "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & sMsg, True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: The delineation did not return any watershed.", True)
                End If
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                Exit Try
            End If
            ' Only a missing pour point stops the run here. It reports SystemErr and uses sMsg
            ' when that holds text.
            pWshPol = cWshAry.GetValue("POURWSH")
            pPourPointFeature = cWshAry.GetValue("POURPNT")
            If pPourPointFeature Is Nothing Then
                If sMsg <> "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & sMsg, True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: The delineation did not return any point.", True)
                End If
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                Exit Try
            End If

            Dim s1 As String = "T"
            ' sDate is "T" followed by the current date-time string. It is the default NAME for
            ' every feature created below when the caller passes no name.
            sDate = s1 & ApConfigBasic.GetDateTimeAsString(Date.Now, False, 0, 0, 0, 0, 0, 0, 0)
            ' Both results are published before any storing. If no upstream merge happens,
            ' GLOBALWATERSHEDPOLY stays the local watershed polygon.
            ApConfigBasic.HashtableAddValue(htParams, "GLOBALWATERSHEDPOLY", pWshPol, True)
            ApConfigBasic.HashtableAddValue(htParams, "GLOBALWATERSHEDPOINT", pPourPointFeature, True)

            Dim strlat As String
            Dim strlon As String
            ' Storing needs the STOREWATERSHED flag and both target feature classes. Without them,
            ' only geometry is returned and no PNTOID, LOID or feature-based RELATEDOIDS field is
            ' written.
            If bStoreWatershed AndAlso Not fcWatershed Is Nothing AndAlso Not fcWaterPoint Is Nothing Then
                'set fields of water point
                cApHUCFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("DRAINID")
                cApNameFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("NAME")
                cApDescFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("DESCRIPTION")

                cApWshHydroIDFld = cApLayerWatershed.Fields.GetApFieldByTagName("HYDROID")
                cApWatershedDrainID = cApLayerWatershed.Fields.GetApFieldByTagName("DRAINID")
                cApWatershedName = cApLayerWatershed.Fields.GetApFieldByTagName("NAME")
                cApWatershedDescription = cApLayerWatershed.Fields.GetApFieldByTagName("DESCRIPTION")
                cApRelatedOID = cApLayerWatershed.Fields.GetApFieldByTagName("RELATEDOIDS")
                cApWatershwedIDFld = cApLayerWatershed.Fields.GetApFieldByTagName("GLOBALWSHD")
                cWarning = cApLayerWatershed.Fields.GetApFieldByTagName("WARNINGMSG")
                cEdited = cApLayerWatershed.Fields.GetApFieldByTagName("Edited")

                ' The pour point feature is stored right away with only its shape. This gives it
                ' an object ID and a stored shape to copy before attributes are filled in.
                nWatershedPointFeature = fcWaterPoint.CreateFeature()
                nWatershedPointFeature.Shape = pPourPointFeature
                nWatershedPointFeature.Store()

                cApHUCFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("DRAINID")
                cApNameFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("NAME")
                cApHydroIDFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("HYDROID")
                cApDescFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("DESCRIPTION")
                cApLip = cApLayerWatershedPoint.Fields.GetApFieldByTagName("LinearRefCode")
                cApLipMeasure = cApLayerWatershedPoint.Fields.GetApFieldByTagName("Measure")
                cApLatFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("Latitude")
                cApLonFld = cApLayerWatershedPoint.Fields.GetApFieldByTagName("Longitude")
                ' Latitude and longitude are written only when both fields exist in the layer
                ' definition and in the table. The values come from LAT and LON, which GDBHelper
                ' puts into htParams. Each is rounded to 4 decimals, so 38.123456 becomes 38.1235.
                ' Non-numeric results are skipped.
                If Not cApLatFld Is Nothing And Not cApLonFld Is Nothing Then
                    If cApLatFld.Index > -1 And cApLonFld.Index > -1 Then
                        htParams = GDBHelper.ComputeLatLonFromPoint(CType(nWatershedPointFeature.ShapeCopy, IPoint), htParams)
                        strlat = "" & ApConfigBasic.HashtableGetValue(htParams, "LAT", Nothing, True)
                        strlon = "" & ApConfigBasic.HashtableGetValue(htParams, "LON", Nothing, True)
                        If IsNumeric(strlat) And IsNumeric(strlon) Then
                            pProgWork.pUtils.SetValue(nWatershedPointFeature, cApLatFld.Name, FormatNumber(Math.Round(CDbl(strlat), 4), 4))
                            pProgWork.pUtils.SetValue(nWatershedPointFeature, cApLonFld.Name, FormatNumber(Math.Round(CDbl(strlon), 4), 4))
                        End If
                    End If
                End If

                cApWshHydroIDFld = cApLayerWatershed.Fields.GetApFieldByTagName("HYDROID")
                cApWatershedDrainID = cApLayerWatershed.Fields.GetApFieldByTagName("DRAINID")
                cApWatershedName = cApLayerWatershed.Fields.GetApFieldByTagName("NAME")
                cApWatershedDescription = cApLayerWatershed.Fields.GetApFieldByTagName("DESCRIPTION")
                cApRelatedOID = cApLayerWatershed.Fields.GetApFieldByTagName("RELATEDOIDS")
                cApWatershwedIDFld = cApLayerWatershed.Fields.GetApFieldByTagName("GLOBALWSHD")
                cWarning = cApLayerWatershed.Fields.GetApFieldByTagName("WARNINGMSG")
                cEdited = cApLayerWatershed.Fields.GetApFieldByTagName("Edited")

                ' Default point description is "P" plus the HUC code. The local and global
                ' watershed polygons below use "W" and "GW" with the same code, followed by "
                ' RIVOID:" and the river line OID.
                If cApDescFld.Index >= 0 Then
                    If desc = "" Then
                        nWatershedPointFeature.Value(cApDescFld.Index) = "P" & HucIndex
                    Else
                        nWatershedPointFeature.Value(cApDescFld.Index) = desc
                    End If
                End If

                If cApNameFld.Index > 0 Then
                    If name = "" Then
                        nWatershedPointFeature.Value(cApNameFld.Index) = sDate
                    Else
                        nWatershedPointFeature.Value(cApNameFld.Index) = name
                    End If
                End If

                ' HUCID is set by field name through the utility call rather than through an
                ' ApField index, so it is not looked up in the layer definition.
                pProgWork.pUtils.SetValue(nWatershedPointFeature, "HUCID", HucIndex)

                pUIDGen = New ApUIDGen
                If (ApConfigBasic.WebDebug And 2) = 2 Then
                    ApConfig.Write2Log("(pWorkspace)=" & pWorkspace.PathName, False, -1, True, "", Nothing)
                    ApConfig.Write2Log("(pUniqueIDGen is nothing)=" & (pUIDGen Is Nothing), False, -1, True, "", Nothing)
                End If

                ' The unique ID tracking tables are made available in the HUC vector workspace
                ' before any HydroID is requested. GetNextID depends on them.
                pProgWork.CreateUniqueIdTables(pWorkspace, pProgWork.GetResString(ApConfigWork.ApKeyConstants.cnstAppUniqueIdTableKey), pProgWork.GetResString(ApConfigWork.ApKeyConstants.cnstAppUniqueIdTableHydroidTrackerName), "LAYERKEY", "HYDROID", "LAYERNAME", "")

                ' A negative HydroID is only reported as a warning when a message sink exists. The
                ' value is still written to the feature.
                lHydroID_W = pUIDGen.GetNextID(pWorkspace, "HYDROID")
                If lHydroID_W < 0 AndAlso Not messages Is Nothing Then
                    messages.AddWarning("HydroID not correctly populated: HydroID= " & lHydroID_W)
                End If

                If cApHydroIDFld.Index >= 0 Then
                    nWatershedPointFeature.Value(cApHydroIDFld.Index) = lHydroID_W
                End If

                If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    sMsg = "Getting UniqueID done. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                    messages.AddMessage(sMsg)
                    lStartTimeTmr = Date.Now.Ticks
                End If

                ' Subtype default values are initialized after the attributes above are set, and
                ' the point is stored a second time.
                CType(nWatershedPointFeature, IRowSubtypes).InitDefaultValues()
                nWatershedPointFeature.Store()

                'set fields of watershed feature
                pGlobalWtrShp = fcWatershed.CreateFeature()
                pGlobalWtrShp.Shape = pWshPol

                If cApWatershedName.Index >= 0 Then
                    If name = "" Then
                        pGlobalWtrShp.Value(cApWatershedName.Index) = sDate
                    Else
                        pGlobalWtrShp.Value(cApWatershedName.Index) = name
                    End If
                End If

                If cApWatershedDescription.Index >= 0 Then
                    If desc = "" Then
                        pGlobalWtrShp.Value(cApWatershedDescription.Index) = "W" & HucIndex & " RIVOID:" & sRiverOID
                    Else
                        pGlobalWtrShp.Value(cApWatershedDescription.Index) = desc & " RIVOID:" & sRiverOID
                    End If
                End If

                pProgWork.pUtils.SetValue(pGlobalWtrShp, "HUCID", HucIndex)

                lHydroID_W -= 1
                lHydroID_W = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)

                ' HYDROID and DRAINID receive the same new ID, so a local watershed drains to
                ' itself until a merged global watershed takes over.
                If cApWshHydroIDFld.Index >= 0 Then
                    pGlobalWtrShp.Value(cApWshHydroIDFld.Index) = lHydroID_W
                    pGlobalWtrShp.Value(cApWatershedDrainID.Index) = lHydroID_W
                End If

                If cApWatershwedIDFld.Index >= 0 Then
                    pGlobalWtrShp.Value(cApWatershwedIDFld.Index) = 1
                End If

                If Not cEdited Is Nothing Then
                    If cEdited.Index >= 0 Then
                        pGlobalWtrShp.Value(cEdited.Index) = 0
                    End If
                End If

                pGlobalWtrShp.Store()

                'Set drainID
                If cApWshHydroIDFld.Index >= 0 Then
                    oDrainID = pGlobalWtrShp.Value(cApWshHydroIDFld.Index)
                    If cApWatershedDrainID.Index >= 0 Then
                        pGlobalWtrShp.Value(cApWatershedDrainID.Index) = oDrainID
                    End If
                End If

                pGlobalWtrShp.Store()

                ' The local watershed OID is kept to be written into the merged feature's
                ' RELATEDOIDS field.
                lSelectionSet = pGlobalWtrShp.OID

                If cApHUCFld.Index >= 0 And cApWshHydroIDFld.Index > 0 Then
                    ' The pour point's DRAINID links it to the local watershed's HydroID. If a
                    ' merged polygon is created below, this is replaced by the merged feature's
                    ' HydroID.
                    nWatershedPointFeature.Value(cApHUCFld.Index) = pGlobalWtrShp.Value(cApWshHydroIDFld.Index)
                End If
                nWatershedPointFeature.Store()
                ApConfigBasic.HashtableAddValue(htParams, "PNTOID", nWatershedPointFeature.OID, True)
                ApConfigBasic.HashtableAddValue(htParams, "LOID", pGlobalWtrShp.OID, True)
            End If

            ' HUCJunction, HUCPoly and HUCEdge come from the global workspace passed in, not from
            ' the per-HUC workspace. Their ApLayer definitions must be present in htParams,
            ' otherwise the Trim call fails and the outer Catch reports SystemErr.
            cApLayerBaseMap = ApConfigBasic.HashtableGetValue(htParams, "HUCJunction", Nothing, True)
            pWJunctions = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(cApLayerBaseMap.Name))

            cApLayerBaseMap = ApConfigBasic.HashtableGetValue(htParams, "HUCPoly", Nothing, True)
            pHUCPoly = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(cApLayerBaseMap.Name))

            pRelClasses = pWJunctions.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pRelClasses.Next

            ' Scans every relationship class of the junction class for one whose origin or
            ' destination has the HUCPoly alias name. When several match, the last one found is
            ' kept.
            While Not pRelClass Is Nothing
                'Check destination first, then origin
                If pRelClass.DestinationClass.AliasName = pHUCPoly.AliasName Then
                    pRelationshipClass = pRelClass
                ElseIf pRelClass.OriginClass.AliasName = pHUCPoly.AliasName Then
                    pRelationshipClass = pRelClass
                End If
                pRelClass = pRelClasses.Next
            End While

            cApLayerBaseMap = ApConfigBasic.HashtableGetValue(htParams, "HUCEdge", Nothing, True)
            pNC = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(cApLayerBaseMap.Name))

            ' The geometric network is looked up by NetworkName when given. Otherwise the network
            ' that the edge class belongs to is used. Without an edge class or network the
            ' upstream merge is skipped, and the result is still Success.
            If Not pNC Is Nothing Then
                sNetworkName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
                If sNetworkName <> "" Then
                    pDSet = ApConfig.GetpDataset(CType(ipGlobalWorkspace, IWorkspace), sNetworkName, esriDatasetType.esriDTAny)
                    If Not pDSet Is Nothing Then
                        pGeoNetwork = pDSet
                    End If
                End If
                If pGeoNetwork Is Nothing Then pGeoNetwork = CType(pNC, INetworkClass).GeometricNetwork
                If Not pGeoNetwork Is Nothing Then
                    pThisTopoOp = pPourPointFeature
                    Try
                        ' The network search radius is in cells. A missing or zero value becomes 1
                        ' cell, so with 30-unit cells the nearest edge must lie within 30 map
                        ' units of the pour point.
                        dSnapTolerance = ApConfigBasic.HashtableGetDouble(htParams, "SearchToleranceNumCells", 0)
                    Catch ex As Exception
                        dSnapTolerance = 1
                    End Try
                    If dSnapTolerance = 0 Then
                        dSnapTolerance = 1
                    End If
                    dSnapDist = dSnapTolerance * lCellSize

                    ' Finds the network edge nearest the pour point within dSnapDist. If none is
                    ' found, no trace or merge happens and the local watershed is the final
                    ' result.
                    pNE = ApConfig.GetClosestFeature(CType(pPourPointFeature, IPoint), pNC, dSnapDist, dMeasure)
                    If (lTraceLevel And 2) = 2 Then
                        If Not pNE Is Nothing Then
                            ApConfig.Write2Log("doDelineationWork: Closest edge oid " & pNE.OID, False, -1, True, "", Nothing)
                        Else
                            ApConfig.Write2Log("doDelineationWork: No closest edge found within search distance ", False, -1, True, "", Nothing)
                        End If
                    End If
                    pNewFeatureDict = New dCollection

                    If Not pNE Is Nothing Then
                        ' If no relationship was found by alias, the one named in RelationshipName
                        ' is opened. A missing key gives an empty string through CStr, so the
                        ' lookup is skipped and only the log line below is written.
                        If pRelationshipClass Is Nothing Then
                            'just in case
                            sRelationshipClassName = CStr(htParams("RelationshipName"))
                            If sRelationshipClassName <> "" Then
                                pDSet = ApConfig.GetpDataset(CType(ipGlobalWorkspace, IWorkspace), sRelationshipClassName, esriDatasetType.esriDTAny)
                                pRelationshipClass = pDSet
                            End If
                        End If
                        Dim lSelectUpstream As Long
                        Dim de As DictionaryEntry
                        Dim pRelObjects As ISet
                        Dim pRelFeature As IFeature
                        Dim iFieldCounter As Integer = 1
                        If Not pRelationshipClass Is Nothing Then
                            ' Projects the pour point onto the edge with the measure as a ratio,
                            ' so dQMeasure runs from 0 at the edge start to 1 at its end. These
                            ' values are used only in the debug log.
                            Dim QPt As IPoint = New PointClass()
                            Dim PnearestPtx As IPoint = pPourPointFeature
                            QPt.X = PnearestPtx.X
                            QPt.Y = PnearestPtx.Y

                            Dim pnewpoint1 As IPoint = New PointClass()

                            CType(pNE.Shape, IPolyline).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, QPt, True, pnewpoint1, dQMeasure, dQDistFromCurve, bRightSide1)
                            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                                ApConfig.Write2Log("QueryPoint:" & QPt.X & ", " & QPt.Y & ": " & pnewpoint1.X & "," & pnewpoint1.Y & ", " & dQMeasure & ", " & dQDistFromCurve, True, lRegionStartTimeTmr, True, "", Nothing)
                            End If

                            ' Traces upstream from the nearest edge over connected elements,
                            ' collecting junctions. It returns the count of selected elements and
                            ' fills pJunctionEIDs for the loop below. The count is published as
                            ' SelectUpstream.Count even when it is 0.
                            lSelectUpstream = NetworkHelper.TraceUpstream1(pGeoNetwork, pNC.FeatureClassID, pNE.OID, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, dSnapDist, pJunctionEIDs, pEdgeEIDs, Nothing, Nothing, -1, False, messages)
                            ApConfigBasic.HashtableAddValue(htParams, "SelectUpstream.Count", lSelectUpstream, True)

                            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                                sMsg = "Done. Tracing Through the Network. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                                messages.AddMessage(sMsg)
                                lStartTimeTmr = Date.Now.Ticks
                            End If

                            If lSelectUpstream > 0 Then
                                If (lTraceLevel And 1) = 1 Then
                                    ApConfig.Write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lSelectUpstream, True, lRegionStartTimeTmr, True, "", Nothing)
                                End If
                                Dim pEnumGeom As IEnumGeometry
                                ' The geometry bag uses the local polygon's spatial reference and
                                ' starts with that polygon. Each upstream junction then adds the
                                ' HUC polygons related to it. sOIDS collects their OIDs as a comma
                                ' list such as "12,15,20". iFieldCounter runs across all
                                ' junctions, so only the first related feature starts the list.
                                Dim pGeomColl As IGeometryBag = New GeometryBagClass()
                                pGeomColl.SpatialReference = pWshPol.SpatialReference
                                Dim pGeometryBagAsColl As IGeometryCollection = pGeomColl
                                Dim iGeomTot As Integer
                                pGeometryBagAsColl.AddGeometry(pWshPol)
                                For Each de In NetworkHelper.GetNetFeatures(pGeoNetwork, pJunctionEIDs, pWJunctions, True)
                                    pEdgeFeature = CType(de.Value, IFeature)
                                    pRelObjects = pRelationshipClass.GetObjectsRelatedToObject(pEdgeFeature)
                                    pRelObjects.Reset()
                                    If pRelObjects.Count > 0 Then
                                        pRelFeature = pRelObjects.Next
                                        While Not pRelFeature Is Nothing
                                            pSearchShape = pRelFeature.ShapeCopy
                                            pGeometryBagAsColl.AddGeometry(pSearchShape)
                                            If iFieldCounter = 1 Then
                                                sOIDS = pRelFeature.OID
                                            Else
                                                sOIDS = sOIDS & "," & pRelFeature.OID
                                            End If
                                            iFieldCounter = iFieldCounter + 1
                                            pRelFeature = pRelObjects.Next
                                        End While
                                    End If
                                Next
                                If (lTraceLevel And 1) = 1 Then
                                    ApConfig.Write2Log("doDelineationWork: merge with upstream hucs before union", True, lRegionStartTimeTmr, True, "", Nothing)
                                End If

                                ' A union is built only when at least one upstream polygon joined
                                ' the local one. With only the local polygon, pUpStreamFea stays
                                ' Nothing, no merged feature is created, and the local polygon
                                ' remains GLOBALWATERSHEDPOLY.
                                iGeomTot = 0
                                If Not pGeometryBagAsColl Is Nothing Then
                                    iGeomTot = pGeometryBagAsColl.GeometryCount
                                    If iGeomTot > 1 Then
                                        pEnumGeom = pGeomColl
                                        Dim pTopologicalOperator As ITopologicalOperator = New PolygonClass()
                                        pTopologicalOperator.ConstructUnion(pEnumGeom)
                                        pUpStreamFea = pTopologicalOperator
                                    End If
                                End If

                                If (lTraceLevel And 1) = 1 Then
                                    ApConfig.Write2Log("doDelineationWork: merge with upstream hucs after union", True, lRegionStartTimeTmr, True, "", Nothing)
                                End If

                                ' The related HUC OIDs are written to the stored local watershed
                                ' and to the RELATEDOIDS result. When no related features were
                                ' found, sOIDS is still unset.
                                If bStoreWatershed AndAlso Not pGlobalWtrShp Is Nothing AndAlso Not cApRelatedOID Is Nothing AndAlso cApRelatedOID.Index >= 0 Then
                                    pGlobalWtrShp.Value(cApRelatedOID.Index) = sOIDS
                                    pGlobalWtrShp.Store()
                                End If

                                ApConfigBasic.HashtableAddValue(htParams, "RELATEDOIDS", sOIDS, True)

                                If (lTraceLevel And 1) = 1 Then
                                    ApConfig.Write2Log("doDelineationWork: before first simplify", True, lRegionStartTimeTmr, True, "", Nothing)
                                End If

                                If Not pUpStreamFea Is Nothing Then
                                    Dim pPolygonFea As IPolygon
                                    Try
                                        pPolygonFea = pUpStreamFea
                                        If (lTraceLevel And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: before polygon cleanup", True, lRegionStartTimeTmr, True, "", Nothing)
                                        End If
                                        ' Parts of the merged polygon are cleaned up against the
                                        ' same area threshold used for the local delineation. If
                                        ' the cleanup throws, the uncleaned union is kept.
                                        pPolygonFea = GeometryHelper.polygonCleanUpWithThreshold(pPolygonFea, dCleanupThresholdAreaSqMeters)
                                        If (lTraceLevel And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: after polygon cleanup", True, lRegionStartTimeTmr, True, "", Nothing)
                                        End If
                                    Catch ex As Exception
                                        pPolygonFea = pUpStreamFea
                                    End Try
                                    If (lTraceLevel And 1) = 1 Then
                                        ApConfig.Write2Log("doDelineationWork: after cleanup", True, lRegionStartTimeTmr, True, "", Nothing)
                                    End If

                                    ' The local polygon stays available as LOCALWATERSHEDPOLY,
                                    ' while GLOBALWATERSHEDPOLY is replaced by the merged
                                    ' geometry.
                                    ApConfigBasic.HashtableAddValue(htParams, "LOCALWATERSHEDPOLY", pWshPol, True)
                                    ApConfigBasic.HashtableAddValue(htParams, "GLOBALWATERSHEDPOLY", pUpStreamFea, True)

                                    If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                                        sMsg = "Done. merging " & iGeomTot & " PU shapes ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                                        messages.AddMessage(sMsg)
                                        lStartTimeTmr = Date.Now.Ticks
                                    End If

                                    If bStoreWatershed AndAlso Not fcWatershed Is Nothing AndAlso Not fcWaterPoint Is Nothing Then
                                        'set fields of watershed feature
                                        pGWatershedFeature = fcWatershed.CreateFeature()
                                        pGWatershedFeature.Shape = pPolygonFea

                                        If Not cApRelatedOID Is Nothing AndAlso cApRelatedOID.Index > 0 Then
                                            pGWatershedFeature.Value(cApRelatedOID.Index) = lSelectionSet
                                        End If

                                        If name = "" Then
                                            pGWatershedFeature.Value(cApWatershedName.Index) = sDate
                                        Else
                                            pGWatershedFeature.Value(cApWatershedName.Index) = name
                                        End If

                                        If desc = "" Then
                                            pGWatershedFeature.Value(cApWatershedDescription.Index) = "GW" & HucIndex & " RIVOID:" & sRiverOID
                                        Else
                                            pGWatershedFeature.Value(cApWatershedDescription.Index) = desc & " RIVOID:" & sRiverOID
                                        End If

                                        ' The global flag moves from the local watershed (set to
                                        ' 0) to the merged feature (set to 1).
                                        If Not cApWatershwedIDFld Is Nothing AndAlso cApWatershwedIDFld.Index >= 0 Then
                                            pGWatershedFeature.Value(cApWatershwedIDFld.Index) = 1
                                            pGlobalWtrShp.Value(cApWatershwedIDFld.Index) = 0
                                        End If

                                        ' The merged feature receives its own new HydroID. It then
                                        ' becomes the DRAINID of both the merged and the local
                                        ' watershed, and of the pour point.
                                        lHydroID_W = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)
                                        pGWatershedFeature.Value(cApWshHydroIDFld.Index) = lHydroID_W

                                        CType(pGWatershedFeature, IRowSubtypes).InitDefaultValues()
                                        pGWatershedFeature.Store()

                                        CType(pGlobalWtrShp, IRowSubtypes).InitDefaultValues()
                                        pGlobalWtrShp.Store()

                                        If cApWshHydroIDFld.Index >= 0 And cApWatershedDrainID.Index >= 0 Then
                                            oDrainID = pGWatershedFeature.Value(cApWshHydroIDFld.Index)
                                            pGWatershedFeature.Value(cApWatershedDrainID.Index) = oDrainID
                                            pGlobalWtrShp.Value(cApWatershedDrainID.Index) = oDrainID
                                        End If

                                        pProgWork.pUtils.SetValue(pGWatershedFeature, "HUCID", HucIndex)

                                        If Not cEdited Is Nothing AndAlso cEdited.Index >= 0 Then
                                            pGWatershedFeature.Value(cEdited.Index) = 0
                                        End If

                                        ' Any warning text on the local watershed is copied to the
                                        ' merged feature, so the one shown as the global result
                                        ' carries it too.
                                        If Not cWarning Is Nothing AndAlso cWarning.Index >= 0 Then
                                            pGWatershedFeature.Value(cWarning.Index) = pGlobalWtrShp.Value(cWarning.Index)
                                        End If

                                        pGWatershedFeature.Store()
                                        pGlobalWtrShp.Store()

                                        If cApHUCFld.Index >= 0 Then
                                            nWatershedPointFeature.Value(cApHUCFld.Index) = oDrainID
                                        End If
                                        nWatershedPointFeature.Store()
                                    End If
                                End If
                            End If
                        Else
                            ApConfig.Write2Log("Relationship: " & sRelationshipClassName & " is not found in global workspace.", False, -1, True, "", Nothing)
                        End If

                        If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                            sMsg = "Done, merging to create global watershed polygon. ddt=" & ApConfigBasic.GetDSMsg(lStartTimeTmr, -1, 10000000, "0.00", "s")
                            messages.AddMessage(sMsg)
                            lStartTimeTmr = Date.Now.Ticks
                        End If
                    End If
                End If
            End If
            ' Success is set for every run that reaches this point, including runs with no nearest
            ' edge, no relationship class or no upstream units. Callers should check the result
            ' keys rather than only this code.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Success, True)
            Exit Try
        Catch ex As Exception
            ' The error path records SystemErr. Any RETURNMSG set earlier gets the exception text
            ' appended, so both messages are kept.
            If htParams Is Nothing Then htParams = New Hashtable
            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                sError = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                If sError = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.ToString, True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sError & "Delineation Error: " & ex.ToString, True)
                End If
            End If
            ApConfig.Write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" & ex.ToString, True, -1, True, "", Nothing)
            Exit Try
        Finally
            ' Every COM object held by this call is released whether it succeeded or failed. The
            ' analysis environment is reset rather than released so its extent and workspace
            ' settings do not carry over to the next run.
            If Not pEdgeFeature Is Nothing Then
                Marshal.ReleaseComObject(pEdgeFeature)
                pEdgeFeature = Nothing
            End If

            If Not pGWatershedFeature Is Nothing Then
                Marshal.ReleaseComObject(pGWatershedFeature)
                pGWatershedFeature = Nothing
            End If

            If Not nWatershedPointFeature Is Nothing Then
                Marshal.ReleaseComObject(nWatershedPointFeature)
                nWatershedPointFeature = Nothing
            End If

            If Not pGlobalWtrShp Is Nothing Then
                Marshal.ReleaseComObject(pGlobalWtrShp)
                pGlobalWtrShp = Nothing
            End If

            If (lTraceLevel And 1) = 1 Then
                ApConfig.Write2Log("ds_doDelineationWorker:", True, lRegionStartTimeTmr, True, "", Nothing)
            End If

            If Not pRasterProps Is Nothing Then
                Marshal.ReleaseComObject(pRasterProps)
                pRasterProps = Nothing
            End If

            If Not pTempWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pTempWorkspace)
                pTempWorkspace = Nothing
            End If

            If Not pCatPolyCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatPolyCursor)
                pCatPolyCursor = Nothing
            End If

            If Not pAnalysisEnvSetter Is Nothing Then
                pAnalysisEnvSetter.Reset()
            End If

            If Not pRasterWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If

            If Not pGeoNetwork Is Nothing Then
                Marshal.ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If

            If Not pGlobleTemplateWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pGlobleTemplateWorkspace)
                pGlobleTemplateWorkspace = Nothing
            End If

            ' A forced collection finalizes the runtime wrappers of COM objects that were not
            ' released explicitly above.
            GC.Collect()
        End Try
        ' htParams is returned on every path. On the error path it may be a new table if the
        ' caller passed Nothing.
        Return htParams
    End Function

End Class
