' Builds PreferentialLink and PreferentialNode features from preferred Linear Structure edges of a
' HydroEdge geometric network. The function first picks candidate HydroEdge features. It then
' keeps those whose start point is also the start of another edge. From each of these it traces
' downstream through the network to the next preferred linear structure. Each path found becomes
' one merged polyline, stored as a link between the DRAINID values of the two structures, and sink
' points near the structures' ends are copied into nodes. After the AssignHydroID geoprocessing
' tool gives the new rows HydroIDs, a second pass fills each new link's FNID and TNID from the
' nodes lying inside the matching catchments.
Option Explicit On
Option Strict Off
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Add linear structure to preferential link
    ''' </summary>
    ''' <param name="apLayers">layers to be processed as ApLayers</param>
    ''' <param name="debug">level of debug information and trace, 0 - off</param>
    ''' <param name="trackcancel">ESRI.ArcGIS.esriSystem.ITrackCancel</param>
    ''' <param name="messages">ESRI.ArcGIS.Geodatabase.IGPMessages</param>
    ''' <param name="exMessage">exception or error message</param>
    ''' <returns>message</returns>
    Public Shared Function AddLinearStructureToPreferentialLink(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                                                               ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                               ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                                               ByRef exMessage As String, _
                                                               Optional ByVal bReselectHydroEdge As Boolean = False, _
                                                               Optional ByRef bUpdateDupTerminalCat As Boolean = False) As String
        ' bReselectHydroEdge makes the function rebuild the HydroEdge candidates from the
        ' Catchment selection instead of the HydroEdge selection, and bUpdateDupTerminalCat then
        ' limits that to catchments with ISTERMINAL = -1. The function returns a status string. On
        ' cancel, on a missing network or on an exception, exMessage and the return value carry
        ' the same text.
        Dim helper As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = Nothing
        ' Cursors are declared at function scope so that the Finally block can release whichever
        ' of them is still open when an exception leaves the Try.
        Dim fcur, fcurTmp, fcurCatchSearch, fcurSP, fcurPN, fcurPL As IFeatureCursor
        Dim count As Integer
        Dim fcurPLSearch As IFeatureCursor
        Dim pRelationOperator As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim fcurCatch As IFeatureCursor
        Dim stepProg As IStepProgressor
        Dim pGeoNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork = Nothing
        ' lCount receives the hit count from each GDBHelper.SpatialQuery call, and flushCount
        ' counts link candidates since the last periodic flush.
        Dim lCount, flushCount As Long
        Dim dAlongCurve, dFromCurve As Double
        Dim rightSide As Boolean
        Dim pTopoOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        ' pathJunctions and pathEdges are rebuilt for every end junction of every traced
        ' structure, so one path's edges never leak into the next link's polyline.
        Dim pathJunctions, pathEdges As Hashtable
        Dim plCount As Long
        Dim fcurLS, fcurTmp2 As IFeatureCursor
        Dim pQueryFilterTmp As IQueryFilter

        ' Any exception inside this block ends in the Catch below, which abandons the open edit
        ' session with CleanupEditSession(True) and returns the exception text.
        Try
            'Create instance of gp helper
            helper = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Dim pFClassPoint As IFeatureClass
            Dim fieldN As ApField
            Dim pApLayerHydroEdge As ApLayer
            Dim pFClassLineLayer As IFeatureClass
            Dim fieldDrainID, fieldFtype, fieldPreferred, fieldFlowdir As ApField
            Dim featLayer As IFeatureLayer
            Dim pFClassCatchment As IFeatureClass
            Dim fieldHydroID As ApField
            Dim pApLayerPN As ApLayer
            Dim preferentialNodeFC As IFeatureClass
            Dim preferentialNodeFieldSinkID, preferentialNodeFieldDrainID, preferentialNodeFieldHydroID As ApField
            Dim pApLayerPL As ApLayer
            Dim prefrentialLinkFC As IFeatureClass
            Dim preferentialLinkFNID, preferentialLinkTNID, preferentialLinkIsFlipped, preferentialLinkFeatureID1, preferentialLinkFeatureID2 As ApField
            Dim pFeatPLExist As IFeature
            Dim pCurveExist As ESRI.ArcGIS.Geometry.ICurve
            Dim bLinkDoesExist As Boolean
            Dim pFeatureSelection As IFeatureSelection
            Dim pSelectionSet As ISelectionSet
            Dim pFeatureSelectionTmp As IFeatureSelection
            Dim featCatchmentTmp As IFeature
            Dim pSpatialFilterTmp As ISpatialFilter
            Dim pQueryFilter As IQueryFilter
            Dim pFeatChild, pFeature, pFeatCatch, sinkFeature As IFeature
            Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
            Dim pSpatialFilter As ISpatialFilter
            Dim totalCount, hydroID1InAttribute, hydroID2InAttribute As Long
            Dim ndProcessed, newLinkQueries As Hashtable
            Dim pFBuffer, pFBufferPL As IFeatureBuffer
            Dim pTable, pTablePL As ESRI.ArcGIS.Geodatabase.ITable
            Dim featPL As IFeature
            Dim hidList As Hashtable
            Dim HEHydroID As Long
            Dim startLSList, catchmentList As Hashtable
            Dim pCurvePL As ESRI.ArcGIS.Geometry.ICurve
            Dim newLinkCount As Long
            Dim pBufferGeom As ESRI.ArcGIS.Geometry.IGeometry
            ' Buffer radius used whenever a point must be matched against nearby edges or sink
            ' points; it is in the coordinate units of the geometry being buffered.
            Dim searchTolerance As Double = 0.005

            'get sink point layer
            Dim pApLayerSinkPoint As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
            pFClassPoint = CType(pApLayerSinkPoint.pLayer, IFeatureLayer).FeatureClass
            ' Each layer's field indexes are refreshed against its feature class before its
            ' ApField objects are fetched. The .index of those objects is what every later Value
            ' read and write relies on.
            pApLayerSinkPoint.Fields.UpdateFieldsIndex(pFClassPoint)
            ' The sink point's HYDROID is what gets copied into a new node's SINKID.
            fieldN = pApLayerSinkPoint.Fields.GetApFieldByTagName("HYDROID")
            'get HydroEdge layer
            pApLayerHydroEdge = apLayers.GetApLayerByTagName("HydroEdge")
            Dim pFeatLayerHydroEdge As IFeatureLayer = CType(pApLayerHydroEdge.pLayer, IFeatureLayer)
            pFClassLineLayer = pFeatLayerHydroEdge.FeatureClass
            pApLayerHydroEdge.Fields.UpdateFieldsIndex(pFClassLineLayer)

            ' DRAINID on an edge is matched both against Catchment HYDROID and against
            ' PreferentialNode DRAINID, so it ties an edge to its catchment and to at most one
            ' node. FTYPE and ISPREFERRED pick the structures, and FLOWDIR is written during
            ' tracing.
            fieldDrainID = pApLayerHydroEdge.Fields.GetApFieldByTagName("DRAINID")
            fieldFtype = pApLayerHydroEdge.Fields.GetApFieldByTagName("FTYPE")
            fieldPreferred = pApLayerHydroEdge.Fields.GetApFieldByTagName("ISPREFERRED")
            fieldFlowdir = pApLayerHydroEdge.Fields.GetApFieldByTagName("FLOWDIR")

            'get catchment layer
            Dim pApLayerCatchment As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            featLayer = CType(pApLayerCatchment.pLayer, IFeatureLayer)
            pFClassCatchment = featLayer.FeatureClass
            pApLayerCatchment.Fields.UpdateFieldsIndex(pFClassCatchment)

            ' Catchment HYDROID values are looked up from edge DRAINID values, and catchmentList
            ' maps each one found to the catchment's OID for the FNID/TNID pass.
            fieldHydroID = pApLayerCatchment.Fields.GetApFieldByTagName("HYDROID")
            'to update PreferentialNode layer
            pApLayerPN = apLayers.GetApLayerByTagName("PreferentialNode")
            preferentialNodeFC = CType(pApLayerPN.pLayer, IFeatureLayer).FeatureClass
            pApLayerPN.Fields.UpdateFieldsIndex(preferentialNodeFC)

            ' New nodes get SINKID and DRAINID here, and their HYDROID comes later from
            ' AssignHydroID. That HYDROID is then read back into link FNID and TNID.
            preferentialNodeFieldSinkID = pApLayerPN.Fields.GetApFieldByTagName("SINKID")
            preferentialNodeFieldDrainID = pApLayerPN.Fields.GetApFieldByTagName("DRAINID")
            preferentialNodeFieldHydroID = pApLayerPN.Fields.GetApFieldByTagName("HYDROID")

            'to update PreferentialLink layer
            pApLayerPL = apLayers.GetApLayerByTagName("PreferentialLink")
            prefrentialLinkFC = CType(pApLayerPL.pLayer, IFeatureLayer).FeatureClass
            pApLayerPL.Fields.UpdateFieldsIndex(prefrentialLinkFC)

            'update PreferentialLink layer's fields: FEATUREID1, FEATUREID2, FNID, and TNID
            preferentialLinkFNID = pApLayerPL.Fields.GetApFieldByTagName("FNID")
            preferentialLinkTNID = pApLayerPL.Fields.GetApFieldByTagName("TNID")
            ' ISFLIPPED is always written as 0 for links created here.
            preferentialLinkIsFlipped = pApLayerPL.Fields.GetApFieldByTagName("ISFLIPPED")
            preferentialLinkFeatureID1 = pApLayerPL.Fields.GetApFieldByTagName("FEATUREID1")
            preferentialLinkFeatureID2 = pApLayerPL.Fields.GetApFieldByTagName("FEATUREID2")

            ' pSelectionSet starts as the HydroEdge layer's current selection. It is used
            ' unchanged when bReselectHydroEdge is False and replaced in the block below when it
            ' is True.
            pFeatureSelection = CType(pFeatLayerHydroEdge, IFeatureSelection)
            pSelectionSet = pFeatureSelection.SelectionSet

            Dim pFeatTouch As IFeature
            Dim pOutPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim pBufferSink As ESRI.ArcGIS.Geometry.IGeometry
            ' These tables are created fresh for each start structure that is traced.
            ' stopJunctionEIDs collects the junctions where the downstream path search must halt.
            Dim tracedJunctions, tracedEdges, endJunctions, downstreamEdges As Hashtable
            Dim edgeOID As Long
            Dim endKey As Object
            Dim pCurveLS As ESRI.ArcGIS.Geometry.ICurve
            Dim preferredValue, ftypeValue As Object
            Dim edgeCount As Long
            Dim strWhere As String
            Dim pVarArray As IVariantArray
            Dim linkKey As Long
            Dim pnHydroID As Object
            Dim junctionEID As Long
            Dim stopJunctionEIDs As Hashtable
            Dim bFound As Boolean
            Dim pCurveChild As ESRI.ArcGIS.Geometry.ICurve
            Dim pFeatAdj As IFeature

            ' With reselect on, the HydroEdge candidates come from the Catchment layer's selection
            ' (featLayer here is the Catchment layer), or from the whole HydroEdge class if no
            ' catchment is selected.
            If bReselectHydroEdge = True Then
                If Not messages Is Nothing Then messages.AddMessage("Adding linear structure to preferential link...")

                pFeatureSelectionTmp = CType(featLayer, IFeatureSelection) 'Catchment layer
                Dim pSelectionSetTmp As ISelectionSet = pFeatureSelectionTmp.SelectionSet
                pQueryFilterTmp = New QueryFilter
                ' Without bUpdateDupTerminalCat the filter has no where clause, so the search
                ' below returns every selected catchment.
                If bUpdateDupTerminalCat = True Then
                    pQueryFilterTmp.WhereClause = "ISTERMINAL = -1"
                End If

                If pSelectionSetTmp.Count = 0 Then
                    ' Select returns a separate set of all HydroEdge OIDs; the HydroEdge layer's
                    ' own selection is not changed on this branch.
                    pSelectionSet = pFClassLineLayer.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing) 'select all
                Else
                    'must find those HydroEdge that intersects with selected Catchment. The final selected HydroEdge features will be in pSelectionSet
                    pSpatialFilterTmp = New SpatialFilter()
                    pSpatialFilterTmp.GeometryField = pFClassLineLayer.ShapeFieldName
                    pSpatialFilterTmp.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    ' The layer selection is cleared first so that, after the loop, it holds only
                    ' edges touching the selected catchments and nothing left from before.
                    pFeatureSelection.Clear() 'Clear HydroEdge layer selection (if any existed)

                    pSelectionSetTmp = pFeatureSelectionTmp.SelectionSet
                    pSelectionSetTmp.Search(pQueryFilterTmp, False, fcurCatch)
                    featCatchmentTmp = fcurCatch.NextFeature()
                    While Not featCatchmentTmp Is Nothing
                        pSpatialFilterTmp.Geometry = featCatchmentTmp.ShapeCopy
                        ' esriSelectionResultAdd makes the layer selection the union over all
                        ' selected catchments, so an edge crossing two catchments is still
                        ' selected once.
                        pFeatureSelection.SelectFeatures(pSpatialFilterTmp, esriSelectionResultEnum.esriSelectionResultAdd, False)
                        featCatchmentTmp = fcurCatch.NextFeature()
                    End While
                    pSelectionSet = pFeatureSelection.SelectionSet 'HydroEdge layer's selection
                    If Not fcurCatch Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(fcurCatch)
                        fcurCatch = Nothing
                    End If
                End If

            End If 'if reselect hydroedge is true

            'reselect linear structure from HydroEdge layer's selection
            pQueryFilter = New QueryFilter
            ' Only edges whose FTYPE is exactly 'Linear Structure' and whose ISPREFERRED is 1
            ' survive this filter. Later checks on traced edges compare FTYPE trimmed and
            ' upper-cased instead.
            pQueryFilter.WhereClause = "( " & fieldFtype.Name & " = 'Linear Structure') AND " & fieldPreferred.Name & " = 1"
            ' An empty selection means the whole class is searched only when reselect is off. With
            ' reselect on, an empty set stays empty and nothing is processed.
            If pSelectionSet.Count = 0 Then
                If bReselectHydroEdge = False Then
                    pSelectionSet = pFClassLineLayer.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                End If
            Else
                ' A non-empty selection is narrowed in place, so only selected preferred linear
                ' structures are considered.
                pSelectionSet = pSelectionSet.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            totalCount = pSelectionSet.Count

            If Not messages Is Nothing Then
                messages.AddMessage("Processing " & CStr(totalCount) & " " & pApLayerHydroEdge.Name & " feature(s)...")
            End If

            ' The cast is wrapped so that a trackcancel not implementing IStepProgressor simply
            ' leaves stepProg Nothing and no progress is shown.
            Try
                If Not trackcancel Is Nothing Then
                    stepProg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try
            If Not stepProg Is Nothing Then
                stepProg.MinRange = 0
                ' The range is twice the candidate count, and Step is called once per start
                ' structure traced below.
                stepProg.MaxRange = CInt(totalCount * 2)
                stepProg.StepValue = 1
                stepProg.Message = "Adding linear structure to preferential link..."
                stepProg.Position = 0
                stepProg.Show()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Adding linear structure to preferential link...")
            End If

            ' All candidates are read into hidList, keyed by OID, before any geometry query runs,
            ' so the selection cursor can be released early. HEHydroID in the loops below holds
            ' these OIDs.
            pSelectionSet.Search(Nothing, False, fcur)
            pFeature = fcur.NextFeature()

            ndProcessed = New Hashtable
            newLinkQueries = New Hashtable
            ' Both insert cursors stay open for the whole tracing loop and are only flushed at
            ' intervals and at its end.
            fcurPN = preferentialNodeFC.Insert(False)
            fcurPL = prefrentialLinkFC.Insert(False)
            pTable = CType(preferentialNodeFC, ITable)
            pTablePL = CType(prefrentialLinkFC, ITable)

            hidList = New Hashtable
            While Not pFeature Is Nothing
                hidList.Add(CLng(pFeature.OID), pFeature)
                pFeature = fcur.NextFeature()
            End While
            If Not fcur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcur)
                fcur = Nothing
            End If

            startLSList = New Hashtable
            catchmentList = New Hashtable

            'find the selected linear structures whose from point is the start of another edge
            For Each HEHydroID In hidList.Keys
                pFeature = CType(hidList(HEHydroID), IFeature)
                pCurve = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                ' The from point is buffered by searchTolerance so that edges touching it within
                ' 0.005 units are found even without an exact shared vertex.
                pBufferGeom = CType(pCurve.FromPoint, ITopologicalOperator).Buffer(searchTolerance)
                fcurTmp = GDBHelper.SpatialQuery(pFClassLineLayer, pBufferGeom, esriSpatialRelEnum.esriSpatialRelIntersects, lCount, exMessage)
                If Not fcurTmp Is Nothing AndAlso lCount > 0 Then
                    pFeatTouch = fcurTmp.NextFeature()
                    While Not pFeatTouch Is Nothing
                        If pFeatTouch.OID <> pFeature.OID Then
                            Dim pCurveTouch As ESRI.ArcGIS.Geometry.ICurve = CType(pFeatTouch.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                            pOutPoint = New ESRI.ArcGIS.Geometry.Point
                            ' With asRatio True, dAlongCurve is a 0–1 fraction of the touching
                            ' edge's length. An edge starting at this from point gives 0, and an
                            ' upstream edge ending there gives 1.
                            pCurveTouch.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurve.FromPoint, True, pOutPoint, dAlongCurve, dFromCurve, rightSide)
                            ' The test is exact equality with 0. The first qualifying edge is
                            ' enough, so the loop exits and the OID is added only once.
                            If dAlongCurve = 0 AndAlso Not startLSList.ContainsKey(CLng(pFeature.OID)) Then
                                startLSList.Add(CLng(pFeature.OID), pFeature)
                                Exit While
                            End If
                        End If
                        pFeatTouch = fcurTmp.NextFeature()
                    End While
                    If Not fcurTmp Is Nothing Then
                        fcurTmp.Flush()
                        Runtime.InteropServices.Marshal.ReleaseComObject(fcurTmp)
                        fcurTmp = Nothing
                    End If
                End If
            Next

            ' Edit sessions are opened on the link class and on HydroEdge, whose FLOWDIR values
            ' are stored during tracing.
            helper.SetupEditSession(prefrentialLinkFC)
            helper.SetupEditSession(pFClassLineLayer)
            newLinkCount = 0

            For Each HEHydroID In startLSList.Keys
                pFeature = CType(startLSList(HEHydroID), IFeature)
                ' Cancelling abandons the edit session with CleanupEditSession(True) and returns
                ' at once, before AssignHydroID and the FNID/TNID pass run.
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    helper.CleanupEditSession(True)
                    Return exMessage
                End If
                ' The geometric network is taken from the first start structure that is a network
                ' feature and reused for every later trace.
                If pGeoNetwork Is Nothing AndAlso TypeOf pFeature Is INetworkFeature Then
                    pGeoNetwork = CType(pFeature, INetworkFeature).GeometricNetwork
                End If
                ' If no network is found by this point, the whole run stops with a warning; no
                ' later structure is tried.
                If pGeoNetwork Is Nothing Then
                    exMessage = "No geometric network found for tracing..."
                    If Not messages Is Nothing Then messages.AddWarning(exMessage)
                    helper.CleanupEditSession(True)
                    Return exMessage
                End If

                ' ndProcessed accumulates every edge reached by earlier traces. A start structure
                ' already reached downstream from an earlier one is therefore not traced again.
                If Not ndProcessed.ContainsKey(CLng(pFeature.OID)) Then
                    tracedJunctions = New Hashtable
                    tracedEdges = New Hashtable
                    endJunctions = New Hashtable
                    downstreamEdges = New Hashtable
                    stopJunctionEIDs = New Hashtable
                    pCurveLS = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                    ' -1 marks a structure end with no DRAINID. Two ends that are both -1 compare
                    ' equal, so no link is created for them.
                    hydroID1InAttribute = -1
                    hydroID2InAttribute = -1
                    ' This full downstream trace from the structure's from point fills
                    ' tracedEdges. That table drives the processed set, the node creation and the
                    ' stop junctions below.
                    NetworkHelper.NetworkTrace(pGeoNetwork, pCurveLS.FromPoint, esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, tracedJunctions, tracedEdges, exMessage)
                    For Each edgeOID In tracedEdges.Keys
                        If Not ndProcessed.ContainsKey(edgeOID) Then
                            ndProcessed.Add(edgeOID, Str(edgeOID))
                        End If
                    Next

                    ' Only a trace reaching more than one edge reverses the curve, creates the
                    ' upstream node and collects stop junctions. With a single edge the curve
                    ' keeps its orientation and only the start's own end junction stops the
                    ' search.
                    If tracedEdges.Count > 1 Then
                        ' After reversal FromPoint is the structure's original end and ToPoint its
                        ' original start. The sink search below, the path traces at 427 and 441,
                        ' and the link polyline's leading vertices all use this swapped
                        ' orientation.
                        pCurveLS.ReverseOrientation()
                        If Not IsDBNull(pFeature.Value(fieldDrainID.index)) Then
                            hydroID1InAttribute = CLng(pFeature.Value(fieldDrainID.index))
                            ' A HydroID with no matching catchment is not cached, so it is queried
                            ' again if met later. Its links will then get no FNID or TNID.
                            If Not catchmentList.ContainsKey(hydroID1InAttribute) Then
                                pQueryFilter = New QueryFilter
                                pQueryFilter.WhereClause = fieldHydroID.Name & " = " & CStr(hydroID1InAttribute)
                                fcurCatchSearch = pFClassCatchment.Search(pQueryFilter, False)
                                pFeatCatch = fcurCatchSearch.NextFeature()
                                If Not pFeatCatch Is Nothing Then
                                    catchmentList.Add(hydroID1InAttribute, pFeatCatch.OID)
                                End If
                                If Not pQueryFilter Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                                    pQueryFilter = Nothing
                                End If
                                If Not fcurCatchSearch Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(fcurCatchSearch)
                                    fcurCatchSearch = Nothing
                                End If
                                If Not pFeatCatch Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCatch)
                                    pFeatCatch = Nothing
                                End If
                            End If
                            ' This filter counts nodes that already carry this DRAINID, so at most
                            ' one node is inserted per DRAINID.
                            pQueryFilter = New QueryFilter
                            pQueryFilter.WhereClause = preferentialNodeFieldDrainID.Name & " = " & CStr(hydroID1InAttribute)
                        End If
                        Try
                            count = pTable.RowCount(pQueryFilter)
                        Catch ex As Exception
                        End Try
                        If Not pQueryFilter Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                            pQueryFilter = Nothing
                        End If
                        ' When no node exists yet, the first sink point within tolerance of the
                        ' curve's FromPoint is copied. Its HYDROID becomes SINKID. If no sink
                        ' point lies there, no node is made.
                        If count = 0 Then
                            pBufferSink = CType(pCurveLS.FromPoint, ITopologicalOperator).Buffer(searchTolerance)
                            pSpatialFilter = New SpatialFilter
                            pSpatialFilter.Geometry = pBufferSink
                            pSpatialFilter.GeometryField = pFClassPoint.ShapeFieldName
                            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            fcurSP = pFClassPoint.Search(pSpatialFilter, False)
                            sinkFeature = fcurSP.NextFeature()
                            If Not sinkFeature Is Nothing Then
                                pFBuffer = preferentialNodeFC.CreateFeatureBuffer()
                                pFBuffer.Shape = sinkFeature.ShapeCopy
                                pFBuffer.Value(preferentialNodeFieldSinkID.index) = sinkFeature.Value(fieldN.index)
                                pFBuffer.Value(preferentialNodeFieldDrainID.index) = hydroID1InAttribute
                                fcurPN.InsertFeature(pFBuffer)
                            End If
                            If Not sinkFeature Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(sinkFeature)
                                sinkFeature = Nothing
                            End If
                            If Not fcurSP Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(fcurSP)
                                fcurSP = Nothing
                            End If
                            If Not pSpatialFilter Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                                pSpatialFilter = Nothing
                            End If
                        End If

                        ' Traced edges other than the start are scanned for linear structures.
                        ' Their end junctions become stops so that each path search ends at the
                        ' next structure, not beyond it. ISPREFERRED is not checked here.
                        For Each edgeOID In tracedEdges.Keys
                            If edgeOID <> pFeature.OID Then
                                Try
                                    ' If GetFeature throws for an OID, pFeatChild is left Nothing
                                    ' and that edge is skipped.
                                    pFeatChild = pFClassLineLayer.GetFeature(CInt(edgeOID))
                                Catch ex As Exception
                                    pFeatChild = Nothing
                                End Try
                                If Not pFeatChild Is Nothing Then
                                    ftypeValue = pFeatChild.Value(fieldFtype.index)
                                    If Not IsDBNull(ftypeValue) Then
                                        ' Trim and UCase make the match case-insensitive and
                                        ' blank-tolerant, so "linear structure " also qualifies.
                                        If Trim(UCase(ftypeValue)) = "LINEAR STRUCTURE" Then
                                            pCurveChild = CType(pFeatChild.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                                            pBufferGeom = CType(pCurveChild.FromPoint, ITopologicalOperator).Buffer(searchTolerance)
                                            fcurLS = GDBHelper.SpatialQuery(pFClassLineLayer, pBufferGeom, esriSpatialRelEnum.esriSpatialRelIntersects, lCount, exMessage)
                                            ' The child edge itself is one of the hits, so at
                                            ' least two are needed for another edge to be present.
                                            If lCount > 1 Then
                                                pFeatAdj = fcurLS.NextFeature()
                                                While Not pFeatAdj Is Nothing
                                                    If pFeatAdj.OID <> pFeatChild.OID Then
                                                        Dim pCurveAdj As ESRI.ArcGIS.Geometry.ICurve = CType(pFeatAdj.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                                                        pOutPoint = New ESRI.ArcGIS.Geometry.Point
                                                        pCurveAdj.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCurveChild.FromPoint, True, pOutPoint, dAlongCurve, dFromCurve, rightSide)
                                                        ' As at 268, only an adjacent edge that starts
                                                        ' exactly at the child's from point makes the
                                                        ' child's end junction a stop.
                                                        If dAlongCurve = 0 Then
                                                            junctionEID = NetworkHelper.GetEndJunctionEID(NetworkHelper.GetFeatureEID(pFeatChild, esriElementType.esriETEdge), pGeoNetwork, False)
                                                            ApConfigBasic.HashtableAddValue(stopJunctionEIDs, junctionEID, junctionEID, False)
                                                        End If
                                                    End If
                                                    pFeatAdj = fcurLS.NextFeature()
                                                End While
                                            End If
                                            If Not fcurLS Is Nothing Then
                                                Runtime.InteropServices.Marshal.ReleaseComObject(fcurLS)
                                                fcurLS = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The start structure's own end junction is always a stop, so the search
                    ' cannot run back through the structure itself.
                    junctionEID = NetworkHelper.GetEndJunctionEID(NetworkHelper.GetFeatureEID(pFeature, esriElementType.esriETEdge), pGeoNetwork, False)
                    ApConfigBasic.HashtableAddValue(stopJunctionEIDs, junctionEID, junctionEID, False)
                    ' The search starts at ToPoint. After the reversal at 321 that is the
                    ' structure's original start. endJunctions receives each junction where a
                    ' downstream path ends.
                    NetworkHelper.NetworkTracePathsDownstream(pGeoNetwork, pCurveLS.ToPoint, esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, endJunctions, downstreamEdges, exMessage, stopJunctionEIDs)

                    ' Each end junction is handled separately, so one start structure can yield
                    ' several links, one per distinct path.
                    For Each endKey In endJunctions.Keys
                        bFound = False
                        If Not pathJunctions Is Nothing Then
                            pathJunctions.Clear()
                            pathJunctions = Nothing
                        End If
                        pathJunctions = New Hashtable
                        If Not pathEdges Is Nothing Then
                            pathEdges.Clear()
                            pathEdges = Nothing
                        End If
                        pathEdges = New Hashtable
                        ' This call finds the edges of the path from ToPoint to this end junction.
                        ' The loop below reads them by position 0 to Count-1.
                        NetworkHelper.NetworkTraceFindPaths(pGeoNetwork, pCurveLS.ToPoint, esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, pathJunctions, pathEdges, CLng(endKey), exMessage)
                        edgeCount = 0
                        ' The link polyline starts with the start structure's vertices, in the
                        ' orientation left by the reversal, and then gets each path edge's
                        ' vertices appended in path order.
                        Dim ptColl As ESRI.ArcGIS.Geometry.IPointCollection = New Polyline
                        ptColl.AddPointCollection(CType(pCurveLS, ESRI.ArcGIS.Geometry.IPointCollection))
                        For i As Integer = 0 To pathEdges.Count - 1
                            edgeOID = CLng(ApConfigBasic.HashtableGetValue(pathEdges, i, Nothing, True))
                            ' The start structure is skipped here because its vertices are already
                            ' the first part of ptColl.
                            If edgeOID <> HEHydroID Then
                                Try
                                    pFeatChild = pFClassLineLayer.GetFeature(CInt(edgeOID))
                                Catch ex As Exception
                                    pFeatChild = Nothing
                                End Try
                                If Not pFeatChild Is Nothing Then
                                    pCurve = CType(pFeatChild.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                                    preferredValue = pFeatChild.Value(fieldPreferred.index)
                                    ftypeValue = pFeatChild.Value(fieldFtype.index)
                                    ' The else branch runs only when ISPREFERRED or FTYPE is null.
                                    ' It sets FLOWDIR to 1. Edges with both values present that
                                    ' are not preferred linear structures keep their FLOWDIR.
                                    If Not IsDBNull(preferredValue) And Not IsDBNull(ftypeValue) Then
                                        ' A preferred linear structure on the path ends the link.
                                        ' The child gets FLOWDIR 1 and the start gets 2. If a path
                                        ' holds several such structures, each one sets bFound and
                                        ' hydroID2 ends up from the last one in path order.
                                        If preferredValue = 1 And Trim(UCase(ftypeValue)) = "LINEAR STRUCTURE" Then
                                            bFound = True
                                            pFeatChild.Value(fieldFlowdir.index) = 1
                                            pFeatChild.Store()
                                            pFeature.Value(fieldFlowdir.index) = 2
                                            pFeature.Store()
                                            ' A null DRAINID leaves -1, as for the start
                                            ' structure, and no downstream node is made.
                                            hydroID2InAttribute = -1
                                            If Not IsDBNull(pFeatChild.Value(fieldDrainID.index)) Then
                                                hydroID2InAttribute = CLng(pFeatChild.Value(fieldDrainID.index))
                                                If Not catchmentList.ContainsKey(hydroID2InAttribute) Then
                                                    pQueryFilter = New QueryFilter
                                                    pQueryFilter.WhereClause = fieldHydroID.Name & " = " & CStr(hydroID2InAttribute)
                                                    fcurCatchSearch = pFClassCatchment.Search(pQueryFilter, False)
                                                    pFeatCatch = fcurCatchSearch.NextFeature()
                                                    If Not pFeatCatch Is Nothing Then
                                                        catchmentList.Add(hydroID2InAttribute, pFeatCatch.OID)
                                                    End If
                                                    If Not pQueryFilter Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                                                        pQueryFilter = Nothing
                                                    End If
                                                    If Not fcurCatchSearch Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(fcurCatchSearch)
                                                        fcurCatchSearch = Nothing
                                                    End If
                                                    If Not pFeatCatch Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCatch)
                                                        pFeatCatch = Nothing
                                                    End If
                                                End If
                                                ' As for the upstream end, a node is added only if
                                                ' none yet carries this DRAINID.
                                                pQueryFilter = New QueryFilter
                                                pQueryFilter.WhereClause = preferentialNodeFieldDrainID.Name & " = " & CStr(hydroID2InAttribute)
                                                Try
                                                    count = pTable.RowCount(pQueryFilter)
                                                Catch ex As Exception
                                                End Try
                                                If count = 0 Then
                                                    ' The sink is sought at the child's own ToPoint in
                                                    ' its stored orientation; the child curve is not
                                                    ' reversed.
                                                    pBufferSink = CType(pCurve.ToPoint, ITopologicalOperator).Buffer(searchTolerance)
                                                    pSpatialFilter = New SpatialFilter
                                                    pSpatialFilter.Geometry = pBufferSink
                                                    pSpatialFilter.GeometryField = pFClassPoint.ShapeFieldName
                                                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                                    fcurSP = pFClassPoint.Search(pSpatialFilter, False)
                                                    sinkFeature = fcurSP.NextFeature()
                                                    If Not sinkFeature Is Nothing Then
                                                        pFBuffer = preferentialNodeFC.CreateFeatureBuffer()
                                                        pFBuffer.Shape = sinkFeature.ShapeCopy
                                                        pFBuffer.Value(preferentialNodeFieldSinkID.index) = sinkFeature.Value(fieldN.index)
                                                        pFBuffer.Value(preferentialNodeFieldDrainID.index) = hydroID2InAttribute
                                                        fcurPN.InsertFeature(pFBuffer)
                                                    End If
                                                    If Not sinkFeature Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(sinkFeature)
                                                        sinkFeature = Nothing
                                                    End If
                                                    If Not fcurSP Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(fcurSP)
                                                        fcurSP = Nothing
                                                    End If
                                                    If Not pSpatialFilter Is Nothing Then
                                                        Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                                                        pSpatialFilter = Nothing
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        pFeatChild.Value(fieldFlowdir.index) = 1
                                        pFeatChild.Store()
                                    End If
                                    ' Every path edge read successfully is appended, whether or
                                    ' not it matched, so the link covers the whole path from the
                                    ' start structure to the end junction.
                                    ptColl.AddPointCollection(CType(pCurve, ESRI.ArcGIS.Geometry.IPointCollection))
                                    edgeCount += 1
                                End If
                            End If
                        Next

                        ' Only paths that reached a preferred linear structure become links. Other
                        ' paths update FLOWDIR but insert nothing.
                        If bFound Then
                            pCurvePL = CType(ptColl, ESRI.ArcGIS.Geometry.ICurve)
                            bLinkDoesExist = False
                            pQueryFilter = New QueryFilter
                            ' For example, DRAINIDs 12 and 34 give "(FEATUREID1 = 12 AND
                            ' FEATUREID2 = 34) OR (FEATUREID1 = 34 AND FEATUREID2 = 12)", using
                            ' the real field names, so a link is matched in either direction.
                            strWhere = "(" & preferentialLinkFeatureID1.Name & " = " & CStr(hydroID1InAttribute) & " AND " & preferentialLinkFeatureID2.Name & " = " & CStr(hydroID2InAttribute) & ")"
                            strWhere = strWhere & " OR (" & preferentialLinkFeatureID1.Name & " = " & CStr(hydroID2InAttribute) & " AND " & preferentialLinkFeatureID2.Name & " = " & CStr(hydroID1InAttribute) & ")"
                            pQueryFilter.WhereClause = strWhere
                            ' A link whose two ends share one DRAINID, including both -1, is
                            ' neither inserted nor counted toward the periodic flush.
                            If hydroID1InAttribute <> hydroID2InAttribute Then
                                Try
                                    plCount = pTablePL.RowCount(pQueryFilter)
                                Catch ex As Exception
                                End Try
                                If plCount > 0 Then
                                    fcurPLSearch = prefrentialLinkFC.Search(pQueryFilter, False)
                                    pFeatPLExist = fcurPLSearch.NextFeature()
                                    While Not pFeatPLExist Is Nothing
                                        pCurveExist = CType(pFeatPLExist.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                                        ' Lengths are compared at 6 decimals as a quick check
                                        ' before the costlier shape test. For example, 12.3456781
                                        ' and 12.3456784 both round to 12.345678.
                                        If Math.Round(pCurveExist.Length, 6) = Math.Round(pCurvePL.Length, 6) Then
                                            pRelationOperator = CType(pCurvePL, ESRI.ArcGIS.Geometry.IRelationalOperator)
                                            ' IRelationalOperator.Equals compares the two shapes
                                            ' spatially rather than as objects. A link over the
                                            ' same ground as an existing one with the same DRAINID
                                            ' pair is therefore not inserted again.
                                            If pRelationOperator.Equals(pCurveExist) Then
                                                bLinkDoesExist = True
                                                Exit While
                                            End If
                                        End If
                                        pFeatPLExist = fcurPLSearch.NextFeature()
                                    End While
                                    If Not pRelationOperator Is Nothing Then
                                        Runtime.InteropServices.Marshal.ReleaseComObject(pRelationOperator)
                                        pRelationOperator = Nothing
                                    End If
                                    If Not fcurPLSearch Is Nothing Then
                                        Runtime.InteropServices.Marshal.ReleaseComObject(fcurPLSearch)
                                        fcurPLSearch = Nothing
                                    End If
                                End If
                                ' The where clause is saved under keys 0, 1, 2… so that the
                                ' FNID/TNID pass can find the link again after AssignHydroID has
                                ' run.
                                If Not bLinkDoesExist Then
                                    pFBufferPL = prefrentialLinkFC.CreateFeatureBuffer()
                                    pFBufferPL.Shape = pCurvePL
                                    pFBufferPL.Value(preferentialLinkIsFlipped.index) = 0
                                    pFBufferPL.Value(preferentialLinkFeatureID1.index) = hydroID1InAttribute
                                    pFBufferPL.Value(preferentialLinkFeatureID2.index) = hydroID2InAttribute
                                    fcurPL.InsertFeature(pFBufferPL)
                                    newLinkQueries.Add(newLinkCount, pQueryFilter.WhereClause)
                                    newLinkCount += 1
                                End If
                                flushCount += 1
                                ' Every 5000 candidates both insert cursors are flushed. They are
                                ' opened unbuffered, so each row is written as it is inserted and
                                ' the RowCount and Search checks above already see it.
                                If flushCount = 5000 Then
                                    fcurPL.Flush()
                                    fcurPN.Flush()
                                    flushCount = 0
                                End If
                            End If
                        End If

                        If Not pGeometry Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pGeometry)
                            pGeometry = Nothing
                        End If
                        If Not pTopoOperator Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOperator)
                            pTopoOperator = Nothing
                        End If
                        If Not pathJunctions Is Nothing Then
                            pathJunctions.Clear()
                            pathJunctions = Nothing
                        End If
                        If Not pathEdges Is Nothing Then
                            pathEdges.Clear()
                            pathEdges = Nothing
                        End If
                    Next

                    ' The per-structure tables are cleared before the next start structure builds
                    ' its own.
                    If Not endJunctions Is Nothing Then
                        endJunctions.Clear()
                        endJunctions = Nothing
                    End If
                    If Not downstreamEdges Is Nothing Then
                        downstreamEdges.Clear()
                        downstreamEdges = Nothing
                    End If
                    If Not tracedEdges Is Nothing Then
                        tracedEdges.Clear()
                        tracedEdges = Nothing
                    End If
                    If Not tracedJunctions Is Nothing Then
                        tracedJunctions.Clear()
                        tracedJunctions = Nothing
                    End If
                    If Not stepProg Is Nothing Then
                        stepProg.Step()
                    End If
                End If
            Next

            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If
            ' Both insert cursors are flushed before the edit session closes and before
            ' AssignHydroID reads the classes.
            If Not fcurPL Is Nothing Then
                fcurPL.Flush()
            End If
            If Not fcurPN Is Nothing Then
                fcurPN.Flush()
            End If
            ' Edits are closed with CleanupEditSession(False) after a normal run, while the cancel
            ' and error paths pass True. This closing happens before the geoprocessing tool reads
            ' the classes.
            helper.CleanupEditSession(False)

            'assign HydroIDs to the new preferential nodes and links
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessorClass = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            pVarArray = New VarArray
            pVarArray.Add(pApLayerPN.FullDataPathFC)
            pVarArray.Add("OVERWRITE_NO")
            CType(gp, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).Execute("AssignHydroID_archydro", pVarArray, trackcancel)
            pVarArray = New VarArray
            pVarArray.Add(pApLayerPL.FullDataPathFC)
            pVarArray.Add("OVERWRITE_NO")
            CType(gp, ESRI.ArcGIS.Geoprocessing.IGeoProcessor).Execute("AssignHydroID_archydro", pVarArray, trackcancel)

            'update FNID and TNID of the new preferential links
            helper.SetupEditSession(prefrentialLinkFC)
            flushCount = 0
            For Each linkKey In newLinkQueries.Keys
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = CStr(newLinkQueries(linkKey))
                ' The saved clause matches every link carrying this DRAINID pair in either order,
                ' not only the row just inserted, so matching older rows also get FNID and TNID
                ' rewritten.
                fcurPL = prefrentialLinkFC.Update(pQueryFilter, False)
                featPL = fcurPL.NextFeature()
                While Not featPL Is Nothing
                    pCurvePL = CType(featPL.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                    pFeatCatch = Nothing
                    If Not pCurvePL Is Nothing Then
                        ' FEATUREID1 supplies FNID and FEATUREID2 supplies TNID, each through its
                        ' catchment.
                        hydroID1InAttribute = CLng(featPL.Value(preferentialLinkFeatureID1.index))
                        hydroID2InAttribute = CLng(featPL.Value(preferentialLinkFeatureID2.index))
                        Try
                            ' If the HydroID is missing from catchmentList, or GetFeature throws,
                            ' the exception is swallowed, pFeatCatch stays Nothing and FNID is
                            ' left as it was.
                            pFeatCatch = pFClassCatchment.GetFeature(CInt(catchmentList(hydroID1InAttribute)))
                        Catch ex As Exception
                        End Try
                        If Not pFeatCatch Is Nothing Then
                            ' Nodes are found by lying inside the catchment polygon rather than by
                            ' DRAINID. If several lie inside, the first returned supplies the
                            ' HYDROID.
                            fcurPN = GDBHelper.SpatialQuery(preferentialNodeFC, pFeatCatch.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lCount, exMessage)
                            If Not fcurPN Is Nothing AndAlso lCount > 0 Then
                                pnHydroID = fcurPN.NextFeature().Value(preferentialNodeFieldHydroID.index)
                                featPL.Value(preferentialLinkFNID.index) = pnHydroID
                                ' A row can be updated twice, once for FNID and once for TNID,
                                ' each time only when a node was found.
                                fcurPL.UpdateFeature(featPL)
                            End If
                            If Not fcurPN Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(fcurPN)
                                fcurPN = Nothing
                            End If
                        End If
                        pFeatCatch = Nothing
                        Try
                            pFeatCatch = pFClassCatchment.GetFeature(CInt(catchmentList(hydroID2InAttribute)))
                        Catch ex As Exception
                        End Try
                        If Not pFeatCatch Is Nothing Then
                            fcurPN = GDBHelper.SpatialQuery(preferentialNodeFC, pFeatCatch.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, lCount, exMessage)
                            If Not fcurPN Is Nothing AndAlso lCount > 0 Then
                                pnHydroID = fcurPN.NextFeature().Value(preferentialNodeFieldHydroID.index)
                                featPL.Value(preferentialLinkTNID.index) = pnHydroID
                                fcurPL.UpdateFeature(featPL)
                            End If
                            If Not fcurPN Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(fcurPN)
                                fcurPN = Nothing
                            End If
                        End If
                    End If
                    featPL = fcurPL.NextFeature()
                End While
            Next
            ' The update cursor is flushed before the edit session is closed.
            If Not fcurPL Is Nothing Then
                fcurPL.Flush()
            End If
            helper.CleanupEditSession(False)

            ' The selection built from catchments belongs to this run, so it is cleared and
            ' listeners are notified. A selection the caller made is left in place when reselect
            ' is off.
            If bReselectHydroEdge Then
                pFeatureSelection.Clear()
                pFeatureSelection.SelectionChanged()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage(CStr(newLinkCount) & " new preferential link(s) generated.")
            End If
            ' The count covers only links actually inserted, not candidates rejected as
            ' duplicates.
            Return "Adding linear structure to preferential link completed successfully. " & CStr(newLinkCount) & " link(s) generated."

        Catch ex As Exception
            ' The edit session is abandoned with True, so nothing stored since it was opened is
            ' kept.
            helper.CleanupEditSession(True)
            exMessage = ex.ToString()
            Return ex.ToString()
        Finally
            ' Pending messages are pumped and finalizers run before the remaining cursors are
            ' released. Each release is guarded because any of them may already be Nothing.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not fcur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcur)
                fcur = Nothing
            End If
            If Not fcurTmp Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurTmp)
                fcurTmp = Nothing
            End If
            If Not fcurCatchSearch Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurCatchSearch)
                fcurCatchSearch = Nothing
            End If
            If Not fcurSP Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurSP)
                fcurSP = Nothing
            End If
            If Not fcurPN Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurPN)
                fcurPN = Nothing
            End If
            If Not fcurPL Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurPL)
                fcurPL = Nothing
            End If
            If Not fcurPLSearch Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurPLSearch)
                fcurPLSearch = Nothing
            End If
            If Not fcurCatch Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurCatch)
                fcurCatch = Nothing
            End If
            If Not fcurLS Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurLS)
                fcurLS = Nothing
            End If
            If Not fcurTmp2 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fcurTmp2)
                fcurTmp2 = Nothing
            End If
            If Not pQueryFilterTmp Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilterTmp)
                pQueryFilterTmp = Nothing
            End If
        End Try

    End Function


End Class
