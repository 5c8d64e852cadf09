' Computes one longest flow path line per selected catchment polygon by combining vector editing,
' Spatial Analyst raster operations and geoprocessing tools. Each catchment is shrunk inward and
' written as a boundary polyline, then the catchments and those boundaries are rasterized on the
' flow direction grid's cells. A downstream flow length grid is limited to boundary cells, and its
' per-catchment maximum picks the most distant boundary cells, which become points. Cost paths are
' traced from those points through the flow direction grid, then clipped to their catchment,
' tagged with the catchment HydroID and length, and thinned to one line each. Geoprocessor
' settings are saved at the start and restored in Finally on every exit path.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

#Region "Find longest flow path for each catchment (CreateLongestFlowPath)"
    ''' <summary>
    ''' Compute the longest flow path within each catchment in the current study area.
    ''' </summary>
    ''' <param name="apLayers">ApFramework Object containing ap layers information</param>
    ''' <returns>
    ''' 0 Completed (errors are reported in exMessage)
    ''' 20000 User canceled
    ''' 20003 Could not get the selection set of the Catchment layer
    ''' </returns>
    Public Shared Function LongestFlowPathforCatchments(
     ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer,
     ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
     ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As Integer

        Dim pGdbUtil As IGPUtilities2
        Dim pConversionOp As ESRI.ArcGIS.GeoAnalyst.IConversionOp
        Dim pGPUtil As ApFramework.ApUtilsGen
        Dim curextent As String
        Dim snapraster As String
        ' Holds the geoprocessor's AddOutputsToMap value, not a snap setting; Finally writes it
        ' back to AddOutputsToMap.
        Dim prevSnapToRasterOn As Boolean
        Dim prevOverwriteOutput As Boolean
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pTopoOp2 As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim prelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim presFeat As IFeature
        Dim pRasEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pFeatCursor As IFeatureCursor 'Feature cursor based upon selection set
        Dim pSelSet As ISelectionSet 'Selection set taken from HRU to limit analysis
        Dim pQueryFilter As IQueryFilter
        Dim Count As Integer
        Dim pCellsize As Double
        Dim bIsWorkspaceCreated As Boolean
        Dim tmppath As String
        Dim prasProps As IRasterProps
        Dim pProgBar As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim pApWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim CostDistVarVariant As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim fwspace As IWorkspace
        Dim pws As IWorkspace
        Dim pfDistanceOP As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pMPoint As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pGeomCol As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim pFeatBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim pFeatCursor2 As IFeatureCursor = Nothing
        Dim pFeatCursor3 As IFeatureCursor = Nothing
        Dim pSpatialCursor As IFeatureCursor = Nothing
        Dim presFeat1 As IFeature, presFeat2 As IFeature
        Dim HydroIDVal As Object
        Dim pLayer As ApLayer, pLayerLFP As ApLayer
        Dim pCatchmentFeaturelayer As IFeatureLayer
        Dim pCatchmentFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pLFPFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim drainIDFld As ApField, HydroIDFld As ApField, length_FLDFld As ApField
        Dim drainIDFldNo As Integer, HydroIDFldNo As Integer, length_FLDFldNo As Integer
        Dim pLayer_FlowDir As ApLayer
        Dim jcount As Integer
        Dim geomIndex As Long
        Dim catCounter As Long
        Dim lfpCount As Integer
        Dim pet As Long
        ' Start time of the whole run, in ticks. Each "dt=" message reports the time elapsed since
        ' this point, while pet is reset before each step to time that step alone.
        Dim ptime As Long = DateTime.Now.Ticks
        Dim pSpatialRef As ISpatialReference
        Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pIntersectGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pathLength As Double

        ' Counts work units since the last commit point. It drives the Flush every 10 inserted
        ' polylines in the first loop and the edit-session restart every 10 catchments in the last
        ' loop.
        Dim trancount As Long
        Dim pInputRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pNewFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pInputGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pFeatClass As IFeatureClass 'Line feature class that is used as intermediate between polygon shrink and grid
        Dim valarray As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pSourceDataset As IGeoDataset
        Dim pFNBndRaster As IRasterDataset
        Dim pFlLenVar As IGeoDataset
        Dim pZoneStatVar As IGeoDataset
        Dim pSourceGeo As IGeoDataset
        Dim pFeatClassSource As IFeatureClass
        Dim pFeatSourceCursor As IFeatureCursor, pSourceFeat As IFeature

        Try

            pGdbUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            pGPUtil = New ApFramework.ApUtilsGen
            pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            ' The current geoprocessor state is captured before it is changed so Finally can put
            ' it back. Overwrite is turned on so that fixed-name outputs such as TempPolyGrid,
            ' FlowLength, flowlenbnd and sourcegeo replace the ones left by an earlier run.
            prevSnapToRasterOn = pGeoProcessor.AddOutputsToMap
            prevOverwriteOutput = pGeoProcessor.OverwriteOutput
            curextent = pGeoProcessor.GetEnvironmentValue("Extent")
            snapraster = pGeoProcessor.GetEnvironmentValue("SnapRaster")
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True

            ' Layers are looked up by tag. The flow direction raster is used later as the snap
            ' raster, as the FlowLength input and as both rasters of CostPathAsPolyline, so every
            ' grid here lines up with its cells.
            pLayer_FlowDir = apLayers.GetApLayerByTagName("FlowDirGrid")

            pSourceDataset = CType(pLayer_FlowDir.pLayer, IRasterLayer).Raster

            pLayer = apLayers.GetApLayerByTagName("Catchment")
            pCatchmentFeaturelayer = pLayer.pLayer
            pCatchmentFeatureClass = pCatchmentFeaturelayer.FeatureClass
            pLayerLFP = apLayers.GetApLayerByTagName("LongestFlowPathCat")
            pLFPFeatureClass = CType(pLayerLFP.pLayer, IFeatureLayer).FeatureClass

            HydroIDFld = pLayer.Fields.GetApFieldByTagName("HYDROID")
            drainIDFld = pLayerLFP.Fields.GetApFieldByTagName("DRAINID")
            length_FLDFld = pLayerLFP.Fields.GetApFieldByTagName("LENGTHDOWN")

            ' FindField returns -1 for a field it cannot find. Any later Value call that uses such
            ' an index throws, and the outer Catch reports the error.
            HydroIDFldNo = pCatchmentFeatureClass.FindField(HydroIDFld.Name)
            drainIDFldNo = pLFPFeatureClass.FindField(drainIDFld.Name)
            length_FLDFldNo = pLFPFeatureClass.FindField(length_FLDFld.Name)


            pRasEnv = RasterHelper.SetNewDefaultEnvironment(pSourceDataset, exMessage, Nothing)

            ' From here on curextent holds the output workspace path. That folder is the prefix
            ' for every intermediate raster written below.
            curextent = pRasEnv.OutWorkspace.PathName

            'workspace for the temp file required for processing
            fwspace = pGPUtil.Try2OpenOrCreateFileGDB(curextent, "AHTemp.gdb", 0, bIsWorkspaceCreated, Nothing, True)
            pApWorkspace = pRasEnv.OutWorkspace

            Try
                ' The cancel tracker is used as a step progressor when it supports that interface.
                ' If the cast throws, the error is swallowed and pProgBar stays Nothing, so every
                ' progress call below is guarded by a Nothing check.
                If Not trackcancel Is Nothing Then pProgBar = trackcancel
            Catch ex As Exception
            End Try

            Dim checkVal As String
            ' Fills the cursor, Count and pSelSet from the catchment layer's selection; a
            ' non-empty return string means failure. pSelSet is kept because the final loop walks
            ' the same catchments a second time.
            checkVal = GDBHelper.GetLayerSelection(pCatchmentFeaturelayer, pFeatCursor, Count, exMessage, pSelSet, False) 'Add the count so it doesn't have to be calculated again later
            If checkVal <> "" Then
                exMessage = "Could not get the selection set for " & pLayer.Name & "." : Return 20003
            End If

            prasProps = pSourceDataset

            ' The mean X cell size of the flow direction raster sets the inward buffer distance
            ' used in the first loop, unless the GetCellSize call below replaces it.
            pCellsize = prasProps.MeanCellSize.X

            catCounter = 0
            tmppath = pLayer_FlowDir.FullDataPath

            'things need to be closed
            pws = pGPUtil.OpenRasterWorkspace(tmppath)

            Dim LineFCName As String = "TempLine"

            'Create Feature class with same spatial reference as the longest flow path feature class
            pSpatialRef = CType(pLFPFeatureClass, IGeoDataset).SpatialReference
            ' TempLine takes the spatial reference of the longest-flow-path feature class, so the
            ' boundary lines share a coordinate system with the final output lines.
            pFeatClass = GDBHelper.CreateFeatureClassGP(fwspace.PathName, LineFCName, esriGeometryType.esriGeometryPolyline, exMessage, "", "DISABLED", "DISABLED", pSpatialRef, False)
            If Not pSpatialRef Is Nothing Then Marshal.ReleaseComObject(pSpatialRef) : pSpatialRef = Nothing

            pRasEnv.GetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, pCellsize)
            If Count > 0 And Not pProgBar Is Nothing Then
                With pProgBar
                    .MinRange = 0
                    .MaxRange = Count
                    .StepValue = 1
                    .Message = "Converting polygons to polylines ..."
                    .Position = 0
                    ' The progressor is stepped about once per 1% of features. For Count = 250,
                    ' CInt(2.5) rounds to 2, so it steps on every 2nd polygon. For Count = 50,
                    ' CInt(0.5) gives 0, which is clamped to 1 so the Mod below never divides by
                    ' zero.
                    jcount = CInt(Count / 100)
                    If jcount < 1 Then jcount = 1
                    .Show()

                End With
            End If

            pNewFeat = pFeatCursor.NextFeature
            ' Buffered insert cursor: features collect in memory and reach TempLine only on Flush,
            ' which happens every 10 inserts and once after the loop.
            pFeatCursor2 = pFeatClass.Insert(True)
            pFeatBuffer = pFeatClass.CreateFeatureBuffer

            ' The insert cursor on TempLine runs inside this edit session until CleanupEditSession
            ' after the loop.
            pGdbUtil.SetupEditSession(pFeatClass)

            trancount = 0

            If Not messages Is Nothing Then messages.AddMessage("Shrinking polygons and converting new boundaries to polylines for " & Count & " polygon(s). dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))

            pet = DateTime.Now.Ticks
            Dim iCount As Integer = 0

            Do Until pNewFeat Is Nothing

                ' A cancel returns 20000 straight away. Finally still restores the geoprocessor
                ' settings and releases the open cursors.
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue = True Then Return 20000
                iCount = iCount + 1
                pPoly = pNewFeat.ShapeCopy
                pTopoOp2 = pPoly
                Dim pPolyOutBuffer As IGeometry
                Try
                    ' A negative buffer of one fifth of a cell shrinks the catchment inward. For a
                    ' 30-unit cell the outline moves 6 units in, off the edge it shares with its
                    ' neighbours and into this catchment's own cells. If Buffer throws, the error
                    ' is logged and the unshrunk polygon is used instead.
                    pPolyOutBuffer = pTopoOp2.Buffer(-pCellsize / 5)
                Catch ex As Exception
                    If Not messages Is Nothing Then messages.AddMessage("OID= " & pNewFeat.OID & " Count: " & iCount & ex.ToString)
                    pPolyOutBuffer = pPoly
                End Try

                'Shrink Inward and Convert Polygons to polylines(catchment boundary)

                If Not pPolyOutBuffer Is Nothing AndAlso (Not pPolyOutBuffer.IsEmpty) Then
                    pFeatBuffer.Shape = GDBHelper.PolygonToPolyline(pPolyOutBuffer, exMessage)
                Else
                    ' An empty or missing buffer result, for example from a sliver narrower than
                    ' two fifths of a cell, falls back to the original outline, so every catchment
                    ' still yields one boundary polyline.
                    pFeatBuffer.Shape = GDBHelper.PolygonToPolyline(pPoly, exMessage)
                End If
                pFeatCursor2.InsertFeature(pFeatBuffer)

                trancount = trancount + 1
                If Not pProgBar Is Nothing Then
                    If iCount Mod jcount = 0 Then pProgBar.Step()
                End If

                ' Every 10 inserts the buffered features are flushed and the garbage collector is
                ' forced. This frees the released COM wrappers so memory stays bounded on large
                ' selections.
                If trancount = 10 Then
                    trancount = 0

                    If Not messages Is Nothing Then
                        messages.AddMessage("Processed " & iCount & " polygons out of " & Count & " (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")
                        pet = DateTime.Now.Ticks
                    End If
                    pFeatCursor2.Flush()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
                ' The per-polygon geometry objects are released on each pass because new ShapeCopy
                ' instances are made for every feature.
                If Not pPolyOutBuffer Is Nothing Then Marshal.ReleaseComObject(pPolyOutBuffer) : pPolyOutBuffer = Nothing

                If Not pTopoOp Is Nothing Then Marshal.ReleaseComObject(pTopoOp) : pTopoOp = Nothing
                If Not pTopoOp2 Is Nothing Then Marshal.ReleaseComObject(pTopoOp2) : pTopoOp2 = Nothing
                If Not pPoly Is Nothing Then Marshal.ReleaseComObject(pPoly) : pPoly = Nothing
                pNewFeat = pFeatCursor.NextFeature
            Loop
            If Not pFeatCursor2 Is Nothing Then pFeatCursor2.Flush()

            ' Ends the edit session opened before the loop. Passing False here differs from the
            ' Catch path, which passes True.
            pGdbUtil.CleanupEditSession(False)

            If Not pFeatBuffer Is Nothing Then Marshal.ReleaseComObject(pFeatBuffer) : pFeatBuffer = Nothing
            If Not pFeatCursor2 Is Nothing Then Marshal.ReleaseComObject(pFeatCursor2) : pFeatCursor2 = Nothing
            If Not pFeatCursor Is Nothing Then Marshal.ReleaseComObject(pFeatCursor) : pFeatCursor = Nothing
            If Not pProgBar Is Nothing Then pProgBar.Hide()

            If Not messages Is Nothing Then messages.AddMessage("Converting polygons to polylines completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Not messages Is Nothing Then messages.AddMessage("Converting catchment polygon to grid. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks
            pConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOpClass
            ' Snapping to the flow direction raster keeps TempPolyGrid cell-aligned with it, so
            ' the zone cells match the FlowLength cells one to one.
            pGeoProcessor.SetEnvironmentValue("SnapRaster", pLayer_FlowDir.FullDataPathFC)
            pCellsize = RasterHelper.GetMeanCellSize(pSourceDataset, exMessage)
            CostDistVarVariant = New ESRI.ArcGIS.esriSystem.VarArray
            ' PolygonToRaster arguments: the catchment layer, the OID field as the cell value, the
            ' output path, two empty optional arguments, and the cell size. Each catchment becomes
            ' a zone identified by its ObjectID.
            CostDistVarVariant.Add(pCatchmentFeaturelayer)
            CostDistVarVariant.Add(pCatchmentFeatureClass.OIDFieldName)
            CostDistVarVariant.Add(curextent & "\TempPolyGrid")
            CostDistVarVariant.Add("")
            CostDistVarVariant.Add("")
            CostDistVarVariant.Add(pCellsize)
            pGeoProcessor.Execute("PolygonToRaster_conversion", CostDistVarVariant, trackcancel)
            pInputRasterDataset = pGdbUtil.OpenRasterDatasetFromString(curextent & "\TempPolyGrid")
            If Not messages Is Nothing Then messages.AddMessage("Converting catchment polygon to grid completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            If Not messages Is Nothing Then messages.AddMessage("Converting catchment boundary polygon to grid. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks
            ' Any BoundaryGrid left from a previous run is deleted first so ToRasterDataset can
            ' create that name again.
            Dim pBndDataset As IDataset = pGdbUtil.OpenDatasetFromLocation(curextent & "\BoundaryGrid")
            If Not pBndDataset Is Nothing Then
                If pBndDataset.CanDelete Then pBndDataset.Delete()
            End If
            ' Rasterizes the shrunken boundary polylines. Cells crossed by a boundary get a value,
            ' and all other cells are NoData.
            pFNBndRaster = pConversionOp.ToRasterDataset(pFeatClass, "GRID", pApWorkspace, "BoundaryGrid")
            If Not messages Is Nothing Then messages.AddMessage("Converting catchment boundary polygon to grid completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            Dim pCatchVar As IGeoDataset, pCatchBoundGrid As IGeoDataset
            pCatchBoundGrid = pFNBndRaster
            pCatchVar = pCatchBoundGrid

            ' When the boundary grid has valid statistics, IsNull followed by BooleanNot gives 1
            ' on boundary cells and 0 everywhere else, which becomes the condition for Con below.
            If CType(pCatchBoundGrid, IRasterBandCollection).Item(0).Statistics.IsValid Then
                If Not messages Is Nothing Then messages.AddMessage("Computing IsNull and BooleanNot on boundary grid. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
                pet = DateTime.Now.Ticks
                Dim plOp As ILogicalOp
                plOp = New RasterMathOpsClass
                pCatchVar = plOp.IsNull(pCatchVar)
                pCatchVar = plOp.BooleanNot(pCatchVar)
                If Not messages Is Nothing Then messages.AddMessage("Computing IsNull and BooleanNot on boundary grid completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")
            Else
                ' Without valid boundary statistics, the catchment zone grid itself becomes the
                ' Con condition. Cells whose ObjectID value is nonzero then keep their flow
                ' length, so the maximum is taken over the whole catchment rather than its
                ' boundary.
                pCatchVar = pInputRasterDataset
            End If

            pInputGeoDataset = pInputRasterDataset

            ' The analysis extent is set to the catchment grid's envelope and made the default, so
            ' the Spatial Analyst operators created below work over the catchments only.
            pRasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pInputGeoDataset.Extent.Envelope)
            pRasEnv.SetAsNewDefaultEnvironment()

            Dim pHydOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
            Dim pCondOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
            Dim pLogOp As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp

            pHydOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass
            pCondOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOpClass
            pLogOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass
            pfDistanceOP = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass
            Dim pZonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp
            pZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOpClass


            If Not messages Is Nothing Then messages.AddMessage("Computing Flow Length grid. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks

            Dim pMask As String
            pMask = pGeoProcessor.GetEnvironmentValue("Mask")
            ' The mask limits FlowLength output to cells covered by catchments. The earlier mask
            ' and the snap raster are restored right after the tool runs.
            pGeoProcessor.SetEnvironmentValue("Mask", curextent & "\TempPolyGrid")
            CostDistVarVariant = New ESRI.ArcGIS.esriSystem.VarArray
            CostDistVarVariant.Add(pLayer_FlowDir.FullDataPathFC)
            CostDistVarVariant.Add(curextent & "\FlowLength")
            ' DOWNSTREAM measures, for each cell, the distance along the flow direction path down
            ' to where flow leaves the grid or stops. An upstream divide cell therefore has a
            ' larger value than a cell near the outlet.
            CostDistVarVariant.Add("DOWNSTREAM")
            CostDistVarVariant.Add("")
            pGeoProcessor.Execute("FlowLength_sa", CostDistVarVariant, trackcancel)
            pGeoProcessor.SetEnvironmentValue("Mask", pMask)
            pGeoProcessor.SetEnvironmentValue("SnapRaster", snapraster)

            pFlLenVar = pGdbUtil.OpenRasterDatasetFromString(curextent & "\FlowLength")

            If Not messages Is Nothing Then messages.AddMessage("Computing Flow Length grid completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            If Not messages Is Nothing Then messages.AddMessage("Masking Flowlength grid along the boundary. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks

            valarray = New ESRI.ArcGIS.esriSystem.VarArray
            valarray.Add(pCatchVar)
            valarray.Add(pFlLenVar)
            valarray.Add(curextent & "\flowlenbnd")
            ' Con(condition, FlowLength) writes flowlenbnd. It keeps the flow length where the
            ' condition is true (boundary cells) and leaves NoData elsewhere.
            pGeoProcessor.Execute("Con_sa", valarray, Nothing)

            Dim pFlLenVarMsked As IGeoDataset

            pFlLenVarMsked = pGdbUtil.OpenRasterDatasetFromString(curextent & "\flowlenbnd").CreateDefaultRaster

            If Not messages Is Nothing Then messages.AddMessage("Masking Flowlength grid along the boundary completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            If Not messages Is Nothing Then messages.AddMessage("Computing maximum flow length grid. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks

            ' Zone maximum of the boundary flow lengths, ignoring NoData. Every cell of a
            ' catchment receives that catchment's maximum. If its boundary cells hold 980, 1200
            ' and 1450, the whole zone becomes 1450.
            pZoneStatVar = pZonalOp.ZonalStatistics(pInputGeoDataset, pFlLenVarMsked, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)


            If Not messages Is Nothing Then messages.AddMessage("Computing maximum flow length grid completed.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            If Not messages Is Nothing Then messages.AddMessage("Computing cells with maximum flow length values. dt=" & ApConfigBasic.GetDSMsg(ptime, -1, 10000000, "0", "s"))
            pet = DateTime.Now.Ticks
            Dim pNotEqualDS As IGeoDataset
            ' NotEqual gives 0 where a cell's own flow length equals its zone maximum. SetNull
            ' then keeps the zone maximum only at those cells. With a maximum of 1450, a cell
            ' holding 1450 survives and a cell holding 1200 becomes NoData. Ties leave several
            ' source cells in one catchment.
            pNotEqualDS = pLogOp.NotEqual(pFlLenVar, pZoneStatVar)
            valarray = New ESRI.ArcGIS.esriSystem.VarArray
            valarray.Add(pNotEqualDS)
            valarray.Add(pZoneStatVar)
            valarray.Add(curextent & "\sourcegeo")

            pGeoProcessor.Execute("SetNull_sa", valarray, Nothing)
            pSourceGeo = pGdbUtil.OpenRasterDatasetFromString(curextent & "\sourcegeo").CreateDefaultRaster
            If Not messages Is Nothing Then messages.AddMessage("Computing cells with maximum flow length values.  (Elapsed Time: " & ApConfigBasic.GetDSMsg(pet, -1, 10000000, "0", "s") & ")")

            ' GetTempFileName creates a file with a unique name. Only the name without extension
            ' is kept, and the files are deleted, so the names can serve for a grid and a feature
            ' class.
            Dim OutputGridTempFile As String = System.IO.Path.GetTempFileName()
            Dim OutputGridIntermediateTempFile As String = System.IO.Path.GetTempFileName()
            Dim OutputGridName As String = System.IO.Path.GetFileNameWithoutExtension(OutputGridTempFile)
            Dim OutputGridNameIntermediate As String = System.IO.Path.GetFileNameWithoutExtension(OutputGridIntermediateTempFile)
            System.IO.File.Delete(OutputGridTempFile)
            System.IO.File.Delete(OutputGridIntermediateTempFile)
            ' The in-memory source raster is saved as a permanent grid under the output workspace
            ' so RasterToPoint can read it by path.
            RasterHelper.MakePermanentGrid(pSourceGeo, curextent, OutputGridNameIntermediate, True, exMessage)

            ' s receives the exception text if RasterToPoint fails. pFeatClassSource then stays
            ' Nothing and the whole path-building block is skipped, so the function returns 0
            ' without new lines.
            s = ""
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True

            Try
                CostDistVarVariant = New ESRI.ArcGIS.esriSystem.VarArray
                CostDistVarVariant.Add(curextent & "\" & OutputGridNameIntermediate)
                CostDistVarVariant.Add(fwspace.PathName & "\" & OutputGridName)
                ' Each remaining source cell becomes one point feature in the temporary
                ' geodatabase.
                pGeoProcessor.Execute("RasterToPoint_conversion", CostDistVarVariant, Nothing)
                pFeatClassSource = pGdbUtil.OpenFeatureClassFromString(fwspace.PathName & "\" & OutputGridName)

            Catch ex As Exception
                s = ex.ToString
                pFeatClassSource = Nothing

            End Try

            If Not pFeatClassSource Is Nothing Then
                pFeatSourceCursor = pFeatClassSource.Search(Nothing, False)
                pSourceFeat = pFeatSourceCursor.NextFeature
                ' Points are gathered into a multipoint and sent to CostPathAsPolyline in batches
                ' of 250.
                pMPoint = New Multipoint
                Do Until pSourceFeat Is Nothing
                    'Populate Multipoint by adding point geometries
                    pMPoint.AddPoint(pSourceFeat.ShapeCopy)
                    pSourceFeat = pFeatSourceCursor.NextFeature

                    ' For example, 600 source points make two full batches of 250 here, and the
                    ' remaining 100 are handled after the loop.
                    If pMPoint.PointCount = 250 Then
                        ' The flow direction raster serves as both the cost distance and the
                        ' backlink input, so each path follows flow directions downstream from its
                        ' source point. Every returned polyline is stored as a new feature with no
                        ' DRAINID set yet.
                        pGeomCol = pfDistanceOP.CostPathAsPolyline(pMPoint, pSourceDataset, pSourceDataset)
                        pMPoint.RemovePoints(0, pMPoint.PointCount)
                        pMPoint = New Multipoint

                        pGdbUtil.SetupEditSession(pLFPFeatureClass)

                        For geomIndex = 0 To pGeomCol.GeometryCount - 1
                            presFeat = pLFPFeatureClass.CreateFeature
                            presFeat.Shape = pGeomCol.Geometry(geomIndex)
                            presFeat.Store()

                        Next geomIndex
                        If Not presFeat Is Nothing Then Marshal.ReleaseComObject(presFeat) : presFeat = Nothing
                        If Not pGeomCol Is Nothing Then Marshal.ReleaseComObject(pGeomCol) : pGeomCol = Nothing

                        pGdbUtil.CleanupEditSession(False)

                    End If
                Loop
                If Not pFeatSourceCursor Is Nothing Then Marshal.ReleaseComObject(pFeatSourceCursor) : pFeatSourceCursor = Nothing

                ' The last partial batch is flushed the same way. This step is skipped when the
                ' point count was an exact multiple of 250 or zero.
                If pMPoint.PointCount > 0 Then
                    pGeomCol = pfDistanceOP.CostPathAsPolyline(pMPoint, pSourceDataset, pSourceDataset)
                    pGdbUtil.SetupEditSession(pLFPFeatureClass)

                    For geomIndex = 0 To pGeomCol.GeometryCount - 1
                        presFeat = pLFPFeatureClass.CreateFeature
                        presFeat.Shape = pGeomCol.Geometry(geomIndex)
                        presFeat.Store()
                    Next geomIndex
                    If Not presFeat Is Nothing Then Marshal.ReleaseComObject(presFeat) : presFeat = Nothing
                    If Not pGeomCol Is Nothing Then Marshal.ReleaseComObject(pGeomCol) : pGeomCol = Nothing

                    pGdbUtil.CleanupEditSession(False)
                End If

                catCounter = 0
                ' Reopens a cursor over the same selected catchments, since the first cursor was
                ' released after the polyline pass.
                pSelSet.Search(Nothing, False, pFeatCursor)
                pNewFeat = pFeatCursor.NextFeature
                pGdbUtil.SetupEditSession(pLFPFeatureClass)
                Do Until pNewFeat Is Nothing
                    catCounter = catCounter + 1
                    If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue = True Then pGdbUtil.CleanupEditSession(False) : Return 20000
                    HydroIDVal = pNewFeat.Value(HydroIDFldNo)
                    If Not IsDBNull(HydroIDVal) Then

                        ' Lines already tagged with this catchment's HydroID are deleted before
                        ' new ones are tagged, so a rerun does not keep older results. Val turns
                        ' the ID into a number for the numeric where clause.
                        pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                        pQueryFilter.WhereClause = drainIDFld.Name & " = " & Val(HydroIDVal) & ""

                        pFeatCursor3 = pLFPFeatureClass.Search(pQueryFilter, False)
                        presFeat2 = pFeatCursor3.NextFeature
                        Do Until presFeat2 Is Nothing

                            presFeat2.Delete()
                            presFeat2 = pFeatCursor3.NextFeature

                        Loop
                    End If

                    If Not pFeatCursor3 Is Nothing Then Marshal.ReleaseComObject(pFeatCursor3) : pFeatCursor3 = Nothing
                    If Not pSpatialCursor Is Nothing Then Marshal.ReleaseComObject(pSpatialCursor) : pSpatialCursor = Nothing


                    If Not pQueryFilter Is Nothing Then Marshal.ReleaseComObject(pQueryFilter) : pQueryFilter = Nothing

                    'Clip the cost paths crossing the catchment and keep those that start inside it
                    pSpatialCursor = ApConfig.SpatialQuery(pLFPFeatureClass, pNewFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, lfpCount)
                    ' Candidates are all lines intersecting the catchment. Only those whose start
                    ' point lies inside it are kept and tagged, so a path that starts in a
                    ' neighbouring catchment and only passes through is left unchanged.
                    If Not pSpatialCursor Is Nothing Then
                        presFeat1 = pSpatialCursor.NextFeature
                        Do Until presFeat1 Is Nothing
                            ' pathLength is taken before clipping. LENGTHDOWN therefore records
                            ' the full cost path length, not the length of the clipped piece.
                            pCurve = presFeat1.ShapeCopy
                            pathLength = pCurve.Length
                            pFromPoint = New ESRI.ArcGIS.Geometry.PointClass
                            pCurve.QueryFromPoint(pFromPoint)
                            If Not prelOp Is Nothing Then Marshal.ReleaseComObject(prelOp) : prelOp = Nothing
                            prelOp = pNewFeat.ShapeCopy
                            If prelOp.Contains(pFromPoint) Then
                                If Not pTopoOp Is Nothing Then Marshal.ReleaseComObject(pTopoOp) : pTopoOp = Nothing
                                pTopoOp = pNewFeat.ShapeCopy
                                ' Clips the path to the catchment as a one-dimensional geometry,
                                ' cutting away the part that continues downstream past the
                                ' catchment.
                                pIntersectGeom = pTopoOp.Intersect(presFeat1.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                                If Not pIntersectGeom Is Nothing Then
                                    presFeat1.Shape = pIntersectGeom
                                    presFeat1.Value(drainIDFldNo) = pNewFeat.Value(HydroIDFldNo)
                                    ' Writes the catchment HydroID into DRAINID and the unclipped
                                    ' length into LENGTHDOWN.
                                    presFeat1.Value(length_FLDFldNo) = pathLength
                                    presFeat1.Store()
                                    pCurve = presFeat1.Shape
                                    prelOp = pCurve.FromPoint
                                    ' The intersection result may come back in either direction.
                                    ' When its first point is not the original source point, the
                                    ' line is reversed and stored again so it runs from the source
                                    ' downstream.
                                    If Not prelOp.Equals(pFromPoint) Then pCurve.ReverseOrientation() : presFeat1.Shape = pCurve : presFeat1.Store()
                                    If Not pIntersectGeom Is Nothing Then Marshal.ReleaseComObject(pIntersectGeom) : pIntersectGeom = Nothing
                                End If
                            End If
                            presFeat1 = pSpatialCursor.NextFeature
                        Loop
                    End If
                    If Not pSpatialCursor Is Nothing Then Marshal.ReleaseComObject(pSpatialCursor) : pSpatialCursor = Nothing

                    'Keep only one longest flow path per catchment
                    If Not IsDBNull(HydroIDVal) Then
                        ' Several tagged lines may remain for one catchment, for example from tied
                        ' maximum cells. The first feature this cursor returns is kept and the
                        ' rest are deleted, without comparing their lengths.
                        pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                        pQueryFilter.WhereClause = drainIDFld.Name & " = " & Val(HydroIDVal) & ""
                        pFeatCursor3 = pLFPFeatureClass.Search(pQueryFilter, False)
                        presFeat2 = pFeatCursor3.NextFeature
                        i = 0
                        Do Until presFeat2 Is Nothing
                            If i > 0 Then presFeat2.Delete()
                            i = i + 1
                            presFeat2 = pFeatCursor3.NextFeature
                        Loop
                        If Not pFeatCursor3 Is Nothing Then Marshal.ReleaseComObject(pFeatCursor3) : pFeatCursor3 = Nothing
                    End If
                    If Not pQueryFilter Is Nothing Then Marshal.ReleaseComObject(pQueryFilter) : pQueryFilter = Nothing

                    If Not pProgBar Is Nothing Then
                        pProgBar.Step()
                        pProgBar.Message = "Computing longest flow path for catchments " & catCounter & ".. Hit Esc to Cancel"
                    End If

                    trancount = trancount + 1
                    ' Every 10 catchments the edit session is closed and reopened, committing the
                    ' edits made so far in chunks.
                    If trancount = 10 Then
                        pGdbUtil.CleanupEditSession(False)
                        pGdbUtil.SetupEditSession(pLFPFeatureClass)
                        trancount = 0
                    End If

                    pNewFeat = pFeatCursor.NextFeature
                Loop

                pGdbUtil.CleanupEditSession(False)

                CostDistVarVariant = New ESRI.ArcGIS.esriSystem.VarArray
                CostDistVarVariant.Add(pLayerLFP.FullDataPathFC)
                CostDistVarVariant.Add("")
                ' Runs the AssignHydroID tool on the longest-flow-path feature class with an empty
                ' second argument.
                pGeoProcessor.Execute("AssignHydroID_archydro", CostDistVarVariant, trackcancel)
            End If

            ' The return value is never assigned on this path, so the function returns the Integer
            ' default of 0.
            Exit Function

        Catch ex As Exception
            ' On any exception the open edit session is cleaned up with True, and the error text
            ' is returned in exMessage. The function result stays 0, as the summary describes.
            If Not pGdbUtil Is Nothing Then pGdbUtil.CleanupEditSession(True)
            exMessage = ex.ToString

        Finally
            ' Runs on every exit, including the 20000 and 20003 returns. It restores
            ' AddOutputsToMap, OverwriteOutput and SnapRaster to the values read at the start.
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = prevSnapToRasterOn
                pGeoProcessor.OverwriteOutput = prevOverwriteOutput
                pGeoProcessor.SetEnvironmentValue("SnapRaster", snapraster)
            End If
            If Not pFeatCursor Is Nothing Then Marshal.ReleaseComObject(pFeatCursor) : pFeatCursor = Nothing
            If Not pFeatCursor2 Is Nothing Then Marshal.ReleaseComObject(pFeatCursor2) : pFeatCursor2 = Nothing
            If Not pFeatBuffer Is Nothing Then Marshal.ReleaseComObject(pFeatBuffer) : pFeatBuffer = Nothing
            If Not pFeatCursor3 Is Nothing Then Marshal.ReleaseComObject(pFeatCursor3) : pFeatCursor3 = Nothing
            If Not pFeatSourceCursor Is Nothing Then Marshal.ReleaseComObject(pFeatSourceCursor) : pFeatSourceCursor = Nothing
            If Not pConversionOp Is Nothing Then Marshal.ReleaseComObject(pConversionOp) : pConversionOp = Nothing

            ' Resets the raster analysis environment that was made the default before the Spatial
            ' Analyst steps.
            If Not pRasEnv Is Nothing Then pRasEnv.Reset()


            If Not pProgBar Is Nothing Then pProgBar.Hide()

            If Not pFeatClassSource Is Nothing Then Marshal.ReleaseComObject(pFeatClassSource) : pFeatClassSource = Nothing

            If Not pFlLenVar Is Nothing Then Marshal.ReleaseComObject(pFlLenVar) : pFlLenVar = Nothing
            If Not pZoneStatVar Is Nothing Then Marshal.ReleaseComObject(pZoneStatVar) : pZoneStatVar = Nothing
            If Not pSourceGeo Is Nothing Then Marshal.ReleaseComObject(pSourceGeo) : pSourceGeo = Nothing

            If Not pFNBndRaster Is Nothing Then Marshal.ReleaseComObject(pFNBndRaster) : pFNBndRaster = Nothing
            If Not pProgBar Is Nothing Then pProgBar.Hide()
        End Try

    End Function
#End Region

End Class
