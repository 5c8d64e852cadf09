' Runs network traces over a geometric network with the trace flow solver and hands the found
' junction and edge EIDs back through ByRef enumerations. Each function builds a fresh
' TraceFlowSolver bound to the network and places origin flags, either snapped from map points or
' looked up from a feature id. It then calls FindFlowElements or FindPath and returns the number
' of junctions plus edges found, 0 when no origin could be placed, or -1 when an exception was
' caught and logged. Debug logging is gated by bits of WebDebug or ProgDebugLevel, and bit 1 logs
' elapsed time from the start ticks taken on entry.
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Snaps pPoint to the network and traces from it with the caller's flow method and element
    ''' types. A junction is tried first when CheckJunction is True, and an edge otherwise or when
    ''' no junction is within dSnapDist. Only one origin flag is ever placed. The result is the
    ''' junction count plus the edge count, 0 when nothing snapped and -1 on any exception.
    ''' </summary>
    Public Shared Function TraceUpstream(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, Optional ByVal CheckJunction As Boolean = True) As Long
        ' Start ticks are passed to Write2Log in Finally so the elapsed time is logged when
        ' WebDebug bit 1 is set.
        Dim lStartTime As Long = DateTime.Now.Ticks
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pPointToEID As IPointToEID
        Dim lEIDFrom As Integer, pNetFlagEdge(1) As IEdgeFlag
        Dim pNetSolver As INetSolver
        Dim pNetwork As INetwork
        Dim pNetElements As INetElements
        Dim lEnumCount As Integer
        Dim pNetFlag As INetFlag
        Dim lUserClassID As Long, lUserID As Long, lUserSubID As Long
        Dim pJFlag(1) As IJunctionFlag
        Dim dPercent As Double
        Dim pGeoDS As IGeoDataset
        Dim pGeometry As IGeometry
        ' Stays 0 when no network element is snapped, which keeps "nothing found" apart from the
        ' -1 failure value.
        lEnumCount = 0
        Try
            '1. Form trace solver and feed with parameters
            pNetwork = pGeoNet.Network
            ' The same solver object is used through ITraceFlowSolver for origins and results, and
            ' through INetSolver to bind the network. SourceNetwork must be set before any origin
            ' is put.
            pTraceFlowSolver = New TraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pNetwork
            ' The network is also viewed as INetElements so EIDs can be turned into the class,
            ' object and sub ids that flags need.
            pNetElements = pNetwork

            '2. Set origin(s) of the traversal, must be edge or junction
            ' Form IPointToEID object and find nearest network feature 
            pPointToEID = New PointToEID
            ' SnapTolerance bounds how far from the search point a junction or edge may lie and
            ' still be returned.
            With pPointToEID
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With

            '6. find the connected features at from side
            ' Set flag objects and put objects on solver for this traversal
            If (WebDebug And 2) = 2 Then
                Write2Log(("Trace upstream: snap distance = " & dSnapDist), False, -1L, True, "", Nothing)
            End If
            Dim pSearchPoint As IPoint, pNearestPoint As IPoint
            ' Only X and Y are copied into a new point, so the search point carries no spatial
            ' reference from pPoint.
            pSearchPoint = New Point
            pSearchPoint.X = pPoint.X
            pSearchPoint.Y = pPoint.Y
            Write2Log("psearchpoint " & pSearchPoint.X & " " & pSearchPoint.Y, False, -1L, True, "", Nothing)
            pNearestPoint = New Point
            ' When CheckJunction is False, lEIDFrom keeps its initial 0, so the edge search below
            ' always runs.
            If CheckJunction Then
                pPointToEID.GetNearestJunction(pSearchPoint, lEIDFrom, pNearestPoint)
                If (WebDebug And 2) = 2 Then
                    Write2Log(("Trace upstream: junction lEID = " & lEIDFrom), False, -1L, True, "", Nothing)
                End If
                If lEIDFrom > 0 Then
                    ' QueryIDs turns the network EID into the user class id, object id and sub id
                    ' that identify the flag's feature.
                    pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)

                    pNetFlag = New JunctionFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "Junction"
                    pJFlag(0) = pNetFlag
                    ' Only the first array slot is filled, so the count passed is 1.
                    pTraceFlowSolver.PutJunctionOrigins(1, pJFlag(0))

                End If
            End If
            ' Edge fallback runs when the junction search was skipped or returned a non-positive
            ' EID; dPercent receives the position along the edge but is not used afterwards.
            If lEIDFrom <= 0 Then
                pPointToEID.GetNearestEdge(pSearchPoint, lEIDFrom, pNearestPoint, dPercent)
                If (WebDebug And 2) = 2 Then
                    Write2Log(("Trace upstream: edge lEID = " & lEIDFrom), False, -1L, True, "", Nothing)
                End If
                If lEIDFrom > 0 Then

                    pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)

                    pNetFlag = New EdgeFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "Edge"
                    pNetFlagEdge(0) = pNetFlag
                    pTraceFlowSolver.PutEdgeOrigins(1, pNetFlagEdge(0))

                    Write2Log("trace upstream first try leid " & lEIDFrom, False, -1L, True, "", Nothing)
                Else
                    Write2Log("TraceUpstream:No nearby network element is found.", False, -1L, True, "", Nothing)


                End If
            End If
            ' A trace is run only when an origin flag was placed.
            If lEIDFrom > 0 Then
                ' Retrieve results
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)

                ' The result counts both kinds of elements, so 3 junctions and 2 edges give 5.
                ' Either enumeration may be Nothing and is then skipped.
                If Not pJunctionEIDs Is Nothing Then lEnumCount = pJunctionEIDs.Count
                If Not pEdgeEIDs Is Nothing Then lEnumCount += pEdgeEIDs.Count
            Else
                'if project point to bridge input
                pGeometry = pPoint
                ' With no snapped element, the input point is projected into the network dataset's
                ' spatial reference through the dataset interface of the network.
                pGeoDS = pGeoNet
                'project point to bridge input
                pPoint = GeometryHelper.projectGeo(pGeometry, pGeoDS.SpatialReference, "", "")


            End If
        Catch ex As Exception
            Write2Log("TraceUpstream: " & ex.ToString, False, -1L, True, "", Nothing)
            ' -1 marks a failure, separate from 0 (no element near the point).
            lEnumCount = -1
        Finally
            If (WebDebug And 1) = 1 Then
                Write2Log("TraceUpstream: ", False, lStartTime, True, "", Nothing)
            End If

        End Try
        Return lEnumCount

    End Function
    ''' <summary>
    ''' Traces from a known edge given by class id and object id instead of a snapped point. For an
    ''' upstream trace with lEdgeToNodeEID given, it also looks for the upstream end junctions. When
    ''' there is exactly one, it runs a second solver that finds a path between junction
    ''' lEdgeToNodeEID and that end junction, putting the path into pEndJunctionEIDs and
    ''' pEndEdgeEIDs and setting bMissInitialEdge. The returned count covers only the first trace.
    ''' </summary>
    Public Shared Function TraceUpstream1(ByVal pGeoNet As IGeometricNetwork, ByVal lUserClassID As Integer, ByVal lElementOID As Integer, ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, Optional ByRef pEndJunctionEIDs As IEnumNetEID = Nothing, Optional ByRef pEndEdgeEIDs As IEnumNetEID = Nothing, Optional ByVal lEdgeToNodeEID As Integer = -1, Optional ByRef bMissInitialEdge As Boolean = False) As Long
        Dim lStartTime As Long = DateTime.Now.Ticks
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pPointToEID As IPointToEID
        Dim lEIDFrom As Integer, pNetFlagEdge(1) As IEdgeFlag
        Dim pNetSolver As INetSolver
        Dim pNetwork As INetwork
        Dim pNetElements As INetElements
        Dim lEnumCount As Integer
        Dim pNetFlag As INetFlag
        Dim lUserID As Long, lUserSubID As Long
        Dim pJFlag(1) As IJunctionFlag
        Dim dPercent As Double, pPointTemp As IPoint
        Dim pGeoDS As IGeoDataset
        Dim pGeometry As IGeometry
        ' 0 is returned unchanged when the edge id does not resolve to an EID.
        lEnumCount = 0
        Try
            '1. Form trace solver and feed with parameters
            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pNetwork
            pNetElements = pNetwork

            '2. Set origin(s) of the traversal, must be edge or junction

            '6. find the connected features at from side
            ' Set flag objects and put objects on solver for this traversal
            If (WebDebug And 2) = 2 Then
                Write2Log(("Trace upstream: snap distance = " & dSnapDist), False, -1L, True, "", Nothing)
            End If
            ' The sub id -1 is passed with the edge element type to find the EID of the edge
            ' feature lElementOID in class lUserClassID.
            lEIDFrom = pNetElements.GetEID(lUserClassID, lElementOID, -1, esriElementType.esriETEdge)
            If (WebDebug And 2) = 2 Then
                Write2Log(("Trace upstream1: edge lEID = " & lEIDFrom), False, -1L, True, "", Nothing)
            End If
            If lEIDFrom > 0 Then
                ' QueryIDs overwrites the ByVal lUserClassID locally with the class id the network
                ' reports for the EID.
                pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)

                pNetFlag = New EdgeFlag
                pNetFlag.UserClassID = lUserClassID
                pNetFlag.UserID = lUserID
                pNetFlag.UserSubID = lUserSubID
                pNetFlag.Label = "Edge"
                pNetFlagEdge(0) = pNetFlag
                pTraceFlowSolver.PutEdgeOrigins(1, pNetFlagEdge(0))
            Else
                Write2Log("TraceUpstream:No nearby network element is found.", False, -1L, True, "", Nothing)
            End If
            If lEIDFrom > 0 Then
                ' Retrieve results
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)

                ' The second pass runs only for upstream traces and only when the caller supplied
                ' a junction EID in lEdgeToNodeEID.
                If FlowMethod = esriFlowMethod.esriFMUpstream Then
                    If lEdgeToNodeEID > -1 Then
                        ' Set origin(s) of the traversal, must be edge or junction
                        pTraceFlowSolver.FindFlowEndElements(FlowMethod, esriFlowElements.esriFEJunctions, pEndJunctionEIDs, pEndEdgeEIDs)
                        'trace a second time to get the edges only
                        Dim init(0) As Object
                        ' The path step needs exactly one end junction. With zero or several, it
                        ' is skipped and bMissInitialEdge keeps the caller's value.
                        If pEndJunctionEIDs.Count = 1 Then
                            pNetwork = pGeoNet.Network
                            Dim pNetSchema As INetSchema = pNetwork
                            ' A new solver is built so the edge origin from the first trace does
                            ' not take part in the path find.
                            pTraceFlowSolver = New TraceFlowSolver
                            Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN = pTraceFlowSolver
                            pNetSolver = pTraceFlowSolver
                            pNetSolver.SourceNetwork = pNetwork
                            pNetElements = pNetwork

                            '2. Set origin(s) of the traversal, must be edge or junction

                            ' Set origins on solver
                            Dim nWeights As Long
                            nWeights = pNetSchema.WeightCount
                            If nWeights > 0 Then


                            End If

                            Dim lEndJEID As Long
                            ' Next yields the single end junction EID, which is read before
                            ' FindPath replaces pEndJunctionEIDs.
                            lEndJEID = pEndJunctionEIDs.Next


                            Dim pFc As IFeatureClass = GetNetworkFeatureClass(pGeoNet, lUserClassID)
                            ' lEdgeToNodeEID is resolved to user ids first; its class id then
                            ' selects the feature class, and its feature gives the junction's
                            ' shape.
                            pNetElements.QueryIDs(lEdgeToNodeEID, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)
                            pFc = GetNetworkFeatureClass(pGeoNet, lUserClassID)
                            Dim pFeature As IFeature = pFc.GetFeature(lUserID)
                            Dim pPoint As IPoint = pFeature.ShapeCopy
                            Dim lEdgeEID As Integer = pGeoNet.EdgeElement(pPoint)
                            ' The first flag is the source junction from lEdgeToNodeEID, and the
                            ' second, built below from lEndJEID, is the upstream end junction.
                            pNetFlag = New JunctionFlag
                            pNetFlag.UserClassID = lUserClassID
                            pNetFlag.UserID = lUserID
                            pNetFlag.UserSubID = lUserSubID
                            pNetFlag.Label = "Source Junction"
                            pJFlag(0) = pNetFlag
                            pNetElements.QueryIDs(lEndJEID, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)
                            pNetFlag = New JunctionFlag
                            pNetFlag.UserClassID = lUserClassID
                            pNetFlag.UserID = lUserID
                            pNetFlag.UserSubID = lUserSubID
                            pNetFlag.Label = "End Junction"
                            pJFlag(1) = pNetFlag
                            ' The GEN solver takes the whole two-element flag array, so FindPath
                            ' looks for a path between the two junctions.
                            pTraceFlowSolverGEN.PutJunctionOrigins(pJFlag)

                            ' Find path
                            Dim lFlowDirection As Integer
                            lFlowDirection = esriFlowMethod.esriFMUpstream
                            ' The path results replace the end-element enumerations from
                            ' FindFlowEndElements. lFlowDirection and init fill the count and
                            ' segment-cost arguments.
                            pTraceFlowSolverGEN.FindPath(esriFlowMethod.esriFMDownstream, esriShortestPathObjFn.esriSPObjFnMinSum, pEndJunctionEIDs, pEndEdgeEIDs, lFlowDirection, init)
                            ' Tells the caller that pEndJunctionEIDs and pEndEdgeEIDs now hold the
                            ' path from the second solver, not the end elements of the first
                            ' trace.
                            bMissInitialEdge = True
                        End If

                    End If
                End If
                ' Only the first trace's enumerations are counted; the end elements and path are
                ' not part of the returned number.
                If Not pJunctionEIDs Is Nothing Then lEnumCount = pJunctionEIDs.Count
                If Not pEdgeEIDs Is Nothing Then lEnumCount += pEdgeEIDs.Count
            End If

        Catch ex As Exception
            Write2Log("TraceUpstream1: " & ex.ToString, False, -1L, True, "", Nothing)
            ' Any exception, including one from the path step, gives -1 even if the first trace
            ' already filled its enumerations.
            lEnumCount = -1
        Finally
            If (WebDebug And 1) = 1 Then
                Write2Log("TraceUpstream1: ", False, lStartTime, True, "", Nothing)
            End If

        End Try
        Return lEnumCount
    End Function

    ''' <summary>
    ''' Snaps two points to the network and finds a path between them. Both points are snapped to
    ''' junctions when bTryJunction is set and both hits land. Otherwise both are snapped to edges
    ''' with a widening tolerance. The snapped points, edge percentages and from EID are returned to
    ''' the caller. The result is the junction plus edge count of the path, or -1 with sMsg set when
    ''' an error occurs, including when either point fails to snap.
    ''' </summary>
    Public Shared Function TraceConnected(ByVal pGeoNet As IGeometricNetwork, ByVal pPointFrom As IPoint, ByVal pPointTo As IPoint, ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, ByVal FlowElements As esriFlowElements, ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, ByRef lEIDFrom As Integer, ByVal lEIDTo As Integer, ByRef pPointFromOut As IPoint, ByRef pPointToOut As IPoint, ByRef dPercentFrom As Double, ByRef dPercentTo As Double, Optional ByVal bTryJunction As Boolean = False, Optional ByRef sMsg As String = "") As Long
        Dim lResults As Long
        Dim lStartTime As Long = DateTime.Now.Ticks
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pPointToEID As IPointToEID
        Dim pNetSolver As INetSolver
        Dim pNetwork As INetwork
        Dim pNetElements As INetElements
        Dim lEnumCount As Integer
        Dim pNetFlag As INetFlag
        Dim lUserClassID As Long, lUserID As Long, lUserSubID As Long
        Dim pNetFlagEdge(1) As IEdgeFlag
        Dim pJFlag(1) As IJunctionFlag
        ' Output points always exist. A percent of -99 means no edge snap set it, which is the
        ' case on the junction path.
        pPointFromOut = New Point
        pPointToOut = New Point
        dPercentTo = -99
        dPercentFrom = -99
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN
        Dim nWeights As Long
        Dim dToX As Double, dFromX As Double
        Dim dToY As Double, dFromY As Double
        Dim bDidJunction As Boolean = False
        Dim init(0) As Object
        Try
            '1. Form trace solver and feed with parameters
            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New TraceFlowSolver
            pTraceFlowSolverGEN = pTraceFlowSolver
            pNetSolver = pTraceFlowSolver
            pNetSolver.SourceNetwork = pNetwork
            pNetElements = pNetwork

            '2. Set origin(s) of the traversal, must be edge or junction
            ' Form IPointToEID object and find nearest network feature 
            pPointToEID = New PointToEID
            With pPointToEID
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With

            '5. find the connected features at tofrom side
            ' Form IPointToEID object and find nearest network feature 
            Dim pSearchPointTo As IPoint, pSearchPointFrom As IPoint
            pSearchPointFrom = New Point
            dFromX = pPointFrom.X
            dFromY = pPointFrom.Y
            pSearchPointFrom.X = dFromX
            pSearchPointFrom.Y = dFromY
            ' A second PointToEID lets the from and to searches widen their tolerances
            ' independently.
            Dim pPointToEID2 As IPointToEID
            pPointToEID2 = New PointToEID
            With pPointToEID2
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With
            pSearchPointTo = New Point
            dToX = pPointTo.X
            dToY = pPointTo.Y
            pSearchPointTo.X = dToX
            pSearchPointTo.Y = dToY
            nWeights = 0
            bDidJunction = False
            If bTryJunction Then
                pPointToEID.GetNearestJunction(pSearchPointFrom, lEIDFrom, pPointFromOut)
                pPointToEID2.GetNearestJunction(pSearchPointTo, lEIDTo, pPointToOut)
                ' Junction origins are used only when both points hit a junction. If either
                ' misses, both points go through the edge search, which also overwrites the output
                ' points.
                If lEIDFrom > 0 And lEIDTo > 0 Then
                    bDidJunction = True
                    pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)
                    pNetFlag = New JunctionFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "JFrom"
                    pJFlag(0) = pNetFlag
                    pNetElements.QueryIDs(lEIDTo, esriElementType.esriETJunction, lUserClassID, lUserID, lUserSubID)
                    pNetFlag = New JunctionFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "JTo"
                    pJFlag(1) = pNetFlag
                    pTraceFlowSolverGEN.PutJunctionOrigins(pJFlag)
                End If
            End If
            If bDidJunction = False Then
                ' Each pass searches with the current tolerance and, on a miss, raises that side's
                ' tolerance to dSnapDist times i for the next search. With dSnapDist 5, the from
                ' side searches at 5, 10, 15 and so on up to 45 inside the loop. A side that hits
                ' keeps its tolerance, and the loop exits once both sides hit.
                For i = 2 To 10
                    pPointToEID.GetNearestEdge(pSearchPointFrom, lEIDFrom, pPointFromOut, dPercentFrom)
                    Dim dSnapDist2 = dSnapDist * i
                    If lEIDFrom <= 0 Then pPointToEID.SnapTolerance = dSnapDist2
                    pPointToEID2.GetNearestEdge(pSearchPointTo, lEIDTo, pPointToOut, dPercentTo)
                    If lEIDTo <= 0 Then pPointToEID2.SnapTolerance = dSnapDist2

                    If lEIDFrom > 0 And lEIDTo > 0 Then Exit For
                Next

                ' One more search per side after the loop gives the final result. A side still
                ' missing after the loop is searched here at dSnapDist times 10, for example 50
                ' for a distance of 5.
                pPointToEID.GetNearestEdge(pSearchPointFrom, lEIDFrom, pPointFromOut, dPercentFrom)
                pPointToEID2.GetNearestEdge(pSearchPointTo, lEIDTo, pPointToOut, dPercentTo)
                If lEIDFrom > 0 And lEIDTo > 0 Then
                    pNetElements.QueryIDs(lEIDFrom, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)
                    pNetFlag = New EdgeFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "Edge"
                    pNetFlagEdge(0) = pNetFlag
                    pNetElements.QueryIDs(lEIDTo, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)
                    pNetFlag = New EdgeFlag
                    pNetFlag.UserClassID = lUserClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lUserSubID
                    pNetFlag.Label = "Edge"
                    pNetFlagEdge(1) = pNetFlag
                    ' Both edge flags go on as origins, so FindPath looks for a path between the
                    ' two edges.
                    pTraceFlowSolverGEN.PutEdgeOrigins(pNetFlagEdge)
                Else
                    Write2Log("TraceConnected: No nearby network element is found. From:ToElem=" & lEIDFrom & ":" & lEIDTo, False, -1L, True, "", Nothing)
                    ' The thrown message includes both input coordinates and is caught below,
                    ' where it becomes sMsg and the -1 result.
                    Dim ex As New Exception("No nearby network element is found at from " & dFromX & "," & dFromY & " to " & dToX & "," & dToY)
                    Throw (ex)
                End If
            End If

            ' nWeights stays 0, so ReDim with an upper bound of -1 leaves init as an empty array
            ' for the segment-cost argument.
            ReDim init(nWeights - 1)
            If lEIDFrom > 0 AndAlso lEIDTo > 0 Then
                ' lResults is passed as FindPath's count argument.
                lResults = 1
                pTraceFlowSolverGEN.FindPath(FlowMethod, 0, pJunctionEIDs, pEdgeEIDs, lResults, init)


            End If

            ' Counts junctions plus edges on the found path; a missing junction enumeration resets
            ' the count to 0 before edges are added.
            If Not pJunctionEIDs Is Nothing Then lEnumCount = pJunctionEIDs.Count Else lEnumCount = 0
            If Not pEdgeEIDs Is Nothing Then lEnumCount += pEdgeEIDs.Count
        Catch ex As Exception
            ' sMsg gives the caller the plain message, such as the snap failure text, while the
            ' log gets the full exception.
            sMsg = ex.Message
            Write2Log("TraceConnected: " & ex.ToString, False, -1L, True, "", Nothing)
            lEnumCount = -1
        Finally
            ' Timing here is gated by ProgDebugLevel bit 1, not by WebDebug as in the two upstream
            ' traces.
            If (ProgDebugLevel And 1) = 1 Then
                Write2Log("TraceConnected:", False, lStartTime, True, "", Nothing)
            End If
        End Try
        Return lEnumCount
    End Function

End Class
