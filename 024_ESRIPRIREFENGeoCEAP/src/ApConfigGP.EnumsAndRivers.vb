' Holds ApConfigGP's shared enumerations, its geometry and tracing helpers, and a subclass of
' string constants for the GeoCEAP model. Line2River chooses, from candidate river features, the
' one whose end point projects nearest the start of a cost line. It then finds where the cost line
' meets that river and trims the line there through SplitPolylineAtPoint, which splits a polyline
' in place and copies out its two parts. GetIntersectPoints tests one line's vertices against
' another line or its buffer. GetUpstreamIds walks a feature class recursively through two key
' fields, collecting object IDs into a list the caller owns.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigGP : Inherits ApConfig
#Region "Enums"
    ''' <summary>
    ''' Plain codes 0 to 2, not flags.
    ''' </summary>
    Public Enum MsgType
        INFO = 0
        WARNING = 1
        ERR = 2
    End Enum

    ''' <summary>
    ''' valued bitwise OR'd values (starts at 1)
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TraceType
        Upstream = 1
        Downstream = 2
        ''' <summary>
        ''' Both equals Upstream Or Downstream (1 Or 2 = 3), so a bitwise And with either direction
        ''' tells whether that direction is included.
        ''' </summary>
        Both = 3
    End Enum

    ''' <summary>
    ''' allow bitwise OR'd values (starts at 1)
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum RiverQC
        ''' <summary>
        ''' Each value is a distinct power of two so checks combine into one mask; for example
        ''' VerticesWithinCell Or LinesParallelOrX gives 5, and 5 And 4 is nonzero, so the
        ''' parallel/crossing check is set.
        ''' </summary>
        VerticesWithinCell = 1
        SegmentLTCellSize = 2
        LinesParallelOrX = 4
        OutletLinesTooShort = 8
        StreamsCloseToEdge = 16
    End Enum

    Public Enum RiverOrderType As Integer
        ''' <summary>
        ''' No explicit values, so PU_Order is 0, Strahler 1 and Shreve 2; unlike the enums above
        ''' this one starts at zero.
        ''' </summary>
        PU_Order
        Strahler
        Shreve
    End Enum

#Region "SummaryTables"
    ''' <summary>
    ''' Derived from GP.SummaryStatistics Enum
    ''' </summary>
    ''' <remarks>protecting from serialization by not starting with index of zero</remarks>
    Enum ApSummarizeOperation As Integer
        ''' <summary>
        ''' Values run 1 to 9 in sequence and are separate codes, not bit flags, so they cannot be
        ''' OR'd together meaningfully.
        ''' </summary>
        ApSum = 1
        ApMin = 2
        ApMax = 3
        ApAverage = 4
        ApCount = 5
        ApMedian = 6
        ApMode = 7
        ApStandardDeviation = 8
        ApWeightedAverage = 9
    End Enum
#End Region
#End Region

#Region "Scratch Layers"

#End Region

