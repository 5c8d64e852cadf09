' Builds the drainage-line feature class by tracing flow paths over a flow direction grid,
' starting from the digitized stream network and a flow-split table. The start points of head
' streams are traced in one raster cost-path run, and the result is copied into the DrainageLine
' target. Each flow-split row then adds vector traces that begin one cell into the downstream
' lines. The stored lines are split at stream pseudo nodes and at overlaps, spatially identical
' copies are deleted, and Arc Hydro geoprocessing tools assign HydroIDs, node IDs and
' next-downstream links. Edits run in an edit session that is closed and reopened in batches of
' 500 changes.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Returns a status text: a success message, a message naming the null field that stopped the
    ''' run, or the exception text, which is also written to exMessage. The Stream, FlowDirGrid and
    ''' DrainageLine tags must resolve to layers. SinkWatershedGrid and SinkLink are optional and
    ''' change which streams and which flow-direction cells are used. stepSize is the distance, in
    ''' the stream's map units, by which each downstream line is walked when looking for the first
    ''' point outside its starting cell.
    ''' </summary>
    Public Shared Function DrainageLineFromStream(ByVal apLayers As ApLayers, ByVal flowSplitTable As ITable, ByVal stepSize As Double, ByVal debug As Integer,
                                                  ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim flowDirGrid As IGeoDataset
        Dim apStream As ApLayer
        Dim streamFeatureClass As IFeatureClass
        Dim apDrainageLine As ApLayer
        Dim drainageLineLayer As IFeatureLayer
        Dim drainageLineFeatureClass As IFeatureClass
        ' Holds the flow-split row's NEXTDOWNID first; within the same iteration it can be
        ' replaced by the stream line's own NEXTDOWNID and is then re-read from the row.
        Dim nextDownID As Object
        Dim rowCount As Long
        Dim ndCursor As ICursor = Nothing
        Dim gp As GeoProcessor
        Dim streamFeatureCursor As IFeatureCursor = Nothing
        Dim closestFC As IFeatureCursor = Nothing
        ' Owns the edit session on the drainage-line class for the whole run; Cleanup is called
        ' with False on normal paths and with True on the failure paths.
        Dim gpUtilities2 As IGPUtilities2 = New GPUtilities()
        Dim utils As New ApUtilsGen
        ' Kept at function scope so the Finally block can restore the previous default raster
        ' environment, including after an early Return.
        Dim rasterEnv As IRasterAnalysisEnvironment = Nothing

        Dim layerName As String
        Dim streamFeature As IFeature
        Dim n As Long
        Dim streamLine As ICurve
        Dim splitLine As ILine
        Dim closestFeature As IFeature
        Dim comment As String
        Dim index As Long
        Dim nearestDistance As Double
        Dim splitStreamLine As ISegmentCollection
        ' asRatio is never assigned, so it stays False and QueryPointAndDistance reports its
        ' distances in map units.
        Dim asRatio As Boolean
        Dim streamLineMerged As Boolean
        Dim selectedStreamLine As ICurve
        Dim newStreamPoint As IPoint
        Dim newStreamLine As ICurve
        Dim tempStreamPoints As IPointCollection
        Dim processCount As Long
        Dim subStreamLine As ICurve
        Dim flowPathLine As ICurve
        Dim flowPathLineGeoDataset As IGeometryCollection
        Dim costPath As IGeoDataset
        Dim pointsGeoData As IGeoDataset
        Dim pathLineDataSet As IDataset
        Dim array As IVariantArray
        Dim nullSinkLink As IGeoDataset
        Dim sinkLinkGrid As IGeoDataset
        Dim sinkWatershedGrid As IGeoDataset
        Dim sinkPath As String
        Dim apSinkLinkGrid As ApLayer
        Dim logicalOp As ILogicalOp
        Dim rasterDistOp As IDistanceOp
        Dim spatialFilter As ISpatialFilter
        Dim rowNumber As Long
        Dim row As IRow
        Dim drainageCount As Long
        ' xMin and yMin receive the distance along the candidate curve and the distance from it;
        ' only yMin is tested.
        Dim xMin As Double
        Dim yMin As Double
        Dim id As Object
        Dim featureID As Object
        Dim firstPoint1 As IPoint
        Dim searchStreamLine As IFeature
        Dim relationalOperator As IRelationalOperator
        Dim firstPointStreamSpatialRef As IGeoDataset
        Dim newQueryFilter As IQueryFilter

        Try

            ' May be replaced below by a copy masked with the sink links; all cost-path traces
            ' read whichever grid this variable holds at that point.
            flowDirGrid = CType(CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster, IGeoDataset)
            apStream = apLayers.GetApLayerByTagName("Stream")
            streamFeatureClass = CType(apStream.pLayer, IFeatureLayer).FeatureClass
            ' Refreshes the ApLayer's field indexes against the stream table so the index values
            ' read below match the feature class's field order.
            apStream.Fields.UpdateFieldsIndex(CType(streamFeatureClass, ITable))
            apDrainageLine = apLayers.GetApLayerByTagName("DrainageLine")
            drainageLineLayer = CType(apDrainageLine.pLayer, IFeatureLayer)

            Dim fidIndex As Long
            Dim nextDownIDIndex As Long
            Dim stream3DFeatureClass As IFeatureClass
            Dim streamLayer As IFeatureLayer
            Dim fromNodeIndex As Long
            Dim nextDownIndex As Long
            Dim hydroIDField As ApField
            Dim toNodeField As ApField
            Dim totalFeatureCount As Long

            ' FEATUREID and NEXTDOWNID are both matched against stream HYDROID values later;
            ' FindField gives -1 when a name is absent.
            fidIndex = flowSplitTable.Fields.FindField("FEATUREID")
            nextDownIDIndex = flowSplitTable.Fields.FindField("NEXTDOWNID")
            streamLayer = CType(apStream.pLayer, IFeatureLayer)
            ' This is the same feature class as streamFeatureClass; both refer to the Stream
            ' layer's class.
            stream3DFeatureClass = streamLayer.FeatureClass

            fromNodeIndex = apStream.Fields.GetApFieldByTagName("FROMNODE").index
            nextDownIndex = apStream.Fields.GetApFieldByTagName("NEXTDOWNID").index
            hydroIDField = apStream.Fields.GetApFieldByTagName("HYDROID")
            toNodeField = apStream.Fields.GetApFieldByTagName("TONODE")
            ' Used only in the progress message of the pseudo-node pass.
            totalFeatureCount = stream3DFeatureClass.FeatureCount(Nothing)

            Dim rasterHelperInstance As New RasterHelper

            ' Sets the raster analysis defaults from the flow direction grid; the environment's
            ' OutWorkspace is where the StreamToFeature shapefile is looked up later.
            rasterEnv = RasterHelper.SetNewDefaultEnvironment(flowDirGrid, layerName, Nothing)

            'create polyline of pseudo nodes
            Dim apSinkWatershedPolyLayer As ApLayer
            Dim dName As IDataset
            ' When present, the sink watershed raster is turned into a polygon shapefile, and its
            ' path is later used to filter which streams are scanned.
            apSinkWatershedPolyLayer = apLayers.GetApLayerByTagName("SinkWatershedGrid")
            If Not apSinkWatershedPolyLayer.pLayer Is Nothing Then
                sinkWatershedGrid = CType(CType(apSinkWatershedPolyLayer.pLayer, IRasterLayer).Raster, IGeoDataset)
                If Not sinkWatershedGrid Is Nothing Then
                    dName = CType(New RasterConvertHelperClass().ToShapefile(sinkWatershedGrid, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon,
                                                                             rasterEnv), IDataset)
                    ' The path is a plain concatenation, so the workspace PathName must already
                    ' end with a separator for the .shp path to resolve.
                    sinkPath = dName.Workspace.PathName + dName.BrowseName + ".shp"
                End If
            End If

            apSinkLinkGrid = apLayers.GetApLayerByTagName("SinkLink")

            ' Where SinkLink has a value, IsNull gives 0, and Con with no false raster yields
            ' NoData. For example, a cell with sink link 12 loses its flow direction, while a cell
            ' with NoData sink link keeps its direction, such as 4.
            If Not apSinkLinkGrid.pLayer Is Nothing Then
                sinkLinkGrid = CType(CType(apSinkLinkGrid.pLayer, IRasterLayer).Raster, IGeoDataset)
                If Not sinkLinkGrid Is Nothing Then
                    'remove them from the flow direction grid
                    Dim ConOp As IConditionalOp
                    ConOp = New RasterConditionalOp
                    logicalOp = New RasterMathOps
                    nullSinkLink = logicalOp.IsNull(sinkLinkGrid)
                    flowDirGrid = ConOp.Con(nullSinkLink, flowDirGrid)
                End If
            End If

            rasterDistOp = New RasterDistanceOp()

            ' Without sink watersheds every stream is scanned for head streams; otherwise the scan
            ' is limited to the streams left after the selection below.
            If apSinkWatershedPolyLayer.pLayer Is Nothing Then
                streamFeatureCursor = stream3DFeatureClass.Search(Nothing, False)
            Else
                Dim streamPointsSelectionSet1 As ISelectionSet

                Dim streamFeatureSelection1 As IFeatureSelection

                streamFeatureSelection1 = CType(streamLayer, IFeatureSelection)
                streamPointsSelectionSet1 = streamFeatureSelection1.SelectionSet

                ' Geoprocessing select-by-location marks the streams in the layer named
                ' apStream.Name that intersect the sink watershed polygons.
                GDBHelper.SelectFeaturesByLocationGP(apStream.Name, sinkPath, "INTERSECT", exMessage)
                streamFeatureSelection1.SelectionSet.Refresh()
                ' With no filter, every feature is XORed against the current selection. This
                ' inverts it, leaving the streams that do not intersect a sink watershed.
                streamFeatureSelection1.SelectFeatures(Nothing, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultXOR, False)
                streamPointsSelectionSet1 = streamFeatureSelection1.SelectionSet
                streamPointsSelectionSet1.Refresh()
                ' The selection set's Search fills streamFeatureCursor through its ByRef argument.
                streamPointsSelectionSet1.Search(Nothing, False, streamFeatureCursor)
            End If
            streamFeature = streamFeatureCursor.NextFeature

            processCount = 0
            ' Collects the start points of head streams; all of them are traced together in a
            ' single raster run below.
            tempStreamPoints = New Multipoint
            messages.AddMessage("Identifying head streams...")
            drainageCount = 0
888:
            ' A GoTo loop over the stream cursor, equivalent to a While loop that ends when
            ' NextFeature returns Nothing.
            If Not streamFeature Is Nothing Then

                processCount = processCount + 1

                id = streamFeature.Value(fromNodeIndex)
                If IsDBNull(id) Then
                    ' Returning here happens before any edit session is opened; the Finally block
                    ' still releases the cursor and restores the raster environment.
                    Return "Null value found for FromNode. Please assign FromNode/ToNode and try again!"
                End If

                newQueryFilter = New QueryFilter
                ' A line is a head stream when no stream's TONODE equals its FROMNODE. For
                ' example, FROMNODE 15 with no line having TONODE 15 adds that line's FromPoint.
                ' The value is concatenated unquoted, so node IDs must be numeric.
                newQueryFilter.WhereClause = toNodeField.Name & " = " & id
                If stream3DFeatureClass.FeatureCount(newQueryFilter) = 0 Then
                    newStreamLine = CType(streamFeature.ShapeCopy, ICurve)

                    tempStreamPoints.AddPoint(newStreamLine.FromPoint)

                End If
                streamFeature = streamFeatureCursor.NextFeature
                GoTo 888
            End If

            ' Released before the variable is reused for the flow-split lookups.
            If Not streamFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
            End If

            messages.AddMessage("Tracing flowpath from the starting point of head streams...")

            Dim extractionOperation As IExtractionOp
            Dim hydrologyOp As IHydrologyOp
            Dim newFlowDirGrid As IGeoDataset

            extractionOperation = New RasterExtractionOpClass
            newFlowDirGrid = flowDirGrid
            ' Keeps flow-direction values only in the cells under the head-stream points, giving
            ' the source raster for the cost path.
            pointsGeoData = extractionOperation.Points(newFlowDirGrid, tempStreamPoints, True)
            ' The flow direction grid serves as both the cost-distance and the backlink input.
            ' ForEachCell produces a separate path from each source cell, following the backlink
            ' directions.
            costPath = rasterDistOp.CostPath(pointsGeoData, newFlowDirGrid, newFlowDirGrid, esriGeoAnalysisPathEnum.esriGeoAnalysisPathForEachCell)
            hydrologyOp = New RasterHydrologyOp
            ' Vectorizes the path raster into polylines; False turns off simplification, so the
            ' lines keep their cell-by-cell shape.
            pathLineDataSet = CType(CType(hydrologyOp.StreamToFeature(costPath, newFlowDirGrid, False), IFeatureClass), IDataset)
            array = New VarArray
            ' CopyFeatures reads the shapefile from the raster environment's output workspace and
            ' writes it to the DrainageLine target. All later edits and tools work on that copy,
            ' opened by the same path.
            array.Add(rasterEnv.OutWorkspace.PathName + pathLineDataSet.Name & ".shp")
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            gp = New GeoProcessor
            gp.Execute("CopyFeatures_management", array, trackcancel)
            drainageLineFeatureClass = gpUtilities2.OpenFeatureClassFromString(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            gpUtilities2.SetupEditSession(drainageLineFeatureClass)

            ' Cursor over every flow-split row; rowCount only feeds the progress message.
            ndCursor = flowSplitTable.Search(Nothing, False)
            rowCount = flowSplitTable.RowCount(Nothing)
            row = ndCursor.NextRow
            drainageCount = 0
            ' The drainage-line class viewed as a geodataset; its spatial reference and extent
            ' configure the feature index below.
            firstPointStreamSpatialRef = CType(drainageLineFeatureClass, IGeoDataset)

            Dim newFeatureIndex As IFeatureIndex2
            Dim dummyIndexQuery As IIndexQuery2

            Dim xMinBound As Double
            Dim yMinBound As Double
            Dim xMaxBound As Double
            Dim yMaxBound As Double
            Dim meanCellSize As Double
            ' The in-memory index over the drainage lines is built before any flow-split traces
            ' are stored. Its NearestFeature query supplies the split threshold in the pseudo-node
            ' pass.
            newFeatureIndex = New FeatureIndexClass
            ' A tracker is made here only when the caller passed none; the caller's tracker is
            ' kept for the index build and the later geoprocessing calls.
            If trackcancel Is Nothing Then trackcancel = New CancelTracker
            dummyIndexQuery = CType(newFeatureIndex, IIndexQuery2)
            newFeatureIndex.FeatureClass = drainageLineFeatureClass
            newFeatureIndex.OutputSpatialReference(drainageLineFeatureClass.ShapeFieldName) = firstPointStreamSpatialRef.SpatialReference
            newFeatureIndex.Index(trackcancel, firstPointStreamSpatialRef.Extent)

            ' CheckSameCell receives the grid's upper-left corner (xMinBound, yMaxBound) and the
            ' mean cell size to decide whether two points fall in the same cell.
            flowDirGrid.Extent.QueryCoords(xMinBound, yMinBound, xMaxBound, yMaxBound)
            meanCellSize = RasterHelper.GetMeanCellSize(CType(flowDirGrid, IRaster), layerName)
            processCount = 0
            gpUtilities2.SetupEditSession(drainageLineFeatureClass)
            messages.AddMessage("Tracing flowpath from the starting point of flow splits: processing " & rowCount & " splits...")
9999:
            ' A GoTo loop over the flow-split rows; each row can store up to two drainage-line
            ' features.
            If Not row Is Nothing Then
                processCount = processCount + 1

                featureID = row.Value(fidIndex)
                firstPoint1 = Nothing
                ' Null checks close the edit session with True before returning, matching the
                ' outer Catch.
                If IsDBNull(featureID) Then
                    gpUtilities2.CleanupEditSession(True)
                    Return "Null value found for FeatureID in FlowSplit Table. Please run 'Find Next Downstream Line' function and try again!"
                End If

                nextDownID = row.Value(nextDownIDIndex)
                If IsDBNull(nextDownID) Then
                    gpUtilities2.CleanupEditSession(True)
                    Return "Null value found for NextDownID in FlowSplit Table. Please run 'Find Next Downstream Line' function and try again!"
                End If

                newQueryFilter = New QueryFilter
                ' Finds the stream line whose HYDROID equals the row's FEATUREID, so its own
                ' downstream link can be followed.
                newQueryFilter.WhereClause = hydroIDField.Name & " = " & featureID
                streamFeatureCursor = stream3DFeatureClass.Search(newQueryFilter, False)
                searchStreamLine = streamFeatureCursor.NextFeature

                If Not searchStreamLine Is Nothing Then
                    ' nextDownID is overwritten with the stream line's NEXTDOWNID, so this first
                    ' trace follows the line downstream of the split line as recorded on the
                    ' stream.
                    nextDownID = searchStreamLine.Value(nextDownIndex)
                    If IsDBNull(nextDownID) Then
                        gpUtilities2.CleanupEditSession(True)
                        Return "Null value found for NextDownID for line feature. Please run 'Find Next Downstream Line' function and try again!"
                    End If

                    If Not streamFeatureCursor Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                        streamFeatureCursor = Nothing
                    End If

                    newQueryFilter = New QueryFilter
                    newQueryFilter.WhereClause = hydroIDField.Name & " = " & nextDownID
                    streamFeatureCursor = stream3DFeatureClass.Search(newQueryFilter, False)

                    searchStreamLine = streamFeatureCursor.NextFeature

                    If Not searchStreamLine Is Nothing Then
                        newStreamLine = CType(searchStreamLine.ShapeCopy, ICurve)
                        ' Snaps the downstream line's start to its cell centre. The connecting
                        ' segment is drawn from this point, and the second trace below reuses it
                        ' as well.
                        firstPoint1 = utils.SnapToCellCenter(newStreamLine.FromPoint, CType(flowDirGrid, IRaster))

                        'traverse the stream from downstream end until an intersection with itself is found
                        Dim distances As Double
                        ' Example: with cells 30 wide and stepSize 10, distance 0 is trivially in
                        ' the same cell. The walk tries 10, 20 and so on until a sub-curve starts
                        ' in another cell. If the whole line lies in one cell, flowPathLine is the
                        ' last sub-curve tried.
                        distances = 0
                        While distances < newStreamLine.Length
                            newStreamLine.GetSubcurve(distances, newStreamLine.Length, False, flowPathLine)
                            If RasterHelper.CheckSameCell(xMinBound, yMaxBound, flowPathLine.FromPoint, newStreamLine.FromPoint, meanCellSize, exMessage) Then
                                distances = distances + stepSize
                            Else
                                Exit While
                            End If

                        End While

                        tempStreamPoints = New Multipoint
                        tempStreamPoints.AddPoint(flowPathLine.FromPoint)
                        ' Traces downstream from the first point outside the start cell over the
                        ' same grid, used again as cost and backlink; the result is a geometry
                        ' collection of polylines.
                        flowPathLineGeoDataset = rasterDistOp.CostPathAsPolyline(tempStreamPoints, newFlowDirGrid, newFlowDirGrid)

                        If flowPathLineGeoDataset.GeometryCount > 0 Then

                            subStreamLine = CType(flowPathLineGeoDataset.Geometry(0), ICurve)
                            splitStreamLine = CType(subStreamLine, ISegmentCollection)

                            ' If the trace does not begin at the snapped start, a straight segment
                            ' is inserted at index 0 so the stored line begins at that cell
                            ' centre; on an empty path it becomes the only segment.
                            If Not CType(firstPoint1, IRelationalOperator).Equals(subStreamLine.FromPoint) Then

                                splitLine = New LineClass
                                splitLine.PutCoords(firstPoint1, subStreamLine.FromPoint)

                                If splitStreamLine.SegmentCount = 0 Then
                                    splitStreamLine.AddSegment(CType(splitLine, ISegment))
                                Else
                                    splitStreamLine.AddSegment(CType(splitLine, ISegment), 0)
                                End If
                            End If

                            newStreamLine = CType(splitStreamLine, ICurve)

                            ' Zero-length results are not stored.
                            If newStreamLine.Length > 0 Then
                                Dim newStreamFeatureBuffer As IFeature

                                newStreamFeatureBuffer = CType(drainageLineFeatureClass.CreateFeature(), IFeature)
                                newStreamFeatureBuffer.Shape = CType(splitStreamLine, IGeometry)
                                newStreamFeatureBuffer.Store()
                            End If
                        End If
                    End If
                    ' Released here because the cursor variable is reassigned right after for the
                    ' second lookup.
                    Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                    streamFeatureCursor = Nothing
                End If
                ' The second trace uses the flow-split table's own NEXTDOWNID, re-read because the
                ' variable was overwritten above.
                nextDownID = row.Value(nextDownIDIndex)

                newQueryFilter = New QueryFilter
                newQueryFilter.WhereClause = hydroIDField.Name & " = " & nextDownID
                streamFeatureCursor = stream3DFeatureClass.Search(newQueryFilter, False)

                searchStreamLine = streamFeatureCursor.NextFeature

                If Not searchStreamLine Is Nothing Then
                    newStreamLine = CType(searchStreamLine.ShapeCopy, ICurve)

                    ' The start point is taken from this line only when the first trace found no
                    ' stream. Otherwise the connecting segment runs from the first trace's snapped
                    ' point.
                    If firstPoint1 Is Nothing Then
                        firstPoint1 = utils.SnapToCellCenter(newStreamLine.FromPoint, CType(flowDirGrid, IRaster))
                    End If

                    'traverse the stream from downstream end until an intersection with itself is found
                    Dim distances As Double
                    distances = 0
                    While distances < newStreamLine.Length
                        newStreamLine.GetSubcurve(distances, newStreamLine.Length, False, flowPathLine)
                        If RasterHelper.CheckSameCell(xMinBound, yMaxBound, flowPathLine.FromPoint, newStreamLine.FromPoint, meanCellSize, exMessage) Then
                            distances = distances + stepSize
                        Else
                            Exit While
                        End If

                    End While

                    tempStreamPoints = New Multipoint
                    tempStreamPoints.AddPoint(flowPathLine.FromPoint)
                    flowPathLineGeoDataset = rasterDistOp.CostPathAsPolyline(tempStreamPoints, newFlowDirGrid, newFlowDirGrid)

                    If flowPathLineGeoDataset.GeometryCount > 0 Then

                        subStreamLine = CType(flowPathLineGeoDataset.Geometry(0), ICurve)
                        splitStreamLine = CType(subStreamLine, ISegmentCollection)
                        If Not CType(firstPoint1, IRelationalOperator).Equals(subStreamLine.FromPoint) Then

                            splitLine = New LineClass
                            splitLine.PutCoords(firstPoint1, subStreamLine.FromPoint)

                            If splitStreamLine.SegmentCount = 0 Then
                                splitStreamLine.AddSegment(CType(splitLine, ISegment))
                            Else
                                splitStreamLine.AddSegment(CType(splitLine, ISegment), 0)
                            End If
                        End If

                        newStreamLine = CType(splitStreamLine, ICurve)

                        If newStreamLine.Length > 0 Then
                            Dim newStreamFeatureBuffer1 As IFeature

                            newStreamFeatureBuffer1 = CType(drainageLineFeatureClass.CreateFeature(), IFeature)
                            newStreamFeatureBuffer1.Shape = CType(splitStreamLine, IGeometry)
                            newStreamFeatureBuffer1.Store()
                        End If
                    End If
                End If

                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
                drainageCount = drainageCount + 1

                ' Closing and reopening the edit session every 500 rows saves the batch. For
                ' example, 1200 rows are saved after 500 and 1000, and the rest at the final
                ' cleanup.
                If drainageCount = 500 Then
                    gpUtilities2.CleanupEditSession(False)
                    gpUtilities2.SetupEditSession(drainageLineFeatureClass)
                    drainageCount = 0
                End If
                row = ndCursor.NextRow
                GoTo 9999
            End If

            ' Closes the session after the last flow-split row, then reopens it for the
            ' pseudo-node splitting pass.
            gpUtilities2.CleanupEditSession(False)
            streamFeatureCursor = stream3DFeatureClass.Search(Nothing, False)
            streamFeature = streamFeatureCursor.NextFeature
            drainageCount = 0
            gpUtilities2.SetupEditSession(drainageLineFeatureClass)

            messages.AddMessage("Splitting Drainage Line at FromPoint of the digitized stream...")
            processCount = 0
            messages.AddMessage("Splitting flowpaths at pseudo nodes: processing " & totalFeatureCount & " features...")
            While Not streamFeature Is Nothing

                processCount = processCount + 1

                streamLine = CType(streamFeature.ShapeCopy, ICurve)

                spatialFilter = New SpatialFilterClass
                spatialFilter.Geometry = CType(streamLine.FromPoint, IGeometry)
                spatialFilter.GeometryField = "SHAPE"
                spatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                ' A count of 2 means the stream's FromPoint touches exactly one other stream
                ' besides itself, which is a pseudo node. A confluence, where two lines end and
                ' one begins, gives 3 and is skipped.
                If stream3DFeatureClass.FeatureCount(spatialFilter) = 2 Then
                    streamLine = CType(streamFeature.ShapeCopy, ICurve)
                    Dim streamLinePoint As ITopologicalOperator
                    Dim streamLineBuffer As IGeometry
                    streamLinePoint = CType(streamLine.FromPoint, ITopologicalOperator)
                    ' A buffer of two cell widths around the stream's start limits which drainage
                    ' lines are candidates for splitting.
                    streamLineBuffer = streamLinePoint.Buffer(2 * meanCellSize)

                    closestFC = GDBHelper.SpatialQuery(drainageLineFeatureClass, streamLineBuffer, ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects, rowNumber, exMessage)

                    If Not closestFC Is Nothing Then
                        closestFeature = closestFC.NextFeature
                        ' Gets the distance from the stream's start to the nearest indexed
                        ' drainage line; that distance is the threshold used below.
                        dummyIndexQuery.NearestFeature(CType(streamLine.FromPoint, IGeometry), index, nearestDistance)
                    Else
                        closestFeature = Nothing
                    End If

                    n = 0
                    Dim nextDownCheck As Long
                    comment = ""
                    While closestFeature IsNot Nothing
                        Try
                            n = n + 1
                            nextDownCheck = closestFeature.OID
                            comment = comment & " " & nextDownCheck

                            selectedStreamLine = CType(closestFeature.ShapeCopy, ICurve)
                            newStreamPoint = New Point
                            ' Projects the stream's start onto the candidate: newStreamPoint is
                            ' the closest point on the curve, and yMin is its distance from the
                            ' start.
                            selectedStreamLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, streamLine.FromPoint, asRatio, newStreamPoint,
                                                                     xMin, yMin, streamLineMerged)

                            'this snaps the original stream point to the vector line and split the original stream line so that we can use it later
                            If yMin <= nearestDistance Then
                                'this replicates splitting the original stream line to create the first point
                                comment = comment & " " & nextDownCheck
                                Dim splitFeature As IFeatureEdit
                                splitFeature = CType(closestFeature, IFeatureEdit)
                                Try
                                    splitFeature.Split(CType(newStreamPoint, IGeometry))
                                    drainageCount = drainageCount + 1
                                Catch splitEx As Exception
                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                        closestFeature = closestFC.NextFeature
                    End While

                    If Not closestFC Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(closestFC)
                        closestFC = Nothing
                    End If
                End If

                If Not spatialFilter Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                    spatialFilter = Nothing
                End If

                Try
                    ' Saves the splits every 500. If an error occurs, a message box names the
                    ' stream OID, the session is closed with True, and the loop continues.
                    If drainageCount >= 500 Then
                        gpUtilities2.CleanupEditSession(False)
                        gpUtilities2.SetupEditSession(drainageLineFeatureClass)
                        drainageCount = 0
                    End If
                Catch ex As Exception
                    MsgBox("computedrainageLine error " & ex.Message & " oid " & streamFeature.OID)
                    gpUtilities2.CleanupEditSession(True)
                End Try
                streamFeature = streamFeatureCursor.NextFeature

            End While

            If Not streamFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
            End If
            gpUtilities2.CleanupEditSession(False)

            'the pseudo nodes may not match up with the stream figure
            'split flow paths at intersections

            streamFeatureCursor = drainageLineFeatureClass.Search(Nothing, False)
            ' Counts the drainage lines after the pseudo-node splits, for the progress message
            ' only.
            rowCount = drainageLineFeatureClass.FeatureCount(Nothing)

            streamFeature = streamFeatureCursor.NextFeature
            drainageCount = 0
            gpUtilities2.SetupEditSession(drainageLineFeatureClass)
            processCount = 0
            messages.AddMessage("Splitting flowpaths at intersection: processing " & rowCount & " features...")
            While Not streamFeature Is Nothing
                processCount = processCount + 1

                streamLine = CType(streamFeature.ShapeCopy, ICurve)
                If Not streamLine Is Nothing Then
                    ' Finds every other drainage line that touches this one; each of them may be
                    ' split where the two share a stretch.
                    closestFC = GDBHelper.SpatialQuery(drainageLineFeatureClass, streamFeature.ShapeCopy, ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects, rowNumber,
                                                       exMessage)

                    closestFeature = closestFC.NextFeature

                    While Not closestFeature Is Nothing
                        If closestFeature.OID <> streamFeature.OID Then

                            Dim oTopo As ITopologicalOperator
                            oTopo = CType(streamFeature.ShapeCopy, ITopologicalOperator)

                            Dim oCurve As ICurve
                            Try

                                ' The one-dimensional intersection is the shared stretch, and the
                                ' other line is split at its FromPoint. Point-only contacts and
                                ' failed splits fall into the empty Catch blocks.
                                oCurve = CType(oTopo.Intersect(closestFeature.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension), ICurve)
                                Dim splitFeature As IFeatureEdit
                                splitFeature = CType(closestFeature, IFeatureEdit)
                                Try
                                    splitFeature.Split(CType(oCurve.FromPoint, IGeometry))
                                Catch splitEx As Exception
                                End Try
                            Catch ex As Exception
                            End Try

                        End If

                        closestFeature = closestFC.NextFeature
                    End While

                    If Not closestFC Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(closestFC)
                        closestFC = Nothing
                    End If
                    ' Counts processed features rather than splits, and saves the session every
                    ' 500.
                    drainageCount = drainageCount + 1

                    If drainageCount = 500 Then
                        gpUtilities2.CleanupEditSession(False)
                        gpUtilities2.SetupEditSession(drainageLineFeatureClass)
                        drainageCount = 0
                    End If
                End If


                streamFeature = streamFeatureCursor.NextFeature
            End While

            If Not streamFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
            End If

            gpUtilities2.CleanupEditSession(False)

            ' A read-only pass, so no edit session is opened; it only records the OIDs to delete.
            streamFeatureCursor = drainageLineFeatureClass.Search(Nothing, False)
            rowCount = drainageLineFeatureClass.FeatureCount(Nothing)
            streamFeature = streamFeatureCursor.NextFeature

            drainageCount = 0
            messages.AddMessage("Identifying overlapping flowpaths: processing " & rowCount & " features...")
            Dim oIDArray As ArrayList
            oIDArray = New ArrayList
            processCount = 0
            While Not streamFeature Is Nothing
                processCount = processCount + 1

                ' Features already marked are skipped, so each group of equal lines keeps the
                ' first one the cursor reaches. For example, if 3, 7 and 9 are identical, visiting
                ' 3 marks 7 and 9, and only 3 survives.
                If oIDArray.Contains(streamFeature.OID) Then
                Else

                    relationalOperator = CType(streamFeature.ShapeCopy, IRelationalOperator)
                    closestFC = GDBHelper.SpatialQuery(drainageLineFeatureClass, streamFeature.ShapeCopy, ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects,
                                                       rowNumber, exMessage)

                    closestFeature = closestFC.NextFeature
                    relationalOperator = CType(streamFeature.ShapeCopy, IRelationalOperator)

                    While Not closestFeature Is Nothing
                        If Not streamFeature.OID = closestFeature.OID Then
                            ' IRelationalOperator.Equals tests spatial equality of the geometries,
                            ' not object identity.
                            If relationalOperator.Equals(closestFeature.ShapeCopy) Then
                                oIDArray.Add(closestFeature.OID)
                            End If
                        End If
                        closestFeature = closestFC.NextFeature
                    End While

                    If Not closestFC Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(closestFC)
                        closestFC = Nothing
                    End If

                End If

                streamFeature = streamFeatureCursor.NextFeature

            End While

            If Not streamFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
            End If

            streamFeatureCursor = drainageLineFeatureClass.Search(Nothing, False)
            streamFeature = streamFeatureCursor.NextFeature

            drainageCount = 0
            gpUtilities2.SetupEditSession(drainageLineFeatureClass)
            ' rowCount still holds the count taken before the marking pass.
            messages.AddMessage("Removing overlapping flowpaths: processing " & rowCount & " features...")
            processCount = 0
            While Not streamFeature Is Nothing
                processCount = processCount + 1

                If oIDArray.Contains(streamFeature.OID) Then
                    ' Deletes happen inside the edit session, which is saved every 500 deletions
                    ' and again after the loop.
                    streamFeature.Delete()
                    drainageCount = drainageCount + 1

                    If drainageCount = 500 Then
                        gpUtilities2.CleanupEditSession(False)
                        gpUtilities2.SetupEditSession(drainageLineFeatureClass)
                        drainageCount = 0
                    End If
                End If

                streamFeature = streamFeatureCursor.NextFeature
            End While

            Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
            streamFeatureCursor = Nothing

            gpUtilities2.CleanupEditSession(False)

            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            array.Add("")

            ' Assigns HydroIDs to the final drainage lines; the second argument is left empty.
            gp.Execute("AssignHydroID_archydro", array, trackcancel)

            Dim gridIDField As ApField
            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            array.Add("GRIDID")
            array.Add("LONG")
            array.Add("") 'Field_Precision
            array.Add("") 'Field_Scale
            array.Add("") 'Field_Length
            array.Add("") 'Field_Alias
            array.Add("NULLABLE")
            array.Add("") 'Field_is_required
            array.Add("") 'Add_Field_domain
            ' Adds a nullable LONG field GRIDID; this call passes no cancel tracker.
            gp.Execute("AddField_management", array, Nothing)

            ' Looked up by tag only after the field exists, and its name is used for the
            ' calculation.
            gridIDField = apDrainageLine.Fields.GetApFieldByTagName("GRIDID")
            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            array.Add(gridIDField.Name)
            ' The Python expression copies each line's HYDROID into GRIDID.
            array.Add("!HYDROID!")
            array.Add("PYTHON")

            gp.Execute("CalculateField_management", array, trackcancel)

            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)

            ' Builds from-node and to-node IDs, which the next tool uses to set each line's
            ' downstream link.
            gp.Execute("GenerateFNodeTNode_archydro", array, trackcancel)

            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            gp.Execute("FindNextDownstreamLine_archydro", array, trackcancel)

            array = New VarArray
            array.Add(apDrainageLine.TargetLocation & "\" & apDrainageLine.Name)
            ' Removes GRID_CODE and ARCID, which were carried over from the StreamToFeature output
            ' by the copy.
            array.Add("GRID_CODE;ARCID")
            gp.Execute("DeleteField_management", array, trackcancel)

            DrainageLineFromStream = "Drainage Line from Stream completed successfully."
        Catch ex As Exception
            ' On any exception, the edit session is closed with True and the full exception text
            ' becomes both exMessage and the return value.
            gpUtilities2.CleanupEditSession(True)
            exMessage = ex.ToString
            DrainageLineFromStream = exMessage
        Finally
            ' Runs after success, after an exception and after each early Return: it releases any
            ' cursor still held and restores the raster environment.
            If Not streamFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(streamFeatureCursor)
                streamFeatureCursor = Nothing
            End If

            If Not closestFC Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(closestFC)
                closestFC = Nothing
            End If
            If Not ndCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(ndCursor)
                ndCursor = Nothing
            End If
            If Not rasterEnv Is Nothing Then
                rasterEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
    End Function

End Class
