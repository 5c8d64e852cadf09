' Builds a grouped hydro DEM and flow-direction grid by combining the HydroDEM with GroupBasin,
' GroupJunction and SinkPoly layers. GroupTerrainProcessing first runs the BuildWalls_archydro
' tool on the DEM to get a walled surface. It then copies sink polygons hit by SINK junctions into
' GroupSinkPoly, rasterizes them, and fills only pitted basins outside those sinks. It also
' computes a bowl flow direction inside the sinks. Along the way it changes the shared raster
' analysis mask several times, so the order of steps matters. A Finally block restores the
' geoprocessor flag, releases cursors and clears the mask.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns a status string: the success text, the exception text, or a cancellation result.
    ''' Some cancellation checkpoints return Nothing and others return exMessage, so callers should
    ''' also read exMessage.
    ''' </summary>
    Public Shared Function GroupTerrainProcessing(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pSpFeatCurSink As IFeatureCursor = Nothing
        Dim pFeatCursorInsert As IFeatureCursor = Nothing
        Dim pGPUtilities As IGPUtilities2 = New GPUtilities
        Dim pApUtilsGen As ApUtilsGen = New ApUtilsGen
        Dim pGeoProc As IGeoProcessor = New GeoProcessor()
        ' Saved so the caller's add-to-map setting can be restored after the wall tool runs, and
        ' again in Finally.
        Dim AddOutputsBool As Boolean = pGeoProc.AddOutputsToMap

        Try

            Dim apLayerDEM As ApLayer = apLayers.GetApLayerByTagName("HydroDEM")
            Dim pDEMGDS As IGeoDataset = CType(apLayerDEM.pLayer, IRasterLayer).Raster

            Dim apLayerDIR As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pDIRGDS As IGeoDataset = CType(apLayerDIR.pLayer, IRasterLayer).Raster

            Dim apLayerSinkPoly As ApLayer = apLayers.GetApLayerByTagName("SinkPoly")
            Dim pSinkFC As IFeatureClass = CType(apLayerSinkPoly.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed against each feature class before ApField.index is used
            ' for Value reads and writes.
            apLayerSinkPoly.Fields.UpdateFieldsIndex(pSinkFC)
            Dim apFieldSinkID As ApField = apLayerSinkPoly.Fields.GetApFieldByTagName("HYDROID")

            Dim APLayerPreferentialLink As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")

            Dim apLayerGroupBasin As ApLayer = apLayers.GetApLayerByTagName("GroupBasin")
            Dim pGroupBasinFC As IFeatureClass = CType(apLayerGroupBasin.pLayer, IFeatureLayer).FeatureClass
            apLayerGroupBasin.Fields.UpdateFieldsIndex(pGroupBasinFC)
            Dim apFieldGroupBasinPitted As ApField = apLayerGroupBasin.Fields.GetApFieldByTagName("ISPITTED")

            Dim apLayerGroupJunc As ApLayer = apLayers.GetApLayerByTagName("GroupJunction")
            Dim pGroupJuncFC As IFeatureClass = CType(apLayerGroupJunc.pLayer, IFeatureLayer).FeatureClass
            apLayerGroupJunc.Fields.UpdateFieldsIndex(pGroupJuncFC)
            Dim apFieldFTYPE As ApField = apLayerGroupJunc.Fields.GetApFieldByTagName("FTYPE")

            Dim apLayerGroupSinkPoly As ApLayer = apLayers.GetApLayerByTagName("GroupSinkPoly")
            Dim pGroupSinkFC As IFeatureClass = CType(apLayerGroupSinkPoly.pLayer, IFeatureLayer).FeatureClass
            apLayerGroupSinkPoly.Fields.UpdateFieldsIndex(pGroupSinkFC)
            Dim apFieldGroupSinkID As ApField = apLayerGroupSinkPoly.Fields.GetApFieldByTagName("FEATUREID")

            Dim apLayerTerrainDEM As ApLayer = apLayers.GetApLayerByTagName("GroupHydroDEM")
            Dim apLayerTerrainDIR As ApLayer = apLayers.GetApLayerByTagName("GroupFlowDirGrid")
            Dim pRasterHelper = New RasterHelper

            '' Creating new extent based on all the terrain and taking a default raster with the same extent as
            '' the NewDefaultEnvironment
            Dim tempWorkspace As IWorkspace
            Dim tempWorkspaceText As String
            Dim pDefaultGDS As IGeoDataset = Nothing
            Dim pEnvWorkspace As IWorkspace = Nothing

            ' Analysis settings are based on the HydroDEM, and every later raster operation runs
            ' under this environment object.
            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(pDEMGDS, exMessage, pEnvWorkspace)

            '''BuildWalls using group basins to get the boundary between different group elevation surfaces
            tempWorkspaceText = RasterHelper.GetTempRasterWorkspace("")
            tempWorkspace = pApUtilsGen.OpenRasterWorkspace(tempWorkspaceText)

            Dim layerFolderPath As String
            ' A unique name in the temp raster workspace keeps the wall output from overwriting an
            ' earlier run's raster.
            Dim demString As String = pApUtilsGen.GetUniqueName("walltemp", tempWorkspaceText)
            Dim demPath As String = GDBHelper.GetApLayerFullPath(apLayerDEM, layerFolderPath)
            Dim groupBasinPath As String = GDBHelper.GetApLayerFullPath(apLayerGroupBasin, layerFolderPath)
            Dim prefPath As String = GDBHelper.GetApLayerFullPath(APLayerPreferentialLink, layerFolderPath)
            ' Tool arguments are positional: the DEM, three literal values, the output raster
            ' path, the group basin path twice, and the preferential link path.
            Dim wallParameters As IVariantArray = New VarArray()
            wallParameters.Add(demPath)
            wallParameters.Add("500")
            wallParameters.Add("1")
            wallParameters.Add("0")
            wallParameters.Add(tempWorkspaceText & "\" & demString)
            wallParameters.Add(groupBasinPath)
            wallParameters.Add(groupBasinPath)
            wallParameters.Add(prefPath)

            messages.AddMessage("Building walls using GroupBasin")
            ' Turned off only for the tool call, so the intermediate wall raster is not added to
            ' the map.
            pGeoProc.AddOutputsToMap = False
            pGeoProc.Execute("BuildWalls_archydro", wallParameters, trackcancel)
            pGeoProc.AddOutputsToMap = AddOutputsBool
            ' The walled DEM written by the tool is reopened by its unique name, and its default
            ' raster is the surface that later gets filled and cut by Con.
            pDefaultGDS = pApUtilsGen.OpenRasterDataset(demString, tempWorkspaceText, Nothing).CreateDefaultRaster()


            Dim filter As IQueryFilter = New QueryFilterClass()
            filter.WhereClause = apFieldFTYPE.Name & " = 'SINK'"
            ' The snapshot selection of SINK junctions is kept, because it is reused further down
            ' to build the junction descriptor for the bowl flow direction.
            Dim selSet As ISelectionSet = pGroupJuncFC.Select(filter, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            selSet.Search(Nothing, False, pFeatCursor)

            Dim pFeat As IFeature = pFeatCursor.NextFeature()
            ' Every SINK junction point goes into one multipoint, so a single spatial query finds
            ' all sink polygons touching any of them.
            Dim aPoint As IPointCollection = New Multipoint
            Do While Not pFeat Is Nothing
                aPoint.AddPoint(pFeat.ShapeCopy)
                pFeat = pFeatCursor.NextFeature()
            Loop
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            Dim spatialCount As Long
            pSpFeatCurSink = GDBHelper.SpatialQuery(pSinkFC, aPoint, esriSpatialRelEnum.esriSpatialRelIntersects, spatialCount, exMessage)

            pGPUtilities.SetupEditSession(pGroupSinkFC)
            Dim pTable4 As ITable = pGroupSinkFC
            Try
                ' All existing group sink rows are deleted before new ones go in, so the layer
                ' holds only this run's results. An error here is swallowed and insertion
                ' continues.
                pTable4.DeleteSearchedRows(Nothing)
            Catch ex As Exception
            End Try

            ' This is a buffered insert cursor, so rows reach the table only on Flush.
            pFeatCursorInsert = pGroupSinkFC.Insert(True)
            Dim pFbuffer As IFeatureBuffer
            Dim intI As Long = 0

            Dim pSpFeature As IFeature = pSpFeatCurSink.NextFeature
            Do While Not pSpFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue() Then
                        pGPUtilities.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                pFbuffer = pGroupSinkFC.CreateFeatureBuffer
                pFbuffer.Shape = pSpFeature.ShapeCopy
                ' The source polygon's HYDROID is copied into FEATUREID, which links each group
                ' sink back to its SinkPoly feature.
                pFbuffer.Value(apFieldGroupSinkID.index) = pSpFeature.Value(apFieldSinkID.index)
                pFeatCursorInsert.InsertFeature(pFbuffer)
                intI += 1
                ' The edit session is flushed and restarted every 5000 inserts. For example, with
                ' 12000 sinks it flushes at 5000 and 10000, and the last 2000 are flushed after
                ' the loop.
                If intI = 5000 Then
                    pFeatCursorInsert.Flush()
                    pGPUtilities.CleanupEditSession(False)
                    pGPUtilities.SetupEditSession(pGroupSinkFC)
                    intI = 0
                End If
                pSpFeature = pSpFeatCurSink.NextFeature
            Loop
            pFeatCursorInsert.Flush()
            pGPUtilities.CleanupEditSession(False)

            If Not pSpFeatCurSink Is Nothing Then
                Marshal.ReleaseComObject(pSpFeatCurSink)
                pSpFeatCurSink = Nothing
            End If

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            Dim pFCD_PO_SINK As IFeatureClassDescriptor = New FeatureClassDescriptorClass
            ' The OID field is the raster value field, so each group sink cell carries its
            ' feature's OID.
            pFCD_PO_SINK.Create(pGroupSinkFC, Nothing, pGroupSinkFC.OIDFieldName)

            messages.AddMessage("Converting group sink polygons to raster")
            Dim pSinkPolyGeoDS As IGeoDataset = New RasterConvertHelper().ToRaster1(CType(pFCD_PO_SINK, IGeoDataset), "GRID", pRasterAnalysisEnv)

            Dim pFCD_Pits As IFeatureClassDescriptor = New FeatureClassDescriptorClass
            filter = New QueryFilterClass
            ' Only group basins flagged ISPITTED = 1 are rasterized. Every other cell in the pits
            ' raster is NoData.
            filter.WhereClause = apFieldGroupBasinPitted.Name & " = 1"
            pFCD_Pits.Create(pGroupBasinFC, filter, pGroupBasinFC.OIDFieldName)

            messages.AddMessage("Converting group basin polygons to raster")
            Dim pPitsGeoDS As IGeoDataset = New RasterConvertHelper().ToRaster1(CType(pFCD_Pits, IGeoDataset), "GRID", pRasterAnalysisEnv)
            pRasterHelper.MakePermanentGrid(pPitsGeoDS, System.IO.Path.GetTempPath, "pittedGeo", True, exMessage)

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return Nothing
                End If
            End If

            Dim pGen As IGeneralizeOp = New RasterGeneralizeOp()
            Dim sinkIDs As New System.Collections.Generic.List(Of Integer)
            ' The OIDs are gathered because the sink raster's cell values are OIDs, and Expand
            ' grows only the zones whose values are listed.
            pFeatCursor = pGroupSinkFC.Search(Nothing, True)
            Dim pOIDFeat As IFeature = pFeatCursor.NextFeature()
            Do While Not pOIDFeat Is Nothing
                sinkIDs.Add(pOIDFeat.OID)
                pOIDFeat = pFeatCursor.NextFeature()
            Loop
            Marshal.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
            Dim whichcells() As Integer = sinkIDs.ToArray()
            ' Cells of every group sink zone are grown by one cell around the sinks.
            Dim pRasterBandColl_Sink As IGeoDataset = pGen.Expand(pSinkPolyGeoDS, 1, whichcells)

            Dim pFCD_POSinkSelect As IFeatureClassDescriptor = New FeatureClassDescriptorClass()
            pFCD_POSinkSelect.CreateFromSelectionSet(selSet, Nothing, pGroupJuncFC.OIDFieldName)

            ' The mask becomes the expanded sink raster, so the bowl flow direction is computed
            ' only inside the grown sink zones.
            pRasterAnalysisEnv.Mask = pRasterBandColl_Sink
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            messages.AddMessage("Replacing flow direction within the group sink polygons")
            Dim pFlowDirBowlGeoDS As IGeoDataset = RasterHelper.ReturnFlowDirectionBowl(pFCD_POSinkSelect, pRasterBandColl_Sink, debug, exMessage)

            ' The DEM mask is restored before the grid algebra so these rasters cover the full DEM
            ' extent.
            pRasterAnalysisEnv.Mask = pDEMGDS
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            Dim pLogicOp As ILogicalOp = New RasterMathOps()
            Dim pCondOp As IConditionalOp = New RasterConditionalOp()
            ' pGrid77 is 1 outside group sinks and 0 inside them. pGrid3 inverts this.
            Dim pGrid77 As IGeoDataset = pLogicOp.IsNull(pSinkPolyGeoDS)
            Dim pGrid3 As IGeoDataset = pLogicOp.BooleanNot(pGrid77)
            ' SetNull makes cells inside sinks NoData and keeps the pits raster elsewhere. pGrid78
            ' therefore has values only in pitted basins outside sinks.
            Dim pGrid78 As IGeoDataset = pCondOp.SetNull(pGrid3, pPitsGeoDS)
            ' pGrid70 is 1 wherever pGrid78 is NoData. Those are the cells where the walled DEM is
            ' kept unfilled.
            Dim pGrid70 As IGeoDataset = pLogicOp.IsNull(pGrid78)
            Dim pGrid74 As IGeoDataset = pLogicOp.IsNull(pPitsGeoDS)
            pRasterHelper.MakePermanentGrid(pGrid78, System.IO.Path.GetTempPath, "demMaskGeo", True, exMessage)

            ' Under this mask, Fill touches only pitted-basin cells outside sinks, and all other
            ' cells come out NoData.
            pRasterAnalysisEnv.Mask = pGrid78
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return Nothing
                End If
            End If

            Dim pRasterHydrologyOp As IHydrologyOp = New RasterHydrologyOp()
            messages.AddMessage("Computing fill")
            Dim pFillGeo As IGeoDataset = pRasterHydrologyOp.Fill(pDefaultGDS)
            pRasterHelper.MakePermanentGrid(pFillGeo, System.IO.Path.GetTempPath, "fillGeoMask", True, exMessage)

            ' The mask must go back to the DEM before Con, or the merged surface would be cut to
            ' the pitted area.
            pRasterAnalysisEnv.Mask = pDEMGDS
            pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

            Dim pCondOp2 As IConditionalOp = New RasterConditionalOp()
            ' Where pGrid70 is true the walled DEM is used, and elsewhere its filled value. For
            ' example, a pitted cell outside any sink takes its filled height, while a sink cell
            ' keeps its walled height.
            Dim pFillGeoMask As IGeoDataset = pCondOp2.Con(pGrid70, pDefaultGDS, pFillGeo)
            pRasterHelper.MakePermanentGrid(pFillGeoMask, System.IO.Path.GetTempPath, "fillGeo", True, exMessage)

            pRasterHydrologyOp = New RasterHydrologyOp()
            messages.AddMessage("Computing flow direction")
            ' Flow direction is taken from the merged surface with both optional flags false.
            Dim pFlowDirGeo As IGeoDataset = pRasterHydrologyOp.FlowDirection(pFillGeoMask, False, False)
            pRasterHelper.MakePermanentGrid(pFlowDirGeo, System.IO.Path.GetTempPath, "fdrFull", True, exMessage)

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return Nothing
                End If
            End If

            messages.AddMessage("Replacing flow direction within deranged group basins")
            ' Outside group sinks (pGrid77 = 1) the surface-derived direction is kept, and inside
            ' them the bowl direction is used. Int makes the merged result an integer grid.
            Dim pFlowDirectionFinal As IGeoDataset = pCondOp2.Con(pGrid77, pFlowDirGeo, pFlowDirBowlGeoDS)
            pFlowDirectionFinal = CType(New RasterMathOps(), IMathOp).Int(pFlowDirectionFinal)

            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            '''''''''''''''''''''''''''''
            ''Output to file geodatabase
            ''''''''''''''''''''''''''''
            Dim folderPath As String
            ' The folder returned through the second argument is where each final raster is
            ' written, under the target layer's own name.
            GDBHelper.GetApLayerFullPath(apLayerTerrainDEM, folderPath)
            pRasterHelper.MakePermanentGrid(pFillGeoMask, folderPath, apLayerTerrainDEM.Name, True, exMessage)

            GDBHelper.GetApLayerFullPath(apLayerTerrainDIR, folderPath)
            pRasterHelper.MakePermanentGrid(pFlowDirectionFinal, folderPath, apLayerTerrainDIR.Name, True, exMessage)

            Return "Group terrain processing successfully completed!"

        Catch ex As Exception
            ' Any open edit session is ended and the full exception text is returned as both the
            ' result and exMessage.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit path, including cancellation returns, so the add-to-map flag and
            ' COM cursors never leak past this call.
            pGeoProc.AddOutputsToMap = AddOutputsBool
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pSpFeatCurSink Is Nothing Then
                Marshal.ReleaseComObject(pSpFeatCurSink)
                pSpFeatCurSink = Nothing
            End If
            If Not pFeatCursorInsert Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursorInsert)
                pFeatCursorInsert = Nothing
            End If
            If Not pRasterAnalysisEnv Is Nothing Then
                ' Clearing the mask and reapplying the environment stops this run's masks from
                ' limiting later raster operations in the session.
                pRasterAnalysisEnv.Mask = Nothing
                pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
                Marshal.ReleaseComObject(pRasterAnalysisEnv)
                pRasterAnalysisEnv = Nothing
            End If
        End Try
    End Function


End Class