#Region "Shared - General"
    ''' <summary>
    ''' Returns the part of the cost line from its start up to its first crossing with the chosen
    ''' river, or Nothing when no river feature was chosen; the chosen feature and crossing point
    ''' come back through pFeatureRiver and pPointIntersect. If no intersection collection is
    ''' returned for the river, the whole cloned cost line comes back untrimmed.
    ''' </summary>
    Private Shared Function Line2River(ByVal lFeatures As List(Of IFeature), _
                                       ByVal pLineCost As IPolyline, _
                                       ByRef pPointIntersect As IPoint, _
                                       ByRef pFeatureRiver As IFeature, _
                                       Optional ByVal dBufDist As Double = 0.0) As IPolyline

        Dim pPolyline As IPolyline
        Dim pClone As IClone = pLineCost
        ' Working on a clone keeps the caller's pLineCost unchanged, since SplitPolylineAtPoint
        ' splits the polyline it is given in place.
        Dim pPolylineCostBnd As IPolyline = pClone.Clone
        Dim pRelOp As IRelationalOperator = pPolylineCostBnd
        Dim pTopoOp As ITopologicalOperator = pPolylineCostBnd
        Dim pPoint As IPoint
        Dim pPtColl As IPointCollection

        Dim i As Integer
        Dim pGeom As IGeometry

        If dBufDist > 0.0 Then
            pGeom = pTopoOp.Buffer(dBufDist)
            pRelOp = pGeom
        End If

        Dim pFeature As IFeature
        Dim pPoint2 As IPoint
        Dim dVal As Double
        Dim dDistAlongCurve As Double
        Dim dDistFromCurve As Double
        Dim bOffsetToRigth As Boolean

        ' Starts at the largest Double so the first candidate always becomes the current minimum.
        Dim dMinVal As Double = Double.MaxValue

        ' pFeatureRiver is not reset here, so with an empty list the result depends on what the
        ' caller passed in it.
        For Each pFeature In lFeatures
            pPolyline = pFeature.ShapeCopy
            pPoint = New Point
            ' QueryToPoint gives the end point of the feature's polyline; with asRatio False the
            ' distance along the cost line is in map units. Example: ends projecting at 120 and 45
            ' along the cost line select the second feature.
            pPolyline.QueryToPoint(pPoint)
            pPoint2 = New Point
            pPolylineCostBnd.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                                   pPoint, False, pPoint2, _
                                                   dDistAlongCurve, dDistFromCurve, bOffsetToRigth)
            ' Strict less-than keeps the earlier feature in the list when two tie.
            If dDistAlongCurve < dMinVal Then
                dMinVal = dDistAlongCurve
                pFeatureRiver = pFeature ' this keeps the selected feature
            End If
        Next

        If pFeatureRiver IsNot Nothing Then
            pPolyline = pFeatureRiver.ShapeCopy
            pPtColl = ESRI.PRIREFEN.ApHydro.ArcHydroOp.PolylineIntersects(pPolylineCostBnd, pPolyline)

            If pPtColl IsNot Nothing Then
                ' We are just interested in the first intersection point for now

                dMinVal = Double.MaxValue
                ' Each intersection point is projected onto the cost line and the one with the
                ' smallest distance from the line's start wins, which is the crossing met first
                ' when walking the cost line from its start.
                For i = 0 To pPtColl.PointCount - 1

                    pPoint = pPtColl.Point(i)
                    pPoint2 = New Point
                    pPolylineCostBnd.QueryPointAndDistance( _
                                      esriSegmentExtension.esriNoExtension, _
                                      pPoint, _
                                      False, pPoint2, _
                                      dDistAlongCurve, dDistFromCurve, bOffsetToRigth)
                    If dDistAlongCurve < dMinVal Then
                        dMinVal = dDistAlongCurve
                        pClone = pPoint2
                        ' The copy handed back is the projected point lying on the cost line, not
                        ' the raw intersection point.
                        pPointIntersect = CType(pClone.Clone, IPoint)
                    End If

                Next

                ' the cost line is broken at the intersection point
                Dim pLineFrom As IPolyline = Nothing
                Dim pLineTo As IPolyline = Nothing
                Call SplitPolylineAtPoint(pPolylineCostBnd, pPointIntersect, pLineFrom, pLineTo)
                ' Only the part before the crossing is kept; pLineTo is dropped.
                pPolylineCostBnd = pLineFrom

            End If
        Else
            pPolylineCostBnd = Nothing
        End If

        Return pPolylineCostBnd

    End Function


