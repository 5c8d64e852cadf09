' Builds a flow direction grid for group terrain processing. Sink junction points pick out the
' sink polygons, which are copied into GroupSinkPoly, given HydroIDs by a geoprocessing tool and
' turned into a raster by OID. A bowl-shaped flow direction is computed inside those sink zones.
' Each pitted GroupBasin is then handled on its own: its DEM is filled with the group sink cells
' left as NoData and a raised ring around it, and the flow direction of that surface, clipped to
' the basin, is mosaicked into one temporary grid. Cells outside the mosaic take the raw DEM flow
' direction, the expanded sink zones take the bowl grid, and the integer result is stored at the
' GroupFlowDirGrid layer. Each Spatial Analyst step reads a shared raster analysis environment
' whose extent and mask are reset per stage, and AddOutputsToMap stays off until the Finally block
' restores it.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns the success text when done. On a user cancel, exMessage gets the cancel text and
    ''' that text is returned, except at the last check, after GroupFdr is stored, which returns
    ''' Nothing. A geoprocessing error returns Nothing and leaves the tool messages in exMessage and
    ''' messages. No pitted basins returns an explanatory text without writing GroupFdr, and any
    ''' exception returns its full text. debug only reaches the bowl flow direction helper.
    ''' </summary>
    Public Shared Function GroupTerrainProcessing2(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim apUtilGen As New ApUtilsGen
        Dim pGPUtil2 As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim bASO As Boolean
        Dim pSelectionSet As ISelectionSet
        Dim aCursor As IFeatureCursor
        Dim tmpCursor As IFeatureCursor
        Dim tmpBuffCursor As IFeatureCursor
        Dim basinCursor As IFeatureCursor
        Dim aFeature As IFeature
        Dim pStepProg As IStepProgressor
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim strMessage As String
        Dim cellSize As Double
        ' This starting value is replaced from the DEM maximum before any raster uses it; the
        ' batch size of 5000 below is a separate literal.
        Dim maxGP As Integer = 5000
        ' Filled by the spatial query with the number of sink polygons found; it sets the progress
        ' range of the copy loop.
        Dim nSinkPolys As Long
        Dim cBuff As Long
        ' Counts basin grids already written; zero selects the branch that creates the mosaic grid
        ' instead of adding to it.
        Dim ctrMerge As Long

        Try
            pGPUtil2 = New GPUtilities
            pGP = New GeoProcessor
            bASO = pGP.AddOutputsToMap
            ' The current setting is saved for the Finally block, and switching it off keeps the
            ' tool outputs below off the map.
            pGP.AddOutputsToMap = False

            Dim ivArrayVariable As IVariantArray
            Dim pResult As IGeoProcessorResult

            Dim GrFdrLoad As String
            Dim GrFdrOutput As String
            ' GrFdrLoad is filled by this call and later serves as the Mosaic target and as the
            ' grid reopened after the loop. GrFdrOutput is the name under which the first basin
            ' grid is written to the temp folder.
            GrFdrOutput = ApConfig.GetUniqueDirName(System.IO.Path.GetTempPath, "GrFdr", GrFdrLoad, "", False, 10000)

            ' The HydroDEM raster sets the cell size, the default raster environment, extent
            ' snapping and the value range used for the raised walls.
            Dim gdsDem As IGeoDataset = DirectCast(apLayers.GetApLayerByTagName("HydroDEM").pLayer, IRasterLayer).Raster
            cellSize = RasterHelper.GetMeanCellSize(gdsDem, exMessage)

            Dim apLayerSinkPolyGrp As ApLayer = apLayers.GetApLayerByTagName("SinkPoly")
            Dim fcSinkPoly As IFeatureClass = DirectCast(apLayerSinkPolyGrp.pLayer, IFeatureLayer).FeatureClass
            ' Each UpdateFieldsIndex call runs before the field lookup so the .index values used
            ' with Value() below match the current table.
            apLayerSinkPolyGrp.Fields.UpdateFieldsIndex(DirectCast(fcSinkPoly, ITable))
            Dim apFieldSinkPolyHydroID As ApField = apLayerSinkPolyGrp.Fields.GetApFieldByTagName("HYDROID")

            Dim apLayerBasinGrp As ApLayer = apLayers.GetApLayerByTagName("GroupBasin")
            Dim fcBasin As IFeatureClass = DirectCast(apLayerBasinGrp.pLayer, IFeatureLayer).FeatureClass
            apLayerBasinGrp.Fields.UpdateFieldsIndex(DirectCast(fcBasin, ITable))
            Dim apFieldBasinIsPitted As ApField = apLayerBasinGrp.Fields.GetApFieldByTagName("ISPITTED")

            Dim apLayerJunctionGrp As ApLayer = apLayers.GetApLayerByTagName("GroupJunction")
            Dim fcJunction As IFeatureClass = DirectCast(apLayerJunctionGrp.pLayer, IFeatureLayer).FeatureClass
            apLayerJunctionGrp.Fields.UpdateFieldsIndex(DirectCast(fcJunction, ITable))
            Dim apFieldJunctionFType As ApField = apLayerJunctionGrp.Fields.GetApFieldByTagName("FTYPE")

            Dim apLayerGrpSinkPoly As ApLayer = apLayers.GetApLayerByTagName("GroupSinkPoly")
            Dim fcGrpSinkPoly As IFeatureClass = DirectCast(apLayerGrpSinkPoly.pLayer, IFeatureLayer).FeatureClass
            apLayerGrpSinkPoly.Fields.UpdateFieldsIndex(DirectCast(fcGrpSinkPoly, ITable))
            Dim apFieldGrpSinkPolyFeatureID As ApField = apLayerGrpSinkPoly.Fields.GetApFieldByTagName("FEATUREID")

            Dim apLayerGrpFdrGrid As ApLayer = apLayers.GetApLayerByTagName("GroupFlowDirGrid")

            Dim pQueryFilter As IQueryFilter
            Dim pFeature As IFeature
            Dim pPntCol As IPointCollection

            Dim pFBuff As IFeatureBuffer
            Dim pSinkFeature As IFeature

            Dim pEnv As IEnvelope
            Dim pEnvMaxExtent As IEnvelope

            Try
                If Not trackcancel Is Nothing Then
                    ' If trackcancel cannot be cast, the exception is swallowed and pStepProg
                    ' stays Nothing, so every progress call below is skipped.
                    pStepProg = DirectCast(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try

            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(gdsDem, exMessage, Nothing)


            ' Get the points from the pits

            pQueryFilter = New QueryFilter
            ' Picks the junctions whose FTYPE field equals SINK. The IDSet selection is kept
            ' because it later feeds the junction descriptor for the bowl step.
            pQueryFilter.WhereClause = apFieldJunctionFType.Name + " = 'SINK'"
            pSelectionSet = fcJunction.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            pSelectionSet.Search(Nothing, False, aCursor)
            pFeature = aCursor.NextFeature
            pPntCol = New Multipoint

            Do Until pFeature Is Nothing
                ' ShapeCopy gives the multipoint its own geometry, independent of the cursor's
                ' feature.
                pPntCol.AddPoint(DirectCast(pFeature.ShapeCopy, IPoint), Missing.Value, Missing.Value)
                pFeature = aCursor.NextFeature
            Loop


            ' Released and set to Nothing here so the Finally block does not release it a second
            ' time.
            If Not aCursor Is Nothing Then
                Marshal.ReleaseComObject(aCursor)
                aCursor = Nothing
            End If

            ' Only get the sink polygons that intersect pit points

            tmpCursor = GDBHelper.SpatialQuery(fcSinkPoly, pPntCol, esriSpatialRelEnum.esriSpatialRelIntersects, nSinkPolys, exMessage)

            pGPUtil2.SetupEditSession(DirectCast(fcGrpSinkPoly, IClass))
            Dim pTable As ITable = DirectCast(fcGrpSinkPoly, ITable)

            Try
                ' Empties GroupSinkPoly before it is refilled. A failed delete stops the run before
                ' any inserts.
                pTable.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                Throw
            End Try
            ' A buffered insert cursor, so rows are written in batches when Flush is called at the
            ' batch limit and after the loop.
            tmpBuffCursor = fcGrpSinkPoly.Insert(True)

            ' Populate Group Sink Poly from the sink polygons

            If Not messages Is Nothing Then
                messages.AddMessage("Creating group sink polygons...")
            End If

            ' Create the step progress
            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                ' One Step is taken per polygon, so with 10 sink polygons MaxRange is 20 and the
                ' bar stops at position 10.
                pStepProg.MaxRange = nSinkPolys * 2
                pStepProg.StepValue = 1
                pStepProg.Message = "Generating group sink polygons..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            pSinkFeature = tmpCursor.NextFeature
            Do Until pSinkFeature Is Nothing

                'Update the trackcancel
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        ' Ends the edit session with True, the same call the outer Catch uses on
                        ' failure, unlike the False used after a completed flush.
                        pGPUtil2.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If

                pFBuff = fcGrpSinkPoly.CreateFeatureBuffer

                pFBuff.Shape = pSinkFeature.ShapeCopy

                ' FEATUREID takes the source polygon's HYDROID, so each group sink can be traced
                ' to the sink polygon it came from.
                pFBuff.Value(apFieldGrpSinkPolyFeatureID.index) = pSinkFeature.Value(apFieldSinkPolyHydroID.index)

                tmpBuffCursor.InsertFeature(pFBuff)

                cBuff += 1

                ' Every 5000 inserts the buffer is flushed and the edit session restarted. With
                ' 12000 polygons, flushes happen after 5000 and 10000, and the last 2000 rows are
                ' written by the flush after the loop.
                If cBuff = 5000 Then
                    tmpBuffCursor.Flush()
                    pGPUtil2.CleanupEditSession(False)
                    pGPUtil2.SetupEditSession(DirectCast(fcGrpSinkPoly, IClass))
                    cBuff = 0
                End If

                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                End If

                pSinkFeature = tmpCursor.NextFeature

            Loop

            If Not pStepProg Is Nothing Then
                pStepProg.Message = ""
                pStepProg.Hide()
            End If

            ' The final flush stores the last partial batch before the edit session is closed.
            tmpBuffCursor.Flush()
            pGPUtil2.CleanupEditSession(False)
            ' Clean up processors

            If Not tmpCursor Is Nothing Then
                ' The cursor variable is reused for the OID scan further down.
                Marshal.ReleaseComObject(tmpCursor)
                tmpCursor = Nothing
            End If

            ivArrayVariable = New ESRI.ArcGIS.esriSystem.VarArray
            ivArrayVariable.Add(apLayerGrpSinkPoly.FullDataPathFC)
            ivArrayVariable.Add("OVERWRITE_NO")

            strMessage = "Assigning HydroID to group sink polygon features"
            messages.AddMessage(strMessage)
            ' The tool runs on the full path of GroupSinkPoly with the OVERWRITE_NO argument,
            ' after the edit session that wrote the rows is closed.
            pResult = pGP.Execute("AssignHydroID_archydro", ivArrayVariable, trackcancel)
            ' Any severity below error counts as success, so warnings do not stop the run.
            If pResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ""
            Else
                exMessage = GDBHelper.ReturnGPMessages(pResult)
                messages.AddError(2, exMessage)
                Return Nothing
            End If


            If Not trackcancel Is Nothing Then
                If trackcancel.Continue = False Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            '------------------------------
            ' Export Sink polygon to Raster
            '------------------------------
            Dim fcDescGrp As IFeatureClassDescriptor
            fcDescGrp = New FeatureClassDescriptor()
            ' The OID field is the value field, so each group sink cell carries its feature's OID,
            ' which the expand step later matches by zone value.
            fcDescGrp.Create(fcGrpSinkPoly, Nothing, fcGrpSinkPoly.OIDFieldName)

            strMessage = "Converting group sink polygons to raster..."
            messages.AddMessage(strMessage)

            Dim pConvertHelper As IRasterConvertHelper
            pConvertHelper = New RasterConvertHelper

            Dim pGrpSinkDataset As IGeoDataset
            pGrpSinkDataset = pConvertHelper.ToRaster1(DirectCast(fcDescGrp, IGeoDataset), "GRID", pRasterAnalysisEnv)

            ' Convert the GroupBasin polygons
            Dim fcDescBasinGrp As IFeatureClassDescriptor
            fcDescBasinGrp = New FeatureClassDescriptor()

            pQueryFilter = New QueryFilter
            ' Builds a where clause of the ISPITTED field name followed by " = 1". This filter
            ' object is reused for the count and the basin search after the bowl step.
            pQueryFilter.WhereClause = apFieldBasinIsPitted.Name + " = " & 1
            fcDescBasinGrp.Create(fcBasin, pQueryFilter, fcBasin.OIDFieldName)

            If Not messages Is Nothing Then
                messages.AddMessage("Converting group basin polygons to raster...")
            End If

            pConvertHelper = New RasterConvertHelper

            Dim dstGrpBasinGrid As IGeoDataset
            dstGrpBasinGrid = pConvertHelper.ToRaster1(DirectCast(fcDescBasinGrp, IGeoDataset), "GRID", pRasterAnalysisEnv)

            '-----------------------------------------------------------------------
            '
            ' Convert the sinks grid to a raster and isolate the flow direction of the polygon
            ' Buffer the sink raster by one cell
            ' Place it in a nodata DEM
            ' Fill everything but buffered flow direction

            If Not trackcancel Is Nothing Then
                If trackcancel.Continue = False Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            ' Add 2 * Max DEM to DEM for the flow direction filling
            Dim demMax As Double = DirectCast(gdsDem, IRasterBandCollection).Item(0).Statistics.Maximum
            ' With a DEM maximum of 1234.7, Int gives 1234 and maxGP becomes (1234 + 1) * 2 =
            ' 2470, a value above every DEM cell.
            maxGP = (Int(demMax) + 1) * 2

            Dim gdsBaseGridS As IGeoDataset
            Dim gdsDEMplusMAX As IGeoDataset
            Dim pMakerOp As IRasterMakerOp = New RasterMakerOp
            gdsBaseGridS = pMakerOp.MakeConstant(maxGP, True)
            Dim pMathOp As IMathOp = New RasterMathOps
            ' Adding maxGP lifts every DEM cell above the original maximum. This raised surface
            ' later forms the wall around each basin.
            gdsDEMplusMAX = pMathOp.Plus(gdsDem, gdsBaseGridS)

            ' Set the processing extent to the extent of the DEM
            pEnvMaxExtent = gdsDem.Extent

            ' Create a buffer in the fill
            ' This might not be necessary at all, since VB already buffers the edges with +1

            pEnvMaxExtent.Expand(cellSize * 3, cellSize * 3, False)

            ' Set up environment analysis values
            apUtilGen.SetAnalysisEnvironment(gdsDem, pEnvMaxExtent)

            ' Minimum flow direction codes
            Dim nullIndexByFDCodes(0) As Integer
            Dim pGeneralizeOp As IGeneralizeOp = New RasterGeneralizeOp
            nullIndexByFDCodes(0) = maxGP
            Dim nullIndexByFD As Object = nullIndexByFDCodes
            pGeneralizeOp.Expand(gdsBaseGridS, 3, nullIndexByFD)

            ' Constant grid for DEM in Cons set to flat maxDEM plus the max depth of this region
            Dim demMaxNoSinksGrid As IGeoDataset
            pMakerOp = New RasterMakerOp
            ' With the numbers above this is 2470 + 1234.7 = 3704.7. False asks for a floating
            ' constant, unlike the integer constant built from maxGP. It replaces DEM NoData cells
            ' during each basin fill.
            demMaxNoSinksGrid = pMakerOp.MakeConstant(maxGP + demMax, False)


            ' Conditional op for DEMplusMax when DEM is null
            Dim pGdsNoDataTrue As IGeoDataset
            ' Gives 1 where the DEM is NoData and 0 elsewhere. It is built once and reused in
            ' every basin iteration.
            pGdsNoDataTrue = DirectCast(New RasterMathOps, ILogicalOp).IsNull(gdsDem)

            ' Map algebra op to take everything in grid A not in grid B BooleanNOT and ERASE

            Dim pMapAlgebraOp As IMapAlgebraOp = New RasterMapAlgebraOpClass

            ' Expand the group sink grid by one cell
            Dim expandOrigGrpSinkDataset As IGeoDataset
            ' The OIDs collected here are the same zone values written by the rasterization with
            ' the OID value field.
            Dim grpSinkOIDs As New System.Collections.Generic.List(Of Integer)
            tmpCursor = fcGrpSinkPoly.Search(Nothing, True)
            pSinkFeature = tmpCursor.NextFeature
            Do Until pSinkFeature Is Nothing
                grpSinkOIDs.Add(pSinkFeature.OID)
                pSinkFeature = tmpCursor.NextFeature
            Loop
            Marshal.ReleaseComObject(tmpCursor)
            tmpCursor = Nothing
            Dim pGeneralizeOp2 As IGeneralizeOp = New RasterGeneralizeOp
            ' Every group sink zone (its OID) is expanded, not only zone 1.
            Dim nullIndexByFD2 As Object = grpSinkOIDs.ToArray()
            ' Each group sink zone grows by one cell. The result masks the bowl step and marks
            ' where the bowl grid wins in the final merge.
            expandOrigGrpSinkDataset = pGeneralizeOp2.Expand(pGrpSinkDataset, 1, nullIndexByFD2)


            Dim fcDescGrpHydroID As IFeatureClassDescriptor
            fcDescGrpHydroID = New FeatureClassDescriptor()
            ' Points from the SINK junction selection, valued by junction OID, feed the bowl flow
            ' direction.
            fcDescGrpHydroID.CreateFromSelectionSet(pSelectionSet, Nothing, fcJunction.OIDFieldName)
            ' Restricts the bowl computation to the expanded group sink cells.
            pRasterAnalysisEnv.Mask = expandOrigGrpSinkDataset
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            messages.AddMessage("Replacing flow direction within the group sink polygons...")

            Dim pBasinSinkFDRgrid As IGeoDataset
            pBasinSinkFDRgrid = RasterHelper.ReturnFlowDirectionBowl(DirectCast(fcDescGrpHydroID, IGeoDataset), expandOrigGrpSinkDataset, debug, exMessage)

            ' The bowl grid is written to the temp folder under the fixed name flowDir128, and the
            ' same dataset is used in the final merge.
            RasterHelper.MakePermanentGrid(pBasinSinkFDRgrid, System.IO.Path.GetTempPath, "flowDir128", True, exMessage)

            '******* Loop sink fill starts here


            ' Get the number of features with IsPitted = 1

            Dim numMsgs As Integer
            ' pQueryFilter still holds the pitted-basin clause here, so the count and the search
            ' below cover the same features.
            numMsgs = fcBasin.FeatureCount(pQueryFilter)
            If numMsgs = 0 Then
                exMessage = "There are no pitted GroupBasin features to process (i.e. having " & pQueryFilter.WhereClause & ")."
                exMessage += vbCrLf & "Output GroupFdr and GroupFil are identical to the input grids and have not been generated."
                ' The GroupSinkPoly rows and the flowDir128 grid written earlier stay in place
                ' when this early return is taken.
                Return exMessage
            End If

            basinCursor = fcBasin.Search(pQueryFilter, False)
            aFeature = basinCursor.NextFeature

            ' Create the step progress

            If numMsgs > 1 Then
                ' Progress is shown only for more than one basin. As in the copy loop, one step is
                ' taken per item against a range of twice the count.
                If Not pStepProg Is Nothing Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = numMsgs * 2
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Filling non terminal sinks in Group Basins..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Filling non terminal sinks in Group Basins for " & numMsgs & " feature(s)...")
            End If

            Dim ctrFeatureSink As Integer = 0
            Do Until aFeature Is Nothing

                'Update the trackcancel
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ctrFeatureSink += 1

                ' Get the feature extent 
                pEnv = aFeature.Extent
                ' Pads the extent by three cells on each side, for example 30 map units with 10 m
                ' cells. The DEM is the snap raster.
                pEnv.Expand(cellSize * 3, cellSize * 3, False)
                pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnv, gdsDem)
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                ' Create query filter for this feature only
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = fcBasin.OIDFieldName & " = " & aFeature.OID
                fcDescBasinGrp = New FeatureClassDescriptor()
                ' A descriptor limited to this one basin, valued by OID, so its raster holds this
                ' basin's OID, which the expand targets.
                fcDescBasinGrp.Create(fcBasin, pQueryFilter, fcBasin.OIDFieldName)
                ' Convert the basin to a raster

                Dim pTmpOrigGrpSinkDataset As IGeoDataset = pConvertHelper.ToRaster1(DirectCast(fcDescBasinGrp, IGeoDataset), "GRID", pRasterAnalysisEnv)
                ' The basin-only mask applies while the basin raster is expanded, then is replaced
                ' by the expanded version.
                pRasterAnalysisEnv.Mask = pTmpOrigGrpSinkDataset
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
                ' expand by three cells from the basin boundary

                Dim pExpandTmpOrigGrpSinkDataset As IGeoDataset

                Dim pGeneralizeOp3 As IGeneralizeOp = New RasterGeneralizeOp
                Dim varGrpPolysink(0) As Integer
                varGrpPolysink(0) = aFeature.OID
                Dim GPsinkArr As Object = varGrpPolysink
                ' Grows this basin's zone by three cells, matching the extent padding. The
                ' expanded zone becomes the mask for the fill, which leaves a ring around the
                ' basin.
                pExpandTmpOrigGrpSinkDataset = pGeneralizeOp3.Expand(pTmpOrigGrpSinkDataset, 3, GPsinkArr)
                pRasterAnalysisEnv.Mask = pExpandTmpOrigGrpSinkDataset
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                ' Fill the group basin with the original sink removed in flow direction
                ' Fill the flow direction grid from a DEM that has a huge value currently only for the extents
                ' of the group sink polygon of interest

                'Fill the DEM
                Dim PolyOrigCellRowsNotNull As IGeoDataset

                ' everything outside the sinks grid
                Dim pGdsSinkIsNull As IGeoDataset = DirectCast(New RasterMathOps, ILogicalOp).IsNull(pTmpOrigGrpSinkDataset)

                Dim pConditionalOp As IConditionalOp = New RasterConditionalOp

                ' Inside the basin the original DEM is kept; in the surrounding ring the DEM plus
                ' maxGP is used, so the ring stands above every basin cell.
                PolyOrigCellRowsNotNull = pConditionalOp.Con(pGdsSinkIsNull, gdsDEMplusMAX, gdsDem)
                Dim PolyOrigCellRowsIsNull As IGeoDataset

                ' Where the DEM itself is NoData, the flat demMax plus maxGP value is used
                ' instead.
                PolyOrigCellRowsIsNull = pConditionalOp.Con(pGdsNoDataTrue, demMaxNoSinksGrid, PolyOrigCellRowsNotNull)
                Dim PolySelectCellRowsNull As IGeoDataset
                ' Where the cell is outside the basin, this takes the basin raster, which is
                ' NoData there; inside, it takes the group sink raster. The result has values only
                ' in cells that are in both the basin and a group sink.
                PolySelectCellRowsNull = pConditionalOp.Con(pGdsSinkIsNull, pTmpOrigGrpSinkDataset, pGrpSinkDataset)
                Dim pLogicalOpSink As ILogicalOp = New RasterMathOps
                Dim PolySelectCellRowsNotNull As IGeoDataset
                ' Gives 0 for basin cells inside a group sink and 1 for all other cells under the
                ' mask.
                PolySelectCellRowsNotNull = pLogicalOpSink.IsNull(PolySelectCellRowsNull)
                Dim pGdsNoDataNotTrue As IGeoDataset
                pGdsNoDataNotTrue = pLogicalOpSink.BooleanNot(PolySelectCellRowsNotNull)
                Dim gdsSinkANDNotNULL As IGeoDataset
                ' SetNull turns the basin cells inside a group sink into NoData, so Fill works on
                ' the surface with those cells removed.
                gdsSinkANDNotNULL = pConditionalOp.SetNull(pGdsNoDataNotTrue, PolyOrigCellRowsIsNull)

                Dim pHydroOp As IHydrologyOp = New RasterHydrologyOp
                Dim tempFillRas As IGeoDataset
                tempFillRas = pHydroOp.Fill(gdsSinkANDNotNULL)  ' Using the entire DEM takes much more time than the fill
                'and not necessary for this purpose

                Dim gdsFillSink As IGeoDataset
                ' Cells not inside a group sink take the filled surface, while group sink cells
                ' inside the basin keep their original DEM elevations.
                gdsFillSink = pConditionalOp.Con(PolySelectCellRowsNotNull, tempFillRas, gdsDem)

                Dim outFlowDirSink As IGeoDataset = pHydroOp.FlowDirection(gdsFillSink, False, False)

                ' This doesn't work because it assigns the previous flow direction, rather than 0
                ' We need to update 0 to the previous flow direction before merging.

                Dim FDRcommand As String
                ' we need to update the flow direction grid to the lastest flow direction

                Dim tmpFileName As String = System.IO.Path.GetTempFileName()
                ' GetTempFileName creates an empty file. Only its base name is used, as a unique
                ' grid name, and the file is deleted after the grid is removed.
                FDRcommand = System.IO.Path.GetFileNameWithoutExtension(tmpFileName)

                ' Clips the flow direction to this basin: outside it, the condition selects the
                ' basin raster, which is NoData there.
                outFlowDirSink = pConditionalOp.Con(pGdsSinkIsNull, pTmpOrigGrpSinkDataset, outFlowDirSink)

                RasterHelper.MakePermanentGrid(outFlowDirSink, System.IO.Path.GetTempPath, FDRcommand, True, exMessage)

                ' The first basin creates the mosaic grid under GrFdrOutput. Each later basin is
                ' mosaicked into GrFdrLoad, with the FIRST rule for overlapping cells.
                If ctrMerge = 0 Then
                    Dim pOutGrid As IGeoDataset
                    pOutGrid = outFlowDirSink
                    RasterHelper.MakePermanentGrid(pOutGrid, System.IO.Path.GetTempPath, GrFdrOutput, True, exMessage)
                Else
                    ivArrayVariable = New VarArray
                    ivArrayVariable.Add(System.IO.Path.GetTempPath & FDRcommand)
                    ivArrayVariable.Add(GrFdrLoad)

                    ivArrayVariable.Add("FIRST")

                    pResult = pGP.Execute("Mosaic_management", ivArrayVariable, Nothing)

                    If pResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                        exMessage = ""
                    Else
                        exMessage = GDBHelper.ReturnGPMessages(pResult)
                        messages.AddError(2, exMessage)
                        Return Nothing
                    End If

                End If
                ' Counted only after the write or mosaic has returned without an error.
                ctrMerge += 1
                ivArrayVariable = New VarArray
                ivArrayVariable.Add(System.IO.Path.GetTempPath & FDRcommand)

                ' Removes this basin's temp grid once it has been copied or mosaicked, then the
                ' empty placeholder file.
                pResult = pGP.Execute("Delete_management", ivArrayVariable, Nothing)
                System.IO.File.Delete(tmpFileName)

                If numMsgs > 1 Then
                    If Not pStepProg Is Nothing Then
                        pStepProg.Step()
                    End If
                End If

                ' Pumps UI messages and forces collection and finalization each iteration, so the
                ' COM raster objects made for this basin are released before the next one.
                System.Windows.Forms.Application.DoEvents()
                GC.Collect()
                GC.WaitForPendingFinalizers()

                aFeature = basinCursor.NextFeature
            Loop

            If Not pStepProg Is Nothing Then
                pStepProg.Message = ""
                pStepProg.Hide()
            End If

            '**** Loop sink fill ends here
            If Not basinCursor Is Nothing Then
                Marshal.ReleaseComObject(basinCursor)
                basinCursor = Nothing
            End If

            Dim pFLOrigDirGrid As IGeoDataset

            ' Turn the No Data data in the buffered sinks grid into floating raster file substituting in the original DEM elevations

            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(gdsDem, exMessage, Nothing)
            ' Resets the environment to the whole DEM and masks it with the DEM, so the final
            ' merge covers the DEM footprint again.
            pRasterAnalysisEnv.Mask = gdsDem
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            Dim pLogicOp As ILogicalOp = New RasterMathOps

            Dim pConditionalOp2 As IConditionalOp = New RasterConditionalOp
            Dim outBasinsFDRIntMERGE As IGeoDataset

            ' Reopens the grid built from all basins under GrFdrLoad.
            pFLOrigDirGrid = pGPUtil2.OpenRasterDatasetFromString(GrFdrLoad)
            Dim gdsSinksIsNull As IGeoDataset = pLogicOp.IsNull(pFLOrigDirGrid)

            ' create the original flow direction grid converted to ints
            Dim pOrigFlowDirGrid As IGeoDataset
            ' Flow direction of the unmodified DEM, used as the fallback for cells that no pitted
            ' basin covered.
            pOrigFlowDirGrid = DirectCast(New RasterHydrologyOp, IHydrologyOp).FlowDirection(gdsDem, False, False)

            ' Convert the no data cells of the filled group sink raster to the values from the original
            ' flow direction grid
            outBasinsFDRIntMERGE = pConditionalOp2.Con(gdsSinksIsNull, pOrigFlowDirGrid, pFLOrigDirGrid)

            ' Gives 1 outside the one-cell-expanded group sink zones.
            Dim gdsMergeGrpSinkSinkFDRIntMERGENosink As IGeoDataset = pLogicOp.IsNull(expandOrigGrpSinkDataset)

            If Not messages Is Nothing Then
                messages.AddMessage("Replacing flow direction in group sink polygons...")
            End If

            ' Inside the expanded group sink zones the bowl grid replaces the basin results;
            ' elsewhere the merged grid is kept.
            outBasinsFDRIntMERGE = pConditionalOp2.Con(gdsMergeGrpSinkSinkFDRIntMERGENosink, outBasinsFDRIntMERGE, pBasinSinkFDRgrid)


            ' Convert the result to integer from float, preserving the value
            If Not messages Is Nothing Then
                messages.AddMessage("Generating integer GroupFdr grid...")
            End If
            Dim pMathOp2 As IMathOp
            pMathOp2 = New RasterMathOps
            Dim pOutputFilled As IGeoDataset
            ' Int truncates toward whole values, and flow direction codes are whole numbers, so
            ' the values are kept unchanged.
            pOutputFilled = pMathOp2.Int(outBasinsFDRIntMERGE)

            If Not messages Is Nothing Then
                messages.AddMessage("Storing GroupFdr on disk...")
            End If

            Dim GrFdrgdbPath As String

            ' Name and make permanent the new GroupFdr grid
            GDBHelper.GetApLayerFullPath(apLayerGrpFdrGrid, GrFdrgdbPath)
            ' Written into the GroupFlowDirGrid layer's workspace under that layer's name.
            RasterHelper.MakePermanentGrid(pOutputFilled, GrFdrgdbPath, apLayerGrpFdrGrid.Name, True, exMessage)

            If Not trackcancel Is Nothing Then
                If trackcancel.Continue = False Then
                    exMessage = "Operation cancelled by the user!"
                    ' A cancel at this point returns Nothing even though GroupFdr has already been
                    ' stored.
                    Return Nothing
                End If
            End If

            Return "Group terrain processing successfully completed!"

        Catch ex As Exception
            ' The edit session is closed with True whatever stage the failure came from.
            pGPUtil2.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases only the cursors still held; those released earlier were set to Nothing and
            ' are skipped.
            If Not aCursor Is Nothing Then
                Marshal.ReleaseComObject(aCursor)
                aCursor = Nothing
            End If
            If Not tmpCursor Is Nothing Then
                Marshal.ReleaseComObject(tmpCursor)
                tmpCursor = Nothing
            End If
            If Not tmpBuffCursor Is Nothing Then
                Marshal.ReleaseComObject(tmpBuffCursor)
                tmpBuffCursor = Nothing
            End If
            If Not basinCursor Is Nothing Then
                Marshal.ReleaseComObject(basinCursor)
                basinCursor = Nothing
            End If


            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            If Not pGP Is Nothing Then
                ' Restores the AddOutputsToMap value saved at the start.
                pGP.AddOutputsToMap = bASO
            End If

            If Not pRasterAnalysisEnv Is Nothing Then
                ' Clears the mask and reapplies the environment, so later raster work does not
                ' inherit this method's mask.
                pRasterAnalysisEnv.Mask = Nothing
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
                Marshal.ReleaseComObject(pRasterAnalysisEnv)
                pRasterAnalysisEnv = Nothing
            End If


            ' A final pump and forced collection release the remaining COM wrappers created during
            ' the run.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Function

End Class
