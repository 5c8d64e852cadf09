' Rebuilds the overland preferential network for a set of catchments: it deletes their old
' preferential links, adds a preferential node at the sink inside each catchment, and joins
' neighbouring catchments with links built from pairs of boundary or structure HydroEdges that
' start at the same point. The direction of each link comes from comparing the two catchments'
' nearest boundary values, with catchment area as a tie-break, and then the FLOWDIR values of the
' two edges. Some FLOWDIR values are rewritten along the way. Nodes and links are written in one
' edit session, flushed, and given HydroIDs by the AssignHydroID_archydro tool. A second edit
' session then copies node HydroIDs into each link's FNID and TNID, using the where clauses
' recorded during the first pass and the HydroID-to-OID table filled in both passes.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

#Region "OverlandPreferentialNodeLink creation"
    '''Updates the preferential node links table
    Public Shared Function UpdateOverlandPreferentialNodeLink(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByRef bUpdateDupTerminalCat As Boolean = False) As String

        ' Returns a status string: a success sentence, the cancellation text, or ex.ToString of
        ' any exception, which is also put in exMessage. The ApLayers collection must resolve the
        ' tags SinkPoint, Catchment, HydroEdge, DrainageBoundary, PreferentialNode,
        ' PreferentialLink and DEM. messages and trackcancel may be Nothing; every use of them is
        ' guarded.
        Dim pGeoProcessor2 As IGPUtilities2
        Dim pCatFCursor As IFeatureCursor
        Dim pHydroEdgeFCursor As IFeatureCursor
        Dim pSinkFCursor As IFeatureCursor
        Dim pPreferrentialNodeFCursor As IFeatureCursor
        Dim pPreferentialLinkFCursor As IFeatureCursor
        Dim pOuterHEFeature As IFeature
        Dim pOuterClosedPoly As IFeature
        Dim iCounter As Long
        Dim lFeatureCount As Long
        Dim pProgressor As IStepProgressor
        Dim pMultiGeo As IGeometry
        Dim pMyXCurve As ICurve
        Dim pOuterCurve As ICurve
        Dim dFromDist As Double
        Dim dAlongDist As Double
        Dim bIsRightSide As Boolean
        ' Per-catchment set of "low-high" HydroID pair keys linked while handling the current
        ' catchment. It is merged into sCatPairList only after that catchment is done.
        Dim pCatPairList As Hashtable
        Dim iFound As Integer
        Dim pDupNodeCursor As IFeatureCursor
        Dim pNodeCursor As IFeatureCursor
        Dim lNodeCount As Long
        Dim pTopoOp As ITopologicalOperator2
        Dim pNotification As String
        Dim lFeatureCnt As Integer
        Dim nCurSmlCatID As Object
        Dim pCurCurve As ICurve
        Dim bIsPreferredDup As Boolean
        Dim lOuterFeatureCnt As Integer
        Dim iFrmVerCnt As Integer
        Dim iToVerCnt As Integer
        Dim pQueryFilter As IQueryFilter
        Dim pSnkFclass As IFeatureClass
        Dim pSnkHydroIDField As ApField
        Dim pCatFLayer As IFeatureLayer
        Dim pCatFClass As IFeatureClass
        Dim pCatHydroIDField As ApField
        Dim pHydroEdgeFClass As IFeatureClass
        Dim pDrainageBndyFClass As IFeatureClass
        Dim pDrainageIdField As ApField
        Dim pIsPreferredField As ApField
        Dim pFTypeField As ApField
        Dim pFlowDirField As ApField
        Dim apPrefNodeLayer As ApLayer
        Dim pPreferrentialNodeFClass As IFeatureClass
        Dim pPreferrentialNodeFromNodeID As ApField
        Dim pPreferrentialNodeDrainID As ApField
        Dim pPreferrentialNodeHydroID As ApField
        Dim pPreferrentialNodeIsconnected As ApField
        Dim apPrefLinkLayer As ApLayer
        Dim pPreferentialLinkFClass As IFeatureClass
        Dim pPreferentialLinkFNID As ApField
        Dim pPreferentialLinkTNID As ApField
        Dim pPreferentialLinkIsFlipped As ApField
        Dim pPreferentialLinkFID1 As ApField
        Dim pPreferentialLinkFID2 As ApField
        Dim pCatFeature As IFeature
        Dim pFeature As IFeature
        Dim pSinkFeature As IFeature
        Dim pCatCurve As IFeature
        Dim pSelectionSet As ISelectionSet
        Dim pHydroIDVar As Object
        ' Maps catchment OID to HydroID for every catchment taken from the selection. Its keys
        ' drive the main loop, so only catchments with a non-null HydroID get links.
        Dim pMultiInwardCatList As New Hashtable
        ' Maps catchment HydroID (as Long) to OID. The final pass uses it to find the polygon
        ' whose sink node gives a link's FNID or TNID. Outer catchments found during linking are
        ' added too, so they can be resolved even when they were not selected. A HydroID repeated
        ' among the selected catchments throws from Add and ends the run in the outer Catch.
        Dim pCatIDList As New Hashtable

        Try

            ' Each layer's field indexes are refreshed against its feature class before
            ' GetApFieldByTagName is used, because the .index of every ApField below is read
            ' directly in Value calls.
            If Not messages Is Nothing Then messages.AddMessage("Updating overland (boundary nodes and boundary structures) links...")

            pGeoProcessor2 = New GPUtilities

            With apLayers.GetApLayerByTagName("SinkPoint")
                pSnkFclass = CType(.pLayer, IFeatureLayer).FeatureClass
                .Fields.UpdateFieldsIndex(pSnkFclass)
                pSnkHydroIDField = .Fields.GetApFieldByTagName("HYDROID")
            End With

            With apLayers.GetApLayerByTagName("Catchment")
                pCatFLayer = CType(.pLayer, IFeatureLayer)
                pCatFClass = pCatFLayer.FeatureClass
                .Fields.UpdateFieldsIndex(pCatFClass)
                pCatHydroIDField = .Fields.GetApFieldByTagName("HYDROID")
            End With

            With apLayers.GetApLayerByTagName("HydroEdge")
                pHydroEdgeFClass = CType(.pLayer, IFeatureLayer).FeatureClass
                .Fields.UpdateFieldsIndex(pHydroEdgeFClass)
                pDrainageIdField = .Fields.GetApFieldByTagName("DRAINID")
                pIsPreferredField = .Fields.GetApFieldByTagName("ISPREFERRED")
                pFTypeField = .Fields.GetApFieldByTagName("FTYPE")
                pFlowDirField = .Fields.GetApFieldByTagName("FLOWDIR")
            End With

            With apLayers.GetApLayerByTagName("DrainageBoundary")
                pDrainageBndyFClass = CType(.pLayer, IFeatureLayer).FeatureClass
                .Fields.UpdateFieldsIndex(pDrainageBndyFClass)
            End With

            ' Node fields: SINKID takes the sink's HydroID, DRAINID the catchment's HydroID (or -1
            ' for an open end), and HYDROID is filled later by AssignHydroID. The final pass
            ' matches nodes to link ends through DRAINID.
            apPrefNodeLayer = apLayers.GetApLayerByTagName("PreferentialNode")
            pPreferrentialNodeFClass = CType(apPrefNodeLayer.pLayer, IFeatureLayer).FeatureClass
            apPrefNodeLayer.Fields.UpdateFieldsIndex(pPreferrentialNodeFClass)
            pPreferrentialNodeFromNodeID = apPrefNodeLayer.Fields.GetApFieldByTagName("SINKID")
            pPreferrentialNodeDrainID = apPrefNodeLayer.Fields.GetApFieldByTagName("DRAINID")
            pPreferrentialNodeHydroID = apPrefNodeLayer.Fields.GetApFieldByTagName("HYDROID")
            pPreferrentialNodeIsconnected = apPrefNodeLayer.Fields.GetApFieldByTagName("ISCONNECTED")

            ' Link fields: FEATUREID1 and FEATUREID2 hold the HydroIDs of the from and to
            ' catchments (-1 for an open end), ISFLIPPED holds 0 or 1, and FNID and TNID are
            ' written only in the last pass.
            apPrefLinkLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            pPreferentialLinkFClass = CType(apPrefLinkLayer.pLayer, IFeatureLayer).FeatureClass
            apPrefLinkLayer.Fields.UpdateFieldsIndex(pPreferentialLinkFClass)
            pPreferentialLinkFNID = apPrefLinkLayer.Fields.GetApFieldByTagName("FNID")
            pPreferentialLinkTNID = apPrefLinkLayer.Fields.GetApFieldByTagName("TNID")
            pPreferentialLinkIsFlipped = apPrefLinkLayer.Fields.GetApFieldByTagName("ISFLIPPED")
            pPreferentialLinkFID1 = apPrefLinkLayer.Fields.GetApFieldByTagName("FEATUREID1")
            pPreferentialLinkFID2 = apPrefLinkLayer.Fields.GetApFieldByTagName("FEATUREID2")

            Dim oHydId As Object
            Dim oHydIdOut As Object
            Dim lFromNodeId As Long
            Dim lHydroID As Long
            Dim lCatCount As Long
            Dim pPreferrentialNodeFBuffer As IFeatureBuffer
            Dim pPreferentialLinkFBuffer As IFeatureBuffer
            Dim oIsPreferred As Object
            Dim oFType As Object
            Dim oOuterDrainId As Object
            ' htHydroEdgeIDDist maps each preferred edge OID of the current catchment to its
            ' measured boundary value. htConnectedHE maps OIDs of other catchments' edges to
            ' whether they are preferred.
            Dim htHydroEdgeIDDist As Hashtable
            Dim htConnectedHE As Hashtable
            Dim bIsCheckComplete As Boolean
            Dim bIsDivPoint As Boolean
            Dim bIsEqualDist As Boolean
            Dim pHEFromNodeGeo As IPoint
            Dim pOuterFeature As IFeature
            Dim dOuterMinDist As Double

            Dim dBuffer As Double
            ' The search tolerance is one hundredth of the DEM's mean cell size; a 10 m cell gives
            ' a 0.1 m buffer around every point used to match edges, boundaries and nodes.
            dBuffer = RasterHelper.GetMeanCellSize(CType(apLayers.GetApLayerByTagName("DEM").pLayer, _
                                   IRasterLayer).Raster, exMessage) / 100

            ' An existing selection on the catchment layer limits the run. Only when nothing is
            ' selected is the whole catchment class selected through the same filter.
            pSelectionSet = CType(pCatFLayer, IFeatureSelection).SelectionSet

            pQueryFilter = New QueryFilter
            ' The filter is also applied when the existing selection is searched below, so with
            ' bUpdateDupTerminalCat set only catchments with ISTERMINAL = -1 are handled, even
            ' inside a user selection.
            If bUpdateDupTerminalCat Then pQueryFilter.WhereClause = "ISTERMINAL = -1"
            If pSelectionSet.Count = 0 Then
                pSelectionSet = pCatFClass.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            Dim pCatGeo As IGeometry
            Dim pCatPtGeo As IPoint
            Dim sCatPairList As Hashtable
            Dim sCurrLinkPairKey As String
            Dim pNearPt As IPoint
            Dim dCurrDistance As Double
            Dim pFTable As ITable
            Dim pRTable As ITable
            Dim pDelQFilter As IQueryFilter
            Dim pProcessedCatList As Hashtable
            Dim nSmlCatOID As Long
            Dim pHEQFilter As IQueryFilter
            Dim pLinkFeature As IFeature
            Dim pNodeFeature As IFeature
            Dim pCatPairNodeList As Hashtable
            Dim pCatPairNodeCnt As Long
            Dim dMinDist As Double
            Dim lNearestHEId As Integer
            Dim htNearestHE As Hashtable
            Dim nSmlCatConnctedID As Object
            Dim htExtCatWithEqualDist As Hashtable
            Dim pCurveDist As IFeature
            Dim pCurvePtGeo As IPoint
            Dim bIsFound As Boolean
            Dim htUniqueConnectedHE As Hashtable
            Dim oConnectedHEId As Object
            Dim pDupCurve As ICurve
            Dim pParams As IVariantArray
            Dim lPairKey As Long
            Dim pLinkCurve As ICurve
            Dim pDivPolygon As IArea
            Dim oNodeHydroId As Object
            Dim oHEId As Object
            Dim iCatMultiDirection As Object
            Dim iInCatSngDirection As Object
            Dim iNodeCnt As Integer
            Dim bIsEdit As Boolean
            Dim pCurrCurve As ICurve
            Dim pDupList As Hashtable

            ' Non-recycling search, so each pCatFeature is a separate object whose values stay
            ' valid after the next call.
            pSelectionSet.Search(pQueryFilter, False, pCatFCursor)

            pCatFeature = pCatFCursor.NextFeature
            ' sCatPairList holds pair keys already linked by earlier catchments, so a neighbour
            ' pair gets a link from only the first of its two catchments to be processed.
            sCatPairList = New Hashtable
            pFTable = pPreferrentialNodeFClass
            pRTable = pPreferentialLinkFClass

            'collect the catchments and remove their existing preferential links
            While Not pCatFeature Is Nothing
                ' A catchment with a null HydroID is left out of both lookup tables and so gets no
                ' new links, but the delete below still runs for it.
                pHydroIDVar = pCatFeature.Value(pCatHydroIDField.index)
                If Not IsDBNull(pHydroIDVar) Then
                    pMultiInwardCatList.Add(CLng(pCatFeature.OID), pHydroIDVar)
                    pCatIDList.Add(CLng(pHydroIDVar), pCatFeature.OID)
                End If

                ' Old links where this catchment is either feature are removed before new ones are
                ' built. An error from the delete ends the run, except for a null HydroID, which
                ' leaves the filter without a value.
                pDelQFilter = New QueryFilter
                pDelQFilter.WhereClause = pPreferentialLinkFID1.Name & " = " & pHydroIDVar & " OR " & pPreferentialLinkFID2.Name & "=" & pHydroIDVar

                Try
                    pRTable.DeleteSearchedRows(pDelQFilter)
                Catch ex As Exception
                    If Not IsDBNull(pHydroIDVar) Then Throw
                End Try
                pCatFeature = pCatFCursor.NextFeature
            End While

            If Not pCatFCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatFCursor)
                pCatFCursor = Nothing
            End If

            ' The progressor is ITrackCancel cast to IStepProgressor. The cast sits in a Try, so a
            ' cancel tracker without progress support just leaves pProgressor as Nothing.
            lCatCount = pMultiInwardCatList.Count
            Try
                If Not trackcancel Is Nothing Then
                    pProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try

            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                ' Two steps per catchment are reserved: one for the linking pass and one for each
                ' recorded link pair in the ID pass. For example, 10 catchments give a range of 0
                ' to 20, and the two passes need not use exactly that many steps.
                pProgressor.MaxRange = lCatCount * 2
                pProgressor.StepValue = 1
                pProgressor.Message = "Update overland preferential node link schema.."
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            If Not messages Is Nothing Then messages.AddMessage("Update overland preferential node link schema..")

            ' Nodes, links and FLOWDIR edits are written inside this session. It is closed with
            ' False after the flush, or with True on cancellation and in the outer Catch.
            Call pGeoProcessor2.SetupEditSession(pHydroEdgeFClass)

            ' The node cursor is unbuffered, so the node checks below see the nodes inserted
            ' earlier in this run. The link cursor is buffered: its rows reach the table only on
            ' Flush, which happens every 5000 catchments and once at the end.
            pPreferrentialNodeFCursor = pPreferrentialNodeFClass.Insert(False)
            pPreferentialLinkFCursor = pPreferentialLinkFClass.Insert(True)

            ' pProcessedCatList records catchment OIDs already linked. pDupList is created here
            ' and not read again below.
            pProcessedCatList = New Hashtable
            pDupList = New Hashtable
            ' Keyed by a running counter (0, 1, 2, ...), each value is the FEATUREID1/FEATUREID2
            ' where clause of one inserted link. The final pass re-finds those links through it
            ' once they have HydroIDs.
            pCatPairNodeList = New Hashtable

            pCatPairNodeCnt = 0
            ' Hashtable key order decides the order catchments are handled in. That order matters,
            ' because a pair is linked from whichever of its catchments comes first.
            For Each nSmlCatOID In pMultiInwardCatList.Keys
                ' Cancellation is checked once per catchment and only in this pass. Exit Function
                ' still runs the Finally block, which releases the open cursors.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        UpdateOverlandPreferentialNodeLink = exMessage
                        pGeoProcessor2.CleanupEditSession(True)
                        Exit Function
                    End If
                End If
                ' The pair list is emptied or recreated for every catchment; it is set to Nothing
                ' at the end of each iteration, so normally the New branch runs.
                If Not pCatPairList Is Nothing Then
                    If pCatPairList.Count > 0 Then pCatPairList.Clear()
                Else
                    pCatPairList = New Hashtable
                End If
                pCatFeature = pCatFClass.GetFeature(nSmlCatOID)
                ' Guards against handling an OID twice. Keys of pMultiInwardCatList are unique
                ' OIDs, so each catchment reaches this body once.
                If Not pProcessedCatList.ContainsKey(pCatFeature.OID) Then
                    pHydroIDVar = pCatFeature.Value(pCatHydroIDField.index)
                    oHydId = pHydroIDVar
                    htHydroEdgeIDDist = New Hashtable
                    ' dMinDist starts at Double.MaxValue so the first measured edge always becomes
                    ' the nearest, and lNearestHEId stays -1 when no edge can be measured.
                    dMinDist = Double.MaxValue
                    lNearestHEId = -1

                    'collect the preferred boundary and structure links of this catchment
                    pHEQFilter = New QueryFilter
                    ' The HydroID is concatenated unquoted, so DRAINID is compared as a number.
                    ' The FTYPE literals must match the stored text exactly, unlike the trimmed,
                    ' upper-cased test used for other catchments' edges further down.
                    pHEQFilter.WhereClause = pDrainageIdField.Name & " = " & oHydId & " and (" & _
                                               pFTypeField.Name & " = 'Boundary Link' or " & _
                                               pFTypeField.Name & " = 'Structure Link') and " & _
                                               pIsPreferredField.Name & " = " & 1

                    lFeatureCount = pHydroEdgeFClass.FeatureCount(pHEQFilter)
                    pHydroEdgeFCursor = pHydroEdgeFClass.Search(pHEQFilter, False)

                    htNearestHE = New Hashtable
                    ' FeatureCount is taken first so an empty result skips the loop without
                    ' calling NextFeature.
                    If Not pHydroEdgeFCursor Is Nothing AndAlso lFeatureCount > 0 Then
                        pFeature = pHydroEdgeFCursor.NextFeature
                        While Not pFeature Is Nothing
                            ' Each edge is measured at its start point: a buffer of dBuffer around
                            ' the FromPoint is intersected with the drainage boundaries, and an
                            ' edge with no boundary inside that buffer is not recorded at all, so
                            ' it is never linked.
                            pHEFromNodeGeo = CType(pFeature.ShapeCopy, ICurve).FromPoint
                            pCatGeo = CType(pHEFromNodeGeo, ITopologicalOperator).Buffer(dBuffer)
                            ' Only the first boundary the spatial query returns is used, even when
                            ' several touch the buffer.
                            pDupNodeCursor = GDBHelper.SpatialQuery(pDrainageBndyFClass, pCatGeo, esriSpatialRelEnum.esriSpatialRelIntersects, iFound, exMessage)
                            If iFound > 0 Then
                                With CType(pDupNodeCursor.NextFeature.ShapeCopy, ICurve)
                                    pNearPt = New ESRI.ArcGIS.Geometry.Point
                                    ' In this call the fifth argument receives the distance along
                                    ' the curve and the sixth the distance from it, so dFromDist
                                    ' holds the along-curve value. pNearPt is the point on the
                                    ' boundary nearest to the edge's start.
                                    .QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pHEFromNodeGeo, False, pNearPt, dFromDist, dAlongDist, bIsRightSide)
                                End With
                                If Not (pNearPt Is Nothing) Then
                                    If (Not pNearPt.IsEmpty) Then
                                        If IsNumeric(pNearPt.Z) Then
                                            ' The value stored and compared for the edge is the Z
                                            ' of that nearest boundary point, not a planar
                                            ' distance.
                                            dCurrDistance = pNearPt.Z
                                            htHydroEdgeIDDist.Add(pFeature.OID, dCurrDistance)
                                            ' Using <= gives ties to the later edge: values 4.0
                                            ' and then 4.0 make the second edge the nearest.
                                            If dCurrDistance <= dMinDist Then
                                                dMinDist = dCurrDistance
                                                lNearestHEId = pFeature.OID
                                                htNearestHE.Add(pFeature.OID, dMinDist)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            If Not pDupNodeCursor Is Nothing Then
                                Marshal.ReleaseComObject(pDupNodeCursor)
                                pDupNodeCursor = Nothing
                            End If

                            pFeature = pHydroEdgeFCursor.NextFeature
                        End While
                    End If
                    If Not pHydroEdgeFCursor Is Nothing Then
                        Marshal.ReleaseComObject(pHydroEdgeFCursor)
                        pHydroEdgeFCursor = Nothing
                    End If

                    'add the preferential node of the sink inside this catchment
                    pSinkFCursor = GDBHelper.SpatialQuery(pSnkFclass, pCatFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lFeatureCount, exMessage)
                    ' The sink used is the first one the query returns among sinks wholly inside
                    ' the catchment polygon. A catchment without a sink gets no node here.
                    If lFeatureCount > 0 Then
                        pSinkFeature = pSinkFCursor.NextFeature
                        If Not pSinkFeature Is Nothing Then
                            pHEQFilter = New QueryFilter
                            ' An existing node with this DRAINID blocks a new one. Old nodes are
                            ' never deleted, so a re-run does not duplicate sink nodes.
                            pHEQFilter.WhereClause = pPreferrentialNodeDrainID.Name & " = " & pHydroIDVar
                            Try
                                ' If RowCount throws, lFeatureCnt keeps its value from the
                                ' previous catchment (0 at the start), and that old value decides
                                ' the insert below.
                                lFeatureCnt = pFTable.RowCount(pHEQFilter)
                            Catch ex As Exception

                            End Try

                            ' Because the node cursor is unbuffered, a node inserted earlier in
                            ' this run is already counted here.
                            If lFeatureCnt = 0 Then
                                pPreferrentialNodeFBuffer = pPreferrentialNodeFClass.CreateFeatureBuffer()
                                pPreferrentialNodeFBuffer.Shape = pSinkFeature.ShapeCopy
                                pPreferrentialNodeFBuffer.Value(pPreferrentialNodeFromNodeID.index) = pSinkFeature.Value(pSnkHydroIDField.index)
                                pPreferrentialNodeFBuffer.Value(pPreferrentialNodeDrainID.index) = pHydroIDVar
                                ' ISCONNECTED is 0 when none of the catchment's preferred edges
                                ' could be measured against a boundary, and 1 otherwise.
                                If htHydroEdgeIDDist.Count = 0 Then
                                    pPreferrentialNodeFBuffer.Value(pPreferrentialNodeIsconnected.index) = 0
                                Else
                                    pPreferrentialNodeFBuffer.Value(pPreferrentialNodeIsconnected.index) = 1
                                End If
                                Call pPreferrentialNodeFCursor.InsertFeature(pPreferrentialNodeFBuffer)
                            End If
                        End If
                    End If
                    If Not pSinkFCursor Is Nothing Then
                        Marshal.ReleaseComObject(pSinkFCursor)
                        pSinkFCursor = Nothing
                    End If

                    'skip hydroedges that duplicate an already listed one
                    htExtCatWithEqualDist = New Hashtable
                    ' Drops edges that duplicate one already kept. The first edge is always kept.
                    ' A later edge is dropped when a kept edge has the same length to six decimals
                    ' and the later edge's ends project onto the kept edge's two ends, in either
                    ' order.
                    For Each nSmlCatConnctedID In htHydroEdgeIDDist.Keys
                        bIsFound = False
                        If htExtCatWithEqualDist.Count = 0 Then
                            htExtCatWithEqualDist.Add(nSmlCatConnctedID, htHydroEdgeIDDist.Item(nSmlCatConnctedID))
                        Else
                            pCurrCurve = pHydroEdgeFClass.GetFeature(CLng(nSmlCatConnctedID)).ShapeCopy
                            For Each nCurSmlCatID In htExtCatWithEqualDist.Keys
                                pCurveDist = pHydroEdgeFClass.GetFeature(CLng(nCurSmlCatID))
                                If Not (pCurveDist Is Nothing) Then
                                    pCurCurve = pCurveDist.ShapeCopy
                                    ' Rounding to six decimals lets lengths that differ only by
                                    ' floating-point noise count as equal; 12.3456789 and
                                    ' 12.3456791 both round to 12.345679.
                                    If (Math.Round(pCurCurve.Length, 6) = Math.Round(pCurrCurve.Length, 6)) Then
                                        pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                        pCurCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.FromPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)

                                        ' Same-direction case: the start projects to
                                        ' along-distance 0, so the end must project to the full
                                        ' length. Otherwise Continue For moves on to the next kept
                                        ' edge.
                                        If dFromDist = 0 Then
                                            pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                            pCurCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.ToPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)
                                            If Math.Round(dFromDist, 6) <> Math.Round(pCurCurve.Length, 6) Then
                                                Continue For
                                            End If
                                            bIsFound = True
                                            Exit For
                                        Else
                                            ' Reversed case: the start projects to the full
                                            ' length, so the end must project to 0 for the edge to
                                            ' count as a duplicate.
                                            If Math.Round(dFromDist, 6) = Math.Round(pCurCurve.Length, 6) Then
                                                pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                                pCurCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.ToPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)
                                                If dFromDist = 0 Then
                                                    bIsFound = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Only an edge with no duplicate among the kept ones joins the set.
                            ' Its measured value is copied so the set can be looped like
                            ' htHydroEdgeIDDist.
                            If bIsFound = False Then htExtCatWithEqualDist.Add(nSmlCatConnctedID, htHydroEdgeIDDist.Item(nSmlCatConnctedID))
                        End If
                    Next

                    ' Both conditions hold together, since an edge is recorded only when it also
                    ' updates or loses to dMinDist. A catchment with no measurable edge therefore
                    ' gets only its sink node.
                    If htHydroEdgeIDDist.Count > 0 AndAlso lNearestHEId > -1 Then
                        For Each nSmlCatConnctedID In htExtCatWithEqualDist.Keys
                            htConnectedHE = New Hashtable
                            bIsCheckComplete = False

                            ' pOuterHEFeature still refers to an edge of the previous iteration,
                            ' so it is released first; the search below assigns it again.
                            pCatCurve = pHydroEdgeFClass.GetFeature(CLng(nSmlCatConnctedID))
                            If Not (pOuterHEFeature Is Nothing) Then
                                Marshal.ReleaseComObject(pOuterHEFeature)
                                pOuterHEFeature = Nothing
                            End If
                            If Not (pCatCurve Is Nothing) Then
                                pMyXCurve = pCatCurve.ShapeCopy
                                ' Candidates are HydroEdges of any catchment that touch a dBuffer
                                ' circle around this edge's start point.
                                pCatGeo = CType(pMyXCurve.FromPoint, ITopologicalOperator).Buffer(dBuffer)
                                pHydroEdgeFCursor = GDBHelper.SpatialQuery(pHydroEdgeFClass, pCatGeo, esriSpatialRelEnum.esriSpatialRelIntersects, lFeatureCount, exMessage)
                                If Not (pHydroEdgeFCursor Is Nothing) Then
                                    If lFeatureCount > 0 Then
                                        'find the boundary and structure links of other catchments that start at the same point
                                        pFeature = pHydroEdgeFCursor.NextFeature
                                        While Not (pFeature Is Nothing)
                                            ' An edge is skipped when it is the current edge
                                            ' itself or when it drains into the same catchment.
                                            If pFeature.OID <> pCatCurve.OID AndAlso pFeature.Value(pDrainageIdField.index) <> oHydId Then
                                                oFType = pFeature.Value(pFTypeField.index)
                                                If Not IsDBNull(oFType) Then
                                                    ' The type test trims and upper-cases FTYPE, so
                                                    ' "Boundary Link", "BOUNDARY LINK " and similar
                                                    ' spellings all qualify.
                                                    If Trim(UCase(oFType)) = "BOUNDARY LINK" Or Trim(UCase(oFType)) = "STRUCTURE LINK" Then
                                                        pOuterCurve = pFeature.ShapeCopy
                                                        pCatPtGeo = New ESRI.ArcGIS.Geometry.Point
                                                        ' Here the third argument is True, so dFromDist is a
                                                        ' ratio from 0 to 1. A value of 0 means this edge's
                                                        ' start projects onto the other edge's start, that
                                                        ' is, both edges begin at the same point.
                                                        pOuterCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMyXCurve.FromPoint, True, pCatPtGeo, dFromDist, dAlongDist, bIsRightSide)
                                                        If dFromDist = 0 Then
                                                            ' Only ISPREFERRED = 1 is recorded as True; a null
                                                            ' or any other value is recorded as False, so such a
                                                            ' link can still be made but is reported in the
                                                            ' warning.
                                                            oIsPreferred = pFeature.Value(pIsPreferredField.index)
                                                            If Not IsDBNull(oIsPreferred) Then
                                                                If oIsPreferred = 1 Then
                                                                    pOuterHEFeature = pFeature
                                                                    htConnectedHE.Add(pFeature.OID, True)
                                                                Else
                                                                    pOuterHEFeature = pFeature
                                                                    htConnectedHE.Add(pFeature.OID, False)
                                                                End If
                                                            Else
                                                                pOuterHEFeature = pFeature
                                                                htConnectedHE.Add(pFeature.OID, False)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            pFeature = pHydroEdgeFCursor.NextFeature
                                        End While
                                        If Not pHydroEdgeFCursor Is Nothing Then
                                            Marshal.ReleaseComObject(pHydroEdgeFCursor)
                                            pHydroEdgeFCursor = Nothing
                                        End If
                                    End If

                                    ' A single connected edge is used as found. With two or more,
                                    ' the same length and end-point test as above removes
                                    ' duplicates among them.
                                    htUniqueConnectedHE = New Hashtable
                                    If Not htConnectedHE Is Nothing Then
                                        If htConnectedHE.Count > 1 Then
                                            For Each oConnectedHEId In htConnectedHE.Keys
                                                bIsFound = False
                                                If htUniqueConnectedHE.Count = 0 Then
                                                    htUniqueConnectedHE.Add(oConnectedHEId, htConnectedHE.Item(oConnectedHEId))
                                                Else
                                                    pCurrCurve = pHydroEdgeFClass.GetFeature(CLng(oConnectedHEId)).ShapeCopy
                                                    For Each nCurSmlCatID In htUniqueConnectedHE.Keys
                                                        pCurveDist = pHydroEdgeFClass.GetFeature(CLng(nCurSmlCatID))
                                                        If Not (pCurveDist Is Nothing) Then
                                                            pDupCurve = pCurveDist.ShapeCopy
                                                            ' Same test as in the first duplicate pass;
                                                            ' bIsPreferredDup takes the preferred flag of the
                                                            ' kept edge that the current one duplicates.
                                                            If (Math.Round(pDupCurve.Length, 6) = Math.Round(pCurrCurve.Length, 6)) Then
                                                                pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                                                pDupCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.FromPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)

                                                                If dFromDist = 0 Then
                                                                    pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                                                    pDupCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.ToPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)
                                                                    If Math.Round(dFromDist, 6) <> Math.Round(pDupCurve.Length, 6) Then
                                                                        Continue For
                                                                    End If
                                                                    bIsFound = True
                                                                    bIsPreferredDup = CBool(htUniqueConnectedHE.Item(nCurSmlCatID))
                                                                    Exit For
                                                                Else
                                                                    If Math.Round(dFromDist, 6) = Math.Round(pDupCurve.Length, 6) Then
                                                                        pCurvePtGeo = New ESRI.ArcGIS.Geometry.Point
                                                                        pDupCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurrCurve.ToPoint, False, pCurvePtGeo, dFromDist, dAlongDist, bIsRightSide)
                                                                        If dFromDist = 0 Then
                                                                            bIsFound = True
                                                                            bIsPreferredDup = CBool(htUniqueConnectedHE.Item(nCurSmlCatID))
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    ' A new edge is kept when it has no duplicate. When
                                                    ' it duplicates a kept non-preferred edge and is
                                                    ' itself preferred, it replaces that edge. For
                                                    ' example, edges 7 (flag False) and 9 (flag True)
                                                    ' with the same geometry leave only 9.
                                                    If Not bIsFound Then
                                                        htUniqueConnectedHE.Add(oConnectedHEId, htConnectedHE.Item(oConnectedHEId))
                                                    ElseIf Not bIsPreferredDup And htConnectedHE.Item(oConnectedHEId) = True Then
                                                        'keep the preferred one of the duplicates
                                                        htUniqueConnectedHE.Remove(nCurSmlCatID)
                                                        htUniqueConnectedHE.Add(oConnectedHEId, True)
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' With zero or one connected edge the table is shared
                                            ' rather than copied; when it is empty, the open-end
                                            ' branch below runs.
                                            htUniqueConnectedHE = htConnectedHE
                                        End If
                                    End If

                                    If Not htUniqueConnectedHE Is Nothing Then
                                        If htUniqueConnectedHE.Count > 0 Then
                                            For Each oHEId In htUniqueConnectedHE.Keys
                                                ' Each unique connected edge leads to one other
                                                ' catchment, found through the edge's DRAINID. Edges
                                                ' with a null DRAINID are skipped.
                                                pOuterHEFeature = pHydroEdgeFClass.GetFeature(CInt(oHEId))
                                                oOuterDrainId = pOuterHEFeature.Value(pDrainageIdField.index)
                                                If Not IsDBNull(oOuterDrainId) Then
                                                    pHEQFilter = New QueryFilter
                                                    ' Only the first catchment with that HydroID is
                                                    ' used, and the cursor is released right after
                                                    ' reading it.
                                                    pHEQFilter.WhereClause = pCatHydroIDField.Name & " = " & oOuterDrainId & ""
                                                    pCatFCursor = pCatFClass.Search(pHEQFilter, False)
                                                    pOuterClosedPoly = pCatFCursor.NextFeature
                                                    If Not pCatFCursor Is Nothing Then
                                                        Marshal.ReleaseComObject(pCatFCursor)
                                                        pCatFCursor = Nothing
                                                    End If
                                                    If Not (pOuterClosedPoly Is Nothing) Then
                                                        oHydIdOut = pOuterClosedPoly.Value(pCatHydroIDField.index)
                                                        ' The pair key puts the smaller HydroID first, so
                                                        ' both catchments of a pair produce the same key:
                                                        ' HydroIDs 12 and 7 give "7-12" from either side.
                                                        If oHydId < oHydIdOut Then
                                                            sCurrLinkPairKey = CStr(oHydId) & "-" & CStr(oHydIdOut)
                                                        Else
                                                            sCurrLinkPairKey = CStr(oHydIdOut) & "-" & CStr(oHydId)
                                                        End If
                                                        ' The key is checked only against pairs from earlier
                                                        ' catchments, because this catchment's own pairs are
                                                        ' merged in after its loop. Two of its edges
                                                        ' reaching the same neighbour therefore give two
                                                        ' links.
                                                        If Not (sCatPairList.ContainsKey(sCurrLinkPairKey)) Then
                                                            'add the preferential node of the sink inside the other catchment
                                                            pSinkFCursor = GDBHelper.SpatialQuery(pSnkFclass, pOuterClosedPoly.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lFeatureCount, exMessage)
                                                            If Not pSinkFCursor Is Nothing Then
                                                                ' Registering the neighbour's HydroID here lets the
                                                                ' ID pass find its polygon even when that catchment
                                                                ' was not in the selection. This happens only when
                                                                ' the sink query returned a cursor.
                                                                If Not pCatIDList.ContainsKey(CLng(oHydIdOut)) Then
                                                                    pCatIDList.Add(CLng(oHydIdOut), pOuterClosedPoly.OID)
                                                                End If
                                                                ' The neighbour's sink node is always written with
                                                                ' ISCONNECTED = 1, since the neighbour is known to
                                                                ' take part in a link.
                                                                If lFeatureCount > 0 Then
                                                                    pSinkFeature = pSinkFCursor.NextFeature
                                                                    If Not pSinkFeature Is Nothing Then
                                                                        pHEQFilter = New QueryFilter
                                                                        pHEQFilter.WhereClause = pPreferrentialNodeDrainID.Name & " = " & oHydIdOut
                                                                        Try
                                                                            lOuterFeatureCnt = pFTable.RowCount(pHEQFilter)
                                                                        Catch ex As Exception

                                                                        End Try

                                                                        ' As with the catchment's own node, a failing
                                                                        ' RowCount leaves lOuterFeatureCnt at its previous
                                                                        ' value, which then decides whether a node is
                                                                        ' inserted.
                                                                        If lOuterFeatureCnt = 0 Then
                                                                            pPreferrentialNodeFBuffer = pPreferrentialNodeFClass.CreateFeatureBuffer()
                                                                            pPreferrentialNodeFBuffer.Shape = pSinkFeature.ShapeCopy
                                                                            pPreferrentialNodeFBuffer.Value(pPreferrentialNodeFromNodeID.index) = pSinkFeature.Value(pSnkHydroIDField.index)
                                                                            pPreferrentialNodeFBuffer.Value(pPreferrentialNodeDrainID.index) = oHydIdOut
                                                                            pPreferrentialNodeFBuffer.Value(pPreferrentialNodeIsconnected.index) = 1
                                                                            Call pPreferrentialNodeFCursor.InsertFeature(pPreferrentialNodeFBuffer)
                                                                        End If
                                                                    End If
                                                                End If
                                                                If Not (pSinkFCursor Is Nothing) Then
                                                                    Marshal.ReleaseComObject(pSinkFCursor)
                                                                    pSinkFCursor = Nothing
                                                                End If
                                                            End If

                                                            ' dOuterMinDist starts at Double.MaxValue, so a
                                                            ' neighbour with no measurable preferred edge never
                                                            ' beats this catchment's value, and the decision
                                                            ' then rests on the flow directions below.
                                                            bIsDivPoint = False
                                                            bIsEqualDist = False
                                                            dOuterMinDist = Double.MaxValue

                                                            'find the nearest distance of the other catchment's links
                                                            pHEQFilter = New QueryFilter
                                                            ' The neighbour's preferred boundary and structure
                                                            ' edges are measured exactly as this catchment's
                                                            ' were: the Z of the nearest drainage boundary point
                                                            ' at each start. Only the minimum is kept.
                                                            pHEQFilter.WhereClause = pDrainageIdField.Name & " = " & oHydIdOut & " and (" & _
                                                                                       pFTypeField.Name & " = 'Boundary Link' or " & _
                                                                                       pFTypeField.Name & " = 'Structure Link') and " & _
                                                                                       pIsPreferredField.Name & " = " & 1
                                                            lFeatureCount = pHydroEdgeFClass.FeatureCount(pHEQFilter)
                                                            pHydroEdgeFCursor = pHydroEdgeFClass.Search(pHEQFilter, False)
                                                            If Not pHydroEdgeFCursor Is Nothing AndAlso lFeatureCount > 0 Then
                                                                pOuterFeature = pHydroEdgeFCursor.NextFeature
                                                                While Not pOuterFeature Is Nothing
                                                                    pHEFromNodeGeo = CType(pOuterFeature.ShapeCopy, ICurve).FromPoint
                                                                    pCatGeo = CType(pHEFromNodeGeo, ITopologicalOperator).Buffer(dBuffer)
                                                                    pDupNodeCursor = GDBHelper.SpatialQuery(pDrainageBndyFClass, pCatGeo, esriSpatialRelEnum.esriSpatialRelIntersects, iFound, exMessage)
                                                                    If iFound > 0 Then
                                                                        With CType(pDupNodeCursor.NextFeature.ShapeCopy, ICurve)
                                                                            pNearPt = New ESRI.ArcGIS.Geometry.Point
                                                                            .QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pHEFromNodeGeo, False, pNearPt, dFromDist, dAlongDist, bIsRightSide)
                                                                        End With
                                                                        If Not (pNearPt Is Nothing) Then
                                                                            If (Not pNearPt.IsEmpty) Then
                                                                                If IsNumeric(pNearPt.Z) Then
                                                                                    dCurrDistance = pNearPt.Z
                                                                                    If dCurrDistance <= dOuterMinDist Then
                                                                                        dOuterMinDist = dCurrDistance
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    If Not pDupNodeCursor Is Nothing Then
                                                                        Marshal.ReleaseComObject(pDupNodeCursor)
                                                                        pDupNodeCursor = Nothing
                                                                    End If
                                                                    pOuterFeature = pHydroEdgeFCursor.NextFeature
                                                                End While
                                                            End If
                                                            If Not pHydroEdgeFCursor Is Nothing Then
                                                                Marshal.ReleaseComObject(pHydroEdgeFCursor)
                                                                pHydroEdgeFCursor = Nothing
                                                            End If

                                                            ' bIsDivPoint becomes True when the neighbour's
                                                            ' minimum is lower than the value of this
                                                            ' catchment's nearest edge. For example, 2.0 against
                                                            ' 3.5 makes this catchment the from side in the
                                                            ' default case below.
                                                            If dOuterMinDist < htHydroEdgeIDDist.Item(lNearestHEId) Then
                                                                bIsDivPoint = True
                                                            Else
                                                                bIsDivPoint = False
                                                                If htHydroEdgeIDDist.Item(lNearestHEId) = dOuterMinDist Then
                                                                    bIsEqualDist = True
                                                                End If
                                                            End If
                                                            ' On an exact tie the areas decide: when this
                                                            ' catchment is larger, bIsDivPoint stays False and
                                                            ' the neighbour becomes the from side; otherwise
                                                            ' this catchment does.
                                                            If Not bIsDivPoint Then
                                                                If bIsEqualDist Then
                                                                    'with equal distances the smaller catchment drains into the bigger one
                                                                    With CType(pCatFeature.ShapeCopy, IArea)
                                                                        pDivPolygon = pOuterClosedPoly.ShapeCopy
                                                                        ' Equal areas fall to the Else branch, so the
                                                                        ' current catchment is treated as the draining one.
                                                                        If .Area > pDivPolygon.Area Then
                                                                            bIsDivPoint = False
                                                                        Else
                                                                            bIsDivPoint = True
                                                                        End If
                                                                    End With
                                                                End If
                                                            End If

                                                            ' These two FLOWDIR values can override the choice
                                                            ' just made. Four outcomes follow, each setting the
                                                            ' link shape, FEATUREID1 (from), FEATUREID2 (to),
                                                            ' ISFLIPPED and whether FLOWDIR is rewritten.
                                                            iCatMultiDirection = pCatCurve.Value(pFlowDirField.index)
                                                            iInCatSngDirection = pOuterHEFeature.Value(pFlowDirField.index)

                                                            ' Both edges start at the same point. Reversing one
                                                            ' and unioning it with the other gives a single
                                                            ' shape running from one catchment, through the
                                                            ' shared start, into the other.
                                                            If bIsDivPoint Then
                                                                ' Override case: this edge WithFlow and the
                                                                ' neighbour's AgainstFlow. The neighbour's reversed
                                                                ' edge comes first, the neighbour becomes
                                                                ' FEATUREID1, ISFLIPPED is 1, and no FLOWDIR is
                                                                ' changed.
                                                                If iCatMultiDirection = esriFlowDirection.esriFDWithFlow And iInCatSngDirection = esriFlowDirection.esriFDAgainstFlow Then
                                                                    pOuterCurve = pOuterHEFeature.ShapeCopy
                                                                    Call pOuterCurve.ReverseOrientation()
                                                                    pTopoOp = pOuterCurve
                                                                    pMultiGeo = pTopoOp.Union(pCatCurve.ShapeCopy)
                                                                    lFromNodeId = CLng(oHydIdOut)
                                                                    lHydroID = CLng(oHydId)
                                                                    iNodeCnt = 1
                                                                    bIsEdit = False
                                                                Else
                                                                    ' Default split case and the not-split case where
                                                                    ' the neighbour's edge is WithFlow and this one
                                                                    ' AgainstFlow: this edge is reversed in place and
                                                                    ' this catchment becomes FEATUREID1. In the default
                                                                    ' case FLOWDIR becomes 2 on this edge and 1 on the
                                                                    ' neighbour's.
                                                                    pMyXCurve.ReverseOrientation()
                                                                    pTopoOp = pMyXCurve
                                                                    pMultiGeo = pTopoOp.Union(pOuterHEFeature.ShapeCopy)
                                                                    lFromNodeId = CLng(oHydId)
                                                                    lHydroID = CLng(oHydIdOut)
                                                                    iFrmVerCnt = 2
                                                                    iToVerCnt = 1
                                                                    iNodeCnt = 0
                                                                    bIsEdit = True
                                                                    ' With this edge AgainstFlow and the neighbour's
                                                                    ' WithFlow the values already match the link, so the
                                                                    ' FLOWDIR rewrite is turned off.
                                                                    If iCatMultiDirection = esriFlowDirection.esriFDAgainstFlow And iInCatSngDirection = esriFlowDirection.esriFDWithFlow Then
                                                                        bIsEdit = False
                                                                    End If
                                                                End If
                                                            ElseIf iInCatSngDirection = esriFlowDirection.esriFDWithFlow And iCatMultiDirection = esriFlowDirection.esriFDAgainstFlow Then
                                                                ' Not a split point, but the neighbour's edge is
                                                                ' WithFlow and this edge AgainstFlow: this catchment
                                                                ' still becomes FEATUREID1, with ISFLIPPED 1 and no
                                                                ' FLOWDIR change.
                                                                Call pMyXCurve.ReverseOrientation()
                                                                pTopoOp = pMyXCurve
                                                                pMultiGeo = pTopoOp.Union(pOuterHEFeature.ShapeCopy)
                                                                lFromNodeId = CLng(oHydId)
                                                                lHydroID = CLng(oHydIdOut)
                                                                iNodeCnt = 1
                                                                bIsEdit = False
                                                            Else
                                                                ' Remaining case: the neighbour's reversed edge
                                                                ' comes first, the neighbour becomes FEATUREID1, and
                                                                ' FLOWDIR is set to 1 on this edge and 2 on the
                                                                ' neighbour's unless the check below turns it off.
                                                                pOuterCurve = pOuterHEFeature.ShapeCopy
                                                                Call pOuterCurve.ReverseOrientation()
                                                                pTopoOp = pOuterCurve
                                                                pMultiGeo = pTopoOp.Union(pCatCurve.ShapeCopy)
                                                                lFromNodeId = CLng(oHydIdOut)
                                                                lHydroID = CLng(oHydId)
                                                                iFrmVerCnt = 1
                                                                iToVerCnt = 2
                                                                iNodeCnt = 0
                                                                bIsEdit = True
                                                                ' With the neighbour's edge AgainstFlow and this
                                                                ' edge WithFlow no rewrite is needed, so bIsEdit is
                                                                ' cleared.
                                                                If iInCatSngDirection = esriFlowDirection.esriFDAgainstFlow And iCatMultiDirection = esriFlowDirection.esriFDWithFlow Then
                                                                    bIsEdit = False
                                                                End If
                                                            End If

                                                            pHEQFilter = New QueryFilter
                                                            ' This clause identifies the new link by its from
                                                            ' and to catchments. The link cursor is buffered, so
                                                            ' it is used again only in the final pass, after the
                                                            ' flush and HydroID assignment.
                                                            pHEQFilter.WhereClause = pPreferentialLinkFID1.Name & " = " & lFromNodeId & " AND " & pPreferentialLinkFID2.Name & " = " & lHydroID

                                                            pPreferentialLinkFBuffer = pPreferentialLinkFClass.CreateFeatureBuffer()
                                                            ' The union result is stored as the link shape.
                                                            ' pMultiGeo is released after this edge, once the
                                                            ' buffer has taken it.
                                                            pPreferentialLinkFBuffer.Shape = pMultiGeo
                                                            ' ISFLIPPED is 1 in the two override cases and 0 in
                                                            ' the two default cases.
                                                            pPreferentialLinkFBuffer.Value(pPreferentialLinkIsFlipped.index) = iNodeCnt
                                                            pPreferentialLinkFBuffer.Value(pPreferentialLinkFID1.index) = lFromNodeId
                                                            pPreferentialLinkFBuffer.Value(pPreferentialLinkFID2.index) = lHydroID
                                                            pPreferentialLinkFCursor.InsertFeature(pPreferentialLinkFBuffer)

                                                            'store the pairs to update the node ids of the links later
                                                            pCatPairNodeList.Add(pCatPairNodeCnt, pHEQFilter.WhereClause)
                                                            ' A link whose neighbour edge is not preferred is
                                                            ' listed for the final warning. The entry made when
                                                            ' the counter is 0 starts the text; later ones are
                                                            ' appended on new lines.
                                                            If Not CBool(htUniqueConnectedHE.Item(oHEId)) Then
                                                                If pCatPairNodeCnt = 0 Then
                                                                    pNotification = "FeatureID1 = " & lFromNodeId & " FeatureID2 = " & lHydroID
                                                                Else
                                                                    pNotification = pNotification & vbCrLf & "FeatureID1 = " & lFromNodeId & " FeatureID2 = " & lHydroID
                                                                End If
                                                            End If
                                                            ' FLOWDIR is written on both edges and stored at
                                                            ' once. pCatCurve keeps the new value in memory, so
                                                            ' later neighbours of this same edge read the
                                                            ' rewritten FLOWDIR.
                                                            If bIsEdit = True Then
                                                                pCatCurve.Value(pFlowDirField.index) = iFrmVerCnt
                                                                pCatCurve.Store()
                                                                pOuterHEFeature.Value(pFlowDirField.index) = iToVerCnt
                                                                pOuterHEFeature.Store()
                                                            End If
                                                            ' The counter numbers the recorded where clauses and
                                                            ' is also reported as the count of generated links.
                                                            pCatPairNodeCnt = pCatPairNodeCnt + 1

                                                            ' The pair is recorded for this catchment and joins
                                                            ' sCatPairList after the catchment is done.
                                                            If Not (pCatPairList.ContainsKey(sCurrLinkPairKey)) Then pCatPairList.Add(sCurrLinkPairKey, sCurrLinkPairKey)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' No edge of another catchment starts here, so the
                                            ' edge is linked to an open end, with -1 standing for
                                            ' the missing catchment and a new node placed at the
                                            ' link's far end.
                                            If Not bIsCheckComplete Then
                                                'no connected catchment, link to an open end
                                                iCatMultiDirection = pCatCurve.Value(pFlowDirField.index)
                                                bIsEdit = False
                                                ' A WithFlow edge keeps its orientation and runs
                                                ' from the open end (-1) into this catchment, with
                                                ' ISFLIPPED 1. Any other value reverses it, so this
                                                ' catchment drains to the open end with ISFLIPPED 0.
                                                If iCatMultiDirection = esriFlowDirection.esriFDWithFlow Then
                                                    lFromNodeId = -1
                                                    lHydroID = CLng(oHydId)
                                                    iNodeCnt = 1
                                                Else
                                                    pMyXCurve.ReverseOrientation()
                                                    lFromNodeId = CLng(oHydId)
                                                    lHydroID = -1
                                                    iNodeCnt = 0
                                                    ' Only when FLOWDIR was neither WithFlow nor
                                                    ' AgainstFlow is it set to 2 on the edge.
                                                    If iCatMultiDirection <> esriFlowDirection.esriFDAgainstFlow Then
                                                        bIsEdit = True
                                                        iFrmVerCnt = 2
                                                    End If
                                                End If

                                                pHEQFilter = New QueryFilter
                                                ' An existing link with the same from and to pair is
                                                ' removed first. An error here is swallowed, so a
                                                ' failed delete does not stop the run.
                                                pHEQFilter.WhereClause = pPreferentialLinkFID1.Name & " = " & lFromNodeId & " AND " & pPreferentialLinkFID2.Name & " = " & lHydroID
                                                Try
                                                    pRTable.DeleteSearchedRows(pHEQFilter)
                                                Catch ex As Exception

                                                End Try

                                                ' The shape is the edge itself, reversed or not,
                                                ' with no union, because there is no second edge.
                                                pPreferentialLinkFBuffer = pPreferentialLinkFClass.CreateFeatureBuffer()
                                                pPreferentialLinkFBuffer.Shape = pMyXCurve
                                                pPreferentialLinkFBuffer.Value(pPreferentialLinkIsFlipped.index) = iNodeCnt
                                                pPreferentialLinkFBuffer.Value(pPreferentialLinkFID1.index) = lFromNodeId
                                                pPreferentialLinkFBuffer.Value(pPreferentialLinkFID2.index) = lHydroID
                                                pPreferentialLinkFCursor.InsertFeature(pPreferentialLinkFBuffer)
                                                ' Open-end links are recorded in the same list, so
                                                ' the final pass fills their ends as well.
                                                pCatPairNodeList.Add(pCatPairNodeCnt, pHEQFilter.WhereClause)
                                                pCatPairNodeCnt = pCatPairNodeCnt + 1

                                                ' The open-end node goes at the ToPoint of the
                                                ' stored link shape. It is skipped when any node
                                                ' already lies within dBuffer of it, which stops
                                                ' neighbouring open ends at one point from stacking
                                                ' nodes.
                                                pCatGeo = CType(pMyXCurve.ToPoint, ITopologicalOperator).Buffer(dBuffer)
                                                pNodeCursor = GDBHelper.SpatialQuery(pPreferrentialNodeFClass, pCatGeo, esriSpatialRelEnum.esriSpatialRelIntersects, lNodeCount, exMessage)
                                                ' Open-end nodes carry -1 in SINKID and DRAINID; the
                                                ' ID pass finds them by DRAINID -1 at the link's end
                                                ' point.
                                                If lNodeCount = 0 Then
                                                    pPreferrentialNodeFBuffer = pPreferrentialNodeFClass.CreateFeatureBuffer()
                                                    pPreferrentialNodeFBuffer.Shape = pMyXCurve.ToPoint
                                                    pPreferrentialNodeFBuffer.Value(pPreferrentialNodeFromNodeID.index) = -1
                                                    pPreferrentialNodeFBuffer.Value(pPreferrentialNodeDrainID.index) = -1
                                                    pPreferrentialNodeFBuffer.Value(pPreferrentialNodeIsconnected.index) = 1
                                                    Call pPreferrentialNodeFCursor.InsertFeature(pPreferrentialNodeFBuffer)
                                                End If
                                                ' bIsCheckComplete is reset for each edge, so this
                                                ' open-end step runs at most once per edge.
                                                bIsCheckComplete = True
                                                If Not (pNodeCursor Is Nothing) Then
                                                    Marshal.ReleaseComObject(pNodeCursor)
                                                    pNodeCursor = Nothing
                                                End If
                                                If bIsEdit Then
                                                    pCatCurve.Value(pFlowDirField.index) = iFrmVerCnt
                                                    pCatCurve.Store()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' Per-edge COM objects are released after each edge; they are
                            ' reassigned from fresh ShapeCopy or GetFeature calls in the next
                            ' iteration.
                            If Not (pMyXCurve Is Nothing) Then
                                Marshal.ReleaseComObject(pMyXCurve)
                                pMyXCurve = Nothing
                            End If
                            If Not (pCatCurve Is Nothing) Then
                                Marshal.ReleaseComObject(pCatCurve)
                                pCatCurve = Nothing
                            End If
                            If Not (pOuterCurve Is Nothing) Then
                                Marshal.ReleaseComObject(pOuterCurve)
                                pOuterCurve = Nothing
                            End If
                            If Not (pOuterHEFeature Is Nothing) Then
                                Marshal.ReleaseComObject(pOuterHEFeature)
                                pOuterHEFeature = Nothing
                            End If
                            If Not (pMultiGeo Is Nothing) Then
                                Marshal.ReleaseComObject(pMultiGeo)
                                pMultiGeo = Nothing
                            End If
                            If Not (pTopoOp Is Nothing) Then
                                Marshal.ReleaseComObject(pTopoOp)
                                pTopoOp = Nothing
                            End If
                            If Not (pOuterClosedPoly Is Nothing) Then
                                Marshal.ReleaseComObject(pOuterClosedPoly)
                                pOuterClosedPoly = Nothing
                            End If
                        Next
                    End If

                    ' The catchment is marked done before its feature is released, since the OID
                    ' is read from it.
                    If Not pProcessedCatList.ContainsKey(pCatFeature.OID) Then
                        pProcessedCatList.Add(pCatFeature.OID, pCatFeature.OID)
                    End If
                    If Not pCatFeature Is Nothing Then
                        Marshal.ReleaseComObject(pCatFeature)
                        pCatFeature = Nothing
                    End If

                    ' This catchment's pairs now join the global set, so later catchments skip
                    ' neighbours already linked to it.
                    For Each sCurrLinkPairKey In pCatPairList.Keys
                        If Not sCatPairList.ContainsKey(sCurrLinkPairKey) Then
                            sCatPairList.Add(sCurrLinkPairKey, sCurrLinkPairKey)
                        End If
                    Next
                    If Not pCatPairList Is Nothing Then
                        pCatPairList.Clear()
                    End If
                    pCatPairList = Nothing

                    ' Both cursors are flushed every 5000 catchments; only the link cursor is
                    ' buffered.
                    iCounter = iCounter + 1
                    ' Every 5000 catchments both insert cursors are flushed; the node flush is
                    ' needed only for the buffered link rows to be written alongside them.
                    If iCounter = 5000 Then
                        pPreferrentialNodeFCursor.Flush()
                        pPreferentialLinkFCursor.Flush()
                        iCounter = 0
                    End If
                    ' One progress step per handled catchment, the first half of the range set
                    ' above.
                    If Not pProgressor Is Nothing Then pProgressor.Step()
                End If
            Next

            ' The link cursor's buffer must be flushed before the edit session closes and before
            ' AssignHydroID reads the tables.
            If Not pPreferentialLinkFCursor Is Nothing Then pPreferentialLinkFCursor.Flush()
            ' Both flushes happen before the session ends, since rows still in the buffered link
            ' cursor would otherwise not be saved.
            If Not pPreferrentialNodeFCursor Is Nothing Then pPreferrentialNodeFCursor.Flush()

            ' Closing with False ends the first edit session before the geoprocessing tool opens
            ' the same tables.
            pGeoProcessor2.CleanupEditSession(False)

            If Not pPreferrentialNodeFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferrentialNodeFCursor)
                pPreferrentialNodeFCursor = Nothing
            End If
            If Not pPreferentialLinkFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferentialLinkFCursor)
                pPreferentialLinkFCursor = Nothing
            End If
            ' The insert cursors are released before the tool runs, so no open cursor holds the
            ' feature classes.
            If Not pProgressor Is Nothing Then pProgressor.Hide()

            'assign the hydro ids of the new nodes and links
            With New GeoProcessor
                ' The tool gets the full path of each layer and OVERWRITE_NO, so only nodes and
                ' links that have no HydroID yet are numbered.
                pParams = New VarArray
                pParams.Add(apPrefNodeLayer.TargetLocation & "\" & apPrefNodeLayer.Name)
                pParams.Add("OVERWRITE_NO")
                ' The same cancel tracker is handed to the tool, and its result is not checked;
                ' the ID pass runs whatever the tool returns.
                .Execute("AssignHydroID_archydro", pParams, trackcancel)
                pParams = New VarArray
                pParams.Add(apPrefLinkLayer.TargetLocation & "\" & apPrefLinkLayer.Name)
                pParams.Add("OVERWRITE_NO")
                .Execute("AssignHydroID_archydro", pParams, trackcancel)
            End With

            'update the from and to node ids of the links
            Call pGeoProcessor2.SetupEditSession(pHydroEdgeFClass)
            iCounter = 0
            ' Each recorded where clause is run again against the links. A pair recorded twice
            ' finds the same links twice, and they are simply written again.
            For Each lPairKey In pCatPairNodeList.Keys
                pHEQFilter = New QueryFilter
                pHEQFilter.WhereClause = pCatPairNodeList.Item(lPairKey)
                pPreferentialLinkFCursor = pPreferentialLinkFClass.Search(pHEQFilter, False)
                ' A non-recycling search is used because pLinkFeature is stored while the cursor
                ' moves on.
                pLinkFeature = pPreferentialLinkFCursor.NextFeature
                While Not pLinkFeature Is Nothing
                    pLinkCurve = pLinkFeature.ShapeCopy
                    If Not pLinkCurve Is Nothing Then
                        ' FEATUREID1 and FEATUREID2 are read back as HydroIDs and turned into
                        ' catchment OIDs through pCatIDList.
                        lFromNodeId = pLinkFeature.Value(pPreferentialLinkFID1.index)
                        lHydroID = pLinkFeature.Value(pPreferentialLinkFID2.index)
                        Try
                            ' When the lookup or GetFeature throws, the catch releases and clears
                            ' whatever pCatFeature held, so no FNID search is made for that link.
                            ' This is the path a FEATUREID1 of -1 can take, since -1 has no entry
                            ' in pCatIDList.
                            pCatFeature = pCatFClass.GetFeature(CInt(pCatIDList.Item(lFromNodeId)))
                        Catch ex As Exception
                            If Not pCatFeature Is Nothing Then
                                Marshal.ReleaseComObject(pCatFeature)
                                pCatFeature = Nothing
                            End If
                        End Try
                        ' FNID comes from a node inside the from catchment whose DRAINID equals
                        ' FEATUREID1, which is normally that catchment's sink node. The first
                        ' match wins and the link is stored at once.
                        If Not pCatFeature Is Nothing Then
                            pPreferrentialNodeFCursor = GDBHelper.SpatialQuery(pPreferrentialNodeFClass, pCatFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lFeatureCount, exMessage)
                            If Not pPreferrentialNodeFCursor Is Nothing AndAlso lFeatureCount > 0 Then
                                pNodeFeature = pPreferrentialNodeFCursor.NextFeature
                                While Not pNodeFeature Is Nothing
                                    If pNodeFeature.Value(pPreferrentialNodeDrainID.index) = lFromNodeId Then
                                        oNodeHydroId = pNodeFeature.Value(pPreferrentialNodeHydroID.index)
                                        pLinkFeature.Value(pPreferentialLinkFNID.index) = oNodeHydroId
                                        pLinkFeature.Store()
                                        Exit While
                                    End If
                                    pNodeFeature = pPreferrentialNodeFCursor.NextFeature
                                End While
                            End If
                            If Not pPreferrentialNodeFCursor Is Nothing Then
                                Marshal.ReleaseComObject(pPreferrentialNodeFCursor)
                                pPreferrentialNodeFCursor = Nothing
                            End If
                        End If

                        ' For a FEATUREID2 of -1 there is no catchment, so pCatFeature is cleared
                        ' to force the end-point search below.
                        If lHydroID <> -1 Then
                            Try
                                pCatFeature = pCatFClass.GetFeature(CInt(pCatIDList.Item(lHydroID)))
                            Catch ex As Exception
                                If Not pCatFeature Is Nothing Then
                                    Marshal.ReleaseComObject(pCatFeature)
                                    pCatFeature = Nothing
                                End If
                            End Try
                        Else
                            ' Without this, pCatFeature would still hold the from catchment, and
                            ' the TNID search would look in the wrong polygon.
                            If Not pCatFeature Is Nothing Then
                                Marshal.ReleaseComObject(pCatFeature)
                                pCatFeature = Nothing
                            End If
                        End If

                        ' With a catchment, TNID comes from a node inside it; otherwise from nodes
                        ' at the link's ToPoint, which for open-end links is where the -1 node was
                        ' placed. A failed lookup for a real HydroID also falls back to the
                        ' ToPoint.
                        If Not pCatFeature Is Nothing Then
                            pPreferrentialNodeFCursor = GDBHelper.SpatialQuery(pPreferrentialNodeFClass, pCatFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lFeatureCount, exMessage)
                        Else
                            pPreferrentialNodeFCursor = GDBHelper.SpatialQuery(pPreferrentialNodeFClass, pLinkCurve.ToPoint, esriSpatialRelEnum.esriSpatialRelIntersects, lFeatureCount, exMessage)
                        End If
                        If Not pPreferrentialNodeFCursor Is Nothing AndAlso lFeatureCount > 0 Then
                            pNodeFeature = pPreferrentialNodeFCursor.NextFeature
                            While Not pNodeFeature Is Nothing
                                ' The DRAINID test picks the node belonging to the to catchment,
                                ' or the -1 open-end node, out of all nodes the spatial query
                                ' returns.
                                If pNodeFeature.Value(pPreferrentialNodeDrainID.index) = lHydroID Then
                                    oNodeHydroId = pNodeFeature.Value(pPreferrentialNodeHydroID.index)
                                    pLinkFeature.Value(pPreferentialLinkTNID.index) = oNodeHydroId
                                    pLinkFeature.Store()
                                    Exit While
                                End If
                                pNodeFeature = pPreferrentialNodeFCursor.NextFeature
                            End While
                        End If
                        If Not pPreferrentialNodeFCursor Is Nothing Then
                            Marshal.ReleaseComObject(pPreferrentialNodeFCursor)
                            pPreferrentialNodeFCursor = Nothing
                        End If

                        iCounter = iCounter + 1
                        ' After every 5000 updated links the edit session is closed and reopened,
                        ' so pending edits are saved in batches.
                        If iCounter = 5000 Then
                            pGeoProcessor2.CleanupEditSession(False)
                            Call pGeoProcessor2.SetupEditSession(pHydroEdgeFClass)
                            iCounter = 0
                        End If
                    End If
                    pLinkFeature = pPreferentialLinkFCursor.NextFeature
                End While
                If Not pPreferentialLinkFCursor Is Nothing Then
                    Marshal.ReleaseComObject(pPreferentialLinkFCursor)
                    pPreferentialLinkFCursor = Nothing
                End If
                If Not pProgressor Is Nothing Then pProgressor.Step()
            Next

            ' The last batch of FNID and TNID edits is saved here; any cursors left open are
            ' released next.
            pGeoProcessor2.CleanupEditSession(False)

            If Not pPreferrentialNodeFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferrentialNodeFCursor)
                pPreferrentialNodeFCursor = Nothing
            End If
            If Not pPreferentialLinkFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferentialLinkFCursor)
                pPreferentialLinkFCursor = Nothing
            End If

            ' The warning lists every link whose neighbour edge was not preferred, as FeatureID1
            ' and FeatureID2 pairs.
            If pNotification <> "" AndAlso Not messages Is Nothing Then
                messages.AddWarning("Following preferential links are created with one of the HydroEdges having IsPreferred = 0")
                messages.AddWarning(pNotification)
            End If
            If Not messages Is Nothing Then messages.AddMessage(CStr(pCatPairNodeCnt) & " overland preferential links generated.")

            ' Success is reported through the return value. exMessage may still hold text from a
            ' helper call made during the run.
            UpdateOverlandPreferentialNodeLink = "Update overland preferential node link schema completed successfully!"

        Catch ex As Exception
            ' Any exception ends the whole run: the edit session is closed with True, and the full
            ' exception text is returned and put in exMessage.
            If Not pGeoProcessor2 Is Nothing Then pGeoProcessor2.CleanupEditSession(True)
            exMessage = ex.ToString
            UpdateOverlandPreferentialNodeLink = ex.ToString
        Finally
            ' DoEvents and the forced collection run on every exit, including cancellation and
            ' errors, to release unreferenced COM wrappers before the remaining cursors are
            ' released explicitly.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not pQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
            If Not pCatFCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatFCursor)
                pCatFCursor = Nothing
            End If
            If Not pHydroEdgeFCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydroEdgeFCursor)
                pHydroEdgeFCursor = Nothing
            End If
            If Not pPreferrentialNodeFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferrentialNodeFCursor)
                pPreferrentialNodeFCursor = Nothing
            End If
            If Not pPreferentialLinkFCursor Is Nothing Then
                Marshal.ReleaseComObject(pPreferentialLinkFCursor)
                pPreferentialLinkFCursor = Nothing
            End If
            If Not pSinkFCursor Is Nothing Then
                Marshal.ReleaseComObject(pSinkFCursor)
                pSinkFCursor = Nothing
            End If
            If Not pDupNodeCursor Is Nothing Then
                Marshal.ReleaseComObject(pDupNodeCursor)
                pDupNodeCursor = Nothing
            End If
            If Not pNodeCursor Is Nothing Then
                Marshal.ReleaseComObject(pNodeCursor)
                pNodeCursor = Nothing
            End If
        End Try
    End Function
#End Region

End Class
