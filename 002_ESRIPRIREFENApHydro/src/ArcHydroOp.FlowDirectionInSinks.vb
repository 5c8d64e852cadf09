' Two shared steps of a sink-handling hydrology workflow, each driving ArcGIS Spatial Analyst
' through a GeoProcessor and raster operator objects, reading inputs from ApLayers by tag name.
' SinkPreScreen derives flow direction and sinks from the RawDEM layer, measures each sink's
' drainage area in cells and fills only sinks whose area is at or below a cutoff, writing the
' result under the PreFillDEM layer's name. AdjustFlowDirectioninSinks takes the sink point and
' polygon grids and overwrites the flow direction grid inside sink polygons with a bowl-shaped
' direction, writing the DerangedFlowDir grid. Both report progress through IGPMessages, return a
' status string and put the geoprocessor settings back in Finally.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Partial Public Class ArcHydroOp


#Region "Helper Functions Added for Refactoring"


    ''' <summary>
    ''' Replaces flow direction inside sink polygons and writes the integer result to the
    ''' DerangedFlowDir layer path. Returns a success string, the cancel message, the exception
    ''' text, or Nothing if cancelled before any work starts; exMessage carries the reason in each
    ''' non-success case.
    ''' </summary>
    Public Shared Function AdjustFlowDirectioninSinks(ByVal apLayers As ApLayers, _
                                      ByVal debug As Integer, _
                                      ByRef trackcancel As ITrackCancel, _
                                      ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim gp As GeoProcessor
        Dim dOldAddOutputsToMapstate As Boolean
        Dim dOldOverwriteOutput As Boolean
        Dim pEnvOrig As String
        Dim pSnapRasterOrig As String
        Try

            Dim pGPUtilities2 As IGPUtilities2 = New GPUtilitiesClass
            Dim apUtils As New ApUtilsGen
            gp = New GeoProcessorClass
            ' The original AddOutputsToMap and OverwriteOutput values are kept so Finally can put
            ' them back after the tools run.
            dOldAddOutputsToMapstate = gp.AddOutputsToMap
            dOldOverwriteOutput = gp.OverwriteOutput

            ' Intermediate rasters are overwritten on each run, and none of them are added to the
            ' map.
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True

            Dim pFlowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pFlowDirGridGeoDataset As IGeoDataset = CType(CType(pFlowDirGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim pDerangedFlowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("DerangedFlowDir")
            Dim pSinkPointGridLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPointGrid")
            Dim pSinkPolyGridLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPolyGrid")

            Dim pSinkPolyGridGeoDataset As IGeoDataset = CType(CType(pSinkPolyGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            ' Workspace prefix for the intermediate rasters; names are appended directly to it, so
            ' it must end with whatever separator the path needs.
            Dim sinkWshGeo As String = RasterHelper.GetTempRasterWorkspace("")

            Dim FlowDirFinal As String

            'setting environment
            pEnvOrig = CStr(gp.GetEnvironmentValue("Extent"))
            Dim pVarArray As IVariantArray

            ' Extent string in the "XMin YMin XMax YMax" order the Extent environment expects,
            ' taken from the flow direction grid so every tool output lines up with it.
            Dim strExtent As String = pFlowDirGridGeoDataset.Extent.XMin & " " & pFlowDirGridGeoDataset.Extent.YMin _
                                            & " " & pFlowDirGridGeoDataset.Extent.XMax & " " & pFlowDirGridGeoDataset.Extent.YMax
            Dim sinkExtent As String = pSinkPolyGridGeoDataset.Extent.XMin & " " & pSinkPolyGridGeoDataset.Extent.YMin _
                                            & " " & pSinkPolyGridGeoDataset.Extent.XMax & " " & pSinkPolyGridGeoDataset.Extent.YMax

            gp.SetEnvironmentValue("Extent", strExtent)

            pSnapRasterOrig = CStr(gp.GetEnvironmentValue("SnapRaster"))
            ' Snapping to the flow direction grid keeps cell edges aligned, so the Con below can
            ' combine the new values with the original grid cell for cell.
            gp.SetEnvironmentValue("SnapRaster", pFlowDirGridLayer.FullDataPathFC)

            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    ' A cancel at this point returns Nothing; the later cancel checks return the
                    ' message text instead.
                    AdjustFlowDirectioninSinks = Nothing
                    Return AdjustFlowDirectioninSinks
                End If
            End If

            ' Lets pending UI messages run and finalizes unreferenced objects before the long
            ' raster work begins.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not (messages Is Nothing) Then
                messages.AddMessage("Bowling sinks " & Now.ToString)
            End If
            ' Builds the bowl-shaped flow direction from the sink points and polygons; the string
            ' it returns is used below as the raster to take inside sinks.
            FlowDirFinal = RasterHelper.ReturnFlowDirectionBowlGP(pSinkPointGridLayer.FullDataPathFC, pSinkPolyGridLayer.FullDataPathFC, debug, exMessage, sinkWshGeo)
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    AdjustFlowDirectioninSinks = exMessage
                    Return AdjustFlowDirectioninSinks
                End If
            End If

            ' IsNull marks cells outside every sink polygon with 1 and cells inside a sink polygon
            ' with 0.
            pVarArray = New VarArray
            pVarArray.Add(pSinkPolyGridLayer.FullDataPathFC)
            pVarArray.Add(sinkWshGeo & "condGeo")
            gp.Execute("IsNull_sa", pVarArray, trackcancel)

            If Not (messages Is Nothing) Then
                messages.AddMessage("Replacing flow direction within the sinks " & Now.ToString)
            End If
            ' Con keeps the original flow direction where condgeo is 1 (outside sinks) and takes
            ' the bowl flow direction where it is 0, so only cells within sinks change.
            pVarArray = New VarArray
            pVarArray.Add(sinkWshGeo & "condgeo")
            pVarArray.Add(pFlowDirGridLayer.FullDataPathFC)
            pVarArray.Add(sinkWshGeo & "flowDirFinal")
            pVarArray.Add(FlowDirFinal)

            gp.Execute("Con_sa", pVarArray, trackcancel)

            ' Int converts the combined raster to integer values and writes it to the
            ' DerangedFlowDir layer's own path.
            pVarArray = New VarArray
            pVarArray.Add(sinkWshGeo & "flowDirFinal")
            pVarArray.Add(pDerangedFlowDirGridLayer.FullDataPathFC)
            gp.Execute("Int_sa", pVarArray, trackcancel)

            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    AdjustFlowDirectioninSinks = exMessage
                    Return AdjustFlowDirectioninSinks
                End If
            End If

            AdjustFlowDirectioninSinks = "Adjust Flow Direction in Sinks successfully completed!"

            Return AdjustFlowDirectioninSinks

        Catch ex As Exception
            exMessage = ex.ToString
            AdjustFlowDirectioninSinks = exMessage
            Return AdjustFlowDirectioninSinks
        Finally

            ' Restores the output flags and the Extent and SnapRaster environment values read at
            ' the start, on success, cancel and error alike.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = dOldAddOutputsToMapstate
                gp.OverwriteOutput = dOldOverwriteOutput
                gp.SetEnvironmentValue("Extent", pEnvOrig)
                gp.SetEnvironmentValue("SnapRaster", pSnapRasterOrig)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills every sink whose drainage area is at or below preScreenArea and leaves larger sinks
    ''' open, then saves the DEM under the PreFillDEM layer's name. Returns "n out of m sinks
    ''' prefilled!" on success, a message on cancel or failure, or Nothing when the first VAT build
    ''' fails or no sink exists.
    ''' </summary>
    Public Shared Function SinkPreScreen(ByVal apLayers As ApLayers, ByVal preScreenArea As Double, ByVal debug As Integer, _
                                        ByRef trackcancel As ITrackCancel, _
                                        ByRef messages As IGPMessages, ByRef exMessage As String) As String
        'Need a Gp tool to prefill small sink for DEM for 1 sink polygon
        ' set the number of cells and compare sinks with cells smaller than that number
        'comparing cell numbers instead of area

        Dim apUtils As New ApUtilsGen
        ' Analysis environment built from the raw DEM; its OutWorkspace holds every intermediate
        ' grid, and Finally clears its mask and releases it.
        Dim rasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim outputWorkSpace As String
        Dim gp As IGeoProcessor
        Dim dOldAddOutputsToMapstate As Boolean
        Dim dOldOverwriteOutput As Boolean

        Try
            Dim pGPUtilities2 As IGPUtilities2 = New GPUtilitiesClass
            Dim rawDEMGeo As IGeoDataset
            Dim taudemIn As IGeoDataset
            Dim flowDirGeo As IGeoDataset
            Dim sinkGeo As IGeoDataset
            Dim prefillDemGeo As IGeoDataset
            Dim demFillGeo As IGeoDataset
            Dim sinkWatershedGeo As IGeoDataset
            Dim sinkWshGeoGreater As IGeoDataset
            Dim sinkCondGeo As IGeoDataset
            Dim sinkScreenGeo As IGeoDataset
            Dim isNullGeo As IGeoDataset
            Dim notIsNullGeo As IGeoDataset

            Dim rawDem As ApLayer
            Dim sinkPointGrid As ApLayer
            Dim sinkPolyGrid As ApLayer
            Dim prefillDemGrid As ApLayer
            Dim sinkWatershedGrid As IGeoDataset
            Dim demFillScreenGeo As IGeoDataset

            Dim cellSize As Double
            Dim sinkCutoff As Long

            'set geoprocessor 
            gp = New GeoProcessorClass
            dOldAddOutputsToMapstate = gp.AddOutputsToMap
            dOldOverwriteOutput = gp.OverwriteOutput

            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True

            'Make sure analysis environment is properly set
            rawDem = apLayers.GetApLayerByTagName("RawDEM")
            rawDEMGeo = CType(CType(rawDem.pLayer, IRasterLayer).Raster, IGeoDataset)
            prefillDemGrid = apLayers.GetApLayerByTagName("PreFillDEM")
            sinkPointGrid = apLayers.GetApLayerByTagName("Sink")

            ' Resets the default raster analysis environment based on the raw DEM, so the operator
            ' objects below work on the DEM's extent and cells.
            rasterAnalysisEnv = APHydro.RasterHelper.SetNewDefaultEnvironment(rawDEMGeo, exMessage, Nothing)

            cellSize = RasterHelper.GetMeanCellSize(rawDEMGeo, exMessage)
            ' Drainage area threshold converted to a cell count; e.g. preScreenArea 1000000 with
            ' 30-unit cells gives 1000000 / 900 = 1111.1, and CLng rounds it to 1111.
            sinkCutoff = CLng(preScreenArea / (cellSize ^ 2))

            'Compute flow direction
            Dim HydOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
            HydOp = New RasterHydrologyOp

            If Not (messages Is Nothing) Then messages.AddMessage("Computing flow direction from DEM")
            ' Flow direction of the unfilled DEM, requesting neither a drop raster nor forced
            ' outward flow at the edges.
            flowDirGeo = HydOp.FlowDirection(rawDEMGeo, False, False)
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    SinkPreScreen = exMessage
                    Return SinkPreScreen
                End If
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Computing sinks")
            ' Sink grid labels each sink cell group with its own ID and leaves other cells NoData;
            ' it serves both as watershed seeds and in the BooleanOr below.
            sinkGeo = HydOp.Sink(flowDirGeo)
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    SinkPreScreen = exMessage
                    Return SinkPreScreen
                End If
            End If

            ' outputWorkSpace is passed here with the PreFillDEM layer; it is later the folder for
            ' the sink grid and the final prefilled DEM.
            GDBHelper.GetApLayerFullPath(prefillDemGrid, outputWorkSpace)

            Dim sinkGeoName As String = "sinkGeo"

            ' An existing "sinkGeo" raster is deleted if possible, otherwise a unique name is
            ' taken, so MakePermanentGrid never collides with an older run.
            Dim sinkGeoDataset As IDataset = CType(apUtils.GetDatasetByName(0, "", "", sinkGeoName, esriDatasetType.esriDTRasterDataset, rasterAnalysisEnv.OutWorkspace), IDataset)

            If Not sinkGeoDataset Is Nothing Then
                If sinkGeoDataset.CanDelete Then
                    sinkGeoDataset.Delete()
                Else
                    sinkGeoName = apUtils.GetUniqueName(sinkGeoName, rasterAnalysisEnv.OutWorkspace.PathName)
                End If
            End If
            Dim sinkGeoRaster As IRasterDataset = RasterHelper.MakePermanentGrid(sinkGeo, rasterAnalysisEnv.OutWorkspace.PathName, sinkGeoName, True, exMessage)
            ' The VAT must exist for the sink grid; on failure the function exits and returns
            ' Nothing, with the reason in exMessage.
            Dim successBuildVAT As Boolean = RasterHelper.BuildVATNew(sinkGeoRaster.CompleteName, exMessage)
            If successBuildVAT = False Then
                If Not (messages Is Nothing) Then
                    messages.AddMessage("Building VAT failed for " & sinkGeoRaster.CompleteName)
                End If
                exMessage = "Building VAT failed for " & sinkGeoRaster.CompleteName
                Exit Function
            End If

            ' Statistics stay invalid after Recalculate only when the sink grid holds no values,
            ' meaning no sink exists; the function then exits and returns Nothing.
            Dim rasterStats As ESRI.ArcGIS.DataSourcesRaster.IRasterStatistics = RasterHelper.GetRasterStatistics(sinkGeo, exMessage)
            If Not rasterStats.IsValid Then
                rasterStats.Recalculate()
                If Not rasterStats.IsValid Then
                    If Not (messages Is Nothing) Then
                        messages.AddMessage("No sink identified in this grid.")
                    End If
                    Exit Function
                End If
            End If

            'run watershed on sink grid
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    SinkPreScreen = exMessage
                    Return SinkPreScreen
                End If
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Computing drainage area for sinks")
            ' Watershed grows a zone from each sink along flowDirGeo, so each zone's VAT Count is
            ' the sink's drainage area in cells.
            sinkWatershedGeo = HydOp.Watershed(flowDirGeo, sinkGeo)
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    SinkPreScreen = exMessage
                    Return SinkPreScreen
                End If
            End If

            Dim sinkWshGeoName As String = "sinkWsh"

            Dim sinkWshGeoDataset As IDataset = CType(apUtils.GetDatasetByName(0, "", "", sinkWshGeoName, esriDatasetType.esriDTRasterDataset, rasterAnalysisEnv.OutWorkspace), IDataset)

            ' Both "sinkWsh" and "sinkWsh1" are deleted when possible; any delete error falls back
            ' to a unique name instead of overwriting.
            If Not sinkWshGeoDataset Is Nothing Then
                If sinkWshGeoDataset.CanDelete Then
                    Try
                        sinkWshGeoDataset.Delete()
                        sinkWshGeoDataset = CType(apUtils.GetDatasetByName(0, "", "", sinkWshGeoName & "1", esriDatasetType.esriDTRasterDataset, rasterAnalysisEnv.OutWorkspace), IDataset)
                        If sinkWshGeoDataset.CanDelete Then
                            Try
                                sinkWshGeoDataset.Delete()
                            Catch exDeleteNext As Exception
                            End Try
                        End If
                    Catch ex1 As Exception
                        sinkWshGeoName = apUtils.GetUniqueName(sinkWshGeoName, rasterAnalysisEnv.OutWorkspace.PathName)
                    End Try
                Else
                    sinkWshGeoName = apUtils.GetUniqueName(sinkWshGeoName, rasterAnalysisEnv.OutWorkspace.PathName)
                End If
            End If

            Dim sinkWshRaster As IRasterDataset = RasterHelper.MakePermanentGrid(sinkWatershedGeo, rasterAnalysisEnv.OutWorkspace.PathName, sinkWshGeoName, True, exMessage)

            ' The watershed VAT provides the Count field read by the query filter and by the
            ' Lookup below.
            successBuildVAT = RasterHelper.BuildVATNew(sinkWshRaster.CompleteName, exMessage)
            If successBuildVAT = False Then
                If Not (messages Is Nothing) Then
                    messages.AddMessage("Building VAT failed for " & sinkWshRaster.CompleteName)
                End If
                exMessage = "Building VAT failed for " & sinkWshRaster.CompleteName
                Return exMessage
            End If
            If Not (trackcancel Is Nothing) Then
                If (trackcancel.Continue = False) Then
                    exMessage = "Operation cancelled by the user!"
                    SinkPreScreen = exMessage
                    Return SinkPreScreen
                End If
            End If

            Dim sinkWatershedRaster As IRaster = sinkWshRaster.CreateDefaultRaster
            rasterStats = RasterHelper.GetRasterStatistics(sinkWatershedRaster, exMessage)
            If Not rasterStats.IsValid Then
                rasterStats.Recalculate()
                If Not rasterStats.IsValid Then
                    exMessage = "No sink watershed identified for the sinks."
                    Return exMessage
                End If
            End If

            ' The attribute table of the first band is the VAT built above; if it can't be opened
            ' the function returns an explanatory message.
            Dim sinkWatershedRasterBand As IRasterBand = CType(sinkWatershedRaster, IRasterBandCollection).Item(0)
            'build query table for drainage area
            Dim sinkWshTable As ITable
            Try
                sinkWshTable = sinkWatershedRasterBand.AttributeTable()
            Catch ex As Exception
                'can't open the attribute table
                exMessage = "BUILD VAT may have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                Return exMessage
            End Try

            Dim sinkWshQueryFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

            'find sinks with drainage area greater than the specified area
            sinkWshQueryFilter.WhereClause = "Count > " & sinkCutoff

            Dim totalSinks As Long = sinkWshTable.RowCount(Nothing)
            Dim sinksLessThanCutoff As Long = sinkWshTable.RowCount(sinkWshQueryFilter)
            ' Sinks at or below the cutoff, i.e. the ones that get filled; e.g. 10 watershed rows
            ' with 3 above the cutoff gives 7.
            Dim totalSinksFilled As Long = totalSinks - sinksLessThanCutoff

            'process part of sinks
            Dim mathOp As ILogicalOp = CType(New RasterMathOps, ILogicalOp)
            Dim condOp As IConditionalOp = CType(New RasterConditionalOp, IConditionalOp)

            Dim reclassOp As IReclassOp = New RasterReclassOp
            Dim rasterMakerOp As IRasterMakerOp = New RasterMakerOp

            Dim sinkWshCond As IGeoDataset
            Dim sinkWshGreater As IGeoDataset
            Dim sinkWshGreaterOr As IGeoDataset
            Dim sinkWshGreaterNull As IGeoDataset
            Dim notIsNull As IGeoDataset
            Dim demMaskGrid As IGeoDataset
            Dim demFillMasked As IGeoDataset
            Dim demFillMaskRelease As IGeoDataset
            Dim demFillScreen As IGeoDataset
            Dim greaterThan As IGeoDataset
            Dim cutOffGeo As IGeoDataset

            'process only a fraction of sinks
            'reclassify the sink watershed grid based on the row count
            sinkWshGreater = reclassOp.Lookup(CType(sinkWatershedRaster, IGeoDataset), "Count")
            cutOffGeo = rasterMakerOp.MakeConstant(CDbl(sinkCutoff), True)

            ' Partial filling is needed only if at least one sink exceeds the cutoff; otherwise
            ' the Else branch fills the whole DEM.
            If (sinkWshTable.RowCount(sinkWshQueryFilter) > 0) Then
                ' 1 where the drainage area is at or below the cutoff, 0 where it is larger.
                sinkWshCond = mathOp.LessThanEqual(sinkWshGreater, cutOffGeo)

                Dim vArray As IVariantArray = New VarArray
                vArray.Add(sinkWshCond)
                vArray.Add(sinkWshCond)
                vArray.Add(rasterAnalysisEnv.OutWorkspace.PathName & "sinkwshcon")

                ' SetNull with the same raster as condition and value turns the small-area cells
                ' (value 1) into NoData and keeps 0 on large-area cells.
                gp.Execute("SetNull_sa", vArray, Nothing)
                sinkWshGreaterNull = pGPUtilities2.OpenRasterDatasetFromString(rasterAnalysisEnv.OutWorkspace.PathName & "sinkwshcon").CreateDefaultRaster

                ' BooleanOr yields NoData where either input is NoData, so sinkCondGeo keeps a
                ' value of 1 only at sink cells whose watershed exceeds the cutoff.
                sinkCondGeo = mathOp.BooleanOr(sinkWshGreaterNull, sinkGeo)

                'set mask based on the not_is_null
                isNullGeo = mathOp.IsNull(sinkCondGeo)
                ' notIsNullGeo is 1 at those large sinks and 0 everywhere else.
                notIsNullGeo = mathOp.BooleanNot(isNullGeo)

                RasterHelper.MakePermanentGrid(notIsNullGeo, rasterAnalysisEnv.OutWorkspace.PathName, "notisdbnull", True, exMessage)
                'set only part of the cells in the DEM with drainage area less than the threshold, rest cells are null 

                vArray = New VarArray
                vArray.Add(notIsNullGeo)
                vArray.Add(rawDEMGeo)
                vArray.Add(rasterAnalysisEnv.OutWorkspace.PathName & "demMaskGeo")

                ' The DEM with NoData punched into the large sinks; the fill below treats those
                ' holes as outlets, so these sinks and their contributing areas are not raised.
                gp.Execute("SetNull_sa", vArray, Nothing)
                demMaskGrid = pGPUtilities2.OpenRasterDatasetFromString(rasterAnalysisEnv.OutWorkspace.PathName & "demMaskGeo").CreateDefaultRaster

                ' The mask restricts the fill to the DEM cells that are not holes; it must be
                ' switched back to the raw DEM before the Con below.
                rasterAnalysisEnv.Mask = demMaskGrid
                rasterAnalysisEnv.SetAsNewDefaultEnvironment()

                'estimate the number of sinks need to be pre-filled
                If Not (trackcancel Is Nothing) Then
                    If (trackcancel.Continue = False) Then
                        exMessage = "Operation cancelled by the user!"
                        SinkPreScreen = exMessage
                        Return SinkPreScreen
                    End If
                End If

                If Not messages Is Nothing Then
                    messages.AddMessage("Filling the sinks with drainage area less than " & preScreenArea & "...")
                End If

                ' Fill without a z limit, so every remaining sink in the masked DEM is filled
                ' completely.
                demFillMasked = HydOp.Fill(demMaskGrid, System.Reflection.Missing.Value)

                If Not (trackcancel Is Nothing) Then
                    If (trackcancel.Continue = False) Then
                        exMessage = "Operation cancelled by the user!"
                        SinkPreScreen = exMessage
                        Return SinkPreScreen
                    End If
                End If

                'create the condGetGeo from pre-filled grid, anamask = rift_mask_grid
                rasterAnalysisEnv.Mask = rawDEMGeo
                rasterAnalysisEnv.SetAsNewDefaultEnvironment()

                ' Con takes the filled value where notIsNullGeo is 0 and the raw DEM value at the
                ' large sink cells, giving a full DEM with only those sinks left open.
                vArray = New VarArray
                vArray.Add(notIsNullGeo)
                vArray.Add(demFillMasked)
                vArray.Add(rasterAnalysisEnv.OutWorkspace.PathName & "screenFill")
                vArray.Add(rawDEMGeo)
                vArray.Add("VALUE=0")

                gp.Execute("Con_sa", vArray, Nothing)

                demFillScreenGeo = pGPUtilities2.OpenRasterDatasetFromString(rasterAnalysisEnv.OutWorkspace.PathName & "screenFill").CreateDefaultRaster

                ' The sink grid is replaced with the large sinks that remain, saved under the Sink
                ' layer's name in outputWorkSpace.
                RasterHelper.MakePermanentGrid(sinkCondGeo, outputWorkSpace, sinkPointGrid.Name, True, exMessage)
            Else
                'the whole dataset
                If Not (messages Is Nothing) Then
                    messages.AddMessage("Filling all sinks since all the sinks have drainage area less than " & preScreenArea & "...")
                End If
                ' No watershed exceeds the cutoff, so the whole DEM is filled and the sink grid is
                ' not rewritten.
                demFillScreenGeo = HydOp.Fill(rawDEMGeo, System.Reflection.Missing.Value)
            End If

            ' Lets pending UI messages run and finalizes unreferenced raster objects before the
            ' grids are written.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            'Output only if debug level is on:
            If debug > 0 Then
                'Set up output geodataset and save them all as grids
                RasterHelper.MakePermanentGrid(sinkGeo, rasterAnalysisEnv.OutWorkspace.PathName, "sinkGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(sinkWatershedGeo, rasterAnalysisEnv.OutWorkspace.PathName, "sinkWatershed", True, exMessage)
                RasterHelper.MakePermanentGrid(sinkWshCond, rasterAnalysisEnv.OutWorkspace.PathName, "sinkWshCond", True, exMessage)
                RasterHelper.MakePermanentGrid(sinkWshGreaterNull, rasterAnalysisEnv.OutWorkspace.PathName, "sinkWshGreater", True, exMessage)
                RasterHelper.MakePermanentGrid(sinkCondGeo, rasterAnalysisEnv.OutWorkspace.PathName, "sinkSreenGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(isNullGeo, rasterAnalysisEnv.OutWorkspace.PathName, "isdbnullGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(notIsNullGeo, rasterAnalysisEnv.OutWorkspace.PathName, "notisdbnull", True, exMessage)
                RasterHelper.MakePermanentGrid(demMaskGrid, rasterAnalysisEnv.OutWorkspace.PathName, "demMaskGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(demFillMasked, rasterAnalysisEnv.OutWorkspace.PathName, "screenFillGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(demFillScreenGeo, rasterAnalysisEnv.OutWorkspace.PathName, "fillScreenDEMGeo", True, exMessage)
            End If

            ' The prefilled DEM is written under the PreFillDEM layer's name in outputWorkSpace,
            ' overwriting the earlier grid.
            RasterHelper.MakePermanentGrid(demFillScreenGeo, outputWorkSpace, prefillDemGrid.Name, True, exMessage)

            SinkPreScreen = totalSinksFilled & " out of " & totalSinks & " sinks prefilled!"

            Return SinkPreScreen
        Catch ex As Exception
            exMessage = ex.ToString
            SinkPreScreen = ex.ToString
            Return SinkPreScreen
        Finally
            ' The geoprocessor flags are restored; the Extent and SnapRaster environments are not
            ' touched in this method.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = dOldAddOutputsToMapstate
                gp.OverwriteOutput = dOldOverwriteOutput
            End If
            If Not rasterAnalysisEnv Is Nothing Then
                ' Clearing the mask and setting the environment as default again keeps the DEM
                ' mask from applying to later raster operations, before the COM object is
                ' released.
                rasterAnalysisEnv.Mask = Nothing
                rasterAnalysisEnv.SetAsNewDefaultEnvironment()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rasterAnalysisEnv)
                rasterAnalysisEnv = Nothing
            End If
        End Try
    End Function
#End Region
End Class
