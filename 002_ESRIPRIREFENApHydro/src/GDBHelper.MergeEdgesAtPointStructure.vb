' Builds new links in a hydro network by merging the one or two HydroEdge features that meet at
' each qualifying HydroJunction into one polyline and inserting it into the link feature class,
' either as a preferential link or, when bForGroup is set, as a group link. For each junction it
' finds the touching edges through a small buffer and decides from flag counts whether to merge.
' It picks the upstream and downstream catchments from the lowest boundary-node elevation in each
' catchment under the junction, writes flow direction onto the edges and inserts missing preferred
' nodes. A catchment-HydroID-to-OID map and a list of each new link's WHERE clause carry state
' into a second pass. That pass runs after the AssignHydroID_archydro tool and fills FNID and TNID
' from node HYDROIDs.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class GDBHelper

    '------------------------------------------------------------------------------
    ' Merge Edges Connected  at Point Structure.
    '------------------------------------------------------------------------------
#Region "Merge Edges Connected  at Point Structure."
    ''' <summary>
    ''' bForGroup chooses between two modes. Preferred mode filters junctions by HYDRAULIC_TYPE_DESC
    ''' and ISPREFERRED and uses the edge fields ISPREFERRED/FLOWDIR plus sink points. Group mode
    ''' filters junctions by FTYPE and uses GROUPLINK/GROUPFDR/DRAINID on edges, with no sink
    ''' points. Only the keys of junctionTypeHash are read. hydroEdgeFC and prefLinkFC are filled
    ''' from the layers and passed back ByRef. Returns True after both passes; on cancel or
    ''' exception it returns False with exMessage set.
    ''' </summary>
    Public Shared Function MergeEdgesConnectedatPointStructure(ByVal bForGroup As Boolean, ByVal junctionTypeHash As Hashtable, _
        ByRef hydroEdgeFC As IFeatureClass, ByRef prefLinkFC As IFeatureClass, ByRef hydroEdgeApLayer As ApLayer, ByRef hydroJunctionApLayer As ApLayer, _
        ByRef prefNodeApLayer As ApLayer, ByRef prefLinkApLayer As ApLayer, ByVal catchmentapLayer As ApLayer, _
        ByRef sinkPointApLayer As ApLayer, ByRef catchmentforGroupApLayer As ApLayer, ByVal tempDBPath As String, _
        ByVal messages As IGPMessages, ByRef exMessage As String, _
        ByRef TrackCancel As ITrackCancel) As Boolean


        Dim geoUtil As IGPUtilities2
        Dim hydroJunctionFCur As IFeatureCursor
        Dim hydroEdgeFCur As IFeatureCursor
        Dim prefNodeFCur As IFeatureCursor
        Dim prefLinkFCur As IFeatureCursor
        Dim catchmentFCURFrLoss As IFeatureCursor
        Dim sinkPFCur As IFeatureCursor
        Dim catchmentFCur As IFeatureCursor
        Dim junctionFCur As IFeatureCursor
        Dim pPrefEdgeFCur As IFeatureCursor
        Dim pFeatureCur As IFeatureCursor
        Dim RowCount As Integer
        Dim catchmentHydroID As Long
        Dim hydroLinkFeatID1 As Long
        Dim hydroLinkNum As Long
        Dim coveredEdges As Long
        Dim numCatchmentIntersectedFrLoss As Long
        Dim numEdgeIntersectedNode As Long
        Dim relOperatorPref As IRelationalOperator
        Dim pointStructApLayer As ApLayer
        Dim pointStructFC As IFeatureClass
        Dim pointStructApFieldType As ApField
        Dim pointStructApFieldJunctionID As ApField
        Dim psProgressor As IStepProgressor
        Dim rowCountC As Long
        Dim pGeometryNewEdgeSection As IGeometry
        Dim numEdgeIntersected As Long
        Dim newEdgeGeoTop As ITopologicalOperator
        Dim garea As IArea
        Dim bAddPointStruc As Boolean
        Dim buffer As IGeometry
        Dim pGeotopOperator As ITopologicalOperator
        Dim bufferDist As Double
        Dim addCount As Long
        Dim JHydroID As Integer
        Dim HydroJunctionType As String
        Dim UIDFlowDirection As Long
        Dim DIDFlowDirectionG As Long
        Dim pGeometry As IGeometry
        ' Caches catchment OID to the lowest boundary-node ELEV found in that catchment. It is
        ' shared by all junctions, so a catchment under several junctions is ranked from the cache
        ' after its first lookup.
        Dim hashCatchmentElev As New Hashtable
        Dim pFeatureCurPrefLink As IFeature
        Dim hydroLine1 As ICurve
        Dim bDupLink As Boolean
        ' FTYPE value that marks a boundary node when catchments are ranked by elevation; the
        ' comparison ignores case.
        Dim boundaryNodeStr As String = "Boundary Node"

        Try
            ' Search tolerance in the units of the geometries' coordinate system; every point,
            ' junction and catchment buffer below uses this one distance.
            bufferDist = 0.005
            geoUtil = New GPUtilitiesClass

            ' In group mode a node counts as a boundary node when its FTYPE equals "NO".
            If bForGroup Then
                boundaryNodeStr = "NO"
            End If

            '
            ' Get the field index for each Feature and FeatureLayer needed
            '

            ' HydroJunction - FeatureClass and FeatureLayer
            Dim pHydroJunctionFLayer As IFeatureLayer
            Dim pPrefNodeFC As IFeatureClass
            ' The junction class is used twice: as the source of the junctions to process and,
            ' later, as the pool of boundary nodes searched when ranking catchments.
            pHydroJunctionFLayer = hydroJunctionApLayer.pLayer
            pPrefNodeFC = pHydroJunctionFLayer.FeatureClass
            ' Field indexes are refreshed against this class before the tag lookups whose .index
            ' values are read from features below.
            hydroJunctionApLayer.Fields.UpdateFieldsIndex(pPrefNodeFC)

            Dim junctionApFieldHydroid As ApField
            Dim junctionApFieldIsPreferred As ApField
            Dim junctionApFieldType As ApField
            Dim junctionApFieldHydraulicType As ApField
            Dim junctionApFieldElev As ApField

            junctionApFieldHydroid = hydroJunctionApLayer.Fields.GetApFieldByTagName("HYDROID")
            ' ISPREFERRED is looked up only in preferred mode, and every use of
            ' junctionApFieldIsPreferred sits behind bForGroup = False.
            If bForGroup = False Then
                junctionApFieldIsPreferred = hydroJunctionApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
            End If
            junctionApFieldHydraulicType = hydroJunctionApLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            junctionApFieldType = hydroJunctionApLayer.Fields.GetApFieldByTagName("FTYPE")
            junctionApFieldElev = hydroJunctionApLayer.Fields.GetApFieldByTagName("ELEV")

            ' HydroEdge - FeatureLayer and FeatureClass
            Dim pApFieldGroupLink As ApField
            Dim pApFieldGroupFDR As ApField
            Dim drainIDfield As ApField
            Dim edgeApFieldType As ApField

            Dim pHydroEdgeFLayer As IFeatureLayer
            pHydroEdgeFLayer = hydroEdgeApLayer.pLayer
            hydroEdgeFC = pHydroEdgeFLayer.FeatureClass
            hydroEdgeApLayer.Fields.UpdateFieldsIndex(hydroEdgeFC)

            ' pApFieldGroupLink and pApFieldGroupFDR hold the edge's link flag and flow-direction
            ' field for the active mode: ISPREFERRED and FLOWDIR for preferential links, GROUPLINK
            ' and GROUPFDR for group links. drainIDfield is set only in group mode and feeds
            ' CATCHMENTID1/2 on the new link.
            edgeApFieldType = hydroEdgeApLayer.Fields.GetApFieldByTagName("FTYPE")
            If bForGroup = False Then
                pApFieldGroupLink = hydroEdgeApLayer.Fields.GetApFieldByTagName("ISPREFERRED")
                pApFieldGroupFDR = hydroEdgeApLayer.Fields.GetApFieldByTagName("FLOWDIR")
            Else
                pApFieldGroupLink = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPLINK")
                pApFieldGroupFDR = hydroEdgeApLayer.Fields.GetApFieldByTagName("GROUPFDR")
                drainIDfield = hydroEdgeApLayer.Fields.GetApFieldByTagName("DRAINID")
            End If

            ' Point structure - FeatureClass
            If Not pointStructApLayer Is Nothing Then
                pointStructFC = CType(pointStructApLayer.pLayer, IFeatureLayer).FeatureClass
                pointStructApLayer.Fields.UpdateFieldsIndex(pointStructFC)
                pointStructApFieldType = pointStructApLayer.Fields.GetApFieldByTagName("POINT_TYPE_DESC")
                pointStructApFieldJunctionID = pointStructApLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            End If

            ' Catchment - FeatureClass
            Dim catchmentFC As IFeatureClass
            catchmentFC = CType(catchmentapLayer.pLayer, IFeatureLayer).FeatureClass
            catchmentapLayer.Fields.UpdateFieldsIndex(catchmentFC)

            Dim catchmentApFieldHydroID As ApField
            catchmentApFieldHydroID = catchmentapLayer.Fields.GetApFieldByTagName("HYDROID")

            ' Sink Point - FeatureClass
            Dim pwSinkPointFC As IFeatureClass
            Dim sinkApFieldHydroID As ApField
            ' Sink points are needed only in preferred mode, where one becomes a new preferred
            ' node for a catchment that has none.
            If bForGroup = False Then
                pwSinkPointFC = CType(sinkPointApLayer.pLayer, IFeatureLayer).FeatureClass
                sinkPointApLayer.Fields.UpdateFieldsIndex(pwSinkPointFC)

                sinkApFieldHydroID = sinkPointApLayer.Fields.GetApFieldByTagName("HYDROID")
            End If

            ' Prefer Node - FeatureClass
            Dim pApFieldSinkID As ApField
            Dim pApFieldDrainID As ApField
            Dim pApFieldHYDOID As ApField

            Dim prefNodeFC As IFeatureClass
            prefNodeFC = CType(prefNodeApLayer.pLayer, IFeatureLayer).FeatureClass
            prefNodeApLayer.Fields.UpdateFieldsIndex(prefNodeFC)

            ' New preferred nodes get only SINKID and DRAINID here; their HYDROID is read in the
            ' second pass to fill FNID and TNID on the links.
            pApFieldSinkID = prefNodeApLayer.Fields.GetApFieldByTagName("SINKID")
            pApFieldDrainID = prefNodeApLayer.Fields.GetApFieldByTagName("DRAINID")
            pApFieldHYDOID = prefNodeApLayer.Fields.GetApFieldByTagName("HYDROID")

            ' PreferLink - FeatureLayer, FeatureClass and FeatureCursor
            Dim prefLinkFLayer As IFeatureLayer
            Dim pApFieldFNID As ApField
            Dim pApFieldTNID As ApField
            Dim isFlipped As ApField
            Dim FeatureID1 As ApField
            Dim FeatureID2 As ApField
            Dim catchmentid1 As ApField
            Dim catchmentid2 As ApField

            prefLinkFLayer = prefLinkApLayer.pLayer
            prefLinkFC = prefLinkFLayer.FeatureClass
            prefLinkApLayer.Fields.UpdateFieldsIndex(prefLinkFC)

            ' FEATUREID1 and FEATUREID2 receive the upstream and downstream catchment HydroIDs of
            ' each new link. They also key the duplicate check and the second pass.
            pApFieldFNID = prefLinkApLayer.Fields.GetApFieldByTagName("FNID")
            pApFieldTNID = prefLinkApLayer.Fields.GetApFieldByTagName("TNID")
            isFlipped = prefLinkApLayer.Fields.GetApFieldByTagName("ISFLIPPED")
            FeatureID1 = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID1")
            FeatureID2 = prefLinkApLayer.Fields.GetApFieldByTagName("FEATUREID2")
            If bForGroup Then
                catchmentid1 = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID1")
                catchmentid2 = prefLinkApLayer.Fields.GetApFieldByTagName("CATCHMENTID2")
            End If

            '
            ' Query Hydrojunctions - Junctions with valid hydraulictypes.
            ' 
            Dim junctionTypeStr As String = ""
            ' Builds a SQL IN list from the hash keys, doubling any single quote inside a value.
            ' For example, keys CULV and WEIR give ('CULV','WEIR'), in Hashtable enumeration
            ' order.
            For Each jDesc As Object In junctionTypeHash.Keys
                If junctionTypeStr = "" Then
                    junctionTypeStr = "('" & Replace(CStr(jDesc), "'", "''") & "'"
                Else
                    junctionTypeStr = junctionTypeStr & ",'" & Replace(CStr(jDesc), "'", "''") & "'"
                End If
            Next
            If Not junctionTypeStr = "" Then junctionTypeStr = junctionTypeStr & ")"

            '
            ' IF not group mode, get only preferred junctions.
            '
            Dim pHydroJunctionSelectionSet As ISelectionSet
            Dim pQfilter As IQueryFilter
            pHydroJunctionSelectionSet = CType(pHydroJunctionFLayer, IFeatureSelection).SelectionSet
            pQfilter = New QueryFilterClass

            ' Preferred mode requires both a listed hydraulic type and ISPREFERRED = 1; group mode
            ' matches the FTYPE field against the list only.
            If bForGroup = False Then

                pQfilter.WhereClause = junctionApFieldHydraulicType.Name & " IN " & junctionTypeStr

                pQfilter.WhereClause = pQfilter.WhereClause & " AND " & junctionApFieldIsPreferred.Name & " = 1"
            Else
                pQfilter.WhereClause = junctionApFieldType.Name & " IN " & junctionTypeStr

            End If

            ' With no selection on the junction layer the whole class is queried. Otherwise the
            ' current selection is narrowed by the filter, so a user selection limits which
            ' junctions are processed.
            If pHydroJunctionSelectionSet.Count = 0 Then
                pHydroJunctionSelectionSet = pPrefNodeFC.Select(pQfilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            Else
                pHydroJunctionSelectionSet = pHydroJunctionSelectionSet.Select(pQfilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            Dim TotalRowCount As Long
            TotalRowCount = pHydroJunctionSelectionSet.Count

            ' TotalRowCount also sets the progress range below, at one step per junction.
            If Not messages Is Nothing Then
                messages.AddMessage("Processing " & CStr(TotalRowCount) & " " & hydroJunctionApLayer.Name & " feature(s)...")

            End If

            ' reset progress bar
            Try
                ' TrackCancel is used as the step progressor when the conversion succeeds. The
                ' empty Catch leaves psProgressor Nothing otherwise, and every progress call
                ' checks for Nothing.
                If Not TrackCancel Is Nothing Then
                    psProgressor = TrackCancel
                End If
            Catch ex As Exception
            End Try
            If Not psProgressor Is Nothing Then
                psProgressor.MinRange = 0
                psProgressor.MaxRange = CInt(TotalRowCount)
                psProgressor.StepValue = 1
                If bForGroup = False Then
                    psProgressor.Message = "Adding point structure to preferential link..."
                Else
                    psProgressor.Message = "Adding point structure to group link..."
                End If
                psProgressor.Position = 0
                psProgressor.Show()
            End If


            '
            ' Collect the selected junctions
            '
            pHydroJunctionSelectionSet.Search(Nothing, False, hydroJunctionFCur)

            Dim junctionFeature As IFeature
            ' All qualifying junctions are copied into HashPrefNode keyed by OID, and the search
            ' cursor is released before the inserts and edit sessions begin. The main loop then
            ' iterates this table rather than a cursor.
            junctionFeature = hydroJunctionFCur.NextFeature
            Dim HashPrefNode As Hashtable = New Hashtable
            While Not junctionFeature Is Nothing
                HashPrefNode.Add(CLng(junctionFeature.OID), junctionFeature)
                junctionFeature = hydroJunctionFCur.NextFeature
            End While
            If Not hydroJunctionFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroJunctionFCur)
                hydroJunctionFCur = Nothing
            End If

            Dim preferNodeFeatureSelected As IFeature
            Dim newEdgeFeature As IFeature
            Dim catchmentFeature As IFeature
            Dim sinkLayFeature As IFeature
            Dim catchmentfeatureFrLoss As IFeature
            Dim newEdgeCurve As ICurve
            Dim fromPoint As IPoint
            Dim pSpatialFilter As ISpatialFilter
            Dim tempFeatureBuffer As IFeatureBuffer
            Dim featureBufferT As IFeatureBuffer
            Dim expr As String
            Dim prefNodeTable As ITable
            Dim prefLinkSTable As ITable
            Dim prefLinkUpdateFeature As IFeature
            Dim prefNodeFeature As IFeature
            Dim hydroLine2 As ICurve
            Dim val As Object
            Dim numPrefEdgeConnected As Long
            Dim bCreateNewLink As Boolean
            Dim filterFC As IQueryFilter
            Dim sType As String
            Dim prefNodeHydroID As Object

            ' Use insertcursor for preferLink to speedup and won't create duplicate preferLink
            prefNodeFCur = prefNodeFC.Insert(False)
            ' The insert cursors for nodes and links stay open for the whole first pass.
            ' prefNodeTable and prefLinkSTable are the same classes seen as ITable, so that
            ' RowCount can be used on them.
            prefLinkFCur = prefLinkFC.Insert(False)
            prefNodeTable = prefNodeFC
            prefLinkSTable = prefLinkFC
            ' Every exit after this point closes the edit session: with True on cancel and on
            ' error, and with False after each completed pass.
            geoUtil.SetupEditSession(prefLinkFC)
            geoUtil.SetupEditSession(hydroEdgeFC)

            ' Find flow direction, DID & UID catchment id.
            ' Construct new line by joining the edges connected at the point structure.
            ' Insert prefered link.
            Dim prefLinkHash As New Hashtable
            ' prefLinkHash stores the duplicate-check WHERE clause of each inserted link, keyed 0,
            ' 1, 2 and so on. DIDDirectionhash maps a catchment HYDROID to that catchment's OID,
            ' and the first mapping for an id is kept. The second pass uses this map to fetch the
            ' catchment on each side of a link.
            Dim DIDDirectionhash As New Hashtable
            ' Serves as the next key into prefLinkHash and, at the end, as the number of links
            ' inserted.
            Dim prefLinkHashIndex As Long = 0

            For Each JOBJECTID As Long In HashPrefNode.Keys

                ' Cancellation is checked once per junction. The edit session is closed as on the
                ' error path, and the Finally block still releases any open cursor.
                If Not TrackCancel Is Nothing AndAlso Not TrackCancel.Continue() Then
                    geoUtil.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    Return False
                End If

                preferNodeFeatureSelected = CType(HashPrefNode(JOBJECTID), IFeature)
                numPrefEdgeConnected = 0

                ' A junction with a null HYDROID is skipped entirely, including its progress step,
                ' so the bar can stop short of TotalRowCount.
                If Not IsDBNull(preferNodeFeatureSelected.Value(junctionApFieldHydroid.index)) Then
                    JHydroID = CInt(preferNodeFeatureSelected.Value(junctionApFieldHydroid.index))

                    If bForGroup = False Then
                        HydroJunctionType = Trim(UCase(preferNodeFeatureSelected.Value(junctionApFieldHydraulicType.index)))

                    Else
                        HydroJunctionType = Trim(UCase(preferNodeFeatureSelected.Value(junctionApFieldType.index)))
                    End If
                    bAddPointStruc = False

                    '
                    ' Check if there is an existing preferred edge connected to top node
                    '
                    pGeotopOperator = preferNodeFeatureSelected.ShapeCopy
                    ' The edges touching the junction are those that intersect its buffer.
                    ' numEdgeIntersected receives their count from SpatialQuery and drives the
                    ' case analysis below.
                    buffer = pGeotopOperator.Buffer(bufferDist)
                    hydroEdgeFCur = SpatialQuery(hydroEdgeFC, buffer, esriSpatialRelEnum.esriSpatialRelIntersects, numEdgeIntersected, exMessage)
                    If Not pGeotopOperator Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeotopOperator)
                        pGeotopOperator = Nothing
                    End If

                    ' A junction with no touching edge produces no link and no node.
                    If numEdgeIntersected > 0 Then
                        ' Preferred mode counts the touching edges whose link flag equals 1 to
                        ' decide what to merge.
                        If bForGroup = False Then
                            newEdgeFeature = hydroEdgeFCur.NextFeature
                            Do Until newEdgeFeature Is Nothing
                                val = newEdgeFeature.Value(pApFieldGroupLink.index)

                                If IsNumeric(val) Then
                                    If val = 1 Then
                                        numPrefEdgeConnected = numPrefEdgeConnected + 1
                                    End If
                                End If

                                newEdgeFeature = hydroEdgeFCur.NextFeature
                            Loop

                            ' Case table, with P preferred edges and N touching edges (N is at
                            ' least P). P = 0 or P > 2 warns and skips. P = 1 with N > 2 warns and
                            ' skips. P = 1 with N = 1 or 2 merges every touching edge, through
                            ' bCreateNewLink. P = 2 merges only the two preferred edges, whatever
                            ' N is.
                            bCreateNewLink = False
                            bAddPointStruc = False
                            If numPrefEdgeConnected = 0 Then
                                If Not messages Is Nothing Then messages.AddWarning("There is no HydroEdge having IsPreferred=1 associated to HydroJunction with OID= " & CStr(preferNodeFeatureSelected.OID) & ".")

                            ElseIf numPrefEdgeConnected > 2 Then
                                If Not messages Is Nothing Then messages.AddWarning("There are more than 2 HydroEdge features having IsPreferred=1 associated to HydroJunction with OID= " & CStr(preferNodeFeatureSelected.OID) & ".")

                            ElseIf numPrefEdgeConnected = 1 And numEdgeIntersected > 2 Then
                                If Not messages Is Nothing Then messages.AddWarning("There is one HydroEdge feature having IsPreferred=1 and more than one having IsPreferred<>1 associated to HydroJunction with OID= " & CStr(preferNodeFeatureSelected.OID) & ".")

                            ElseIf numPrefEdgeConnected = 1 And numEdgeIntersected = 2 Then
                                bCreateNewLink = True
                                bAddPointStruc = True
                            ElseIf numPrefEdgeConnected = 1 And numEdgeIntersected = 1 Then
                                bCreateNewLink = True
                                bAddPointStruc = True
                            ElseIf numPrefEdgeConnected = 2 Then
                                bCreateNewLink = False
                                bAddPointStruc = True
                            End If
                        Else
                            ' Group mode has no preferred flag: one or two touching edges are
                            ' merged as they are, and more than two are reported and skipped.
                            bCreateNewLink = False
                            bAddPointStruc = False
                            If numEdgeIntersected <= 2 Then
                                bCreateNewLink = True
                                bAddPointStruc = True

                            ElseIf Not messages Is Nothing Then
                                messages.AddWarning("There are more than 2 HydroEdge features connected at the group junction with OID= " & CStr(preferNodeFeatureSelected.OID) & ".")
                            End If

                        End If


                        If Not hydroEdgeFCur Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroEdgeFCur)
                            hydroEdgeFCur = Nothing
                        End If

                        ' The rest of this block runs only for junctions that passed the case
                        ' table. It finds the upstream and downstream catchments, marks the edges,
                        ' builds the merged line and inserts it unless it duplicates an existing
                        ' link.
                        If bAddPointStruc Then
                            ' Update DID & UID catchmentid
                            If Not pointStructApLayer Is Nothing And HydroJunctionType = "CULV" Then
                                ' Update UID,DID catchment id
                                filterFC = New QueryFilterClass
                                filterFC.WhereClause = pointStructApFieldJunctionID.Name & "=" & CStr(JHydroID)
                                catchmentFCURFrLoss = pointStructFC.Search(filterFC, False)

                                catchmentfeatureFrLoss = catchmentFCURFrLoss.NextFeature
                                UIDFlowDirection = -999
                                DIDFlowDirectionG = -999

                                Do Until catchmentfeatureFrLoss Is Nothing

                                    sType = ""
                                    If HydroJunctionType = "CULV" Then
                                        If Not IsDBNull(catchmentfeatureFrLoss.Value(pointStructApFieldType.index)) Then
                                            sType = Trim(UCase(catchmentfeatureFrLoss.Value(pointStructApFieldType.index)))
                                        End If
                                    End If

                                    'Check if point structure is before or after culvert (UIC or DIC)
                                    If sType <> "" Then
                                        If Not catchmentFCur Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCur)
                                            catchmentFCur = Nothing
                                        End If
                                        catchmentFCur = SpatialQuery(catchmentFC, catchmentfeatureFrLoss.ShapeCopy, _
                                        esriSpatialRelEnum.esriSpatialRelIntersects, numCatchmentIntersectedFrLoss, _
                                        exMessage)

                                        If numCatchmentIntersectedFrLoss > 1 Then
                                            messages.AddMessage("More than one intersecting catchment found. First one us used.")
                                        End If

                                        catchmentHydroID = -1
                                        catchmentFeature = catchmentFCur.NextFeature

                                        If Not catchmentFeature Is Nothing AndAlso Not IsDBNull(catchmentFeature.Value(catchmentApFieldHydroID.index)) Then
                                            catchmentHydroID = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))
                                        End If

                                        If sType = "UIC" Then
                                            UIDFlowDirection = catchmentHydroID ' UIC
                                        ElseIf sType = "DIC" Then
                                            DIDFlowDirectionG = catchmentHydroID ' DIC
                                        End If 'sType = "UIC"

                                    End If

                                    catchmentfeatureFrLoss = catchmentFCURFrLoss.NextFeature
                                Loop 'catchmentfeatureFrLoss Is Nothing
                                If Not catchmentFCURFrLoss Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCURFrLoss)
                                    catchmentFCURFrLoss = Nothing
                                End If

                            Else

                                ' Catchments under the junction are those that intersect its
                                ' buffer. More than two only raise a warning; all of them are
                                ' still ranked below.
                                pGeometry = CType(preferNodeFeatureSelected.ShapeCopy, ITopologicalOperator).Buffer(bufferDist)

                                If Not catchmentFCur Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCur)
                                    catchmentFCur = Nothing
                                End If
                                catchmentFCur = SpatialQuery(catchmentFC, pGeometry, _
                                                  esriSpatialRelEnum.esriSpatialRelIntersects, numCatchmentIntersectedFrLoss, _
                                                  exMessage)

                                catchmentFeature = catchmentFCur.NextFeature


                                If numCatchmentIntersectedFrLoss > 2 Then
                                    If Not messages Is Nothing Then messages.AddWarning("More than 2 catchments (" & CStr(numCatchmentIntersectedFrLoss) & ") found under HydroJunction with OID= " & CStr(preferNodeFeatureSelected.OID) & ".")
                                End If

                                ' DID/UID catchment/flow direction
                                Dim catchmentCounter As Long = 0

                                ' Both ids start at -1, the value that marks a missing side on the
                                ' new link and selects the point-based node lookup in the second
                                ' pass.
                                UIDFlowDirection = -1
                                DIDFlowDirectionG = -1
                                Dim maxCatchmentdistance As Double
                                Dim distanceMidp As Double
                                Dim junctionTypeVal As Object
                                Dim junctionElevVal As Object
                                Dim garea2 As IArea
                                ' Example ranking: catchment A with a boundary minimum of 10 comes
                                ' first and catchment B with 7 comes second. A sets UID = DID = A
                                ' with a reference of 10. B is lower, so DID becomes B and the
                                ' reference becomes 7. The result is UID = A and DID = B.
                                While Not (catchmentFeature Is Nothing)

                                    ' lowest elevation of the boundary nodes within the catchment
                                    If hashCatchmentElev(catchmentFeature.OID) Is Nothing Then
                                        ' The catchment is buffered so that nodes on its edge are
                                        ' found. If buffering throws, the unbuffered shape is used
                                        ' and a warning is added.
                                        pGeotopOperator = catchmentFeature.ShapeCopy
                                        Try
                                            buffer = pGeotopOperator.Buffer(bufferDist)
                                        Catch ex As Exception
                                            buffer = pGeotopOperator
                                            If Not messages Is Nothing Then messages.AddWarning("Could not buffer " & catchmentapLayer.Name & " with OID = " & CStr(catchmentFeature.OID) & ".")
                                        End Try

                                        ' Boundary nodes come from the whole junction class, not
                                        ' just the selected junctions, so unselected nodes also
                                        ' count.
                                        junctionFCur = SpatialQuery(pPrefNodeFC, buffer, esriSpatialRelEnum.esriSpatialRelIntersects, numEdgeIntersectedNode, exMessage)
                                        If Not pGeotopOperator Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeotopOperator)
                                            pGeotopOperator = Nothing
                                        End If

                                        ' distanceMidp holds the minimum ELEV over nodes whose
                                        ' FTYPE equals boundaryNodeStr, starting from
                                        ' Double.MaxValue. For example, boundary nodes at 12.4 and
                                        ' 9.8 and a non-boundary node at 3.0 give 9.8.
                                        distanceMidp = Double.MaxValue
                                        If Not junctionFCur Is Nothing Then
                                            If numEdgeIntersectedNode > 0 Then
                                                junctionFeature = junctionFCur.NextFeature
                                                While Not junctionFeature Is Nothing
                                                    junctionTypeVal = junctionFeature.Value(junctionApFieldType.index)
                                                    If Not IsDBNull(junctionTypeVal) AndAlso String.Compare(CStr(junctionTypeVal), boundaryNodeStr, True) = 0 Then
                                                        junctionElevVal = junctionFeature.Value(junctionApFieldElev.index)
                                                        ' Nodes with a non-numeric ELEV are ignored; <=
                                                        ' keeps the running minimum.
                                                        If IsNumeric(junctionElevVal) AndAlso CDbl(junctionElevVal) <= distanceMidp Then
                                                            distanceMidp = CDbl(junctionElevVal)
                                                        End If
                                                    End If
                                                    junctionFeature = junctionFCur.NextFeature
                                                End While
                                                If Not junctionFCur Is Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(junctionFCur)
                                                    junctionFCur = Nothing
                                                End If
                                                ' The value is cached even when no boundary node
                                                ' matched. Such a catchment keeps Double.MaxValue
                                                ' and so ranks above any catchment with a real
                                                ' elevation.
                                                hashCatchmentElev.Add(catchmentFeature.OID, distanceMidp)
                                            Else
                                                distanceMidp = CDbl(ApConfigBasic.HashtableGetValue(hashCatchmentElev, catchmentFeature.OID, Nothing, True))
                                            End If
                                        End If
                                    Else
                                        ' Later junctions reuse the cached elevation for a
                                        ' catchment already seen.
                                        distanceMidp = CDbl(ApConfigBasic.HashtableGetValue(hashCatchmentElev, catchmentFeature.OID, Nothing, True))
                                    End If

                                    ' The first catchment sets both ids, the reference elevation
                                    ' and the reference area (garea). garea stays bound to this
                                    ' first catchment for every later tie.
                                    If catchmentCounter = 0 Then
                                        ' store first catchment
                                        DIDFlowDirectionG = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))
                                        UIDFlowDirection = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))
                                        maxCatchmentdistance = distanceMidp
                                        garea = catchmentFeature.ShapeCopy
                                    Else
                                        ' A catchment lower than the reference becomes downstream
                                        ' and lowers the reference. A higher one becomes upstream
                                        ' and leaves the reference unchanged.
                                        If distanceMidp < maxCatchmentdistance Then
                                            'pick lower elevation catchment as downstream
                                            maxCatchmentdistance = distanceMidp
                                            DIDFlowDirectionG = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))

                                        ElseIf distanceMidp > maxCatchmentdistance Then
                                            UIDFlowDirection = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))

                                        Else
                                            'if elevation is same then compare the areas
                                            garea2 = catchmentFeature.ShapeCopy
                                            ' On equal elevation the areas decide. If the first
                                            ' catchment is larger, the current one becomes
                                            ' upstream; otherwise the current one becomes
                                            ' downstream.
                                            If garea.Area > garea2.Area Then
                                                UIDFlowDirection = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))
                                            Else
                                                DIDFlowDirectionG = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))
                                            End If

                                        End If
                                    End If

                                    catchmentCounter = catchmentCounter + 1
                                    catchmentFeature = catchmentFCur.NextFeature
                                End While

                                ' With a single catchment the junction has only a downstream side:
                                ' DID is that catchment and UID becomes -1. With no catchment both
                                ' ids stay -1.
                                If catchmentCounter = 1 Then
                                    UIDFlowDirection = -1
                                End If
                            End If 'HydroJunctionType = "CULV"


                            '
                            ' Find out DID & UID of the connected edges
                            '
                            pGeotopOperator = preferNodeFeatureSelected.ShapeCopy
                            ' A second query over the same buffer, this time through
                            ' SpatialQueryforUpdate, so that flow-direction values can be written
                            ' back with UpdateFeature on this cursor.
                            buffer = pGeotopOperator.Buffer(bufferDist)
                            hydroEdgeFCur = SpatialQueryforUpdate(hydroEdgeFC, buffer, esriSpatialRelEnum.esriSpatialRelIntersects, numEdgeIntersected, exMessage)
                            If Not pGeotopOperator Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeotopOperator)
                                pGeotopOperator = Nothing
                            End If

                            addCount = 0
                            newEdgeFeature = hydroEdgeFCur.NextFeature
                            Do Until newEdgeFeature Is Nothing
                                ' val keeps -1 unless the link flag is read, which happens only
                                ' when bCreateNewLink is False, that is, in the
                                ' two-preferred-edges case.
                                val = -1

                                If Not bCreateNewLink AndAlso Not IsDBNull(newEdgeFeature.Value(pApFieldGroupLink.index)) Then
                                    val = newEdgeFeature.Value(pApFieldGroupLink.index)
                                End If

                                ' The edges taken are all touching edges when bCreateNewLink is
                                ' set, and otherwise only those whose link flag is 1.
                                If bCreateNewLink Or _
                                                (Not bCreateNewLink And val = 1) Then

                                    ' ShapeCopy returns a separate curve, so the reversal below
                                    ' changes only the geometry used for the merged link, not the
                                    ' stored edge shape.
                                    newEdgeCurve = newEdgeFeature.ShapeCopy
                                    fromPoint = newEdgeCurve.ToPoint
                                    ' Use end point to get the catchment ID
                                    If Not catchmentFCur Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCur)
                                        catchmentFCur = Nothing
                                    End If
                                    ' The catchment that holds the edge's end point decides
                                    ' whether the edge is the upstream or downstream piece. It is
                                    ' also the catchment checked for an existing preferred node.
                                    catchmentFCur = SpatialQuery(catchmentFC, fromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, numCatchmentIntersectedFrLoss, exMessage)
                                    catchmentFeature = catchmentFCur.NextFeature


                                    If Not catchmentFeature Is Nothing AndAlso Not IsDBNull(catchmentFeature.Value(catchmentApFieldHydroID.index)) Then

                                        catchmentHydroID = CLng(catchmentFeature.Value(catchmentApFieldHydroID.index))

                                        pQfilter = New QueryFilterClass
                                        ' Counts the preferred nodes whose DRAINID is this
                                        ' catchment. In preferred mode a count of zero means the
                                        ' catchment still needs a node.
                                        pQfilter.WhereClause = pApFieldDrainID.Name & " = " & CStr(catchmentHydroID)

                                        Try
                                            RowCount = prefNodeTable.RowCount(pQfilter)
                                        Catch ex As Exception
                                        End Try


                                        If bForGroup = False Then
                                            ' A sink point within the buffer of the edge's end
                                            ' point becomes the new preferred node, with SINKID
                                            ' taken from the sink's HYDROID and DRAINID set to the
                                            ' catchment. If no sink lies there, no node is added.
                                            If RowCount = 0 Then

                                                ' add the sink point as preferred node
                                                pGeometry = CType(fromPoint, ITopologicalOperator).Buffer(bufferDist)


                                                pSpatialFilter = New SpatialFilterClass
                                                pSpatialFilter.Geometry = pGeometry
                                                pSpatialFilter.GeometryField = pwSinkPointFC.ShapeFieldName
                                                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                                                sinkPFCur = pwSinkPointFC.Search(pSpatialFilter, False)
                                                sinkLayFeature = sinkPFCur.NextFeature
                                                If Not sinkPFCur Is Nothing Then
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkPFCur)
                                                    sinkPFCur = Nothing
                                                End If

                                                If Not sinkLayFeature Is Nothing Then
                                                    tempFeatureBuffer = prefNodeFC.CreateFeatureBuffer()
                                                    tempFeatureBuffer.Shape = sinkLayFeature.ShapeCopy
                                                    tempFeatureBuffer.Value(pApFieldSinkID.index) = sinkLayFeature.Value(sinkApFieldHydroID.index)
                                                    tempFeatureBuffer.Value(pApFieldDrainID.index) = catchmentHydroID
                                                    prefNodeFCur.InsertFeature(tempFeatureBuffer)
                                                End If

                                            End If
                                        End If

                                    End If


                                    ' The second pass looks up catchment OIDs here by HydroID. A
                                    ' catchment never reached through an edge end point leaves
                                    ' that side of its links without an FNID or TNID.
                                    If Not catchmentFeature Is Nothing AndAlso DIDDirectionhash.ContainsKey(catchmentHydroID) = False Then
                                        DIDDirectionhash.Add(catchmentHydroID, catchmentFeature.OID)
                                    End If

                                    ' For an edge whose end lies in the upstream catchment, the
                                    ' copy is reversed for the merged line and the stored
                                    ' flow-direction field is set to 2. In group mode the edge's
                                    ' DRAINID is kept for CATCHMENTID1 and its link flag set to 1.
                                    If Not catchmentFeature Is Nothing AndAlso catchmentHydroID = UIDFlowDirection Then

                                        newEdgeCurve.ReverseOrientation()
                                        newEdgeFeature.Value(pApFieldGroupFDR.index) = 2
                                        If bForGroup Then
                                            hydroLinkFeatID1 = CLng(newEdgeFeature.Value(drainIDfield.index))
                                            newEdgeFeature.Value(pApFieldGroupLink.index) = 1
                                        End If
                                        hydroEdgeFCur.UpdateFeature(newEdgeFeature)

                                    ElseIf Not catchmentFeature Is Nothing AndAlso catchmentHydroID = DIDFlowDirectionG Then

                                        ' An edge that ends in the downstream catchment keeps its
                                        ' orientation and gets flow direction 1. In group mode its
                                        ' DRAINID is kept for CATCHMENTID2. An edge that matches
                                        ' neither catchment is merged without being updated.
                                        newEdgeFeature.Value(pApFieldGroupFDR.index) = 1
                                        If bForGroup Then
                                            hydroLinkNum = CLng(newEdgeFeature.Value(drainIDfield.index))
                                            newEdgeFeature.Value(pApFieldGroupLink.index) = 1

                                        End If
                                        hydroEdgeFCur.UpdateFeature(newEdgeFeature)
                                    End If 'catchmentHydroID = UIDFlowDirection

                                    ' create section of new edge till point structure
                                    If addCount = 0 Then
                                        ' The first chosen edge starts the merged geometry and the
                                        ' second is unioned into it, so the link spans the
                                        ' junction.
                                        newEdgeGeoTop = newEdgeCurve
                                        pGeometryNewEdgeSection = newEdgeCurve
                                    Else
                                        pGeometryNewEdgeSection = newEdgeGeoTop.Union(newEdgeCurve)
                                        newEdgeGeoTop = pGeometryNewEdgeSection
                                    End If

                                    addCount = addCount + 1

                                End If

                                ' At most two edges are merged per junction, even when more edges
                                ' qualify on the cursor.
                                If addCount = 2 Then Exit Do
                                newEdgeFeature = hydroEdgeFCur.NextFeature

                            Loop ' newEdgeFeature Is Nothing
                            If Not hydroEdgeFCur Is Nothing Then
                                ' Flush commits the flow-direction updates before the cursor is
                                ' released.
                                hydroEdgeFCur.Flush()
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroEdgeFCur)
                                hydroEdgeFCur = Nothing
                            End If


                            ' With only one edge merged, the junction is the end of the line. A
                            ' preferred node with SINKID and DRAINID -1 is inserted at the
                            ' junction unless a preferred node already lies within the buffer.
                            If addCount = 1 Then

                                pGeometry = CType(preferNodeFeatureSelected.ShapeCopy, ITopologicalOperator).Buffer(bufferDist)

                                pSpatialFilter = New SpatialFilterClass
                                pSpatialFilter.Geometry = pGeometry
                                pSpatialFilter.GeometryField = prefNodeFC.ShapeFieldName
                                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                pPrefEdgeFCur = prefNodeFC.Search(pSpatialFilter, False)

                                If pPrefEdgeFCur.NextFeature Is Nothing Then

                                    tempFeatureBuffer = prefNodeFC.CreateFeatureBuffer()
                                    tempFeatureBuffer.Shape = preferNodeFeatureSelected.ShapeCopy
                                    tempFeatureBuffer.Value(pApFieldSinkID.index) = -1
                                    tempFeatureBuffer.Value(pApFieldDrainID.index) = -1
                                    prefNodeFCur.InsertFeature(tempFeatureBuffer)
                                End If

                                If Not pPrefEdgeFCur Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pPrefEdgeFCur)
                                    pPrefEdgeFCur = Nothing
                                End If
                            End If


                            ' Matches existing links between the same pair of catchments in either
                            ' direction. For example, UID 101 and DID 205 give (FEATUREID1 = 101
                            ' AND FEATUREID2 = 205) OR (FEATUREID1 = 205 AND FEATUREID2 = 101),
                            ' using the field names from the layer.
                            expr = "(" & FeatureID1.Name & " = " & CStr(UIDFlowDirection) & " AND " _
                                & FeatureID2.Name & " = " & CStr(DIDFlowDirectionG) & ")"

                            expr = expr & " OR (" & FeatureID1.Name & " = " & CStr(DIDFlowDirectionG) & " AND " _
                             & FeatureID2.Name & " = " & CStr(UIDFlowDirection) & ")"
                            pQfilter = New QueryFilterClass
                            pQfilter.WhereClause = expr

                            Try
                                rowCountC = prefLinkSTable.RowCount(pQfilter)
                            Catch ex As Exception

                            End Try

                            hydroLine2 = pGeometryNewEdgeSection

                            bDupLink = False
                            If rowCountC > 0 Then
                                pFeatureCur = prefLinkFC.Search(pQfilter, False)
                                pFeatureCurPrefLink = pFeatureCur.NextFeature
                                Do Until pFeatureCurPrefLink Is Nothing

                                    hydroLine1 = pFeatureCurPrefLink.ShapeCopy
                                    ' A link counts as a duplicate only when it joins the same
                                    ' catchments, has the same length to six decimals and is
                                    ' spatially equal to the new line. Links that share the
                                    ' catchment pair but differ in shape do not block the insert.
                                    If Math.Round(hydroLine1.Length, 6) = Math.Round(hydroLine2.Length, 6) Then
                                        ' Equals is called through IRelationalOperator on a clone
                                        ' of the new line, so pGeometryNewEdgeSection is not
                                        ' touched before the insert.
                                        relOperatorPref = CType(hydroLine2, IClone).Clone()
                                        If relOperatorPref.Equals(hydroLine1) = True Then
                                            bDupLink = True
                                            Exit Do

                                        End If
                                    End If
                                    pFeatureCurPrefLink = pFeatureCur.NextFeature
                                Loop ' Not pFeatureCurPrefLink Is Nothing

                                If Not relOperatorPref Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(relOperatorPref)
                                    relOperatorPref = Nothing
                                End If
                                If Not pFeatureCur Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                                    pFeatureCur = Nothing
                                End If

                            End If

                            ' Insert new Edge to prefLinkFC
                            If bDupLink = False Then

                                ' The new link gets ISFLIPPED 0, FEATUREID1 set to the upstream
                                ' catchment and FEATUREID2 set to the downstream catchment; either
                                ' id is -1 when that side was not found.
                                featureBufferT = prefLinkFC.CreateFeatureBuffer()

                                featureBufferT.Shape = pGeometryNewEdgeSection
                                featureBufferT.Value(isFlipped.index) = 0
                                featureBufferT.Value(FeatureID1.index) = UIDFlowDirection
                                featureBufferT.Value(FeatureID2.index) = DIDFlowDirectionG

                                ' In group mode the DRAINID values collected from the edges go to
                                ' CATCHMENTID1/2 and are forced to -1 when the matching side is
                                ' missing.
                                If bForGroup Then
                                    If UIDFlowDirection = -1 Then hydroLinkFeatID1 = -1

                                    featureBufferT.Value(catchmentid1.index) = hydroLinkFeatID1

                                    If DIDFlowDirectionG = -1 Then hydroLinkNum = -1

                                    featureBufferT.Value(catchmentid2.index) = hydroLinkNum
                                End If

                                prefLinkFCur.InsertFeature(featureBufferT)
                                ' The WHERE clause is kept so that the second pass can find this
                                ' link again once HydroIDs have been assigned.
                                prefLinkHash.Add(prefLinkHashIndex, expr)
                                prefLinkHashIndex = prefLinkHashIndex + 1

                            End If 'bDupLink = False
                            ' The merged geometry is released after each junction, so the next
                            ' junction builds its section from scratch.
                            If Not pGeometryNewEdgeSection Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeometryNewEdgeSection)
                                pGeometryNewEdgeSection = Nothing
                            End If
                            If Not newEdgeGeoTop Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(newEdgeGeoTop)
                                newEdgeGeoTop = Nothing
                            End If

                            coveredEdges = coveredEdges + 1

                            ' coveredEdges counts processed junctions, not edges. Both insert
                            ' cursors are opened unbuffered (Insert(False)), so each node and link
                            ' is written as it is inserted and the node counts and duplicate-link
                            ' searches above already see it; they are also flushed here.
                            If (coveredEdges = 500) Then

                                prefLinkFCur.Flush()
                                prefNodeFCur.Flush()
                                coveredEdges = 0

                            End If

                        End If

                    End If

                    '
                    '     Next row
                    '
                    If Not psProgressor Is Nothing Then psProgressor.Step()

                End If

            Next JOBJECTID

            ' Flush
            If Not prefLinkFCur Is Nothing Then
                ' Final flush of both insert cursors before the first edit session is closed.
                prefLinkFCur.Flush()
            End If

            If Not prefNodeFCur Is Nothing Then
                prefNodeFCur.Flush()

            End If


            If Not hydroEdgeFCur Is Nothing Then hydroEdgeFCur.Flush()

            ' Closes the first-pass edit session with False once the writes of the pass have been
            ' flushed.
            geoUtil.CleanupEditSession(False)

            If Not hydroEdgeFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroEdgeFCur)
                hydroEdgeFCur = Nothing
            End If

            If Not prefLinkFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(prefLinkFCur)
                prefLinkFCur = Nothing
            End If

            If Not prefNodeFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(prefNodeFCur)
                prefNodeFCur = Nothing
            End If

            If Not psProgressor Is Nothing Then
                psProgressor.Hide()
            End If

            ' AssignHydroID_archydro runs on the node class and then on the link class with
            ' OVERWRITE_NO. The second pass depends on this order, because FNID and TNID are
            ' copied from node HYDROID values, and the nodes inserted above were given none here.
            Dim gp As IGeoProcessor = New GeoProcessorClass
            Dim varArrayNode As IVariantArray
            varArrayNode = New VarArrayClass
            varArrayNode.Add(prefNodeApLayer.FullDataPathFC)
            varArrayNode.Add("OVERWRITE_NO")
            gp.Execute("AssignHydroID_archydro", varArrayNode, TrackCancel)

            varArrayNode = New VarArrayClass
            varArrayNode.Add(prefLinkApLayer.FullDataPathFC)
            varArrayNode.Add("OVERWRITE_NO")
            gp.Execute("AssignHydroID_archydro", varArrayNode, TrackCancel)

            '
            ' Set FNID & TNID of the new links from the preferred nodes
            '
            geoUtil.SetupEditSession(prefLinkFC)
            coveredEdges = 0

            ' Second pass: each stored clause opens an update cursor. Every link between that
            ' catchment pair is updated, including links that existed before this run.
            For Each prefLinkKey As Long In prefLinkHash.Keys
                pQfilter = New QueryFilterClass
                pQfilter.WhereClause = CStr(prefLinkHash(prefLinkKey))
                prefLinkFCur = prefLinkFC.Update(pQfilter, False)
                prefLinkUpdateFeature = prefLinkFCur.NextFeature
                Do Until prefLinkUpdateFeature Is Nothing
                    hydroLine2 = prefLinkUpdateFeature.ShapeCopy
                    catchmentFeature = Nothing
                    If Not hydroLine2 Is Nothing Then
                        ' The catchment ids are read back from each stored link rather than taken
                        ' from the first pass's variables.
                        UIDFlowDirection = CLng(prefLinkUpdateFeature.Value(FeatureID1.index))
                        DIDFlowDirectionG = CLng(prefLinkUpdateFeature.Value(FeatureID2.index))

                        ' From node
                        Try
                            ' DIDDirectionhash supplies the OID of the upstream catchment. Any
                            ' failure in the lookup or in GetFeature is swallowed by the empty
                            ' Catch, leaving catchmentFeature Nothing.
                            catchmentFeature = catchmentFC.GetFeature(CInt(DIDDirectionhash(UIDFlowDirection)))
                        Catch ex As Exception
                        End Try

                        ' FNID comes from the first preferred node inside the upstream catchment.
                        ' When UID is -1 it comes instead from a preferred node within the buffer
                        ' of the link's start point. In any other case prefNodeFCur stays Nothing
                        ' and FNID is left unset.
                        If Not catchmentFeature Is Nothing Then
                            prefNodeFCur = SpatialQuery(prefNodeFC, catchmentFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, numEdgeIntersectedNode, exMessage)
                            catchmentFeature = Nothing
                        ElseIf UIDFlowDirection = -1 Then
                            pGeometry = CType(hydroLine2.FromPoint, ITopologicalOperator).Buffer(bufferDist)
                            pSpatialFilter = New SpatialFilterClass
                            pSpatialFilter.Geometry = pGeometry
                            pSpatialFilter.GeometryField = prefNodeFC.ShapeFieldName
                            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            prefNodeFCur = prefNodeFC.Search(pSpatialFilter, False)
                        End If

                        If Not prefNodeFCur Is Nothing Then
                            prefNodeFeature = prefNodeFCur.NextFeature
                            If Not prefNodeFeature Is Nothing Then
                                prefNodeHydroID = prefNodeFeature.Value(pApFieldHYDOID.index)
                                prefLinkUpdateFeature.Value(pApFieldFNID.index) = prefNodeHydroID
                                prefLinkFCur.UpdateFeature(prefLinkUpdateFeature)
                            End If
                        End If
                        If Not prefNodeFCur Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(prefNodeFCur)
                            prefNodeFCur = Nothing
                        End If

                        ' To node
                        Try
                            catchmentFeature = catchmentFC.GetFeature(CInt(DIDDirectionhash(DIDFlowDirectionG)))
                        Catch ex As Exception
                        End Try

                        ' TNID mirrors the FNID lookup, using the downstream catchment, or the
                        ' link's end point when DID is -1.
                        If Not catchmentFeature Is Nothing Then
                            prefNodeFCur = SpatialQuery(prefNodeFC, catchmentFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, numEdgeIntersectedNode, exMessage)
                            catchmentFeature = Nothing
                        ElseIf DIDFlowDirectionG = -1 Then
                            pGeometry = CType(hydroLine2.ToPoint, ITopologicalOperator).Buffer(bufferDist)
                            pSpatialFilter = New SpatialFilterClass
                            pSpatialFilter.Geometry = pGeometry
                            pSpatialFilter.GeometryField = prefNodeFC.ShapeFieldName
                            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            prefNodeFCur = prefNodeFC.Search(pSpatialFilter, False)
                        End If

                        If Not prefNodeFCur Is Nothing Then
                            prefNodeFeature = prefNodeFCur.NextFeature
                            If Not prefNodeFeature Is Nothing Then
                                prefNodeHydroID = prefNodeFeature.Value(pApFieldHYDOID.index)
                                prefLinkUpdateFeature.Value(pApFieldTNID.index) = prefNodeHydroID
                                prefLinkFCur.UpdateFeature(prefLinkUpdateFeature)
                            End If
                        End If
                        If Not prefNodeFCur Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(prefNodeFCur)
                            prefNodeFCur = Nothing
                        End If
                    End If
                    prefLinkUpdateFeature = prefLinkFCur.NextFeature
                Loop
                If Not prefLinkFCur Is Nothing Then
                    ' Each update cursor is flushed and released before the next clause opens
                    ' another one.
                    prefLinkFCur.Flush()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(prefLinkFCur)
                    prefLinkFCur = Nothing
                End If
            Next prefLinkKey

            If Not prefLinkFCur Is Nothing Then prefLinkFCur.Flush()
            ' Closes the second edit session. The count reported is the number of links inserted,
            ' not the number of links updated in this pass.
            geoUtil.CleanupEditSession(False)

            If Not messages Is Nothing Then
                messages.AddMessage(CStr(prefLinkHashIndex) & " new preferential link(s) generated.")
            End If

            Return True

        Catch ex As Exception
            ' Any exception closes the edit session with True, as the cancel path does, and
            ' returns the full exception text in exMessage.
            If Not geoUtil Is Nothing Then geoUtil.CleanupEditSession(True)
            exMessage = ex.ToString
            Return False
        Finally

            ' The Finally block runs on every return, including cancel: it processes pending UI
            ' messages, runs the garbage collector and releases with ReleaseComObject any cursor
            ' still held.
            System.Windows.Forms.Application.DoEvents()
            ' Clean up
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Not hydroJunctionFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroJunctionFCur)
                hydroJunctionFCur = Nothing
            End If

            If Not hydroEdgeFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(hydroEdgeFCur)
                hydroEdgeFCur = Nothing
            End If

            If Not catchmentFCURFrLoss Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCURFrLoss)
                catchmentFCURFrLoss = Nothing
            End If

            If Not catchmentFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(catchmentFCur)
                catchmentFCur = Nothing
            End If

            If Not sinkPFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sinkPFCur)
                sinkPFCur = Nothing
            End If

            If Not prefNodeFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(prefNodeFCur)
                prefNodeFCur = Nothing
            End If

            If Not prefLinkFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(prefLinkFCur)
                prefLinkFCur = Nothing
            End If

            If Not junctionFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(junctionFCur)
                junctionFCur = Nothing
            End If

            If Not pPrefEdgeFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPrefEdgeFCur)
                pPrefEdgeFCur = Nothing
            End If

            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If

        End Try
    End Function
#End Region

End Class
