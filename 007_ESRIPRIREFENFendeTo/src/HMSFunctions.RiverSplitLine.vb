' Splits the river segment and subbasin that contain a user point into new pieces and writes them
' back with new IDs, in one shared function of HMSFunctions. Control runs from settings in
' htParams, through a flow-accumulation check and a downstream cost-path trace on the clipped
' flow-direction grid, to new river records built in a temporary line class. Those lines are
' rasterized by DRAINID, turned into a watershed grid, polygonized and dissolved, and the result
' replaces the original subbasin and river. The UniqueIDMgr extension's events are switched off
' during the work and restored afterwards, and htParams carries the outcome message back.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB   'for file gdb workspace factory
Imports ESRI.ArcGIS.DataSourcesRaster   'for raster workspace factory
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.FendeTo.HMSConfig

Partial Public Class HMSFunctions
    Inherits ApFunctions
#Region "River Functions"
#Region "     Split Line Tool"
    ''' <summary>
    ''' Returns CInt of the success flag, so -1 when every step completes and 0 when a check fails,
    ''' the user cancels or an exception is caught. htParams must supply the progress manager, the
    ''' layer list, the map, the watershed feature, the user point under "USERPNT" and the "ISBATCH"
    ''' flag. On every exit the final message replaces the entry under HMSConfig.C_MSG. The map
    ''' needs layers tagged Subbasin, River or Line2Profile, ProjectPoint, FlowDirGrid, StreamLink
    ''' and FlowAccGrid.
    ''' </summary>
    Public Shared Function doRiverSplitLine(ByVal htParams As System.Collections.Hashtable) As Integer
        Dim bEditorMode As Boolean
        Dim iHydroIDFld As Integer
        Dim bTManualMode As Boolean
        Dim pAV As IActiveView
        Dim pMap As IMap
        Dim pUtils As ApUtilsGen
        Dim pDataset As IDataset
        Dim rasEnv As IRasterAnalysisEnvironment
        Dim pExtractOp As IExtractionOp
        Dim pShapeFtClass As IFeatureClass
        Dim pRiverSelCursor As IFeatureCursor
        Dim pWshDissolveFtCusor As IFeatureCursor
        Dim pStreamFCursor As IFeatureCursor
        Dim pSubbasinCursor As IFeatureCursor
        Dim pFCDescriptor As IFeatureClassDescriptor
        Dim tmpRast As IRaster
        Dim pFts As IFeature
        Dim pFtsWsh As IFeature
        Dim pFtsSub As IFeature
        Dim pFtsRiver As IFeature
        Dim pWshDissolveFtFtr As IFeature
        Dim pCostPaths As IGeometryCollection
        Dim pCostPath As IPolyline
        Dim pTmpPoly As IPolyline
        Dim splitRiver1 As IPolyline
        Dim splitRiver2 As IPolyline
        Dim riverOutFlowPath As IPolyline
        Dim pPolyline As IPolyline
        Dim pSplitPNew As IPoint
        Dim pDistOp As IDistanceOp
        Dim pRivFlowAccLayer As IRasterLayer
        Dim pUniqueIDMgr As UniqueIDMgr
        Dim pUniqueIDSvr As ApUIDGen
        Dim uniqueUID As UID
        Dim sMsg As String
        Dim iRivGridID As Integer
        Dim pRasterPathName As String
        Dim bMdbExist As Boolean
        Dim disPtCode As String
        Dim iDisPtCodeDomainFld As Integer
        Dim bAddOutput2Mxd As Boolean
        Dim bOverwriteOutput As Boolean
        Dim pField As ApField
        Dim apFld1 As ApField
        Dim apFld2 As ApField
        Dim apFld3 As ApField
        Dim apFld4 As ApField
        Dim apFld5 As ApField
        Dim apFld6 As ApField
        Dim pApLayerField As ApField
        Dim apFlds As ApFields
        Dim pItem As ApLayer
        Dim pPtLayer As ApLayer
        Dim pRiverLayer As ApLayer
        Dim apLayerClass As ApLayer
        Dim mapLayers As ApLayers
        Dim pApLayers As ApLayers
        Dim SurPoints As System.Collections.ArrayList
        Dim bSplit As Boolean
        Dim bTmp As Boolean
        Dim bOK As Boolean
        Dim bFound As Boolean
        Dim bFtsSel As Boolean
        Dim cellnumbyPnt1 As Double
        Dim meancellsize As Double
        Dim cv As Double
        Dim pGp As GeoProcessor
        Dim pGpTools As IGPUtilities2
        Dim selectedRiversFtsDic As System.Collections.Hashtable
        Dim selectedRiversNumber As Integer
        Dim iMaxLoop As Integer
        Dim tFromNode1 As Integer
        Dim iValueID As Integer
        Dim iDownStremID As Integer
        Dim iToNode0 As Integer
        Dim iRivFtr As Integer
        Dim iGridCodeIDIdx As Integer
        Dim iHMSField As Integer
        Dim iMainID As Integer
        Dim iHydroID As Integer
        Dim hydroID As Integer
        Dim iDrainID As Integer
        Dim drWshID As Integer
        Dim drRiverID As Integer
        Dim newToNodeID As Integer
        Dim iCurrToNode As Integer
        Dim ctr As Integer
        Dim i As Integer
        Dim pSplitRivers As System.Collections.Generic.List(Of IFeature)
        Dim applCurr As IApplication
        Dim pProgWork As ApProgworkMgr
        Dim iMinCellNumPerCatchment As Integer
        Dim iNumOfSamplePixels As Integer = 2
        Dim pVariantArray As IVariantArray
        Dim pClone As IClone
        Dim pRgbColor As IColor
        Dim pClrLine As IColor
        Dim pRasConv As IConversionOp
        Dim pair As System.Collections.DictionaryEntry
        Dim pRectEnvelope As IEnvelope
        Dim pRect As IEnvelope
        Dim pFtsPtClass As IFeatureClass
        Dim pRiverClass As IFeatureClass
        Dim pFtsSubBasinClass As IFeatureClass
        Dim pStreamFts As IFeatureClass
        Dim pWshDissolveFt As IFeatureClass
        Dim pFWS As IFeatureWorkspace
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pExtG As IGeometry
        Dim pLayer As ILayer
        Dim pPoint As IPoint
        Dim pPt1 As IPoint
        Dim pPtsTmp As IPointCollection
        Dim pPoints As IPointCollection
        Dim pPtsSel As IPointCollection
        Dim pPolygon As IPolygon
        Dim pQuyFile As IQueryFilter
        Dim pFlowAccGridRast As IRaster
        Dim pFlowDirRast As IRaster
        Dim pRivGridRast As IRaster
        Dim pRivRasLyr As IRasterLayer
        Dim pSpRefCurr As ISpatialReference
        Dim pRelOp As IRelationalOperator
        Dim pSpaFilter As ISpatialFilter
        Dim pTopologicalOp As ITopologicalOperator
        Dim pWrksp As IWorkspace
        Dim pWksp As IWorkspace
        Dim pFs As String
        Dim tmpstr As String
        Dim sTemp As String
        Dim descPt As String
        Dim namePt As String
        Dim pFlowDirPath As String
        Dim searchNum As System.Collections.Generic.List(Of Integer)
        Dim pBufferFtsColl As System.Collections.ArrayList
        Dim pBufferDIDColl As System.Collections.ArrayList
        Dim cf2 As ICodedValueDomain
        Dim pRivIDs As RivIDs
        Dim pRivID As RivID
        Dim pRivID1 As RivID
        Dim pTmpDataset As IGeoDataset
        Dim pTmpGeoDataset As IGeoDataset
        Dim pRasHydroOp As IHydrologyOp
        Dim pRasterDataset As IRasterDataset
        Dim pRivRaster As IRaster
        Dim pWshGridTmpRast As IRaster
        Dim pWsGrid As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pTmpWS As IWorkspace
        Dim frmProjectPoints1 As frmProjectPoints
        Dim pIRasBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim pRasBandCol As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection

        ' The geoprocessor's AddOutputsToMap and OverwriteOutput settings are saved here because
        ' the polygon conversion below forces them, and the Finally block puts the saved values
        ' back.
        iMaxLoop = 0
        bSplit = True
        bOK = True
        pGp = New GeoProcessor
        bAddOutput2Mxd = pGp.AddOutputsToMap
        bOverwriteOutput = pGp.OverwriteOutput
        pGpTools = New GPUtilities

        Try
            'Setup initial stuffs
            pProgWork = htParams.Item(HMSConfig.C_APPROGMGR)
            pUtils = pProgWork.pUtils
            pUtils.SetMsg("start processing line split")

            pApLayers = htParams.Item(pProgWork.GetResString(ApConfigWork.ApKeyConstants.C_Key_LAYERS))
            applCurr = htParams.Item(HMSConfig.C_APPLICATION)
            pMap = htParams.Item(HMSConfig.C_MAP)
            ' The same map object is also used through its IActiveView interface, so the display
            ' can be refreshed after graphics change.
            pAV = pMap

            sMsg = htParams.Item(HMSConfig.C_MSG)
            namePt = htParams.Item(HMSConfig.C_NAME)
            descPt = htParams.Item(HMSConfig.C_DESC)
            pFtsSub = htParams.Item(HMSConfig.C_WATERSHED)
            ' The selected subbasin's polygon bounds every later step: the river search, the
            ' raster extent, both clips and the zoom.
            pPolygon = pFtsSub.Shape
            mapLayers = htParams.Item(pProgWork.GetResString(ApConfigWork.ApKeyConstants.C_Key_LAYERS))

            ' A True value here means batch use. Problems go to the log or the returned message
            ' instead of dialogs, the name form is skipped, and the new point is typed BatchPoint
            ' with ISINTERACTIVE 0.
            bTManualMode = htParams.Item("ISBATCH")

            pPt1 = htParams.Item("USERPNT")
            cv = htParams.Item("SEARCHDIST")
            pSplitRivers = New System.Collections.Generic.List(Of IFeature)
            pRect = pPolygon.Envelope

            ' River lines come from the layer tagged River, or from Line2Profile when no River
            ' layer exists. If the Subbasin or ProjectPoint layer is missing, the next lines
            ' throw, which lands in the outer Catch and returns failure.
            apLayerClass = mapLayers.GetApLayerByTagName("Subbasin")
            pRiverLayer = mapLayers.GetApLayerByTagName("River")
            If pRiverLayer Is Nothing Then
                pRiverLayer = mapLayers.GetApLayerByTagName("Line2Profile")
            End If
            pPtLayer = mapLayers.GetApLayerByTagName("ProjectPoint")

            pFeatureLayer = apLayerClass.pLayer
            pFtsSubBasinClass = pFeatureLayer.FeatureClass
            pFeatureLayer = pRiverLayer.pLayer
            pRiverClass = pFeatureLayer.FeatureClass
            pFeatureLayer = pPtLayer.pLayer
            pFtsPtClass = pFeatureLayer.FeatureClass

            pGeoDataset = pRiverClass
            pSpRefCurr = pGeoDataset.SpatialReference

            ' Field indexes are refreshed against the live classes, so every later
            ' GetApFieldByTagName(...).index points at the actual column.
            apLayerClass.Fields.UpdateFieldsIndex(pFtsSubBasinClass)    'Subbasin
            pRiverLayer.Fields.UpdateFieldsIndex(pRiverClass)    'river
            pPtLayer.Fields.UpdateFieldsIndex(pFtsPtClass)        'projectpoint

            '**************************************************************************************************
            'Get WshID
            Try
                ' The original subbasin HydroID, or -9999 when the field cannot be read, is kept
                ' only for the K_RIVORG record. iMainID is reused later to hold newly drawn
                ' subbasin IDs.
                pField = apLayerClass.Fields.GetApFieldByTagName("HYDROID")
                iMainID = pFtsSub.Value(pField.index)
            Catch ex As Exception
                iMainID = -9999
            End Try

            '*******************************************************
            'Get all required layers
            pItem = mapLayers.GetApLayerByTagName("FlowDirGrid")
            ' The full path of the flow-direction grid is handed to both polygon clips below,
            ' together with the raster itself.
            pFlowDirPath = pItem.TargetLocation & pItem.TargetDataset
            pRivRasLyr = pItem.pLayer
            pFlowDirRast = pRivRasLyr.Raster

            pItem = mapLayers.GetApLayerByTagName("StreamLink")
            pRivRasLyr = pItem.pLayer
            pRivGridRast = pRivRasLyr.Raster

            ' FlowAccGrid is looked up first by tag, then by layer name. Without it the function
            ' warns and stops with failure before any edits.
            pItem = mapLayers.GetApLayerByTagName("FlowAccGrid")
            If pItem Is Nothing Then
                pItem = mapLayers.GetApLayerByName("FlowAccGrid")
            End If
            If Not pItem Is Nothing Then
                pRivRasLyr = pItem.pLayer
                pRivFlowAccLayer = pRivRasLyr
                pFlowAccGridRast = pRivRasLyr.Raster
            End If

            If pRivFlowAccLayer Is Nothing Then
                ApConfigG.ShowMessage("FlowAccGrid grid is not found.", "Contoso-GeoHMS", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                bOK = False
                Exit Try
            End If

            ' pRivRasLyr was last set to the FlowAccGrid layer, so this value is the number of
            ' cells whose flow reaches the user point.
            cellnumbyPnt1 = HMSConfig.GetRasterValue(pRivRasLyr, pPt1)
            Try
                ' The minimum comes from the RiverSplitTool Threshold setting, and a read error or
                ' a value of 0 falls back to 10. For example, with the default of 10 and an
                ' accumulation of 7 at the point, the message reports 7 cells and the function
                ' stops. An accumulation of 1 is worded as 1 cell.
                iMinCellNumPerCatchment = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "RiverSplitTool", "Threshold", "", "")
            Catch generatedExceptionName As Exception
                iMinCellNumPerCatchment = 10
            End Try
            If iMinCellNumPerCatchment = 0 Then
                iMinCellNumPerCatchment = 10
            End If
            If cellnumbyPnt1 < iMinCellNumPerCatchment Then
                ApConfigG.ShowMessage("A minimum of " & iMinCellNumPerCatchment & " cells is required to flow into the selected point to start the process." & vbCrLf _
                             & "An area of " & cellnumbyPnt1 & IIf(cellnumbyPnt1 < 2, " cell ", " cells ") & "flows into your selected point." & vbCrLf _
                             & "Use the [Flow Path Tracing Tool] to identify the flow path.", "Contoso-GeoHMS", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                bOK = False
                Exit Try
            End If

            '******************************************************************
            'Now select the rivers in the selected watershed
            searchNum = New System.Collections.Generic.List(Of Integer)
            ' The intersect search is only a first pass. The loop below keeps a river only when
            ' the point at half its length lies inside the subbasin polygon, so a line that merely
            ' touches the boundary or lies mostly outside is dropped.
            pSpaFilter = New SpatialFilter
            pSpaFilter.Geometry = pPolygon
            pSpaFilter.GeometryField = pRiverClass.ShapeFieldName
            pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pRiverSelCursor = pRiverClass.Search(pSpaFilter, False)
            pFts = pRiverSelCursor.NextFeature
            If Not pFts Is Nothing Then
                Try
                    pField = pRiverLayer.Fields.GetApFieldByTagName("HYDROID")
                    iHydroIDFld = pField.index
                Catch ex As Exception
                    pField = Nothing
                End Try
            End If

            ' bFound records that at least one river midpoint lies inside, even if its HydroID
            ' could not be read. selectedRiversNumber counts those rivers, while
            ' selectedRiversFtsDic and searchNum hold only the ones with a usable HydroID.
            bFound = False
            pRelOp = pPolygon
            selectedRiversFtsDic = New System.Collections.Hashtable()
            selectedRiversNumber = 0

            'get all the segments whose midpoint lies within the watershed
            Do While Not pFts Is Nothing
                ' Errors on one feature are swallowed so the scan continues. If a second river has
                ' a HydroID already in the dictionary, Hashtable.Add throws, so that feature is
                ' left out of both collections and out of the count.
                Try
                    pPolyline = pFts.Shape
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                    If pRelOp.Contains(pPoint) Then
                        ' At debug levels above 0, kept midpoints are drawn as cp1 graphics and
                        ' rejected ones as blue cp graphics.
                        If ApConfigBasic.ProgDebugLevel > 0 Then
                            pUtils.AddGraphicPoint(pPoint, pMap, 6, Nothing, 0, "cp1", False, 0, False)
                        End If
                        bFound = True
                        Try
                            hydroID = pFts.Value(iHydroIDFld)
                        Catch generatedExceptionName As Exception
                            hydroID = -9999
                            ' -9999 marks an unreadable HydroID. Such a river still sets bFound
                            ' but is not added to the dictionary or to searchNum.
                            ApConfig.Write2Log("Error Getting River HydroID on FeatureOID=" & pFts.OID, False, -1L, True, "")
                        End Try
                        If Not hydroID = -9999 Then
                            selectedRiversFtsDic.Add(hydroID, pFts)
                            searchNum.Add(hydroID)
                        End If
                        selectedRiversNumber += 1
                    Else
                        If ApConfigBasic.ProgDebugLevel > 0 Then
                            pRgbColor = pUtils.GetRGBColor(0, 0, 255)
                            pUtils.AddGraphicPoint(pPoint, pMap, 6, pRgbColor, 0, "cp", False, 0, False)
                        End If
                    End If
                Catch ex As Exception
                End Try
                pFts = pRiverSelCursor.NextFeature
            Loop
            ' The search cursor is released before any edits start. It is set to Nothing so the
            ' Finally block does not release it a second time.
            If Not pRiverSelCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverSelCursor)
                pRiverSelCursor = Nothing
            End If

            pUtils.SetMsg("Loading analysis environments...")
            ' The raster analysis environment is based on the flow-direction grid, and its extent
            ' is limited to the subbasin envelope, so raster operations cover only that rectangle
            ' until the Finally block resets it.
            rasEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirRast, pRasterPathName, Nothing)
            rasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pFlowDirRast)
            If ApConfigBasic.ProgDebugLevel > 0 Then
                rasEnv.GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRectEnvelope)
                pProgWork.pUtils.DrawExtent(pRectEnvelope, pMap, True, "ExtentRect", True)
            End If

            pProgWork.pUtils.Zoom2Geometry(pPolygon, pMap, 0.1, 0, True, 0)
            pDataset = pFtsSubBasinClass
            pFWS = pDataset.Workspace

            ' All of the splitting runs inside this block. When no editor is available, none of it
            ' executes and control goes straight to the success assignment after the block.
            If Not ApConfigWork.Editor Is Nothing Then
                uniqueUID = New UID
                uniqueUID.Value = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
                ' The unique-ID extension is required. In interactive use its absence shows a
                ' dialog, in batch use it is logged, and in both cases the function stops.
                pUniqueIDMgr = ApConfigWork.Editor.FindExtension(uniqueUID)
                If pUniqueIDMgr Is Nothing Then
                    If Not bTManualMode Then
                        MsgBox("UniqueIDMgrExt is not loaded. ")
                        bOK = False
                        Exit Try
                    End If
                    sMsg = "UniqueIDMgrExt is not loaded. "
                    ApConfig.Write2Log(sMsg, False, -1L, True, "")
                    bOK = False
                    Exit Try
                End If
                pUniqueIDSvr = pUniqueIDMgr.UniqueIDServer

                ' bEditorMode remembers whether the extension's events were on before this call.
                ' Events are switched off while IDs are drawn from the ID server here, switched
                ' back on before the project points are stored, and re-enabled by the Finally
                ' block when they were on at entry.
                bEditorMode = Not pUniqueIDMgr.EventDisabled
                pUniqueIDMgr.DisableEvent(True)

                ' These checks run after events are switched off, which is why they leave through
                ' Exit Try and let the Finally block restore the events.
                If bFound = False Then
                    If Not bTManualMode Then
                        MsgBox("No river found in the selected watershed")
                    Else
                        sMsg = "No river found in the selected watershed"
                        ApConfig.Write2Log(sMsg, False, -1L, True, "")
                    End If
                    bOK = False
                    Exit Try
                End If

                ' An empty dictionary here means every river found inside had an unreadable or
                ' repeated HydroID. For example, if three rivers all fail, the text reads "(3 of
                ' 3)". In batch mode the text is only placed in sMsg, which the Finally block
                ' returns in htParams.
                If selectedRiversFtsDic.Count = 0 Then
                    If Not bTManualMode Then
                        MsgBox("HydroId is not properly set for rivers in the watershed (" & (selectedRiversNumber - selectedRiversFtsDic.Count) & " of " & selectedRiversNumber & ")")
                    Else
                        sMsg = "HydroId is not properly set for rivers in the watershed (" & (selectedRiversNumber - selectedRiversFtsDic.Count) & " of " & selectedRiversNumber & ")"
                    End If
                    bOK = False
                    Exit Try
                End If

                'Now split line in first cell in the flow direction from the cost path tracing.
                pRgbColor = pUtils.GetRGBColor(0, 0, 255)
                ' Snapping to the centre of a flow-direction cell makes the cost path start from a
                ' whole cell. The CPnt graphic drawn here is always removed in the Finally block.
                pPt1 = pUtils.SnapToCellCenter(pPt1, pFlowDirRast)
                pUtils.AddGraphicPoint(pPt1, pMap, 6, pRgbColor, 0, "CPnt", True, 0, False)
                '***************************************************************************
                pExtractOp = New RasterExtractionOp
                ' tmpRast is the flow-direction grid clipped to the subbasin polygon. It serves as
                ' the cost and back-link raster for the path trace and as the flow direction for
                ' the Watershed operation later, and the Finally block deletes it.
                tmpRast = CType(ExtractByPolygonConOp(pFlowDirRast, pPolygon, pFlowDirPath, pRasterPathName), IRaster)
                If pRasterPathName <> "" Then
                    bOK = False
                End If
                ' The environment is rebuilt after the clip with the same base grid and subbasin
                ' extent, so the distance operation runs under those settings.
                rasEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirRast, pRasterPathName, Nothing)
                rasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pFlowDirRast)
                pPtsTmp = New Multipoint
                pPtsTmp.AddPoint(pPt1)
                pDistOp = New RasterDistanceOp
                ' Passing the flow-direction grid as the back-link raster makes the path follow
                ' flow directions downstream from the snapped point. Only the first geometry is
                ' used; when none comes back, pCostPath is still Nothing when Line2River is
                ' called.
                pCostPaths = pDistOp.CostPathAsPolyline(pPtsTmp, tmpRast, tmpRast)
                If pCostPaths.GeometryCount > 0 Then
                    pCostPath = pCostPaths.Geometry(0)
                    If ApConfigBasic.ProgDebugLevel Then
                        pRgbColor = pUtils.GetRGBColor(0, 255, 0)
                        pUtils.AddGraphicLine(pCostPath, pMap, 2, pRgbColor, 0, "line", False, 0, False)
                    End If
                End If
                ' The mean cell size is the unit for the sample points, for the one-cell buffers
                ' below, and for the river tracing calls.
                meancellsize = GetMeanCellSize(pFlowDirRast)

                Try
                    ' The ExtCells setting gives the number of sample cells. A read error or any
                    ' value below 2 becomes 2, so a setting of 1 is treated as 2.
                    iNumOfSamplePixels = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "RiverSplitTool", "ExtCells", "", "")
                Catch ex As Exception
                    iNumOfSamplePixels = 2
                End Try
                If iNumOfSamplePixels < 2 Then
                    iNumOfSamplePixels = 2
                End If

                ' The sample points around the snapped point are passed to LineExtInFlowDir2. Its
                ' returned line becomes the geometry of the K_RIVEREXT record.
                SurPoints = getSurPoints(pPt1, meancellsize, iNumOfSamplePixels)

                '***************************************************************************************
                'Now get right direction for cost path (line tracing)
                If ApConfigBasic.ProgDebugLevel = 1 Then
                    pRgbColor = pUtils.GetRGBColor(0, 0, 255)
                    pUtils.AddGraphicPoint(pPt1, pMap, 6, pRgbColor, 0, "pnt", False, 0, False)
                    pRgbColor = pUtils.GetRGBColor(20, 80, 250)
                    For Each pPoint In SurPoints
                        pUtils.AddGraphicPoint(pPoint, pMap, 6, pRgbColor, 0, "pnt", False, 0, False)
                    Next
                End If
                riverOutFlowPath = LineExtInFlowDir2(pPt1, meancellsize, tmpRast, rasEnv, SurPoints, pRivFlowAccLayer, htParams)

                ' A Nothing result stops the function before any edits, and the message repeats
                ' the accumulation and the point coordinates.
                If riverOutFlowPath Is Nothing Then
                    ApConfigG.ShowMessage("Not enough cells flow through your selected point:" & vbCrLf _
                                & "An area of " & cellnumbyPnt1 & IIf(cellnumbyPnt1 < 2, " cell ", " cells ") & "flows into your selected point." & vbCrLf _
                                & "Point(X,Y)=[" & pPt1.X & ", " & pPt1.Y & "]", "Contoso-GeoHMS", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    bOK = False
                    Exit Try
                End If
                pRgbColor = pUtils.GetRGBColor(0, 0, 255)
                pUtils.AddGraphicLine(riverOutFlowPath, pMap, 2, pRgbColor, 0, "riv1", False, 0, False)

                ' Line2River receives the selected rivers and the traced path. Its results are
                ' splitRiver1, the split location in pSplitPNew and the matched original river in
                ' pFtsWsh. That river is removed from searchNum and the dictionary, so the
                ' connected-river tracing and the later DRAINID pass leave it alone. It is deleted
                ' near the end.
                splitRiver1 = Line2River(selectedRiversFtsDic, pCostPath, pSplitPNew, pFtsWsh, htParams, meancellsize)
                If Not pFtsWsh Is Nothing Then
                    searchNum.Remove(CInt(pFtsWsh.Value(iHydroIDFld)))
                    selectedRiversFtsDic.Remove(pFtsWsh.Value(iHydroIDFld))
                End If
                pRgbColor = pUtils.GetRGBColor(0, 255, 0)
                pUtils.AddGraphicLine(splitRiver1, pMap, 2, pRgbColor, 0, "riv2", False, 0, False)
                pUtils.AddGraphicPoint(pSplitPNew, pMap, 8, Nothing, 0, "CPnt", False, 0, False)

                '******************************************************************************
                'Collect the IDs of the original river segment
                iHydroID = CInt(pUtils.GetValue(pFtsWsh, "HYDROID"))
                iDrainID = CInt(pUtils.GetValue(pFtsWsh, "DRAINID"))

                ' FROM_NODE and TO_NODE are looked up by tag, then by field name, and any failure
                ' leaves -9999. NEXTDOWNID below has only the tag lookup.
                Try
                    pField = pRiverLayer.Fields.GetApFieldByTagName("FROM_NODE")
                    If pField Is Nothing Then
                        pField = pRiverLayer.Fields.GetApFieldByName("FROM_NODE")
                    End If
                    tFromNode1 = pFtsWsh.Value(pField.index)
                Catch ex As Exception
                    tFromNode1 = -9999
                End Try

                Try
                    pField = pRiverLayer.Fields.GetApFieldByTagName("TO_NODE")
                    If pField Is Nothing Then
                        pField = pRiverLayer.Fields.GetApFieldByName("TO_NODE")
                    End If
                    iToNode0 = pFtsWsh.Value(pField.index)
                Catch ex As Exception
                    iToNode0 = -9999
                End Try

                Try
                    pField = pRiverLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
                    iDownStremID = pFtsWsh.Value(pField.index)
                Catch ex As Exception
                    iDownStremID = -9999
                End Try

                ' The original river's first vertex gets a one-cell buffer, which decides whether
                ' the split point sits at the upstream end of that river.
                pPolyline = pFtsWsh.Shape
                pPoint = New ESRI.ArcGIS.Geometry.Point
                pPolyline.QueryFromPoint(pPoint)

                pTopologicalOp = pPoint
                meancellsize = GetMeanCellSize(pFlowDirRast)
                pExtG = pTopologicalOp.Buffer(meancellsize)

                If ApConfigBasic.ProgDebugLevel > 0 Then
                    pUtils.AddGraphicPolygon(pExtG, pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
                End If

                pRelOp = pExtG
                ' When the split point lies outside the buffer, splitPolyline cuts the original
                ' river there into splitRiver2 and pTmpPoly, which are later stored as the
                ' upstream and downstream pieces.
                If pRelOp.Disjoint(pSplitPNew) Then
                    bTmp = splitPolyline(pPolyline, pSplitPNew, splitRiver2, pTmpPoly, True)
                    pRgbColor = pUtils.GetRGBColor(255, 0, 0)
                    pUtils.AddGraphicLine(splitRiver2, pMap, 2, pRgbColor, 0, "riv3", False, 0, False)
                    pRgbColor = pUtils.GetRGBColor(0, 0, 0)
                    pUtils.AddGraphicLine(pTmpPoly, pMap, 2, pRgbColor, 0, "riv4", False, 0, False)
                Else
                    '-------------------------------------------
                    pPtsSel = splitRiver1
                    pPoints = pPolyline
                    ' Within one cell of the upstream end there is no upstream piece. pPtsSel,
                    ' pTmpPoly and splitRiver1 all refer to the same polyline: the original
                    ' vertices after the first are appended to it, it becomes the downstream line,
                    ' and splitRiver2 stays Nothing. For vertices A, B, C with A at the upstream
                    ' end, the traced line gains B and C, and A is dropped.
                    For i = 1 To pPoints.PointCount - 1
                        pPoint = pPoints.Point(i)
                        pClone = pPoint
                        pPtsSel.AddPoint(pClone.Clone)
                    Next
                    pTmpPoly = splitRiver1
                    pRgbColor = pUtils.GetRGBColor(255, 0, 0)
                    pUtils.AddGraphicLine(pTmpPoly, pMap, 2, pRgbColor, 0, "riv4", False, 0, False)
                End If

                pUtils.SetMsg("Configure UniqueIDs...")
                ' Node numbers start one below the value GetNextNodeID returns, so each increment
                ' before use hands out that value first.
                newToNodeID = GetNextNodeID(pRiverClass, "FROM_NODE", "TO_NODE", -9999) - 1

                '####################################################
                'The following lines are only used to collect the original IDs
                pRivIDs = New RivIDs
                pRivID = New RivID
                With pRivID
                    .WshID = iMainID
                    .RivID = iHydroID
                    .DrainID = iMainID
                    .RivGridID = iRivGridID
                    .WshGridID = iRivGridID
                    .NextDownID = iDownStremID
                    .FromNode = tFromNode1
                    .ToNode = iToNode0
                End With
                pRivIDs.Add(K_RIVORG, pRivID)
                '###############################################
                'set newRiverID and newWshID
                iMainID = CInt(pUniqueIDSvr.GetUniqueID(pFtsSubBasinClass.AliasName, pFtsSubBasinClass, 1, "", ""))
                iHydroID = CInt(pUniqueIDSvr.GetUniqueID(pRiverClass.AliasName, pRiverClass, 1, "", ""))

                ' Example: GetNextNodeID returns 120, and the original has FROM_NODE F and TO_NODE
                ' T. The downstream piece runs from 120 to T. In the split case the upstream piece
                ' runs F to 120, the point-to-river piece 121 to 120, and the extension 122 to
                ' 121. Without a split, the extension runs F to 120.
                pRivID = New RivID
                With pRivID
                    .WshID = iMainID
                    .RivID = iHydroID
                    .DrainID = iMainID
                    .RivGridID = iRivGridID
                    .WshGridID = iRivGridID
                    .NextDownID = iDownStremID
                    newToNodeID = newToNodeID + 1
                    iCurrToNode = newToNodeID
                    .FromNode = newToNodeID
                    .ToNode = iToNode0
                End With
                pRivIDs.Add(K_RIVERDOWN, pRivID)

                ' From here NEXTDOWNID points at the downstream piece, so both the upstream piece
                ' and the point-to-river piece drain into it at node iCurrToNode.
                iDownStremID = iHydroID
                If Not splitRiver2 Is Nothing Then
                    bSplit = True
                    'set newRiverID and newWshID
                    iMainID = CInt(pUniqueIDSvr.GetUniqueID(pFtsSubBasinClass.AliasName, pFtsSubBasinClass, 1, "", ""))
                    iHydroID = CInt(pUniqueIDSvr.GetUniqueID(pRiverClass.AliasName, pRiverClass, 1, "", ""))
                    pRivID = New RivID
                    With pRivID
                        .WshID = iMainID
                        .RivID = iHydroID
                        .DrainID = iMainID
                        .RivGridID = iRivGridID
                        .WshGridID = iRivGridID
                        .NextDownID = iDownStremID
                        .FromNode = tFromNode1
                        .ToNode = iCurrToNode
                    End With
                    pRivIDs.Add(K_RIVERUP, pRivID)

                    'set newWshID and newHydroID
                    iMainID = CInt(pUniqueIDSvr.GetUniqueID(pFtsSubBasinClass.AliasName, pFtsSubBasinClass, 1, "", ""))
                    iHydroID = CInt(pUniqueIDSvr.GetUniqueID(pRiverClass.AliasName, pRiverClass, 1, "", ""))

                    pRivID = New RivID
                    With pRivID
                        .WshID = iMainID
                        .RivID = iHydroID
                        .DrainID = iMainID
                        .RivGridID = iRivGridID
                        .WshGridID = iRivGridID
                        .NextDownID = iDownStremID
                        newToNodeID = newToNodeID + 1
                        .FromNode = newToNodeID
                        .ToNode = iCurrToNode
                    End With
                    pRivIDs.Add(K_POINT2RIVER, pRivID)

                    '#############################################
                    iDownStremID = iHydroID
                    ' iDownStremID now holds the point-to-river piece's HydroID, so the extension
                    ' drains into that piece. The extension's TO_NODE is that piece's FROM_NODE,
                    ' and it takes one more new node as its FROM_NODE.
                    iMainID = CInt(pUniqueIDSvr.GetUniqueID(pFtsSubBasinClass.AliasName, pFtsSubBasinClass, 1, "", ""))
                    iHydroID = CInt(pUniqueIDSvr.GetUniqueID(pRiverClass.AliasName, pRiverClass, 1, "", ""))

                    pRivID = New RivID
                    With pRivID
                        .WshID = iMainID
                        .RivID = iHydroID
                        .DrainID = iMainID
                        .RivGridID = iRivGridID
                        .WshGridID = iRivGridID
                        .NextDownID = iDownStremID
                        .ToNode = newToNodeID
                        newToNodeID = newToNodeID + 1
                        .FromNode = newToNodeID
                    End With
                    pRivIDs.Add(K_RIVEREXT, pRivID)
                Else
                    ' Without an upstream piece, bSplit False later skips the midpoint project
                    ' point. The extension takes over the original FROM_NODE and drains into the
                    ' downstream piece at the shared node.
                    bSplit = False

                    '#############################################
                    iMainID = CInt(pUniqueIDSvr.GetUniqueID(pFtsSubBasinClass.AliasName, pFtsSubBasinClass, 1, "", ""))
                    iHydroID = CInt(pUniqueIDSvr.GetUniqueID(pRiverClass.AliasName, pRiverClass, 1, "", ""))
                    pRivID = New RivID
                    With pRivID
                        .WshID = iMainID
                        .RivID = iHydroID
                        .DrainID = iMainID
                        .RivGridID = iRivGridID
                        .WshGridID = iRivGridID
                        .NextDownID = iDownStremID
                        .ToNode = newToNodeID
                        .FromNode = tFromNode1
                    End With
                    pRivIDs.Add(K_RIVEREXT, pRivID)
                End If

                ' Bit 4 of the debug level writes the ID table and the temporary raster workspace
                ' path to the log.
                If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                    tmpstr = pRivIDs.ToText(" ")
                    ApConfig.Write2Log(tmpstr, False, -1L, True, "")
                    tmpstr = RasterHelper.GetTempRasterWorkspace("")
                    ApConfig.Write2Log("RasterHelper.GetTempRasterWorkspace()=" & tmpstr, False, -1L, True, "")
                End If

                'Split river and watershed.
                '*******************************************************************************
                pUtils.SetMsg("Splitting river and watershed.")
                ' The split lines go into a temporary file geodatabase, AHTemp.gdb, under the
                ' temporary raster workspace. The class name is made unique from XRivTmp so
                ' repeated runs do not clash.
                pFs = RasterHelper.GetTempRasterWorkspace("")
                pTmpWS = pUtils.Try2OpenOrCreateFileGDB(pFs, "AHTemp.gdb", 0, bMdbExist, Nothing, True)

                sTemp = pUtils.GetUniqueFeatureClassName(pTmpWS, "XRivTmp")
                pItem = New ApLayer
                With pItem
                    .ForInput = False
                    .FeatureType = esriFeatureType.esriFTSimple
                    .ShapeType = esriGeometryType.esriGeometryPolyline
                    .TagName = "XRivTMP"
                    .Name = sTemp
                    .CanCreate = ApLayer.ApLayerCreation.apTempLayer
                    .TargetLocation = pTmpWS.PathName
                    .TargetDataset = ""
                End With
                apFlds = New ApFields
                pField = apFlds.Create("HYDROID", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "HYDROID", "HYDROID", 8, 0, "HYDROID", 1)
                apFlds.Add(pField, pField.TagName)
                pField = apFlds.Create("DRAINID", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "DRAINID", "DRAINID", 8, 0, "DRAINID", 1)
                apFlds.Add(pField, pField.TagName)
                pField = apFlds.Create("NEXTDOWNID", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "NEXTDOWNID", "NEXTDOWNID", 8, 0, "NEXTDOWNID", 1)
                apFlds.Add(pField, pField.TagName)
                pField = apFlds.Create("FROM_NODE", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "FROM_NODE", "FROM_NODE", 8, 0, "FROM_NODE", 1)
                apFlds.Add(pField, pField.TagName)
                pField = apFlds.Create("TO_NODE", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "TO_NODE", "TO_NODE", 8, 0, "TO_NODE", 1)
                apFlds.Add(pField, pField.TagName)
                pField = apFlds.Create("RANK", ApField.ApFieldMustExist.apNullValid, esriFieldType.esriFieldTypeInteger, "RANK", "RANK", 4, 0, "RANK", 1)
                apFlds.Add(pField, pField.TagName)
                pItem.Fields = apFlds
                ' The temporary class uses the river class's spatial reference, so shapes copied
                ' from it later match the target.
                pUtils.CreateFeatureLayerFromApLayer(pItem, pTmpWS, "OID", "SHAPE", pSpRefCurr, Nothing, Nothing, Nothing, "", 0, False)

                pFeatureLayer = pItem.pLayer
                pStreamFts = pFeatureLayer.FeatureClass

                pItem.Fields.UpdateFieldsIndex(pStreamFts)

                '**************************************************************************************
                'Split river
                apFld1 = pItem.Fields.GetApFieldByTagName("HYDROID")
                apFld2 = pItem.Fields.GetApFieldByTagName("DRAINID")
                apFld3 = pItem.Fields.GetApFieldByTagName("NEXTDOWNID")
                apFld4 = pItem.Fields.GetApFieldByTagName("RANK")
                apFld5 = pItem.Fields.GetApFieldByTagName("FROM_NODE")
                apFld6 = pItem.Fields.GetApFieldByTagName("TO_NODE")

                pDataset = pFtsSubBasinClass
                pFWS = pDataset.Workspace
                ' The point-to-river and upstream pieces exist only after a real split.
                ' TracingConnectedRiver gets searchNum and the dictionary, and the copy loop later
                ' reads searchNum again, so whatever searchNum holds after these calls decides
                ' which temporary lines are copied as new rivers.
                If Not splitRiver2 Is Nothing Then
                    pFts = pStreamFts.CreateFeature
                    pRivID = pRivIDs(K_POINT2RIVER)
                    pFts.Value(apFld1.index) = pRivID.RivID
                    pFts.Value(apFld2.index) = pRivID.DrainID
                    pFts.Value(apFld3.index) = pRivID.NextDownID
                    pFts.Value(apFld5.index) = pRivID.FromNode
                    pFts.Value(apFld6.index) = pRivID.ToNode
                    pFts.Shape = splitRiver1
                    pFts.Store()

                    pFts = pStreamFts.CreateFeature
                    pRivID = pRivIDs(K_RIVERUP)
                    pFts.Value(apFld1.index) = pRivID.RivID
                    pFts.Value(apFld2.index) = pRivID.DrainID
                    pFts.Value(apFld3.index) = pRivID.NextDownID
                    pFts.Value(apFld5.index) = pRivID.FromNode
                    pFts.Value(apFld6.index) = pRivID.ToNode
                    pFts.Shape = splitRiver2
                    pFts.Store()

                    If searchNum.Count > 0 Then
                        bTmp = TracingConnectedRiver(pStreamFts, splitRiver2, pRivID.RivID, pRivID.DrainID, True, selectedRiversFtsDic, searchNum, meancellsize, iMaxLoop)
                    End If
                End If

                ' The downstream piece and the extension are written in every case. Their DRAINID
                ' values, like those of the other pieces, are what the river raster below is
                ' burned from.
                pFts = pStreamFts.CreateFeature
                pRivID = pRivIDs(K_RIVERDOWN)
                pFts.Value(apFld1.index) = pRivID.RivID
                pFts.Value(apFld2.index) = pRivID.DrainID
                pFts.Value(apFld3.index) = pRivID.NextDownID
                pFts.Value(apFld5.index) = pRivID.FromNode
                pFts.Value(apFld6.index) = pRivID.ToNode
                pFts.Shape = pTmpPoly
                pFts.Store()

                If searchNum.Count > 0 Then
                    bTmp = TracingConnectedRiver(pStreamFts, pTmpPoly, pRivID.RivID, pRivID.DrainID, False, selectedRiversFtsDic, searchNum, meancellsize, iMaxLoop)
                End If

                pFts = pStreamFts.CreateFeature
                pRivID = pRivIDs(K_RIVEREXT)
                pFts.Value(apFld1.index) = pRivID.RivID
                pFts.Value(apFld2.index) = pRivID.DrainID
                pFts.Value(apFld3.index) = pRivID.NextDownID
                pFts.Value(apFld5.index) = pRivID.FromNode
                pFts.Value(apFld6.index) = pRivID.ToNode
                pFts.Shape = riverOutFlowPath
                pFts.Store()

                pFeatureLayer = New FeatureLayer
                pFeatureLayer.FeatureClass = pStreamFts
                pFeatureLayer.Name = pStreamFts.AliasName
                If ApConfigBasic.ProgDebugLevel Then
                    pLayer = pUtils.GetpLayerByName(pMap, sTemp, False)
                    If pLayer Is Nothing Then
                        pMap.AddLayer(pFeatureLayer)
                    End If
                End If

                '***********************************************************************************************************
                'Create Raster River
                Try
                    ' The output workspace comes from the raster environment. If reading it throws
                    ' or yields Nothing, a temporary raster workspace is opened instead.
                    pWsGrid = rasEnv.OutWorkspace
                Catch ex As Exception
                    pWsGrid = pUtils.OpenTempWorkspace("RASTER", "")
                End Try

                If pWsGrid Is Nothing Then
                    pWsGrid = pUtils.OpenTempWorkspace("RASTER", "")
                End If
                pWrksp = pWsGrid

                ' When xgridriv already exists, a unique name is requested. If that name is also
                ' taken, xgridriv1, xgridriv2 and so on are tried until one is free.
                tmpstr = "xgridriv"
                pRasterDataset = pUtils.OpenRasterDataset(tmpstr, pWrksp.PathName, pWsGrid)
                If Not pRasterDataset Is Nothing Then
                    ctr = 0
                    tmpstr = pUtils.GetUniqueFileName(pWrksp.PathName, tmpstr)
                    pRasterDataset = pUtils.OpenRasterDataset(tmpstr, pWrksp.PathName, pWsGrid)
                    Do While Not pRasterDataset Is Nothing
                        ctr = ctr + 1
                        tmpstr = "xgridriv" & ctr
                        pRasterDataset = pUtils.OpenRasterDataset(tmpstr, pWrksp.PathName, pWsGrid)
                    Loop
                End If

                ' Each temporary line is burned into the grid with its DRAINID as the cell value,
                ' so every river cell carries the ID of the subbasin it will drain.
                pFCDescriptor = New FeatureClassDescriptor
                pFCDescriptor.Create(pStreamFts, Nothing, "DRAINID")
                rasEnv = RasterHelper.SetNewDefaultEnvironment(pFlowDirRast, pRasterPathName, Nothing)
                rasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPolygon.Envelope, pFlowDirRast)

                pRasConv = New RasterConversionOp
                pRasterDataset = pRasConv.ToRasterDataset(pFCDescriptor, "GRID", pWsGrid, tmpstr)

                pRivRaster = pRasterDataset.CreateDefaultRaster
                ' The river grid is clipped to the subbasin polygon, so the watershed zones cannot
                ' reach beyond it.
                pRivRaster = CType(ExtractByPolygonConOp(pRivRaster, pPolygon, pFlowDirPath, pRasterPathName), IRaster)
                If pRasterPathName <> "" Then
                    bOK = False
                End If
                pUtils.SetMsg("Raster river constructed.... (" & tmpstr & ")")

                If ApConfigBasic.ProgDebugLevel Then
                    pRivRasLyr = New RasterLayer
                    pRivRasLyr.CreateFromRaster(pRivRaster)
                    pMap.AddLayer(pRivRasLyr)
                End If

                '***********************************************************************************************************
                'Create Raster WshGrid
                pRasHydroOp = New RasterHydrologyOp
                ' Spatial Analyst's Watershed gives each cell of the clipped flow-direction grid
                ' the value of the river cell it drains to, so the result holds one zone per
                ' DRAINID.
                pTmpGeoDataset = pRasHydroOp.Watershed(tmpRast, pRivRaster)
                pWshGridTmpRast = pTmpGeoDataset
                If ApConfigBasic.ProgDebugLevel Then
                    pRivRasLyr = New RasterLayer
                    pRivRasLyr.CreateFromRaster(pWshGridTmpRast)
                    pMap.AddLayer(pRivRasLyr)
                End If

                '**********************************************************************************************
                'Now convert Raster watershed grid to polygon feature.
                pWksp = pUtils.OpenTempWorkspace("VECTOR", "")
                tmpstr = "xwsh"
                pShapeFtClass = pUtils.OpenFeatureClass(pWksp, tmpstr)
                If Not pShapeFtClass Is Nothing Then
                    ctr = 0
                    tmpstr = pUtils.GetUniqueFileName(pWksp.PathName, tmpstr)
                    pShapeFtClass = pUtils.OpenFeatureClass(pWksp, tmpstr)
                    Do While Not pShapeFtClass Is Nothing
                        ctr = ctr + 1
                        tmpstr = "xwsh" & ctr
                        pShapeFtClass = pUtils.OpenFeatureClass(pWksp, tmpstr)
                    Loop
                End If

                ' The arguments are the input raster, the output path, NO_SIMPLIFY so polygon
                ' edges follow cell boundaries, and the VALUE field. The geoprocessor is set to
                ' overwrite and not to add outputs to the map, and the Finally block restores both
                ' settings.
                pVariantArray = New VarArray
                pVariantArray.Add(pTmpGeoDataset)
                pVariantArray.Add(pWksp.PathName & "\" & tmpstr)
                pVariantArray.Add("NO_SIMPLIFY")
                pVariantArray.Add("VALUE")
                pGp.OverwriteOutput = True
                pGp.AddOutputsToMap = False
                pGp.Execute("RasterToPolygon_conversion", pVariantArray, Nothing)

                ' The output is opened as a shapefile by path. Its GRIDCODE field holds the raster
                ' value, that is, the DRAINID.
                pGeoDataset = pGpTools.OpenDatasetFromLocation(pWksp.PathName & "\" & tmpstr & ".shp")
                pShapeFtClass = pGeoDataset

                pFeatureLayer = New FeatureLayer
                pFeatureLayer.FeatureClass = pShapeFtClass

                '**********************************************************************************************
                'Dissolve bad polygon for Watershed polygon feature
                tmpstr = "xwshds"
                pTmpDataset = pUtils.GetDatasetByName(0, "", "", tmpstr, esriDatasetType.esriDTFeatureClass, pWksp)
                If Not pTmpDataset Is Nothing Then
                    tmpstr = pUtils.GetUniqueFeatureClassName(pWksp, tmpstr)
                End If
                ' Dissolving on GRIDCODE merges separate fragments with the same value into one
                ' polygon, so each new subbasin becomes a single feature.
                pFeatureLayer = DissolveFeatures(pFeatureLayer, pWksp, "GRIDCODE", "Dissolve.Shape,Minimum.GRIDCODE", tmpstr)
                If ApConfigBasic.ProgDebugLevel Then
                    pFeatureLayer.Name = tmpstr
                    pMap.AddLayer(pFeatureLayer)
                End If
                pWshDissolveFt = pFeatureLayer.FeatureClass

                pRgbColor = pUtils.GetRGBColor(170, 170, 170)
                pUtils.SetMsg("Watershed is splited.")

                '##################################################
                'Now add watershed polygons for splitted river.
                '##################################################
                pClrLine = pUtils.GetRGBColor(K_MAXLoops, K_MAXLoops, K_MAXLoops)
                ' The dissolved polygons are drawn as preview graphics named poly1, poly2 and so
                ' on. The cleanup below removes only the names poly1 to poly4 and riv1 to riv4.
                pWshDissolveFtCusor = pWshDissolveFt.Search(Nothing, False)
                pWshDissolveFtFtr = pWshDissolveFtCusor.NextFeature
                ctr = 0
                Do While Not pWshDissolveFtFtr Is Nothing
                    ctr = ctr + 1
                    pUtils.AddGraphicPolygon(pWshDissolveFtFtr.Shape, pMap, esriSimpleLineStyle.esriSLSSolid, 2, pClrLine, esriSimpleFillStyle.esriSFSDiagonalCross, pRgbColor, "poly" & ctr, False, 100, False)
                    pWshDissolveFtFtr = pWshDissolveFtCusor.NextFeature
                Loop
                pAV.Refresh()

                '##################################################
                'Get the name and description of the new point
                '##################################################
                ctr = SortValue(pFtsPtClass, pFtsPtClass.OIDFieldName, False, Nothing)
                ctr += 1
                ' In interactive mode a modal form asks for a name and description. Closing it
                ' without OK, or with an empty trimmed name, stops here; at that point the
                ' subbasin and river classes have not been edited, and only temporary data exists.
                If Not bTManualMode Then
                    'get user's input for new point
                    If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                        HMSProjectPointsForms.projectPointsForm.Close()
                    End If
                    frmProjectPoints1 = New frmProjectPoints
                    HMSProjectPointsForms.projectPointsForm = frmProjectPoints1
                    HMSProjectPointsForms.projectPointsForm.setNameDesc("UserPoint" & ctr, "UserPoint" & ctr)
                    HMSProjectPointsForms.projectPointsForm.ShowDialog()

                    If HMSProjectPointsForms.projectPointsForm Is Nothing Then
                        bOK = False
                        Exit Try
                    End If

                    If Not HMSProjectPointsForms.projectPointsForm.bOk Then
                        bOK = False
                        Exit Try
                    End If

                    namePt = Trim(HMSProjectPointsForms.projectPointsForm.txtPointName.Text)
                    descPt = Trim(HMSProjectPointsForms.projectPointsForm.txtDescription.Text)
                    HMSProjectPointsForms.projectPointsForm.Close()

                    If namePt = "" Then 'user cancelled
                        bOK = False
                        Exit Try
                    End If
                End If

                ' The preview graphics are cleared before the feature classes are rebuilt.
                For ctr = 1 To 4
                    pUtils.RemoveElementsByName(pMap, "poly" & ctr)
                    pUtils.RemoveElementsByName(pMap, "riv" & ctr)
                Next

                apFld1 = pItem.Fields.GetApFieldByTagName("HYDROID")
                apFld2 = pItem.Fields.GetApFieldByTagName("DRAINID")
                apFld3 = pItem.Fields.GetApFieldByTagName("NEXTDOWNID")
                apFld4 = pItem.Fields.GetApFieldByTagName("RANK")
                apFld5 = pItem.Fields.GetApFieldByTagName("FROM_NODE")
                apFld6 = pItem.Fields.GetApFieldByTagName("TO_NODE")

                pBufferFtsColl = New System.Collections.ArrayList
                pBufferDIDColl = New System.Collections.ArrayList

                pUtils.SetMsg("Reconstruct watershed and rivers.")

                'Reconstruct watershed and rivers.......
                iHMSField = pWshDissolveFt.Fields.FindField("GRIDCODE")
                If Not pWshDissolveFtCusor Is Nothing Then
                    Marshal.ReleaseComObject(pWshDissolveFtCusor)
                    pWshDissolveFtCusor = Nothing
                End If
                pWshDissolveFtCusor = pWshDissolveFt.Search(Nothing, False)
                pWshDissolveFtFtr = pWshDissolveFtCusor.NextFeature
                pQuyFile = New QueryFilter
                ' Each dissolved polygon becomes a new subbasin whose HYDROID and DRAINID both
                ' take its GRIDCODE value. For example, a polygon with GRIDCODE 57 creates
                ' subbasin 57, and every temporary line with DRAINID 57 is then handled by the
                ' inner loop.
                Do While Not pWshDissolveFtFtr Is Nothing
                    iGridCodeIDIdx = pWshDissolveFtFtr.Value(iHMSField)
                    drWshID = iGridCodeIDIdx
                    pFts = pFtsSubBasinClass.CreateFeature

                    'get feature field index
                    iRivFtr = pFts.Fields.FindField("HYDROID")
                    pFts.Value(iRivFtr) = drWshID
                    iRivFtr = pFts.Fields.FindField("DRAINID")
                    pFts.Value(iRivFtr) = drWshID
                    pFts.Shape = pWshDissolveFtFtr.Shape
                    pFts.Store()

                    '*******************************************************
                    'Reconstruct river network.
                    pQuyFile.WhereClause = "DRAINID=" & drWshID
                    If Not pStreamFCursor Is Nothing Then
                        Marshal.ReleaseComObject(pStreamFCursor)
                        pStreamFCursor = Nothing
                    End If
                    pStreamFCursor = pStreamFts.Search(pQuyFile, False)
                    pFtsRiver = pStreamFCursor.NextFeature
                    Do Until pFtsRiver Is Nothing
                        ' A temporary line whose HydroID is not in searchNum is copied into the
                        ' river class as a new river with this polygon's DRAINID. A line whose
                        ' HydroID is still in searchNum matches an existing river, which stays in
                        ' place and only has its DRAINID changed.
                        drRiverID = pFtsRiver.Value(pFtsRiver.Fields.FindField("HYDROID"))
                        'need to filter out selected river
                        If searchNum.Count = 0 Then
                            bFtsSel = True
                        ElseIf searchNum.Contains(drRiverID) Then
                            bFtsSel = False
                        Else
                            bFtsSel = True
                        End If

                        If bFtsSel Then
                            pFts = pRiverClass.CreateFeature
                            iRivFtr = pFts.Fields.FindField("HYDROID")
                            pFts.Value(iRivFtr) = drRiverID
                            iRivFtr = pFts.Fields.FindField("DRAINID")
                            pFts.Value(iRivFtr) = drWshID
                            iRivFtr = pFts.Fields.FindField("NEXTDOWNID")
                            pFts.Value(iRivFtr) = pFtsRiver.Value(pFtsRiver.Fields.FindField("NEXTDOWNID"))
                            iRivFtr = pFts.Fields.FindField("FROM_NODE")
                            pFts.Value(iRivFtr) = pFtsRiver.Value(pFtsRiver.Fields.FindField("FROM_NODE"))
                            iRivFtr = pFts.Fields.FindField("TO_NODE")
                            pFts.Value(iRivFtr) = pFtsRiver.Value(pFtsRiver.Fields.FindField("TO_NODE"))
                            pFts.Shape = pFtsRiver.Shape
                            pFts.Store()
                        Else
                            'update drainage id of the existing river
                            pPolyline = pFtsRiver.Shape
                            pPoint = New ESRI.ArcGIS.Geometry.Point
                            pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)

                            pTopologicalOp = pPoint
                            pExtG = pTopologicalOp.Buffer(meancellsize)

                            pSpaFilter = New SpatialFilter
                            pSpaFilter.GeometryField = pRiverClass.ShapeFieldName
                            pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            pSpaFilter.Geometry = pExtG
                            pRiverSelCursor = pRiverClass.Search(pSpaFilter, False)
                            pFts = pRiverSelCursor.NextFeature
                            Do While Not pFts Is Nothing
                                Try
                                    iRivFtr = pFts.Fields.FindField("DRAINID")
                                    pFts.Value(iRivFtr) = drWshID
                                    pFts.Store()
                                Catch ex As Exception
                                End Try
                                pFts = pRiverSelCursor.NextFeature
                            Loop
                            If Not pRiverSelCursor Is Nothing Then
                                Marshal.ReleaseComObject(pRiverSelCursor)
                                pRiverSelCursor = Nothing
                            End If
                        End If

                        pFtsRiver = pStreamFCursor.NextFeature
                    Loop

                    pWshDissolveFtFtr = pWshDissolveFtCusor.NextFeature
                Loop

                ' The original river and subbasin are deleted only after all new subbasins and
                ' rivers are stored. pFtsWsh is the original river returned by Line2River, not a
                ' subbasin.
                pFtsWsh.Delete()
                pFtsSub.Delete()

                ' Each selected river left in the dictionary gets the HYDROID of whichever
                ' subbasin now contains its midpoint, which can be one of the new ones. Errors
                ' show a dialog and are logged, and the loop moves on to the next river.
                If selectedRiversFtsDic.Count > 0 Then
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    For Each pair In selectedRiversFtsDic
                        'get sub id and river id, and then modify value in the river feature
                        pFts = CType(pair.Value, IFeature)
                        Try
                            pPolyline = pFts.Shape
                            pPolyline.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)

                            pSpaFilter = New SpatialFilter
                            pSpaFilter.GeometryField = pFtsSubBasinClass.ShapeFieldName
                            pSpaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            pSpaFilter.Geometry = pPoint
                            pSubbasinCursor = pFtsSubBasinClass.Search(pSpaFilter, False)
                            pFtsSub = pSubbasinCursor.NextFeature

                            If Not pFtsSub Is Nothing Then
                                tmpstr = ApConfigWork.apProgMgr.pUtils.GetValue(pFtsSub, "HYDROID")
                                If Integer.TryParse(tmpstr, iValueID) Then
                                    ApConfigWork.apProgMgr.pUtils.SetValue(pFts, "DRAINID", iValueID)
                                    pFts.Store()
                                End If
                            End If

                        Catch ex As Exception
                            MsgBox(ex.ToString)
                            ApConfig.Write2Log("doRiverSplitLine:" & ex.Message, False, -1L, True, "")
                        Finally
                            If Not pSubbasinCursor Is Nothing Then
                                Marshal.ReleaseComObject(pSubbasinCursor)
                                pSubbasinCursor = Nothing
                            End If
                        End Try
                    Next
                End If

                '##############################################################################
                pUtils.SetMsg("Re-construct connectivity of upstream rivers")
                ' The original and upstream-piece HydroIDs are passed to updateNextDownID. In the
                ' unsplit case there is no K_RIVERUP entry; if the lookup throws or returns
                ' Nothing, the call is skipped.
                Try
                    pRivID = pRivIDs(K_RIVERUP)
                    If Not pRivID Is Nothing Then
                        iDownStremID = pRivID.RivID
                        pRivID1 = pRivIDs(K_RIVORG)
                        iHydroID = pRivID1.RivID

                        updateNextDownID(pRiverClass, iHydroID, iDownStremID, "NEXTDOWNID")
                    End If
                Catch ex As Exception
                End Try

                '###############################################################
                'save snapped control point
                pUtils.SetMsg("Saving control points.")

                ' Events are switched back on before the project points are created.
                If Not pUniqueIDMgr Is Nothing Then
                    pUniqueIDMgr.DisableEvent(False)
                End If
                'following code is used for only project sink point
                Try
                    ' The junction code is read from the coded-value domain of the HYELEMTYPE
                    ' field when that field is found at a position above 0. Otherwise disPtCode
                    ' stays Nothing, which Visual Basic compares as equal to an empty string, so
                    ' the field is not written below.
                    pApLayerField = pPtLayer.Fields.GetApFieldByTagName("HYELEMTYPE")
                    iDisPtCodeDomainFld = pFtsPtClass.FindField(pApLayerField.Name)
                    If iDisPtCodeDomainFld > 0 Then
                        cf2 = pFtsPtClass.Fields.Field(iDisPtCodeDomainFld).Domain
                        If Not cf2 Is Nothing Then
                            disPtCode = ReturnCodedValueDomainCode2(cf2, HMSConfig.C_JUNCTION)
                        End If
                    End If
                Catch ex As Exception
                End Try

                pField = pPtLayer.Fields.GetApFieldByTagName("TYPE")
                apFld1 = pPtLayer.Fields.GetApFieldByTagName("NAME")
                apFld2 = pPtLayer.Fields.GetApFieldByTagName("ISDONE")
                apFld3 = pPtLayer.Fields.GetApFieldByTagName("ISINTERACTIVE")
                apFld4 = pPtLayer.Fields.GetApFieldByTagName("DESCRIPTION")

                ' The main project point is stored at the snapped location with ISDONE set to 1.
                ' TYPE and ISINTERACTIVE depend on batch mode, and DESCRIPTION is written only
                ' when that field resolved to an index.
                pFts = pFtsPtClass.CreateFeature
                pFts.Value(pField.index) = IIf(Not bTManualMode, HMSConfig.HMSPointType.StartPoint, HMSConfig.HMSPointType.BatchPoint)
                pFts.Value(apFld1.index) = namePt
                pFts.Value(apFld2.index) = 1
                pFts.Value(apFld3.index) = IIf(bTManualMode, 0, 1)
                If Not apFld4 Is Nothing Then
                    If apFld4.index >= 0 Then pFts.Value(apFld4.index) = descPt
                End If
                If disPtCode <> "" Then
                    pFts.Value(iDisPtCodeDomainFld) = disPtCode
                End If
                pFts.Shape = pPt1
                pFts.Store()

                '##########################################################################
                'Add midpoint
                If bSplit Then
                    pFts = pFtsPtClass.CreateFeature
                    pFts.Value(pField.index) = HMSConfig.HMSPointType.StartMidPoint
                    pFts.Value(apFld1.index) = namePt & "_x"
                    pFts.Value(apFld2.index) = 1
                    pFts.Value(apFld3.index) = IIf(bTManualMode, 0, 1)
                    If Not apFld4 Is Nothing Then
                        If apFld4.index >= 0 Then pFts.Value(apFld4.index) = descPt
                    End If
                    If disPtCode <> "" Then
                        pFts.Value(iDisPtCodeDomainFld) = disPtCode
                    End If
                    pFts.Shape = pSplitPNew
                    pFts.Store()
                End If
            End If

            bOK = True

        Catch ex As Exception
            If Not bTManualMode Then
                sMsg = "doRiverSplitLine, " & ex.ToString
            Else
                sMsg = sMsg & ", doRiverSplitLine, " & ex.ToString
            End If
            bOK = False
        Finally
            ' The raster environment is reset on every exit, so the subbasin extent set here does
            ' not stay in it.
            If Not rasEnv Is Nothing Then
                rasEnv.Reset()
            End If

            ' Remove comes before Add because Hashtable.Add throws when the key already exists,
            ' while Remove on a missing key does nothing.
            htParams.Remove(HMSConfig.C_MSG)
            htParams.Add(HMSConfig.C_MSG, sMsg)
            ' A form left open without OK is closed, and its shared reference is cleared.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                If Not HMSProjectPointsForms.projectPointsForm.bOk Then
                    HMSProjectPointsForms.projectPointsForm.Close()
                    HMSProjectPointsForms.projectPointsForm = Nothing
                End If
            End If

            If Not pUniqueIDMgr Is Nothing Then
                If bEditorMode Then
                    pUniqueIDMgr.DisableEvent(False)
                End If
            End If
            ' Preview graphics are removed only on success, so after a failure they remain on the
            ' map.
            If bOK Then
                For ctr = 1 To 4
                    pUtils.RemoveElementsByName(pMap, "poly" & ctr)
                    pUtils.RemoveElementsByName(pMap, "riv" & ctr)
                Next
            End If
            pUtils.RemoveElementsByName(pMap, "CPnt")
            pAV.Refresh()

            ' COM cursors and objects are released explicitly, so the references they hold are
            ' freed now rather than at garbage collection.
            If Not pWshDissolveFtCusor Is Nothing Then
                Marshal.ReleaseComObject(pWshDissolveFtCusor)
                pWshDissolveFtCusor = Nothing
            End If
            If Not pStreamFCursor Is Nothing Then
                Marshal.ReleaseComObject(pStreamFCursor)
                pStreamFCursor = Nothing
            End If
            If Not pRiverSelCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverSelCursor)
            End If
            If Not pShapeFtClass Is Nothing Then
                Marshal.ReleaseComObject(pShapeFtClass)
                pShapeFtClass = Nothing
            End If
            If Not pFts Is Nothing Then
                Marshal.ReleaseComObject(pFts)
                pFts = Nothing
            End If
            If Not pExtractOp Is Nothing Then
                Marshal.ReleaseComObject(pExtractOp)
                pExtractOp = Nothing
            End If
            ' The clipped flow-direction dataset is reached through its first band and deleted
            ' only if deletion is allowed. Errors here are ignored so the cleanup below still
            ' runs. pDataset may still hold the subbasin layer's class, which is not released.
            pDataset = Nothing
            Try
                If Not tmpRast Is Nothing Then
                    pRasBandCol = tmpRast
                    pIRasBand = pRasBandCol.Item(0)
                    pDataset = pIRasBand.RasterDataset
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                    End If
                    pIRasBand = Nothing
                    pRasBandCol = Nothing
                End If
            Catch ex As Exception
            End Try
            If Not pDistOp Is Nothing Then
                Marshal.ReleaseComObject(pDistOp)
                pDistOp = Nothing
            End If
            If Not pCostPath Is Nothing Then
                Marshal.ReleaseComObject(pCostPath)
                pCostPath = Nothing
            End If
            If Not pCostPaths Is Nothing Then
                Marshal.ReleaseComObject(pCostPaths)
                pCostPaths = Nothing
            End If
            If Not pDataset Is Nothing Then
                Marshal.ReleaseComObject(pDataset)
                pDataset = Nothing
            End If
            If Not pFCDescriptor Is Nothing Then
                Marshal.ReleaseComObject(pFCDescriptor)
                pFCDescriptor = Nothing
            End If
            ' The geoprocessor settings saved at the start are restored.
            If Not pGp Is Nothing Then
                pGp.AddOutputsToMap = bAddOutput2Mxd
                pGp.OverwriteOutput = bOverwriteOutput
            End If
            ' On every exit, temporary subfolders whose names start with AH are removed from the
            ' temporary folder.
            ApConfigBasic.DeleteSubFolders(ApConfigBasic.GetTempFolder(), "AH", ApConfigBasic.FolderSearchType.StartWith)
        End Try  'Error Trapping
        ' CInt of a Boolean gives -1 for True and 0 for False.
        Return CInt(bOK)
    End Function
#End Region    'Split Line Tool
#End Region    'River Function
End Class
