' Builds a flow-direction grid in which cells inside chosen sink polygons drain by a bowled
' surface toward one point per sink, while all other cells follow the DEM. FlowDirectionWithSinks
' clears the sink point feature class and picks the sink polygons: the selection or the whole
' class, narrowed to IsSink = 1 when that field exists and matches something. It rasterizes them
' by HydroID, places one snapped interior point per polygon and runs AssignHydroID on those
' points. It then merges a bowl flow direction inside the sinks with ordinary DEM flow direction
' outside them, and optionally burns in external wall polygons. The run ends by saving the flow
' direction, sink and sink-watershed grids. The shared raster analysis environment has its mask
' switched in a fixed order between steps, and the Finally block clears that mask again.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

    '***********GP Version of Flow Direction with Sinks Code*************
    Public Shared Function FlowDirectionWithSinks(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
        ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String

        Dim myUtility As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = Nothing
        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        Dim bAddOutputs As Boolean

        Dim zArea As IArea
        Dim SelectionSet As ISelectionSet = Nothing
        Dim pCount As Long
        Dim sdErr As String

        'deranged polygon 
        Dim DPCursor As IFeatureCursor = Nothing
        Dim dpCur As ICursor = Nothing
        Dim dpFeat As IFeature
        Dim mPoint As IPoint = Nothing
        Dim bHasSel As Boolean
        Dim pCount2 As Long

        Dim valueArray As IVariantArray

        'implement step progressor
        Dim pStepProgressor As IStepProgressor = Nothing

        Dim tempDirName As String

        Dim descriptor As IFeatureClassDescriptor
        Dim dpQfilter As IQueryFilter = Nothing
        Dim dpInsertCursor As IFeatureCursor = Nothing
        Dim insFBuff As IFeatureBuffer = Nothing

        'bowling
        Dim bowlDesc As IFeatureClassDescriptor = Nothing
        Dim bowlDS As IGeoDataset
        Dim pDataset As IGeoDataset
        Dim pNewEnvironment As IRasterAnalysisEnvironment = Nothing

        'fdsinks
        Dim compCalRas As IGeoDataset
        Dim Hydro As IHydrologyOp = Nothing
        Dim sinkLogOp2 As ILogicalOp = Nothing
        Dim condOp3 As IConditionalOp = Nothing
        Dim sinkLogOp3 As IMathOp = Nothing

        'external walls
        Dim extWall As IFeatureClass
        Dim extWallRaster As IGeoDataset
        Dim extwallStr As String
        Dim extWallDesc As IFeatureClassDescriptor
        Dim extWalllw As IWorkspace = Nothing
        Dim ewConvOp As IConversionOp = Nothing
        Dim extSinksLogOp As ILogicalOp = Nothing
        Dim extWallOp As IConditionalOp = Nothing
        Dim ewCursor As IFeatureCursor = Nothing
        Dim ewCount As Long
        Dim ewSelectionSet As ISelectionSet = Nothing

        Dim gridPathStr As String = Nothing


        Try

            myUtility = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()

            Dim apUtilGen As ApUtilsGen = New ApUtilsGen
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The caller's AddOutputsToMap setting is saved here and restored in Finally, so the
            ' intermediate tool outputs of this run are kept out of the map without changing the
            ' setting for later work.
            bAddOutputs = gp.AddOutputsToMap

            gp.AddOutputsToMap = False

            Dim dem As IGeoDataset = CType(CType(apLayers.GetApLayerByTagName("HydroDEM").pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim fdrLyr As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")

            Dim DPlyr As ApLayer = apLayers.GetApLayerByTagName("DerangedPoly")
            Dim dpFLyr As IFeatureLayer = DPlyr.pLayer
            Dim dpFC As IFeatureClass = dpFLyr.FeatureClass
            ' Refreshing the field indexes against the feature class comes before the field
            ' lookups, because the ISSINK index is later compared with -1 to tell whether that
            ' field exists at all.
            DPlyr.Fields.UpdateFieldsIndex(dpFC)
            Dim ipIsSinkDP As ApField = DPlyr.Fields.GetApFieldByTagName("ISSINK")
            Dim ipHydroIDDP As ApField = DPlyr.Fields.GetApFieldByTagName("HYDROID")

            Dim extWallLayer As ApLayer = apLayers.GetApLayerByTagName("ExtWallPoly")
            Dim SinkPointLyr As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
            Dim sinkPointFC As IFeatureClass = CType(SinkPointLyr.pLayer, IFeatureLayer).FeatureClass
            SinkPointLyr.Fields.UpdateFieldsIndex(sinkPointFC)
            Dim sinkPointFCWorkspace As IWorkspace = CType(sinkPointFC, IDataset).Workspace

            Dim sinkPolyLyr As ApLayer = apLayers.GetApLayerByTagName("SinkLink") 'sinkLink
            Dim sinkWatershedLyr As ApLayer = apLayers.GetApLayerByTagName("SinkWatershedGrid") 'mostly temporary raster

            '**** NOTE: This error handling was added because sometimes the deletefeatures tool errors out with no explanation as to why it fails
            Dim ex As Exception
            ' Any sink points from an earlier run are deleted first, so the point set rebuilt
            ' below holds only the points of this run; a failing delete is swallowed and
            ' processing carries on.
            If sinkPointFC.FeatureCount(Nothing) > 0 Then
                Try
                    valueArray = New ESRI.ArcGIS.esriSystem.VarArray()
                    valueArray.Add(SinkPointLyr.FullDataPathFC)
                    gp.Execute("DeleteFeatures_Management", valueArray, trackcancel)
                Catch ex
                End Try
            End If

            ' On a non-empty error string the run stops before any raster or edit work. bHasSel
            ' and SelectionSet filled here decide below which features are processed.
            sdErr = GDBHelper.GetLayerSelection(dpFLyr, DPCursor, pCount2, exMessage, SelectionSet, bHasSel)
            If sdErr <> "" Then
                exMessage = "Could not get the selection set for " & DPlyr.Name & ",Operation cancelled!"
                Return exMessage
            End If

            ' The new default environment is derived from the DEM. Its output workspace path is
            ' kept as tempDirName, where the unique temporary external wall grid name is generated
            ' later.
            pNewEnvironment = RasterHelper.SetNewDefaultEnvironment(dem, exMessage)

            tempDirName = pNewEnvironment.OutWorkspace.PathName
            Dim zMeanCellSize As Double

            ' The mean cell size sets the buffer distance passed to the centroid search further
            ' down.
            zMeanCellSize = RasterHelper.GetMeanCellSize(dem, exMessage)

            'First check to make sure that each input record has the HydroID field populated.
            dpQfilter = New QueryFilter
            dpQfilter.WhereClause = ipHydroIDDP.Name & " IS NULL"
            If dpFC.FeatureCount(dpQfilter) > 0 Then
                exMessage = ipHydroIDDP.Name & " field contains NULL values in input " & DPlyr.Name & " feature class. This field must be populated for all features."
                Return exMessage
            End If

            Dim dpQfilter2 As IQueryFilter
            dpQfilter2 = New QueryFilter
            '' Handle Null IsSink values 
            If Not ipIsSinkDP.index = -1 Then
                ' When ISSINK is missing, dpQfilter2 becomes Nothing and every candidate polygon
                ' counts as a sink. Every later FeatureCount, Search and descriptor call uses this
                ' same filter variable, so changing it here changes all of them together.
                dpQfilter2.WhereClause = ipIsSinkDP.Name & " = 1"
            Else
                dpQfilter2 = Nothing
            End If

            '#### CREATE FEATURECLASS DESCRIPTOR 

            descriptor = New FeatureClassDescriptorClass

            ' When bHasSel is True the descriptor covers the whole feature class; otherwise it is
            ' built from SelectionSet.
            If bHasSel = True Then
                ' The IsSink filter is dropped only when it matches nothing while the class still
                ' has features. For example, 40 polygons with none flagged IsSink = 1 leads to all
                ' 40 being processed, with a message.
                If dpFC.FeatureCount(dpQfilter2) = 0 AndAlso dpFC.FeatureCount(Nothing) > 0 Then
                    dpQfilter2 = Nothing
                    If Not messages Is Nothing Then
                        messages.AddMessage("There are no features in the layer " & DPlyr.Name & " having IsSink=1. IsSink is ignored for processing")
                    End If
                End If
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating featureclass descriptor from all sinks")
                End If

                ' HydroID is the descriptor's value field, so each cell of the sink raster made
                ' from it carries the HydroID of its polygon.
                descriptor.Create(dpFC, dpQfilter2, ipHydroIDDP.Name)

                If Not messages Is Nothing Then
                    messages.AddMessage("Processing " & dpFC.FeatureCount(dpQfilter2) & " sinks...")
                End If
            Else
                ' Only the first row of the filtered selection is read, as an emptiness test. If
                ' no selected feature has IsSink = 1 the filter is dropped and the whole selection
                ' is used.
                SelectionSet.Search(dpQfilter2, False, dpCur)
                If dpCur.NextRow Is Nothing Then
                    dpQfilter2 = Nothing
                    If Not messages Is Nothing Then
                        messages.AddMessage("There are no features in the selection set for " & DPlyr.Name & " having IsSink=1. IsSink is ignored for processing")
                    End If
                End If
                If Not dpCur Is Nothing Then
                    ' The test cursor is released straight away because only its first row was
                    ' needed; Finally releases it again if an exception comes first.
                    Marshal.ReleaseComObject(dpCur)
                    dpCur = Nothing
                End If
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating featureclass descriptor from selected sinks")
                End If

                'selection set may have already been created for dpFC
                descriptor.CreateFromSelectionSet(SelectionSet, dpQfilter2, ipHydroIDDP.Name)
            End If

            '#### CONVERT FEATURE CLASS TO RASTER
            If Not messages Is Nothing Then
                messages.AddMessage("Converting sink polygons to raster")
            End If

            Dim rc As IRasterConvertHelper
            rc = New RasterConvertHelperClass

            Dim sinkFeatureRaster As IGeoDataset
            ' Sink polygons are rasterized in GRID format on the DEM-based environment. Cells
            ' outside every sink are NoData, and the IsNull masks and the Watershed call below
            ' rely on that.
            sinkFeatureRaster = rc.ToRaster1(descriptor, "GRID", pNewEnvironment)

            ' Unlike the other cancel checks, this one returns Nothing and leaves the cancel text
            ' only in exMessage.
            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                exMessage = "Operation cancelled by the user!"
                Return Nothing
            End If

            '###CREATE SINK POINT FEATURES FOR RE-NUMBERING
            dpInsertCursor = sinkPointFC.Insert(True)

            ''Need feat points for each feature and cursor to loop through feats
            insFBuff = sinkPointFC.CreateFeatureBuffer()
            ' The point loop reads through SelectionSet in both branches above, with the same
            ' filter used for the descriptor. It therefore depends on GetLayerSelection having
            ' filled SelectionSet even when bHasSel is True.
            SelectionSet.Search(dpQfilter2, False, DPCursor)
            dpFeat = DPCursor.NextFeature()

            'starting an edit session
            myUtility.SetupEditSession(sinkPointFC)

            ' The centroid search receives a tenth of the mean cell size. For example, 30 m cells
            ' give a buffer distance of 3.
            Dim buffdist = zMeanCellSize * 0.1

            '''Progress Bar Code
            Dim icount As Long
            Dim jcount As Long
            icount = 0

            ' jcount is the expected number of sinks, used only for the progressor range and
            ' progress messages; icount counts every polygon visited, whether or not a point was
            ' inserted for it.
            If bHasSel = True Then
                jcount = dpFC.FeatureCount(dpQfilter2)
            Else
                jcount = descriptor.SelectionSet.Count
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Creating sink points " & Now.ToString)
            End If

            '#### CREATE SINK POINTS FROM CENTROID OF EACH SINK FEATURE
            If jcount > 1 Then
                Try
                    If Not trackcancel Is Nothing Then
                        pStepProgressor = trackcancel
                    End If
                Catch progressEx As Exception
                End Try
            End If

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = jcount * 2
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Creating sink points..."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            'create sink points
            While Not dpFeat Is Nothing
                ' Cancelling in the loop closes the edit session with True before returning;
                ' points already inserted through the buffered cursor are not flushed on this
                ' path.
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    myUtility.CleanupEditSession(True)
                    Return exMessage
                End If

                icount = icount + 1

                zArea = CType(dpFeat.ShapeCopy, IArea)

                Try
                    ' A non-empty exMessage from the centroid search becomes a warning naming the
                    ' OID and is then cleared, so it cannot leak into the value this function
                    ' returns. An exception instead sets mPoint to Nothing, and that polygon gets
                    ' no point.
                    mPoint = GeometryHelper.GetCentroidWithinPoly(dpFeat, buffdist, exMessage)

                    If exMessage <> "" Then
                        If Not messages Is Nothing Then
                            messages.AddWarning("Getting centroid failed for Sink with OID = " & dpFeat.OID)
                        End If
                        exMessage = ""
                    End If
                Catch centroidEx As Exception
                    mPoint = Nothing
                End Try

                If Not mPoint Is Nothing Then
                    'Snap to Cell Center for Output
                    mPoint = apUtilGen.SnapToCellCenter(mPoint, dem)

                    ' The single feature buffer is reused for every insert, with only its shape
                    ' replaced; no attributes are set here, and HydroIDs are assigned afterwards
                    ' by the geoprocessing tool.
                    insFBuff.Shape = mPoint
                    dpInsertCursor.InsertFeature(insFBuff)
                    pCount = pCount + 1

                    ' The buffered insert cursor is flushed every 5000 points and the counter
                    ' restarted. For example, 12000 points give flushes at 5000 and 10000, and the
                    ' last 2000 are written by the Flush after the loop. The forced garbage
                    ' collection at each flush frees the COM wrappers built up so far.
                    If pCount = 5000 Then
                        dpInsertCursor.Flush()
                        pCount = 0

                        GC.Collect()
                        GC.WaitForPendingFinalizers()

                        If Not messages Is Nothing Then
                            messages.AddMessage("Processing sink " & icount & " of " & jcount & " " & Now.ToString)
                        End If
                    End If
                End If
                dpFeat = DPCursor.NextFeature
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If
            End While

            If Not dpInsertCursor Is Nothing Then
                dpInsertCursor.Flush()
            End If

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage(icount & " sink point feature(s) created. " & Now.ToString)
            End If

            ' The edit session is closed before the sink point feature class is handed to
            ' AssignHydroID_archydro.
            myUtility.CleanupEditSession(False)

            ' Buffer, insert cursor and search cursor are released and set to Nothing here, so the
            ' Finally block skips them on this path.
            If Not insFBuff Is Nothing Then
                Marshal.ReleaseComObject(insFBuff)
                insFBuff = Nothing
            End If

            If Not dpInsertCursor Is Nothing Then
                Marshal.ReleaseComObject(dpInsertCursor)
                dpInsertCursor = Nothing
            End If

            If Not DPCursor Is Nothing Then
                Marshal.ReleaseComObject(DPCursor)
                DPCursor = Nothing
            End If

            valueArray = New VarArray
            valueArray.Add(SinkPointLyr.FullDataPathFC)
            valueArray.Add("")
            ' The tool receives the sink point feature class path and an empty second argument.
            ' Pending UI events and COM finalizers are then processed before the rasters are
            ' built.
            gp.Execute("AssignHydroID_archydro", valueArray, trackcancel)
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            'Running bowling 
            bowlDesc = New FeatureClassDescriptorClass

            ' the descriptor is of all the sink points
            bowlDesc.Create(sinkPointFC, Nothing, sinkPointFC.OIDFieldName)

            ' The sink raster is set as the analysis mask so that the bowl flow direction is
            ' computed only for sink cells. The mask is switched back to the DEM right afterwards.
            pNewEnvironment.Mask = sinkFeatureRaster
            pNewEnvironment.SetAsNewDefaultEnvironment()

            If Not messages Is Nothing Then
                messages.AddMessage("Bowling sinks " & Now.ToString)
            End If

            bowlDS = RasterHelper.ReturnFlowDirectionBowl(bowlDesc, sinkFeatureRaster, debug, exMessage)

            pNewEnvironment.Mask = dem
            pNewEnvironment.SetAsNewDefaultEnvironment()

            pDataset = dem
            ' The DEM is written as a permanent grid named demMaskGeo in the output workspace.
            ' pDataset is then made the mask for the ordinary flow direction run.
            RasterHelper.MakePermanentGrid(pDataset, pNewEnvironment.OutWorkspace.PathName, "demMaskGeo", True, exMessage)

            pNewEnvironment.Mask = pDataset
            pNewEnvironment.SetAsNewDefaultEnvironment()

            'Running the flow dir command on the DEM
            Hydro = New RasterHydrologyOp

            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                exMessage = "Operation cancelled by the user!"
                Return exMessage
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Computing flow direction " & Now.ToString)
            End If

            ' In IHydrologyOp.FlowDirection the two False arguments ask for no drop raster and no
            ' forced outward flow at the raster edge.
            Dim compZFill As IGeoDataset = Hydro.FlowDirection(pDataset, False, False)

            'Reset the mask to the size of the output mesh grid
            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                exMessage = "Operation cancelled by the user!"
                Return exMessage
            End If
            ' The mask returns to the full DEM so the merged flow direction below covers the whole
            ' DEM extent, not just the sinks.
            pNewEnvironment.Mask = dem
            pNewEnvironment.SetAsNewDefaultEnvironment()

            'Insert the results into FDir to get the original mesh back plus the compoutation 'fill in the sinks' called compCalRas
            sinkLogOp2 = New RasterMathOps
            condOp3 = New RasterConditionalOp
            Dim maskSinks As IGeoDataset

            ' IsNull of the sink raster is 1 outside the sinks and 0 inside them.
            maskSinks = sinkLogOp2.IsNull(sinkFeatureRaster)

            If Not messages Is Nothing Then
                messages.AddMessage("Replacing flow direction within the sinks " & Now.ToString)
            End If

            If Not sinkLogOp2 Is Nothing Then
                Marshal.ReleaseComObject(sinkLogOp2)
                sinkLogOp2 = Nothing
            End If

            ' Con keeps the DEM flow direction where the mask is 1 and takes the bowl value where
            ' it is 0. For example, a cell outside every sink keeps its DEM direction, and a cell
            ' inside a sink polygon gets the bowl direction.
            compCalRas = condOp3.Con(maskSinks, compZFill, bowlDS)

            If Not condOp3 Is Nothing Then
                Marshal.ReleaseComObject(condOp3)
                condOp3 = Nothing
            End If

            sinkLogOp3 = New RasterMathOps
            ' The merged result is cast to integer before the optional wall step and the saving of
            ' the flow direction grid.
            compCalRas = sinkLogOp3.Int(compCalRas)

            If Not sinkLogOp3 Is Nothing Then
                Marshal.ReleaseComObject(sinkLogOp3)
                sinkLogOp3 = Nothing
            End If

            If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                exMessage = "Operation cancelled by the user!"
                Return exMessage
            End If

            ''Creating Extended Walls 
            ' If there are no Extended Walls then thus process will not run.  
            If Not extWallLayer.pLayer Is Nothing Then
                Dim extWallFLyr As IFeatureLayer = extWallLayer.pLayer
                extWall = extWallFLyr.FeatureClass
                extWallRaster = CType(extWall, IGeoDataset)

                extWalllw = pNewEnvironment.OutWorkspace
                extwallStr = apUtilGen.GetUniqueName("extwallstemp", tempDirName)

                If Not messages Is Nothing Then
                    messages.AddMessage("Building external walls " & Now.ToString)
                End If

                'getSelection function used to get selection set
                sdErr = GDBHelper.GetLayerSelection(extWallFLyr, ewCursor, ewCount, exMessage, ewSelectionSet, False)

                extWallDesc = New FeatureClassDescriptorClass

                If sdErr = "" Then
                    If Not ewSelectionSet Is Nothing Then
                        extWallDesc.CreateFromSelectionSet(ewSelectionSet, Nothing, extWall.OIDFieldName)
                    Else
                        extWallDesc.Create(extWall, Nothing, extWall.OIDFieldName)
                    End If
                Else
                    exMessage = "Problem with input layer for Outer Wall: " & extWallLayer.Name & "."
                    Return exMessage
                End If

                ewConvOp = New RasterConversionOp

                Dim ewRaster As IRaster
                ' The walls are rasterized with their OID as cell value into the temporary GRID
                ' named above, in the environment's output workspace.
                ewRaster = ewConvOp.ToRasterDataset(extWallDesc, "GRID", extWalllw, extwallStr).CreateDefaultRaster()

                Dim maskExtWall As IGeoDataset
                extSinksLogOp = New RasterMathOps
                maskExtWall = extSinksLogOp.IsNull(ewRaster)

                extWallOp = New RasterConditionalOp

                ' The wall raster's NoData mask picks between the wall raster and the current flow
                ' direction cell by cell, and the result replaces compCalRas before it is saved.
                compCalRas = extWallOp.Con(maskExtWall, ewRaster, compCalRas)
            End If

            ' The merged grid is saved under the FlowDirGrid layer's name at that layer's path,
            ' and the sink raster under the SinkLink layer's name at its path. Errors from these
            ' saves go only into exMessage and do not stop the run.
            GDBHelper.GetApLayerFullPath(fdrLyr, gridPathStr)
            RasterHelper.MakePermanentGrid(compCalRas, gridPathStr, fdrLyr.Name, True, exMessage)

            GDBHelper.GetApLayerFullPath(sinkPolyLyr, gridPathStr)
            RasterHelper.MakePermanentGrid(sinkFeatureRaster, gridPathStr, sinkPolyLyr.Name, True, exMessage)

            Hydro = New RasterHydrologyOp

            ' The sink raster's cells act as pour zones, so each sink watershed cell carries the
            ' HydroID of the sink it drains to, traced along the merged flow direction.
            Dim tempOutWatershed As IGeoDataset = Hydro.Watershed(compCalRas, sinkFeatureRaster)

            GDBHelper.GetApLayerFullPath(sinkWatershedLyr, gridPathStr)
            RasterHelper.MakePermanentGrid(tempOutWatershed, gridPathStr, sinkWatershedLyr.Name, True, exMessage)

            Return "Flow Direction with Sinks successfully completed!"

        Catch ex As Exception
            ' On any exception the edit session is closed with True and the full exception text is
            ' returned as well as placed in exMessage.
            myUtility.CleanupEditSession(True)

            exMessage = ex.ToString
            Return exMessage
        Finally

            ' COM objects still held at this point are released on every exit path; each is set to
            ' Nothing after release so no release happens twice.
            If Not DPCursor Is Nothing Then
                Marshal.ReleaseComObject(DPCursor)
                DPCursor = Nothing
            End If

            If Not dpCur Is Nothing Then
                Marshal.ReleaseComObject(dpCur)
                dpCur = Nothing
            End If

            If Not insFBuff Is Nothing Then
                Marshal.ReleaseComObject(insFBuff)
                insFBuff = Nothing
            End If

            If Not dpInsertCursor Is Nothing Then
                Marshal.ReleaseComObject(dpInsertCursor)
                dpInsertCursor = Nothing
            End If

            If Not bowlDesc Is Nothing Then
                Marshal.ReleaseComObject(bowlDesc)
                bowlDesc = Nothing
            End If

            If Not sinkLogOp2 Is Nothing Then
                Marshal.ReleaseComObject(sinkLogOp2)
                sinkLogOp2 = Nothing
            End If

            If Not condOp3 Is Nothing Then
                Marshal.ReleaseComObject(condOp3)
                condOp3 = Nothing
            End If

            If Not sinkLogOp3 Is Nothing Then
                Marshal.ReleaseComObject(sinkLogOp3)
                sinkLogOp3 = Nothing
            End If

            If Not Hydro Is Nothing Then
                Marshal.ReleaseComObject(Hydro)
                Hydro = Nothing
            End If

            If Not ewCursor Is Nothing Then
                Marshal.ReleaseComObject(ewCursor)
                ewCursor = Nothing
            End If

            If Not ewConvOp Is Nothing Then
                Marshal.ReleaseComObject(ewConvOp)
                ewConvOp = Nothing
            End If

            If Not extWallOp Is Nothing Then
                Marshal.ReleaseComObject(extWallOp)
                extWallOp = Nothing
            End If

            If Not extSinksLogOp Is Nothing Then
                Marshal.ReleaseComObject(extSinksLogOp)
                extSinksLogOp = Nothing
            End If

            If Not extWalllw Is Nothing Then
                Marshal.ReleaseComObject(extWalllw)
                extWalllw = Nothing
            End If

            If Not pNewEnvironment Is Nothing Then
                ' The mask is cleared and saved back as the default environment, so raster
                ' operations run after this function are not limited to the DEM or the sink cells.
                pNewEnvironment.Mask = Nothing
                pNewEnvironment.SetAsNewDefaultEnvironment()
                Marshal.ReleaseComObject(pNewEnvironment)
                pNewEnvironment = Nothing
            End If

            If Not dpQfilter Is Nothing Then
                Marshal.ReleaseComObject(dpQfilter)
                dpQfilter = Nothing
            End If

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            If Not gp Is Nothing Then
                ' AddOutputsToMap is given back the value read at the start, whether the run
                ' succeeded, was cancelled or failed.
                gp.AddOutputsToMap = bAddOutputs
            End If
        End Try

    End Function

End Class