#Region "Shared - Line functions"
    ''' <summary>
    ''' Returns intersecting point(s) 
    ''' </summary>
    ''' <param name="pPolyLine1">first line </param>
    ''' <param name="pPolyLine2">second line</param>
    ''' <param name="bOnlyOne">return first encountered point</param>
    ''' <param name="dBufDist">0 - no buffer</param>
    ''' <returns></returns>
    Private Shared Function GetIntersectPoints(ByVal pPolyLine1 As ESRI.ArcGIS.Geometry.IPolyline, _
                                        ByVal pPolyLine2 As ESRI.ArcGIS.Geometry.IPolyline, _
                                        ByVal bOnlyOne As Boolean, _
                                        Optional ByVal dBufDist As Double = -1.0) As ESRI.ArcGIS.Geometry.IPointCollection

        ' Collects the vertices of pPolyLine1 that touch pPolyLine2 (or its buffer); only vertices
        ' are tested, so a crossing between two vertices adds nothing.
        Dim pAllIntersectingPt As IPointCollection = New Multipoint
        Dim pPtColl As IPointCollection
        Dim pRelOper As IRelationalOperator
        Dim pPt As IPoint
        Try
            pPtColl = pPolyLine1
            Dim lCount As Integer
            Dim i As Integer

            lCount = pPtColl.PointCount

            ' A dBufDist of zero or less, including the default -1, tests against the line itself;
            ' a positive value tests against its buffer, so vertices within that distance also
            ' count.
            If dBufDist <= 0.0 Then
                pRelOper = pPolyLine2
                For i = 0 To lCount - 1
                    pPt = pPtColl.Point(i)
                    If Not pRelOper.Disjoint(pPt) Then
                        pAllIntersectingPt.AddPoint(pPt)
                        If bOnlyOne Then ' this is called for line not from a list of points/vertices
                            Exit For
                        End If
                    End If
                Next
            Else
                Dim pGeom As IGeometry
                pGeom = CType(pPolyLine2, ITopologicalOperator).Buffer(dBufDist)
                pRelOper = pGeom
                For i = 0 To lCount - 1
                    pPt = pPtColl.Point(i)
                    If Not pRelOper.Disjoint(pPt) Then
                        pAllIntersectingPt.AddPoint(pPt)
                        If bOnlyOne Then ' this is called for line not from a list of points/vertices
                            Exit For
                        End If
                    End If
                Next
            End If


        Catch ex As Exception

        End Try

        ' Exceptions are swallowed above, so the collection may be empty or hold only the points
        ' gathered before a failure.
        Return pAllIntersectingPt
    End Function

    ''' <summary>
    ''' Break a line at a near-by point passed in
    ''' </summary>
    ''' <param name="pPolyline">starting line</param>
    ''' <param name="pPointX">point to break line from</param>
    ''' <param name="pLineFrom">resulting line</param>
    ''' <param name="pLineTo">resulting line</param>
    ''' <returns>length along orginal line</returns>
    ''' <remarks>should only have two parts after split</remarks>
    Public Shared Function SplitPolylineAtPoint(ByVal pPolyline As IPolyline, _
                                         ByVal pPointX As IPoint, _
                                         ByRef pLineFrom As IPolyline, _
                                         ByRef pLineTo As IPolyline, _
                                         Optional ByRef dAway As Double = 0.0) As Double

        ' -1 marks failure; a real distance along the line is never negative, so callers can tell
        ' them apart.
        Dim dAlong As Double = 0.0
        Dim pNearPt As IPoint
        Try
            ' 3. Find the location of where we want to break the stream into the three lines
            Dim bRightSide As Boolean
            pNearPt = New Point
            ' Projects pPointX onto the line without extending it: dAlong is the distance from the
            ' line's start and dAway, returned ByRef, the offset from the line, so a point off the
            ' line splits it at its nearest location.
            pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointX, False, pNearPt, dAlong, dAway, bRightSide)

            ' 4. Break the source line at the intersection point
            Dim bHasM As Boolean
            Dim nPartNum As Integer
            Dim nSegNum As Integer
            pPolyline.SplitAtDistance(dAlong, False, True, bHasM, nPartNum, nSegNum)

            ' we should only have two parts in the stream after the proposed intersection point
            Dim pPath As IPath
            Dim pGeomColl As IGeometryCollection

            pGeomColl = pPolyline
            ' Part 0 becomes pLineFrom and part 1 pLineTo, which assumes a single-part input. If
            ' fewer than two parts exist, reading part 1 fails and the catch returns -1, with
            ' pLineFrom possibly already set.
            pPath = pGeomColl.Geometry(0)
            pLineFrom = New Polyline
            pGeomColl = pLineFrom
            pGeomColl.AddGeometry(pPath)
            ' GeometriesChanged tells the new polyline that its parts were altered through the
            ' collection interface.
            pGeomColl.GeometriesChanged()

            pGeomColl = pPolyline
            pPath = pGeomColl.Geometry(1)
            pLineTo = New Polyline
            pGeomColl = pLineTo
            pGeomColl.AddGeometry(pPath)
            pGeomColl.GeometriesChanged()

        Catch ex As Exception
            dAlong = -1.0

        End Try

        Return dAlong

    End Function

#End Region

#Region "Shared - Arrays"

#End Region

#Region "Shared - Trace Tables IDs List"
    ''' <summary>
    ''' Finds rows whose pApFieldUS field equals the key, adds each unseen row's OID to lOIDs, and
    ''' recurses with that row's pApFieldDS value as the next key. Example: key 7 matches a row with
    ''' OID 12 whose pApFieldDS value is 9, so 12 is added and the search repeats for 9. nLoops
    ''' counts every call; the result is True when the walk finishes, False on an exception or a
    ''' failed nested call.
    ''' </summary>
    Public Shared Function GetUpstreamIds( _
                    ByRef lOIDs As List(Of Integer), _
                    ByVal iDSKeyValue As Integer, _
                    ByVal pFC As IFeatureClass, _
                    ByRef pApFieldDS As ApField, ByRef pApFieldUS As ApField, _
                    ByRef nLoops As Integer) As Boolean

        Dim cursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature
        Try
            nLoops = nLoops + 1
            ' The key is an Integer, so the where clause needs no quoting.
            Dim sFilter As String = pApFieldUS.Name & "=" & CStr(iDSKeyValue)

            ' The index is cached on the ApField passed ByRef, so nested calls skip FindField; an
            ' index of 0 is looked up again each time.
            If pApFieldDS.index <= 0 Then
                pApFieldDS.index = pFC.Fields.FindField(pApFieldDS.Name)
            End If
            ' A missing field gives -1, and the function then returns without searching, leaving
            ' its result False.
            If pApFieldDS.index >= 0 Then

                Dim pQueryFilterClass As IQueryFilter = New QueryFilter
                pQueryFilterClass.WhereClause = sFilter

                cursor = pFC.Search(pQueryFilterClass, False)
                pFeature = cursor.NextFeature
                Dim iUSKeyValue As Integer
                Dim iOID As Integer
                Do Until pFeature Is Nothing


                    ' A null value in this field makes CInt throw, which ends the call with False.
                    iUSKeyValue = CInt(pFeature.Value(pApFieldDS.index))

                    iOID = pFeature.OID
                    ' The Contains check stops cycles and shared branches: a row already in lOIDs
                    ' is neither added nor followed again.
                    If Not lOIDs.Contains(iOID) Then
                        ' if not processed then
                        lOIDs.Add(pFeature.OID)
                        ' Each nested call opens its own cursor, so the recursion depth equals the
                        ' number of cursors open at once. A failed nested call makes this call
                        ' fail too.
                        If Not GetUpstreamIds(lOIDs, iUSKeyValue, pFC, pApFieldDS, pApFieldUS, nLoops) Then
                            Return False
                        End If
                    End If

                    pFeature = cursor.NextFeature()
                Loop

                GetUpstreamIds = True

            End If


        Catch ex As Exception
            GetUpstreamIds = False
        Finally
            pFeature = Nothing
            If cursor IsNot Nothing Then
                ' Finally also runs on the early Return False, so the cursor opened by this call
                ' is released on every exit path.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
            End If
            cursor = Nothing
        End Try


    End Function


