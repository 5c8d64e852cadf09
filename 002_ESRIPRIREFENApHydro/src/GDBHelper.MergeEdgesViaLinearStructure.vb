' Finds selected linear-structure hydro edges that start where another edge starts, traces the
' geometric network downstream from each, and adds preferential links between the catchments of
' the start edge and of the preferred linear structures reached. The single shared function runs
' in three stages: it builds the candidate edge set from the edge layer's selection, or from the
' catchments that are selected, or from the whole class. It then traces, setting FLOWDIR values
' and inserting preferred nodes and links through insert cursors inside an edit session. Finally,
' after HydroIDs are assigned to the node and link classes, it reopens the new links and fills
' FNID and TNID from the nodes inside each end's catchment. Group mode swaps the flag and
' direction fields, maps catchment IDs to group IDs and never creates nodes.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Data
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.NetworkAnalysis

Partial Public Class GDBHelper

    ''' <summary>
    ''' Returns True on success and False on cancel, on a missing geometric network or on any
    ''' exception, with exMessage holding the reason. hydroEdgeFC and prefLinkFC are ByRef and are
    ''' set to the layers' feature classes, so the caller gets them back. sinkPointApLayer is read
    ''' only when bForGroup is False, and catchmentforGroupApLayer only when it is True. messages
    ''' and TrackCancel may be Nothing.
    ''' </summary>
    Public Shared Function MergeEdgesConnectedviaLinearStructure(ByVal bForGroup As Boolean, _
        ByVal bReselectHydroEdge As Boolean, _
        ByRef hydroEdgeFC As IFeatureClass, _
        ByRef prefLinkFC As IFeatureClass, _
        ByRef hydroEdgeApLayer As ApLayer, _
        ByRef hydroJunctionApLayer As ApLayer, _
        ByRef prefNodeApLayer As ApLayer, _
        ByRef prefLinkApLayer As ApLayer, _
        ByVal catchmentapLayer As ApLayer, _
        ByRef sinkPointApLayer As ApLayer, _
        ByRef catchmentforGroupApLayer As ApLayer, _
        ByVal tempDBPath As String, _
        ByVal messages As IGPMessages, _
        ByRef exMessage As String, _
        Optional ByRef TrackCancel As ITrackCancel = Nothing) As Boolean

        ' Its edit sessions are opened twice and closed twice on success; the cancel, no-network
        ' and Catch paths close them with True instead of False.
        Dim geoproc As IGPUtilities2
        Dim bVal As Boolean
        Dim sinkPointFC As IFeatureClass

        Dim sinkidField As ApField

        ' Every cursor is declared outside the Try so that the Finally block can release whichever
        ' one an exception left open.
        Dim crsrEnum As IFeatureCursor
        Dim fromCrsrEnum As IFeatureCursor
        Dim pAreaCrsr As IFeatureCursor
        Dim pSCrsrEnum As IFeatureCursor
        Dim sinkFtrCrsr As IFeatureCursor
        Dim prefLinkCrsr As IFeatureCursor
        Dim pCrsr As IFeatureCursor
        Dim crsr As IFeatureCursor
        Dim crsrCatchmentforGroup As IFeatureCursor
        Dim pUpCrsrEnum As IFeatureCursor
        Try
            geoproc = New GPUtilitiesClass
            ' One radius, in the edge class's coordinate units, is used for every point search:
            ' edges near a start point, sink points near an edge end, and the upstream check on
            ' traced linear structures. A point buffered by it becomes a small polygon, so each
            ' search finds features within about 0.005 units, not only those touching exactly.
            Dim dBufferDistance As Double = 0.005

            ' Sink points are only used to create preferred nodes, which group mode never does, so
            ' in group mode sinkPointFC and sinkidField stay unset.
            If bForGroup = False Then
                sinkPointFC = CType(sinkPointApLayer.pLayer, IFeatureLayer).FeatureClass
                sinkPointApLayer.Fields.UpdateFieldsIndex(sinkPointFC)
                sinkidField = sinkPointApLayer.Fields.GetApFieldByTagName("HYDROID")
            End If

            Dim iEdgeLayer As IFeatureLayer = hydroEdgeApLayer.pLayer
            hydroEdgeFC = iEdgeLayer.FeatureClass
            ' UpdateFieldsIndex must run before any ApField.index read below, because each index
            ' is resolved against this feature class.
            hydroEdgeApLayer.Fields.UpdateFieldsIndex(hydroEdgeFC)
            Dim drainidField As ApField
            drainidField = hydroEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim ftypeField As ApField
            ftypeField = hydroEdgeApLayer.Fields.GetApFieldByTagName("FTYPE")

            Dim isPreferredField As ApField
            Dim flowdirField As ApField
            ' The mode decides which edge fields act as the "preferred" flag and the flow
            ' direction written later: ISPREFERRED and FLOWDIR normally, GROUPLINK and GROUPFDR in
            ' group mode.
            If bForGroup = False Then
                isPreferredField = hydroEdgeApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
                flowdirField = hydroEdgeApLayer.Fields.GetApFieldByTagName("FLOWDIR")
            Else
                isPreferredField = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPLINK")
                flowdirField = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPFDR")
                drainidField = hydroEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            End If

            Dim iCatchLayer As IFeatureLayer = catchmentapLayer.pLayer
            Dim catchmentFC As IFeatureClass = iCatchLayer.FeatureClass
            catchmentapLayer.Fields.UpdateFieldsIndex(catchmentFC)

            Dim hydroidField As ApField
            ' Catchments are found by HYDROID equal to an edge's DRAINID; the OIDs found are
            ' cached for the FNID and TNID pass at the end.
            hydroidField = catchmentapLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim iNodeLayer As IFeatureLayer = prefNodeApLayer.pLayer
            Dim prefNodeFC As IFeatureClass = iNodeLayer.FeatureClass
            prefNodeApLayer.Fields.UpdateFieldsIndex(prefNodeFC)

            Dim sinkField As ApField
            ' Preferred nodes hold the sink point's HYDROID in SINKID and the catchment ID in
            ' DRAINID. Their own HYDROID is read at the end and copied into link FNID and TNID.
            sinkField = prefNodeApLayer.Fields.GetApFieldByTagName("SINKID")
            Dim nodeDrainidField As ApField
            nodeDrainidField = prefNodeApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim nodeHydroIDField As ApField
            nodeHydroIDField = prefNodeApLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim iLinkLayer As IFeatureLayer = prefLinkApLayer.pLayer
            prefLinkFC = iLinkLayer.FeatureClass
            prefLinkApLayer.Fields.UpdateFieldsIndex(prefLinkFC)
            Dim fnidField As ApField
            ' FNID and TNID are left empty at insert and filled in the last stage. FEATUREID1 and
            ' FEATUREID2 carry the two drain IDs and also serve as the key for finding existing
            ' links.
            fnidField = prefLinkApLayer.Fields.GetApFieldByTagName("FNID")
            Dim tnidField As ApField
            tnidField = prefLinkApLayer.Fields.GetApFieldByTagName("TNID")
            Dim isFlippedField As ApField
            isFlippedField = prefLinkApLayer.Fields.GetApFieldByTagName("ISFLIPPED")

            Dim featureid1Field As ApField
            featureid1Field = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID1")
            Dim featureid2Field As ApField
            featureid2Field = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID2")

            Dim catchmentid1Field As ApField
            Dim catchmentid2Field As ApField
            ' CATCHMENTID1 and CATCHMENTID2 are written only in group mode and hold the raw
            ' catchment HydroIDs, before group mapping.
            If bForGroup Then
                catchmentid1Field = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID1")
                catchmentid2Field = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID2")
            End If

            Dim catchmentforGroupFC As IFeatureClass
            Dim catchmentforGroupHydroidField As ApField
            Dim catchmentforGroupGroupIDField As ApField
            ' This class maps a catchment HYDROID to its GROUPID. In group mode the drain IDs
            ' stored on links and nodes become group IDs whenever a row matches.
            If bForGroup Then
                catchmentforGroupFC = CType(catchmentforGroupApLayer.pLayer, IFeatureLayer).FeatureClass
                catchmentforGroupApLayer.Fields.UpdateFieldsIndex(catchmentforGroupFC)

                catchmentforGroupHydroidField = catchmentforGroupApLayer.Fields.GetApFieldByTagName("HYDROID")
                catchmentforGroupGroupIDField = catchmentforGroupApLayer.Fields.GetApFieldByTagName("GROUPID")
            End If

            ' By default the candidate set is whatever is already selected on the hydro edge
            ' layer.
            Dim iSelection = CType(iEdgeLayer, IFeatureSelection)
            Dim selEdgeSet As ISelectionSet = iSelection.SelectionSet
            If bReselectHydroEdge Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding linear structure to preferential link...")
                End If

                Dim iCatchSel As IFeatureSelection
                iCatchSel = iCatchLayer
                ' With no catchment selected, the candidate set becomes every edge in the class.
                ' The linear-structure filter further down then narrows it.
                If iCatchSel.SelectionSet.Count = 0 Then
                    selEdgeSet = hydroEdgeFC.Select(Nothing, _
                                esriSelectionType.esriSelectionTypeIDSet, _
                                esriSelectionOption.esriSelectionOptionNormal, Nothing)
                Else
                    ' When catchments are selected, the edge selection is rebuilt from scratch as
                    ' the union of edges intersecting any selected catchment. For example, two
                    ' selected catchments that each touch 5 edges, 1 of them shared, give 9 edges.
                    Dim iSFilter As ISpatialFilter
                    Dim pCatchFeat As IFeature

                    iSFilter = New SpatialFilter
                    iSFilter.GeometryField = hydroEdgeFC.ShapeFieldName
                    iSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    ' Clearing first makes the additions below the only members; otherwise the
                    ' edges selected before would stay in.
                    iSelection.Clear()
                    With iCatchSel.SelectionSet
                        .Search(Nothing, False, crsr)
                    End With
                    pCatchFeat = crsr.NextFeature
                    Do While Not pCatchFeat Is Nothing
                        iSFilter.Geometry = pCatchFeat.ShapeCopy
                        iSelection.SelectFeatures(iSFilter, esriSelectionResultEnum.esriSelectionResultAdd, False)
                        pCatchFeat = crsr.NextFeature
                    Loop
                    selEdgeSet = iSelection.SelectionSet
                    If Not crsr Is Nothing Then
                        Marshal.ReleaseComObject(crsr)
                        crsr = Nothing
                    End If
                End If
            End If

            Dim pQFilter As IQueryFilter
            pQFilter = New QueryFilter
            ' The comparison uses the exact value 'Linear Structure'. The checks on traced edges
            ' further down compare trimmed upper case instead.
            pQFilter.WhereClause = ftypeField.Name & " = 'Linear Structure'"
            If bForGroup = False Then
                ' Outside group mode only edges already flagged preferred qualify. Group mode
                ' takes every linear structure, because GROUPLINK is not part of the filter.
                pQFilter.WhereClause = pQFilter.WhereClause & " AND " & isPreferredField.Name & " = 1"
            End If
            ' Three cases. With an empty set and no reselection, the filter runs over the whole
            ' edge class. With an empty set after reselection, nothing is processed. With a
            ' non-empty set, the filter runs inside it, so of 9 chosen edges perhaps 3 remain.
            If selEdgeSet.Count = 0 Then
                If bReselectHydroEdge = False Then
                    selEdgeSet = hydroEdgeFC.Select(pQFilter, _
                                  esriSelectionType.esriSelectionTypeIDSet, _
                                  esriSelectionOption.esriSelectionOptionNormal, Nothing)
                End If
            Else
                selEdgeSet = selEdgeSet.Select(pQFilter, _
                                esriSelectionType.esriSelectionTypeIDSet, _
                                esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            Dim iConnect As Long
            ' iConnect counts linear structures before the start-point test, so it can be larger
            ' than the number of edges that are actually traced.
            iConnect = selEdgeSet.Count
            If Not messages Is Nothing Then messages.AddMessage("Processing " & iConnect & " " & hydroEdgeApLayer.Name & " feature(s)...")

            Dim pStepProg As IStepProgressor = Nothing

            Try
                If Not TrackCancel Is Nothing Then pStepProg = TrackCancel
            Catch ex As Exception
            End Try
            ' TrackCancel is cast to IStepProgressor inside a Try, so a tracker without that
            ' interface just leaves the progress bar off. With 10 candidates the range is 0 to 20,
            ' and the trace loop steps once per start edge it processes.
            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = iConnect * 2
                pStepProg.StepValue = 1
                pStepProg.Message = "Adding linear structure to preferential link..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            If Not messages Is Nothing Then messages.AddMessage("Adding linear structure to preferential link...")

            selEdgeSet.Search(Nothing, False, crsrEnum)
            Dim pFeat As IFeature
            pFeat = crsrEnum.NextFeature

            ' Collects the element keys from every downstream trace. A later start edge whose OID
            ' is already among them is skipped, so edges already covered by an earlier trace are
            ' not traced again.
            Dim eidHashTable As Hashtable
            eidHashTable = New Hashtable
            ' Maps a running count of new links to the FEATUREID where-clause used for each one;
            ' the last stage replays these clauses to find the inserted links again.
            Dim processedPreFeatOIDHash As Hashtable
            processedPreFeatOIDHash = New Hashtable

            ' The node cursor is unbuffered, so the DRAINID counts below see the nodes inserted
            ' earlier in this run. The link cursor is buffered; its rows are written on Flush.
            sinkFtrCrsr = prefNodeFC.Insert(False)
            prefLinkCrsr = prefLinkFC.Insert(True)

            ' The ITable views exist for RowCount, which counts matching rows without opening a
            ' cursor.
            Dim prefNodeTable As ITable
            Dim prefLinkTable As ITable
            prefNodeTable = prefNodeFC
            prefLinkTable = prefLinkFC


            ' Features are copied into a hashtable keyed by OID so that the selection cursor can
            ' be released before any spatial queries run against the same class.
            Dim edgeOIDHash As Hashtable
            edgeOIDHash = New Hashtable
            Do While Not pFeat Is Nothing
                edgeOIDHash.Add(CType(pFeat.OID, Long), pFeat)
                pFeat = crsrEnum.NextFeature
            Loop

            If Not crsrEnum Is Nothing Then
                Marshal.ReleaseComObject(crsrEnum)
                crsrEnum = Nothing
            End If

            ' Receives the subset of candidates whose start point coincides with the start of
            ' another edge; only these are traced. catchmentOIDHash caches drain ID to catchment
            ' OID.
            Dim fromEdgeHash As Hashtable
            fromEdgeHash = New Hashtable
            Dim catchmentOIDHash As Hashtable
            catchmentOIDHash = New Hashtable
            Dim iCount As Long
            For Each oid As Long In edgeOIDHash.Keys
                pFeat = CType(edgeOIDHash.Item(oid), IFeature)

                Dim pCurve As ICurve
                Dim fromCurve As IPoint
                pCurve = CType(pFeat.ShapeCopy, ICurve)
                fromCurve = (pCurve.FromPoint)
                Dim bufferGeom As IGeometry

                'find potential downstream/upstream problems
                bufferGeom = CType(fromCurve, ITopologicalOperator).Buffer(dBufferDistance)

                ' SpatialQuery returns a cursor over the edges meeting the relation and reports
                ' how many through iCount. A count of 0 skips the edge without reading the cursor.
                fromCrsrEnum = SpatialQuery(hydroEdgeFC, bufferGeom, esriSpatialRelEnum.esriSpatialRelIntersects, iCount, exMessage)

                If Not fromCrsrEnum Is Nothing Then
                    If iCount > 0 Then
                        Dim pToPoint As IPoint
                        Dim dToDistance As Double
                        Dim dFromDistance As Double
                        Dim bRightSide As Boolean

                        'find downstream situation
                        Dim pFromFeat As IFeature
                        pFromFeat = fromCrsrEnum.NextFeature
                        Do While Not pFromFeat Is Nothing

                            ' The buffer also catches the candidate itself, so its own OID is
                            ' excluded.
                            If pFromFeat.OID <> pFeat.OID Then
                                Dim pFromCurve As ICurve
                                pFromCurve = CType(pFromFeat.ShapeCopy, ICurve)

                                pToPoint = New ESRI.ArcGIS.Geometry.Point
                                ' With asRatio True, dToDistance receives the position of the
                                ' closest point along pFromCurve as a fraction of its length, and
                                ' dFromDistance the distance off the curve. A fraction of exactly
                                ' 0 means the nearest point is pFromCurve's own start. So for a
                                ' curve 100 units long, a point near its start gives 0 and a point
                                ' near its middle gives 0.5.
                                pFromCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, fromCurve, True, pToPoint, dToDistance, dFromDistance, bRightSide)
                                If dToDistance = 0 Then
                                    If fromEdgeHash.ContainsKey(CType(pFeat.OID, Long)) = False Then
                                        fromEdgeHash.Add(CType(pFeat.OID, Long), pFeat)
                                        ' One matching neighbour is enough to qualify the
                                        ' candidate, so the scan stops at the first.
                                        Exit Do
                                    End If
                                End If
                            End If
                            pFromFeat = fromCrsrEnum.NextFeature
                        Loop
                        If Not fromCrsrEnum Is Nothing Then
                            fromCrsrEnum.Flush()
                            Marshal.ReleaseComObject(fromCrsrEnum)
                            fromCrsrEnum = Nothing
                        End If

                    End If
                End If
            Next

            ' Both classes are edited inside sessions opened through the GP utilities; FLOWDIR
            ' stores on edges and link inserts run inside them.
            geoproc.SetupEditSession(prefLinkFC)
            geoproc.SetupEditSession(hydroEdgeFC)
            Dim newLinkCount As Long
            newLinkCount = 0

            Dim pNetwork As IGeometricNetwork
            ' These are declared once for the whole loop. fNodeDrainID and tNodeDrainID are reset
            ' to -1 per start edge, and -1 marks "no drain ID read".
            Dim fNodeDrainID As Long
            Dim tNodeDrainID As Long
            Dim selectedGroupID As Long
            Dim selTraceEID As Long
            Dim iRowCount As Integer
            Dim iLinkCount As Long
            Dim commitCount As Long
            Dim pRelatOp As IRelationalOperator

            For Each oid As Long In fromEdgeHash.Keys
                pFeat = CType(fromEdgeHash.Item(oid), IFeature)
                ' Cancellation is checked once per start edge; cancelling closes the session with
                ' True and returns False, with no further flush of the insert cursors.
                If Not TrackCancel Is Nothing Then
                    If TrackCancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        geoproc.CleanupEditSession(True)
                        Return False
                    End If
                End If
                ' The network is taken from the first start edge that is a network feature and
                ' reused for all later traces.
                If pNetwork Is Nothing Then
                    If TypeOf (pFeat) Is INetworkFeature Then
                        pNetwork = CType(pFeat, INetworkFeature).GeometricNetwork
                    End If
                End If

                ' If even the first start edge is not part of a geometric network, nothing can be
                ' traced, so the function warns and fails.
                If pNetwork Is Nothing Then
                    exMessage = "No geometric network found for tracing..."
                    If Not messages Is Nothing Then messages.AddWarning(exMessage)
                    geoproc.CleanupEditSession(True)
                    Return False
                End If

                Dim traceFlowElements As Hashtable
                Dim traceFlowJunctions As Hashtable

                ' Start edges that lie on an earlier trace are skipped, together with their nodes,
                ' links and progress step.
                If eidHashTable.ContainsKey(CType(pFeat.OID, Long)) = False Then
                    Dim junctionEIDHash As Hashtable
                    Dim seEIDHash As Hashtable
                    Dim tjEIDHash As Hashtable
                    Dim sinkEIDHash As Hashtable

                    junctionEIDHash = New Hashtable
                    seEIDHash = New Hashtable
                    tjEIDHash = New Hashtable
                    sinkEIDHash = New Hashtable
                    Dim branchEnds As Hashtable
                    branchEnds = New Hashtable
                    ' junctionsToStopAt is passed to the paths trace, so the downstream search
                    ' ends at these junction EIDs.
                    Dim junctionsToStopAt As Hashtable
                    junctionsToStopAt = New Hashtable

                    Dim pBottomPolyLine As ICurve
                    ' pBottomPolyLine is a copy of the start edge's shape. It becomes the first
                    ' part of every new link's geometry and supplies the trace start point.
                    pBottomPolyLine = CType(pFeat.ShapeCopy, ICurve)
                    fNodeDrainID = -1
                    tNodeDrainID = -1

                    'trace to the bottom
                    NetworkHelper.NetworkTrace(pNetwork, _
                        pBottomPolyLine.FromPoint, esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, _
                        junctionEIDHash, _
                        seEIDHash, _
                        exMessage)

                    For Each lEid As Long In seEIDHash.Keys
                        If eidHashTable.ContainsKey(lEid) = False Then
                            eidHashTable.Add(lEid, Str(lEid))
                        End If
                    Next

                    ' More than one element means the trace went past the start edge. The copy is
                    ' then reversed, so an edge drawn A to B becomes B to A: its FromPoint is B,
                    ' used for the sink search, and its ToPoint is A, used for both path traces.
                    If seEIDHash.Count > 1 Then
                        pBottomPolyLine.ReverseOrientation()
                        ' A null DRAINID leaves fNodeDrainID at -1. The node count below then
                        ' checks for DRAINID = -1, and no catchment is cached.
                        If IsDBNull(pFeat.Value(drainidField.index)) = False Then
                            fNodeDrainID = CType(pFeat.Value(drainidField.index), Long)
                            ' selectedGroupID keeps the raw catchment HydroID for CATCHMENTID1.
                            ' fNodeDrainID is replaced by the GROUPID of the matching group
                            ' catchment, or keeps the raw value when none matches.
                            If bForGroup Then
                                selectedGroupID = fNodeDrainID
                                Dim pGroupQfilter As IQueryFilter
                                pGroupQfilter = New QueryFilter
                                pGroupQfilter.WhereClause = catchmentforGroupHydroidField.Name & "=" & CStr(fNodeDrainID)
                                crsrCatchmentforGroup = catchmentforGroupFC.Search(pGroupQfilter, False)
                                Dim catchmentforGroupFeature As IFeature
                                catchmentforGroupFeature = crsrCatchmentforGroup.NextFeature()
                                If catchmentforGroupFeature IsNot Nothing Then
                                    fNodeDrainID = CType(catchmentforGroupFeature.Value(catchmentforGroupGroupIDField.index), Long)
                                End If
                                If Not catchmentforGroupFeature Is Nothing Then
                                    Marshal.ReleaseComObject(catchmentforGroupFeature)
                                    catchmentforGroupFeature = Nothing
                                End If
                                If Not crsrCatchmentforGroup Is Nothing Then
                                    Marshal.ReleaseComObject(crsrCatchmentforGroup)
                                    crsrCatchmentforGroup = Nothing
                                End If
                                If Not pGroupQfilter Is Nothing Then
                                    Marshal.ReleaseComObject(pGroupQfilter)
                                    pGroupQfilter = Nothing
                                End If
                            End If


                            ' The cache key is fNodeDrainID after any group mapping. Only the
                            ' first catchment returned is kept, and an ID with no catchment is not
                            ' cached, so the last stage cannot resolve that end.
                            If catchmentOIDHash.ContainsKey(fNodeDrainID) = False Then
                                pQFilter = New QueryFilter
                                pQFilter.WhereClause = hydroidField.Name & " = " & CType(fNodeDrainID, String)
                                Dim pAreaFeat As IFeature
                                pAreaCrsr = catchmentFC.Search(pQFilter, False)
                                pAreaFeat = pAreaCrsr.NextFeature
                                If Not pAreaFeat Is Nothing Then
                                    catchmentOIDHash.Add(fNodeDrainID, pAreaFeat.OID)
                                End If
                                If Not pQFilter Is Nothing Then
                                    Marshal.ReleaseComObject(pQFilter)
                                    pQFilter = Nothing
                                End If
                                If Not pAreaCrsr Is Nothing Then
                                    Marshal.ReleaseComObject(pAreaCrsr)
                                    pAreaCrsr = Nothing
                                End If
                                If Not pAreaFeat Is Nothing Then
                                    Marshal.ReleaseComObject(pAreaFeat)
                                    pAreaFeat = Nothing
                                End If

                            End If
                        End If
                        pQFilter = New QueryFilter
                        ' The count tells whether a preferred node already represents this drain
                        ' ID. The nodes come from the unbuffered cursor, so those inserted earlier
                        ' in this run are counted too.
                        pQFilter.WhereClause = nodeDrainidField.Name & " = " & CType(fNodeDrainID, String)
                        ' A failing count is swallowed, and iRowCount keeps its previous value.
                        Try
                            iRowCount = prefNodeTable.RowCount(pQFilter)
                        Catch ex As Exception
                        End Try

                        If Not pQFilter Is Nothing Then
                            Marshal.ReleaseComObject(pQFilter)
                            pQFilter = Nothing
                        End If

                        ' Only outside group mode, and only when no node exists yet, a node is
                        ' copied from the first sink point within the buffer of the reversed
                        ' edge's FromPoint. No sink point there means no node.
                        If iRowCount = 0 And bForGroup = False Then 'Add the from node to the sink point and preferred node
                            Dim pSGeom As IGeometry
                            pSGeom = CType(pBottomPolyLine.FromPoint, ITopologicalOperator).Buffer(dBufferDistance)
                            Dim pSpatFilter As ISpatialFilter
                            pSpatFilter = New SpatialFilter
                            pSpatFilter.Geometry = pSGeom
                            pSpatFilter.GeometryField = sinkPointFC.ShapeFieldName
                            pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            pSCrsrEnum = sinkPointFC.Search(pSpatFilter, False)
                            Dim pSinkFeat As IFeature
                            pSinkFeat = pSCrsrEnum.NextFeature
                            If Not pSinkFeat Is Nothing Then
                                Dim pNodeBuff As IFeatureBuffer
                                pNodeBuff = prefNodeFC.CreateFeatureBuffer
                                pNodeBuff.Shape = pSinkFeat.ShapeCopy
                                ' SINKID takes the sink point's HYDROID and DRAINID the start
                                ' edge's drain ID, so the count above finds this node for later
                                ' start edges with the same ID.
                                pNodeBuff.Value(sinkField.index) = pSinkFeat.Value(sinkidField.index)
                                pNodeBuff.Value(nodeDrainidField.index) = fNodeDrainID
                                sinkFtrCrsr.InsertFeature(pNodeBuff)
                            End If
                            If Not pSinkFeat Is Nothing Then
                                Marshal.ReleaseComObject(pSinkFeat)
                                pSinkFeat = Nothing
                            End If
                            If Not pSCrsrEnum Is Nothing Then
                                Marshal.ReleaseComObject(pSCrsrEnum)
                                pSCrsrEnum = Nothing
                            End If
                            If Not pSpatFilter Is Nothing Then
                                Marshal.ReleaseComObject(pSpatFilter)
                                pSpatFilter = Nothing
                            End If

                        End If

                        ' This scan looks among the traced elements for other linear structures
                        ' that begin where a further edge also begins. Their from junctions become
                        ' stop points, so the paths trace below ends at each such branch.
                        For Each toOid As Long In seEIDHash.Keys
                            If toOid <> pFeat.OID Then
                                Dim pTFeat As IFeature
                                Try
                                    ' A key with no matching edge feature throws, and that key is
                                    ' treated as not found.
                                    pTFeat = hydroEdgeFC.GetFeature(toOid)
                                Catch ex As Exception
                                    pTFeat = Nothing
                                End Try
                                If Not pTFeat Is Nothing Then
                                    Dim vFType As Object
                                    vFType = pTFeat.Value(ftypeField.index)
                                    If IsDBNull(vFType) = False Then
                                        ' Values are trimmed and upper-cased, so " linear
                                        ' structure " and "Linear Structure" both match.
                                        If Trim(UCase(vFType)) = "LINEAR STRUCTURE" Then 'Found upstream
                                            Dim pTUpCurve As ICurve
                                            Dim pNewGeom As IGeometry
                                            pTUpCurve = CType(pTFeat.ShapeCopy, ICurve)

                                            pNewGeom = CType(pTUpCurve.FromPoint, ITopologicalOperator).Buffer(dBufferDistance)

                                            pUpCrsrEnum = SpatialQuery(hydroEdgeFC, pNewGeom, esriSpatialRelEnum.esriSpatialRelIntersects, iCount, exMessage)

                                            ' The linear structure's own start point lies in its
                                            ' buffer, so at least two hits are needed for a
                                            ' neighbour to exist.
                                            If iCount > 1 Then
                                                Dim pTEdgeFeat As IFeature
                                                pTEdgeFeat = pUpCrsrEnum.NextFeature
                                                Do While Not pTEdgeFeat Is Nothing
                                                    If pTEdgeFeat.OID <> pTFeat.OID Then
                                                        Dim pTCurve As ICurve
                                                        pTCurve = CType(pTEdgeFeat.ShapeCopy, ICurve)
                                                        Dim pNewPoint As IPoint
                                                        pNewPoint = New ESRI.ArcGIS.Geometry.PointClass

                                                        Dim pDist As Double
                                                        Dim pDistFrom As Double
                                                        Dim bArg As Boolean

                                                        ' As in the start-point test, pDist receives the
                                                        ' fraction along pTCurve. A value of 0 means the
                                                        ' linear structure's from point sits at pTCurve's
                                                        ' start, the same shared-start pattern that
                                                        ' qualified the start edge.
                                                        pTCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pTUpCurve.FromPoint, True, pNewPoint, pDist, pDistFrom, bArg)
                                                        If pDist = 0 Then
                                                            Dim fromJunctionEID As Long = NetworkHelper.GetEndJunctionEID(NetworkHelper.GetFeatureEID(pTFeat, esriElementType.esriETEdge), pNetwork, False)
                                                            ' HashtableAddValue is called with False, and the
                                                            ' junction EID serves as both key and value.
                                                            ApConfigBasic.HashtableAddValue(junctionsToStopAt, fromJunctionEID, fromJunctionEID, False)
                                                        End If
                                                    End If
                                                    pTEdgeFeat = pUpCrsrEnum.NextFeature
                                                Loop
                                            End If
                                            If Not pUpCrsrEnum Is Nothing Then
                                                Marshal.ReleaseComObject(pUpCrsrEnum)
                                                pUpCrsrEnum = Nothing
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    End If
                    ' The start edge's own end junction, from the same GetEndJunctionEID call with
                    ' False, is also a stop, so the paths trace does not run back through it.
                    Dim fromJunctionEID2 As Long = NetworkHelper.GetEndJunctionEID(NetworkHelper.GetFeatureEID(pFeat, esriElementType.esriETEdge), pNetwork, False)
                    ApConfigBasic.HashtableAddValue(junctionsToStopAt, fromJunctionEID2, fromJunctionEID2, False)

                    ' Paths are traced from pBottomPolyLine.ToPoint. After the reversal that is
                    ' the start edge's original from point; when the first trace returned one
                    ' element or none, it is still the original to point. tjEIDHash receives one
                    ' key per target.
                    NetworkHelper.NetworkTracePathsDownstream(pNetwork, _
                        pBottomPolyLine.ToPoint, esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, _
                        tjEIDHash, sinkEIDHash, _
                        exMessage, junctionsToStopAt)

                    ' Each target gets its own path search and possibly its own link; the tables
                    ' are rebuilt per target so that no path mixes elements from two targets.
                    For Each pEntry As Object In tjEIDHash.Keys
                        Dim traceFound As Boolean = False
                        If traceFlowElements IsNot Nothing Then
                            traceFlowElements.Clear()
                            traceFlowElements = Nothing
                        End If
                        traceFlowElements = New Hashtable
                        If traceFlowJunctions IsNot Nothing Then
                            traceFlowJunctions.Clear()
                            traceFlowJunctions = Nothing
                        End If
                        traceFlowJunctions = New Hashtable
                        ' NetworkTraceFindPaths fills traceFlowJunctions with the path to the
                        ' target pEntry; its values are read below by position as edge OIDs.
                        NetworkHelper.NetworkTraceFindPaths(pNetwork, pBottomPolyLine.ToPoint, _
                                esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, _
                                traceFlowElements, _
                                traceFlowJunctions, CType(pEntry, Long), exMessage)

                        Dim SinkOID As Long
                        SinkOID = 0

                        Dim pLineCollection As IPointCollection
                        ' The link geometry starts as the reversed start edge, and each path edge
                        ' is appended in path order, so the link runs from the start edge on down
                        ' the path.
                        pLineCollection = New PolylineClass
                        pLineCollection.AddPointCollection(pBottomPolyLine)

                        For eIndex As Integer = 0 To traceFlowJunctions.Count - 1
                            Dim lEdgeOID As Long = CType(ApConfigBasic.HashtableGetValue(traceFlowJunctions, eIndex, Nothing, True), Long)
                            Dim tFeat As IFeature
                            ' oid is the start edge's OID, so the start edge is left out of the
                            ' path here; it is already in the polyline.
                            If lEdgeOID <> oid Then
                                Try
                                    tFeat = hydroEdgeFC.GetFeature(lEdgeOID)
                                Catch ex As Exception
                                    tFeat = Nothing
                                End Try
                                If Not tFeat Is Nothing Then
                                    Dim pTopCurve As ICurve
                                    pTopCurve = CType(tFeat.ShapeCopy, ICurve)
                                    Dim vPreferred As Object
                                    Dim vFType As Object
                                    vPreferred = tFeat.Value(isPreferredField.index)
                                    ' Group mode counts every path edge as preferred, so any
                                    ' linear structure on the path sets traceFound.
                                    If bForGroup Then
                                        vPreferred = 1
                                    End If

                                    vFType = tFeat.Value(ftypeField.index)
                                    If IsDBNull(vPreferred) = False And IsDBNull(vFType) = False Then
                                        ' A matching edge sets FLOWDIR 1 on itself and FLOWDIR 2
                                        ' on the start edge, storing both at once. Its DRAINID
                                        ' becomes tNodeDrainID, so with several matches on one
                                        ' path the last one decides the link's second ID.
                                        If vPreferred = 1 And Trim(UCase(vFType)) = "LINEAR STRUCTURE" Then
                                            'if it is and LS then make preferred
                                            traceFound = True
                                            tFeat.Value(flowdirField.index) = 1 'from-to direction is the LS direction
                                            tFeat.Store()
                                            pFeat.Value(flowdirField.index) = 2 'to-from direction is through the connected pr
                                            pFeat.Store()
                                            If IsDBNull(tFeat.Value(drainidField.index)) = False Then
                                                tNodeDrainID = CType(tFeat.Value(drainidField.index), Long)
                                                'Add the new preferred node if it doesn't exist
                                                If bForGroup Then
                                                    ' selTraceEID keeps the raw HydroID for
                                                    ' CATCHMENTID2, and tNodeDrainID is mapped to
                                                    ' GROUPID the same way as the start edge.
                                                    selTraceEID = tNodeDrainID
                                                    Dim pGroupQfilter As IQueryFilter
                                                    pGroupQfilter = New QueryFilter
                                                    pGroupQfilter.WhereClause = catchmentforGroupHydroidField.Name & "=" & CStr(tNodeDrainID)
                                                    crsrCatchmentforGroup = catchmentforGroupFC.Search(pGroupQfilter, False)
                                                    Dim catchmentforGroupFeature As IFeature
                                                    catchmentforGroupFeature = crsrCatchmentforGroup.NextFeature()
                                                    If catchmentforGroupFeature IsNot Nothing Then
                                                        tNodeDrainID = CType(catchmentforGroupFeature.Value(catchmentforGroupGroupIDField.index), Long)
                                                    End If
                                                    If Not catchmentforGroupFeature Is Nothing Then
                                                        Marshal.ReleaseComObject(catchmentforGroupFeature)
                                                        catchmentforGroupFeature = Nothing
                                                    End If
                                                    If Not crsrCatchmentforGroup Is Nothing Then
                                                        Marshal.ReleaseComObject(crsrCatchmentforGroup)
                                                        crsrCatchmentforGroup = Nothing
                                                    End If
                                                    If Not pGroupQfilter Is Nothing Then
                                                        Marshal.ReleaseComObject(pGroupQfilter)
                                                        pGroupQfilter = Nothing
                                                    End If
                                                End If
                                                ' The cache is filled the same way as for the start
                                                ' edge, so the last stage can resolve this end of
                                                ' the link.
                                                If catchmentOIDHash.ContainsKey(tNodeDrainID) = False Then
                                                    pQFilter = New QueryFilter
                                                    pQFilter.WhereClause = hydroidField.Name & " = " & CType(tNodeDrainID, String)
                                                    Dim pAreaFeat As IFeature
                                                    pAreaCrsr = catchmentFC.Search(pQFilter, False)
                                                    pAreaFeat = pAreaCrsr.NextFeature
                                                    If Not pAreaFeat Is Nothing Then
                                                        catchmentOIDHash.Add(tNodeDrainID, pAreaFeat.OID)
                                                    End If
                                                    If Not pQFilter Is Nothing Then
                                                        Marshal.ReleaseComObject(pQFilter)
                                                        pQFilter = Nothing
                                                    End If
                                                    If Not pAreaCrsr Is Nothing Then
                                                        Marshal.ReleaseComObject(pAreaCrsr)
                                                        pAreaCrsr = Nothing
                                                    End If
                                                    If Not pAreaFeat Is Nothing Then
                                                        Marshal.ReleaseComObject(pAreaFeat)
                                                        pAreaFeat = Nothing
                                                    End If


                                                End If
                                                pQFilter = New QueryFilter
                                                pQFilter.WhereClause = nodeDrainidField.Name & " = " & CType(tNodeDrainID, String)
                                                Try
                                                    iRowCount = prefNodeTable.RowCount(pQFilter)
                                                Catch ex As Exception
                                                End Try

                                                ' The new node is taken from the sink point nearest
                                                ' this edge's ToPoint, with no reversal, and only
                                                ' when no node with this drain ID exists yet.
                                                If iRowCount = 0 And bForGroup = False Then 'Add the from node to the sink point and preferred node
                                                    Dim pSGeom As IGeometry
                                                    pSGeom = CType(pTopCurve.ToPoint, ITopologicalOperator).Buffer(dBufferDistance)
                                                    Dim pSpatFilter As ISpatialFilter
                                                    pSpatFilter = New SpatialFilter
                                                    pSpatFilter.Geometry = pSGeom
                                                    pSpatFilter.GeometryField = sinkPointFC.ShapeFieldName
                                                    pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                                    pSCrsrEnum = sinkPointFC.Search(pSpatFilter, False)
                                                    Dim pSinkFeat As IFeature
                                                    pSinkFeat = pSCrsrEnum.NextFeature
                                                    If Not pSinkFeat Is Nothing Then
                                                        Dim pNodeBuff As IFeatureBuffer
                                                        pNodeBuff = prefNodeFC.CreateFeatureBuffer
                                                        pNodeBuff.Shape = pSinkFeat.ShapeCopy
                                                        pNodeBuff.Value(sinkField.index) = pSinkFeat.Value(sinkidField.index)
                                                        pNodeBuff.Value(nodeDrainidField.index) = tNodeDrainID
                                                        sinkFtrCrsr.InsertFeature(pNodeBuff)
                                                    End If
                                                    If Not pSinkFeat Is Nothing Then
                                                        Marshal.ReleaseComObject(pSinkFeat)
                                                        pSinkFeat = Nothing
                                                    End If
                                                    If Not pSCrsrEnum Is Nothing Then
                                                        Marshal.ReleaseComObject(pSCrsrEnum)
                                                        pSCrsrEnum = Nothing
                                                    End If
                                                    If Not pSpatFilter Is Nothing Then
                                                        Marshal.ReleaseComObject(pSpatFilter)
                                                        pSpatFilter = Nothing
                                                    End If

                                                End If
                                            End If
                                        End If
                                    Else 'The traced edge is not a preferred link, make it so
                                        ' This branch runs only when ISPREFERRED or FTYPE is null.
                                        ' Edges with non-null values that are not preferred linear
                                        ' structures keep their FLOWDIR.
                                        tFeat.Value(flowdirField.index) = 1 'from-to direction is the LS direction
                                        tFeat.Store()
                                    End If
                                    ' Every fetched path edge is appended, whether or not it
                                    ' matched, so the link follows the whole path.
                                    pLineCollection.AddPointCollection(pTopCurve)
                                    SinkOID += 1
                                End If
                            End If
                        Next

                        If traceFound Then 'add the connected preferred link if it doesn't exist
                            Dim lineCurve As ICurve
                            lineCurve = CType(pLineCollection, ICurve)
                            Dim bMatched As Boolean
                            bMatched = False
                            pQFilter = New QueryFilter
                            Dim sCrit As String
                            ' Both orders are matched. With fNodeDrainID 12 and tNodeDrainID 40
                            ' the clause is (FEATUREID1 = 12 AND FEATUREID2 = 40) OR (FEATUREID1 =
                            ' 40 AND FEATUREID2 = 12).
                            sCrit = "(" & featureid1Field.Name & " = " & fNodeDrainID & " AND " & featureid2Field.Name & " = " & tNodeDrainID & ")"
                            sCrit = sCrit & " OR (" & featureid1Field.Name & " = " & tNodeDrainID & " AND " & featureid2Field.Name & " = " & fNodeDrainID & ")"
                            pQFilter.WhereClause = sCrit


                            ' A path that ends in the same catchment it started from produces no
                            ' link and does not count toward the flush counter.
                            If fNodeDrainID <> tNodeDrainID Then
                                Try
                                    iLinkCount = prefLinkTable.RowCount(pQFilter)
                                Catch ex As Exception
                                End Try

                                ' Existing links between the same pair are compared by geometry.
                                ' Lengths are rounded to 6 decimals first, so 153.2345671 and
                                ' 153.2345674 both become 153.234567 and go on to the exact Equals
                                ' test. Only an equal shape counts as a duplicate, so two
                                ' different routes between one pair both get links.
                                If iLinkCount > 0 Then
                                    Dim pPLinkFeat As IFeature
                                    pCrsr = prefLinkFC.Search(pQFilter, False)
                                    pPLinkFeat = pCrsr.NextFeature
                                    Do While Not pPLinkFeat Is Nothing
                                        Dim pCurve As ICurve
                                        pCurve = CType(pPLinkFeat.ShapeCopy, ICurve)

                                        If Math.Round(pCurve.Length, 6) = Math.Round(lineCurve.Length, 6) Then
                                            ' Equals is called on a clone of the new geometry, so
                                            ' the shape that may be inserted below is not the one
                                            ' tested.
                                            pRelatOp = CType(CType(lineCurve, IClone).Clone, IRelationalOperator)
                                            If pRelatOp.Equals(pCurve) Then
                                                bMatched = True
                                                Exit Do
                                            End If
                                        End If
                                        pPLinkFeat = pCrsr.NextFeature
                                    Loop
                                    If Not pRelatOp Is Nothing Then
                                        Marshal.ReleaseComObject(pRelatOp)
                                        pRelatOp = Nothing
                                    End If
                                    If Not pCrsr Is Nothing Then
                                        Marshal.ReleaseComObject(pCrsr)
                                        pCrsr = Nothing
                                    End If
                                End If

                                ' ISFLIPPED starts at 0. FEATUREID1 and FEATUREID2 are the start
                                ' and end drain IDs, as group IDs in group mode when mapped, and
                                ' FNID and TNID stay empty until the last stage.
                                If bMatched = False Then 'Add a preferred to preferred link if none exists
                                    Dim plinkBuff As IFeatureBuffer
                                    plinkBuff = prefLinkFC.CreateFeatureBuffer
                                    plinkBuff.Shape = lineCurve
                                    plinkBuff.Value(isFlippedField.index) = 0
                                    plinkBuff.Value(featureid1Field.index) = fNodeDrainID
                                    plinkBuff.Value(featureid2Field.index) = tNodeDrainID
                                    ' In group mode CATCHMENTID1 receives the raw start HydroID,
                                    ' or -1 when fNodeDrainID is still -1, and CATCHMENTID2
                                    ' receives selTraceEID, the raw HydroID of the last matched
                                    ' linear structure.
                                    If bForGroup Then
                                        If fNodeDrainID = -1 Then
                                            selectedGroupID = -1
                                        End If
                                        plinkBuff.Value(catchmentid1Field.index) = selectedGroupID
                                        If tNodeDrainID = -1 Then
                                            selectedGroupID = -1
                                        End If
                                        plinkBuff.Value(catchmentid2Field.index) = selTraceEID
                                    End If

                                    prefLinkCrsr.InsertFeature(plinkBuff)
                                    ' The where-clause, not the OID, is recorded, because the
                                    ' buffered insert does not return an OID. The last stage uses
                                    ' the clause to find the link again once HydroIDs have been
                                    ' assigned.
                                    processedPreFeatOIDHash.Add(newLinkCount, pQFilter.WhereClause)
                                    newLinkCount += 1
                                End If
                                commitCount += 1
                                ' Both cursors are flushed every 5000 checked pairs and once after
                                ' the loop; only the link cursor is buffered.
                                If commitCount = 5000 Then
                                    prefLinkCrsr.Flush()
                                    sinkFtrCrsr.Flush()
                                    commitCount = 0
                                End If
                            End If
                        End If
                        If Not traceFlowElements Is Nothing Then
                            traceFlowElements.Clear()
                            traceFlowElements = Nothing
                        End If
                        If Not traceFlowJunctions Is Nothing Then
                            traceFlowJunctions.Clear()
                            traceFlowJunctions = Nothing

                        End If
                    Next
                    If Not tjEIDHash Is Nothing Then
                        tjEIDHash.Clear()
                        tjEIDHash = Nothing
                    End If
                    If Not sinkEIDHash Is Nothing Then
                        sinkEIDHash.Clear()
                        sinkEIDHash = Nothing
                    End If
                    If Not seEIDHash Is Nothing Then
                        seEIDHash.Clear()
                        seEIDHash = Nothing
                    End If
                    If Not junctionEIDHash Is Nothing Then
                        junctionEIDHash.Clear()
                        junctionEIDHash = Nothing
                    End If
                    ' The bar advances once per start edge that is actually traced.
                    If Not pStepProg Is Nothing Then pStepProg.Step()
                End If
            Next
            If Not pStepProg Is Nothing Then pStepProg.Hide()

            ' The final flush writes the links still in the buffer; it must happen before the
            ' session closes and before the HydroID tool reads the classes.
            If Not prefLinkCrsr Is Nothing Then
                prefLinkCrsr.Flush()
            End If
            If Not sinkFtrCrsr Is Nothing Then
                sinkFtrCrsr.Flush()
            End If
            geoproc.CleanupEditSession(False)
            ' The AssignHydroID geoprocessing tool runs on the node class and then the link class,
            ' given by full data path with OVERWRITE_NO. The last stage reads node HYDROID values,
            ' so it depends on this running first.
            Dim pGeoProc As IGeoProcessor2
            pGeoProc = New GeoProcessorClass
            Dim pVarArr As IVariantArray
            pVarArr = New VarArrayClass
            pVarArr.Add(prefNodeApLayer.FullDataPathFC)
            pVarArr.Add("OVERWRITE_NO")
            pGeoProc.Execute("AssignHydroID_archydro", pVarArr, TrackCancel)
            pVarArr = New VarArrayClass
            pVarArr.Add(prefLinkApLayer.FullDataPathFC)
            pVarArr.Add("OVERWRITE_NO")
            pGeoProc.Execute("AssignHydroID_archydro", pVarArr, TrackCancel)

            ' A new edit session is opened on the links alone; only FNID and TNID change from here
            ' on.
            geoproc.SetupEditSession(prefLinkFC)
            commitCount = 0
            ' Each recorded clause selects every link between that drain-ID pair, including links
            ' that existed before this run, and all of them are updated.
            For Each lNewPreID As Long In processedPreFeatOIDHash.Keys 'Select the newly created preferred edges to update the sink id's
                pQFilter = New QueryFilter
                pQFilter.WhereClause = CType(processedPreFeatOIDHash.Item(lNewPreID), String)
                If Not prefLinkCrsr Is Nothing Then
                    Marshal.ReleaseComObject(prefLinkCrsr)
                    prefLinkCrsr = Nothing
                End If
                ' prefLinkCrsr is reused for the update cursor, so the insert cursor, or the
                ' previous pair's update cursor, is released first.
                prefLinkCrsr = prefLinkFC.Update(pQFilter, False)
                Dim pLinkFeat As IFeature
                Dim pPolyLine As ICurve
                Dim pNewSinkFeat As IFeature
                pLinkFeat = prefLinkCrsr.NextFeature
                Do While Not pLinkFeat Is Nothing
                    pPolyLine = CType(pLinkFeat.ShapeCopy, ICurve)
                    pNewSinkFeat = Nothing
                    If Not pPolyLine Is Nothing Then
                        ' The ends are read from FEATUREID1 and FEATUREID2 and looked up in
                        ' catchmentOIDHash. An ID with no cached catchment makes GetFeature throw,
                        ' and the Catch leaves that end untouched.
                        fNodeDrainID = pLinkFeat.Value(featureid1Field.index)
                        tNodeDrainID = pLinkFeat.Value(featureid2Field.index)
                        Try
                            pNewSinkFeat = catchmentFC.GetFeature(CType(catchmentOIDHash.Item(fNodeDrainID), Integer))
                        Catch ex As Exception
                            pNewSinkFeat = Nothing
                        End Try
                        If Not pNewSinkFeat Is Nothing Then
                            ' Preferred nodes inside the catchment polygon are found, and the
                            ' first one's HYDROID goes into FNID. If the catchment holds no node,
                            ' FNID stays empty. sinkFtrCrsr is reused here only as a holder for
                            ' the query cursor.
                            sinkFtrCrsr = SpatialQuery(prefNodeFC, pNewSinkFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, iCount, exMessage)
                            If Not sinkFtrCrsr Is Nothing Then
                                If iCount > 0 Then
                                    Dim vSPID As Object
                                    vSPID = sinkFtrCrsr.NextFeature.Value(nodeHydroIDField.index)
                                    pLinkFeat.Value(fnidField.index) = vSPID
                                    prefLinkCrsr.UpdateFeature(pLinkFeat)
                                End If
                                If Not sinkFtrCrsr Is Nothing Then
                                    Marshal.ReleaseComObject(sinkFtrCrsr)
                                    sinkFtrCrsr = Nothing
                                End If
                            End If
                        End If
                        pNewSinkFeat = Nothing
                        Try
                            ' The to end is resolved the same way as the from end, and TNID is
                            ' written in its own UpdateFeature call, so a link can end up with
                            ' only one of the two set.
                            pNewSinkFeat = catchmentFC.GetFeature(CType(catchmentOIDHash.Item(tNodeDrainID), Integer))
                        Catch ex As Exception
                            pNewSinkFeat = Nothing
                        End Try
                        If Not pNewSinkFeat Is Nothing Then
                            sinkFtrCrsr = SpatialQuery(prefNodeFC, pNewSinkFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, iCount, exMessage)
                            If Not sinkFtrCrsr Is Nothing Then
                                If iCount > 0 Then
                                    Dim vSPID As Object
                                    vSPID = sinkFtrCrsr.NextFeature.Value(nodeHydroIDField.index)
                                    pLinkFeat.Value(tnidField.index) = vSPID
                                    prefLinkCrsr.UpdateFeature(pLinkFeat)
                                End If
                                If Not sinkFtrCrsr Is Nothing Then
                                    Marshal.ReleaseComObject(sinkFtrCrsr)
                                    sinkFtrCrsr = Nothing
                                End If
                            End If
                        End If
                    End If
                    pLinkFeat = prefLinkCrsr.NextFeature
                Loop

            Next
            ' The update cursor is flushed before the session closes so that the FNID and TNID
            ' writes are kept.
            If Not prefLinkCrsr Is Nothing Then
                prefLinkCrsr.Flush()
            End If

            geoproc.CleanupEditSession(False)

            ' After a reselection the edge layer's selection is the function's own working set, so
            ' it is cleared, and SelectionChanged lets the map update.
            If bReselectHydroEdge Then
                iSelection.Clear()
                iSelection.SelectionChanged()

            End If

            If Not messages Is Nothing Then
                messages.AddMessage(CType(newLinkCount, String) & " new preferential link(s) generated.")
            End If

            bVal = True
            Return bVal

        Catch ex As Exception
            bVal = False
            If Not geoproc Is Nothing Then geoproc.CleanupEditSession(True)
            exMessage = ex.ToString
            Return bVal

        Finally

            ' The Finally block pumps pending UI messages and forces a garbage collection with
            ' finalizers, then releases each cursor still held. Cursors released on the normal
            ' path were set to Nothing, so none is released twice.
            Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not crsrEnum Is Nothing Then
                Marshal.ReleaseComObject(crsrEnum)
                crsrEnum = Nothing
            End If
            If Not fromCrsrEnum Is Nothing Then
                Marshal.ReleaseComObject(fromCrsrEnum)
                fromCrsrEnum = Nothing
            End If
            If Not pAreaCrsr Is Nothing Then
                Marshal.ReleaseComObject(pAreaCrsr)
                pAreaCrsr = Nothing
            End If
            If Not pSCrsrEnum Is Nothing Then
                Marshal.ReleaseComObject(pSCrsrEnum)
                pSCrsrEnum = Nothing
            End If
            If Not sinkFtrCrsr Is Nothing Then
                Marshal.ReleaseComObject(sinkFtrCrsr)
                sinkFtrCrsr = Nothing
            End If
            If Not prefLinkCrsr Is Nothing Then
                Marshal.ReleaseComObject(prefLinkCrsr)
                prefLinkCrsr = Nothing
            End If
            If Not pCrsr Is Nothing Then
                Marshal.ReleaseComObject(pCrsr)
                pCrsr = Nothing
            End If
            If Not crsr Is Nothing Then
                Marshal.ReleaseComObject(crsr)
                crsr = Nothing
            End If
            If Not crsrCatchmentforGroup Is Nothing Then
                Marshal.ReleaseComObject(crsrCatchmentforGroup)
                crsrCatchmentforGroup = Nothing
            End If
            If Not pUpCrsrEnum Is Nothing Then
                Marshal.ReleaseComObject(pUpCrsrEnum)
                pUpCrsrEnum = Nothing
            End If
        End Try

    End Function


End Class
