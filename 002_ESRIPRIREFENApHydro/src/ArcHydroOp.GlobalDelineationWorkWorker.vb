' Delineates a watershed for one input point and returns the results and status in the htParams
' hashtable. The point is projected if needed. The HUC unit's vector and raster workspaces and
' grids are opened from DataPath and HucIndex, and the point is snapped to a stream cell before
' exclusion zones are checked. GeometryHelper.WshDelineationFromPointAndAdjointCatchment builds
' the local watershed and pour point; when STOREWATERSHED is "1" these go into fcWaterPoint and
' fcWatershed with new HydroIDs and optional linear-reference attributes. If a HUC edge network
' and a junction relationship class are available, an upstream trace gathers related polygons,
' unions them with the local watershed and stores a global watershed that takes over the
' GLOBALWSHD flag and the DRAINID links. The early exits and the Catch block jump to the Done
' label after writing RETURNCODE and RETURNMSG, and the Finally block releases the COM objects
' first.
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices


Partial Public Class ArcHydroOp
    ''' <summary>
    ''' ipPoint is replaced first by its projected copy and then by the snapped point, so later
    ''' steps see the snapped location. htParams carries the configured ApLayers, tolerances and
    ''' flags in, and carries the results (geometries, OIDs, RETURNCODE, RETURNMSG) out. Read the
    ''' results from the returned table, because the table can be replaced during the call. Empty
    ''' name and desc are replaced by generated values. When messages is given, it receives
    ''' warnings, plus timing lines if ProgDebugLevel bit 1 is set.
    ''' </summary>
    Public Shared Function doGlobalDelineationWorkWorker(ByVal ipPoint As IPoint, _
                                                  ByVal pMap As IMap, _
                                                  ByVal cApLayersLocal As ApLayers, _
                                                  ByVal DataPath As String, _
                                                  ByVal HucIndex As String, _
                                                  ByVal fcWatershed As IFeatureClass, _
                                                  ByVal fcWaterPoint As IFeatureClass, _
                                                  ByVal ipGlobalWorkspace As IFeatureWorkspace, _
                                                  ByVal bNeedProjection As Boolean, _
                                                  ByVal htParams As Hashtable, _
                                                  Optional ByVal name As String = "", _
                                                  Optional ByVal desc As String = "", _
                                                  Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        Dim pNewFeatWshd As IFeature
        Dim pFeat As IFeature
        Dim pWorkspace As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pRasterWorkspace As IRasterWorkspace2
        Dim pGeom As IGeometry
        Dim strMsg As String = ""
        Dim lSnapDist As Integer
        Dim pRasterProp As IRasterProps
        Dim pTempWorkspace As IWorkspace
        Dim snapP As IPoint
        Dim pNetwork As IGeometricNetwork
        Dim dResTolerance As Double
        Dim pUpstreamSet As IEnumNetEID
        Dim pUpstreamEdgeSet As IEnumNetEID
        Dim pUIDGen As ApUIDGen
        Dim strWarning As String
        Dim pCleanupPlg As IGeometry
        Dim pGeoDS As IGeoDataset
        Dim pSelectCat As IFeature
        Dim lIsExcludedCode As Integer
        Dim lIsExcludedReason As Integer
        Dim pTargetLayer As ILayer
        Dim fcExclude As IFeatureClass
        Dim lNextId As Long
        Dim strRelatedWshdOIDs As String
        Dim fcHUCJunction As IFeatureClass
        Dim fcHUCEdge As IFeatureClass
        Dim dSearchDist As Double
        Dim strNetName As String
        Dim lSelectUpstream As Long
        Dim strWshGeoID As String
        Dim unionGeom As IGeometry
        Dim pTopOp As ITopologicalOperator
        Dim pcleanupWshd As IPolygon
        Dim enumGeom As IEnumGeometry
        Dim strReturnMsg As String = ""
        ' lStartNewTicks marks the start of the call and is handed to the iapDebug bit 1 log
        ' lines. lNewTicks is reset after each timed step, so every GetDSMsg message reports only
        ' the time since the previous step.
        Dim lStartNewTicks, lNewTicks As Long
        lStartNewTicks = DateTime.Now.Ticks
        lNewTicks = DateTime.Now.Ticks
        Dim strTempTicks As String

        Dim pProgWork As ApProgworkMgr
        ' pProgWork is the shared program manager. pUtils opens workspaces and datasets, sets
        ' field values and holds ProgDebugLevel, and the manager itself answers the TempLocation
        ' and NHDTrace configuration queries used below.
        pProgWork = ApConfigWork.apProgMgr
        Dim sRasterPath As String, sVectorPath As String
        Dim pDataset As IDataset
        Dim pStrmDataset As IRasterDataset
        Dim aoiGDS As IGeoDataset
        Dim pFdrRaster As IRasterLayer
        Dim pIdentify As IIdentify
        Dim pArray As IArray
        Dim pRasterBuf As Double
        Dim pNumPixels As Integer
        Dim lCellSize As Double
        Dim pSnapStrmDS As IRasterDataset
        Dim lToHydroID As Integer
        Dim pAdjointGeoDS, pCatGeoDS As IFeatureClass
        Dim pPourPoint As IGeometry
        Dim pPourWshd As IGeometry
        Dim pAnalysisEnvinroment As IRasterAnalysisEnvironment
        Dim strWshDelin As String
        Dim dCleanupThreshold As Double
        Dim bStoreWatershed As Boolean
        Dim sParamValue As String
        Dim lExcludeCode As Integer
        Dim bCheckExclude As Boolean
        Dim pCatFCur As IFeatureCursor
        Dim iapDebug As Integer
        Dim gdbWorkspace As IFeatureWorkspace
        Dim vValue As Object

        'Make sure inputs are OK
        Dim bStoreLocalWshd As Boolean = False
        Dim lnewHydroid As Integer
        Dim lNewDrainID As Integer
        ' storWshFileGDb stays empty unless both STOREWATERSHED and SAVEWSHGR are "1" and storage
        ' IDs have been assigned. The delineation helper receives it as its last argument.
        Dim storWshFileGDb As String = ""
        Dim adjCatRaster, catRaster As IRasterLayer
        ' Holds the Name value of the NetworkPoly feature under the snapped point. When it is
        ' non-empty, the linear-reference layer is opened from a geodatabase named after it;
        ' otherwise it comes from the map or the global workspace.
        Dim strhuc8orhuc12layer As String = ""
        Dim strGdbPathNHD As String
        Dim pFeatResWshd As IFeature
        Dim fcNHDLines As IFeatureClass
        Dim strWshname As String
        Dim pNewWshPoly As IFeature


        ' Exceptions raised anywhere below end in the Catch at the bottom, which records SystemErr
        ' and the exception text. These include the ApplicationException for a missing grid or
        ' catchment class and the one for a point outside the flow direction grid.
        Try
            Dim pTempPoint As IPoint
            Dim strMoveFromPoint As String = ""
            Dim pExcludeCodeField As ApField
            Dim pExcludeReasonField As ApField
            Dim pLayerApLayer As ApLayer
            Dim bCheckLinear As Boolean
            Dim pReturnPoint As IPoint
            Dim bCanDelineate As Boolean = True
            Dim pFdrRasDataset As IRasterDataset
            Dim strReturnMsgX As String
            Dim strReturnCode As String

            Try
                ' ApDebug is a bit mask: bit 2 turns on step-by-step log lines, and bit 1 turns on
                ' elapsed-time log lines measured from lStartNewTicks. A value that cannot be read
                ' as an integer falls back to 0, which disables both.
                iapDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                iapDebug = 0
            End Try
            sParamValue = HashtableGetString(htParams, "STOREWATERSHED", "")
            ' Only the exact string "1" enables storing. A missing or any other value leaves
            ' bStoreWatershed False, and then no features are created and no HydroIDs are
            ' requested.
            If sParamValue = "1" Then
                bStoreWatershed = True
            Else
                bStoreWatershed = False
            End If

            sParamValue = HashtableGetString(htParams, "SAVEWSHGR", "")
            ' SAVEWSHGR only has an effect together with STOREWATERSHED, because the folder and
            ' the file name for the local watershed output are both built inside bStoreWatershed
            ' branches.
            If sParamValue = "1" Then
                bStoreLocalWshd = True
            Else
                bStoreLocalWshd = False
            End If

            strWshDelin = ""

            'read PUs and pour points layer name from ini file
            Dim apGLayerPnt As ApLayer = HashtableGetValue(htParams, "GlobalWatershedPoint", Nothing, True)
            ' apGLayerPnt and apGLayerPUPoly describe the output point class and the output
            ' watershed polygon class. The ApField objects fetched by tag name supply the column
            ' index values that the storing code checks before it writes each attribute.
            Dim apGLayerPUPoly As ApLayer = HashtableGetValue(htParams, "GlobalWatershed", Nothing, True)
            Dim apField_Ptdrainid As ApField = apGLayerPnt.Fields.GetApFieldByTagName("DRAINID")
            Dim apField_Ptname As ApField = apGLayerPnt.Fields.GetApFieldByTagName("NAME")
            Dim apField_Ptdesc As ApField = apGLayerPnt.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim apField_GWShdHydroid As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("HYDROID")
            Dim apField_gDrainID As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("DRAINID")
            Dim apField_gName As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("NAME")
            Dim apField_gDesc As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim apField_RelatedWshd As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("RELATEDOIDS")
            Dim apField_isGlobalwshd As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("GLOBALWSHD")
            Dim apField_WarningMsg As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("WARNINGMSG")
            Dim apField_Edited As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("Edited")
            Dim apfield_ExcludeCodeWshd As ApField = apGLayerPUPoly.Fields.GetApFieldByTagName("ExcludeCode")

            Dim strLocalESRIWkt As String


            ' A non-empty FromProjectionText forces projection even when the caller passed
            ' bNeedProjection False. The same text is later handed to doProjection1 as the source
            ' definition.
            strLocalESRIWkt = HashtableGetString(htParams, "FromProjectionText", "")
            If strLocalESRIWkt <> "" Then
                bNeedProjection = True
            End If

            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: before projection, Need Projection= " & bNeedProjection, False, -1, True, "", Nothing)
            End If

            Dim pGds As IGeoDataset
            pGds = fcWatershed


            Dim pDestSpatialRef As ISpatialReference2
            Dim pSourceSpatialRef As ISpatialReference2
            pDestSpatialRef = pGds.SpatialReference
            If strLocalESRIWkt <> "" Then
                Try
                    ' The PRJ text is parsed into the source spatial reference. A parse failure
                    ' leaves it Nothing, so the map's spatial reference is used instead.
                    pSourceSpatialRef = (New SpatialReferenceEnvironment).CreateESRISpatialReferenceFromPRJ(strLocalESRIWkt)
                Catch ex As Exception
                    pSourceSpatialRef = Nothing
                End Try
            End If

            ' When no PRJ text was given or it could not be parsed, the map's spatial reference
            ' becomes the source. If there is no map either, the source stays Nothing and the
            ' point is not projected.
            If pSourceSpatialRef Is Nothing Then
                If Not pMap Is Nothing Then
                    pSourceSpatialRef = pMap.SpatialReference
                End If
            End If

            If bNeedProjection And (Not pSourceSpatialRef Is Nothing) And (Not pDestSpatialRef Is Nothing) Then
                ' Projection is skipped when the two references share a name, so the point is
                ' transformed into the watershed class's reference only when the names differ.
                If pSourceSpatialRef.Name <> pDestSpatialRef.Name Then
                    ipPoint = GeometryHelper.doProjection1(ipPoint, pDestSpatialRef, pSourceSpatialRef, strLocalESRIWkt, HashtableGetString(htParams, "FromProjectionFileName", ""), Nothing)
                End If
            End If

            ' Timing messages follow one pattern throughout. They are written only when messages
            ' exists and ProgDebugLevel bit 1 is set, the ticks since lNewTicks are converted to
            ' seconds at 10000000 ticks per second, and lNewTicks is reset afterwards.
            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Done projecting point. ddt=" + GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If
            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: after doprojection", False, -1, True, "", Nothing)
            End If

            'create a path for raster workspace
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath & "\")
            ' Once the trailing backslash is ensured, DataPath "data" with HucIndex "0101" gives
            ' the raster path "data\0101" and the vector path "data\0101\0101.gdb".
            sRasterPath = DataPath & HucIndex
            sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".gdb"

            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("sRasterPath " + sRasterPath, False, -1, True, "", Nothing)
                ApConfig.Write2Log("sVectorPath  " + sVectorPath, False, -1, True, "", Nothing)
            End If


            ' The vector workspace is searched in this order: a file geodatabase inside the HUC
            ' folder, then a personal geodatabase there, then a file and a personal geodatabase
            ' named after the HUC under DataPath. The first one that opens is used.
            pFeatureWorkspace = pProgWork.pUtils.Try2OpenFileGDB(sVectorPath, 0)
            If pFeatureWorkspace Is Nothing Then
                sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".mdb"

                pFeatureWorkspace = pProgWork.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
            End If

            If pFeatureWorkspace Is Nothing Then
                sVectorPath = DataPath & "\" & HucIndex & ".gdb"
                pFeatureWorkspace = pProgWork.pUtils.Try2OpenFileGDB(sVectorPath, 0)
                If pFeatureWorkspace Is Nothing Then
                    sVectorPath = DataPath & "\" & HucIndex & ".mdb"
                    pFeatureWorkspace = pProgWork.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
                End If
            End If


            ' The raster workspace is the HUC folder if it opens, otherwise DataPath itself.
            ' pWorkspace points at it while the grids are opened and is switched to the vector
            ' workspace afterwards.
            pRasterWorkspace = pProgWork.pUtils.OpenRasterWorkspace(sRasterPath)
            pWorkspace = pRasterWorkspace

            If pRasterWorkspace Is Nothing Then
                sRasterPath = DataPath
                pRasterWorkspace = pProgWork.pUtils.OpenRasterWorkspace(sRasterPath)
                pWorkspace = pRasterWorkspace
            End If

            Dim pRasterWS2 As IRasterWorkspace2
            Dim pWS2 As IWorkspace

            ' A second raster workspace at the Layers subfolder is requested in every case. Each
            ' grid below is looked up there only when the main raster workspace does not hold it.
            pRasterWS2 = pProgWork.pUtils.OpenRasterWorkspace(sRasterPath & "\Layers")
            pWS2 = pRasterWS2


            ' Without both workspaces nothing can be opened, so the method reports HucUnitNotFound
            ' with both tried paths in RETURNMSG and jumps to Done. The Finally block still runs
            ' on the way.
            If pFeatureWorkspace Is Nothing Or pRasterWorkspace Is Nothing Then
                HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC " & HucIndex & " (vector path: " & sVectorPath & ", raster path: " & sRasterPath & ").", True)
                If (iapDebug And 2) = 2 Then
                    ApConfig.Write2Log("pFeatureWorkspace Is Nothing " + CStr(pFeatureWorkspace Is Nothing) + " or pRasterWorkspace Is Nothing " + CStr(pRasterWorkspace Is Nothing), False, -1, True, "", Nothing)
                End If
                HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, True)
                GoTo Done
            End If
            'check to see if the first application parameter flow direction grid exist or not.
            Dim pFdrApLayer As ApLayer
            Try
                ' The flow direction grid is required. It is searched in the raster workspace and
                ' then in the Layers workspace, and a failure in either lookup raises an
                ' exception.
                pFdrApLayer = cApLayersLocal.GetApLayerByTagName("FlowDirGrid")
                pFdrRasDataset = pProgWork.pUtils.OpenRasterDataset(Trim(pFdrApLayer.Name), pWorkspace.PathName, pRasterWorkspace)
                If (iapDebug And 2) = 2 And Not pFdrApLayer Is Nothing Then
                    ApConfig.Write2Log(pFdrApLayer.Name + " " + pWorkspace.PathName, False, -1, True, "", Nothing)
                    ApConfig.Write2Log("pFdrDataset Is Nothing " + CStr(pFdrRasDataset Is Nothing), False, -1, True, "", Nothing)
                End If
                If pFdrRasDataset Is Nothing Then
                    If Not pWS2 Is Nothing Then
                        pFdrRasDataset = pProgWork.pUtils.OpenRasterDataset(Trim(pFdrApLayer.Name), pWS2.PathName, pRasterWS2)
                    End If
                    If pFdrRasDataset Is Nothing Then
                        Throw New ApplicationException("Problem with: FlowDirGrid. oaplayer is nothing " + pFdrApLayer.Name + " or pworkspace is nothing " + sRasterPath + ".")
                    End If
                End If
            Catch ex As Exception
                ' Every failure in this block, including the more detailed exception thrown just
                ' above, is replaced by this shorter message, which the outer Catch writes into
                ' RETURNMSG.
                Throw New ApplicationException("Problem with:FlowDirGrid")
            End Try

            Dim pFlnStrmApLayer As ApLayer
            Try
                ' The stream grid is required in the same way as the flow direction grid and is
                ' looked up in the same two places.
                pFlnStrmApLayer = cApLayersLocal.GetApLayerByTagName("StreamGrid")
                pStrmDataset = pProgWork.pUtils.OpenRasterDataset(Trim(pFlnStrmApLayer.Name), pWorkspace.PathName, pRasterWorkspace)
                If pStrmDataset Is Nothing Then
                    If Not pWS2 Is Nothing Then
                        pStrmDataset = pProgWork.pUtils.OpenRasterDataset(Trim(pFlnStrmApLayer.Name), pWS2.PathName, pRasterWS2)
                    End If
                    If pStrmDataset Is Nothing Then
                        Throw New ApplicationException("Problem with:StreamGrid")
                    End If
                End If

            Catch ex As Exception
                Throw New ApplicationException("Problem with:StreamGrid")
            End Try


            Dim pSnapFlnStrmApLayer As ApLayer
            Try
                ' The snap stream grid is optional. If it is absent from both workspaces or its
                ' lookup fails, the stream grid and its layer are used for snapping instead.
                pSnapFlnStrmApLayer = cApLayersLocal.GetApLayerByTagName("SnapStreamGrid")
                pSnapStrmDS = pProgWork.pUtils.OpenRasterDataset(Trim(pSnapFlnStrmApLayer.Name), pWorkspace.PathName, pRasterWorkspace)
                If pSnapStrmDS Is Nothing Then
                    If Not pWS2 Is Nothing Then
                        pSnapStrmDS = pProgWork.pUtils.OpenRasterDataset(Trim(pSnapFlnStrmApLayer.Name), pWS2.PathName, pRasterWS2)
                    End If
                    If pSnapStrmDS Is Nothing Then
                        pSnapFlnStrmApLayer = pFlnStrmApLayer
                        pSnapStrmDS = pStrmDataset
                    End If
                End If
            Catch ex As Exception
                pSnapFlnStrmApLayer = pFlnStrmApLayer
                pSnapStrmDS = pStrmDataset
            End Try

            ' From here pWorkspace refers to the HUC vector workspace. It changes again, to the
            ' output watershed workspace, before HydroIDs are requested.
            pWorkspace = pFeatureWorkspace


            Dim pCatPolyApLayer As ApLayer
            Try
                pCatPolyApLayer = cApLayersLocal.GetApLayerByTagName("Catchment")
                ' The catchment and adjoint catchment classes are read from the HUC vector
                ' workspace, not from the global workspace. An exception while opening either one
                ' stops the delineation with SystemErr.
                pCatGeoDS = pProgWork.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pCatPolyApLayer.Name))

            Catch ex As Exception
                Throw New ApplicationException("Problem with:Catchment")

            End Try

            Dim pAdjCatPolyApLayer As ApLayer
            Try
                pAdjCatPolyApLayer = cApLayersLocal.GetApLayerByTagName("AdjointCatchment")
                pAdjointGeoDS = pProgWork.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pAdjCatPolyApLayer.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:AdjointCatchment")
            End Try

            'Cat raster layer from Feature
            'into ArcMap as a RasterLayer
            adjCatRaster = New RasterLayer
            ' adjCatRaster wraps the stream grid, and catRaster wraps the snap stream grid, which
            ' may itself be the stream grid. Both are used for identify calls, and adjCatRaster is
            ' also passed to the delineation helper.
            adjCatRaster.CreateFromDataset(pStrmDataset)

            ' Cat raster layer from Feature
            ' into ArcMap as a RasterLayer
            catRaster = New RasterLayer
            catRaster.CreateFromDataset(pSnapStrmDS)

            If Not pFdrRasDataset Is Nothing Then
                ' aoiGDS is the flow direction grid's default raster. It supplies the cell size
                ' used for every tolerance below and the raster for the analysis environment.
                aoiGDS = pFdrRasDataset.CreateDefaultRaster()


                pFdrRaster = New RasterLayer
                pFdrRaster.CreateFromDataset(pFdrRasDataset)

                pIdentify = pFdrRaster
            Else
                Throw New ApplicationException("Problem with flowdirection layer.")
            End If


            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Done. Setting PU layers.  ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If


            ' Identify on the flow direction layer returns Nothing when the point falls outside
            ' the grid, and that case is turned into an exception naming the coordinates.
            pArray = pIdentify.Identify(ipPoint)
            If pArray Is Nothing Then
                Throw New ApplicationException("Point: x = " & ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
            End If

            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("Check whether point is on river", False, -1, True, "", Nothing)
            End If
            Dim snapToleranceNumCells As Double = 6
            Try
                ' SnapToleranceNumCells is read as an integer with a default of 6, and a value
                ' that cannot be read also gives 6.
                snapToleranceNumCells = ApConfigBasic.HashtableGetInteger(htParams, "SnapToleranceNumCells", CInt(snapToleranceNumCells))
            Catch ex As Exception
                snapToleranceNumCells = 6
            End Try

            pIdentify = catRaster
            ' The snap stream cell under the point decides the snap distance. A NoData cell, or no
            ' identify result, means the point is off a stream, so it is snapped within
            ' snapToleranceNumCells cells. A cell with a value means the point already lies on a
            ' stream, and the buffer becomes zero.
            pArray = pIdentify.Identify(ipPoint)
            If Not pArray Is Nothing Then
                If (CType(pArray.Element(0), IRasterIdentifyObj).MapTip = "NoData") Then

                    pNumPixels = snapToleranceNumCells
                Else
                    pNumPixels = 0
                End If
            Else
                pNumPixels = snapToleranceNumCells
            End If

            pRasterProp = aoiGDS
            ' The cell size is kept unrounded, so a cell size below 0.5 map units (for example
            ' degrees) still gives a snap buffer, cleanup area and search distances.
            lCellSize = pRasterProp.MeanCellSize.X
            ' For example, a cell size of 30 with the default of 6 cells gives a snap radius of
            ' 180 map units, and a point already on a stream gives 0.
            pRasterBuf = lCellSize * pNumPixels

            Dim pTempFolder As String
            pTempFolder = ""
            ' When TempLocation is set in the program configuration, it gets a per-session
            ' subfolder named by SessionTimeStamp, which is created if missing. Errors while
            ' building it are ignored and leave the temporary workspace unset.
            pTempFolder = pProgWork.GetProgramParam(pProgWork.ConfigNodeName, "TempLocation", "")

            Try
                If pTempFolder <> "" Then
                    pTempFolder = IIf(Right(pTempFolder, 1) = "\", pTempFolder, pTempFolder & "\")
                    ' For a TempLocation of "tmp" and a SessionTimeStamp of "S1" the folder
                    ' becomes "tmp\S1\"; with an empty timestamp it stays "tmp\".
                    pTempFolder += pProgWork.pUtils.HashtableGetString(htParams, "SessionTimeStamp", "")
                    pTempFolder = IIf(Right(pTempFolder, 1) = "\", pTempFolder, pTempFolder & "\")

                    If Not System.IO.Directory.Exists(pTempFolder) Then
                        System.IO.Directory.CreateDirectory(pTempFolder)
                    End If
                    pTempWorkspace = pProgWork.pUtils.OpenVectorWorkSpace(pTempFolder, 0)
                End If
            Catch ex As Exception

            End Try
            ' If the configured location gave no workspace, the raster helper's default temporary
            ' location is used instead.
            If pTempWorkspace Is Nothing Then
                pTempFolder = RasterHelper.GetTempRasterWorkspace("")
                pTempFolder = IIf(Right(pTempFolder, 1) = "\", pTempFolder, pTempFolder & "\")
                pTempWorkspace = pProgWork.pUtils.OpenVectorWorkSpace(pTempFolder, 0)
            End If

            Dim bAHTempDBExists As Boolean = False
            Dim pAHutil As New ApUtilsGen
            ' The workspace opened above only decides which folder is used. The working workspace
            ' becomes the AHTemp.gdb file geodatabase in that folder, opened or created here, and
            ' it is handed to snapping and set as the analysis output workspace.
            pTempWorkspace = pAHutil.Try2OpenOrCreateFileGDB(pTempFolder, "AHTemp.gdb", 0, bAHTempDBExists, Nothing, True)
            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Before snapping. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If



            ' A zero buffer skips SnapToGrid entirely.
            If (pRasterBuf = 0) Then
                snapP = ipPoint
            Else
                ' SnapToGrid receives the snap stream dataset, the buffer distance and the
                ' temporary geodatabase, together with lSnapDist, and returns the point used from
                ' here on.
                snapP = RasterHelper.SnapToGrid(ipPoint, pSnapStrmDS, pRasterBuf, pTempWorkspace, lSnapDist, messages, True, 0)
            End If

            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Done. Snapping to raster stream. dSnapDist=" & pRasterBuf & " ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If
            ' From here ipPoint and snapP are the same snapped point, and the later identify,
            ' exclusion check and delineation all use it.
            ipPoint = snapP

            pDataset = fcWatershed

            Dim strStorWshToSave As String
            ' With both storage flags set, a folder named "Temp" plus the watershed geodatabase's
            ' name is created next to that geodatabase. For a workspace "out\wsh.gdb" the folder
            ' is "out\Tempwsh".
            If bStoreWatershed And bStoreLocalWshd Then
                strStorWshToSave = pDataset.Workspace.PathName
                strWshGeoID = "Temp" + System.IO.Path.GetFileNameWithoutExtension(strStorWshToSave)
                strStorWshToSave = System.IO.Path.GetDirectoryName(strStorWshToSave) + "\" + strWshGeoID
                System.IO.Directory.CreateDirectory(strStorWshToSave)
            End If

            ' pWorkspace now becomes the output watershed workspace, which holds the unique ID
            ' tables and from which the new HydroIDs are drawn.
            pWorkspace = pDataset.Workspace
            Try
                Dim pFeaDS As IFeatureDataset
                pFeaDS = fcWatershed.FeatureDataset
                Dim FeaDSName As String = pFeaDS.Name

            Catch ex As Exception
            End Try

            'Log the time used for checking whether the snapped point is on flow map.
            pIdentify = adjCatRaster
            pArray = pIdentify.Identify(snapP)
            If Not pArray Is Nothing Then
                If CType(pArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                End If
            End If

            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: check exclude zone", False, -1, True, "", Nothing)
            End If
            'check whether the pour point is within excluding area
            ' if the value is not no data, means the point is in the PU not exist area
            bCheckExclude = False
            Dim pFLayer As IFeatureLayer

            'make sure the exclusion code and reason field is in the catchment polygon

            pLayerApLayer = HashtableGetValue(htParams, "ExcludePoly", Nothing, True)
            ' The exclusion class is taken from a map layer matching the ApLayer name or alias.
            ' Only when no such map layer exists is it opened from the global workspace.
            If Not pLayerApLayer Is Nothing Then
                If Not pMap Is Nothing Then
                    pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLayerApLayer.Name, False)
                    If pTargetLayer Is Nothing Then
                        pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLayerApLayer.AliasName, False)
                    End If
                End If

                If Not pTargetLayer Is Nothing Then
                    If pTargetLayer.Valid = True Then
                        fcExclude = CType(pTargetLayer, IFeatureLayer).FeatureClass
                    End If

                Else
                    fcExclude = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pLayerApLayer.Name))
                End If

                If Not fcExclude Is Nothing Then
                    ' UpdateFieldsIndex refreshes the ApField index values against the actual
                    ' class, so the -1 test below reflects whether the columns exist in it.
                    pLayerApLayer.Fields.UpdateFieldsIndex(fcExclude)
                    pExcludeCodeField = pLayerApLayer.Fields.GetApFieldByName("ExcludeCode")
                    pExcludeReasonField = pLayerApLayer.Fields.GetApFieldByName("ExcludeReason")
                    If Not pExcludeCodeField Is Nothing And Not pExcludeReasonField Is Nothing Then
                        lIsExcludedCode = pExcludeCodeField.index
                        lIsExcludedReason = pExcludeReasonField.index
                        If lIsExcludedCode > -1 And lIsExcludedReason > -1 Then
                            bCheckExclude = True
                        End If
                    End If
                End If
                If (iapDebug And 2) = 2 Then
                    ApConfig.Write2Log("in dodelineationwork: bCheckExclude= " & bCheckExclude, False, -1, True, "", Nothing)
                End If
                If bCheckExclude Then
                    ' bCanDelineate starts True and lExcludeCode starts at 0, and this call is the
                    ' only place in the method that can change them. The returned text holds the
                    ' zone messages separated by semicolons.
                    strReturnMsg = GeometryHelper.CheckExcludeZone(snapP, fcExclude, lIsExcludedReason, lIsExcludedCode, bCanDelineate, lExcludeCode)
                End If
            End If

            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: bdelineate = " & bCanDelineate, False, -1, True, "", Nothing)
            End If


            If bCanDelineate Then
                ' Each semicolon becomes a new bulleted line: "in zone A;near edge" is reported as
                ' the success header followed by "    - in zone A" and "    - near edge", with
                ' RETURNCODE set to Warning.
                If Trim(strReturnMsg) <> "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "WARNINGDEL", strReturnMsg, True)

                    strWarning = Replace(strReturnMsg, ";", vbCrLf & "    - ")
                    strWarning = "The delineation was completed successfully with the following warning(s):" & vbCrLf & "    - " & strWarning


                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning, True)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strWarning, True)
                End If
            Else

                ' A blocked point stops the method with StopProcessing only when a message came
                ' back. With an empty message the delineation continues.
                If Trim(strReturnMsg) <> "" Then
                    strWarning = Replace(strReturnMsg, ";", vbCrLf & "    - ")
                    strWarning = "The delineation was not processed with the following warning(s):" & vbCrLf & "    - " & strWarning


                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.StopProcessing, True)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strWarning, True)
                    GoTo done
                End If
            End If

            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Done setting up all the layers, rasters, and snap grids etc: " & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If

            Dim strLinearRefNetwork As String
            Dim strLinearref As String
            Dim pLcNetworkApLayer As ApLayer
            Dim fcTab As IFeatureClass
            Dim lReachCodeIndex As Long

            Dim xcName As String

            ' LinearRefNetworkName selects a network node in the NHDTrace configuration. An empty
            ' value skips that node and uses the layers from the map, the global workspace or
            ' htParams for linear referencing.
            strLinearRefNetwork = HashtableGetValue(htParams, "LinearRefNetworkName", strMoveFromPoint, True)

            If strLinearRefNetwork <> "" Then
                ' The XPath picks the layers node whose TagName equals the network name. A missing
                ' node ends the run with ConfigNodeNotFound.
                Dim pXNode As System.Xml.XmlNode = pProgWork.GetFunctionParamNode(pProgWork.ConfigNodeName, "NHDTrace", String.Format("{0}[@TagName='{1}']", ApConfigWork.K_LayersNode, strLinearRefNetwork), "", "")
                If pXNode Is Nothing Then
                    HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, True)
                    'Gdb name not found in networklayers node
                    HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & strLinearRefNetwork & " not found.", True)
                    GoTo Done
                End If
                Dim plnloc As ApLayers

                plnloc = ApConfigWork.apProgMgr.GetApLayers(pXNode, "TagName")
                pLcNetworkApLayer = plnloc.GetApLayerByTagName("LinearRefLayer")
                If Not pLcNetworkApLayer Is Nothing Then
                    strLinearref = pLcNetworkApLayer.Name
                    ' The layer name and the ApLayer are published in htParams, so the caller can
                    ' see which linear reference layer was used.
                    HashtableAddValue(htParams, "LinearRefLayerName", pLcNetworkApLayer.Name, True)
                    HashtableAddValue(htParams, "LinearRefLayer", pLcNetworkApLayer, True)
                End If

                pLayerApLayer = plnloc.GetApLayerByTagName("NetworkPoly")
                If Not pLayerApLayer Is Nothing Then
                    xcName = pLayerApLayer.Name
                    If Not pMap Is Nothing Then
                        ' The NetworkPoly class comes from a map layer matching its dataset name,
                        ' or from the global workspace when there is no map or no such layer.
                        pFLayer = pProgWork.pUtils.GetpLayerByDatasetName(pMap, xcName, "")
                    End If
                    If pFLayer Is Nothing Then
                        fcNHDLines = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(xcName))

                    ElseIf Not pFLayer Is Nothing Then
                        If pFLayer.Valid = True Then
                            fcNHDLines = pFLayer.FeatureClass
                        End If
                    End If

                    Try
                        If Not fcNHDLines Is Nothing Then
                            pLayerApLayer.Fields.UpdateFieldsIndex(fcNHDLines)
                            Dim pNameField As ApField = pLayerApLayer.Fields.GetApFieldByTagName("Name")
                            If pNameField Is Nothing Then
                                ApConfig.Write2Log("Name field not found in " & fcNHDLines.AliasName & ".", False, -1, True, "", Nothing)
                            End If
                            If Not fcNHDLines Is Nothing Then
                                pGds = fcNHDLines
                                ' The snapped point is copied and projected into the NetworkPoly
                                ' class's reference only when both references exist and their
                                ' names differ. Otherwise the snapped point itself is used for the
                                ' lookup.
                                If Not (snapP.SpatialReference Is Nothing) And Not (pGds.SpatialReference Is Nothing) Then
                                    Dim pSR As ISpatialReference2
                                    Dim pOS As ISpatialReference2
                                    pSR = snapP.SpatialReference
                                    pOS = pGds.SpatialReference
                                    If pSR.Name <> pOS.Name Then
                                        pTempPoint = New Point
                                        pTempPoint.PutCoords(snapP.X, snapP.Y)
                                        pTempPoint.SpatialReference = pSR
                                        pTempPoint.Project(pOS)
                                    End If
                                End If

                                If pTempPoint Is Nothing Then pTempPoint = snapP

                                ' The Name value of the NetworkPoly feature under the point
                                ' becomes the unit identifier that names the geodatabase holding
                                ' the linear reference layer. Any failure here is only logged and
                                ' leaves the identifier empty.
                                strhuc8orhuc12layer = GDBHelper.getFeatureIDUnderPoint(pTempPoint, fcNHDLines, pNameField.index)
                            End If
                        End If
                    Catch ex As Exception
                        ApConfig.Write2Log("doDelineationWork: " & ex.ToString, False, -1, True, "", Nothing)
                    End Try
                End If

                If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                    strTempTicks = "Done getting linear reference network. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strTempTicks)
                    lNewTicks = DateTime.Now.Ticks
                End If
            End If

            If strhuc8orhuc12layer <> "" Then

                strGdbPathNHD = ApConfigWork.apProgMgr.GetFunctionParam(pProgWork.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & strLinearRefNetwork & "']/DataPath", "", "")
                ' The network's DataPath comes from the same configuration node and gets a
                ' trailing backslash, so an identifier "X1" is first looked for as "X1.gdb"
                ' directly in that folder.
                strGdbPathNHD = CType(IIf(Right(strGdbPathNHD, 1) = "\", strGdbPathNHD, strGdbPathNHD & "\"), String)
                Dim strDB As String = strGdbPathNHD + strhuc8orhuc12layer + ".gdb"
                gdbWorkspace = pProgWork.pUtils.Try2OpenFileGDB(strDB, 0)

                ' The same four-step search as for the HUC vector workspace applies: .gdb and then
                ' .mdb directly under the path, then both inside a folder named after the
                ' identifier.
                If gdbWorkspace Is Nothing Then
                    strDB = strGdbPathNHD + strhuc8orhuc12layer + ".mdb"
                    gdbWorkspace = pProgWork.pUtils.OpenAccessWorkSpace(strDB, 0)
                End If

                If gdbWorkspace Is Nothing Then
                    strDB = strGdbPathNHD & strhuc8orhuc12layer & "\" & strhuc8orhuc12layer & ".gdb"
                    gdbWorkspace = pProgWork.pUtils.Try2OpenFileGDB(strDB, 0)
                    If gdbWorkspace Is Nothing Then
                        strDB = strGdbPathNHD & strhuc8orhuc12layer & "\" & strhuc8orhuc12layer & ".mdb"
                        gdbWorkspace = pProgWork.pUtils.OpenAccessWorkSpace(strDB, 0)
                    End If
                End If

                'open network table to get reach code information
                Try
                    ' A failure to open the linear reference class is logged and leaves fcTab
                    ' Nothing, which disables the reach code lookup.
                    fcTab = pProgWork.pUtils.OpenFeatureClass(gdbWorkspace, Trim(strLinearref))

                Catch ex As Exception

                    ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString, False, -1, True, "", Nothing)
                End Try

            Else

                ' Without a unit identifier, the network node's linear reference layer is taken
                ' from the map by name or alias, or opened from the global workspace.
                If Not pLcNetworkApLayer Is Nothing Then
                    If Not pMap Is Nothing Then
                        pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLcNetworkApLayer.Name, False)
                        If pTargetLayer Is Nothing Then
                            pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLcNetworkApLayer.AliasName, False)
                        End If
                    End If

                    HashtableAddValue(htParams, "LinearRefLayerName", pLcNetworkApLayer.AliasName, True)

                    strLinearref = pLcNetworkApLayer.Name
                    If Not pTargetLayer Is Nothing Then

                        If pTargetLayer.Valid = True Then
                            fcTab = CType(pTargetLayer, IFeatureLayer).FeatureClass
                        End If
                    Else

                        fcTab = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(strLinearref))
                    End If

                Else
                    bCheckLinear = False
                    ' When no network node was configured, a LinearRefLayer passed in htParams is
                    ' used, looked up in the map, then the global workspace, then the HUC vector
                    ' workspace.
                    pLcNetworkApLayer = HashtableGetValue(htParams, "LinearRefLayer", Nothing, True)
                    If Not pLcNetworkApLayer Is Nothing Then
                        If Not pMap Is Nothing Then
                            pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLcNetworkApLayer.Name, False)
                            If pTargetLayer Is Nothing Then
                                pTargetLayer = pProgWork.pUtils.GetpLayerByName(pMap, pLcNetworkApLayer.AliasName, False)
                            End If
                        End If
                        If pTargetLayer Is Nothing Then
                            fcTab = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pLcNetworkApLayer.Name))
                            If fcTab Is Nothing Then
                                fcTab = pProgWork.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pLcNetworkApLayer.Name))
                            End If
                        ElseIf pTargetLayer.Valid = True Then
                            fcTab = CType(pTargetLayer, IFeatureLayer).FeatureClass
                        End If
                    End If
                End If

            End If
            ' bCheckLinear becomes True only when a linear reference class was found and it has a
            ' LinearRefCode column. That flag alone decides whether the reach code and measure are
            ' written later.
            If Not fcTab Is Nothing Then
                'open the reach code field
                pLcNetworkApLayer.Fields.UpdateFieldsIndex(fcTab)
                Dim pReachCodeField As ApField
                pReachCodeField = pLcNetworkApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If Not pReachCodeField Is Nothing Then
                    lReachCodeIndex = pReachCodeField.index
                    If lReachCodeIndex > -1 Then
                        bCheckLinear = True
                    End If
                End If
            End If
            If (iapDebug And 2) = 2 Then
                ApConfig.Write2Log("checkLinearRef= " & bCheckLinear, False, -1, True, "", Nothing)
            End If
            Dim LinearRefSearchToleranceNumCells As Double
            Try
                ' The default is 0 cells, and only a read failure yields 10 cells. The value is
                ' multiplied by the cell size when the reach code is searched.
                LinearRefSearchToleranceNumCells = ApConfigBasic.HashtableGetDouble(htParams, "LinearRefSearchToleranceNumCells", 0)
            Catch ex As Exception
                LinearRefSearchToleranceNumCells = 10
            End Try


            ' The catchment intersecting the snapped point bounds the analysis environment: the
            ' environment is limited to that catchment's envelope and writes into the temporary
            ' geodatabase. If no catchment is found, no environment is set.
            Dim pSpatiaFilter As ISpatialFilter
            pSpatiaFilter = New SpatialFilter
            pSpatiaFilter.Geometry = snapP
            pSpatiaFilter.GeometryField = pCatGeoDS.ShapeFieldName
            pSpatiaFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

            'set extent of aoiGDS to extent of cat poly catch or catPolySearch

            pCatFCur = pCatGeoDS.Search(pSpatiaFilter, False)


            pSelectCat = pCatFCur.NextFeature

            If Not pSelectCat Is Nothing Then
                pCleanupPlg = pSelectCat.Shape
                ' Check whether the snapped point at catchment with the missing flow direction
                pAnalysisEnvinroment = pProgWork.pUtils.SetAnalysisEnvironment(aoiGDS, CType(pCleanupPlg, IPolygon).Envelope)
                pAnalysisEnvinroment.OutWorkspace = pTempWorkspace

            End If


            ' The cursor is released right away, and setting it to Nothing keeps the Finally block
            ' from releasing it a second time.
            If Not pCatFCur Is Nothing Then Marshal.ReleaseComObject(pCatFCur)
            pCatFCur = Nothing
            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Done CatPolyFound. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If

            'set the cleanup threshold
            Dim CleanupThresholdNumCells As Long = 0
            Try
                CleanupThresholdNumCells = ApConfigBasic.HashtableGetInteger(htParams, "CleanupThresholdNumCells", CInt(CleanupThresholdNumCells))
            Catch ex As Exception
                CleanupThresholdNumCells = 0
            End Try
            ' The threshold is an area: CleanupThresholdNumCells cells times the cell area. For
            ' example, 50 cells at a cell size of 10 give 5000 square map units, and the default
            ' of 0 gives 0.
            dCleanupThreshold = CleanupThresholdNumCells * lCellSize * lCellSize


            If bStoreWatershed Then

                pUIDGen = New ApUIDGen
                If (WebDebug And 2) = 2 Then
                    ApConfig.Write2Log("(pWorkspace)=" + pWorkspace.PathName, False, -1, True, "", Nothing)
                    ApConfig.Write2Log("(pUniqueIDGen is nothing)=" + CStr(pUIDGen Is Nothing), False, -1, True, "", Nothing)
                End If


                ' The unique ID tables are created in the output watershed workspace before any
                ' HYDROID is requested from it.
                pProgWork.CreateUniqueIdTables(pWorkspace, _
                                               pProgWork.GetResString(ApConfigWork.ApKeyConstants.K_StrLayersKey), _
                                               pProgWork.GetResString(ApConfigWork.ApKeyConstants.K_StrLayersValue), _
                                               "LAYERKEY", _
                                               "HYDROID", _
                                               "LAYERNAME", _
                                               "")
                ' Two IDs are drawn. The first becomes the pour point's HydroID, and the second,
                ' requested with 1 as an extra argument, becomes the local watershed's HydroID and
                ' DrainID. A negative first ID only produces a warning.
                lNextId = pUIDGen.GetNextID(pWorkspace, "HYDROID")

                If lNextId < 0 Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("HydroID not correctly populated: HydroID= " & lNextId)
                    End If
                End If
                lnewHydroid = CInt(lNextId)
                lNextId = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)
                lNewDrainID = CInt(lNextId)
                ' For a DrainID of 42, the local watershed output path becomes the temporary
                ' folder plus "\wshgeo42".
                If bStoreLocalWshd Then storWshFileGDb = strStorWshToSave & "\wshgeo" & lNewDrainID

            End If


            Dim pDrainageLine As dCollection
            ' The local watershed is built from the flow direction layer and dataset name, the
            ' stream grid layer, the snapped point and both catchment classes, joined on GRIDID
            ' and cleaned with dCleanupThreshold. The result collection holds the watershed and
            ' the pour point, and strWshDelin can carry the helper's error text.
            pDrainageLine = GeometryHelper.WshDelineationFromPointAndAdjointCatchment(pFdrRaster, _
                                                                        pFdrRasDataset.CompleteName, _
                                                                        adjCatRaster, _
                                                                        snapP, _
                                                                        pCatGeoDS, _
                                                                        pAdjointGeoDS, _
                                                                        "GRIDID", _
                                                                        "GRIDID", _
                                                                        strWshDelin, _
                                                                        dCleanupThreshold, _
                                                                        messages, _
                                                                        "", _
                                                                        storWshFileGDb)

            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                strTempTicks = "Local delineation done. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                messages.AddMessage(strTempTicks)
                lNewTicks = DateTime.Now.Ticks
            End If


            ' A missing collection or a missing pour point means the delineation failed. RETURNMSG
            ' carries the helper's text when there is one, and the method ends with SystemErr.
            If pDrainageLine Is Nothing Then
                If strWshDelin <> "" Then
                    HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & strWshDelin, True)
                Else
                    HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: The delineation did not return any watershed.", True)
                End If
                HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                GoTo Done
            End If

            ' POURWSH is the local watershed polygon and POURPNT is the pour point. The polygon
            ' may be Nothing, a case checked when the polygon feature is stored.
            pGeom = pDrainageLine.GetValue("POURWSH")
            pPourWshd = pGeom
            pGeom = pDrainageLine.GetValue("POURPNT")
            pPourPoint = pGeom
            If pPourPoint Is Nothing Then
                If strWshDelin <> "" Then
                    HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & strWshDelin, True)
                Else
                    HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: The delineation did not return any point.", True)
                End If
                HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                GoTo Done
            End If


            ' The default feature name is "T" followed by the current date and time, and it is
            ' used for the point and the polygons when name is empty.
            strWshname = "T" + ApConfigBasic.GetDateTimeAsString(System.DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0)

            ' The unprojected local results are published even when nothing is stored.
            ' GLOBALWATERSHEDPOLY is overwritten later with the upstream union when a global
            ' watershed is built.
            HashtableAddValue(htParams, "GLOBALWATERSHEDPOLY", pPourWshd, True)
            HashtableAddValue(htParams, "GLOBALWATERSHEDPOINT", pPourPoint, True)

            If bStoreWatershed Then
                'create new point
                pFeatResWshd = fcWaterPoint.CreateFeature
                pGeoDS = fcWaterPoint


                Dim pPointGeom As IGeometry
                pPointGeom = pPourPoint

                strReturnMsgX = ""

                strReturnCode = HashtableGetString(htParams, "GeoTransformationArea", "")
                ' The pour point is projected into the point class's reference only when both
                ' references exist and their names differ. GeoTransformationArea is passed to the
                ' projection, and any message it returns becomes a warning.
                If Not pGeoDS.SpatialReference Is Nothing AndAlso Not pPourPoint.SpatialReference Is Nothing AndAlso pGeoDS.SpatialReference.Name <> pPourPoint.SpatialReference.Name Then
                    pPointGeom = GeometryHelper.projectGeo(pPourPoint, pGeoDS.SpatialReference, strReturnCode, strReturnMsgX)
                    If strReturnMsgX <> "" Then
                        If messages IsNot Nothing Then
                            messages.AddWarning(strReturnMsgX)
                        End If

                    End If
                End If

                pFeatResWshd.Shape = pPointGeom

                pFeatResWshd.Store()

                apField_Ptdrainid = apGLayerPnt.Fields.GetApFieldByTagName("DRAINID")
                apField_Ptname = apGLayerPnt.Fields.GetApFieldByTagName("NAME")
                Dim apField_HyID As ApField = apGLayerPnt.Fields.GetApFieldByTagName("HYDROID")
                apField_Ptdesc = apGLayerPnt.Fields.GetApFieldByTagName("DESCRIPTION")

                Dim apField_FMeasure As ApField = apGLayerPnt.Fields.GetApFieldByTagName("LinearRefCode")
                Dim apField_DownMeasure As ApField = apGLayerPnt.Fields.GetApFieldByTagName("Measure")
                Dim apField_latitude As ApField = apGLayerPnt.Fields.GetApFieldByTagName("Latitude")
                Dim apField_Longitude As ApField = apGLayerPnt.Fields.GetApFieldByTagName("Longitude")
                If Not apField_latitude Is Nothing And Not apField_Longitude Is Nothing Then
                    If apField_latitude.index > -1 And apField_Longitude.index > -1 Then
                        ' Latitude and longitude are computed only when both columns exist.
                        ' ComputeLatLonFromPoint returns a table holding LAT and LON, and htParams
                        ' is reassigned to that returned table.
                        htParams = GDBHelper.ComputeLatLonFromPoint(pFeatResWshd.ShapeCopy, htParams)

                        Dim strLat, strLon As String
                        strLat = "" & HashtableGetValue(htParams, "LAT", Nothing, True)
                        strLon = "" & HashtableGetValue(htParams, "LON", Nothing, True)
                        If IsNumeric(strLat) And IsNumeric(strLon) Then
                            ' The values are written only when both are numeric; a missing key
                            ' gives an empty string, which fails the test. A latitude of 38.123456
                            ' is stored as "38.1235".
                            pProgWork.pUtils.SetValue(pFeatResWshd, apField_latitude.Name, FormatNumber(Math.Round(CDbl(strLat), 4), 4))
                            pProgWork.pUtils.SetValue(pFeatResWshd, apField_Longitude.Name, FormatNumber(Math.Round(CDbl(strLon), 4), 4))

                        End If

                    End If
                End If

                apField_gDrainID = apGLayerPUPoly.Fields.GetApFieldByTagName("DRAINID")
                apField_GWShdHydroid = apGLayerPUPoly.Fields.GetApFieldByTagName("HYDROID")
                apField_gName = apGLayerPUPoly.Fields.GetApFieldByTagName("NAME")
                apField_gDesc = apGLayerPUPoly.Fields.GetApFieldByTagName("DESCRIPTION")
                apField_RelatedWshd = apGLayerPUPoly.Fields.GetApFieldByTagName("RELATEDOIDS")
                apField_isGlobalwshd = apGLayerPUPoly.Fields.GetApFieldByTagName("GLOBALWSHD")
                apField_WarningMsg = apGLayerPUPoly.Fields.GetApFieldByTagName("WARNINGMSG")
                apField_Edited = apGLayerPUPoly.Fields.GetApFieldByTagName("Edited")
                apfield_ExcludeCodeWshd = apGLayerPUPoly.Fields.GetApFieldByTagName("ExcludeCode")

                ' An empty desc gives generated descriptions with a prefix for each feature: for
                ' HucIndex "0101", the point gets "P0101", the local polygon "W0101" and the
                ' global polygon "GW0101".
                If apField_Ptdesc.index >= 0 Then
                    If desc = "" Then
                        pFeatResWshd.Value(apField_Ptdesc.index) = "P" + HucIndex
                    Else
                        pFeatResWshd.Value(apField_Ptdesc.index) = desc
                    End If
                End If

                If apField_Ptname.index > 0 Then
                    If name = "" Then
                        pFeatResWshd.Value(apField_Ptname.index) = strWshname
                    Else
                        pFeatResWshd.Value(apField_Ptname.index) = name
                    End If
                End If
                pProgWork.pUtils.SetValue(pFeatResWshd, "HUCID", HucIndex)


                If apField_HyID.index >= 0 Then
                    pFeatResWshd.Value(apField_HyID.index) = lnewHydroid
                End If

                If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                    strTempTicks = "Getting UniqueID done. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strTempTicks)
                    lNewTicks = DateTime.Now.Ticks
                End If

                If bCheckLinear Then
                    ' The search distance starts as LinearRefSearchToleranceNumCells times the
                    ' cell size; for example, 10 cells of 30 give 300 map units.
                    Dim dSearchDistance As Double = LinearRefSearchToleranceNumCells * lCellSize
                    Dim pPointSR As ISpatialReference2
                    pPointSR = CType(fcTab, IGeoDataset).SpatialReference
                    Dim pPoint As IPoint = pFeatResWshd.ShapeCopy
                    Dim pNewPoint As IPoint
                    ' A fresh point with the stored point's coordinates is tagged with the
                    ' watershed class's reference and projected into the linear reference class's
                    ' reference. The search then runs in that class's units.
                    pTempPoint = New Point
                    pTempPoint.PutCoords(pPoint.X, pPoint.Y)
                    pNewPoint = pTempPoint

                    pNewPoint.SpatialReference = pDestSpatialRef
                    pNewPoint.Project(pPointSR)

                    Dim dSearchTolerance1 As Double = Double.MaxValue

                    ' get tolerance needed when calling getLinearReference
                    Try
                        If Not pPointSR Is Nothing Then
                            ' For a geographic reference, the cap is a tenth of pGds's extent
                            ' width, and at most 0.08; an extent 0.5 wide gives 0.05. pGds is the
                            ' NetworkPoly class when it was opened, otherwise the watershed class.
                            ' For a projected reference the cap stays Double.MaxValue and has no
                            ' effect, and errors here leave the cap unchanged.
                            If TypeOf pPointSR Is IGeographicCoordinateSystem Or TypeOf pPointSR Is IGeographicCoordinateSystem2 Then
                                ' Get dataset given a layername
                                Dim GeoDS = CType(fcTab, IGeoDataset)
                                dSearchTolerance1 = pGds.Extent.Width
                                dSearchTolerance1 = dSearchTolerance1 / 10

                                If dSearchTolerance1 > 0.08 Then dSearchTolerance1 = 0.08
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' The smaller of the two values wins. A distance of 300 with a cap of 0.05
                    ' searches 0.05, while a projected layer keeps 300.
                    dSearchDistance = IIf(dSearchDistance < dSearchTolerance1, dSearchDistance, dSearchTolerance1)

                    Dim curr_Feature As IFeature
                    Dim dSearchTolerance As Double
                    Dim parseString As String
                    Dim dDownM As Double

                    ' GetLinearReference returns a feature found within the distance, or Nothing,
                    ' together with pReturnPoint, whose M value is read as the measure. The reach
                    ' code comes from the LinearRefCode column, and both values are published in
                    ' htParams.
                    curr_Feature = GeometryHelper.GetLinearReference(pNewPoint, fcTab, dSearchDistance, dSearchTolerance, pReturnPoint)

                    If Not curr_Feature Is Nothing Then
                        parseString = curr_Feature.Value(CInt(lReachCodeIndex))
                        dDownM = pReturnPoint.M
                        ApConfigBasic.HashtableAddValue(htParams, "WSHDREACHCODE", parseString, False)
                        ApConfigBasic.HashtableAddValue(htParams, "WSHDMEASURE", dDownM, False)
                    End If

                    If Not curr_Feature Is Nothing Then
                        If Not apField_FMeasure Is Nothing Then
                            pProgWork.pUtils.SetValue(pFeatResWshd, apField_FMeasure.Name, parseString)
                        End If
                        ' A NaN measure is not written to the Measure column. The reach code is
                        ' written whenever a feature was found and its column is configured.
                        If UCase(dDownM.ToString) <> "NAN" Then
                            If Not apField_DownMeasure Is Nothing Then
                                pProgWork.pUtils.SetValue(pFeatResWshd, apField_DownMeasure.Name, dDownM)
                            End If
                        End If
                    End If
                End If

                ' InitDefaultValues runs after the attributes are filled in and before the point
                ' is stored again.
                CType(pFeatResWshd, IRowSubtypes).InitDefaultValues()

                pFeatResWshd.Store()
                pGeom = pPourWshd
                ' The local polygon is projected into the watershed class's reference only when
                ' both references exist and their names differ. A Nothing watershed is assigned as
                ' it is.
                pNewWshPoly = fcWatershed.CreateFeature
                If Not pPourWshd Is Nothing Then
                    If Not pDestSpatialRef Is Nothing AndAlso Not pPourWshd.SpatialReference Is Nothing Then
                        If pDestSpatialRef.Name <> pPourWshd.SpatialReference.Name Then
                            strReturnMsgX = ""
                            pGeom = GeometryHelper.projectGeo(pPourWshd, pDestSpatialRef, strReturnCode, strReturnMsgX)
                        End If
                    End If
                End If
                pNewWshPoly.Shape = pGeom

                If apField_gName.index >= 0 Then
                    If name = "" Then
                        pNewWshPoly.Value(apField_gName.index) = strWshname
                    Else
                        pNewWshPoly.Value(apField_gName.index) = name
                    End If
                End If

                If apField_gDesc.index >= 0 Then
                    If desc = "" Then

                        pNewWshPoly.Value(apField_gDesc.index) = "W" + HucIndex
                    Else
                        pNewWshPoly.Value(apField_gDesc.index) = desc
                    End If
                End If
                pProgWork.pUtils.SetValue(pNewWshPoly, "HUCID", HucIndex)


                ' The local polygon gets the second ID as both its HydroID and its DrainID.
                If apField_GWShdHydroid.index >= 0 Then
                    pNewWshPoly.Value(apField_GWShdHydroid.index) = lNewDrainID
                    pNewWshPoly.Value(apField_gDrainID.index) = lNewDrainID
                End If

                If apField_isGlobalwshd.index >= 0 Then
                    ' GLOBALWSHD 1 marks the local polygon as the outermost watershed until a
                    ' global polygon takes over that role.
                    pNewWshPoly.Value(apField_isGlobalwshd.index) = 1
                End If
                If Not apField_Edited Is Nothing Then
                    If apField_Edited.index >= 0 Then
                        pNewWshPoly.Value(apField_Edited.index) = 0
                    End If
                End If

                If Trim(strReturnMsg) <> "" Then
                    If Not apField_WarningMsg Is Nothing Then
                        If apField_WarningMsg.index >= 0 Then
                            ' The warning is cut to the column width: a 300-character message in a
                            ' column 255 wide keeps its first 255 characters.
                            If Len(strReturnMsg) > apField_WarningMsg.FieldWidth Then
                                pNewWshPoly.Value(apField_WarningMsg.index) = Left(strReturnMsg, apField_WarningMsg.FieldWidth)
                            Else
                                pNewWshPoly.Value(apField_WarningMsg.index) = strReturnMsg
                            End If
                        End If
                    End If
                End If
                'set the exclude code field
                If Not apfield_ExcludeCodeWshd Is Nothing Then
                    If apfield_ExcludeCodeWshd.index >= 0 Then
                        ' lExcludeCode is written as it stands: 0 unless the exclusion check
                        ' changed it.
                        pNewWshPoly.Value(apfield_ExcludeCodeWshd.index) = lExcludeCode
                    End If
                End If

                pNewWshPoly.Store()

                If apField_GWShdHydroid.index >= 0 Then
                    vValue = pNewWshPoly.Value(apField_GWShdHydroid.index)
                    If apField_gDrainID.index >= 0 Then
                        pNewWshPoly.Value(apField_gDrainID.index) = vValue 'Left dlayer hydroid and drainid shall be the same
                    End If
                End If

                pNewWshPoly.Store()
                ' lToHydroID holds the local polygon's OID, not its HydroID. It is later written
                ' into the global polygon's RELATEDOIDS column.
                lToHydroID = pNewWshPoly.OID

                'update the drainid and hydroid for point
                If apField_Ptdrainid.index >= 0 And apField_GWShdHydroid.index > 0 Then
                    pFeatResWshd.Value(apField_Ptdrainid.index) = pNewWshPoly.Value(apField_GWShdHydroid.index)
                End If
                pFeatResWshd.Store()

                ' PNTOID and LOID give the caller the OIDs of the stored pour point and the stored
                ' local polygon.
                HashtableAddValue(htParams, "PNTOID", pFeatResWshd.OID, True)
                HashtableAddValue(htParams, "LOID", pNewWshPoly.OID, True)


            End If


            ' The HUC junction and edge classes come from the global workspace. Without the edge
            ' class, the global merge is skipped and the run ends with the local watershed.
            pLayerApLayer = HashtableGetValue(htParams, "HUCJunction", Nothing, True)
            If Not pLayerApLayer Is Nothing Then
                fcHUCJunction = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pLayerApLayer.Name))
            End If
            pLayerApLayer = HashtableGetValue(htParams, "HUCEdge", Nothing, True)
            If Not pLayerApLayer Is Nothing Then
                fcHUCEdge = pProgWork.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pLayerApLayer.Name))
            End If
            If Not fcHUCEdge Is Nothing Then
                strNetName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")

                ' When NetworkName is set, the dataset of that name in the global workspace is
                ' used as the network. If it is not found, pNetwork stays Nothing and the global
                ' merge is skipped.
                If strNetName = "" Then
                    'this defaults to the first network that is found in fcHUCEdge
                    pNetwork = CType(fcHUCEdge, INetworkClass).GeometricNetwork
                Else
                    pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, strNetName, esriDatasetType.esriDTAny)

                    If Not pDataset Is Nothing Then
                        pNetwork = CType(pDataset, IGeometricNetwork)
                    End If

                End If
                If Not pNetwork Is Nothing Then
                    pTopOp = CType(pPourPoint, ITopologicalOperator)
                    Try
                        ' SearchToleranceNumCells defaults to 0, which is raised to 1. The edge
                        ' search radius is then the number of cells times the cell size; for
                        ' example, 3 cells of 30 give 90 map units.
                        dSearchDist = ApConfigBasic.HashtableGetDouble(htParams, "SearchToleranceNumCells", 0)
                    Catch ex As Exception
                        dSearchDist = 1.0
                    End Try

                    If dSearchDist = 0 Then dSearchDist = 1.0
                    dResTolerance = dSearchDist * lCellSize
                    ' The HUC edge closest to the pour point within that radius is where the
                    ' upstream trace starts. If no edge is found, only the local watershed is
                    ' kept.
                    pSelectCat = ApConfig.GetClosestFeature(pPourPoint, fcHUCEdge, dResTolerance, dSearchDist)

                    If (iapDebug And 2) = 2 Then
                        If Not pSelectCat Is Nothing Then
                            ApConfig.Write2Log("doDelineationWork: Closest edge oid " & pSelectCat.OID, False, -1, True, "", Nothing)
                        Else
                            ApConfig.Write2Log("doDelineationWork: No closest edge found within search distance ", False, -1, True, "", Nothing)
                        End If
                    End If


                    Dim pResFeatureSortedCol As dCollection
                    pResFeatureSortedCol = New dCollection

                    If Not pSelectCat Is Nothing Then
                        strRelatedWshdOIDs = ""

                        ' A missing RelationshipName key gives Nothing, which compares equal to an
                        ' empty string in Visual Basic. It therefore takes the branch that only
                        ' logs and sets Warning.
                        strNetName = htParams.Item("RelationshipName")
                        If strNetName <> "" Then

                            pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, strNetName, esriDatasetType.esriDTAny)
                            'if globalWorkspace HUC data is available  then proceed to delineate the global watershed
                            'otherwise only the local watershed will be delineated
                            Dim pRelationShipClass As IRelationshipClass
                            Dim pDestClassName As String = ""
                            ' A relationship class name that is not found leaves
                            ' pRelationShipClass Nothing, which leads to the message that the
                            ' relationship is missing and a Warning code.
                            pRelationShipClass = pDataset
                            If Not pRelationShipClass Is Nothing Then
                                pDestClassName = pRelationShipClass.OriginClass.AliasName
                                ' The relationship is used only when the junction class is on its
                                ' origin side or its destination side, compared by alias name.
                                If pRelationShipClass.DestinationClass.AliasName = fcHUCJunction.AliasName Or pDestClassName = fcHUCJunction.AliasName Then
                                    Dim p2Point As IPoint = New Point
                                    Dim p3Point As IPoint
                                    Dim dist As Double
                                    Dim d2 As Double
                                    Dim bOnRight As Boolean

                                    p3Point = pPourPoint
                                    p2Point.X = p3Point.X
                                    p2Point.Y = p3Point.Y
                                    p3Point = New Point
                                    ' QueryPointAndDistance finds the point on the selected edge
                                    ' nearest to the pour point, with the distance along the edge
                                    ' given as a ratio and the offset from the edge. These values
                                    ' are only logged.
                                    CType(pSelectCat.Shape, IPolyline).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, p2Point, True, p3Point, dist, d2, bOnRight)

                                    If (iapDebug And 2) = 2 Then
                                        ApConfig.Write2Log("QueryPoint:" + p2Point.X.ToString + ", " + p2Point.Y.ToString + ": " + p3Point.X.ToString + "," + p3Point.Y.ToString + ", " + dist.ToString + ", " + d2.ToString, True, lStartNewTicks, True, "", Nothing)
                                    End If

                                    ' The trace starts from the selected edge, follows connected
                                    ' flow and collects junctions. The count it returns decides
                                    ' whether any merge happens and is published as
                                    ' SelectUpstream.Count.
                                    lSelectUpstream = NetworkHelper.TraceUpstream1(pNetwork, fcHUCEdge.FeatureClassID, pSelectCat.OID, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, dResTolerance, pUpstreamSet, pUpstreamEdgeSet, Nothing, Nothing, -1, False, messages)
                                    HashtableAddValue(htParams, "SelectUpstream.Count", lSelectUpstream, True)

                                    If Not messages Is Nothing Then
                                        If ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                                            Dim TempTicks As String = "Done. Tracing Through the Network. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                                            messages.AddMessage(TempTicks)
                                            lNewTicks = DateTime.Now.Ticks
                                        End If
                                    End If

                                    ' With no upstream junctions, no union is made and RETURNCODE
                                    ' is not changed here.
                                    If lSelectUpstream > 0 Then
                                        If (iapDebug And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lSelectUpstream, True, lStartNewTicks, True, "", Nothing)
                                        End If
                                        Dim pUpStreamCol As Hashtable

                                        Dim pUpStreamsGeomBag As IGeometryBag
                                        Dim pUpStreamsGeomColl As IGeometryCollection
                                        Dim pUpStreamGeo As IGeometry
                                        pUpStreamsGeomBag = New GeometryBag
                                        ' The bag uses the local watershed's reference and starts
                                        ' with the local watershed itself, so the union includes
                                        ' it.
                                        pUpStreamsGeomBag.SpatialReference = pPourWshd.SpatialReference
                                        pUpStreamsGeomColl = pUpStreamsGeomBag

                                        pUpStreamsGeomColl.AddGeometry(pPourWshd)

                                        ' GetNetFeatures returns a Hashtable whose values are the
                                        ' upstream junction features. For each junction, the
                                        ' features related to it through the relationship class
                                        ' are added to the bag and their OIDs are collected.
                                        pUpStreamCol = NetworkHelper.GetNetFeatures(pNetwork, pUpstreamSet, fcHUCJunction, True)
                                        Dim iUpCount As Integer = 0
                                        For Each o As Object In pUpStreamCol
                                            Dim de As System.Collections.DictionaryEntry = CType(o, System.Collections.DictionaryEntry)

                                            pFeat = de.Value
                                            Dim pSetEnum As ISet
                                            pSetEnum = pRelationShipClass.GetObjectsRelatedToObject(pFeat)

                                            '' search for cats in the adjointCat
                                            pSetEnum.Reset()
                                            If pSetEnum.Count > 0 Then
                                                Dim pFtr As IFeature
                                                pFtr = pSetEnum.Next
                                                Do Until pFtr Is Nothing
                                                    pUpStreamGeo = pFtr.ShapeCopy
                                                    pUpStreamsGeomColl.AddGeometry(pUpStreamGeo)

                                                    ' The OIDs are joined with commas in the order they
                                                    ' are found; for example, related features 12, 15
                                                    ' and 40 give "12,15,40".
                                                    If iUpCount = 0 Then
                                                        strRelatedWshdOIDs = pFtr.OID
                                                    Else
                                                        strRelatedWshdOIDs = strRelatedWshdOIDs & "," & pFtr.OID
                                                    End If
                                                    iUpCount += 1
                                                    pFtr = pSetEnum.Next
                                                Loop

                                            End If
                                        Next

                                        If (iapDebug And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: merge with upstream hucs before union", True, lStartNewTicks, True, "", Nothing)
                                        End If
                                        Dim lPourCount As Integer = 0
                                        If Not pUpStreamsGeomColl Is Nothing Then
                                            lPourCount = pUpStreamsGeomColl.GeometryCount
                                            ' A union needs more than one geometry. If only the
                                            ' local watershed is in the bag, unionGeom stays
                                            ' Nothing and no global polygon is stored.
                                            If lPourCount > 1 Then
                                                enumGeom = pUpStreamsGeomBag
                                                pTopOp = New Polygon
                                                pTopOp.ConstructUnion(enumGeom)
                                                unionGeom = pTopOp
                                            End If

                                        End If
                                        If (iapDebug And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: merge with upstream hucs after union", True, lStartNewTicks, True, "", Nothing)
                                        End If

                                        If bStoreWatershed Then
                                            If Not apField_RelatedWshd Is Nothing Then
                                                If apField_RelatedWshd.index >= 0 Then
                                                    ' The local polygon's RELATEDOIDS column records the
                                                    ' upstream feature OIDs. The same list goes to
                                                    ' RELATEDOIDS in htParams whether or not features
                                                    ' are stored.
                                                    pNewWshPoly.Value(apField_RelatedWshd.index) = strRelatedWshdOIDs
                                                    pNewWshPoly.Store()
                                                End If
                                            End If
                                        End If
                                        HashtableAddValue(htParams, "RELATEDOIDS", strRelatedWshdOIDs, True)

                                        If (iapDebug And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: before first simplify", True, lStartNewTicks, True, "", Nothing)
                                        End If

                                        If Not unionGeom Is Nothing Then
                                            'take the largest polygon as the watershed polygon

                                            Try
                                                pcleanupWshd = unionGeom

                                                If (iapDebug And 1) = 1 Then
                                                    ApConfig.Write2Log("doDelineationWork: before polygon cleanup", True, lStartNewTicks, True, "", Nothing)
                                                End If

                                                ' The union is cleaned with the same area threshold
                                                ' as the local delineation. If the cleanup throws,
                                                ' the raw union is kept.
                                                pcleanupWshd = GeometryHelper.polygonCleanUpWithThreshold(pcleanupWshd, dCleanupThreshold)
                                                If (iapDebug And 1) = 1 Then
                                                    ApConfig.Write2Log("doDelineationWork: after polygon cleanup", True, lStartNewTicks, True, "", Nothing)
                                                End If
                                            Catch ex As Exception
                                                pcleanupWshd = unionGeom
                                            End Try

                                            If (iapDebug And 1) = 1 Then
                                                ApConfig.Write2Log("doDelineationWork: after cleanup", True, lStartNewTicks, True, "", Nothing)
                                            End If
                                            ' The returned global polygon is the raw union, while
                                            ' the stored global feature receives the cleaned
                                            ' polygon.
                                            HashtableAddValue(htParams, "LOCALWATERSHEDPOLY", pPourWshd, True)
                                            HashtableAddValue(htParams, "GLOBALWATERSHEDPOLY", unionGeom, True)

                                            If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                                                strTempTicks = "Done. merging " & lPourCount & " PU shapes ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                                                messages.AddMessage(strTempTicks)
                                                lNewTicks = DateTime.Now.Ticks
                                            End If

                                            If bStoreWatershed Then
                                                ' The global feature is projected into the watershed
                                                ' class's reference under the same rule as the local
                                                ' polygon.
                                                pNewFeatWshd = fcWatershed.CreateFeature
                                                pGeom = pcleanupWshd

                                                If Not pDestSpatialRef Is Nothing Then
                                                    If Not pcleanupWshd.SpatialReference Is Nothing Then
                                                        If pDestSpatialRef.Name <> pcleanupWshd.SpatialReference.Name Then
                                                            strReturnMsgX = ""
                                                            pGeom = GeometryHelper.projectGeo(pcleanupWshd, pDestSpatialRef, strReturnCode, strReturnMsgX)
                                                        End If
                                                    End If
                                                End If

                                                pNewFeatWshd.Shape = pGeom
                                                If Not apField_RelatedWshd Is Nothing Then
                                                    ' The global polygon's RELATEDOIDS column receives
                                                    ' the local polygon's OID, which links the two
                                                    ' records.
                                                    If apField_RelatedWshd.index > 0 Then pNewFeatWshd.Value(apField_RelatedWshd.index) = lToHydroID
                                                End If


                                                If name = "" Then
                                                    pNewFeatWshd.Value(apField_gName.index) = strWshname
                                                Else
                                                    pNewFeatWshd.Value(apField_gName.index) = name
                                                End If

                                                If desc = "" Then
                                                    pNewFeatWshd.Value(apField_gDesc.index) = "GW" + HucIndex
                                                Else
                                                    pNewFeatWshd.Value(apField_gDesc.index) = desc
                                                End If
                                                If Not apField_isGlobalwshd Is Nothing Then
                                                    If apField_isGlobalwshd.index >= 0 Then
                                                        pNewFeatWshd.Value(apField_isGlobalwshd.index) = 1
                                                        ' The GLOBALWSHD flag moves from the local polygon
                                                        ' to the new global polygon.
                                                        pNewWshPoly.Value(apField_isGlobalwshd.index) = 0
                                                    End If
                                                End If
                                                ' The global polygon draws a third ID as its
                                                ' HydroID, and its DRAINID is then set to the same
                                                ' value.
                                                lNextId = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)
                                                pNewFeatWshd.Value(apField_GWShdHydroid.index) = lNextId
                                                CType(pNewFeatWshd, IRowSubtypes).InitDefaultValues()
                                                pNewFeatWshd.Store()


                                                CType(pNewWshPoly, IRowSubtypes).InitDefaultValues()
                                                pNewWshPoly.Store()
                                                Dim lNewFID As Integer
                                                lNewFID = pNewFeatWshd.OID

                                                If apField_GWShdHydroid.index >= 0 And apField_gDrainID.index >= 0 Then
                                                    ' The local polygon's DRAINID is set to the global
                                                    ' polygon's HydroID, so the polygons and the pour
                                                    ' point all end up pointing at the global watershed.
                                                    vValue = pNewFeatWshd.Value(apField_GWShdHydroid.index)
                                                    pNewFeatWshd.Value(apField_gDrainID.index) = vValue 'Left dlayer hydroid and drainid shall be the same
                                                    pNewWshPoly.Value(apField_gDrainID.index) = vValue  'dlayer drainid shall be the same as glayer hydroid

                                                End If
                                                pProgWork.pUtils.SetValue(pNewFeatWshd, "HUCID", HucIndex)
                                                If Not apField_Edited Is Nothing Then
                                                    If apField_Edited.index >= 0 Then
                                                        pNewFeatWshd.Value(apField_Edited.index) = 0
                                                    End If
                                                End If

                                                If Not apField_WarningMsg Is Nothing Then
                                                    If apField_WarningMsg.index >= 0 Then

                                                        ' The warning message and the exclude code are
                                                        ' copied from the local polygon, so both records
                                                        ' carry the same values.
                                                        pNewFeatWshd.Value(apField_WarningMsg.index) = pNewWshPoly.Value(apField_WarningMsg.index)
                                                    End If
                                                End If
                                                'set the exclude code field
                                                If Not apfield_ExcludeCodeWshd Is Nothing Then
                                                    If apfield_ExcludeCodeWshd.index >= 0 Then
                                                        pNewFeatWshd.Value(apfield_ExcludeCodeWshd.index) = pNewWshPoly.Value(apfield_ExcludeCodeWshd.index)
                                                    End If
                                                End If
                                                pNewFeatWshd.Store()
                                                pNewWshPoly.Store()

                                                If apField_Ptdrainid.index >= 0 Then
                                                    pFeatResWshd.Value(apField_Ptdrainid.index) = vValue 'Beware this is assignment. glayer hydroid shall be same as dlayer drainID
                                                End If

                                                ' The pour point is stored last, after its DRAINID
                                                ' has switched from the local polygon's HydroID to
                                                ' the global polygon's HydroID.
                                                pFeatResWshd.Store()


                                            End If

                                        End If

                                        ' Success is written whenever the upstream trace found
                                        ' junctions, even if no union was built.
                                        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Success, False)

                                    End If
                                Else
                                    ' strMsg is not written to RETURNMSG here; the Finally block
                                    ' appends it.
                                    strMsg = "Relationship " & strNetName & " is not associated to the junction layer " & fcHUCJunction.AliasName & ". Only the local watershed delineation can be performed."
                                    HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning, True)
                                End If
                            Else
                                strMsg = "Relationship: " & strNetName & " is not found in global workspace. Only the local watershed delineation can be performed."
                                HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning, True)
                            End If
                        Else
                            ' Without a relationship name, only a log line and a Warning code are
                            ' produced, and RETURNMSG is not changed.
                            ApConfig.Write2Log("No relationshipClass provided. Only the local watershed delineation can be performed.", False, -1, True, "", Nothing)
                            HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning, True)
                        End If

                        If (Not messages Is Nothing) And ((pProgWork.pUtils.ProgDebugLevel And 1) = 1) Then
                            strTempTicks = "Done, merging to create global watershed polygon. ddt=" & GetDSMsg(lNewTicks, -1, 10000000, "0.00", "s")
                            messages.AddMessage(strTempTicks)
                            lNewTicks = DateTime.Now.Ticks
                        End If
                    End If
                End If

            End If

            ' The normal end also passes through the Finally block before it reaches Done.
            GoTo done

        Catch ex As Exception
            ' htParams is recreated if it is Nothing, so the error can be returned. RETURNCODE is
            ' set to SystemErr.
            If htParams Is Nothing Then
                htParams = New Hashtable
            End If
            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)

                ' An existing RETURNMSG is kept and the error is appended without a separator, so
                ' "X" becomes "XDelineation Error: " followed by the full exception text.
                strTempTicks = HashtableGetString(htParams, "RETURNMSG", "")
                If strTempTicks = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.ToString(), True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strTempTicks & "Delineation Error: " & ex.ToString(), True)
                End If
            End If

            ApConfig.Write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" & ex.ToString, True, -1, True, "", Nothing)
            GoTo done
        Finally
            ' strMsg is set only when the relationship class is missing or is not tied to the
            ' junction class. Its text is appended to RETURNMSG the same way as in the Catch.
            If strMsg <> "" Then
                strTempTicks = HashtableGetString(htParams, "RETURNMSG", "")
                If strTempTicks = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & strMsg, True)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", strTempTicks & "Delineation Error: " & strMsg, True)
                End If
            End If

            ' The created features are released here even when the run failed part of the way
            ' through.
            If Not pFeat Is Nothing Then
                Marshal.ReleaseComObject(pFeat)
                pFeat = Nothing
            End If

            If Not pNewFeatWshd Is Nothing Then
                Marshal.ReleaseComObject(pNewFeatWshd)
                pNewFeatWshd = Nothing
            End If

            If Not pFeatResWshd Is Nothing Then
                Marshal.ReleaseComObject(pFeatResWshd)
                pFeatResWshd = Nothing
            End If
            If Not pNewWshPoly Is Nothing Then
                Marshal.ReleaseComObject(pNewWshPoly)
                pNewWshPoly = Nothing
            End If

            If (iapDebug And 1) = 1 Then
                ApConfig.Write2Log("ds_doDelineationWorker:", True, lStartNewTicks, True, "", Nothing)
            End If


            If Not pRasterProp Is Nothing Then
                Marshal.ReleaseComObject(pRasterProp)
                pRasterProp = Nothing
            End If

            If Not pTempWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pTempWorkspace)
                pTempWorkspace = Nothing
            End If


            If Not pCatFCur Is Nothing Then
                Marshal.ReleaseComObject(pCatFCur)
                pCatFCur = Nothing
            End If

            If Not pAnalysisEnvinroment Is Nothing Then
                ' Resetting the analysis environment undoes the extent and output workspace that
                ' were set for the selected catchment.
                pAnalysisEnvinroment.Reset()
            End If

            If Not pRasterWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If


            If Not pNetwork Is Nothing Then
                Marshal.ReleaseComObject(pNetwork)
                pNetwork = Nothing
            End If

            If Not gdbWorkspace Is Nothing Then
                Marshal.ReleaseComObject(gdbWorkspace)
                gdbWorkspace = Nothing
            End If
            ' A forced garbage collection runs after the explicit releases to collect any
            ' remaining wrappers.
            System.GC.Collect()
        End Try
Done:

        ' The returned table holds every result and status key. It may be a different object from
        ' the one passed in.
        Return htParams

    End Function


End Class