#End Region

#End Region

End Class

''' <summary>
''' List of constants for GeoCEAP Model 
''' </summary>
Public Class ApConfigGeoCEAP : Inherits ApConfigGP
#Region "Constants"
    ''' <summary>
    ''' Category name. The LN_ constants below name layers and tables, the FN_ constants name
    ''' fields, and each K_..._NAME pairs with a K_..._DISPLAYNAME holding its readable label.
    ''' </summary>
    Public Const K_CAT_GEOCEAP As String = "GeoCEAP"

    Public Const LN_REACH As String = "Reach"
    Public Const LN_STRUCTURE As String = "Structure"
    Public Const LN_RESERVOIR As String = "Reservoir"
    Public Const LN_LAKEPOND As String = "LakePond"
    Public Const LN_SHRUTABLE As String = "SHRUTable"
    Public Const LN_SHRUMODTABLE As String = "SHRUModTable"
    Public Const LN_SHRUEXPANSIONTABLE As String = "SHRUExpTable"
    Public Const LN_SHRUREDUCTIONTABLE As String = "SHRUReduTable"

    Public Const LN_SOILCOMPONENTTABLE As String = "SoilComponent"
    Public Const LN_HYDRICSOILEXCLUSIONTABLE As String = "HydricExclusion"

    Public Const FN_INLETAREA As String = "INLETAREA"
    Public Const FN_OUTLETAREA As String = "OUTLETAREA"
    Public Const FN_HASSTRUCTURE As String = "HASSTRUCTURE"
    Public Const FN_ESD As String = "ESD"
    Public Const FN_PSD As String = "PSD"
    Public Const FN_ESA As String = "ESA"
    Public Const FN_PSA As String = "PSA"
    Public Const FN_EVOL As String = "EVOL"
    Public Const FN_PVOL As String = "PVOL"
    Public Const FN_PNDDA_FRA As String = "PNDDAFRA"
    Public Const FN_RESDA_FRA As String = "RESDAFRA"


    Public Const K_GENERATEREACH_NAME As String = "GenerateReach"
    Public Const K_GENERATEREACH_DISPLAYNAME As String = "Generate Reach"

    Public Const K_REACH_INLETOUTLETAREA_NAME As String = "ReachInletOutletArea"
    Public Const K_REACH_INLETOUTLETAREA_DISPLAYNAME As String = "Reach Inlet/Outlet Area"

    Public Const K_STRUCTUREMANAGEMENT_NAME As String = "StructureManagement"
    Public Const K_STRUCTUREMANAGEMENT_DISPLAYNAME As String = "Structure Management"

    Public Const K_RESERVOIRPONDCHAR_NAME As String = "ReservoirPondChar"
    Public Const K_RESERVOIRPONDCHAR_DISPLAYNAME As String = "Reservoir/Pond Characterization"

    Public Const K_SHRUEXPANSION_NAME As String = "SHRUExpansion"
    Public Const K_SHRUEXPANSION_DISPLAYNAME As String = "SHRU Expansion"

    Public Const K_PCTAREAREDUCTION_NAME As String = "PctAreaReduction"
    Public Const K_PCTAREAREDUCTION_DISPLAYNAME As String = "Percentage Area Reduction"

    Public Const K_MAXAREAREDUCTION_NAME As String = "MaxAreaReduction"
    Public Const K_MAXAREAREDUCTION_DISPLAYNAME As String = "Maximum Area Reduction"

    Public Const K_LOOKUPREDUCTION_NAME As String = "LookupReduction"
    Public Const K_LOOKUPREDUCTION_DISPLAYNAME As String = "Lookup Reduction"

    Public Const K_CONSOLIDATEROWS_NAME As String = "ConsolidateRows"
    Public Const K_CONSOLIDATEROWS_DISPLAYNAME As String = "Consolidate Rows"

    Public Const K_HYDRICSOILEXCLUSION_NAME As String = "HydricSoilExclusion"
    Public Const K_HYDRICSOILEXCLUSION_DISPLAYNAME As String = "Hydric Soil Exclusion"

#End Region


End Class
