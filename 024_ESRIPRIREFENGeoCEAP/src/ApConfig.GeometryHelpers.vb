' Shared geometry, table and reflection helpers built on ArcObjects. They join a table to a
' feature layer in memory, open datasets from path strings, filter points by a polygon, rotate
' lines and points about a pivot, build circle and rectangle polygons, read raster properties,
' dump objects as indented text, and union polygons. The methods do not call one another, apart
' from ToDescString calling itself. The only shared state is the pApProgMgr used by SetMsg, plus
' the logging calls. RotateLine and RotatePoint use the same sine/cosine convention, so the angle
' a direct RotateLine call returns can be reused to rotate further points or to undo the rotation.
' Most methods catch their own exceptions and return False, Nothing or a partial result instead of
' throwing.
Imports System.Text
Imports System.Reflection

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Partial Public Class ApConfig
    Inherits ApConfigWork
    ''' <summary>
    ''' Builds an in-memory one-to-one relationship class named "Join" that matches sLayerField on
    ''' the layer's display feature class to sTableField in the table. It then shows the join on the
    ''' layer. Failure is signalled by the False return and by the exception text placed in
    ''' exMessage, never by a thrown exception.
    ''' </summary>
    Public Shared Function JoinTableToLayer(pFeatureLayer As IGeoFeatureLayer, pTable As ITable, ByVal sLayerField As String, ByVal sTableField As String, Optional ByRef exMessage As String = "") As Boolean
        Try
            Dim pRelClass As IRelationshipClass = New MemoryRelationshipClassFactoryClass().Open("Join", pFeatureLayer.DisplayFeatureClass, sLayerField, pTable, sTableField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
            ' A left outer join keeps every feature, including those with no matching table row;
            ' their joined fields come back empty.
            CType(pFeatureLayer, IDisplayRelationshipClass).DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)
            Return True
        Catch ex As Exception
            exMessage = ex.ToString + "," + ex.StackTrace
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens whatever dataset the path names through IGPUtilities2.OpenFromString. A GPUtilities
    ''' instance is created when none is passed, so callers opening many paths can pass one in and
    ''' reuse it. Errors are logged and Nothing is returned.
    ''' </summary>
    Public Shared Function TryToOpenTableFromString(sPathToTable As String, Optional gpUtilities As IGPUtilities2 = Nothing) As ITable
        TryToOpenTableFromString = Nothing
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilitiesClass
            TryToOpenTableFromString = gpUtilities.OpenFromString(sPathToTable)
        Catch ex As Exception
            Write2Log("TryToOpenTableFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Works like TryToOpenTableFromString, except that the opened dataset must cast to
    ''' IFeatureClass. A path naming a plain table fails the cast, is logged, and gives Nothing. The
    ''' feature class is returned typed as ITable.
    ''' </summary>
    Public Shared Function TryToOpenFeatureClassFromString(sPathToFC As String, Optional gpUtilities As IGPUtilities2 = Nothing) As ITable
        TryToOpenFeatureClassFromString = Nothing
        Dim pFClass As IFeatureClass = Nothing
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilitiesClass
            pFClass = CType(gpUtilities.OpenFromString(sPathToFC), IFeatureClass)
        Catch ex As Exception
            Write2Log("TryToOpenfCFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        ' pFClass is still Nothing when the open or the cast failed, so Nothing is returned in
        ' that case.
        Return CType(pFClass, ITable)
    End Function
    Public Shared Function GetPointsInPolygon(lPoints As List(Of IPoint), pPolygon As IGeometry, Optional bufferDist As Double = 0) As List(Of IPoint)
        '----------------------------------------------------------------------
        'Purpose: Returns those points that actually intersect the polygon
        '                     modified to take a list of points not a pointFC (not required)
        'Inputs:    lPoints (List(Of IPoint): The list of points to test
        '               pPolygon: A IGeometry Polygon to test against
        '               bufferDist: a buffer in map units to apply to pPolygon before testing
        'Returns:   A Filtered List(Of IPoint)
        'Updates:    26 Nov 2018  Internal Release
        '----------------------------------------------------------------------

        Dim PNTsInZone As IPolygon = Nothing
        Dim pPNTs_In_Polygon As List(Of IPoint) = Nothing

        ' Each point is tested with Disjoint, so a point lying exactly on the boundary counts as
        ' inside.
        Try
            ' Only a positive distance buffers the polygon; zero or a negative value tests against
            ' the polygon unchanged. A buffer that throws falls back to the unbuffered polygon
            ' instead of failing the call.
            If bufferDist > 0 Then
                'Create a buffered polygon to work with 
                'Get the points in the buffered polygon
                Try
                    PNTsInZone = CType((CType(pPolygon, ITopologicalOperator)).Buffer(bufferDist), IPolygon)
                Catch ex As Exception
                    PNTsInZone = Nothing
                End Try

            End If
            If PNTsInZone Is Nothing Then PNTsInZone = pPolygon

            Dim pRelationalOperator As IRelationalOperator = PNTsInZone

            pPNTs_In_Polygon = New List(Of IPoint)

            ' An empty lPoints runs no iterations and returns a new empty list, not lPoints
            ' itself.
            For Each pPoint In lPoints
                If pRelationalOperator.Disjoint(CType(pPoint, ESRI.ArcGIS.Geometry.IGeometry)) = False Then
                    pPNTs_In_Polygon.Add(pPoint)
                End If
            Next
        Catch ex As Exception
            ' After an error, the unfiltered input list is returned if the result list was never
            ' created or the input is empty; otherwise the points collected before the error are
            ' returned.
            If pPNTs_In_Polygon Is Nothing OrElse lPoints.Count = 0 Then pPNTs_In_Polygon = lPoints
        End Try
        Return pPNTs_In_Polygon

    End Function
    ''' <summary>
    ''' Rotates every vertex about the first vertex. In direct mode the angle comes from the
    ''' first-to-last vertex vector and is written back through sina and cosa, which turns the line
    ''' so its last vertex lies due east of the first. Reverse mode uses the sina and cosa the
    ''' caller passes in, so the values from a direct call undo the rotation. Example: (0,0)-(3,4)
    ''' gives longLine 5, sina 0.8, cosa 0.6, and the end becomes (3*0.6+4*0.8, 4*0.6-3*0.8) =
    ''' (5,0).
    ''' </summary>
    Public Shared Function RotateLine(pPolyline As IPolyline, ByRef sina As Double, ByRef cosa As Double, Optional bReverse As Boolean = False) As IPolyline
        ' rotating direct 	x' = +x*cosa + y*sina, y' = -x*sina + y*cosa
        ' rotating reverse 	x' = +x*cosa - y*sina, y' = +x*sina  + y*cosa 
        Dim dx0, dy0 As Double
        Dim pPoint0 As IPoint
        Dim pPointColl As IPointCollection
        Dim pPointCollR As IPointCollection
        Dim longLine As Double
        Dim nPts As Integer
        Dim pP As IPoint
        Dim x0, y0, x, y As Double
        Dim i As Integer
        Try

            pPointColl = CType(pPolyline, IPointCollection)
            pPoint0 = pPointColl.Point(0)
            x0 = pPoint0.X
            y0 = pPoint0.Y
            nPts = pPointColl.PointCount
            pP = pPointColl.Point(nPts - 1)
            If bReverse = False Then
                dx0 = pP.X - pPoint0.X
                dy0 = pP.Y - pPoint0.Y
                ' When the first and last vertices coincide, longLine is 0 and 0/0 makes sina and
                ' cosa NaN. Every rotated vertex after the first then becomes NaN.
                longLine = Math.Sqrt(dx0 * dx0 + dy0 * dy0)
                sina = dy0 / longLine
                cosa = dx0 / longLine
            End If

            ' The first pass stores rotated offsets relative to the pivot, so vertex 0 is always
            ' (0,0). Reverse example with sina 0.8 and cosa 0.6: (5,0) becomes (5*0.6-0, 0+5*0.8)
            ' = (3,4).
            pPointCollR = CType(New Polyline, IPointCollection)
            pPoint0 = New Point() With {.X = 0, .Y = 0}
            pPointCollR.AddPoint(pPoint0)
            For i = 1 To nPts - 1
                pP = pPointColl.Point(i)
                dx0 = pP.X - x0
                dy0 = pP.Y - y0
                If bReverse Then
                    x = dx0 * cosa - dy0 * sina
                    y = dy0 * cosa + dx0 * sina
                Else
                    x = dx0 * cosa + dy0 * sina
                    y = dy0 * cosa - dx0 * sina
                End If
                pPoint0 = New Point() With {.X = x, .Y = y}
                pPointCollR.AddPoint(pPoint0)
            Next

            ' The second pass shifts the offsets back by (x0,y0). The result has the same vertex
            ' count, and the pivot vertex keeps its original position.
            RotateLine = New Polyline
            Dim pRPoints As IPointCollection = RotateLine
            For i = 0 To nPts - 1
                pPoint0 = pPointCollR.Point(i)
                pP = New Point() With {.X = x0 + pPoint0.X, .Y = y0 + pPoint0.Y}
                pRPoints.AddPoint(pP)
            Next i


        Catch ex As Exception
            ' After an error the function returns whatever RotateLine holds: Nothing if the
            ' failure came before the result was created, otherwise a partly filled polyline.
            Write2Log("RotateLine: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Rotates one point about pPoint0 with the same formulas as RotateLine. Using the line's first
    ''' vertex as pivot and the sina and cosa from a direct RotateLine call puts the point in the
    ''' same rotated frame; bReverse maps it back. Example: pivot (0,0), point (3,4), sina 0.8, cosa
    ''' 0.6 gives (5,0) in direct mode. Any error returns Nothing.
    ''' </summary>
    Public Shared Function RotatePoint(pPoint0 As IPoint, pPoint As IPoint, ByVal sina As Double, ByVal cosa As Double, Optional bReverse As Boolean = False) As IPoint
        'rotating direct 	x' = +x*cosa + y*sina, y' = -x*sina + y*cosa
        'rotating reverse 	x' = +x*cosa - y*sina, y' = +x*sina  + y*cosa 
        Try
            Dim dx0 As Double = pPoint.X - pPoint0.X
            Dim dy0 As Double = pPoint.Y - pPoint0.Y
            Dim x, y As Double
            If bReverse Then
                'rotating reverse 	x' = +x*cosa - y*sina, y' = +x*sina  + y*cosa
                x = dx0 * cosa - dy0 * sina
                y = dy0 * cosa + dx0 * sina
            Else
                'rotating direct 	x' = +x*cosa + y*sina, y' = -x*sina + y*cosa
                x = dx0 * cosa + dy0 * sina
                y = dy0 * cosa - dx0 * sina

            End If
            ' The new point is built from X and Y only, so Z and M values of the input are not
            ' carried over.
            Return New Point() With {.X = pPoint0.X + x, .Y = pPoint0.Y + y}

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Builds a true circular polygon from a single CircularArc sweeping the full 2π around pPoint
    ''' with radius dr, rather than from vertices. The arc is placed in a ring and the ring in the
    ''' polygon before its coordinates are set. Any error returns Nothing.
    ''' </summary>
    Public Shared Function MakeCircleEq(pPoint As IPoint, dr As Double) As IPolygon
        Try
            Dim pPolygon As IPolygon = New Polygon
            ' Create a CircularArc and use it to build each ring.
            Dim pCircularArc As ICircularArc = New CircularArc
            Dim pSegment As ISegment = pCircularArc
            Dim pSegmentColl As ISegmentCollection = New Ring
            pSegmentColl.AddSegment(pSegment)

            ' Put the ring into the polygon as the exterior.
            Dim pCurve As IBezierCurve = New BezierCurve
            Dim pGeomColl As IGeometryCollection
            pGeomColl = pPolygon
            pGeomColl.AddGeometry(pSegmentColl)

            ' Define a circle for each CircularArc from point and radius.
            pCircularArc.PutCoordsByAngle(pPoint, 0, Math.PI * 2, dr)
            ' Called after the arc's coordinates are set so that the polygon refreshes its cached
            ' state from the changed part.
            pGeomColl.GeometriesChanged()
            Return pPolygon

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Approximates a circle with nPoints vertices spaced evenly counterclockwise from angle 0 (due
    ''' east), then repeats the first vertex to close the ring. Example: with the default 36, dAngle
    ''' is 10 and the vertices lie at 0°, 10° … 350°, 37 points in all. With dr 100 around (0,0),
    ''' the second vertex is about (98.48, 17.36).
    ''' </summary>
    Public Shared Function MakeCircle(pPoint As IPoint, dr As Double, Optional nPoints As Integer = 36) As IPolygon
        '----------------------------------------------------------------------
        ' 05 Oct 2018   for gaps in climate zone,    replace the MakeCircleEq function
        ' Make a Polygon Ring (circle)
        ' Point and radius define a circular arc, 2pi
        ' nPoints gives the number of vertices to use, default 36 for every 10 degrees
        '----------------------------------------------------------------------

        Dim i As Integer
        ' dAngle is a Single, so 360/nPoints is kept to single precision. For nPoints 7 that is
        ' about 51.42857.
        Dim dAngle As Single
        Dim dx, dy As Double
        Dim pPoint05 As IPoint
        Const RAD = Math.PI / 180
        Dim pPolygon As IPolygon = Nothing
        Dim pPointColl As IPointCollection
        Dim pPFP As IPoint = Nothing

        Try
            ' Fewer than three vertices cannot enclose an area, so smaller counts are raised to 3.
            If nPoints < 3 Then nPoints = 3
            pPolygon = New Polygon
            pPointColl = pPolygon

            dAngle = 360 / nPoints
            For i = 0 To nPoints - 1
                dx = dr * Math.Cos(RAD * dAngle * i)
                dy = dr * Math.Sin(RAD * dAngle * i)
                Try
                    pPoint05 = New Point() With {.X = pPoint.X + dx, .Y = pPoint.Y + dy}
                    ' A copy of the first vertex is kept so the ring can be closed after the loop.
                    ' A vertex whose creation throws is logged and skipped, leaving the ring with
                    ' fewer points.
                    If i = 0 Then pPFP = CType(CType(pPoint05, IClone).Clone, IPoint)
                    pPointColl.AddPoint((pPoint05))
                Catch ex As Exception
                    Dim sMsg As String = "MakeCircle -485" & ex.ToString
                    Write2Log(sMsg, False, -1L, True, "", Nothing)
                End Try
            Next
            pPointColl.AddPoint(pPFP)

        Catch ex As Exception
            Dim sMsg As String = "MakeCircle -489" & ex.ToString
            Write2Log(sMsg, False, -1L, True, "", Nothing)
        End Try
        ' pPolygon is returned even after a logged error, so callers may get an empty or partial
        ' polygon rather than Nothing.
        Return pPolygon

    End Function
    ''' <summary>
    ''' Sends status text to the progress manager's utility object, then calls DoEvents so the
    ''' window can repaint during long work. DoEvents also runs any other queued UI events before
    ''' returning. Without a progress manager the call does nothing.
    ''' </summary>
    Public Shared Sub SetMsg(ByVal sMsg As String)
        If IsNothing(pApProgMgr) = False Then
            pApProgMgr.pUtils.SetMsg(sMsg)
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Traces the envelope lower-left, upper-left, upper-right, lower-right and back to lower-left,
    ''' a clockwise closed ring. The same lower-left point object closes the ring; the other corners
    ''' are cloned. Example: an envelope from (0,0) to (10,5) gives (0,0), (0,5), (10,5), (10,0),
    ''' (0,0).
    ''' </summary>
    Public Shared Function ExtentToPolygon(pExt As IEnvelope) As IPolygon
        Try
            ExtentToPolygon = New Polygon
            Dim pPointColl As IPointCollection = ExtentToPolygon
            Dim pPoint As IPoint = pExt.LowerLeft
            pPointColl.AddPoint(pPoint)
            pPointColl.AddPoint(CType(pExt.UpperLeft, IClone).Clone)
            pPointColl.AddPoint(CType(pExt.UpperRight, IClone).Clone)
            pPointColl.AddPoint(CType(pExt.LowerRight, IClone).Clone)
            pPointColl.AddPoint(pPoint)
        Catch

            ' Any failure, such as pExt being Nothing, gives Nothing.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills the ByRef outputs with the X part of the mean cell size, the extent, and the
    ''' statistics of band 0. Statistics are computed first if the band has none. The result is True
    ''' only when pRasterStats ends up set. When pGeoGrid is Nothing the outputs are left alone, and
    ''' the result reflects whatever pRasterStats already held.
    ''' </summary>
    Public Shared Function GetGridProp(ByRef pGeoGrid As IGeoDataset, ByRef dCellSize As Double, ByRef pExt As IEnvelope, ByRef pRasterStats As IRasterStatistics) As Boolean
        Try


            Dim pRasterProps As IRasterProps = pGeoGrid

            If IsNothing(pRasterProps) = False Then
                ' Only the X cell size is reported; a different Y cell size is ignored.
                dCellSize = pRasterProps.MeanCellSize.X
                pExt = pRasterProps.Extent
                Dim pRasterBand As IRasterBand = CType(pGeoGrid, IRasterBandCollection).Item(0)
                Dim bStats As Boolean
                ' HasStatistics reports through its ByRef argument rather than by a return value.
                pRasterBand.HasStatistics(bStats)
                If bStats = False Then pRasterBand.ComputeStatsAndHist()
                pRasterStats = pRasterBand.Statistics
            End If
            GetGridProp = (Not pRasterStats Is Nothing)
        Catch ex As Exception
            ' Only the message is logged. dCellSize and pExt may already have been updated before
            ' the failure.
            ApConfigBasic.write2Log(",- " + ex.Message, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursive text dump. The first line is the indent, an optional "index. " prefix and
    ''' ToString. Each public property or field with a non-Nothing value follows on its own line,
    ''' one level deeper, as name=value. Values accepted by ApConfigBasic.IsTypeObject are expanded
    ''' further. Arrays get their length appended and numbered elements, collections get items
    ''' numbered from 0, and other objects are expanded unnumbered. Example: with nSpaces 2 and
    ''' iLevel 1, the header is indented 2 spaces and the members 4.
    ''' </summary>
    Public Shared Function ToDescString(InObject As Object, ByVal nSpaces As Integer, ByVal iLevel As Integer, Optional ByVal iIndex As Integer = -1) As String
        '-----------------------------------------------------------------------------------------------------------
        '   Function:       ToDescString
        '
        '   Description:    create a string of reflection information from a class instance.
        '   Parameters    : InObject    Anything
        '                   nSpaces     number of spaces per level
        '                   iLevel      level of indent
        '
        '-----------------------------------------------------------------------------------------------------------
        Dim sName As String = "", sValue As String = ""
        Dim sSubType As String = ""
        Dim bHasValue As Boolean = False
        Dim oValue As Object = Nothing
        Dim oType As MemberTypes
        sName = InObject.GetType.Name
        Dim memberInfos() As MemberInfo = InObject.GetType.GetMembers
        Dim propertyInfo As PropertyInfo
        Dim fieldInfo As FieldInfo
        Dim sPrefix As String

        Dim oStrBuilder As New StringBuilder

        Dim iCtr As Integer
        Dim sText As String  ' return value
        sPrefix = Space(nSpaces * iLevel)
        If iIndex >= 0 Then
            oStrBuilder.Append(sPrefix & CStr(iIndex) & ". " & InObject.ToString)
        Else
            oStrBuilder.Append(sPrefix & InObject.ToString)
        End If
        sPrefix = Space(nSpaces * (iLevel + 1))
        For Each memberInfo As MemberInfo In memberInfos

            sName = memberInfo.Name
            oType = memberInfo.MemberType
            If memberInfo.MemberType = MemberTypes.Property Or memberInfo.MemberType = MemberTypes.Field Then
                Try
                    oValue = Nothing
                    If memberInfo.MemberType = MemberTypes.Property Then
                        Try
                            ' Properties that need index arguments, share a name with an overload,
                            ' or throw in their getter become Nothing and are left out of the
                            ' output.
                            oValue = InObject.GetType.GetProperty(sName).GetValue(InObject, Nothing)
                        Catch
                            oValue = Nothing
                        End Try
                        If oValue IsNot Nothing Then
                            oStrBuilder.Append("" & vbNewLine & sPrefix & sName & "=" & oValue.ToString)
                        End If
                    ElseIf memberInfo.MemberType = MemberTypes.Field Then
                        Try
                            ' oValue was reset before this step, so a field that cannot be read
                            ' stays Nothing and is skipped.
                            oValue = InObject.GetType.GetField(sName).GetValue(InObject)
                        Catch
                        End Try
                        If oValue IsNot Nothing Then
                            oStrBuilder.Append("" & vbNewLine & sPrefix & sName & "=" & oValue.ToString)
                        End If
                    End If


                    If ApConfigBasic.IsTypeObject(oValue, sSubType) Then
                        If oValue IsNot Nothing Then

                            If IsArray(oValue) Then
                                ' length and the element access below are late-bound on the
                                ' Object, so they resolve at run time to the array's members.
                                Dim nObjects As Integer = oValue.length
                                oStrBuilder.Append(" " & oValue.length)
                                For iCtr = 0 To nObjects - 1
                                    sValue = ToDescString(oValue(iCtr), nSpaces, iLevel + 1, iCtr)
                                    oStrBuilder.Append("" & vbNewLine & sValue)
                                Next
                            ElseIf TypeOf (oValue) Is Collection Then
                                Dim iCtr2 = 0
                                Dim oCol As Collection = CType(oValue, Collection)
                                For Each oObj In oCol
                                    sValue = ToDescString(oObj, nSpaces, iLevel + 1, iCtr2)
                                    oStrBuilder.Append("" & vbNewLine & sValue)
                                    iCtr2 += 1
                                Next
                            ElseIf TypeOf (oValue) Is ICollection Then
                                Dim iCtr2 = 0
                                Dim lArray As ICollection = CType(oValue, ICollection)
                                For Each oObj In lArray
                                    sValue = ToDescString(oObj, nSpaces, iLevel + 1, iCtr2)
                                    oStrBuilder.Append("" & vbNewLine & sValue)
                                    iCtr2 += 1
                                Next
                            Else
                                sValue = ToDescString(oValue, nSpaces, iLevel + 1)
                                oStrBuilder.Append("" & vbNewLine & sValue)

                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure while handling one member shows a message box, then the dump
                    ' continues with the next member.
                    MsgBox("1. " & ex.ToString)
                End Try
            End If


        Next
        Return oStrBuilder.ToString

    End Function


    ''' <summary>
    ''' Before the union, the spatial references are aligned. If pPoly1 has a non-zero factory code,
    ''' pPoly2 is projected into it; otherwise pPoly1 is projected into pPoly2's. Project changes
    ''' the caller's geometry in place, and projection errors are ignored. pPoly1 is then simplified
    ''' in place and unioned with pPoly2.
    ''' </summary>
    Public Shared Function Try2Union(pPoly1 As IPolygon, pPoly2 As IPolygon) As IPolygon
        Try
            Try
                If pPoly1.SpatialReference IsNot Nothing AndAlso
                    pPoly1.SpatialReference.FactoryCode <> 0 Then
                    pPoly2.Project(pPoly1.SpatialReference)
                ElseIf pPoly2.SpatialReference IsNot Nothing AndAlso
                    pPoly2.SpatialReference.FactoryCode <> 0 Then
                    pPoly1.Project(pPoly2.SpatialReference)
                End If
            Catch ex As Exception
            End Try
            Dim pTopoOp As ITopologicalOperator4 = pPoly1
            pTopoOp.Simplify()
            Try2Union = pTopoOp.Union(pPoly2)

        Catch
            ' If the simplify or union fails, pPoly1 is returned, possibly already projected or
            ' simplified.
            Return pPoly1

        End Try

    End Function

End Class
