' Links selected HydroJunctions to the drainage areas on both sides of the DrainageBoundary they
' sit on. A junction is handled only if its placement value is 'MAN' and its hydraulic type is a
' key of connectionHash whose value is "BridgeType". For each one, the DrainConn row of the
' intersecting boundary gives two drainage area HydroIDs. For each area found, a line is traced
' from the junction into the area and ends on the area's own junction. That line is written both
' as a HydroEdge and as a BoundaryDrainageLine, a new DrainConn row records the link, and the
' junction is flagged CONNECTDONE so a rerun skips it. A second edit session then connects the new
' edges, which are those still lacking a HydroID, and sets their flow direction. Only after that
' does the AssignHydroID tool give them IDs, so this order of passes must be kept.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Connects bridge type HydroJunctions to the network. For each selected junction the intersecting
    ''' DrainageBoundary is looked up in DrainConn and link edges are created into both connected drainage areas.
    ''' </summary>
    ''' <param name="connectionHash">Hashtable connecting "FROM" - "TO" junctionTypes </param>
    Public Shared Function ConnectHydroJunctions(ByVal apLayers As ApLayers, _
                                                 ByVal connectionHash As Hashtable, _
                                                 ByVal debug As Integer, _
                                                 ByRef trackcancel As ITrackCancel, _
                                                 ByRef messages As IGPMessages, _
                                                  ByRef exMessage As String) As String
        ' Every cursor is declared outside the Try so that the Finally block can release whichever
        ' ones are still open, whether the run ends normally or by an exception.
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pNewFeatCursor As IFeatureCursor = Nothing
        Dim pObjFeatCursor As IFeatureCursor = Nothing
        Dim pDrainAreaFeatCursor As IFeatureCursor = Nothing
        Dim pBoundaryLineFeatCursor As IFeatureCursor = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pRowCursor As ICursor = Nothing
        ' pCounter first receives the layer's selection count from GetLayerSelection. It is then
        ' reset and recounted over only the junctions that match the query filter, and that second
        ' count sizes the progress bar and the start message.
        Dim pCounter As Long
        Dim selmethod As Boolean
        Dim pBoundFeatCursor As IFeatureCursor = Nothing
        ' acccount counts DrainConn rows inserted since the last mid-loop flush and is reset to
        ' zero each time it reaches 5000. It only grows when a DrainConn row is written, so
        ' junctions that write no row never advance the periodic flush.
        Dim acccount As Long
        Dim dFromCurve As Double
        ' tempresult counts DrainConn rows written over the whole run and is the number reported
        ' in the return string; it is never reset.
        Dim tempresult As Long
        ' pRevdir, dAlongCurve, dFromCurve and frstpoint only receive the by-reference outputs of
        ' QueryPointAndDistance; their values are not read afterwards.
        Dim pRevdir As Boolean
        Dim dAlongCurve As Double
        Dim frstpoint As Boolean
        Dim pSpatialCount As Long
        Dim pGPUtil As IGPUtilities2 = Nothing
        Dim pStepProgressor As IStepProgressor = Nothing
        ' SavedSnapPnt and pFpnt1 hold the most recent path built for the second and the first
        ' drainage area. The previous object is released before each reassignment, and the last
        ' ones are released in Finally.
        Dim SavedSnapPnt As IPointCollection = Nothing
        Dim pFpnt1 As IPointCollection = Nothing
        Dim pSelectionSet As ISelectionSet2 = Nothing
        Dim pHEdgeDBG As IGeometricNetwork = Nothing
        Dim pUtilityNetwork As IUtilityNetwork = Nothing

        Dim pGeoDataset As IGeoDataset
        Dim pDAApLayer As ApFramework.ApLayer
        Dim pDrainageAreaFC As IFeatureClass
        Dim pBoundaryApLayer As ApFramework.ApLayer
        Dim pBoundFC As IFeatureClass
        Dim pBoundaryLineApLayer As ApFramework.ApLayer
        Dim pBoundaryLineFC As IFeatureClass
        Dim pHJApLayer As ApFramework.ApLayer
        Dim pHJunctionsFC As IFeatureClass
        Dim pHEdgeApLayer As ApFramework.ApLayer
        Dim pHEdgeFC As IFeatureClass
        Dim pDrainConnApLayer As ApFramework.ApLayer
        Dim pConnectionTable As ITable
        Dim pHydroTypeFld, pJuncPlFld, pCONNECTDONEFld, pINCLUDEFld As ApField
        Dim pEdgeFlowDirFld, pEdgeFtypeFld, pEdgeTypeFld, pEdgeEnabledFld, pEdgeDIDFld, pEdgeIsPrefFld As ApField
        Dim pHydroIDFld2, pHydroIDFld, pIsDAFld, pCPAreaJunctionIDFld As ApField
        Dim pCPLineTypeFld, pCPLineDRAINIDFld, pCPLineLINKIDFld As ApField
        Dim pBoundFirstFeature, pFirstBoundFeature, pFirstSinkFeature, pObjFeat, pInflowJunction As IFeature
        Dim pRow As IRow
        Dim pRasterAnalysis As IRasterAnalysisEnvironment
        Dim pCPLineFEATUREIDFld, pCPLineFEATUREID1Fld, pCPLineFEATUREID2Fld, pCPLineCONNECTTYPEFld As ApField
        Dim pQueryFilter As IQueryFilter
        Dim jType, fId1, fId2, juncType, objRef As Object
        Dim pBoundID As Object
        Dim pApUtils As ApUtilsGen
        Dim CellSize, expectedlinearea As Double
        ' Radius, in map units, of the buffer drawn around each junction point to find the
        ' DrainageBoundary it touches, so a junction lying slightly off the boundary line still
        ' intersects it.
        Dim SnappingRadial As Double = 0.005

        Try
            pGPUtil = New GPUtilitiesClass
            pApUtils = New ApUtilsGen
            'set up raster analysis environment
            pGeoDataset = CType(CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster, IGeoDataset)

            'get the DrainageArea featurelayer to be used for polygon area calculations
            pDAApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            pDrainageAreaFC = CType(pDAApLayer.pLayer, IFeatureLayer).FeatureClass
            'update the field indexes to avoid previously deleted fields causing errors
            pDAApLayer.Fields.UpdateFieldsIndex(pDrainageAreaFC)

            'get the DrainageBoundary polygon layer to be used for the spatial query
            pBoundaryApLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
            pBoundFC = CType(pBoundaryApLayer.pLayer, IFeatureLayer).FeatureClass
            pBoundaryApLayer.Fields.UpdateFieldsIndex(pBoundFC)

            'get the BoundaryDrainageLine layer to receive the structure link lines
            pBoundaryLineApLayer = apLayers.GetApLayerByTagName("BoundaryDrainageLine")
            pBoundaryLineFC = CType(pBoundaryLineApLayer.pLayer, IFeatureLayer).FeatureClass
            pBoundaryLineApLayer.Fields.UpdateFieldsIndex(pBoundaryLineFC)

            'get the HydroJunction layer to be updated
            pHJApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            ' The layer itself is kept, not just its feature class, because GetLayerSelection
            ' works on the layer's selection.
            Dim pHJFLayer As IFeatureLayer = CType(pHJApLayer.pLayer, IFeatureLayer)
            pHJunctionsFC = pHJFLayer.FeatureClass
            pHJApLayer.Fields.UpdateFieldsIndex(pHJunctionsFC)

            'get the HydroEdge layer to receive the new edges
            pHEdgeApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            pHEdgeFC = CType(pHEdgeApLayer.pLayer, IFeatureLayer).FeatureClass
            pHEdgeApLayer.Fields.UpdateFieldsIndex(pHEdgeFC)

            'get the DrainConn table
            pDrainConnApLayer = apLayers.GetApLayerByTagName("DrainConn")
            ' DrainConn is a table rather than a feature class, so its ApLayer's pTable is used
            ' and rows are inserted through a row buffer.
            pConnectionTable = pDrainConnApLayer.pTable
            pDrainConnApLayer.Fields.UpdateFieldsIndex(pConnectionTable)

            Dim pTopoOp As ITopologicalOperator
            Dim pOutGeometry As IGeometry
            Dim pEdgeFeatBuffer, pBoundaryLineFeatBuffer As IFeatureBuffer
            Dim pRowBuffer As IRowBuffer
            Dim pEdgeCursor As IFeatureCursor
            Dim pNullIDFilter As IQueryFilter
            Dim pFirstFeature As IFeature
            Dim jEid As Long
            Dim pEnumNetEID As IEnumNetEID
            Dim pVarArray2 As IVariantArray
            Dim jTypeList, connectDoneQuote, includeQuote As String

            'Only features that are not already connected or not supposed to be connected are processed,
            'otherwise junctions would be added to the edge featureclass twice
            Dim sResult As String
            ' GetLayerSelection fills pFeatCursor, pCounter, pSelectionSet and selmethod. A
            ' non-empty result string means it failed, and the function returns the cancellation
            ' message before any edit session is opened.
            sResult = GDBHelper.GetLayerSelection(pHJFLayer, pFeatCursor, pCounter, exMessage, pSelectionSet, selmethod)
            If sResult <> "" Then
                ConnectHydroJunctions = "Could not get the selection set for " & pHJApLayer.Name & ",Operation cancelled!"
                Exit Function
            End If

            ' Fields are looked up by tag. Each field's Name is what goes into the SQL where
            ' clauses below, and its index is what reads and writes values.
            pHydroTypeFld = pHJApLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            pJuncPlFld = pHJApLayer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")
            pHydroIDFld2 = pHJApLayer.Fields.GetApFieldByTagName("HYDROID")
            pCONNECTDONEFld = pHJApLayer.Fields.GetApFieldByTagName("CONNECTDONE")
            pINCLUDEFld = pHJApLayer.Fields.GetApFieldByTagName("INCLUDECONNECT_DESC")
            pEdgeFlowDirFld = pHEdgeApLayer.Fields.GetApFieldByTagName("FLOWDIR")
            pEdgeFtypeFld = pHEdgeApLayer.Fields.GetApFieldByTagName("FTYPE")
            pEdgeTypeFld = pHEdgeApLayer.Fields.GetApFieldByTagName("EDGETYPE")
            pEdgeEnabledFld = pHEdgeApLayer.Fields.GetApFieldByTagName("ENABLED")
            pEdgeDIDFld = pHEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            pEdgeIsPrefFld = pHEdgeApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
            pHydroIDFld = pBoundaryApLayer.Fields.GetApFieldByTagName("HYDROID")
            pIsDAFld = pDAApLayer.Fields.GetApFieldByTagName("HYDROID")
            pCPAreaJunctionIDFld = pDAApLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            pCPLineTypeFld = pBoundaryLineApLayer.Fields.GetApFieldByTagName("FTYPE")
            pCPLineDRAINIDFld = pBoundaryLineApLayer.Fields.GetApFieldByTagName("DRAINID")
            pCPLineLINKIDFld = pBoundaryLineApLayer.Fields.GetApFieldByTagName("LINKID")
            pCPLineFEATUREIDFld = pDrainConnApLayer.Fields.GetApFieldByTagName("FEATUREID")
            pCPLineFEATUREID1Fld = pDrainConnApLayer.Fields.GetApFieldByTagName("FEATUREID1")
            pCPLineFEATUREID2Fld = pDrainConnApLayer.Fields.GetApFieldByTagName("FEATUREID2")
            pCPLineCONNECTTYPEFld = pDrainConnApLayer.Fields.GetApFieldByTagName("CONNECTTYPE")

            'Criteria--JType in the connectionHash keys; Junction_Placement = MAN;
            '   Connect Done is null or 0; hydroid is not Null; IncludeConnect is 1 or null
            pQueryFilter = New QueryFilter
            ' The values 0 and 1 are written as quoted literals for text fields and as bare
            ' numbers otherwise. For example, a text CONNECTDONE gives "CONNECTDONE = '0'" and a
            ' numeric one gives "CONNECTDONE = 0".
            If pCONNECTDONEFld.FieldType = esriFieldType.esriFieldTypeString Then
                connectDoneQuote = "'"
            Else
                connectDoneQuote = ""
            End If
            If pINCLUDEFld.FieldType = esriFieldType.esriFieldTypeString Then
                includeQuote = "'"
            Else
                includeQuote = ""
            End If
            pQueryFilter.WhereClause = pJuncPlFld.Name & " = 'MAN' AND (" & pCONNECTDONEFld.Name & " IS NULL OR " & pCONNECTDONEFld.Name & " = " & connectDoneQuote & "0" & connectDoneQuote & ") AND " & pHydroIDFld2.Name & " IS NOT NULL AND (" & pINCLUDEFld.Name & " = " & includeQuote & "1" & includeQuote & " OR " & pINCLUDEFld.Name & " IS NULL)"
            ' Each hash key becomes a quoted literal with any single quote doubled, so keys Bridge
            ' and Dam give ('Bridge','Dam'). With an empty hash no IN condition is appended, but
            ' the Contains check in the loop still rejects every junction.
            jTypeList = ""
            For Each jType In connectionHash.Keys
                If jTypeList = "" Then
                    jTypeList = "('" & CStr(jType).Replace("'", "''") & "'"
                Else
                    jTypeList = jTypeList & ",'" & CStr(jType).Replace("'", "''") & "'"
                End If
            Next
            If jTypeList <> "" Then
                jTypeList &= ")"
                pQueryFilter.WhereClause = pQueryFilter.WhereClause & " AND " & pHydroTypeFld.Name & " IN " & jTypeList
            End If
            ' This first search is only used to count the matching junctions. The selection is
            ' searched again with an update cursor once the edit session is open.
            pSelectionSet.Search(pQueryFilter, False, pFeatCursor)
            pObjFeat = pFeatCursor.NextFeature

            'set the extent and cellsize for Raster Analysis to robustly work with clipped data sets
            pRasterAnalysis = RasterHelper.SetNewDefaultEnvironment(pGeoDataset, exMessage, Nothing)
            ' The mean cell size drives two thresholds. expectedlinearea is the area of one cell,
            ' so a cell size of 30 gives 900. A tenth of a cell is the inward buffer used to place
            ' snap points inside a drainage area.
            CellSize = RasterHelper.GetMeanCellSize(CType(pGeoDataset, IRaster), exMessage)
            expectedlinearea = CellSize ^ 2

            ' If trackcancel does not implement IStepProgressor, the cast throws, the exception is
            ' swallowed, and the run continues without a progress bar.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            'Counting the number of records in order to display the progress
            pCounter = 0
            ' With two matching junctions A and B, pObjFeat starts at A. The loop then reads B
            ' (count 1) and Nothing (count 2), so pCounter ends equal to the number of rows. With
            ' no match it stays 0.
            Do Until pObjFeat Is Nothing
                pObjFeat = pFeatCursor.NextFeature
                pCounter = pCounter + 1
            Loop
            ' The counting cursor is exhausted, so it is released here and replaced by the update
            ' cursor opened after the edit session starts.
            If Not (pFeatCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If pCounter > 0 Then
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.MinRange = 0
                    pStepProgressor.MaxRange = CInt(pCounter)
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Message = "Connecting HydroJunctions..."
                    pStepProgressor.Position = 0
                    pStepProgressor.Show()
                End If
            End If
            If Not messages Is Nothing Then
                ' The message reports the recounted number of matching junctions, not the size of
                ' the original selection.
                messages.AddMessage("Connecting " & pCounter & " HydroJunction(s)...")
            End If

            'Start Editing HydroJunctions, Edges, DrainConn
            pGPUtil.SetupEditSession(pHJunctionsFC)
            ' The update cursor is opened only when something matched. Otherwise pObjFeat is
            ' already Nothing from the counting loop and the main loop is skipped, although the
            ' insert cursors below are still created and flushed.
            If pCounter > 0 Then
                pSelectionSet.Update(pQueryFilter, False, pFeatCursor)
                pObjFeat = pFeatCursor.NextFeature
            End If

            ' All three insert cursors are buffered, so inserted rows may be held in memory until
            ' Flush is called, either every 5000 DrainConn rows inside the loop or after it.
            pNewFeatCursor = pHEdgeFC.Insert(True)
            pEdgeFeatBuffer = pHEdgeFC.CreateFeatureBuffer
            ' These edge attributes are written once and reused for every inserted edge; only
            ' Shape and DRAINID are overwritten per insert. HydroID is never set, and the later
            ' null-HydroID search relies on this to find the new edges.
            pEdgeFeatBuffer.Value(pEdgeFlowDirFld.index) = 0
            pEdgeFeatBuffer.Value(pEdgeFtypeFld.index) = "Structure Link"
            pEdgeFeatBuffer.Value(pEdgeTypeFld.index) = 1
            pEdgeFeatBuffer.Value(pEdgeEnabledFld.index) = 0
            pEdgeFeatBuffer.Value(pEdgeIsPrefFld.index) = 1

            pBoundaryLineFeatCursor = pBoundaryLineFC.Insert(True)
            pBoundaryLineFeatBuffer = pBoundaryLineFC.CreateFeatureBuffer
            ' Likewise, only Shape, LINKID and DRAINID change per boundary line insert, while
            ' FTYPE stays "Structure Link" for all of them.
            pBoundaryLineFeatBuffer.Value(pCPLineTypeFld.index) = "Structure Link"

            pRowCursor = pConnectionTable.Insert(True)
            ' One row buffer serves every DrainConn insert, and all four fields it carries are
            ' overwritten before each InsertRow.
            pRowBuffer = pConnectionTable.CreateRowBuffer
            While Not pObjFeat Is Nothing
                ' juncType holds this junction's HydroID. It becomes FEATUREID of the new
                ' DrainConn row and LINKID of each boundary line written for the junction.
                juncType = pObjFeat.Value(pHydroIDFld2.index)
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Message = "Connecting HydroJunction with OBJECTID = " & pObjFeat.OID
                End If

                jType = pObjFeat.Value(pHydroTypeFld.index)
                ' The where clause already limits types to the hash keys. This check also skips
                ' null types. The test below then handles only entries whose hash value equals
                ' "BridgeType", ignoring case, so junctions with other mapped values are read but
                ' left untouched and unflagged.
                If ((Not IsDBNull(jType)) AndAlso connectionHash.Contains(CStr(jType))) Then
                    'Only structure lines where the intersecting HJ exists are identified
                    'If there are no structure lines then continue to the next HJ
                    If String.Compare(CStr(connectionHash(CStr(jType))), "BridgeType", True) = 0 Then
                        ' A copy of the shape is buffered, so the junction's stored geometry is
                        ' not altered.
                        pTopoOp = CType(pObjFeat.ShapeCopy, ITopologicalOperator)
                        pOutGeometry = pTopoOp.Buffer(SnappingRadial)

                        pBoundFeatCursor = GDBHelper.SpatialQuery(pBoundFC, pOutGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, pSpatialCount, exMessage)
                        pBoundFirstFeature = pBoundFeatCursor.NextFeature
                        ' Only the first intersecting DrainageBoundary is used. If none
                        ' intersects, the junction is not flagged CONNECTDONE and is picked up
                        ' again on a later run.
                        If (Not pBoundFirstFeature Is Nothing) Then

                            'hydroid of the intersecting drainage boundary
                            objRef = pBoundFirstFeature.Value(pHydroIDFld.index)

                            'retrieve the corresponding DrainConn row
                            If Not IsDBNull(objRef) Then

                                pQueryFilter = New QueryFilter
                                ' DrainConn rows are matched on FEATUREID equal to the boundary
                                ' HydroID. FEATUREID1 and FEATUREID2 of that row are then searched
                                ' as drainage area HydroIDs, and only the first matching row is
                                ' read.
                                pQueryFilter.WhereClause = pCPLineFEATUREIDFld.Name & " = " & objRef
                                If Not pCursor Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                    pCursor = Nothing
                                End If
                                ' The cursor from the previous junction's DrainConn search is
                                ' released just above, before this search reuses pCursor.
                                pCursor = pConnectionTable.Search(pQueryFilter, False)
                                pRow = pCursor.NextRow
                                If Not pRow Is Nothing Then
                                    'add row to ConnectionTable
                                    fId1 = pRow.Value(pCPLineFEATUREID1Fld.index)
                                    fId2 = pRow.Value(pCPLineFEATUREID2Fld.index)
                                    ' A DrainConn row is written only when both area IDs are
                                    ' present. The edge searches below run for each area ID
                                    ' that is present.
                                    If Not IsDBNull(fId1) And Not IsDBNull(fId2) Then
                                        ' The new row copies the boundary's two area IDs, but
                                        ' stores the junction's HydroID as FEATUREID and
                                        ' "Junction" as CONNECTTYPE.
                                        pRowBuffer.Value(pCPLineFEATUREIDFld.index) = juncType
                                        pRowBuffer.Value(pCPLineFEATUREID1Fld.index) = fId1
                                        pRowBuffer.Value(pCPLineFEATUREID2Fld.index) = fId2
                                        pRowBuffer.Value(pCPLineCONNECTTYPEFld.index) = "Junction"
                                        pRowCursor.InsertRow(pRowBuffer)
                                        tempresult = tempresult + 1
                                        acccount = acccount + 1
                                    End If

                                    ' Released here because only the first row is needed, and the
                                    ' area searches below open further cursors.
                                    If Not pCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                        pCursor = Nothing
                                    End If

                                    pQueryFilter = New QueryFilter
                                    ' Finds the drainage area whose HYDROID equals fId1. The
                                    ' search is skipped when fId1 is null, leaving
                                    ' pFirstBoundFeature Nothing, so no edge is made for that
                                    ' side.
                                    pQueryFilter.WhereClause = pIsDAFld.Name & " = " & fId1
                                    If IsDBNull(fId1) Then
                                        pFirstBoundFeature = Nothing
                                    Else
                                        pDrainAreaFeatCursor = pDrainageAreaFC.Search(pQueryFilter, False)
                                        pFirstBoundFeature = pDrainAreaFeatCursor.NextFeature
                                    End If
                                    If Not pFirstBoundFeature Is Nothing Then
                                        'connect to bd
                                        'check area of basin is not smaller than expectedlinearea
                                        Dim currentArea As IArea
                                        Dim pcrv As ICurve
                                        currentArea = CType(pFirstBoundFeature.ShapeCopy, IArea)
                                        ' Areas are compared to one cell after rounding both to
                                        ' whole units. With a cell size of 30, an area of 900.4
                                        ' rounds to 900 and takes the straight-line branch, while
                                        ' 1800 takes the cost path. Only areas equal in rounded
                                        ' size to one cell take the straight line.
                                        If Not Math.Round(currentArea.Area, 0) = Math.Round(expectedlinearea, 0) Then
                                            ' The raster environment is reset to this drainage
                                            ' area's envelope before each cost path, instead of
                                            ' keeping the extent set for the previous area.
                                            pRasterAnalysis.Reset()
                                            pRasterAnalysis.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFirstBoundFeature.Extent.Envelope)
                                            pRasterAnalysis.SetAsNewDefaultEnvironment()
                                            'Step 1 - determine snap point
                                            Dim currentSnapPoint As IPoint
                                            currentSnapPoint = New ESRI.ArcGIS.Geometry.Point
                                            ' The polygon is shrunk inward by a tenth of a cell,
                                            ' which is 3 units for 30-unit cells. The point on the
                                            ' shrunk boundary nearest the junction is taken, so it
                                            ' lies just inside this area rather than on the shared
                                            ' boundary. SnapToCellCenter then moves it onto a cell
                                            ' center of the flow-direction grid.
                                            CType(CType(pFirstBoundFeature.ShapeCopy, ITopologicalOperator3).Buffer(-CellSize / 10), ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pObjFeat.ShapeCopy, IPoint), pRevdir, currentSnapPoint, dAlongCurve, dFromCurve, frstpoint)
                                            currentSnapPoint = pApUtils.SnapToCellCenter(currentSnapPoint, CType(pGeoDataset, IRaster))

                                            'Step 2 -determine cost path
                                            Dim pCostMultiPoint As IPointCollection
                                            pCostMultiPoint = New ESRI.ArcGIS.Geometry.Multipoint
                                            pCostMultiPoint.AddPoint(currentSnapPoint)
                                            ' CostPathAsPolyline gets the snapped point as its
                                            ' only destination and the flow-direction grid as both
                                            ' its cost-distance and backlink rasters. The first
                                            ' geometry of the returned collection is used as the
                                            ' path.
                                            pcrv = CType(CType(New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp, ESRI.ArcGIS.SpatialAnalyst.IDistanceOp).CostPathAsPolyline(pCostMultiPoint, pGeoDataset, pGeoDataset).Geometry(0), ICurve)
                                            'Step 3 - add extra point at HydroJunction start point
                                            If Not pFpnt1 Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFpnt1)
                                                pFpnt1 = Nothing
                                            End If
                                            pFpnt1 = CType(pcrv, IPointCollection)
                                            ' Inserting the junction at index 0 makes the line
                                            ' start at the structure junction itself, so its
                                            ' digitized direction runs from the junction into the
                                            ' drainage area.
                                            pFpnt1.AddPoint(CType(pObjFeat.ShapeCopy, IPoint), 0)
                                        Else
                                            ' THIS IS TO HANDLE THE SMALL WATERSHED where the extent of the watershed is smaller than the expected line area.

                                            Dim polyline As ESRI.ArcGIS.Geometry.Polyline
                                            polyline = New ESRI.ArcGIS.Geometry.Polyline
                                            ' For one-cell areas, a two-point line from the
                                            ' junction to the area's centroid replaces the cost
                                            ' path.
                                            CType(polyline, IPointCollection).AddPoint(CType(pObjFeat.ShapeCopy, IPoint))
                                            ' use the centroid of the polygon to draw the line to the center of the sink. Hopefully the centers are the same.
                                            CType(polyline, IPointCollection).AddPoint(currentArea.Centroid)
                                            pcrv = CType(polyline, ICurve)
                                        End If

                                        'get the junction id of the drainage area
                                        pBoundID = pFirstBoundFeature.Value(pCPAreaJunctionIDFld.index)
                                        If Not IsDBNull(pBoundID) Then
                                            'get HydroJunction with pBoundID
                                            pQueryFilter = New QueryFilter
                                            pQueryFilter.WhereClause = pHydroIDFld2.Name & " = " & pBoundID
                                            pObjFeatCursor = pHJunctionsFC.Search(pQueryFilter, False)
                                            pInflowJunction = pObjFeatCursor.NextFeature
                                            If Not pInflowJunction Is Nothing Then
                                                pcrv.ToPoint = CType(pInflowJunction.ShapeCopy, IPoint)
                                            End If
                                            If Not pObjFeatCursor Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pObjFeatCursor)
                                                pObjFeatCursor = Nothing
                                            End If
                                        End If

                                        ' add edge to FrstBoundFeature
                                        pEdgeFeatBuffer.Shape = pcrv
                                        ' DRAINID records which of the two areas this link serves,
                                        ' and the same curve is written to both HydroEdge and
                                        ' BoundaryDrainageLine.
                                        pEdgeFeatBuffer.Value(pEdgeDIDFld.index) = fId1
                                        pNewFeatCursor.InsertFeature(pEdgeFeatBuffer)
                                        'add row to BoundaryLines
                                        pBoundaryLineFeatBuffer.Shape = pcrv
                                        pBoundaryLineFeatBuffer.Value(pCPLineLINKIDFld.index) = juncType
                                        pBoundaryLineFeatBuffer.Value(pCPLineDRAINIDFld.index) = fId1
                                        pBoundaryLineFeatCursor.InsertFeature(pBoundaryLineFeatBuffer)
                                    End If

                                    ' Released before the second area's search reuses
                                    ' pDrainAreaFeatCursor. When fId1 was null, no cursor was
                                    ' opened and this is skipped.
                                    If Not pDrainAreaFeatCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainAreaFeatCursor)
                                        pDrainAreaFeatCursor = Nothing
                                    End If

                                    pQueryFilter = New QueryFilter
                                    ' The second side repeats the first with fId2: the same area
                                    ' test, snap point, path, end-point move and pair of inserts.
                                    ' The two sides are independent, so a missing area on one side
                                    ' still lets the other side be connected.
                                    pQueryFilter.WhereClause = pIsDAFld.Name & " = " & fId2
                                    If IsDBNull(fId2) Then
                                        pFirstSinkFeature = Nothing
                                    Else
                                        pDrainAreaFeatCursor = pDrainageAreaFC.Search(pQueryFilter, False)
                                        pFirstSinkFeature = pDrainAreaFeatCursor.NextFeature
                                    End If
                                    If Not pFirstSinkFeature Is Nothing Then

                                        'connect to sink
                                        'check area of basin is not smaller than expectedlinearea
                                        Dim currentArea As IArea
                                        Dim pcrv As ICurve
                                        currentArea = CType(pFirstSinkFeature.ShapeCopy, IArea)
                                        If Not Math.Round(currentArea.Area, 0) = Math.Round(expectedlinearea, 0) Then
                                            pRasterAnalysis.Reset()
                                            pRasterAnalysis.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFirstSinkFeature.Extent.Envelope)
                                            pRasterAnalysis.SetAsNewDefaultEnvironment()
                                            'Step 1 - determine snap point
                                            Dim currentSnapPoint As IPoint
                                            currentSnapPoint = New ESRI.ArcGIS.Geometry.Point
                                            ' The same inward snap as for the first area, measured
                                            ' against this area's polygon, so the second path
                                            ' starts just inside the area on the other side of the
                                            ' boundary.
                                            CType(CType(pFirstSinkFeature.ShapeCopy, ITopologicalOperator3).Buffer(-CellSize / 10), ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pObjFeat.ShapeCopy, IPoint), pRevdir, currentSnapPoint, dAlongCurve, dFromCurve, frstpoint)
                                            currentSnapPoint = pApUtils.SnapToCellCenter(currentSnapPoint, CType(pGeoDataset, IRaster))
                                            'Step 2 -determine cost path
                                            Dim pCostMultiPoint As IPointCollection
                                            pCostMultiPoint = New ESRI.ArcGIS.Geometry.Multipoint
                                            pCostMultiPoint.AddPoint(currentSnapPoint)
                                            pcrv = CType(CType(New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp, ESRI.ArcGIS.SpatialAnalyst.IDistanceOp).CostPathAsPolyline(pCostMultiPoint, pGeoDataset, pGeoDataset).Geometry(0), ICurve)
                                            'Step 3 - add extra point at HydroJunction start point
                                            If Not SavedSnapPnt Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(SavedSnapPnt)
                                                SavedSnapPnt = Nothing
                                            End If
                                            SavedSnapPnt = CType(pcrv, IPointCollection)
                                            SavedSnapPnt.AddPoint(CType(pObjFeat.ShapeCopy, IPoint), 0)

                                        Else
                                            ' THIS IS TO HANDLE THE SMALL WATERSHED where the extent of the watershed is smaller than the expected line area.

                                            Dim polyline As ESRI.ArcGIS.Geometry.Polyline
                                            polyline = New ESRI.ArcGIS.Geometry.Polyline
                                            CType(polyline, IPointCollection).AddPoint(CType(pObjFeat.ShapeCopy, IPoint))
                                            ' use the centroid of the polygon to draw the line to the center of the sink. Hopefully the centers are the same.
                                            CType(polyline, IPointCollection).AddPoint(currentArea.Centroid)
                                            pcrv = CType(polyline, ICurve)
                                        End If

                                        'get the junction id of the drainage area
                                        pBoundID = pFirstSinkFeature.Value(pCPAreaJunctionIDFld.index)
                                        If Not IsDBNull(pBoundID) Then
                                            'get HydroJunction with pBoundID
                                            pQueryFilter = New QueryFilter
                                            pQueryFilter.WhereClause = pHydroIDFld2.Name & " = " & pBoundID
                                            pObjFeatCursor = pHJunctionsFC.Search(pQueryFilter, False)
                                            pInflowJunction = pObjFeatCursor.NextFeature()
                                            If Not pInflowJunction Is Nothing Then
                                                pcrv.ToPoint = CType(pInflowJunction.ShapeCopy, IPoint)
                                            End If
                                            If Not pObjFeatCursor Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pObjFeatCursor)
                                                pObjFeatCursor = Nothing
                                            End If
                                        End If

                                        ' add edge to FirstSinkFeature
                                        pEdgeFeatBuffer.Shape = pcrv
                                        pEdgeFeatBuffer.Value(pEdgeDIDFld.index) = fId2
                                        pNewFeatCursor.InsertFeature(pEdgeFeatBuffer)
                                        'add row to BoundaryLines
                                        pBoundaryLineFeatBuffer.Shape = pcrv
                                        pBoundaryLineFeatBuffer.Value(pCPLineLINKIDFld.index) = juncType
                                        ' LINKID again carries the junction's HydroID, so both
                                        ' boundary lines of one junction share it and differ only
                                        ' in DRAINID.
                                        pBoundaryLineFeatBuffer.Value(pCPLineDRAINIDFld.index) = fId2
                                        pBoundaryLineFeatCursor.InsertFeature(pBoundaryLineFeatBuffer)
                                    End If

                                    If Not pDrainAreaFeatCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainAreaFeatCursor)
                                        pDrainAreaFeatCursor = Nothing
                                    End If

                                    ' The junction is flagged once its DrainConn row is found,
                                    ' even if one or both areas were missing, so the where clause
                                    ' excludes it on later runs.
                                    pObjFeat.Value(pCONNECTDONEFld.index) = 1
                                    pObjFeat.Value(pINCLUDEFld.index) = 1
                                    pFeatCursor.UpdateFeature(pObjFeat)
                                End If
                            End If
                        End If
                        ' These per-junction objects are created only inside the BridgeType
                        ' branch, so they are released there.
                        If Not pTopoOp Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOp)
                            pTopoOp = Nothing
                        End If
                        If Not pOutGeometry Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutGeometry)
                            pOutGeometry = Nothing
                        End If
                        If Not pBoundFeatCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pBoundFeatCursor)
                            pBoundFeatCursor = Nothing
                        End If

                    End If
                End If
                ' The equality test works because acccount grows by at most one per junction, so
                ' it reaches exactly 5000 before the reset. All four cursors are flushed together,
                ' so junction flags, edges, boundary lines and DrainConn rows are written in step.
                If acccount = 5000 Then
                    pFeatCursor.Flush()
                    pNewFeatCursor.Flush()
                    pBoundaryLineFeatCursor.Flush()
                    pRowCursor.Flush()
                    acccount = 0
                End If
                ' The progressor steps once per matching junction, whether it was connected or
                ' skipped, which matches the range set from pCounter.
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If

                pObjFeat = pFeatCursor.NextFeature
            End While

            ' Rows still held in the buffered cursors are written here, before the edit session is
            ' closed below.
            If Not pFeatCursor Is Nothing Then
                pFeatCursor.Flush()
            End If
            If Not pNewFeatCursor Is Nothing Then
                pNewFeatCursor.Flush()
            End If
            If Not pRowCursor Is Nothing Then
                pRowCursor.Flush()
            End If
            If Not pBoundaryLineFeatCursor Is Nothing Then
                pBoundaryLineFeatCursor.Flush()
            End If
            ' Called with False on this normal path, in contrast to True in the Catch block.
            pGPUtil.CleanupEditSession(False)

            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pNewFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewFeatCursor)
                pNewFeatCursor = Nothing
            End If
            If Not pRowCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowCursor)
                pRowCursor = Nothing
            End If
            If Not pBoundaryLineFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBoundaryLineFeatCursor)
                pBoundaryLineFeatCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Setting flow direction to digitized direction for new edges...")
            End If

            ' A separate edit session on HydroEdge is opened, because connecting edges to the
            ' network and setting flow direction happen after the first session has closed.
            pGPUtil.SetupEditSession(pHEdgeFC)

            pNullIDFilter = New QueryFilter
            ' New edges are recognized by their null HydroID, which holds only until AssignHydroID
            ' runs at the end, so this pass must stay before that call. Any other edge that lacks
            ' a HydroID is processed as well.
            pNullIDFilter.WhereClause = "HydroID is null"

            pEdgeCursor = pHEdgeFC.Search(pNullIDFilter, False)
            pFirstFeature = pEdgeCursor.NextFeature
            ' The geometric network and its utility network are taken from the first returned
            ' edge. If no edge is found, or the first one is not a network feature, the whole
            ' flow-direction pass is skipped.
            If Not pFirstFeature Is Nothing Then
                If pHEdgeDBG Is Nothing Then
                    If TypeOf pFirstFeature Is INetworkFeature Then
                        pHEdgeDBG = CType(pFirstFeature, INetworkFeature).GeometricNetwork
                        pUtilityNetwork = CType(pHEdgeDBG.Network, IUtilityNetwork)
                    End If
                End If
            End If
            If pHEdgeDBG IsNot Nothing Then
                Do Until pFirstFeature Is Nothing
                    'flow direction should be set to equal the digitized direction at this point
                    If TypeOf pFirstFeature Is INetworkFeature Then
                        ' Connect joins the inserted edge to the network, after which its edge
                        ' EIDs are looked up. Each EID gets the digitized direction, which for
                        ' these edges runs from the structure junction toward the area's junction.
                        CType(pFirstFeature, INetworkFeature).Connect()
                        pEnumNetEID = NetworkHelper.GetFeatureEIDs(pFirstFeature, esriElementType.esriETEdge, pHEdgeDBG.Network, exMessage)

                        If Not pEnumNetEID Is Nothing Then
                            For j = 1 To pEnumNetEID.Count
                                jEid = pEnumNetEID.Next
                                pUtilityNetwork.SetFlowDirection(CInt(jEid), esriFlowDirection.esriFDWithDigitized)
                            Next
                        End If

                    End If
                    pFirstFeature = pEdgeCursor.NextFeature
                Loop
            End If

            If Not pEdgeCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEdgeCursor)
                pEdgeCursor = Nothing
            End If
            If Not pNullIDFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNullIDFilter)
                pNullIDFilter = Nothing
            End If

            pGPUtil.CleanupEditSession(False)

            If Not messages Is Nothing Then
                messages.AddMessage("Assigning HydroIDs...")
            End If
            'assign HydroIDs to new edges
            Dim GP As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The tool runs on the HydroEdge dataset path with the OVERWRITE_NO option, after the
            ' flow-direction pass that depended on the missing HydroIDs.
            pVarArray2 = New VarArray
            pVarArray2.Add(pHEdgeApLayer.FullDataPathFC)
            pVarArray2.Add("OVERWRITE_NO")
            GP.Execute("AssignHydroID_archydro", pVarArray2, trackcancel)

            ' The reported count is tempresult, the number of DrainConn rows written, which counts
            ' junctions with both area IDs present rather than edges. For example, three such
            ' junctions with both areas found report 3, while six edges were added.
            ConnectHydroJunctions = CStr(tempresult) & " Bridge type HydroJunction(s) (Bridge, Culvert, Dam, Levee, Boundary Control Structure)" & vbNewLine & "connected to the network!"
        Catch ex As Exception
            ' On any exception the edit session is cleaned up with True, the exception text goes
            ' to exMessage, and an empty string is returned. Unlike the selection failure above,
            ' which returns a message, an empty result marks this path.
            If Not pGPUtil Is Nothing Then
                pGPUtil.CleanupEditSession(True)
            End If

            exMessage = ex.ToString
            ConnectHydroJunctions = ""
        Finally
            ' Every cursor and path reference still held is released, whichever way the function
            ' ends, including those left open by an exception partway through the loop.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pObjFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pObjFeatCursor)
                pObjFeatCursor = Nothing
            End If
            If Not pDrainAreaFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainAreaFeatCursor)
                pDrainAreaFeatCursor = Nothing
            End If
            If Not pNewFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewFeatCursor)
                pNewFeatCursor = Nothing
            End If
            If Not pBoundFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBoundFeatCursor)
                pBoundFeatCursor = Nothing
            End If
            If Not pRowCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowCursor)
                pRowCursor = Nothing
            End If
            If Not pBoundaryLineFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBoundaryLineFeatCursor)
                pBoundaryLineFeatCursor = Nothing
            End If
            If Not pFpnt1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFpnt1)
                pFpnt1 = Nothing
            End If
            If Not SavedSnapPnt Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(SavedSnapPnt)
                SavedSnapPnt = Nothing
            End If

            ' Forcing a collection and waiting for finalizers lets the runtime wrappers of COM
            ' objects that were not released explicitly be finalized before the function returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
End Class
