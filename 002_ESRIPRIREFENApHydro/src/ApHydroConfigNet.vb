' Three shared network-trace helpers on the partial ApHydroConfig class, all built the same way.
' Each binds a new TraceFlowSolver to the geometric network's logical network, turns a located
' element into user class, ID and sub-ID through INetElements.QueryIDs, and places those as
' junction or edge origin flags. It then runs the trace and returns the number of junction EIDs
' plus edge EIDs handed back through ByRef enumerations. They differ in how they find the element:
' TraceUpstream snaps one point, TraceUpstream1 looks up a feature by class ID and object ID, and
' TraceConnected snaps two points and solves a path between them. Any exception is logged and
' turned into -1, and the start ticks go to Write2Log in Finally when a debug bit is set.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.catchment
Imports ESRI.PRIREFEN.ApHydro.hydroLayer
Imports ESRI.PRIREFEN.ApHydro.flowPath
Imports ESRI.PRIREFEN.ApHydro.levelPath
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApSchema.ApHydro
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro.std
Imports System.Security.Cryptography

''' <summary>
''' Module namespace. This is not a real ArcObjects class.
''' </summary>
Partial Public Class ApHydroConfig
    Inherits ApConfig


    ''' <summary>
    ''' Trace upstream to find junctions and edges. The elements includes start element and excludes end 
    ''' element. The next downstream element is the last element found.
    ''' </summary>
    ''' <param name="pGeoNet"></param>
    ''' <param name="pPoint">point geometry on the last known network position </param>
    ''' <param name="pJunctionEIDs">all found upstream junctions</param>
    ''' <param name="pEdgeEIDs">all found upstream edges</param>
    ''' <param name="pMap"></param>
    ''' <param name="dSnapDist">Snap distance</param>
    ''' <returns>Return network element count, otherwise -1 is returned if an error is encountered.</returns>
    ''' <remarks></remarks>
    Public Shared Function TraceUpstream(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, _
                        ByVal pMap As IMap, _
                        ByVal FlowMethod As esriFlowMethod, _
                        ByVal FlowElements As esriFlowElements, _
                        ByVal dSnapDist As Double, _
                        ByRef pJunctionEIDs As IEnumNetEID, _
                        ByRef pEdgeEIDs As IEnumNetEID, Optional CheckJunction As Boolean = True) As Long
        ' Start ticks, handed to Write2Log in Finally so the entry log covers the whole call,
        ' including the error paths.
        Dim t1 As Long = DateTime.Now.Ticks
        Dim pNet As INetwork
        Dim pTraceSolver As ITraceFlowSolver
        Dim pJunctionFlag As INetFlag
        ' Two-slot arrays (VB upper bound 1), but this method only ever fills and passes slot 0.
        Dim pEdgeFlags(1) As IEdgeFlag
        Dim pJunctionFlags(1) As IJunctionFlag
        Dim pEdgeFlag As INetFlag
        Dim pNetElu As INetElements
        ' The starting 0 matters: when CheckJunction is False no junction lookup runs, lEID stays
        ' 0 and the edge search below is taken.
        Dim lEID As Integer = 0
        Dim pPointToEID As IPointToEID
        ' Convert the coordinates from theReferenceMap to theScale.
        Dim pmapPoint As IPoint
        Dim pGeometryEdge As IGeometry
        Dim adjustDist As Double
        Dim cGeoContatns As Integer
        Dim pGeoDataset As IGeoDataset

        Try
            pNet = pGeoNet.Network
            pTraceSolver = New TraceFlowSolver
            ' The solver must be bound to the logical network through INetSolver before any origin
            ' flag is put on it.
            CType(pTraceSolver, INetSolver).SourceNetwork = pNet
            pNetElu = pNet

            ' PointToEID snaps a map point to the nearest network element within SnapTolerance,
            ' searching the geometric network through the given map.
            pPointToEID = New PointToEID
            With pPointToEID
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With ' With pPointToIE
            ' Bit test: logs only when the DebugDetail bit is set in WebDebug, whatever other bits
            ' are on.
            If (ApConfigBasic.WebDebug And debugLevel.DebugDetail) = debugLevel.DebugDetail Then Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)

            ' A fresh point carrying only the caller's X and Y is what gets snapped; no other
            ' property of pPoint is passed on.
            pmapPoint = New Point
            pmapPoint.X = pPoint.X
            pmapPoint.Y = pPoint.Y
            Write2Log("psearchpoint " & pmapPoint.X & " " & pmapPoint.Y, False, -1, True, "", Nothing)

            If (CheckJunction) Then
                Dim pjuncPoint As IPoint = New Point
                ' Writes the junction EID into lEID; the code below treats 0 or less as "no
                ' junction within the snap distance".
                pPointToEID.GetNearestJunction(pmapPoint, lEID, pjuncPoint)

                'check junction first
                If (ApConfigBasic.WebDebug And debugLevel.DebugDetail) = debugLevel.DebugDetail Then Write2Log("Trace upstream: junction lEID = " & lEID, False, -1, True, "", Nothing)


                If lEID > 0 Then
                    Dim cUserClassID As Integer
                    Dim cUserID As Integer
                    Dim cUserSubID As Integer
                    ' Flags are keyed by user class ID, user ID and sub-ID rather than by EID, so
                    ' the EID is translated first.
                    pNetElu.QueryIDs(lEID, esriElementType.esriETJunction, cUserClassID, cUserID, cUserSubID)


                    pJunctionFlag = New JunctionFlag
                    pJunctionFlag.UserClassID = cUserClassID
                    pJunctionFlag.UserID = cUserID
                    pJunctionFlag.UserSubID = cUserSubID
                    pJunctionFlag.Label = "Junction"
                    pJunctionFlags(0) = pJunctionFlag

                    ' A count of 1 and the first array element register exactly one junction
                    ' origin.
                    pTraceSolver.PutJunctionOrigins(1, pJunctionFlags(0))
                End If
            End If

            ' Reached when the junction check is turned off or found nothing, so an edge becomes
            ' the origin instead.
            If lEID <= 0 Then
                pPointToEID.GetNearestEdge(pmapPoint, lEID, pGeometryEdge, adjustDist)

                If (ApConfigBasic.WebDebug And debugLevel.DebugDetail) = debugLevel.DebugDetail Then Write2Log("Trace upstream: edge lEID = " & lEID, False, -1, True, "", Nothing)
                If lEID > 0 Then
                    'Find the closest edge on the flowdirection margin, it will be the selction cannot be on the margin
                    Dim cUserClassID As Integer
                    Dim cUserID As Integer
                    Dim cUserSubID As Integer
                    pNetElu.QueryIDs(lEID, esriElementType.esriETEdge, cUserClassID, cUserID, cUserSubID)

                    pEdgeFlag = New EdgeFlag
                    pEdgeFlag.UserClassID = cUserClassID
                    pEdgeFlag.UserID = cUserID
                    pEdgeFlag.UserSubID = cUserSubID
                    pEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pEdgeFlag

                    ' One edge origin; the flag carries no position along the edge.
                    pTraceSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                    Write2Log("trace upstream first try leid " + CStr(lEID), False, -1, True, "", Nothing)
                Else
                    Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
                End If


            End If
            ' The trace runs only when some origin was placed; otherwise the solver holds no
            ' flags.
            If lEID > 0 Then
                pTraceSolver.FindFlowElements(FlowMethod, FlowElements,
                                             pJunctionEIDs, pEdgeEIDs)
                If Not pJunctionEIDs Is Nothing Then
                    ' cGeoContatns starts at 0, so a Nothing enumeration simply adds nothing; for
                    ' example 3 junctions and 4 edges return 7.
                    cGeoContatns = pJunctionEIDs.Count
                End If
                If Not pEdgeEIDs Is Nothing Then
                    cGeoContatns = cGeoContatns + pEdgeEIDs.Count
                End If
            Else
                ' With no element in range nothing is traced and cGeoContatns is never set, so the
                ' function returns 0; only an exception yields -1.
                pGeoDataset = pGeoNet
                pmapPoint = GeometryHelper.projectGeo(pPoint, pGeoDataset.SpatialReference, "", "")
            End If
            Return cGeoContatns

        Catch ex As Exception
            Write2Log("TraceUpstream: " & ex.ToString, False, -1, True, "", Nothing)
            ' Any failure in the solver or the snapping is logged in full and reported as -1,
            ' which callers can tell apart from an empty trace (0).
            Return -1
        Finally
            ' Runs on success, on the early return and on error alike, when the DebugEntry bit is
            ' set in WebDebug.
            If (ApConfigBasic.WebDebug And debugLevel.DebugEntry) = debugLevel.DebugEntry Then Write2Log("TraceUpstream: ", False, t1, True, "", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Trace upstream to find junctions and edges. The elements includes start element and excludes end 
    ''' element. The next downstream element is the last element found.
    ''' </summary>
    ''' <param name="pGeoNet"></param>
    ''' <param name="pJunctionEIDs">all found upstream junctions</param>
    ''' <param name="pEdgeEIDs">all found upstream edges</param>
    ''' <param name="pMap"></param>
    ''' <param name="dSnapDist">Snap distance</param>
    ''' <returns>Return network element count, otherwise -1 is returned if an error is encountered.</returns>
    ''' <remarks></remarks>
    Public Shared Function TraceUpstream1(ByVal pGeoNet As IGeometricNetwork,
                                         ByVal lUserClassID As Integer, ByVal lElementOID As Integer, ByVal pMap As IMap,
                                         ByVal FlowMethod As esriFlowMethod,
                                         ByVal FlowElements As esriFlowElements,
                                         ByVal dSnapDist As Double,
                                         ByRef pJunctionEIDs As IEnumNetEID,
                                         ByRef pEdgeEIDs As IEnumNetEID, Optional ByRef pEndJunctionEIDs As IEnumNetEID = Nothing, Optional ByRef pEndEdgeEIDs As IEnumNetEID = Nothing,
                                          Optional lEdgeToNodeEID As Integer = -1, Optional ByRef bMissInitialEdge As Boolean = False) As Long
        ' Start ticks for the entry log in Finally.
        Dim t1 As Long = DateTime.Now.Ticks
        Dim pNet As INetwork
        Dim pTraceSolver As ITraceFlowSolver
        Dim pJunctionFlag As INetFlag
        Dim pTraceflowsolverGEN As ITraceFlowSolverGEN
        Dim pEdgeFlags(1) As IEdgeFlag
        Dim pJunctionFlags(1) As IJunctionFlag
        Dim pEdgeFlag As INetFlag
        Dim pNetElu As INetElements
        Dim lEID As Integer = 0
        Dim cGeoContatns As Integer
        Dim pUpStreamEIDs As IEnumNetEID

        ' No snapping happens in this variant; dSnapDist is only written to the log.
        Try
            pNet = pGeoNet.Network
            pTraceSolver = New TraceFlowSolver
            CType(pTraceSolver, INetSolver).SourceNetwork = pNet
            pNetElu = pNet

            If (ApConfigBasic.WebDebug And debugLevel.DebugDetail) = debugLevel.DebugDetail Then Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)
            Dim cUserID As Integer
            Dim cUserSubID As Integer

            ' The edge EID comes straight from the feature class ID and object ID (sub-ID -1)
            ' instead of from a map point.
            lEID = pNetElu.GetEID(lUserClassID, lElementOID, -1, esriElementType.esriETEdge)
            If (ApConfigBasic.WebDebug And debugLevel.DebugDetail) = debugLevel.DebugDetail Then Write2Log("Trace upstream1: edge lEID = " & lEID, False, -1, True, "", Nothing)

            If lEID > 0 Then
                'Find the closest edge on the flowdirection margin, it will be the selction cannot be on the margin
                pNetElu.QueryIDs(lEID, esriElementType.esriETEdge, lUserClassID, cUserID, cUserSubID)

                pEdgeFlag = New EdgeFlag
                pEdgeFlag.UserClassID = lUserClassID
                pEdgeFlag.UserID = cUserID
                pEdgeFlag.UserSubID = cUserSubID
                pEdgeFlag.Label = "Edge"
                pEdgeFlags(0) = pEdgeFlag

                ' The single edge origin for the first-stage trace.
                pTraceSolver.PutEdgeOrigins(1, pEdgeFlags(0))
            Else
                Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
            End If

            If lEID <= 0 Then
                ' Exit Function returns the Long default 0 without tracing, and Finally still
                ' logs.
                Exit Function
            End If
            ' First stage: all flow elements from the edge origin, in the caller's FlowMethod,
            ' written into the ByRef enumerations.
            pTraceSolver.FindFlowElements(FlowMethod, FlowElements,
                                             pJunctionEIDs, pEdgeEIDs)
            ' Second stage runs only for an upstream trace where the caller supplied a junction
            ' EID (anything above -1).
            If FlowMethod = esriFlowMethod.esriFMUpstream And lEdgeToNodeEID > -1 Then

                ' Collects the elements where the upstream trace stopped; the caller receives
                ' these through the optional ByRef parameters.
                pTraceSolver.FindFlowEndElements(FlowMethod,
                                            esriFlowElements.esriFEJunctionsAndEdges,
                                            pEndJunctionEIDs, pEndEdgeEIDs)

                ' One-slot array for FindPath's segment costs, one entry for the single stretch
                ' between two origin flags.
                Dim EIDInfo(0) As Object

                ' Only a single end junction gives a definite second flag; with 0 or several, the
                ' first-stage results are returned unchanged.
                If pEndJunctionEIDs.Count = 1 Then
                    Dim pNetSchema As INetSchema
                    Dim pNWeights As INetWeight
                    Dim lLabel As Integer
                    pNet = pGeoNet.Network
                    pNetSchema = pNet
                    ' A new solver is needed because the first one already holds the edge origin;
                    ' the GEN interface accepts an array of junction origins and FindPath.
                    pTraceSolver = New TraceFlowSolver
                    pTraceflowsolverGEN = pTraceSolver
                    CType(pTraceSolver, INetSolver).SourceNetwork = pNet
                    pNetElu = pNet
                    lLabel = pNetSchema.WeightCount

                    ' Next on the fresh enumeration yields its only EID.
                    Dim lEndJunctionEID As Long = pEndJunctionEIDs.Next
                    Dim pNetworkClass As IFeatureClass = GetNetworkFeatureClass(pGeoNet, lUserClassID)

                    ' Resolves the caller's junction EID to its class, feature ID and sub-ID, then
                    ' loads that junction's feature class and shape.
                    pNetElu.QueryIDs(lEdgeToNodeEID, esriElementType.esriETJunction, lUserClassID, cUserID, cUserSubID)
                    pNetworkClass = GetNetworkFeatureClass(pGeoNet, lUserClassID)
                    Dim pPoint As IPoint = pNetworkClass.GetFeature(cUserID).ShapeCopy
                    Dim lPointEdgeEID As Integer = pGeoNet.EdgeElement(pPoint)
                    ' The source flag sits on the caller's junction; the end flag built next sits
                    ' on the junction where the upstream trace ended.
                    pJunctionFlag = New JunctionFlag
                    pJunctionFlag.UserClassID = lUserClassID
                    pJunctionFlag.UserID = cUserID
                    pJunctionFlag.UserSubID = cUserSubID
                    pJunctionFlag.Label = "Source Junction"
                    pJunctionFlags(0) = pJunctionFlag
                    pNetElu.QueryIDs(lEndJunctionEID, esriElementType.esriETJunction, lUserClassID, cUserID, cUserSubID)
                    pJunctionFlag = New JunctionFlag
                    pJunctionFlag.UserClassID = lUserClassID
                    pJunctionFlag.UserID = cUserID
                    pJunctionFlag.UserSubID = cUserSubID
                    pJunctionFlag.Label = "End Junction"
                    pJunctionFlags(1) = pJunctionFlag
                    ' Both flags are passed as one array, giving the path search its start and
                    ' end.
                    pTraceflowsolverGEN.PutJunctionOrigins(pJunctionFlags)
                    ' Count for FindPath, matching the one-slot EIDInfo array.
                    cGeoContatns = 1
                    ' MinMax upstream path between the two junctions. Its junctions go to
                    ' pUpStreamEIDs and are not returned, while its edges replace the first-stage
                    ' pEdgeEIDs.
                    pTraceflowsolverGEN.FindPath(esriFlowMethod.esriFMUpstream, esriShortestPathObjFn.esriSPObjFnMinMax, pUpStreamEIDs, pEdgeEIDs, cGeoContatns, EIDInfo)
                    ' Tells the caller that the returned edges came from this path search and not
                    ' from the edge-origin trace.
                    bMissInitialEdge = True

                End If
            End If


            ' The total is first-stage junctions plus whichever edge set is current; for example 5
            ' junctions and 8 path edges give 13.
            If Not pJunctionEIDs Is Nothing Then
                cGeoContatns = pJunctionEIDs.Count
            Else
                cGeoContatns = 0
            End If
            If Not pEdgeEIDs Is Nothing Then
                cGeoContatns = cGeoContatns + pEdgeEIDs.Count
            End If
            Return cGeoContatns

        Catch ex As Exception
            ' Any failure, including one in the second stage, is logged and returned as -1.
            Write2Log("TraceUpstream1: " & ex.ToString, False, -1, True, "", Nothing)
            Return -1
        Finally
            If (ApConfigBasic.WebDebug And debugLevel.DebugEntry) = debugLevel.DebugEntry Then Write2Log("TraceUpstream1: ", False, t1, True, "", Nothing)
        End Try
    End Function


    ''' <summary>
    ''' trace network connected elements
    ''' </summary>
    ''' <param name="pGeoNet"></param>
    ''' <param name="pPointFrom"></param>
    ''' <param name="pPointTo"></param>
    ''' <param name="pMap"></param>
    ''' <param name="FlowMethod"></param>
    ''' <param name="FlowElements"></param>
    ''' <param name="dSnapDist"></param>
    ''' <param name="pJunctionEIDs"></param>
    ''' <param name="pEdgeEIDs"></param>
    ''' <param name="lEIDFrom"></param>
    ''' <param name="lEIDTo"></param>
    ''' <param name="pPointFromOut"></param>
    ''' <param name="pPointToOut"></param>
    ''' <param name="dPercentFrom"></param>
    ''' <param name="dPercentTo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TraceConnected(ByVal pGeoNet As IGeometricNetwork, _
                        ByVal pPointFrom As IPoint, ByVal pPointTo As IPoint, _
                        ByVal pMap As IMap, ByVal FlowMethod As esriFlowMethod, _
                        ByVal FlowElements As esriFlowElements, _
                        ByVal dSnapDist As Double, ByRef pJunctionEIDs As IEnumNetEID, _
                        ByRef pEdgeEIDs As IEnumNetEID, ByRef lEIDFrom As Integer, ByVal lEIDTo As Integer, _
                        ByRef pPointFromOut As IPoint, ByRef pPointToOut As IPoint, _
                        ByRef dPercentFrom As Double, ByRef dPercentTo As Double, Optional ByVal bTryJunction As Boolean = False, Optional ByRef sMsg As String = "") As Long

        Dim t1 As Long = DateTime.Now.Ticks
        Dim pNet As INetwork
        Dim pTraceSolver As ITraceFlowSolverGEN
        Dim pJunctionFlag As INetFlag
        Dim pEdgeFlags(1) As IEdgeFlag
        Dim pJunctionFlags(1) As IJunctionFlag
        Dim pEdgeFlag As INetFlag
        Dim pNetElu As INetElements
        Dim lCount As Integer
        Dim pPointToEIDFrom As IPointToEID
        Dim pPointToEIDTo As IPointToEID
        Dim pmapPointFrom, pmapPointTo As IPoint
        Dim dX1, dX2, dY1, dY2 As Double
        Dim cUserClassID, cUserID, cUserSubID As Integer

        ' Outputs are set before the Try so the caller always gets point objects, even when the
        ' call fails.
        pPointFromOut = New Point
        pPointToOut = New Point
        ' -99 marks "no position along an edge": only GetNearestEdge writes these, so the values
        ' stay -99 after a junction match or a failure.
        dPercentTo = -99
        dPercentFrom = -99

        Try
            pNet = pGeoNet.Network
            ' The GEN solver is used here because it takes arrays of two origins and provides
            ' FindPath.
            pTraceSolver = New TraceFlowSolver
            CType(pTraceSolver, INetSolver).SourceNetwork = pNet
            pNetElu = pNet

            '''''''''''''''''''''''''''''''''from''''''''''''''''''''''''''''''''''''''''''

            pPointToEIDFrom = New PointToEID
            ' Each end gets its own PointToEID so the loop below can widen one end's tolerance
            ' without touching the other.
            With pPointToEIDFrom
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With ' With pPointToIE

            ' Only X and Y are copied into the point that gets snapped; the same holds for the
            ' "to" point below.
            pmapPointFrom = New Point
            dX1 = pPointFrom.X
            dY1 = pPointFrom.Y
            pmapPointFrom.X = dX1
            pmapPointFrom.Y = dY1

            '''''''''''''''''''''''''''''''''''''''''''''' 'to'''''''''''''''''''''''''''''''''''

            pPointToEIDTo = New PointToEID
            With pPointToEIDTo
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist
            End With ' With pPointToIE
            pmapPointTo = New Point
            dX2 = pPointTo.X
            dY2 = pPointTo.Y
            pmapPointTo.X = dX2
            pmapPointTo.Y = dY2
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim bFound As Boolean = False
            ' Junctions are tried first only on request; otherwise the search goes straight to
            ' edges.
            If bTryJunction Then
                pPointToEIDFrom.GetNearestJunction(pmapPointFrom, lEIDFrom, pPointFromOut)
                ' lEIDTo is ByVal, so the EID found here never reaches the caller, while lEIDFrom,
                ' which is ByRef, does.
                pPointToEIDTo.GetNearestJunction(pmapPointTo, lEIDTo, pPointToOut)

                ' Both ends must hit a junction. If only one does, the edge search below runs and
                ' overwrites both EIDs.
                If lEIDFrom > 0 And lEIDTo > 0 Then
                    bFound = True
                    pNetElu.QueryIDs(lEIDFrom, esriElementType.esriETJunction, cUserClassID, cUserID, cUserSubID)
                    pJunctionFlag = New JunctionFlag
                    pJunctionFlag.UserClassID = cUserClassID
                    pJunctionFlag.UserID = cUserID
                    pJunctionFlag.UserSubID = cUserSubID
                    pJunctionFlag.Label = "JFrom"
                    pJunctionFlags(0) = pJunctionFlag

                    pNetElu.QueryIDs(lEIDTo, esriElementType.esriETJunction, cUserClassID, cUserID, cUserSubID)
                    pJunctionFlag = New JunctionFlag
                    pJunctionFlag.UserClassID = cUserClassID
                    pJunctionFlag.UserID = cUserID
                    pJunctionFlag.UserSubID = cUserSubID
                    pJunctionFlag.Label = "JTo"
                    pJunctionFlags(1) = pJunctionFlag

                    pTraceSolver.PutJunctionOrigins(pJunctionFlags)

                End If
            End If

            If Not bFound Then
                ' Widens each unmatched end step by step. With dSnapDist 5, the searches use 5,
                ' 10, 15 and so on up to 45, leaving 50 in place. An end that matches keeps its
                ' tolerance, and the loop stops as soon as both ends match.
                For i = 2 To 10
                    pPointToEIDFrom.GetNearestEdge(pmapPointFrom, lEIDFrom, pPointFromOut, dPercentFrom)
                    If lEIDFrom > 0 Then
                    Else
                        pPointToEIDFrom.SnapTolerance = dSnapDist * i
                    End If
                    pPointToEIDTo.GetNearestEdge(pmapPointTo, lEIDTo, pPointToOut, dPercentTo)
                    If lEIDTo > 0 Then
                    Else
                        pPointToEIDTo.SnapTolerance = dSnapDist * i
                    End If
                    If lEIDFrom > 0 And lEIDTo > 0 Then Exit For
                Next

                ' One more search at whatever tolerance the loop left, so a final widening to 10 ×
                ' dSnapDist still gets tried; it also fills the percent-along-edge outputs.
                pPointToEIDFrom.GetNearestEdge(pmapPointFrom, lEIDFrom, pPointFromOut, dPercentFrom)
                pPointToEIDTo.GetNearestEdge(pmapPointTo, lEIDTo, pPointToOut, dPercentTo)
                ' Each end becomes an edge origin. The percent along the edge is returned to the
                ' caller but is not put on the flag.
                If lEIDFrom > 0 And lEIDTo > 0 Then
                    pNetElu.QueryIDs(lEIDFrom, esriElementType.esriETEdge, cUserClassID, cUserID, cUserSubID)
                    pEdgeFlag = New EdgeFlag
                    pEdgeFlag.UserClassID = cUserClassID
                    pEdgeFlag.UserID = cUserID
                    pEdgeFlag.UserSubID = cUserSubID
                    pEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pEdgeFlag


                    pNetElu.QueryIDs(lEIDTo, esriElementType.esriETEdge, cUserClassID, cUserID, cUserSubID)
                    pEdgeFlag = New EdgeFlag
                    pEdgeFlag.UserClassID = cUserClassID
                    pEdgeFlag.UserID = cUserID
                    pEdgeFlag.UserSubID = cUserSubID
                    pEdgeFlag.Label = "Edge"
                    pEdgeFlags(1) = pEdgeFlag

                    pTraceSolver.PutEdgeOrigins(pEdgeFlags)
                Else
                    Write2Log("TraceConnected: No nearby network element is found. From:ToElem=" + CStr(lEIDFrom) & ":" & lEIDTo, False, -1, True, "", Nothing)
                    ' Caught below: the coordinates in this message end up in sMsg, and the
                    ' function returns -1.
                    Throw New System.Exception("No nearby network element is found at from " & dX1 & "," & dY1 & " to " & dX2 & "," & dY2)
                End If
            End If

            ' One-slot cost array, matching a count of 1 for the single segment between the two
            ' origins.
            Dim pUpStreamEIDs(0) As Object
            ' Both EIDs are positive on every branch that gets here without throwing, either from
            ' the junction match or the edge match.
            If (lEIDFrom > 0 AndAlso lEIDTo > 0) Then
                lCount = 1
                ' Minimum-sum shortest path between the two flags, constrained by the caller's
                ' FlowMethod.
                pTraceSolver.FindPath(FlowMethod, esriShortestPathObjFn.esriSPObjFnMinSum, pJunctionEIDs, pEdgeEIDs, lCount, pUpStreamEIDs)
            End If

            ' Total is path junctions plus path edges; enumerations left as Nothing count as zero.
            If Not pJunctionEIDs Is Nothing Then
                lCount = pJunctionEIDs.Count
            Else
                lCount = 0
            End If
            If Not pEdgeEIDs Is Nothing Then
                lCount = lCount + pEdgeEIDs.Count
            End If
            Return lCount
        Catch ex As Exception
            ' The exception message goes back through the optional sMsg, so a caller can show why
            ' no path was found.
            sMsg = ex.Message
            Write2Log("TraceConnected: " & ex.ToString, False, -1, True, "", Nothing)
            Return -1
        Finally
            ' Unlike the two upstream traces, this entry log is gated by ProgDebugLevel rather
            ' than WebDebug.
            If (ApConfigBasic.ProgDebugLevel And debugLevel.DebugEntry) = debugLevel.DebugEntry Then Write2Log("TraceConnected:", False, t1, True, "", Nothing)
        End Try
    End Function

End Class
