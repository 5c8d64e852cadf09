' Helper routines for tracing a stream network upstream and turning the result into line geometry,
' plus two point utilities used around that trace. getHucIndex finds the polygon containing a
' point, and doProjection reprojects a point. TraceUpstream1 starts from an edge feature and fills
' element-ID enumerations with the traced junctions and edges; it may replace the edge set with a
' shortest upstream path and signals that through bMissInitialEdge. GetNetFeaturesForNHDTrace
' turns those element IDs into feature OIDs of one class, keyed from 1 instead of 0 when that flag
' is set. GetTracePolylines fetches the lines for those OIDs and cuts any line that meets the
' point at its nearest location through SplitPolyline. Most failures are logged through Write2Log
' and returned as empty, Nothing or -1 results instead of being raised.
Option Explicit On
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class ApConfigImpact
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig

    ''' <summary>
    ''' Find HUC Index according to a single point
    ''' </summary>
    ''' <param name="pPoint">IPoint for query</param>
    ''' <param name="fcHucPoly">HUC layer</param>
    ''' <param name="intFieldIndex">Field index = -1 because of OID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getHucIndex(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal fcHucPoly As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal intFieldIndex As Integer) As String
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim spatialfilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = Nothing
        Dim pPointClone As ESRI.ArcGIS.Geometry.IPoint = Nothing
        Dim lDateTime As Long = Date.Now.Ticks
        Try
            ' Only X and Y are copied into a fresh point, so the query geometry has no spatial
            ' reference or Z/M values of its own. The caller's point is never handed to the
            ' filter, and the copy can be released in Finally without affecting the caller.
            pPointClone = New ESRI.ArcGIS.Geometry.Point
            pPointClone.X = pPoint.X
            pPointClone.Y = pPoint.Y
            spatialfilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            spatialfilter.Geometry = pPointClone
            spatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            spatialfilter.GeometryField = fcHucPoly.ShapeFieldName
            ' Intersects on the shape field means a point on a shared boundary can match more than
            ' one polygon; only the first row the cursor returns is used.
            pFeatureCursor = fcHucPoly.Search(spatialfilter, False)
            pFeature = pFeatureCursor.NextFeature
            If pFeature Is Nothing Then
                Return ""
            Else
                ' Value(intFieldIndex) is converted implicitly to String. An empty result set also
                ' gives an empty string, which callers cannot tell apart from the error case.
                Return pFeature.Value(intFieldIndex)
            End If

        Catch ex As Exception
            getHucIndex = ""
            Write2Log("getHucIndex: " & ex.ToString, True, lDateTime, True, "", Nothing)
        Finally
            If spatialfilter IsNot Nothing Then
                Marshal.ReleaseComObject(spatialfilter)
                spatialfilter = Nothing
            End If
            If pFeatureCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pPointClone IsNot Nothing Then
                Marshal.ReleaseComObject(pPointClone)
                pPointClone = Nothing
            End If
            If pFeature IsNot Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            ' Bit 1 of WebDebug enables an exit log entry that carries the start tick taken on
            ' entry.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                Write2Log("getHucIndex: ", False, lDateTime, True, "", Nothing)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Projection method extracted coding from gcc
    ''' </summary>
    ''' <param name="ppoint">Project point</param>
    ''' <param name="ipToSpRef">To spatial reference</param>
    ''' <param name="ipFromSpRef">From spatial reference</param>
    ''' <param name="FromProjText">Or from projection text</param>
    ''' <param name="FromProjFileName">Or from *.prj file</param>
    ''' <returns></returns>
    ''' <remarks>IPoint</remarks>
    Public Shared Function doProjection(ByVal ppoint As ESRI.ArcGIS.Geometry.IPoint, ByVal ipToSpRef As ESRI.ArcGIS.Geometry.ISpatialReference, Optional ByVal ipFromSpRef As  _
        ESRI.ArcGIS.Geometry.ISpatialReference2 = Nothing, Optional ByVal FromProjText As String = "", Optional ByVal FromProjFileName As String = "") As ESRI.ArcGIS.Geometry.IPoint
        Dim pProjectedGeo As ESRI.ArcGIS.Geometry.IGeometry = Nothing
        Try
            ' The source reference is resolved in a fixed order: the ipFromSpRef argument, then
            ' the PRJ text, then FromProjFileName as given, then FromProjFileName appended to
            ' AppPath(). The first one that yields a reference is used.
            If ipFromSpRef Is Nothing Then
                Dim pSpRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
                If FromProjText <> "" Then ipFromSpRef = pSpRefFact.CreateESRISpatialReferenceFromPRJ(FromProjText)
                If ipFromSpRef Is Nothing Then
                    Dim blShpFn As Boolean
                    If ApConfigBasic.fileExist(FromProjFileName) Then
                        blShpFn = True
                    Else
                        ' A path that does not exist as given is retried relative to the
                        ' application folder. FromProjFileName is ByVal, so the caller's string is
                        ' unchanged.
                        FromProjFileName = AppPath() & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName) Then
                            blShpFn = True
                        Else
                            blShpFn = False
                        End If
                    End If
                    If blShpFn Then
                        ipFromSpRef = pSpRefFact.CreateESRISpatialReferenceFromPRJFile(FromProjFileName)
                    End If
                End If
            End If
            ' This exception is caught just below, so with no source reference the caller gets
            ' Nothing back, never a partly built point.
            If ipFromSpRef Is Nothing Then Throw New ApplicationException("FromProjection is not defined.")
            ' A new point is built from X and Y, so the input point's own spatial reference is
            ' neither used nor altered. The resolved source reference is attached before
            ' projectGeo converts the point to ipToSpRef.
            Dim pNewPoint As New ESRI.ArcGIS.Geometry.PointClass
            pNewPoint.PutCoords(ppoint.X, ppoint.Y)
            pProjectedGeo = pNewPoint
            pProjectedGeo.SpatialReference = ipFromSpRef
            pProjectedGeo = ApHydro.GeometryHelper.projectGeo(pProjectedGeo, ipToSpRef, "", "")
        Catch ex As Exception
            Write2Log("doProjection:" & ex.ToString, True, -1, True, "", Nothing)
        End Try
        ' The IGeometry from projectGeo is returned as IPoint through an implicit cast.
        Return pProjectedGeo
    End Function

    ''' <summary>
    ''' To be solved for large network. Query ajdance unit also
    ''' </summary>
    ''' <param name="pGeoNet">IGeometricNetwork</param>
    ''' <param name="lUserClassID">FeatureClass ID</param>
    ''' <param name="lElementOID">Start point</param>
    ''' <param name="pMap">IMap</param>
    ''' <param name="FlowMethod">esriFlowWithAgainstDirection</param>
    ''' <param name="FlowElements">esriFlowElementsBoth</param>
    ''' <param name="dSnapDist">Snapping tolerance</param>
    ''' <param name="pJunctionEIDs">out result</param>
    ''' <param name="pEdgeEIDs">out result</param>
    ''' <param name="pEndJunctionEIDs">end junction</param>
    ''' <param name="pEndEdgeEIDs">end edge</param>
    ''' <param name="lEdgeToNodeEID">Edge to node</param>
    ''' <param name="bMissInitialEdge">Miss initial edge</param>
    ''' <returns>Collection count for junction and edge</returns>
    ''' <remarks></remarks>
    Public Shared Function TraceUpstream1(ByVal pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, ByVal lUserClassID As Integer, ByVal lElementOID As Integer, _
                                          ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal FlowMethod As ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod, _
                                          ByVal FlowElements As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements, ByVal dSnapDist As Double, _
                                          ByRef pJunctionEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID, ByRef pEdgeEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID, _
                                          Optional ByRef pEndJunctionEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing, _
                                          Optional ByRef pEndEdgeEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID = Nothing, _
                                          Optional ByVal lEdgeToNodeEID As Integer = -1, Optional ByRef bMissInitialEdge As Boolean = False) As Long
        Dim lDateTimer As Long = Date.Now.Ticks
        ' a and b receive the feature OID and sub-ID from each QueryIDs call and are reused for
        ' every flag built below.
        Dim a, b As Long
        Dim iCount As Integer

        Dim pNetwork As ESRI.ArcGIS.Geodatabase.INetwork
        Dim pTraceFlowSolver As ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolver
        Dim pTraceFlowSolverGEN As ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolverGEN
        ' Arrays declared with upper bound 1 hold two slots. pFlagJ uses both, as the source and
        ' end junction of a path, while pFlagE only uses slot 0.
        Dim pFlagE(1) As ESRI.ArcGIS.NetworkAnalysis.IEdgeFlag
        Dim pFlagJ(1) As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
        Dim pEdgeFlag, pJuncFlag As INetFlag
        Dim pNetElements As ESRI.ArcGIS.Geodatabase.INetElements

        Dim lEID As Integer = 0
        Dim pPathJunctionEIDs As ESRI.ArcGIS.Geodatabase.IEnumNetEID

        Try
            pNetwork = pGeoNet.Network
            pTraceFlowSolver = New ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver
            CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNetwork
            pNetElements = pNetwork

            If (ApConfigBasic.WebDebug And 2) = 2 Then
                Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)
            End If

            ' A result of 0 or less means the feature is not found as an edge. In that case no
            ' trace runs, the function returns 0, and the output enumerations are left as passed.
            lEID = pNetElements.GetEID(lUserClassID, lElementOID, -1, esriElementType.esriETEdge)
            If (ApConfigBasic.WebDebug And 2) = 2 Then
                Write2Log("Trace upstream1: edge lEID = " & lEID, False, -1, True, "", Nothing)
            End If
            If lEID > 0 Then
                ' QueryIDs writes back through all three ByRef arguments. lUserClassID is
                ' overwritten with the class reported for the element, and a and b become the OID
                ' and sub-ID the edge flag needs.
                pNetElements.QueryIDs(lEID, esriElementType.esriETEdge, lUserClassID, a, b)
                pEdgeFlag = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlag
                pEdgeFlag.UserClassID = lUserClassID
                pEdgeFlag.UserID = a
                pEdgeFlag.UserSubID = b
                pEdgeFlag.Label = "Edge"
                'set flag
                pFlagE(0) = pEdgeFlag
                pTraceFlowSolver.PutEdgeOrigins(1, pFlagE(0))
            Else
                Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
            End If
            If lEID > 0 Then
                ' The first trace fills pJunctionEIDs and pEdgeEIDs with every element reached
                ' from the edge flag, using the caller's flow method and element kinds.
                pTraceFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)
                ' A path search follows only for upstream traces given a junction EID in
                ' lEdgeToNodeEID. FindFlowEndElements collects the ends of the upstream trace, and
                ' their junctions become the candidate path targets.
                If FlowMethod = esriFlowMethod.esriFMUpstream AndAlso lEdgeToNodeEID > -1 Then
                    pTraceFlowSolver.FindFlowEndElements(FlowMethod, esriFlowElements.esriFEJunctionsAndEdges, pEndJunctionEIDs, pEndEdgeEIDs)
                    Dim EdgeFlags(0) As Object

                    If pEndJunctionEIDs.Count >= 1 Then
                        pNetwork = pGeoNet.Network
                        Dim pNetSchema As ESRI.ArcGIS.Geodatabase.INetSchema = pNetwork
                        ' A fresh solver is built for the path search, so the edge origin set on
                        ' the first solver does not carry over; only junction origins are used
                        ' from here on.
                        pTraceFlowSolver = New ESRI.ArcGIS.NetworkAnalysis.TraceFlowSolver
                        pTraceFlowSolverGEN = pTraceFlowSolver  'cast to GEN solver
                        CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNetwork
                        pNetElements = pNetwork
                        Dim iWeightCount As Integer = pNetSchema.WeightCount
                        ' With one network weight, that weight is used; with several, the one
                        ' named DivergenceFlag is used. The same weight filters edges in both
                        ' directions, with a range whose low and high are both 2, and the applyNot
                        ' argument of SetFilterType is True.
                        If iWeightCount > 0 Then
                            Dim LowHighValues(0) As Object
                            Dim pNetWeight As INetWeight
                            Dim pNetSolverWeights As INetSolverWeightsGEN
                            If iWeightCount = 1 Then
                                pNetWeight = pNetSchema.Weight(0)
                            ElseIf iWeightCount > 1 Then
                                pNetWeight = pNetSchema.WeightByName("DivergenceFlag")
                            End If
                            pNetSolverWeights = pTraceFlowSolver
                            pNetSolverWeights.FromToEdgeFilterWeight = pNetWeight
                            pNetSolverWeights.ToFromEdgeFilterWeight = pNetWeight
                            pNetSolverWeights.SetFilterType(esriElementType.esriETEdge, esriWeightFilterType.esriWFRange, True)
                            LowHighValues(0) = 2
                            pNetSolverWeights.SetFilterRanges(esriElementType.esriETEdge, LowHighValues, LowHighValues)
                        End If

                        'Find begin point
                        Dim lUpStreamPoint_EID As Long = pEndJunctionEIDs.Next

                        ' lEdgeToNodeEID is read as a junction element. Its OID and sub-ID form
                        ' the fixed source flag in slot 0, which every path attempt reuses.
                        pNetElements.QueryIDs(lEdgeToNodeEID, esriElementType.esriETJunction, lUserClassID, a, b)

                        Dim pUpStrtPntGeo As ESRI.ArcGIS.Geometry.IPoint = GetNetworkFeatureClass(pGeoNet, lUserClassID).GetFeature(a).ShapeCopy

                        Dim increased As Integer
                        Dim iEndIndex As Integer = 0
                        pJuncFlag = New JunctionFlagClass

                        pJuncFlag.UserClassID = lUserClassID
                        pJuncFlag.UserID = a
                        pJuncFlag.UserSubID = b

                        pJuncFlag.Label = "Source Junction"

                        pFlagJ(0) = pJuncFlag
                        ' Each pass pairs the source flag with the next end junction and solves an
                        ' upstream minimum-sum path. The loop stops at the first path containing
                        ' any edge, or once every end junction has been tried; if none succeeds,
                        ' pEdgeEIDs holds the last, edgeless result. Example: with three end
                        ' junctions where only the second gives edges, two paths are solved.
                        Do Until iEndIndex = pEndJunctionEIDs.Count Or increased > 0
                            pNetElements.QueryIDs(lUpStreamPoint_EID, esriElementType.esriETJunction, lUserClassID, a, b)

                            pJuncFlag = New JunctionFlagClass
                            pJuncFlag.UserClassID = lUserClassID
                            pJuncFlag.UserID = a
                            pJuncFlag.UserSubID = b

                            pJuncFlag.Label = "End Junction"
                            pFlagJ(1) = pJuncFlag

                            pTraceFlowSolverGEN.PutJunctionOrigins(pFlagJ)
                            iCount = 1

                            ' FindPath replaces the pEdgeEIDs from the first trace with the path's
                            ' edges. The path junctions go to pPathJunctionEIDs, so pJunctionEIDs
                            ' keeps the full trace's junctions.
                            pTraceFlowSolverGEN.FindPath(esriFlowMethod.esriFMUpstream, esriShortestPathObjFn.esriSPObjFnMinSum, pPathJunctionEIDs, pEdgeEIDs, iCount, EdgeFlags)
                            ' bMissInitialEdge is set as soon as a path is attempted, even when
                            ' that path finds no edges. GetNetFeaturesForNHDTrace takes a flag of
                            ' the same name that starts its keys at 1.
                            bMissInitialEdge = True
                            increased = pEdgeEIDs.Count
                            iEndIndex += 1

                            lUpStreamPoint_EID = pEndJunctionEIDs.Next
                        Loop

                    End If
                End If

                ' The return value is the junction count plus the edge count of whatever the
                ' enumerations now hold. After a path search this combines trace junctions with
                ' path edges. A return of -1 marks an exception.
                If pJunctionEIDs IsNot Nothing Then
                    iCount = pJunctionEIDs.Count
                Else
                    iCount = 0
                End If
                If pEdgeEIDs IsNot Nothing Then
                    iCount += pEdgeEIDs.Count
                End If

            End If

        Catch ex As Exception
            Write2Log("TraceUpstream1: " & ex.ToString, False, -1, True, "", Nothing)
            iCount = -1
        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                Write2Log("TraceUpstream1: ", False, lDateTimer, True, "", Nothing)
            End If
        End Try
        Return iCount
    End Function

    ''' <summary>
    ''' Get traced polylines refering to a point, feature class, and OID array
    ''' </summary>
    ''' <param name="pPoint">Point position for splitting line, not for query</param>
    ''' <param name="pFC">Feature Class</param>
    ''' <param name="lOIDs">OID list</param>
    ''' <param name="ApplyBuffer">Apply buffer for pPoint to create in envelop to selection like NHD line</param>
    ''' <param name="SplitFirstLine">Split the Polyline by pPoint</param>
    ''' <returns></returns>
    ''' <remarks>Hashtable: Key: OID     Value: IPolyline geometry</remarks>
    Public Shared Function GetTracePolylines(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal lOIDs As List(Of Long), _
                                             Optional ByVal ApplyBuffer As Boolean = False, Optional ByVal SplitFirstLine As Boolean = True) As Hashtable
        Dim pIPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim iOID As Long
        Dim dResolution As Double = 0
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pBuffer As ESRI.ArcGIS.Geometry.IGeometry
        Dim pRopPoint As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim rstTable As New Hashtable
        Dim pPolyLine As ESRI.ArcGIS.Geometry.IPolyline

        ' With ApplyBuffer, the point is widened into a buffer whose radius is one eightieth of
        ' the length of the first listed line with a non-empty shape; e.g. a 4,000-unit line gives
        ' a 50-unit radius. Lines that cannot be read are skipped, and if none yields a length the
        ' radius stays 0.
        If ApplyBuffer = True Then
            Try
                For Each iOID In lOIDs
                    Try
                        pFeature = pFC.GetFeature(iOID)
                        If pFeature IsNot Nothing Then
                            If Not pFeature.Shape.IsEmpty Then
                                pIPolyline = pFeature.Shape
                                dResolution = pIPolyline.Length / 80
                            End If
                        End If

                        If dResolution > 0 Then Exit For

                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
                dResolution = 0
            End Try
            ' This Buffer call sits outside both Try blocks, so a failure here propagates to the
            ' caller.
            pBuffer = CType(pPoint, ESRI.ArcGIS.Geometry.ITopologicalOperator).Buffer(dResolution) ' as filter for query
        Else
            ' Without a buffer the point itself is the test geometry, so a line must pass exactly
            ' through it to be split.
            pBuffer = pPoint
        End If

        pRopPoint = pBuffer

        ' Each split gets a polyline of its own, passed ByRef to it.
        pPolyLine = New ESRI.ArcGIS.Geometry.Polyline
        ' Each OID is handled in its own Try, so a bad feature is logged and left out of the table
        ' while the rest still load.
        For Each iOID In lOIDs
            Try

                pFeature = pFC.GetFeature(iOID)
                If pFeature IsNot Nothing Then
                    If Not pFeature.Shape.IsEmpty Then
                        ' ShapeCopy keeps the feature's stored shape unchanged by the split.
                        pIPolyline = pFeature.ShapeCopy
                        If Not SplitFirstLine Then
                            HashtableAddValue(rstTable, iOID, pIPolyline, True)
                        Else
                            ' Every line that the test geometry touches is split, not only the
                            ' first in the list; lines it misses are stored whole.
                            If pRopPoint.Disjoint(pIPolyline) Then
                                HashtableAddValue(rstTable, iOID, pIPolyline, True)
                            Else
                                pPolyLine = New ESRI.ArcGIS.Geometry.Polyline
                                ' SplitPolyline's return value, the part up to the split point,
                                ' only replaces the local pIPolyline. The table receives
                                ' pPolyLine, which SplitPolyline fills with the part from the
                                ' split point onward.
                                If SplitFirstLine Then pIPolyline = SplitPolyline(pIPolyline, pPoint, pPolyLine) Else pPolyLine = pIPolyline
                                HashtableAddValue(rstTable, iOID, pPolyLine, True)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                Write2Log("GetTracePolyline: " & ex.ToString, False, -1, True, "", Nothing)
            End Try
        Next

        ' Keys are the OIDs as given. Features that are missing, empty or fail are absent from the
        ' table, and an empty list gives an empty table.
        Return rstTable


    End Function

    ''' <summary>
    ''' Split polyline by certain tolerance
    ''' </summary>
    ''' <param name="pPolyLine">Geometry</param>
    ''' <param name="pPoint">Selection point</param>
    ''' <param name="pLine2">Splitted polyline</param>
    ''' <returns>Splitted polyline</returns>
    ''' <remarks>Splitting process by IProximityOperator</remarks>
    Public Shared Function SplitPolyline(ByVal pPolyLine As ESRI.ArcGIS.Geometry.IPolyline, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef pLine2 As ESRI.ArcGIS.Geometry.IPolyline) As ESRI.ArcGIS.Geometry.IPolyline
        Dim pNewPolyline As ESRI.ArcGIS.Geometry.IPolyline
        pNewPolyline = New ESRI.ArcGIS.Geometry.Polyline
        Dim pNewPointCollection As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pReturnPointCollection As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pPointCollection As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pPoint2 As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointToAdd As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointToAdd2 As ESRI.ArcGIS.Geometry.IPoint
        Dim pQueryPart As Double
        Dim pHitDis, pDistAlong As Double
        Dim bRightSide As Boolean

        Try
            pPointToAdd2 = New ESRI.ArcGIS.Geometry.Point
            ' In this call the fifth argument receives the distance along the curve and the sixth
            ' the distance from it. With asRatio True, pHitDis therefore holds the split position
            ' as a fraction of the length, and pPoint is replaced by the nearest point on the
            ' line. Example: a point beside the middle of a 100-unit line gives pHitDis 0.5 and a
            ' split point at 50 units.
            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pPointToAdd2, pHitDis, pDistAlong, bRightSide)
            pPoint = pPointToAdd2

            pReturnPointCollection = pPolyLine
            ' Points are appended to whatever pLine2 already holds, so callers pass a new, empty
            ' polyline; if Nothing is passed, one is created here.
            If pLine2 Is Nothing Then pLine2 = New ESRI.ArcGIS.Geometry.Polyline
            pPointCollection = pLine2
            pNewPointCollection = pNewPolyline
            Dim lCount As Integer = pReturnPointCollection.PointCount
            Dim lc As Integer
            Dim bPointNotAdded As Boolean = False
            pPointToAdd = New ESRI.ArcGIS.Geometry.Point

            ' Vertices are walked in order, and each is placed by its own fractional position.
            ' Those at or before the split fraction go to the first part. The first vertex beyond
            ' it closes that part with the split point and opens pLine2 with the split point and
            ' itself; all later vertices go to pLine2. Example: vertices at 0, 0.3, 0.7 and 1.0
            ' with a split at 0.5 give [0, 0.3, split] and [split, 0.7, 1.0].
            For lc = 0 To lCount - 1
                Try
                    pPoint2 = pReturnPointCollection.Point(lc)
                    If Not bPointNotAdded Then
                        pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint2, True, pPointToAdd, pQueryPart, pDistAlong, bRightSide)
                        ' If the split falls on the last vertex or the point lies past the end, no
                        ' vertex exceeds the fraction. The whole line then stays in the first
                        ' part, and pLine2 receives no points.
                        If pQueryPart <= pHitDis Then 'this point is in pre-split line
                            pNewPointCollection.AddPoint(pPoint2)
                        Else
                            pNewPointCollection.AddPoint(pPoint) 'split point
                            pPointCollection.AddPoint(pPoint)
                            pPointCollection.AddPoint(pPoint2)
                            bPointNotAdded = True
                        End If
                    Else
                        pPointCollection.AddPoint(pPoint2)
                    End If
                Catch ex As Exception
                    ' A vertex that fails is logged and skipped, so the parts can have fewer
                    ' vertices than the input without any error reaching the caller.
                    Write2Log("SplitPolyline: " & ex.ToString, False, -1, True, "", Nothing)
                End Try
            Next

        Catch ex As Exception
            Write2Log("SplitPolyline: " & ex.ToString, False, -1, True, "", Nothing)
        End Try
        ' The first part is returned even after an error, in which case it may be empty.
        Return pNewPolyline

    End Function

    ''' <summary>
    ''' Get FeatureClass from geometric network
    ''' </summary>
    ''' <param name="pGeometricNetWork">IGeometricNetwork</param>
    ''' <param name="lFeatureClassID">Feature class OID</param>
    ''' <returns>IFeatureClass</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNetworkFeatureClass(ByVal pGeometricNetWork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, ByVal lFeatureClassID As Long) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pEnumFC As ESRI.ArcGIS.Geodatabase.IEnumFeatureClass
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim bFound As Boolean = False

        Try
            ' Classes are searched in a fixed order: simple junctions, then simple edges, then
            ' complex edges. The first class whose FeatureClassID matches is returned.
            pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFC.Reset()
            pFC = pEnumFC.Next
            While pFC IsNot Nothing
                If pFC.FeatureClassID = lFeatureClassID Then
                    bFound = True
                    Exit While
                End If
                pFC = pEnumFC.Next
            End While

            ' if not found in simple junction features, check in the simple edge features
            If (Not bFound) Then
                pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFC.Reset()
                pFC = pEnumFC.Next
                While pFC IsNot Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFound = True
                        Exit While
                    End If
                    pFC = pEnumFC.Next
                End While
            End If

            ' if not found in simple junction or simple edge features, check in the complex edge features
            If (Not bFound) Then
                pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFC.Reset()
                pFC = pEnumFC.Next
                While pFC IsNot Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFound = True
                        Exit While
                    End If
                    pFC = pEnumFC.Next
                End While
            End If
        Catch ex As Exception
            pFC = Nothing
        End Try
        ' When no class matches, the last Next leaves pFC as Nothing, so Nothing is returned both
        ' for an unknown ID and for an error.
        Return pFC
    End Function

    ''' <summary>
    ''' Get all features from nhd classic HU8 data set
    ''' </summary>
    ''' <param name="pGeoNet">IGeometricNetwork</param>
    ''' <param name="pEnumNetEID">Collection of OID</param>
    ''' <param name="pFeatureClass">Certain feature class only</param>
    ''' <param name="bIsJunction">Is Junction</param>
    ''' <param name="bMissInitialEdge">Miss initial edge</param>
    ''' <returns>Hashtable: Key: Run  Value: MSD</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNetFeaturesForNHDTrace(ByVal pGeoNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, _
                                                     ByVal pEnumNetEID As ESRI.ArcGIS.Geodatabase.IEnumNetEID, _
                                                     ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                                     ByVal bIsJunction As Boolean, _
                                                     Optional ByVal bMissInitialEdge As Boolean = False) As Hashtable
        Dim pNetElements As ESRI.ArcGIS.Geodatabase.INetElements
        Dim i As Long
        Dim lTempEID As Long
        Dim lClassID As Integer
        Dim lUserClass, lUserID, lUserSubID As Long
        Dim rst As New Hashtable

        Try
            ' Casting the network to INetElements gives access to QueryIDs, which turns element
            ' IDs back into class and feature IDs.
            pNetElements = pGeoNet.Network

            i = 0
            ' Reading starts from the enumerator's current position with no Reset, so an
            ' enumerator that has already been advanced yields only its remaining EIDs. An EID of
            ' 0 ends the loop.
            lTempEID = pEnumNetEID.Next()
            lClassID = pFeatureClass.FeatureClassID

            ' When bMissInitialEdge is set, the key counter starts at 1 rather than 0, leaving key
            ' "0" unused.
            If bMissInitialEdge = True Then
                i = 1
            End If
            While lTempEID <> 0
                ' bIsJunction must match the kind of EIDs in the enumeration, since QueryIDs is
                ' asked for that element type.
                If bIsJunction Then
                    pNetElements.QueryIDs(lTempEID, esriElementType.esriETJunction, lUserClass, lUserID, lUserSubID)
                Else
                    pNetElements.QueryIDs(lTempEID, esriElementType.esriETEdge, lUserClass, lUserID, lUserSubID)
                End If


                ' Elements of other classes are skipped without using up a key, so keys stay
                ' consecutive. Example: EIDs resolving to classes A, B, A, with pFeatureClass as A
                ' and the flag clear, give keys "0" and "1" holding the two A feature OIDs.
                If lUserClass = lClassID Then
                    HashtableAddValue(rst, CStr(i), lUserID, False)
                    i = i + 1
                End If
                lTempEID = pEnumNetEID.Next()
            End While


        Catch ex As Exception
            Write2Log("GetNetFeatures:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            ' On every call, including failed ones, Finally releases the COM reference to the
            ' network interface and forces a garbage collection. On error the table holds whatever
            ' was added before the failure.
            If pNetElements IsNot Nothing Then
                Marshal.ReleaseComObject(pNetElements)
                pNetElements = Nothing
            End If
            GC.Collect()
        End Try
        Return rst
    End Function


End Class
