' Builds longest flow path lines for the drainage area features of the drainage area layer from a
' flow direction grid, writing one feature per area into the longest flow path feature class with
' DrainID set to the area's HydroID. For each area, older paths with the same DrainID are deleted
' and the flow grid is clipped to the polygon. Raster and geoprocessing tools then find the edge
' cell with the largest downstream flow length, turn it into a polygon, and use its centroid as
' the start of a traced path. The path is clipped to the area and reversed if needed so it keeps
' its traced start. Edits run in an edit session that is restarted every ten areas, failures for a
' single area become warnings or text in exMessage, and HydroIDs are assigned to the output at the
' end. The function returns 20000 on cancel, 20003 when the selection cannot be read, and
' otherwise 0.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

    'MUST have a flow grid and drainage areas.
    Public Shared Function LongestFlowPath(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages,
                                           ByRef exMessage As String) As Integer
        ' These are declared outside the Try so that the Finally block can release or restore
        ' whichever of them were assigned before a failure.
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim outputFeatureClass As IFeatureClass = Nothing
        Dim pGPUtilities As IGPUtilities2 = Nothing
        Dim pCurFtCursor As IFeatureCursor = Nothing
        Dim pRasEnv As IRasterAnalysisEnvironment = Nothing
        Dim pCurFeatureCursor As IFeatureCursor = Nothing
        Dim pWsFeatureWS As IWorkspace = Nothing
        Dim pGeoprocessor As IGeoProcessor = Nothing
        ' The geoprocessor's add-to-map and overwrite settings are read at the start and put back
        ' in Finally, because the loop sets them to False and True for its intermediate rasters.
        Dim bolAddToMap As Boolean
        Dim bolOverwrite As Boolean

        'boolean to detect whether or not and the reason
        'why a delineation does not occur for an area.
        Dim bNoDelineation As Boolean = False
        ' These are reset for each area; any path that sets them leads to the shared warning block
        ' at NextLine.
        Dim sNoDelineationReason As String = ""
        Try
            pGPUtilities = New GPUtilities
            Dim theUtils As New ApUtilsGen
            pGeoprocessor = New GeoProcessor
            bolAddToMap = pGeoprocessor.AddOutputsToMap
            bolOverwrite = pGeoprocessor.OverwriteOutput
            Dim extent As String = pGeoprocessor.GetEnvironmentValue("Extent") 'Save current geoprocessing extent setting.

            'set geoprocessing environment
            Dim ptGenerateLyrFlowDir As ApLayer
            ' Layers are looked up by tag. The flow direction layer is cast to a raster layer and
            ' the other two to feature layers; a failed cast lands in the outer Catch, which puts
            ' the error text into exMessage.
            ptGenerateLyrFlowDir = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pGeoFlowDir As IGeoDataset = CType(CType(ptGenerateLyrFlowDir.pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim lyrDrainageArea As ApLayer
            lyrDrainageArea = apLayers.GetApLayerByTagName("DrainageArea")
            Dim pDrainLayer As ILayer = lyrDrainageArea.pLayer
            Dim pDrainAreaFtLayer As IFeatureLayer = pDrainLayer
            Dim pDrainAreaFtClass As IFeatureClass = pDrainAreaFtLayer.FeatureClass

            Dim lyrLongestFlowPath As ApLayer
            lyrLongestFlowPath = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim pLongestFlowPathLayer As ILayer = lyrLongestFlowPath.pLayer
            Dim pLongestFlowPathFtLayer As IFeatureLayer = pLongestFlowPathLayer
            Dim pLongestFlowPathFtClass As IFeatureClass = pLongestFlowPathFtLayer.FeatureClass

            'get field with tag = HydroID from drainage area layer
            Dim pfield As ApField = lyrDrainageArea.Fields.GetApFieldByTagName("HYDROID")
            'get field with tag = DrainID from longest flow path layer
            Dim pField2 As ApField = lyrLongestFlowPath.Fields.GetApFieldByTagName("DRAINID")
            ' Field indexes are resolved once from the tagged field names and reused for every
            ' feature in the loop.
            Dim idxDrainageHydroID As Integer = pDrainAreaFtClass.FindField(pfield.Name)
            Dim idxLongestFlowPathDrainID As Integer = pLongestFlowPathFtClass.FindField(pField2.Name)

            Dim pInFlowDirGrid As IGeoDataset = pGeoFlowDir
            ' The helper builds the analysis environment from the flow direction grid. Its output
            ' workspace receives the intermediate rasters geozonefin, geobnd and geoinpt, and it
            ' is reset in Finally.
            pRasEnv = RasterHelper.SetNewDefaultEnvironment(pInFlowDirGrid, exMessage, Nothing)

            ' This path is later joined to raster names with no separator added.
            Dim strWorkspace As String = pRasEnv.OutWorkspace.PathName
            'create temporary geodatabase
            Dim bCreateGDB As Boolean
            Dim pWorkspace As IWorkspace
            ' A file geodatabase named AHTemp.gdb is opened or created inside the raster workspace
            ' to hold the temporary polygon feature classes made by RasterToPolygon.
            pWorkspace = CType(theUtils.Try2OpenOrCreateFileGDB(strWorkspace, "AHTemp.gdb", 0,
                                                              bCreateGDB, Nothing, True), IWorkspace)
            ' From here on, edits to the longest flow path class run inside an edit session. The
            ' session is restarted every ten areas in the loop, and ended after the loop and again
            ' in Finally.
            pGPUtilities.SetupEditSession(CType(pLongestFlowPathFtClass, IClass))

            Dim lngCount As Long
            ' GetLayerSelection returns an empty string on success, together with a cursor over
            ' the drainage area features to process and their count. Any other result skips all
            ' processing and returns 20003.
            Dim pSelectionSet As ISelectionSet
            'get cursor for input feature, set trackcancel
            If GDBHelper.GetLayerSelection(pDrainAreaFtLayer, pCurFeatureCursor, lngCount,
                                        exMessage, pSelectionSet, False) = "" Then
                'use stepprogressor from trackcancel
                Dim pStepProg As IStepProgressor
                ' The cast has its own Try because trackcancel need not implement IStepProgressor.
                ' If it does not, the exception is swallowed, pStepProg stays Nothing, and no
                ' progress is shown.
                Try
                    If Not trackcancel Is Nothing Then
                        pStepProg = CType(trackcancel, IStepProgressor)
                    End If
                Catch ex As Exception
                End Try

                ' The progress range is set up only when more than one area is processed, with one
                ' step per area. Step is still called in the loop whenever pStepProg exists.
                If lngCount > 1 AndAlso Not pStepProg Is Nothing Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = lngCount
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Generating Longest Flow Paths for " & lngCount &
                                        " drainage area features..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If

                Dim iArea As IArea
                Dim pDrainAreaFt As IFeature
                Dim pLongestFlowPathFt As IFeature
                Dim dblCellArea As Double
                Dim pRasterProps As IRasterProps = CType(pGeoFlowDir,
                                                     IRasterProps)
                ' This is the area of one flow grid cell, used to detect drainage areas that are a
                ' single cell; for example, cells of 30 by 30 map units give 900.
                dblCellArea = pRasterProps.MeanCellSize().X * pRasterProps.MeanCellSize().Y
                Dim lngAreaIdx As Long = 0
                Dim lngEditCount As Long
                Dim hydroID As Object
                Dim sPath As String = ptGenerateLyrFlowDir.FullDataPath
                ' The flow grid's raster workspace is opened here and held until Finally releases
                ' it.
                pWsFeatureWS = CType(theUtils.OpenRasterWorkspace(sPath), IWorkspace)

                ' This is the one-element zone list for Shrink, set to 1 because the mask raster
                ' geozonefin holds only the value 1.
                Dim pElements(0) As Integer
                pDrainAreaFt = pCurFeatureCursor.NextFeature

                lngEditCount = 0
                ' Each pass handles one drainage area inside its own Try, so an error in one area
                ' is reported and the loop continues with the next.
                While Not pDrainAreaFt Is Nothing
                    Try
                        'initialize
                        sNoDelineationReason = ""
                        bNoDelineation = False
                        ' lngAreaIdx counts every area visited, including skipped ones, and is
                        ' shown in the progress message.
                        lngAreaIdx += 1
                        'application level tracking cancel
                        If Not trackcancel Is Nothing Then
                            ' Cancel is checked before each area. Returning 20000 exits at once,
                            ' and Finally still ends the edit session with False and restores the
                            ' geoprocessor settings.
                            If Not trackcancel.Continue Then
                                LongestFlowPath = 20000
                                Exit Function
                            End If
                        End If
                        ' A null HydroID leaves no value to write as DrainID, so the area is only
                        ' reported as not delineated and the edit counter does not advance.
                        hydroID = pDrainAreaFt.Value(idxDrainageHydroID)
                        If IsDBNull(hydroID) Then
                            bNoDelineation = True
                            sNoDelineationReason = "HydroID is not assigned to the drainage area feature with OID= " &
                                                   pDrainAreaFt.OID & "."
                        Else
                            'clean previous generated features
                            Dim pDELqueryFilt As IQueryFilter = New QueryFilter
                            ' DrainID is compared with the HydroID as an unquoted literal. Every
                            ' existing path for the area is deleted first, so rerunning leaves one
                            ' path per area instead of adding another.
                            pDELqueryFilt.WhereClause = pField2.Name & " = " & hydroID & ""
                            pCurFtCursor = pLongestFlowPathFtClass.Search(pDELqueryFilt, False)
                            pLongestFlowPathFt = pCurFtCursor.NextFeature
                            While Not pLongestFlowPathFt Is Nothing
                                pLongestFlowPathFt.Delete()
                                pLongestFlowPathFt = pCurFtCursor.NextFeature
                            End While

                            ' The delete cursor is released right away because a new one is opened
                            ' for every area.
                            If Not pCurFtCursor Is Nothing Then
                                Marshal.ReleaseComObject(pCurFtCursor)
                                pCurFtCursor = Nothing
                            End If
                            'set analysis extent
                            Dim pRasterEnv As IRasterAnalysisEnvironment = pRasEnv
                            ' The same environment object is narrowed to the area's envelope,
                            ' snapped to the flow grid, and made the default. The raster operators
                            ' are created just after this so that they pick up this area's extent.
                            pRasterEnv.SetExtent(
                                esriRasterEnvSettingEnum.esriRasterEnvValue,
                                pDrainAreaFt.Extent.Envelope, pGeoFlowDir)
                            pRasEnv.SetAsNewDefaultEnvironment()
                            Dim pConvOp As IConversionOp = New RasterConversionOp
                            Dim pHydroOp As IHydrologyOp = New RasterHydrologyOp
                            Dim pZonalOp As IZonalOp = New RasterZonalOp
                            Dim pCondOp As IConditionalOp = New RasterConditionalOp
                            Dim pMathOp As ILogicalOp = New RasterMathOps
                            Dim pDistOp As IDistanceOp = New RasterDistanceOp
                            Dim pExtOp As IExtractionOp = New RasterExtractionOp

                            Dim curGeometry As IGeometryCollection
                            Dim pPolygon As IPolygon
                            pPolygon = CType(pDrainAreaFt.ShapeCopy, IPolygon)
                            ' An area whose rounded area equals the rounded cell area is a single
                            ' cell and has no path to trace. With 30 by 30 cells, an area of 900.4
                            ' rounds to 900 and matches, so a feature is stored with only its
                            ' DrainID and no shape.
                            If Math.Round(CType(pDrainAreaFt.ShapeCopy, IArea).Area, 0) = Math.Round(dblCellArea, 0) Then
                                pLongestFlowPathFt = pLongestFlowPathFtClass.CreateFeature
                                pLongestFlowPathFt.Value(idxLongestFlowPathDrainID) = hydroID
                                pLongestFlowPathFt.Store()
                            Else
                                'extract flow grid by drainage area polygon
                                Dim pGeoOutRaster As IGeoDataset = theUtils.ExtractByPolygon(pGeoFlowDir, pPolygon, 6, 0)

                                'Need a mask with 1 inside the drainage area feature.
                                Dim pMask1 As IGeoDataset = CType(New RasterMakerOp, IRasterMakerOp).MakeConstant(1, True)

                                'Use geoprocessor to execute Con_sa.
                                Dim args As IVariantArray
                                ' Intermediate rasters must stay off the map and must overwrite
                                ' the rasters of the same name left by the previous area, so these
                                ' settings are forced on every pass.
                                pGeoprocessor.AddOutputsToMap = False
                                pGeoprocessor.OverwriteOutput = True
                                args = New VarArray()
                                args.Add(pGeoOutRaster)
                                args.Add(pMask1)
                                args.Add(strWorkspace & "geozonefin")
                                ' Con writes 1 where the clipped flow grid is true (non-zero) and
                                ' NoData elsewhere, producing the zone raster geozonefin in the
                                ' raster workspace.
                                pGeoprocessor.Execute("Con_sa", args, Nothing)

                                Dim sinputraster As String = strWorkspace & "geozonefin"
                                Dim pGeoOutput As IGeoDataset
                                Dim vPass As Object
                                pElements(0) = 1
                                vPass = pElements
                                Dim pGeneralizeOp As IGeneralizeOp = New RasterGeneralizeOp
                                pGeoOutput = pGPUtilities.OpenRasterDatasetFromString(sinputraster)
                                Dim pGeoOutput2 As IGeoDataset
                                ' Shrink narrows zone 1 by one cell using the single-value zone
                                ' list, giving a copy of the zone that is one cell smaller.
                                pGeoOutput2 = pGeneralizeOp.Shrink(pGeoOutput, 1, vPass)

                                'use Number operator to detect where is out side of DA because output value of extractbymask is nonNoData
                                Dim pbitWise As IBitwiseOp = New RasterMathOps
                                args = New VarArray()
                                ' The condition holds only where the shrunken copy is NoData and
                                ' geozonefin is non-zero, so geobnd holds 1 on the cells removed
                                ' along the edge and NoData elsewhere. If a 5 by 5 block loses one
                                ' cell on every side, that leaves the 16 outer cells.
                                args.Add(pbitWise.And(pMathOp.IsNull(pGeoOutput2), pGeoOutput))
                                args.Add(pGeoOutput)
                                args.Add(strWorkspace & "geobnd")
                                pGeoprocessor.Execute("Con_sa", args, Nothing)
                                Dim pGeoBnd As IGeoDataset
                                pGeoBnd = pGPUtilities.OpenRasterDatasetFromString(strWorkspace &
                                                              "geobnd")
                                Dim pGeoFlowPathGrid As IGeoDataset
                                ' FlowLength with True measures each cell's downstream distance
                                ' along the clipped flow directions, with no weight raster.
                                pGeoFlowPathGrid = pHydroOp.FlowLength(pGeoOutRaster, True, Nothing)
                                Dim pGeoZoneGrid As IGeoDataset
                                ' With geobnd as the single zone, the maximum flow length over the
                                ' edge cells is written to every edge cell, and NoData is ignored.
                                pGeoZoneGrid = pZonalOp.ZonalStatistics(pGeoBnd, pGeoFlowPathGrid,
                                                                        esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
                                Dim pGeoInputGrid As IGeoDataset
                                ' NotEqual is 0 where a cell's flow length equals that maximum,
                                ' and SetNull drops every cell where it is 1. So geoinpt keeps the
                                ' maximum only at the edge cell or cells with the longest flow
                                ' length; for edge lengths 120, 450 and 450, both 450 cells
                                ' remain.
                                pGeoInputGrid = pMathOp.NotEqual(pGeoFlowPathGrid, pGeoZoneGrid)

                                args = New VarArray()
                                args.Add(pGeoInputGrid)
                                args.Add(pGeoZoneGrid)
                                args.Add(strWorkspace & "geoinpt")
                                pGeoprocessor.Execute("SetNull_sa", args, Nothing)
                                Dim pVectorInput As IGeoDataset
                                pVectorInput = pGPUtilities.OpenRasterDatasetFromString(strWorkspace &
                                                                                        "geoinpt")

                                'go back to polygon from raster
                                Dim sTempInFile As String = System.IO.Path.GetTempFileName()
                                Dim sTempOutFile As String = System.IO.Path.GetTempFileName()
                                Dim sTempInFCRaster As String =
                                    System.IO.Path.GetFileNameWithoutExtension(sTempInFile)
                                Dim sTempOutFCRaster As String =
                                    System.IO.Path.GetFileNameWithoutExtension(sTempOutFile)
                                System.IO.File.Delete(sTempInFile)
                                System.IO.File.Delete(sTempOutFile)
                                ' s is cleared so the warning branch further down repeats only a
                                ' message set during this conversion.
                                s = ""
                                Try
                                    pGeoprocessor.AddOutputsToMap = False
                                    pGeoprocessor.OverwriteOutput = True
                                    args = New VarArray()
                                    args.Add(strWorkspace & "geoinpt")
                                    args.Add(strWorkspace & sTempOutFCRaster)

                                    ' Int turns geoinpt into an integer raster, which
                                    ' RasterToPolygon takes as input; the result is written beside
                                    ' the other intermediate rasters.
                                    pGeoprocessor.Execute("Int_sa", args, Nothing)

                                    args = New VarArray()
                                    args.Add(strWorkspace & sTempOutFCRaster)
                                    args.Add(pWorkspace.PathName & "\" & sTempInFCRaster)
                                    args.Add("NO_SIMPLIFY")

                                    ' The cells become polygons in AHTemp.gdb without
                                    ' simplification, so the outlines follow the cell edges.
                                    pGeoprocessor.Execute("RasterToPolygon_conversion", args, Nothing)

                                    outputFeatureClass = pGPUtilities.OpenFeatureClassFromString(
                                         pWorkspace.PathName & "\" & sTempInFCRaster)
                                Catch ex1 As Exception
                                    s = ex1.Message
                                    outputFeatureClass = Nothing
                                    bNoDelineation = True
                                    sNoDelineationReason = ex1.Message

                                    GoTo NextLine

                                End Try

                                'Use intersect function with input DA polygon feature to get clipped lfp

                                If Not outputFeatureClass Is Nothing Then
                                    pFeatureCursor = outputFeatureClass.Search(Nothing, False)

                                    ' Only the first polygon is read, so when several cells tie
                                    ' for the maximum the others are ignored. Its centroid becomes
                                    ' the start point of the trace.
                                    iArea = CType(pFeatureCursor.NextFeature.ShapeCopy, IArea)
                                    If Not pFeatureCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pFeatureCursor)
                                        pFeatureCursor = Nothing
                                    End If

                                    Dim pMultipoint As IPointCollection = New Multipoint
                                    pMultipoint.AddPoint(iArea.Centroid)
                                    ' CostPathAsPolyline receives the flow direction grid as both
                                    ' its distance raster and its backlink raster and traces from
                                    ' the centroid. The first geometry of the result becomes the
                                    ' path.
                                    curGeometry = pDistOp.CostPathAsPolyline(pMultipoint, pGeoFlowDir, pGeoFlowDir)

                                    ' The path is stored unclipped first so that its start point
                                    ' can be captured before clipping.
                                    pLongestFlowPathFt = pLongestFlowPathFtClass.CreateFeature
                                    pLongestFlowPathFt.Shape = curGeometry.Geometry(0)
                                    pLongestFlowPathFt.Value(idxLongestFlowPathDrainID) = hydroID
                                    pLongestFlowPathFt.Store()
                                    'detect the clip to find out the overlay part
                                    Dim pTempDALFPcurve As ICurve
                                    pTempDALFPcurve = CType(pLongestFlowPathFt.ShapeCopy, ICurve)
                                    Dim pTempFromPt As IPoint = pTempDALFPcurve.FromPoint
                                    Dim pFlowPathGeo As IGeometry
                                    ' Intersecting with the drainage polygon in one dimension
                                    ' keeps only the parts of the path that lie inside the area.
                                    pFlowPathGeo = CType(pLongestFlowPathFt.ShapeCopy,
                                                         ITopologicalOperator).Intersect(pDrainAreaFt.ShapeCopy,
                                                                                       ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                                    pLongestFlowPathFt.Shape = pFlowPathGeo
                                    pLongestFlowPathFt.Store()
                                    pTempDALFPcurve = CType(pLongestFlowPathFt.ShapeCopy, ICurve)

                                    ' If the clipped line's start no longer equals the traced
                                    ' start, the line is reversed and stored again, so the saved
                                    ' path begins at the traced start point.
                                    If Not CType(pTempDALFPcurve.FromPoint,
                                                 IRelationalOperator).Equals(pTempFromPt) Then
                                        pTempDALFPcurve.ReverseOrientation()
                                        pLongestFlowPathFt.Shape = pTempDALFPcurve
                                        pLongestFlowPathFt.Store()
                                    End If
                                    ' The temporary feature class is released on every pass; the
                                    ' next area opens a new one under a new name.
                                    If Not outputFeatureClass Is Nothing Then
                                        Marshal.ReleaseComObject(outputFeatureClass)
                                        outputFeatureClass = Nothing
                                    End If
                                ElseIf Not messages Is Nothing Then
                                    messages.AddWarning(
                                        "Longest flow path could not be generated for input drainage area with OID= " &
                                        pDrainAreaFt.OID & ".")
                                    If s <> "" Then
                                        messages.AddWarning(s)
                                    End If
                                Else
                                    If exMessage = "" Then
                                        exMessage = "Longest flow path could not be generated for input drainage area with OID= " &
                                                    pDrainAreaFt.OID & "."
                                    Else
                                        exMessage = exMessage & vbCrLf &
                                                    "Longest flow path could not be generated for input drainage area with OID= " &
                                                    pDrainAreaFt.OID &
                                                    "."

                                    End If
                                    If s <> "" Then
                                        exMessage = exMessage & vbCrLf & s
                                    End If
                                End If
                            End If
                            ' Edits are batched: after every ten areas that reach this point, the
                            ' session is ended with True and reopened, and the counter restarts
                            ' from 0.
                            lngEditCount += 1
                            If lngEditCount = 10 Then
                                pGPUtilities.CleanupEditSession(True)
                                pGPUtilities.SetupEditSession(CType(pLongestFlowPathFtClass, IClass))
                                lngEditCount = 0
                            End If
                        End If
' This reporting is shared by the null HydroID case and the failed conversion. Each report starts
' with the area's OID and adds the reason on its own line when there is one.
NextLine:

                        If bNoDelineation Then
                            If Not messages Is Nothing Then
                                messages.AddWarning(
                                    "Longest flow path could not be generated for input drainage area with OID= " &
                                    pDrainAreaFt.OID & ".")
                                If sNoDelineationReason <> "" Then
                                    messages.AddWarning(sNoDelineationReason)
                                End If
                            Else
                                If exMessage = "" Then
                                    exMessage = "Longest flow path could not be generated for input drainage area with OID= " &
                                                pDrainAreaFt.OID & "."
                                Else
                                    exMessage = exMessage & vbCrLf &
                                                "Longest flow path could not be generated for input drainage area with OID= " &
                                                pDrainAreaFt.OID &
                                                "."

                                End If
                                If sNoDelineationReason <> "" Then
                                    exMessage = exMessage & vbCrLf & sNoDelineationReason
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' Any other error in this area is reported with the full exception text,
                        ' and the loop moves on to the next feature.
                        s = ex.ToString
                        If Not messages Is Nothing Then
                            messages.AddWarning(
                                "Longest flow path could not be generated for input drainage area with OID= " &
                                pDrainAreaFt.OID & ".")
                            If s <> "" Then
                                messages.AddWarning(s)
                            End If
                        Else
                            If exMessage = "" Then
                                exMessage = "Longest flow path could not be generated for input drainage area with OID= " &
                                            pDrainAreaFt.OID & "."
                            Else
                                exMessage = exMessage & vbCrLf &
                                            "Longest flow path could not be generated for input drainage area with OID= " &
                                            pDrainAreaFt.OID &
                                            "."

                            End If
                            If s <> "" Then
                                exMessage = exMessage & vbCrLf & s
                            End If
                        End If
                    End Try
                    ' The next feature is fetched outside the per-area Try, so an error here ends
                    ' the loop through the outer Catch.
                    pDrainAreaFt = pCurFeatureCursor.NextFeature
                    If Not pStepProg Is Nothing Then
                        ' Progress advances once per area, whether or not a path was made.
                        pStepProg.Message = "Computing longest flow path " & lngAreaIdx
                        pStepProg.Step()
                    End If
                End While

                If Not pStepProg Is Nothing Then
                    'HideProgressor
                    pStepProg.Hide()
                End If
                If Not pCurFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCurFeatureCursor)
                    pCurFeatureCursor = Nothing
                End If
                ' The last partial batch is closed with False before the geoprocessing tool runs
                ' on the feature class.
                pGPUtilities.CleanupEditSession(False)

                'AssignHydroIDLFP_archydro
                Dim pArgsAssignHydroID As IVariantArray
                ' AssignHydroID_archydro runs on the longest flow path feature class path with an
                ' empty second argument, and trackcancel is passed through, once all paths are
                ' written.
                pArgsAssignHydroID = New VarArray
                pArgsAssignHydroID.Add(lyrLongestFlowPath.FullDataPathFC)

                pArgsAssignHydroID.Add("")
                pGeoprocessor.Execute("AssignHydroID_archydro", pArgsAssignHydroID, trackcancel)

            Else
                ' No area is processed when the selection cannot be read.
                exMessage = "Could not get the selection set for " & lyrDrainageArea.Name & "."
                LongestFlowPath = 20003
            End If

            ' On this path no return value is assigned, so the Integer default of 0 is returned.
            Exit Function
        Catch ex As Exception
            ' An error outside the per-area handling is reported only through exMessage, and the
            ' return value stays 0.
            exMessage = ex.ToString
        Finally
            ' Finally runs on every exit, including the cancel return. It ends any open edit
            ' session with False and puts back the geoprocessor settings saved at the start.
            If Not pGPUtilities Is Nothing Then
                pGPUtilities.CleanupEditSession(False)
            End If
            If Not pGeoprocessor Is Nothing Then
                pGeoprocessor.AddOutputsToMap = bolAddToMap
                pGeoprocessor.OverwriteOutput = bolOverwrite
            End If
            ' The shared raster environment, last narrowed to one area's extent, is reset and then
            ' fully released.
            If Not pRasEnv Is Nothing Then
                pRasEnv.Reset()
                If Not pRasEnv Is Nothing Then
                    Marshal.FinalReleaseComObject(pRasEnv)
                    pRasEnv = Nothing
                End If
            End If
            ' Cursors and the temporary feature class are also released here, which covers exits
            ' that skipped their release inside the loop.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pCurFtCursor Is Nothing Then
                Marshal.ReleaseComObject(pCurFtCursor)
                pCurFtCursor = Nothing
            End If
            If Not outputFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(outputFeatureClass)
                outputFeatureClass = Nothing
            End If
            If Not pWsFeatureWS Is Nothing Then
                Marshal.ReleaseComObject(pWsFeatureWS)
                pWsFeatureWS = Nothing
            End If
            If Not pCurFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pCurFeatureCursor)
                pCurFeatureCursor = Nothing
            End If
        End Try
    End Function
End Class
