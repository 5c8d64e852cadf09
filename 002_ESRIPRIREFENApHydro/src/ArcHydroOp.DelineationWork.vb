' Delineates a watershed from a supplied point and records the outlet point and its drainage
' polygon as new features. doDelineationWork opens the unit's rasters and geodatabase from
' DataPath and HucIndex, projects the point and snaps it to the stream grid, and checks optional
' exclude zones and a linear-reference layer. It then calls
' ApHydroConfig.WshDelineateFromPointAndAggWsh to get the local watershed. When a network edge and
' a relationship class are configured, it traces upstream from the outlet, unions the related
' upstream polygons with the local one, and stores the result as a merged feature. Inputs, options
' and all results pass through the htParams hashtable, which is returned with RETURNCODE,
' RETURNMSG and the OIDs and features created.
Imports ESRI.ArcGIS
Imports System
Imports System.Data
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Collections

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Xml
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.NetworkAnalysis
Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Takes ipPoint in the input or map coordinate system and returns htParams filled with
    ''' results; exceptions in the main block are caught and turned into a SystemErr RETURNCODE.
    ''' Early exits for a missing unit, a blocking exclude zone or a missing network config node set
    ''' their own RETURNCODE and create no features. Keys read from htParams include
    ''' GlobalWatershedPoint, GlobalWatershed, ExcludePoly, LinearRefLayer, HUCJunction, HUCEdge,
    ''' NetworkName and RelationshipName.
    ''' </summary>
    Public Function doDelineationWork(ByVal ipPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal cApLayersLocal As ESRI.PRIREFEN.ApFramework.ApLayers, ByVal DataPath As String, ByVal HucIndex As String, ByVal fcWatershed As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
  ByVal fcWaterPoint As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal ipGlobalWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable

        ' Start time in ticks, passed to the timing log calls made under debug bit 1 and at the
        ' end of the Finally block.
        Dim timerStart As Long = System.DateTime.Now().Ticks
        Dim iDebug As Integer
        Dim sMsg As String
        Dim pUniqueIDGen As ApUIDGen
        Dim pRasterProps As IRasterProps
        Dim pTrgWkspGeodb As IWorkspace
        Dim pFeatureCursor As IFeatureCursor
        Dim pRasterAnEnv As IRasterAnalysisEnvironment
        Dim pRasterWorkspace2 As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2
        Dim pGeoNetwork As IGeometricNetwork
        Dim pNetworkWorkspace As IFeatureWorkspace
        Try
            Dim iWarningReturn As Integer = 0
            Try
                ' ApDebug is a bitmask: bit value 2 turns on step and path logging and bit value 1
                ' turns on timing logs, so 3 turns on both. A missing key or an unreadable value
                ' leaves debugging off.
                iDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As System.Exception
                iDebug = 0
            End Try

            Dim apProgMgr As ApProgworkMgr
            Dim slRasterPath, sVectorPath As String
            Dim pNewCatFeat As IFeature
            Dim pWorkspaceV As IWorkspace
            Dim pFeatureWorkspace As IFeatureWorkspace
            Dim pNewFeatureClass, pNewWaterPolyFeatureClass As IFeatureClass
            Dim pFdrDataset, pFclGrid, pSnapStreamGrid As IRasterDataset
            Dim pDatasetV As IDataset
            Dim pGeodatasetR As IGeoDataset
            Dim pGeoDataset As IGeoDataset
            Dim pNewGeometry, pNewGeometry2 As ESRI.ArcGIS.Geometry.IGeometry
            Dim pRasterLayer, pSnappedRasterlayer As IRasterLayer
            Dim pApLayer As ApFramework.ApLayer
            Dim pApWshdPointLayer, pApWshdLayer As ApFramework.ApLayer
            ' Default snap search radius in cells. It is used only when the point is not already
            ' on a snapped stream cell.
            Dim lSnapToleranceNumCells As Double = 6
            Dim pIdentify As IIdentify
            Dim pIdentifiedObjectsArray As IArray
            Dim dSnapTolerance As Double
            Dim lNumCellsToSearch, iFlag As Integer
            Dim iCounter As Integer
            Dim lCellSize As Double
            Dim sProcessLayer As String
            Dim pApStationField, pApNameField, pApDescrField, pPointHydroIdField, pReachCodeField, pMeasureField, pLatitudeField, pLongitudeField As ApFramework.ApField
            Dim pWshdHydroIdField, pWatershedDrainIDField, pWshdNameField, pWshdDescrField, pWatershedRelateOid1Field, pGlobalWshdField, pWarningMsgField, pEditedField, pExcludeCodeField As ApFramework.ApField
            Dim pDrainagePointFeature, pNewDrainageWatershedFeature, pNewDrainageWatershedMFeature As IFeature
            Dim lNewDrainageUniqueId As Long
            Dim bCheckLinearRef As Boolean
            Dim apLinearRefField As ApFramework.ApField
            Dim lLinearRefFieldIdx As Long
            Dim pApLinearRefLayer As ApFramework.ApLayer
            Dim sDelineationMsg As String
            Dim sFromProjectionText As String
            Dim pSpatialRefWatershed, pSpatialRefInput, pSpatialRefLinearRef As ISpatialReference2
            Dim vOfeatureID As Object
            Dim lOId As Integer
            Dim vMergedOID As Integer
            Dim pHucEdgeFC, pHucPointFC As IFeatureClass
            Dim sNetworkName As String
            Dim dDistToPoint As Double
            Dim pNewPoint As IPoint
            Dim pUpstreamEnumSet As IEnumNetEID
            Dim pNetUpstreamJunctionsEnum As IEnumNetEID
            Dim dDistAlongCurve, dDistFromCurve As Double
            Dim bRightSide As Boolean
            Dim sRFields As String

            sDelineationMsg = ""
            apProgMgr = ApConfigWork.apProgMgr
            ' Both layers must be present in htParams, because the field lookups below throw into
            ' the outer Catch when either is Nothing. The field handles are fetched again just
            ' before the features are written.
            pApWshdPointLayer = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershedPoint", Nothing, True)
            pApWshdLayer = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershed", Nothing, True)
            pApStationField = pApWshdPointLayer.Fields.GetApFieldByTagName("DRAINID")
            pApNameField = pApWshdPointLayer.Fields.GetApFieldByTagName("NAME")
            pApDescrField = pApWshdPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pWshdHydroIdField = pApWshdLayer.Fields.GetApFieldByTagName("HYDROID")
            pWatershedDrainIDField = pApWshdLayer.Fields.GetApFieldByTagName("DRAINID")
            pWshdNameField = pApWshdLayer.Fields.GetApFieldByTagName("NAME")
            pWshdDescrField = pApWshdLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pWatershedRelateOid1Field = pApWshdLayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pGlobalWshdField = pApWshdLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pWarningMsgField = pApWshdLayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pEditedField = pApWshdLayer.Fields.GetApFieldByTagName("Edited")
            pExcludeCodeField = pApWshdLayer.Fields.GetApFieldByTagName("ExcludeCode")

            ' A PRJ text in FromProjectionText forces projection even when the caller passed
            ' bNeedProjection False, and it also defines the input coordinate system.
            sFromProjectionText = ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", "")
            If sFromProjectionText <> "" Then
                bNeedProjection = True
            End If
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: before projection, Need Projection= " & bNeedProjection, False, -1, True, "", Nothing)
            End If
            pGeoDataset = fcWatershed
            pSpatialRefWatershed = pGeoDataset.SpatialReference
            If sFromProjectionText <> "" Then
                ' If the PRJ text cannot be parsed, the input system falls back to the map's
                ' spatial reference instead of failing.
                Try
                    pSpatialRefInput = CType(New SpatialReferenceEnvironment, ISpatialReferenceFactory).CreateESRISpatialReferenceFromPRJ(sFromProjectionText)
                Catch ex As System.Exception
                    pSpatialRefInput = Nothing
                End Try
            End If
            If pSpatialRefInput Is Nothing AndAlso pMap IsNot Nothing Then
                pSpatialRefInput = pMap.SpatialReference
            End If
            ' Reprojection happens only when both systems are known and their names differ.
            ' Otherwise ipPoint is used as it is, and every raster lookup below relies on it
            ' already being in the watershed class's coordinates.
            If bNeedProjection AndAlso (pSpatialRefInput IsNot Nothing And pSpatialRefWatershed IsNot Nothing) AndAlso pSpatialRefInput.Name <> pSpatialRefWatershed.Name Then
                ipPoint = doProjection1(ipPoint, pSpatialRefWatershed, pSpatialRefInput, ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", ""), ApConfigBasic.HashtableGetString(htParams, "FromProjectionFileName", ""))
            End If
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: after doprojection", False, -1, True, "", Nothing)
            End If

            ' Ensures exactly one trailing backslash before the unit folder is appended. For
            ' example, DataPath "data" and HucIndex "h1" give the raster path data\h1 and the
            ' vector path data\h1\h1.gdb.
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath + "\")
            slRasterPath = DataPath + HucIndex
            sVectorPath = DataPath + HucIndex + "\" + HucIndex + ".gdb"
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("sRasterPath " + slRasterPath, False, -1, True, "", Nothing)
                ApConfig.Write2Log("sVectorPath  " + sVectorPath, False, -1, True, "", Nothing)
            End If
            'Get the FileGDB
            Dim pFileGDBWorkspace As IWorkspace2 = Nothing
            ' A file geodatabase is tried first. Only if it cannot be opened is a personal
            ' geodatabase with the same base name and an .mdb extension opened instead.
            pFileGDBWorkspace = apProgMgr.pUtils.Try2OpenFileGDB(sVectorPath, 0)
            If pFileGDBWorkspace Is Nothing Then 'then open access database
                sVectorPath = DataPath + HucIndex + "\" + HucIndex + ".mdb"
                pFeatureWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
            Else
                pFeatureWorkspace = pFileGDBWorkspace
            End If
            ' The raster workspace is the unit folder itself; the grids below are opened from it
            ' by their configured layer names.
            pRasterWorkspace2 = apProgMgr.pUtils.OpenRasterWorkspace(slRasterPath)
            pWorkspaceV = pRasterWorkspace2

            ' Nothing can be delineated without both workspaces. The call reports HucUnitNotFound
            ' with its configured message, and Exit Try jumps straight to the Finally cleanup and
            ' the return of htParams.
            If pFeatureWorkspace Is Nothing Or pRasterWorkspace2 Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC " & HucIndex & ".", False)
                If (iDebug And 2) = 2 Then
                    ApConfig.Write2Log("pFeatureWorkspace Is Nothing " & (pFeatureWorkspace Is Nothing) & " or pRasterWorkspace Is Nothing " & (pRasterWorkspace2 Is Nothing), False, -1, True, "", Nothing)
                End If
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, False)
                sMsg = ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound, "")
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg, False)
                Exit Try
            End If
            '' open features from Flow Direction, Stream, Snap Stream, DEM, Catchment and Adjoint Catchment

            Try
                ' Any failure here, including a missing FlowDirGrid entry whose Name cannot be
                ' read, is rethrown as the same "Problem with:FlowDirGrid" message, which the
                ' outer Catch adds to RETURNMSG.
                pApLayer = cApLayersLocal.GetApLayerByTagName("FlowDirGrid")
                pFdrDataset = apProgMgr.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspaceV.PathName, pRasterWorkspace2)
                If (iDebug And 2) = 2 Then
                    If pApLayer IsNot Nothing Then
                        ApConfig.Write2Log(pApLayer.Name & " " & pWorkspaceV.PathName, False, -1, True, "", Nothing)
                        ApConfig.Write2Log("pFdrDataset Is Nothing " & (pFdrDataset Is Nothing), False, -1, True, "", Nothing)
                    End If
                End If
                If pFdrDataset Is Nothing Then Throw New ApplicationException("Problem with:FlowDirGrid")
            Catch ex As Exception
                Throw New ApplicationException("Problem with:FlowDirGrid")
            End Try
            Try
                pApLayer = cApLayersLocal.GetApLayerByTagName("StreamGrid")
                ' The stream grid is required. It decides iFlag below and is passed to the
                ' delineation.
                pFclGrid = apProgMgr.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspaceV.PathName, pRasterWorkspace2)
                If pFclGrid Is Nothing Then Throw New ApplicationException("Problem with:StreamGrid")
            Catch ex As Exception
                Throw New ApplicationException("Problem with:StreamGrid")
            End Try
            Try
                ' The snapping stream grid is optional: if it is absent or fails to open, the
                ' ordinary stream grid is used for snapping as well.
                pApLayer = cApLayersLocal.GetApLayerByTagName("SnapStreamGrid")
                pSnapStreamGrid = apProgMgr.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspaceV.PathName, pRasterWorkspace2)
                If pSnapStreamGrid Is Nothing Then pSnapStreamGrid = pFclGrid
            Catch ex As Exception
                pSnapStreamGrid = pFclGrid
            End Try

            Try
                ' The raw DEM is opened only to confirm it exists. The dataset is not kept, but a
                ' missing DEM still aborts the delineation.
                pApLayer = cApLayersLocal.GetApLayerByTagName("RawDEM")
                If apProgMgr.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspaceV.PathName, pRasterWorkspace2) Is Nothing Then Throw New ApplicationException("Problem with:RawDEM")
            Catch ex As Exception
                Throw New ApplicationException("Problem with:RawDEM")
            End Try

            ' From here pWorkspaceV refers to the unit's vector workspace. It is reassigned to the
            ' watershed class's workspace before the delineation and the HydroID generation.
            pWorkspaceV = pFeatureWorkspace

            'Try to open the Catchment DS 
            Try
                ' Catchment supplies the polygon that limits the raster analysis extent. Together
                ' with AdjointCatchment it is handed to the delineation routine.
                pApLayer = cApLayersLocal.GetApLayerByTagName("Catchment")
                pNewFeatureClass = apProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pApLayer.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:Catchment")
            End Try

            Try
                pApLayer = cApLayersLocal.GetApLayerByTagName("AdjointCatchment")
                pNewWaterPolyFeatureClass = apProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pApLayer.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:AdjointCatchment")
            End Try

            ' These raster layers are built only so IIdentify can report the cell value under a
            ' point; its MapTip text is "NoData" when the cell has no value.
            pRasterLayer = New RasterLayer
            pRasterLayer.CreateFromDataset(pFclGrid)
            pSnappedRasterlayer = New RasterLayer
            pSnappedRasterlayer.CreateFromDataset(pSnapStreamGrid)
            If (Not pFdrDataset Is Nothing) Then
                pGeodatasetR = pFdrDataset.CreateDefaultRaster
                Dim ipLayer As ESRI.ArcGIS.Carto.RasterLayer = New RasterLayer
                ipLayer.CreateFromDataset(pFdrDataset)
                pIdentify = ipLayer
            Else
                Throw New ApplicationException("Problem with flowdirection layer.")
            End If
            ' Identify returns Nothing when the point falls outside the flow direction raster,
            ' which is treated as a hard error with the coordinates in the message.
            pIdentifiedObjectsArray = pIdentify.Identify(ipPoint)
            If pIdentifiedObjectsArray Is Nothing Then
                Throw New ApplicationException("Point: x = " & ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
            End If
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("Check whether point is on river", False, -1, True, "", Nothing)
            End If
            Try
                ' SnapToleranceNumCells overrides the 6-cell default, and a read error restores 6.
                lSnapToleranceNumCells = ApConfigBasic.HashtableGetInteger(htParams, "SnapToleranceNumCells", CInt(lSnapToleranceNumCells))
            Catch ex As System.Exception
                lSnapToleranceNumCells = 6
            End Try

            ''check the snapped stream raster
            pIdentify = pSnappedRasterlayer
            ' If the point already sits on a snapped stream cell, the search radius is zero and no
            ' snapping happens. Otherwise, and also when nothing was identified, the configured
            ' number of cells is searched.
            pIdentifiedObjectsArray = pIdentify.Identify(ipPoint)
            If Not pIdentifiedObjectsArray Is Nothing Then
                If CType(pIdentifiedObjectsArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    lNumCellsToSearch = CInt(lSnapToleranceNumCells)
                Else ''for ramp outlets of delineation -
                    lNumCellsToSearch = 0
                End If
            Else
                lNumCellsToSearch = CInt(lSnapToleranceNumCells)
            End If

            pRasterProps = pGeodatasetR
            ' The mean cell size is kept unrounded. Every cell-based
            ' distance below is a multiple of this value. For example, 30 units with 6 cells gives
            ' a snap tolerance of 180.
            lCellSize = pRasterProps.MeanCellSize.X
            ' Because lNumCellsToSearch is zero for points already on the stream, dSnapTolerance
            ' is then zero and the snapping call below is skipped.
            dSnapTolerance = lCellSize * lNumCellsToSearch
            sProcessLayer = ""
            ' Scratch output goes to TempLocation plus a SessionTimeStamp subfolder, created on
            ' demand, so each session timestamp gets its own folder. If the setting is empty or
            ' that workspace cannot be opened, the system temp path is used instead.
            sProcessLayer = apProgMgr.GetProgramParam(apProgMgr.ConfigNodeName, "TempLocation", "")
            If sProcessLayer <> "" Then
                sProcessLayer = IIf(Right(sProcessLayer, 1) = "\", sProcessLayer, sProcessLayer + "\")
                sProcessLayer = sProcessLayer + ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                If Not Directory.Exists(sProcessLayer) Then
                    Directory.CreateDirectory(sProcessLayer)
                End If
                pTrgWkspGeodb = apProgMgr.pUtils.OpenVectorWorkSpace(sProcessLayer, 0)
            End If
            If pTrgWkspGeodb Is Nothing Then
                sProcessLayer = ApConfigWork.apProgMgr.pUtils.pUtilsSup.ReturnTempPath()
                sProcessLayer = IIf(Right(sProcessLayer, 1) = "\", sProcessLayer, sProcessLayer + "\")
                pTrgWkspGeodb = apProgMgr.pUtils.OpenVectorWorkSpace(sProcessLayer, 0)
            End If

            Dim pNewFDRPoint As IPoint
            Dim pPoint As IPoint
            ' SnapToGrid searches the snap stream grid within dSnapTolerance map units. The point
            ' it returns replaces ipPoint and is used by every later step.
            If dSnapTolerance = 0 Then
                pNewFDRPoint = ipPoint
            Else
                pNewFDRPoint = ApHydroConfig.SnapToGrid(apProgMgr, ipPoint, pSnapStreamGrid, dSnapTolerance, pTrgWkspGeodb, iCounter)
            End If
            ipPoint = pNewFDRPoint

            pDatasetV = fcWatershed
            pWorkspaceV = pDatasetV.Workspace

            Dim strFdName As String
            ' For a stand-alone class, reading FeatureDataset throws or yields Nothing, which
            ' makes .Name throw. Either way the error is caught and strFdName becomes empty.
            Try
                strFdName = fcWatershed.FeatureDataset.Name
            Catch ex As System.Exception
                strFdName = ""
            End Try

            ' iFlag tells the delineation whether the snapped point lies on a stream cell (1) or
            ' not (0). An empty identify result counts as off-stream.
            pIdentify = pRasterLayer
            pIdentifiedObjectsArray = pIdentify.Identify(pNewFDRPoint)
            If Not pIdentifiedObjectsArray Is Nothing Then
                If CType(pIdentifiedObjectsArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    iFlag = 0
                Else
                    iFlag = 1
                End If
            Else
                iFlag = 0
            End If

            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: check exclude zone", False, -1, True, "", Nothing)
            End If
            Dim pApLayerExcludePoly As ApFramework.ApLayer
            Dim pFCExcludeLayer As IFeatureClass
            Dim lExcludeCodeIdx, lExcludeReasonIdx As Integer
            Dim pExcludeCodeApField, pExcludeReasonApField As ApFramework.ApField
            Dim sDelineationErrSave As String
            Dim bCheckExclude As Boolean = False
            Dim bDelineate As Boolean = True
            ' The exclude-zone check runs only when ExcludePoly is configured, its layer is found
            ' in the map by name or alias, and both the ExcludeCode and ExcludeReason fields
            ' resolve to real indexes.
            pApLayerExcludePoly = ApConfigBasic.HashtableGetValue(htParams, "ExcludePoly", Nothing, True)
            If pApLayerExcludePoly IsNot Nothing Then
                Dim ipLayer As ILayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLayerExcludePoly.Name, False)
                If ipLayer Is Nothing Then
                    ipLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLayerExcludePoly.AliasName, False)
                End If
                If ipLayer IsNot Nothing AndAlso ipLayer.Valid Then
                    pFCExcludeLayer = CType(ipLayer, IFeatureLayer).FeatureClass
                    pApLayerExcludePoly.Fields.UpdateFieldsIndex(CType(pFCExcludeLayer, ITable))
                    pExcludeCodeApField = pApLayerExcludePoly.Fields.GetApFieldByName("ExcludeCode")
                    pExcludeReasonApField = pApLayerExcludePoly.Fields.GetApFieldByName("ExcludeReason")
                    If pExcludeCodeApField IsNot Nothing And pExcludeReasonApField IsNot Nothing Then
                        lExcludeCodeIdx = pExcludeCodeApField.index
                        lExcludeReasonIdx = pExcludeReasonApField.index
                        If lExcludeCodeIdx > -1 And lExcludeReasonIdx > -1 Then
                            bCheckExclude = True
                        End If
                    End If
                End If
                If (iDebug And 2) = 2 Then
                    ApConfig.Write2Log("in dodelineationwork: bCheckExclude= " & bCheckExclude, False, -1, True, "", Nothing)
                End If
                If bCheckExclude Then
                    ' CheckExcludeZone returns the warning text for the snapped point. bDelineate
                    ' and iWarningReturn are passed along, and the code below reads them to decide
                    ' whether to continue and what ExcludeCode to store.
                    sDelineationErrSave = CheckExcludeZone(pNewFDRPoint, pFCExcludeLayer, lExcludeReasonIdx, lExcludeCodeIdx, bDelineate, iWarningReturn)
                End If
            End If

            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("in dodelineationwork: bdelineate = " & bDelineate, False, -1, True, "", Nothing)
            End If
            ' With no exclude check, sDelineationErrSave stays Nothing, and Trim of Nothing gives
            ' an empty string, so neither branch acts. Semicolons separate warnings, so "A;B"
            ' becomes "A ' + '\n    - B" after the Replace. Processing stops only when delineation
            ' is blocked and there is warning text; a block without text carries on.
            If bDelineate Then
                If Trim(sDelineationErrSave) <> "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "WARNINGDEL", sDelineationErrSave, False)
                    sDelineationMsg = Replace(sDelineationErrSave, ";", " ' + '\n    - ")
                    sDelineationMsg = "The delineation was completed successfully with the following warning(s): ' + '\n    - " & sDelineationMsg
                    ' A warning does not stop the run; the delineation and feature creation below
                    ' still take place.
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sDelineationMsg, False)
                End If
            Else
                If Trim(sDelineationErrSave) <> "" Then
                    sDelineationMsg = Replace(sDelineationErrSave, ";", " ' + '\n    - ")
                    sDelineationMsg = "The delineation was not processed with the following warning(s): ' + '\n    - " & sDelineationMsg
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.StopProcessing, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sDelineationMsg, False)
                    Exit Try
                End If
            End If

            ''the network name is determined by the field Name in the NetworkPoly feature class;
            ''the Name value + GDB in the DataPath of the NetworkLayers gives the network workspace
            Dim pNetFC As IFeatureClass
            Dim pNetNameField As ApFramework.ApField
            Dim sHucIdName As String
            Dim sCodePath As String
            Dim sLinRefLayerName As String
            Dim pFLinRef As FeatureClass
            Dim pPolyGeom As IPolygon
            Dim sHucId As String

            ' sNetworkName is still Nothing here, so a missing LinearRefNetworkName key yields
            ' Nothing. VB compares Nothing equal to an empty string, so that case goes to the Else
            ' branch.
            sHucId = CType(ApConfigBasic.HashtableGetValue(htParams, "LinearRefNetworkName", sNetworkName, True), String)
            If sHucId <> "" Then
                Dim nodeXml As XmlNode
                ' The network's layer node is selected by a TagName equal to this name. If the
                ' node is missing, the call ends with ConfigNodeNotFound before any feature is
                ' created.
                nodeXml = apProgMgr.GetFunctionParamNode(apProgMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sHucId & "']", "", "")
                If nodeXml Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sHucId & " not found.", False)
                    Exit Try
                End If
                Dim pNetApLayers As ApFramework.ApLayers = ApConfigWork.apProgMgr.GetApLayers(nodeXml, "TagName")
                ' The linear reference layer's name and object are copied into htParams alongside
                ' the other results.
                pApLinearRefLayer = pNetApLayers.GetApLayerByTagName("LinearRefLayer")
                If pApLinearRefLayer IsNot Nothing Then
                    sLinRefLayerName = pApLinearRefLayer.Name
                    ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pApLinearRefLayer.Name, False)
                    ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pApLinearRefLayer, False)
                End If
                pApLayer = pNetApLayers.GetApLayerByTagName("NetworkPoly")
                If pApLayer IsNot Nothing Then
                    sNetworkName = pApLayer.Name
                    ' The polygon layer is looked up in the map by dataset name. Any error in this
                    ' block, such as a missing Name field whose index cannot be read, is only
                    ' logged and leaves sCodePath empty, so the branch below that uses the map
                    ' layer runs instead.
                    Dim pFeatureLayer As IFeatureLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, sNetworkName, "")
                    If pFeatureLayer IsNot Nothing AndAlso pFeatureLayer.Valid Then
                        Try
                            pNetFC = pFeatureLayer.FeatureClass
                            pApLayer.Fields.UpdateFieldsIndex(CType(pNetFC, ITable))
                            pNetNameField = pApLayer.Fields.GetApFieldByTagName("Name")
                            If pNetNameField Is Nothing Then
                                ApConfig.Write2Log("Name field not found in " & pNetFC.AliasName & ".", False, -1, True, "", Nothing)
                            End If
                            If pNetFC IsNot Nothing Then
                                pGeoDataset = pNetFC
                                ' pPoint is set only when the names of the two systems differ. A
                                ' fresh point is projected, so pNewFDRPoint itself keeps the
                                ' watershed coordinates used later.
                                If (pNewFDRPoint.SpatialReference IsNot Nothing And pGeoDataset.SpatialReference IsNot Nothing) Then
                                    Dim spatialRef1 As ISpatialReference2 = pNewFDRPoint.SpatialReference
                                    Dim spatialRef2 As ISpatialReference2 = pGeoDataset.SpatialReference
                                    If spatialRef1.Name <> spatialRef2.Name Then
                                        pPoint = New Point
                                        pPoint.PutCoords(pNewFDRPoint.X, pNewFDRPoint.Y)
                                        pPoint.SpatialReference = spatialRef1
                                        pPoint.Project(spatialRef2)
                                    End If
                                End If
                                If pPoint Is Nothing Then
                                    pPoint = pNewFDRPoint
                                End If
                                sCodePath = getHucIndex(pPoint, pNetFC, pNetNameField.index)
                            End If
                        Catch ex As System.Exception
                            ApConfig.Write2Log("doDelineationWork: " & ex.ToString, False, -1, True, "", Nothing)
                        End Try
                    End If
                End If
                ' Four locations are tried in order until one opens: dir\code.gdb, dir\code.mdb,
                ' dir\code\code.gdb and dir\code\code.mdb. For the code "c1" the first attempt is
                ' dir\c1.gdb. The second pair is tried only when the .mdb of the first pair also
                ' fails to open.
                If sCodePath <> "" Then
                    Dim sdir, sNwkGDB As String
                    sdir = ApConfigWork.apProgMgr.GetFunctionParam(apProgMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sHucId & "']/DataPath", "", "")
                    sdir = IIf(Right(sdir, 1) = "\", sdir, sdir & "\")

                    sNwkGDB = sdir + sCodePath + ".gdb"
                    Dim pFileGDB As IWorkspace2 = Nothing
                    pFileGDB = apProgMgr.pUtils.Try2OpenFileGDB(sNwkGDB, 0)
                    If pFileGDB Is Nothing Then 'then open access database
                        sNwkGDB = sdir + sCodePath + ".mdb"
                        pNetworkWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(sNwkGDB, 0)
                    Else
                        pNetworkWorkspace = pFileGDB
                    End If
                    If pNetworkWorkspace Is Nothing Then
                        sNwkGDB = sdir + sCodePath + "\" + sCodePath + ".gdb"
                        pFileGDB = apProgMgr.pUtils.Try2OpenFileGDB(sNwkGDB, 0)
                        If pFileGDB Is Nothing Then 'then open access database
                            sNwkGDB = sdir + sCodePath + "\" + sCodePath + ".mdb"
                            pNetworkWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(sNwkGDB, 0)
                        Else
                            pNetworkWorkspace = pFileGDB
                        End If
                    End If
                    Try
                        ' A failure to open the linear reference class is logged and leaves
                        ' pFLinRef Nothing, which turns off the reach code and measure lookup.
                        pFLinRef = apProgMgr.pUtils.OpenFeatureClass(pNetworkWorkspace, Trim(sLinRefLayerName))
                    Catch ex As System.Exception
                        ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString, False, -1, True, "", Nothing)
                    End Try
                ElseIf pApLinearRefLayer IsNot Nothing Then
                    ' Without a network code, the layer is taken from the map by the configured
                    ' name and then by alias. Whenever the name lookup fails, LinearRefLayerName
                    ' in htParams and sLinRefLayerName are switched to the alias.
                    Dim ipLayer As ILayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLinearRefLayer.Name, False)
                    If ipLayer Is Nothing Then
                        ipLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLinearRefLayer.AliasName, False)
                        ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pApLinearRefLayer.AliasName, True)
                        sLinRefLayerName = pApLinearRefLayer.AliasName
                    End If
                    If ipLayer IsNot Nothing AndAlso ipLayer.Valid Then
                        pFLinRef = CType(CType(ipLayer, IFeatureLayer).FeatureClass, FeatureClass)
                    End If
                End If
            Else
                bCheckLinearRef = False
                'open linear ref layer
                pApLinearRefLayer = ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing, True)
                If pApLinearRefLayer IsNot Nothing Then
                    Dim ipLayer As ILayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLinearRefLayer.Name, False)
                    If ipLayer Is Nothing Then
                        ipLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLinearRefLayer.AliasName, False)
                    End If
                    If ipLayer Is Nothing Then
                        pFLinRef = apProgMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pApLinearRefLayer.Name))
                    Else
                        If ipLayer.Valid Then
                            pFLinRef = CType(CType(ipLayer, IFeatureLayer).FeatureClass, FeatureClass)
                        End If
                    End If
                End If
            End If
            ' The reach lookup is turned on only when the class opened and its LinearRefCode field
            ' has a real index after the field indexes are refreshed against that table.
            If pFLinRef IsNot Nothing Then
                pApLinearRefLayer.Fields.UpdateFieldsIndex(CType(pFLinRef, ITable))
                apLinearRefField = pApLinearRefLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If apLinearRefField IsNot Nothing Then
                    lLinearRefFieldIdx = apLinearRefField.index
                    If lLinearRefFieldIdx > -1 Then
                        bCheckLinearRef = True
                    End If
                End If
            End If
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("checkLinearRef= " & bCheckLinearRef, False, -1, True, "", Nothing)
            End If

            Dim dLinearRefSearchToleranceNumCells As Double
            Try
                ' A missing key gives 0 cells, which makes the reach search distance zero. Only an
                ' exception while reading the value falls back to 10 cells.
                dLinearRefSearchToleranceNumCells = ApConfigBasic.HashtableGetDouble(htParams, "LinearRefSearchToleranceNumCells", 0)
            Catch ex As System.Exception
                dLinearRefSearchToleranceNumCells = 10
            End Try
            ' The catchment polygon containing the snapped point sets the raster analysis extent
            ' and sends scratch rasters to the temp workspace. If no catchment intersects the
            ' point, the environment is left unset.
            Dim pSpatialFilter As ISpatialFilter
            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pNewFDRPoint
            pSpatialFilter.GeometryField = pNewFeatureClass.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            pFeatureCursor = pNewFeatureClass.Search(pSpatialFilter, False)
            pNewCatFeat = pFeatureCursor.NextFeature
            If Not pNewCatFeat Is Nothing Then
                pPolyGeom = pNewCatFeat.Shape
                pRasterAnEnv = apProgMgr.pUtils.SetAnalysisEnvironment(pGeodatasetR, pPolyGeom.Envelope)
                pRasterAnEnv.OutWorkspace = pTrgWkspGeodb
            End If
            ' Only the first row is needed, so the cursor is released right away. The variable is
            ' cleared so the Finally block does not release it a second time.
            If Not pFeatureCursor Is Nothing Then
                Call ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            Dim lCleanupThresholdNumCell As Long = 0
            Dim dCleanupThreshold As Double
            Try
                lCleanupThresholdNumCell = ApConfigBasic.HashtableGetInteger(htParams, "CleanupThresholdNumCells", CInt(lCleanupThresholdNumCell))
            Catch ex As System.Exception
                lCleanupThresholdNumCell = 0
            End Try
            ' The threshold is an area in squared map units: 10 cells with a 30-unit cell give 10
            ' × 30 × 30 = 9000. The default of 0 cells gives 0.
            dCleanupThreshold = lCleanupThresholdNumCell * lCellSize * lCellSize
            ' The delineation matches cells by the GRIDID fields and returns a collection holding
            ' the watershed polygon under POURWSH and the outlet point under POURPNT. A missing
            ' collection or a missing outlet ends in the outer Catch.
            Dim pDelineReturn As dCollection = ApHydroConfig.WshDelineateFromPointAndAggWsh(apProgMgr, pWorkspaceV, strFdName, pGeodatasetR, pFclGrid, pNewFDRPoint, Nothing, pNewFeatureClass, pNewWaterPolyFeatureClass, "GRIDID", "GRIDID", 0, iFlag, sHucIdName, dCleanupThreshold, pTrgWkspGeodb)
            If pDelineReturn Is Nothing Then Throw New ApplicationException("The delineation did not return any shape.")
            Dim pNewDrainedArea As IGeometry = pDelineReturn.GetValue("POURWSH")
            Dim pNewDrainPoint As IGeometry = pDelineReturn.GetValue("POURPNT")
            If pNewDrainPoint Is Nothing Then Throw New ApplicationException("The delineation did not return any point.")

            'Create the point and the drainage area for the outlet
            Dim sPrefix As String = "T"
            Dim dateCurrent As Date = DateTime.Now
            Dim bAddMinute As Boolean = False
            Dim iYear As Integer = 0
            Dim iMonth As Integer = 0
            Dim iDay As Integer = 0
            Dim iHour As Integer = 0
            Dim iMinute As Integer = 0
            Dim iSecond As Integer = 0
            Dim iFracSec As Integer = 0
            ' The point and its watersheds all get the same name: "T" followed by the current date
            ' and time as formatted by GetDateTimeAsString.
            Dim sPrxTime As String = sPrefix & ApConfigBasic.GetDateTimeAsString(dateCurrent, bAddMinute, iYear, iMonth, iDay, iHour, iMinute, iSecond, iFracSec)
            'start to assign value to the pour point;
            pDrainagePointFeature = fcWaterPoint.CreateFeature
            pDrainagePointFeature.Shape = pNewDrainPoint

            ' The field handles are looked up again on the point layer, adding the HYDROID, reach
            ' code, measure and coordinate fields that were not fetched at the start.
            pApStationField = pApWshdPointLayer.Fields.GetApFieldByTagName("DRAINID")
            pApNameField = pApWshdPointLayer.Fields.GetApFieldByTagName("NAME")
            pPointHydroIdField = pApWshdPointLayer.Fields.GetApFieldByTagName("HYDROID")
            pApDescrField = pApWshdPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pReachCodeField = pApWshdPointLayer.Fields.GetApFieldByTagName("REACHCODE")
            pMeasureField = pApWshdPointLayer.Fields.GetApFieldByTagName("Measure")
            pLatitudeField = pApWshdPointLayer.Fields.GetApFieldByTagName("Latitude")
            pLongitudeField = pApWshdPointLayer.Fields.GetApFieldByTagName("Longitude")

            Dim sLat, sLon As String
            If Not (pLatitudeField Is Nothing) Then
                If Not (pLongitudeField Is Nothing) Then
                    If (pLatitudeField.index > -1 And pLongitudeField.index > -1) Then
                        ' Latitude and longitude are written only when both fields exist and
                        ' ComputeLatLonFromPoint yields numeric LAT and LON. Values are rounded to
                        ' four decimals, so 35.123456 is stored as 35.1235.
                        htParams = ComputeLatLonFromPoint(pMap, pDrainagePointFeature.ShapeCopy, htParams)
                        sLat = "" & ApConfigBasic.HashtableGetValue(htParams, "LAT", Nothing, True)
                        sLon = "" & ApConfigBasic.HashtableGetValue(htParams, "LON", Nothing, True)
                        If IsNumeric(sLat) And IsNumeric(sLon) Then
                            apProgMgr.pUtils.SetValue(pDrainagePointFeature, pLatitudeField.Name, FormatNumber(Round(CDbl(sLat), 4), 4))
                            apProgMgr.pUtils.SetValue(pDrainagePointFeature, pLongitudeField.Name, FormatNumber(Round(CDbl(sLon), 4), 4))
                        End If
                    End If
                End If
            End If

            pWshdHydroIdField = pApWshdLayer.Fields.GetApFieldByTagName("HYDROID")
            pWatershedDrainIDField = pApWshdLayer.Fields.GetApFieldByTagName("DRAINID")
            pWshdNameField = pApWshdLayer.Fields.GetApFieldByTagName("NAME")
            pWshdDescrField = pApWshdLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pWatershedRelateOid1Field = pApWshdLayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pGlobalWshdField = pApWshdLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pWarningMsgField = pApWshdLayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pEditedField = pApWshdLayer.Fields.GetApFieldByTagName("Edited")
            pExcludeCodeField = pApWshdLayer.Fields.GetApFieldByTagName("ExcludeCode")

            ' "P" plus the unit code forms the point's description; the local watershed uses "W"
            ' and the merged watershed uses "GW".
            If pApDescrField.index >= 0 Then pDrainagePointFeature.Value(pApDescrField.index) = "P" & HucIndex
            If pApNameField.index > 0 Then pDrainagePointFeature.Value(pApNameField.index) = sPrxTime
            apProgMgr.pUtils.SetValue(pDrainagePointFeature, "HUCID", HucIndex)

            ''assign new hydroid from HydroID;
            pUniqueIDGen = New ApUIDGen 'Set a new one for each performance test.
            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log("(pWorkspace)=" & pWorkspaceV.PathName, False, -1, True, "", Nothing)
                ApConfig.Write2Log("(pUniqueIDGen is nothing)=" & (pUniqueIDGen Is Nothing), False, -1, True, "", Nothing)
            End If

            ' The point, the local watershed and the merged watershed all request the HYDROID key
            ' from the same workspace. The watershed calls pass an extra argument of 1 that this
            ' first call omits.
            lNewDrainageUniqueId = pUniqueIDGen.GetNextID(pWorkspaceV, "HYDROID")
            If pPointHydroIdField.index >= 0 Then
                pDrainagePointFeature.Value(pPointHydroIdField.index) = lNewDrainageUniqueId
            End If
            If bCheckLinearRef Then
                ' The search distance is the cell size times the configured cells, for example 30
                ' × 10 = 300. In a geographic reference system it is capped at a tenth of the
                ' class's extent width, and never above 0.08. An extent 2.0 wide gives 0.2, which
                ' is capped to 0.08, and the smaller of the two distances is used.
                Dim dDistToPointNew As Double = lCellSize * dLinearRefSearchToleranceNumCells
                pSpatialRefLinearRef = CType(pFLinRef, IGeoDataset).SpatialReference
                Dim pPointC As IPoint = pDrainagePointFeature.ShapeCopy
                Dim pNewPointGeodataset As Point
                pNewPointGeodataset = New Point
                ' The stored outlet is copied into a new point tagged with the watershed system
                ' and projected into the linear reference system, so the feature's own shape stays
                ' unchanged.
                pNewPointGeodataset.PutCoords(pPointC.X, pPointC.Y)
                pNewPointGeodataset.SpatialReference = pSpatialRefWatershed
                pNewPointGeodataset.Project(pSpatialRefLinearRef)
                Dim dMaxLinearRefDistToPoint As Double = Double.MaxValue
                Try
                    If Not pSpatialRefLinearRef Is Nothing Then
                        If TypeOf pSpatialRefLinearRef Is IGeographicCoordinateSystem Or TypeOf pSpatialRefLinearRef Is IGeographicCoordinateSystem2 Then
                            Dim pGDS As IGeoDataset
                            pGDS = pFLinRef
                            dMaxLinearRefDistToPoint = pGDS.Extent.Width
                            dMaxLinearRefDistToPoint = dMaxLinearRefDistToPoint / 10
                            If dMaxLinearRefDistToPoint > 0.08 Then
                                dMaxLinearRefDistToPoint = 0.08
                            End If
                        End If
                    End If
                Catch ex As System.Exception

                End Try

                dDistToPointNew = IIf(dDistToPointNew < dMaxLinearRefDistToPoint, dDistToPointNew, dMaxLinearRefDistToPoint)
                Dim pLinRefFeature As IFeature
                Dim sCodeOutlets As String
                Dim dMeasureOutlets As Double
                ' GetLinearReference returns a reference feature found within the distance.
                ' pNewPoint afterwards supplies the measure through its M value.
                pLinRefFeature = ApHydroConfig.GetLinearReference(pNewPointGeodataset, pFLinRef, dDistToPointNew, dDistToPoint, pNewPoint)

                If Not pLinRefFeature Is Nothing Then
                    sCodeOutlets = pLinRefFeature.Value(CInt(lLinearRefFieldIdx))
                    dMeasureOutlets = pNewPoint.M
                    ' The reach code and measure also go into htParams as WSHDREACHCODE and
                    ' WSHDMEASURE. The measure is written to the point only when its text is not
                    ' NaN.
                    ApConfigBasic.HashtableAddValue(htParams, "WSHDREACHCODE", sCodeOutlets, False)
                    ApConfigBasic.HashtableAddValue(htParams, "WSHDMEASURE", dMeasureOutlets, False)
                End If
                If Not pLinRefFeature Is Nothing Then
                    apProgMgr.pUtils.SetValue(pDrainagePointFeature, pReachCodeField.Name, sCodeOutlets)
                    If UCase(dMeasureOutlets.ToString) <> "NAN" Then
                        apProgMgr.pUtils.SetValue(pDrainagePointFeature, pMeasureField.Name, dMeasureOutlets)
                    End If
                End If
            End If

            ' Subtype default values are initialised before the first Store, which gives the point
            ' its OID.
            CType(pDrainagePointFeature, IRowSubtypes).InitDefaultValues()
            pDrainagePointFeature.Store()

            'drainage area of the outlet
            pNewDrainageWatershedFeature = fcWatershed.CreateFeature
            pNewDrainageWatershedFeature.Shape = pNewDrainedArea

            If pWshdNameField.index >= 0 Then pNewDrainageWatershedFeature.Value(pWshdNameField.index) = sPrxTime
            If pWshdDescrField.index >= 0 Then pNewDrainageWatershedFeature.Value(pWshdDescrField.index) = "W" & HucIndex
            apProgMgr.pUtils.SetValue(pNewDrainageWatershedFeature, "HUCID", HucIndex)

            ' The local watershed gets the next HydroID and is flagged as the global watershed. If
            ' a merged watershed is created later, this flag is reset to 0.
            lNewDrainageUniqueId = pUniqueIDGen.GetNextID(pWorkspaceV, "HYDROID", 1)
            If pWshdHydroIdField.index >= 0 Then pNewDrainageWatershedFeature.Value(pWshdHydroIdField.index) = lNewDrainageUniqueId

            If pGlobalWshdField.index >= 0 Then pNewDrainageWatershedFeature.Value(pGlobalWshdField.index) = 1

            If Not pEditedField Is Nothing Then
                If pEditedField.index >= 0 Then pNewDrainageWatershedFeature.Value(pEditedField.index) = 0
            End If
            ' Warnings longer than the field are cut to the field width: a 25-character message in
            ' a 10-character field stores the first 10 characters.
            If Trim(sDelineationErrSave) <> "" Then
                If Not pWarningMsgField Is Nothing AndAlso pWarningMsgField.index >= 0 Then
                    If Len(sDelineationErrSave) > pWarningMsgField.FieldWidth Then
                        pNewDrainageWatershedFeature.Value(pWarningMsgField.index) = Left(sDelineationErrSave, CInt(pWarningMsgField.FieldWidth))
                    Else
                        pNewDrainageWatershedFeature.Value(pWarningMsgField.index) = sDelineationErrSave
                    End If
                End If
            End If
            If Not pExcludeCodeField Is Nothing Then
                ' ExcludeCode records iWarningReturn, which stays 0 when no exclude check ran.
                If pExcludeCodeField.index >= 0 Then pNewDrainageWatershedFeature.Value(pExcludeCodeField.index) = iWarningReturn
            End If
            ' The first Store saves the row, and its HydroID is then read back into DRAINID. The
            ' second Store saves that, so a local watershed's DRAINID equals its own HYDROID.
            pNewDrainageWatershedFeature.Store()
            If pWshdHydroIdField.index >= 0 Then
                vOfeatureID = pNewDrainageWatershedFeature.Value(pWshdHydroIdField.index)
                If pWatershedDrainIDField.index >= 0 Then
                    pNewDrainageWatershedFeature.Value(pWatershedDrainIDField.index) = vOfeatureID
                End If
            End If
            pNewDrainageWatershedFeature.Store()

            ''link point and area
            lOId = pNewDrainageWatershedFeature.OID
            ' The point's DRAINID links it to the local watershed's HYDROID. If a merged watershed
            ' is made below, the link is moved to the merged one.
            If pApStationField.index >= 0 And pWshdHydroIdField.index > 0 Then
                pDrainagePointFeature.Value(pApStationField.index) = pNewDrainageWatershedFeature.Value(pWshdHydroIdField.index)
            End If

            pDrainagePointFeature.Store()
            ' PNTOID and LOID give callers the OIDs of the stored point and the stored local
            ' watershed.
            HashtableAddValue(htParams, "PNTOID", pDrainagePointFeature.OID, True)
            HashtableAddValue(htParams, "LOID", pNewDrainageWatershedFeature.OID, True)

            ' HUCJunction and HUCEdge come from the global workspace and must be configured. A
            ' missing entry throws into the outer Catch even though the point and the local
            ' watershed are already stored.
            pApLayer = ApConfigBasic.HashtableGetValue(htParams, "HUCJunction", Nothing, True)
            pHucPointFC = apProgMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pApLayer.Name))
            pApLayer = ApConfigBasic.HashtableGetValue(htParams, "HUCEdge", Nothing, True)
            pHucEdgeFC = apProgMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pApLayer.Name))
            vMergedOID = -1
            If Not pHucEdgeFC Is Nothing Then
                sNetworkName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
                ' The geometric network named by NetworkName is optional; without it the local
                ' watershed is the final result.
                pDatasetV = ApConfig.GetpDataset(ipGlobalWorkspace, sNetworkName, esriDatasetType.esriDTAny)
                If Not pDatasetV Is Nothing Then
                    pGeoNetwork = pDatasetV
                    Dim pTopoPoint As ITopologicalOperator = pNewDrainPoint
                    Dim dSearchToleranceNumCells As Double = 0.5
                    Dim dSearchTolerance As Double
                    Try
                        dSearchToleranceNumCells = ApConfigBasic.HashtableGetDouble(htParams, "SearchToleranceNumCells", 0)
                    Catch ex As System.Exception
                        dSearchToleranceNumCells = 0.5
                    End Try
                    ' A missing SearchToleranceNumCells key gives 0, which is raised to one cell;
                    ' a read error gives half a cell. With 0.5 cells and a 30-unit cell, the edge
                    ' search radius is 15.
                    If dSearchToleranceNumCells = 0 Then dSearchToleranceNumCells = 1
                    dSearchTolerance = dSearchToleranceNumCells * lCellSize
                    ' GetClosestFeature looks for a HUC edge within that radius of the outlet. If
                    ' none is found, no upstream merge is attempted.
                    Dim pClosestFeature As IFeature = ApConfig.GetClosestFeature(pNewDrainPoint, pHucEdgeFC, dSearchTolerance, dDistToPoint)
                    If (iDebug And 2) = 2 Then
                        If pClosestFeature IsNot Nothing Then
                            ApConfig.Write2Log("doDelineationWork: Closest edge oid " & pClosestFeature.OID, False, -1, True, "", Nothing)
                        Else
                            ApConfig.Write2Log("doDelineationWork: No closest edge found within search distance ", False, -1, True, "", Nothing)
                        End If
                    End If
                    Dim rc = New dCollection
                    If Not pClosestFeature Is Nothing Then
                        ' RelationshipName names the relationship class that links the network
                        ' features from the upstream trace to the watershed polygons merged below.
                        sNetworkName = CType(htParams("RelationshipName"), String)
                        If sNetworkName <> "" Then   'retrieve related watershed (polygon) features

                            Dim pRelationshipClass As IRelationshipClass
                            Dim lFeatureCount As Long
                            Dim pLocalEnumerator As DictionaryEntry
                            Dim pFeature As IFeature
                            Dim pEnumSet As ESRI.ArcGIS.esriSystem.ISet
                            Dim pRelatedPolyFeat As IFeature
                            Dim iItem As Integer = 1

                            ' If the relationship class is not in the global workspace, this is
                            ' only logged and the local watershed stays the result.
                            pDatasetV = ApConfig.GetpDataset(ipGlobalWorkspace, sNetworkName, esriDatasetType.esriDTAny)
                            pRelationshipClass = pDatasetV
                            If Not pRelationshipClass Is Nothing Then
                                Dim ptPourPoint As IPoint = New Point
                                Dim tmpPoint As IPoint = pNewDrainPoint
                                ptPourPoint.X = tmpPoint.X
                                ptPourPoint.Y = tmpPoint.Y
                                Dim tmpPoint2 As IPoint = New Point

                                'locate ptPourPoint on pClosestFeature to find downstream flow also
                                CType(pClosestFeature.Shape, IPolyline).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, ptPourPoint, True, tmpPoint2, dDistAlongCurve, dDistFromCurve, bRightSide)
                                If (iDebug And 2) = 2 Then
                                    ApConfig.Write2Log("QueryPoint:" & ptPourPoint.X & ", " & ptPourPoint.Y & ": " & tmpPoint2.X & "," & tmpPoint2.Y & ", " & dDistAlongCurve & ", " & dDistFromCurve, True, timerStart, True, "", Nothing)
                                End If
                                'find all up stream segments to ptPourPoint on border plus itself
                                lFeatureCount = ApHydroConfig.TraceUpstream(pGeoNetwork, tmpPoint2, pMap, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, dSearchTolerance, pUpstreamEnumSet, pNetUpstreamJunctionsEnum, True)
                                HashtableAddValue(htParams, "SelectUpstream.Count", lFeatureCount, False)
                                If lFeatureCount > 0 Then
                                    If (iDebug And 1) = 1 Then
                                        ApConfig.Write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lFeatureCount, True, timerStart, True, "", Nothing)
                                    End If
                                    ' The bag starts with the local watershed and takes its
                                    ' spatial reference, so any union includes the local area.
                                    Dim pNewGeometryColl As IGeometryBag
                                    Dim pNewGeometryEnum As IEnumGeometry
                                    pNewGeometryColl = New GeometryBag
                                    pNewGeometryColl.SpatialReference = pNewDrainageWatershedFeature.ShapeCopy.SpatialReference
                                    Dim pGeometryCollection As IGeometryCollection
                                    pGeometryCollection = pNewGeometryColl
                                    pGeometryCollection.AddGeometry(pNewDrainageWatershedFeature.ShapeCopy)
                                    ' For each upstream net feature, the related polygons are
                                    ' added to the bag and their OIDs are appended to sRFields.
                                    ' iItem counts across all features, so OIDs 12 and 15 from
                                    ' different junctions still yield "12,15".
                                    Dim pEnumerator As IDictionaryEnumerator = ApHydroConfig.GetNetFeatures(pGeoNetwork, pUpstreamEnumSet, pHucPointFC, True).GetEnumerator()
                                    Do While (pEnumerator.MoveNext())

                                        pLocalEnumerator = CType(pEnumerator.Current, DictionaryEntry)
                                        pFeature = pLocalEnumerator.Value
                                        pEnumSet = pRelationshipClass.GetObjectsRelatedToObject(pFeature)
                                        pEnumSet.Reset()

                                        If pEnumSet.Count > 0 Then
                                            pRelatedPolyFeat = pEnumSet.Next()
                                            'collect the related watershed polygons
                                            Do Until pRelatedPolyFeat Is Nothing
                                                pNewGeometry = pRelatedPolyFeat.ShapeCopy
                                                pGeometryCollection.AddGeometry(pNewGeometry)
                                                If iItem = 1 Then
                                                    sRFields = pRelatedPolyFeat.OID
                                                Else
                                                    sRFields = sRFields & "," & pRelatedPolyFeat.OID
                                                End If
                                                iItem = iItem + 1
                                                pRelatedPolyFeat = pEnumSet.Next()
                                            Loop
                                        End If
                                    Loop
                                    If (iDebug And 1) = 1 Then
                                        ApConfig.Write2Log("doDelineationWork: merge with upstream hucs before union", True, timerStart, True, "", Nothing)
                                    End If
                                    ' The union runs only when at least one related polygon was
                                    ' added beside the local one. Otherwise pNewGeometry2 stays
                                    ' Nothing and no merged feature is created.
                                    If pGeometryCollection IsNot Nothing AndAlso pGeometryCollection.GeometryCount > 1 Then
                                        ''Geometry Union 
                                        pNewGeometryEnum = pNewGeometryColl
                                        Dim pTopoOper As ITopologicalOperator = New Polygon
                                        pTopoOper.ConstructUnion(pNewGeometryEnum)
                                        pNewGeometry2 = pTopoOper
                                    End If
                                    If (iDebug And 1) = 1 Then
                                        ApConfig.Write2Log("doDelineationWork: merge with upstream hucs after union", True, timerStart, True, "", Nothing)
                                    End If
                                    ' On the local watershed, RELATEDOIDS holds the comma list of
                                    ' merged polygon OIDs. The same list is returned as ROIDS.
                                    If Not pWatershedRelateOid1Field Is Nothing AndAlso pWatershedRelateOid1Field.index >= 0 Then
                                        pNewDrainageWatershedFeature.Value(pWatershedRelateOid1Field.index) = sRFields
                                        pNewDrainageWatershedFeature.Store()
                                    End If
                                    ApConfigBasic.HashtableAddValue(htParams, "ROIDS", sRFields, False)

                                    If (iDebug And 1) = 1 Then
                                        ApConfig.Write2Log("doDelineationWork: before first simplify", True, timerStart, True, "", Nothing)
                                    End If
                                    If Not pNewGeometry2 Is Nothing Then
                                        pNewDrainageWatershedMFeature = fcWatershed.CreateFeature
                                        Dim pPolygon As IPolygon
                                        Try
                                            pPolygon = pNewGeometry2
                                            If (iDebug And 1) = 1 Then
                                                ApConfig.Write2Log("doDelineationWork: before polygon cleanup", True, timerStart, True, "", Nothing)
                                            End If
                                            ' The union goes through polygonCleanUpWithThreshold
                                            ' with the same area threshold used for the
                                            ' delineation. If that call throws, the raw union is
                                            ' stored instead.
                                            pPolygon = polygonCleanUpWithThreshold(pPolygon, dCleanupThreshold)
                                            If (iDebug And 1) = 1 Then
                                                ApConfig.Write2Log("doDelineationWork: after polygon cleanup", True, timerStart, True, "", Nothing)
                                            End If
                                        Catch ex As System.Exception
                                            pPolygon = pNewGeometry2
                                        End Try

                                        If (iDebug And 1) = 1 Then
                                            ApConfig.Write2Log("doDelineationWork: after cleanup", True, timerStart, True, "", Nothing)
                                        End If
                                        pNewDrainageWatershedMFeature.Shape = pPolygon
                                        ' On the merged feature, RELATEDOIDS holds the OID of the
                                        ' local watershed instead, which links the two rows.
                                        If Not pWatershedRelateOid1Field Is Nothing AndAlso pWatershedRelateOid1Field.index > 0 Then
                                            pNewDrainageWatershedMFeature.Value(pWatershedRelateOid1Field.index) = lOId
                                        End If
                                        ' NAME and DESCRIPTION are written here without an index
                                        ' check, so these fields must exist on the watershed class
                                        ' whenever a merge happens.
                                        pNewDrainageWatershedMFeature.Value(pWshdNameField.index) = sPrxTime
                                        pNewDrainageWatershedMFeature.Value(pWshdDescrField.index) = "GW" & HucIndex

                                        ' Only the merged feature keeps the global watershed flag;
                                        ' the local one, stored earlier with 1, is reset to 0.
                                        If Not pGlobalWshdField Is Nothing AndAlso pGlobalWshdField.index >= 0 Then
                                            pNewDrainageWatershedMFeature.Value(pGlobalWshdField.index) = 1
                                            pNewDrainageWatershedFeature.Value(pGlobalWshdField.index) = 0
                                        End If
                                        If Not pEditedField Is Nothing AndAlso pEditedField.index >= 0 Then
                                            pNewDrainageWatershedMFeature.Value(pEditedField.index) = 0
                                        End If
                                        If Trim(sDelineationErrSave) <> "" Then
                                            If Not pWarningMsgField Is Nothing AndAlso pWarningMsgField.index >= 0 Then
                                                If Len(sDelineationErrSave) > pWarningMsgField.FieldWidth Then
                                                    pNewDrainageWatershedMFeature.Value(pWarningMsgField.index) = Left(sDelineationErrSave, CInt(pWarningMsgField.FieldWidth))
                                                Else
                                                    pNewDrainageWatershedMFeature.Value(pWarningMsgField.index) = sDelineationErrSave
                                                End If
                                            End If
                                        End If
                                        If Not pExcludeCodeField Is Nothing AndAlso pExcludeCodeField.index >= 0 Then
                                            pNewDrainageWatershedMFeature.Value(pExcludeCodeField.index) = iWarningReturn
                                        End If

                                        ' The merged watershed gets its own HydroID. Once both
                                        ' rows are stored, both DRAINID values and the point's
                                        ' DRAINID are set to this merged HydroID, so all three
                                        ' rows point at the merged watershed.
                                        lNewDrainageUniqueId = pUniqueIDGen.GetNextID(pWorkspaceV, "HYDROID", 1)

                                        pNewDrainageWatershedMFeature.Value(pWshdHydroIdField.index) = lNewDrainageUniqueId
                                        CType(pNewDrainageWatershedMFeature, IRowSubtypes).InitDefaultValues()
                                        pNewDrainageWatershedMFeature.Store()

                                        CType(pNewDrainageWatershedFeature, IRowSubtypes).InitDefaultValues()

                                        pNewDrainageWatershedFeature.Store()
                                        vMergedOID = pNewDrainageWatershedMFeature.OID
                                        ' If HYDROID or DRAINID is absent, vOfeatureID keeps the
                                        ' local watershed's HydroID read earlier, and the point
                                        ' keeps that link.
                                        If (pWshdHydroIdField.index >= 0 And pWatershedDrainIDField.index >= 0) Then
                                            vOfeatureID = pNewDrainageWatershedMFeature.Value(pWshdHydroIdField.index)
                                            pNewDrainageWatershedMFeature.Value(pWatershedDrainIDField.index) = vOfeatureID
                                            pNewDrainageWatershedFeature.Value(pWatershedDrainIDField.index) = vOfeatureID
                                        End If
                                        apProgMgr.pUtils.SetValue(pNewDrainageWatershedMFeature, "HUCID", HucIndex)
                                        pNewDrainageWatershedMFeature.Store()
                                        pNewDrainageWatershedFeature.Store()
                                        If pApStationField.index >= 0 Then
                                            pDrainagePointFeature.Value(pApStationField.index) = vOfeatureID
                                        End If
                                        pDrainagePointFeature.Store()
                                    End If
                                End If
                            Else
                                ApConfig.Write2Log("Relationship: " & sNetworkName & " is not found in global workspace.", False, -1, True, "", Nothing)
                            End If
                        Else
                            ApConfig.Write2Log("No relationshipClass provided.", False, -1, True, "", Nothing)
                        End If
                    End If
                End If
            Else
                ApConfig.Write2Log("HUCEdge is not found.", True, -1, True, "", Nothing)
            End If
            ' lOId is positive once the local watershed is stored. MFEATURE and MOID then name the
            ' merged watershed when one was created, and the local watershed otherwise. MOID stays
            ' -1 only when no merge happened and lOId is not positive.
            If lOId > 0 Then
                HashtableAddValue(htParams, "OFEATURE", pNewDrainageWatershedFeature, False)
                HashtableAddValue(htParams, "PFEATURE", pDrainagePointFeature, False)
                If vMergedOID < 0 Then
                    vMergedOID = lOId
                    HashtableAddValue(htParams, "MFEATURE", pNewDrainageWatershedFeature, False)
                Else
                    HashtableAddValue(htParams, "MFEATURE", pNewDrainageWatershedMFeature, False)
                End If
            End If

            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("MOID=" & vMergedOID & ", LOID=" & lOId & ", PntOID=" & ApConfigBasic.HashtableGetString(htParams, "PNTOID", ""), False, -1, True, "", Nothing)
            End If

            ' MOID is written with replace on for every completed run, followed by the Success
            ' return code.
            HashtableAddValue(htParams, "MOID", vMergedOID, True)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Success, False)

        Catch ex As Exception
            ' Any exception from the main block becomes a SystemErr RETURNCODE. An earlier
            ' RETURNMSG is kept in front of the new text with no separator, so "Problem A" and an
            ' exception "x" give "Problem ADelineation Error: x".
            If htParams Is Nothing Then
                htParams = New Hashtable
            End If

            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                sMsg = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")

                If sMsg = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.Message, False)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg & "Delineation Error: " & ex.Message, True)
                End If
            End If
            ApConfig.Write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" + ex.ToString, True, -1, True, "", Nothing)
        Finally

            ' Finally runs after normal completion, after the Exit Try paths and after errors
            ' alike. It releases the COM objects the method opened, resets rather than releases
            ' the analysis environment, and then forces a garbage collection.
            If Not pUniqueIDGen Is Nothing Then pUniqueIDGen = Nothing
            If (iDebug And 1) = 1 Then
                ApConfig.Write2Log("ds_doDelineationWork:", True, timerStart, True, "", Nothing)
            End If

            If Not pRasterProps Is Nothing Then
                Call ReleaseComObject(pRasterProps)
                pRasterProps = Nothing
            End If
            If Not pTrgWkspGeodb Is Nothing Then
                Call ReleaseComObject(pTrgWkspGeodb)
                pTrgWkspGeodb = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Call ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pRasterAnEnv Is Nothing Then
                pRasterAnEnv.Reset()
            End If

            If Not pRasterWorkspace2 Is Nothing Then
                Call ReleaseComObject(pRasterWorkspace2)
                pRasterWorkspace2 = Nothing
            End If

            If Not pGeoNetwork Is Nothing Then
                Call ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If
            If Not pNetworkWorkspace Is Nothing Then
                Call ReleaseComObject(pNetworkWorkspace)
                pNetworkWorkspace = Nothing
            End If
            System.GC.Collect()
        End Try
        Return htParams
    End Function
End Class
