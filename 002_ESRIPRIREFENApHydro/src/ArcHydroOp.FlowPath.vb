' Hydrology preparation steps run through ArcGIS geoprocessing tools and ArcObjects, with every
' input and output layer looked up in the ApLayers collection by tag name. Two functions are thin
' wrappers: they set geoprocessor options, run one or two tools in a fixed order, restore the
' options, and return a status text. GenerateFlowPath does the heavy work. For each selected batch
' point it deletes earlier flow paths, traces a path over the flow direction grid, and can extend
' that path along drainage lines before storing it. It reports through numeric return codes and
' the ByRef exMessage text, then assigns HydroIDs to the flow path layer.
#Region "Imports"
Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework

#End Region


Partial Public Class ArcHydroOp
#Region "Class Member Variables"
#End Region

#Region "process"
    ''' <summary>
    ''' Builds the adjusted flow direction grid in two ordered steps. The whole FlowDirGrid raster
    ''' is first copied to the FdrStrAdj path, then the StreamFlowDir grid is mosaicked onto that
    ''' copy. Cells covered by the stream grid take its values and all other cells keep the copied
    ''' flow directions. The return value is a success text, or the exception text, which is also
    ''' placed in exMessage.
    ''' </summary>
    Public Shared Function AdjustFlowDirectioninStreams(ByVal apLayers As ApLayers, _
                                                        ByVal debug As Integer, _
                                                        ByRef trackcancel As ITrackCancel, _
                                                        ByRef messages As IGPMessages, _
                                                        ByRef exMessage As String) As String
        Dim pGP As IGeoProcessor
        Dim bOldOverwriteOutput As Boolean
        Dim bOldAddOutputsToMap As Boolean
        Dim sExtentOld, sExtent As String
        Dim sSnap As String
        Dim sMsg As String

        Try
            pGP = New GeoProcessor
            ' The previous geoprocessor settings are kept here so the Finally block can put them
            ' back whether the tools succeed or fail.
            bOldOverwriteOutput = pGP.OverwriteOutput
            ' Overwriting is needed because the copy targets a grid that may already exist from an
            ' earlier run.
            pGP.OverwriteOutput = True
            bOldAddOutputsToMap = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False

            Dim pFlowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pGeoDataset As IGeoDataset = CType(CType(pFlowDirGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
            Dim pStrFlowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("StreamFlowDir")
            Dim pStrSlpFdrGridLayer As ApLayer = apLayers.GetApLayerByTagName("FdrStrAdj")
            sExtentOld = pGP.GetEnvironmentValue("Extent")
            ' The extent environment takes a space-separated "xmin ymin xmax ymax" string; an
            ' extent from (100, 200) to (900, 800) becomes "100 200 900 800".
            sExtent = CStr(pGeoDataset.Extent.XMin) + " " + CStr(pGeoDataset.Extent.YMin) + " " + CStr(pGeoDataset.Extent.XMax) + " " + CStr(pGeoDataset.Extent.YMax)
            pGP.SetEnvironmentValue("Extent", sExtent)
            sSnap = pGP.GetEnvironmentValue("SnapRaster")
            ' Snapping to the flow direction grid keeps the copied and mosaicked cells aligned
            ' with its cell grid.
            pGP.SetEnvironmentValue("SnapRaster", pFlowDirGridLayer.FullDataPathFC)

            If (Not messages Is Nothing) Then
                messages.AddMessage("Copying fdr into strslpfdr grids...")
            End If

            Dim pVarArray As IVariantArray
            pVarArray = New VarArray
            pVarArray.Add(pFlowDirGridLayer.FullDataPathFC)
            pVarArray.Add(pStrSlpFdrGridLayer.FullDataPathFC)
            ' The copy must come first: the mosaic below writes into FdrStrAdj as an existing
            ' target raster.
            pGP.Execute("Copy_management", pVarArray, trackcancel)

            If (Not messages Is Nothing) Then
                messages.AddMessage("Mosaicking strslpfdr and strfdr grids...")
            End If
            pVarArray = New VarArray
            pVarArray.Add(pStrFlowDirGridLayer.FullDataPathFC)
            pVarArray.Add(pStrSlpFdrGridLayer.FullDataPathFC)
            ' With the "LAST" operator, cells that exist in both rasters take the value from the
            ' stream flow direction input rather than the copied value.
            pVarArray.Add("LAST")
            pGP.Execute("Mosaic_management", pVarArray, trackcancel)

            sMsg = "Adjusted Flow Direction in Streams successfully generated!"
        Catch ex As Exception
            ' Any failure of either tool ends here, so a failed copy skips the mosaic.
            exMessage = ex.ToString()
            sMsg = exMessage
        Finally
            ' Overwrite, add-to-map, extent and snap raster are all returned to the values read
            ' before the tools ran.
            If Not pGP Is Nothing Then
                pGP.OverwriteOutput = bOldOverwriteOutput
                pGP.AddOutputsToMap = bOldAddOutputsToMap
                pGP.SetEnvironmentValue("Extent", sExtentOld)
                pGP.SetEnvironmentValue("SnapRaster", sSnap)
            End If
        End Try

        Return sMsg
    End Function

    ''' <summary>
    ''' Forwards eight dataset paths to the CreateSinkStructures_archydro tool as positional
    ''' parameters. The order is DEM, draft deranged polygons, sink polygons, sink polygon grid,
    ''' sink points, sink point grid, stream, and draft sink points, and it must match the tool's
    ''' parameter order. Only AddOutputsToMap is changed on the geoprocessor, and it is restored
    ''' afterwards.
    ''' </summary>
    Public Shared Function CreateSinkStructures(ByRef aplayers As ApLayers, _
                                            ByVal trackCancel As ITrackCancel, _
                                            ByVal messages As IGPMessages, _
                                            ByRef exMessage As String) As String

        'Note: The tool assumes the Sag point and Sink launch point are colocated
        'so make sure that the Sink launch point are already at the right location

        Dim sMsg As String
        Dim apDEMLayer As ApLayer
        Dim aDraftDrainLayer As ApLayer
        Dim aDrainLayer As ApLayer
        Dim apDraftSinkLayer As ApLayer
        Dim apSinkPolyLayer As ApLayer
        Dim apSinkPolyGridLayer As ApLayer
        Dim apSinkPointLayer As ApLayer
        Dim apSinkPointGridLayer As ApLayer
        Dim pVarArray As IVariantArray
        Dim pGP As IGeoProcessor
        Dim bOldAddOutputsToMap As Boolean
        Try
            apDEMLayer = aplayers.GetApLayerByTagName("DEM")
            aDraftDrainLayer = aplayers.GetApLayerByTagName("DraftDerangedPoly")
            aDrainLayer = aplayers.GetApLayerByTagName("Stream")
            apDraftSinkLayer = aplayers.GetApLayerByTagName("DraftSinkPoint")
            apSinkPolyLayer = aplayers.GetApLayerByTagName("SinkPoly")
            apSinkPolyGridLayer = aplayers.GetApLayerByTagName("SinkPolyGrid")
            apSinkPointLayer = aplayers.GetApLayerByTagName("SinkPoint")
            apSinkPointGridLayer = aplayers.GetApLayerByTagName("SinkPointGrid")

            Dim drainLayerPath As String = aDrainLayer.FullDataPathFC
            ' A layer path of "Null" is replaced by "#", the geoprocessing placeholder for an
            ' optional parameter that is left unset, so the tool runs without stream or draft sink
            ' point input.
            If drainLayerPath = "Null" Then drainLayerPath = "#"
            Dim draftSinkLayerPath As String = apDraftSinkLayer.FullDataPathFC
            If draftSinkLayerPath = "Null" Then draftSinkLayerPath = "#"

            pGP = New GeoProcessor
            bOldAddOutputsToMap = pGP.AddOutputsToMap
            ' Tool outputs are kept out of the map while the tool runs; the old setting is
            ' restored in Finally.
            pGP.AddOutputsToMap = False

            pVarArray = New VarArray
            pVarArray.Add(apDEMLayer.FullDataPathFC)
            pVarArray.Add(aDraftDrainLayer.FullDataPathFC)
            pVarArray.Add(apSinkPolyLayer.FullDataPathFC)
            pVarArray.Add(apSinkPolyGridLayer.FullDataPathFC)
            pVarArray.Add(apSinkPointLayer.FullDataPathFC)
            pVarArray.Add(apSinkPointGridLayer.FullDataPathFC)
            pVarArray.Add(drainLayerPath)
            pVarArray.Add(draftSinkLayerPath)
            ' The tool receives trackCancel, so a cancel during the run surfaces as an exception
            ' and yields the error text.
            pGP.Execute("CreateSinkStructures_archydro", pVarArray, trackCancel)

            sMsg = "Sink structures successfully created!"
        Catch ex As Exception
            exMessage = ex.ToString()
            sMsg = exMessage
        Finally
            If pGP IsNot Nothing Then
                pGP.AddOutputsToMap = bOldAddOutputsToMap
            End If
        End Try

        Return sMsg
    End Function

    ''' <summary>
    ''' Creates one flow path polyline per selected BatchPoint feature and writes each point's
    ''' HydroID into the path's FEATUREID field. Returns 20003 when the selection cannot be read or
    ''' a point has no HydroID, and 20000 on cancel. Reaching the end returns 0, including after an
    ''' exception caught by the outer handler, so callers must also check exMessage. Per-point
    ''' failures do not stop the loop; they are appended to exMessage.
    ''' </summary>
    Public Shared Function GenerateFlowPath(ByVal apLayers As ApLayers, _
                                            ByVal debug As Integer, _
                                            ByRef trackcancel As ITrackCancel, _
                                            ByRef messages As IGPMessages, _
                                            ByRef exMessage As String) As Integer
        'Local variables
        Dim myutilgp As IGPUtilities2
        Dim aField As ApField
        Dim pGP As IGeoProcessor
        Dim bOldAddOutputsToMap As Boolean
        Dim bOldOverwriteOutput As Boolean
        Dim pGeoANAEnv As IRasterAnalysisEnvironment
        Dim pDelCursor As IFeatureCursor
        Dim pTest As IFeatureCursor
        Dim pFlowDirWorkspace As IWorkspace
        Dim pFilter As ISpatialFilter
        Dim pPnt As IPoint
        ' Filled by TraceByIDs with the object IDs of downstream drainage lines, and cleared after
        ' every point.
        Dim loopFeatids As Hashtable
        Dim iManNumID As Integer

        Try
            Dim sDefaultWorkspace As String
            Dim sOldExtent As String

            myutilgp = New GPUtilities
            Dim apUtils As New ApUtilsGen


            pGP = New GeoProcessor
            bOldAddOutputsToMap = pGP.AddOutputsToMap
            bOldOverwriteOutput = pGP.OverwriteOutput
            ' Read before any environment change, together with the add-to-map and overwrite
            ' settings.
            sOldExtent = pGP.GetEnvironmentValue("Extent")

            'Get the IN layer
            Dim apBatchPointLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pBatchPointsFLayer As IFeatureLayer = CType(apBatchPointLayer.pLayer, IFeatureLayer)
            Dim pBatchPointsFC As IFeatureClass = pBatchPointsFLayer.FeatureClass

            'Get the IN raster data
            Dim apFlowDirGridLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pGeoDataset As IGeoDataset = CType(CType(apFlowDirGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            'get the IN catchments layers
            Dim apCatchmentLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pCatchmentsFC As IFeatureClass = CType(apCatchmentLayer.pLayer, IFeatureLayer).FeatureClass

            'Get the drainage lines
            Dim apStreamLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim pDrainageLineFC As IFeatureClass = CType(apStreamLayer.pLayer, IFeatureLayer).FeatureClass

            'Get the output Flow path layer
            Dim apFlowPathLayer As ApLayer = apLayers.GetApLayerByTagName("FlowPath")
            Dim pFlowPathFC As IFeatureClass = CType(apFlowPathLayer.pLayer, IFeatureLayer).FeatureClass

            'get the ids of the fields in Catchments that need to be set
            aField = apCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")

            'get the id of the required field in Batch Point theme DraftePoint
            Dim pBatchFieldID As ApField = apBatchPointLayer.Fields.GetApFieldByTagName("HYDROID")

            'get the pid  of the required field in the output flow path
            Dim pFlowPathFID As ApField = apFlowPathLayer.Fields.GetApFieldByTagName("FEATUREID")

            'get the ids of the required fields 
            Dim iCatchmentID As Integer = pCatchmentsFC.FindField(aField.Name)
            'Get batch point hydroID field
            Dim iBatchPointHydroID As Integer = pBatchPointsFC.FindField(pBatchFieldID.Name)
            'get feature id
            Dim iFlowPathFID As Integer = pFlowPathFC.FindField(pFlowPathFID.Name)

            ' Passed to SetNewDefaultEnvironment, which builds an analysis environment whose
            ' extent and snap follow the flow direction grid.
            Dim pWorkspace As IWorkspace = Nothing

            'set the analysis extent and the snap raster as the flow direction  grid layer
            pGeoANAEnv = RasterHelper.SetNewDefaultEnvironment(pGeoDataset, exMessage, pWorkspace)
            'get the workspace to use for the calculation, It can actually be any workspace
            sDefaultWorkspace = pGeoANAEnv.OutWorkspace.PathName
            Dim bCreated As Boolean
            Dim defGDBName As String = "AHTemp.gdb"
            Dim myTempFGDB As IWorkspace
            ' The temporary file geodatabase "AHTemp.gdb" is opened, or created, inside the output
            ' workspace of that analysis environment.
            myTempFGDB = apUtils.Try2OpenOrCreateFileGDB(sDefaultWorkspace, defGDBName, 0, bCreated, Nothing, True)

            ' All deletes and inserts on the flow path class happen inside this edit session.
            ' Every early return and the outer Catch close it with True, and a normal finish
            ' closes it with False.
            myutilgp.SetupEditSession(pFlowPathFC)

            Dim pStepProgressor As IStepProgressor
            Dim pTrackCancel As ITrackCancel
            Dim pProcFeat As IFeature

            'get the selection set of features
            Dim pFCursor As IFeatureCursor
            Dim lCount As Long

            Dim sTemp As String
            Dim pSel As ISelectionSet

            ' GetLayerSelection returns an empty string on success and fills the cursor, the count
            ' and the selection set. Any other text aborts with code 20003.
            sTemp = GDBHelper.GetLayerSelection(pBatchPointsFLayer, pFCursor, lCount, exMessage, pSel, False)

            If sTemp <> "" Then
                exMessage = "Could not get the selection set for " + apBatchPointLayer.Name + "."
                If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
                myutilgp.CleanupEditSession(True)
                Return 20003
            End If

            ' The cancel tracker may not implement IStepProgressor; the failed conversion is
            ' swallowed and the progress bar is then simply skipped.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgressor = trackcancel
                End If
            Catch ex As Exception

            End Try

            ' The bar is only set up and shown for more than one point; with a single selected
            ' point it stays hidden.
            If (lCount > 1) AndAlso Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = lCount
                pStepProgressor.StepValue = 1
                pStepProgressor.Message() = "Generating Flow Paths..."
                pStepProgressor.Position() = 0
                pStepProgressor.Show()
            End If

            Dim pRasterProps As IRasterProps
            pRasterProps = pGeoDataset
            Dim dCellSizeX As Double = pRasterProps.MeanCellSize().X
            Dim dCellSizeY As Double = pRasterProps.MeanCellSize().Y

            Dim lFeatureCount As Long = 0
            ' Cancellation is checked on the trackcancel argument.
            pTrackCancel = trackcancel

            Dim sWorkspace As String = apFlowDirGridLayer.FullDataPath
            ' Opened from the flow direction grid's data path and released in the outer Finally.
            pFlowDirWorkspace = apUtils.OpenRasterWorkspace(sWorkspace)

            'get the outlet point 
            pProcFeat = pFCursor.NextFeature()
            Dim lStoreCount As Long = 0
            ' Each pass handles one selected point. The analysis environment it pushes and the
            ' objects it creates are undone in the inner Finally, so every point starts from the
            ' default environment.
            While Not pProcFeat Is Nothing
                lFeatureCount = lFeatureCount + 1
                Dim bEnvPushed As Boolean = False
                ' Cancel is checked before each point. Paths already stored stay in the class, the
                ' cursor is released and the edit session is closed before returning 20000.
                If Not pTrackCancel Is Nothing AndAlso Not pTrackCancel.Continue Then
                    If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
                    myutilgp.CleanupEditSession(True)
                    Return 20000    'return this if user presses on cancel

                End If

                Try

                    'sat analysis extent 
                    Dim pCatFeat As IFeature = Nothing
                    ' The analysis extent is narrowed to a catchment only when exactly one
                    ' catchment intersects the point. With zero or several matches, or any error
                    ' here, pCatFeat stays Nothing and the full grid extent is used.
                    Try
                        pFilter = New SpatialFilter
                        pFilter.Geometry = pProcFeat.ShapeCopy
                        pFilter.GeometryField = pCatchmentsFC.ShapeFieldName
                        pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        If pCatchmentsFC.FeatureCount(pFilter) = 1 Then
                            pTest = pCatchmentsFC.Search(pFilter, False)
                            pCatFeat = pTest.NextFeature()
                            If Not pCatFeat Is Nothing Then
                                pGeoANAEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                                                     pCatFeat.Extent.Envelope, _
                                                     pGeoDataset)

                                ' Pushing this environment makes the following raster operation
                                ' use the catchment extent; bEnvPushed ensures it is popped
                                ' exactly once for this point.
                                pGeoANAEnv.SetAsNewDefaultEnvironment()
                                bEnvPushed = True
                            End If
                        End If
                    Catch ex As Exception
                    Finally
                        If Not pFilter Is Nothing Then
                            Marshal.ReleaseComObject(pFilter)
                            pFilter = Nothing
                        End If
                        If Not pTest Is Nothing Then
                            Marshal.ReleaseComObject(pTest)
                            pTest = Nothing
                        End If
                    End Try


                    ' A point without a HydroID stops the whole run, not just this point, because
                    ' the path could not be keyed to it.
                    Dim val As Object = pProcFeat.Value(iBatchPointHydroID)
                    If IsDBNull(val) Then
                        exMessage = "HydroID is not assigned to the point feature!"
                        If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
                        myutilgp.CleanupEditSession(True)
                        Return 20003
                    End If

                    'need to clean up the flow path layer before generating new one
                    Dim pQFilter As IQueryFilter = New QueryFilter
                    ' The value is concatenated unquoted, so a HydroID of 1234 gives "FEATUREID =
                    ' 1234". Deleting those paths first makes a rerun replace a point's path
                    ' instead of duplicating it.
                    pQFilter.WhereClause = pFlowPathFID.Name & " = " & val & ""

                    pDelCursor = pFlowPathFC.Search(pQFilter, False)
                    Dim pFlowDelFeat As IFeature = pDelCursor.NextFeature()
                    While Not pFlowDelFeat Is Nothing
                        pFlowDelFeat.Delete()
                        pFlowDelFeat = pDelCursor.NextFeature()
                    End While
                    If Not pDelCursor Is Nothing Then
                        Marshal.ReleaseComObject(pDelCursor)
                        pDelCursor = Nothing
                    End If

                    ' The flow direction grid is passed as both the cost distance raster and the
                    ' backlink raster, with the batch point as the only destination. Only the
                    ' first polyline returned is used.
                    Dim pDistOp As IDistanceOp = New RasterDistanceOp
                    Dim geoColl As IGeometryCollection
                    Dim ptColl As IPointCollection = New Multipoint
                    ptColl.AddPoint(pProcFeat.ShapeCopy)
                    geoColl = pDistOp.CostPathAsPolyline(ptColl, pGeoDataset, pGeoDataset)
                    'should only be one polyline
                Dim sc As ISegmentCollection = New Polyline
                Dim pCurve As ICurve
                Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature


                'got a line that goes from the outlet point to the full-extent
                If geoColl.GeometryCount > 0 Then
                    pCurve = geoColl.Geometry(0)


                    ' Without a single containing catchment the flow path is just the traced line.
                    If pCatFeat Is Nothing Then
                        sc.AddSegmentCollection(pCurve)
                    Else
                        'trace the draft drainage line, and get the one-segment line that intersects the above line, and exentds to the 
                        'outer limit of the catchment
                        'then merge the three segments (cat feat line segment, snap-line segment, and the outter most segment)
                        'and insert them to the flow path line
                        Dim pDraftLine As ICurve
                        ' Looks for the drainage line whose DRAINID equals the catchment's
                        ' HydroID. The matching feature comes back in pFeat, and the returned
                        ' curve becomes the first part of the path.
                        pDraftLine = TraceToLineUsingID(pCurve, pDrainageLineFC, "DRAINID", CType(pCatFeat.Value(iCatchmentID), Long), pFeat, exMessage)
                        Dim pTraceLine As ISegmentCollection = pDraftLine

                        If Not pFeat Is Nothing Then
                            Dim pInLine As ICurve
                            Dim dAlong As Double
                            Dim dDist As Double
                            Dim bnew As Boolean
                            Dim pSubCurve As ICurve
                            Dim pOutLineSeg As ISegmentCollection = Nothing

                            pInLine = CType(pFeat.ShapeCopy, ICurve)
                            pPnt = New ESRI.ArcGIS.Geometry.Point

                            ' The trace's end point is located on the drainage line. A zero-length
                            ' trace uses the batch point instead. Because ratios are requested,
                            ' dAlong is a fraction of the line's length.
                            If pDraftLine.Length > 0 Then
                                pInLine.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pDraftLine.ToPoint, True, pPnt, dAlong, dDist, bnew)
                            Else
                                pInLine.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, CType(pProcFeat.ShapeCopy, IPoint), True, pPnt, dAlong, dDist, bnew)
                            End If

                            'cut the line which has the outlet point to the cross section line at the "dAlong" distance, and insert the
                            'cross section line to the flow path line
                            pInLine.GetSubcurve(dAlong, 1.0, True, pSubCurve)
                            'insert the cross section line

                            pOutLineSeg = pSubCurve

                            ' Trace segments are added first, then the drainage line from dAlong
                            ' to its end; both ends are given as ratios. For example, dAlong 0.25
                            ' keeps the downstream three quarters of the line.
                            sc.AddSegmentCollection(pTraceLine)

                            sc.AddSegmentCollection(pOutLineSeg)

                            'should add the loops feature lines to the flow paths
                            Dim ptblWorkspace As IWorkspace = CType(pDrainageLineFC, IDataset).Workspace
                            ' Looks for a table named after the stream layer plus "_FS" in the
                            ' drainage line workspace. Its FeatureID field index is taken only
                            ' when the table opens; otherwise iManNumID keeps its earlier value.
                            Dim ptbl As ITable = ApConfigWork.apProgMgr.pUtils.OpenTable(ptblWorkspace, apStreamLayer.Name & "_FS", "")
                            If Not ptbl Is Nothing Then iManNumID = ptbl.FindField("FeatureID")
                            Dim idxHydroID As Integer = pFeat.Fields.FindField("HydroID")
                            Dim iNextID As Integer = pFeat.Fields.FindField("NextDownID")
                            Dim loopFIDs As New Collection
                            Dim pSet As New ESRI.ArcGIS.esriSystem.SetClass

                            ' Follows HydroID to NextDownID links from the matched drainage line,
                            ' recording the IDs of further lines in loopFeatids.
                            Call ApHydroConfig.TraceByIDs(pFeat, idxHydroID, iNextID, False, ptbl, iManNumID, loopFIDs, loopFeatids)

                            If Not loopFeatids Is Nothing Then
                                If loopFeatids.Count > 0 Then
                                    ' Keys 0 to Count-1 are read with -1 as the default, and a
                                    ' missing or -1 entry is skipped. Each found feature's whole
                                    ' geometry is appended after the segments already collected.
                                    For i = 0 To loopFeatids.Count - 1
                                        Dim fid As Integer = ApConfigBasic.HashtableGetInteger(loopFeatids, i, -1)
                                        If fid <> -1 Then
                                            Dim loopFeature As IFeature = pDrainageLineFC.GetFeature(fid)

                                            sc.AddSegmentCollection(loopFeature.ShapeCopy)
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If

                End If

                ' The new path gets the batch point's HydroID in FEATUREID, which lets the delete
                ' step above find it on the next run.
                pFlowDelFeat = pFlowPathFC.CreateFeature()
                pFlowDelFeat.Shape = sc

                pFlowDelFeat.Value(iFlowPathFID) = val

                pFlowDelFeat.Store()

                lStoreCount = lStoreCount + 1
                ' The edit session is closed and reopened after every 5000 stored paths. With
                ' 12000 points it cycles after the 5000th and 10000th store, and the last 2000 are
                ' closed by the cleanup after the loop.
                If lStoreCount = 5000 Then
                    myutilgp.CleanupEditSession(True)
                    myutilgp.SetupEditSession(pFlowPathFC)
                    lStoreCount = 0
                End If

                Catch ex As Exception
                    ' A failed point is reported by OID and the loop moves on; several failures
                    ' are joined with line breaks.
                    If exMessage = "" Then
                        exMessage = "Flow path could not be generated for input batch point with OID= " + CType(pProcFeat.OID, String) + ": " + ex.Message + "."
                    Else
                        exMessage = exMessage + vbCrLf + "Flow path could not be generated for input batch point with OID= " + CType(pProcFeat.OID, String) + ": " + ex.Message + "."
                    End If
                    If s <> "" Then
                        exMessage += vbCrLf + s
                    End If
                Finally
                    ' Runs for every point, including the HydroID abort, so the pushed catchment
                    ' environment is always popped before the next point or the return.
                    If Not pFilter Is Nothing Then
                        Marshal.ReleaseComObject(pFilter)
                        pFilter = Nothing
                    End If
                    If Not pPnt Is Nothing Then
                        Marshal.ReleaseComObject(pPnt)
                        pPnt = Nothing
                    End If
                    If Not loopFeatids Is Nothing Then
                        loopFeatids.Clear()
                    End If
                    If bEnvPushed AndAlso Not pGeoANAEnv Is Nothing Then pGeoANAEnv.RestoreToPreviousDefaultEnvironment()
                End Try

                ' The next point is fetched after the inner Try, so a failed point still advances
                ' the cursor and the progress bar.
                pProcFeat = pFCursor.NextFeature()
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                    pStepProgressor.Message() = "Generating flow path " & CType(lFeatureCount, String)
                End If

            End While

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            'release the cursor

            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If


            ' Ends the edit session after the last point, before the HydroID tool runs on the same
            ' class.
            myutilgp.CleanupEditSession(False)


            Dim pVarInArray As IVariantArray
            pVarInArray = New VarArray
            pVarInArray.Add(apFlowPathLayer.FullDataPathFC)
            pVarInArray.Add("")
            ' AssignHydroID_archydro runs on the whole flow path class with an empty second
            ' parameter, after all edits have been closed.
            pGP.Execute("AssignHydroID_archydro", pVarInArray, trackcancel)

        Catch ex As Exception
            ' Closes the edit session with True when an exception escapes outside the per-point
            ' handler.
            If Not myutilgp Is Nothing Then
                myutilgp.CleanupEditSession(True)
            End If
            exMessage = ex.ToString()
        Finally
            If (pGP Is Nothing) Then
                pGP.AddOutputsToMap = bOldAddOutputsToMap
                pGP.OverwriteOutput = bOldOverwriteOutput
            End If
            'reset the original analysis environment
            If Not pGeoANAEnv Is Nothing Then
                ' Resets the analysis environment before releasing it.
                pGeoANAEnv.Reset()
                If (Not pGeoANAEnv Is Nothing) Then
                    Marshal.FinalReleaseComObject(pGeoANAEnv)
                    pGeoANAEnv = Nothing
                End If
            End If
            ' Releases any cursors, workspace, point or filter still held when the run ended
            ' early.
            If Not pDelCursor Is Nothing Then
                Marshal.ReleaseComObject(pDelCursor)
                pDelCursor = Nothing
            End If
            If Not pTest Is Nothing Then
                Marshal.ReleaseComObject(pTest)
                pTest = Nothing
            End If
            If Not pFlowDirWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pFlowDirWorkspace)
                pFlowDirWorkspace = Nothing
            End If
            If Not pPnt Is Nothing Then
                Marshal.ReleaseComObject(pPnt)
                pPnt = Nothing
            End If
            If Not pFilter Is Nothing Then
                Marshal.ReleaseComObject(pFilter)
                pFilter = Nothing
            End If

        End Try

    End Function
#End Region

End Class
