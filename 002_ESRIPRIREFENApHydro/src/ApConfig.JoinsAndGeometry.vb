' Shared ApConfig helpers that join a table to a feature layer, open tables and feature classes
' from path strings, and do planar geometry work: filtering points by polygon, rotating lines and
' points about a base point, building circle and rectangle polygons, and merging polygons. They
' also read raster cell size, extent and statistics, and dump an object's members as indented text
' through reflection. Most helpers catch their own exceptions and return Nothing, False or an
' input object, so callers must check results. RotateLine hands back through its ByRef arguments
' the sine and cosine it used, so the same pair can be passed to RotatePoint or to a later
' RotateLine call with bReverse to map between the rotated frame and the original one.
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class ApConfig
    Inherits ApConfigWork


    ''' <summary>
    ''' Builds an in-memory one-to-one relationship between the layer's display feature class and
    ''' the table on the two key fields, then attaches it as a left outer join, so features with no
    ''' matching row stay in the layer. On error it returns False and puts the exception text and
    ''' stack trace into exMessage.
    ''' </summary>
    Public Shared Function JoinTableToLayer(ByVal pFeatureLayer As IGeoFeatureLayer, ByVal pTable As ITable, ByVal sLayerField As String, ByVal sTableField As String, ByRef exMessage As String) As Boolean
        Try
            ' Create relationship class 
            Dim pMemoryRelFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactoryClass
            Dim pRelClass As IRelationshipClass = pMemoryRelFact.Open("Join", pFeatureLayer.DisplayFeatureClass, sLayerField, _
                pTable, sTableField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
            ' The layer object is also queried for IDisplayRelationshipClass; if it does not
            ' implement that interface the cast throws and the function returns False.
            Dim pDistRelClass As IDisplayRelationshipClass = pFeatureLayer
            pDistRelClass.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)

            Return True
        Catch ex As Exception
            exMessage = (ex.ToString & "," & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When no IGPUtilities2 is passed a new GPUtilities is created for this call. If opening or
    ''' the cast fails, the error is logged and pTbl is still Nothing, so Nothing is returned.
    ''' </summary>
    Public Shared Function TryToOpenTableFromString(ByVal sPathToTable As String, Optional ByVal gpUtilities As IGPUtilities2 = Nothing) As ITable
        Dim pTbl As ITable
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilities
            pTbl = CType(gpUtilities.OpenFromString(sPathToTable), ITable)
        Catch ex As Exception
            Write2Log("TryToOpenTableFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        Return pTbl
    End Function

    ''' <summary>
    ''' The path is opened as a feature class and returned through its ITable interface. If opening
    ''' fails, pFC stays Nothing and DirectCast of Nothing also yields Nothing.
    ''' </summary>
    Public Shared Function TryToOpenFeatureClassFromString(ByVal sPathToFC As String, Optional ByVal gpUtilities As IGPUtilities2 = Nothing) As ITable
        Dim pFC As IFeatureClass
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilities
            pFC = CType(gpUtilities.OpenFromString(sPathToFC), IFeatureClass)
        Catch ex As Exception
            Write2Log("TryToOpenfCFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        Return DirectCast(pFC, ITable)
    End Function

    ''' <summary>
    ''' Keeps each point that is not disjoint from the polygon, so points on the boundary count as
    ''' inside. A positive bufferDist first enlarges the polygon; if buffering fails the original
    ''' polygon is used instead.
    ''' </summary>
    Public Shared Function GetPointsInPolygon(ByVal lPoints As List(Of IPoint), ByVal pPolygon As IGeometry, _
        Optional bufferDist As Double = 0.0) As List(Of IPoint)
        Dim pPnt As IPoint
        Dim pRelationalOperator As IRelationalOperator
        Dim pTopolOp As ITopologicalOperator
        Dim pPolyIn As IPolygon = Nothing
        Dim lPointsIn As List(Of IPoint) = Nothing

        Try
            If (bufferDist > 0) Then
                Try
                    pTopolOp = pPolygon
                    pPolyIn = DirectCast(pTopolOp.Buffer(bufferDist), IPolygon)
                Catch ex As Exception
                    pPolyIn = Nothing
                End Try
            End If
            If pPolyIn Is Nothing Then
                pPolyIn = pPolygon
            End If
            pRelationalOperator = pPolyIn
            lPointsIn = New List(Of IPoint)
            For Each pPnt In lPoints
                If Not pRelationalOperator.Disjoint(pPnt) Then
                    lPointsIn.Add(pPnt)
                End If
            Next

        Catch ex As Exception
            ' If the error came before the result list existed, the input list is returned
            ' unfiltered; otherwise the points collected before the failure are returned.
            If lPointsIn Is Nothing OrElse lPoints.Count = 0 Then lPointsIn = lPoints
        End Try
        Return lPointsIn


    End Function

    ''' <summary>
    ''' Rotates the line about its first vertex. When bReverse is False, the angle comes from the
    ''' first-to-last vertex direction and the line is turned onto the positive X axis. Example:
    ''' start (0,0), end (3,4) gives dlen 5, sina 0.8, cosa 0.6, and the end maps to 5*... that is
    ''' (3*0.6+4*0.8, 4*0.6-3*0.8) = (5,0). With bReverse the caller's sina and cosa rotate the
    ''' other way, undoing that step.
    ''' </summary>
    Public Shared Function RotateLine(ByVal pPolyline As IPolyline, ByRef sina As Double, ByRef cosa As Double, _
                        Optional bReverse As Boolean = False) As IPolyline
        Dim dlen, dx, dy As Double
        Dim i, cnt As Integer
        Dim pPnt, pPnt0, pNewPnt As IPoint
        Dim pPntCol, pRotatedCol, pRotatedNewCol As IPointCollection
        Dim pPntTmp, pPntRot As IPoint
        Dim pRotPolyline As IPolyline = Nothing
        Dim x, y, xtmp, ytmp As Double
        Try
            pPntCol = pPolyline
            pPnt0 = pPntCol.Point(0)
            x = pPnt0.X
            y = pPnt0.Y
            cnt = pPntCol.PointCount
            pNewPnt = pPntCol.Point(cnt - 1)
            If Not bReverse Then
                dx = pNewPnt.X - pPnt0.X
                dy = pNewPnt.Y - pPnt0.Y
                dlen = Math.Sqrt(dx * dx + dy * dy)
                sina = dy / dlen
                cosa = dx / dlen
            End If
            ' The first pass builds the vertices relative to the start point, which becomes (0,0),
            ' so the rotation is applied about the first vertex.
            pRotatedCol = New Polyline
            pRotatedNewCol = pRotatedCol
            pPntTmp = New ESRI.ArcGIS.Geometry.Point With {.X = 0, .Y = 0}
            pRotatedNewCol.AddPoint(pPntTmp)
            For i = 1 To cnt - 1
                pPnt = pPntCol.Point(i)
                xtmp = pPnt.X - x
                ytmp = pPnt.Y - y
                If bReverse Then
                    dx = xtmp * cosa - ytmp * sina
                    dy = ytmp * cosa + xtmp * sina
                Else
                    dx = xtmp * cosa + ytmp * sina
                    dy = ytmp * cosa - xtmp * sina
                End If
                pPntTmp = New ESRI.ArcGIS.Geometry.Point With {.X = dx, .Y = dy}
                pRotatedNewCol.AddPoint(pPntTmp)
            Next
            ' The second pass adds the start coordinates back, so the first vertex keeps its
            ' place. If an exception occurs, the result is Nothing or a partly built polyline.
            pRotPolyline = New Polyline
            pRotatedNewCol = pRotPolyline
            For i = 0 To cnt - 1
                pPntTmp = pRotatedCol.Point(i)
                pPntRot = New ESRI.ArcGIS.Geometry.Point With {.X = x + pPntTmp.X, .Y = y + pPntTmp.Y}
                pRotatedNewCol.AddPoint(pPntRot)
            Next
        Catch ex As Exception
            Write2Log("RotateLine: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        Return pRotPolyline
    End Function

    ''' <summary>
    ''' Applies the same formulas as RotateLine, about pPoint0, using a sine and cosine supplied by
    ''' the caller. Errors are swallowed and Nothing is returned.
    ''' </summary>
    Public Shared Function RotatePoint(ByVal pPoint0 As IPoint, ByVal pPoint As IPoint, _
    ByVal sina As Double, ByVal cosa As Double, Optional bReverse As Boolean = False) As IPoint
        Dim dx, dy, xtmp, ytmp As Double
        Dim pPointRot As IPoint = Nothing
        Try
            xtmp = pPoint.X - pPoint0.X
            ytmp = pPoint.Y - pPoint0.Y
            If bReverse Then
                dx = xtmp * cosa - ytmp * sina
                dy = ytmp * cosa + xtmp * sina
            Else
                dx = xtmp * cosa + ytmp * sina
                dy = ytmp * cosa - xtmp * sina
            End If
            pPointRot = New ESRI.ArcGIS.Geometry.Point With {.X = pPoint0.X + dx, .Y = pPoint0.Y + dy}
        Catch ex As Exception
        End Try
        Return pPointRot
    End Function
    ''' <summary>
    ''' Builds a true circle as a polygon whose single ring holds one circular arc segment.
    ''' </summary>
    Public Shared Function MakeCircleEq(ByVal pPoint As IPoint, ByVal dr As Double) As IPolygon
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing
        Dim pSegmentCollection As ISegmentCollection
        Dim pCircularArc As ICircularArc
        Dim pSeg As ISegment
        Dim pBezierCurve As IBezierCurve
        Dim pCol1 As IGeometryCollection
        Dim pGeom1 As ESRI.ArcGIS.Geometry.IGeometry
        Try
            pPolygon = New Polygon
            pCircularArc = New CircularArc
            pSeg = pCircularArc
            pSegmentCollection = New ESRI.ArcGIS.Geometry.Ring
            pSegmentCollection.AddSegment(pSeg)
            pBezierCurve = New BezierCurve
            pCol1 = pPolygon
            pGeom1 = pSegmentCollection
            pCol1.AddGeometry(pGeom1)
            ' The arc is set to start at angle 0 and sweep one full turn in radians with radius
            ' dr. This happens after the ring was added to the polygon, so GeometriesChanged is
            ' called for the polygon to pick up the new coordinates. Errors leave an empty or
            ' partial polygon.
            pCircularArc.PutCoordsByAngle(pPoint, 0, 6.28318530717958, dr)
            pCol1.GeometriesChanged()
        Catch ex As Exception
        End Try
        Return pPolygon
    End Function


    ''' <summary>
    ''' Approximates a circle of radius dr with nPoints straight-edged vertices. Example: the
    ''' default 36 gives nStep 10, so vertex idx lies at 10*idx degrees, and the first vertex is
    ''' (X+dr, Y).
    ''' </summary>
    Public Shared Function MakeCircle(ByVal pPoint As IPoint, ByVal dr As Double, Optional nPoints As Integer = 36) As IPolygon
        Dim nStep As Single
        ' Despite its name, PI holds the degrees-to-radians factor, not pi itself.
        Dim PI As Double = Math.PI / 180
        Dim ix, iy As Double
        Dim idx As Integer
        Dim pClone As ESRI.ArcGIS.esriSystem.IClone
        Dim pPointFirst As IPoint = Nothing
        Dim pPointCol As IPointCollection
        Dim pPointTmp As IPoint
        Dim pCirclePoly As IPolygon = Nothing
        Try
            ' Fewer than three vertices cannot enclose an area, so the count is raised to 3.
            If nPoints < 3 Then nPoints = 3
            pCirclePoly = New Polygon
            pPointCol = pCirclePoly
            ' nStep is a Single, so a step such as 360/7 is rounded to single precision before
            ' being turned into radians.
            nStep = 360 / nPoints
            For idx = 0 To nPoints - 1
                ix = dr * Math.Cos(PI * nStep * idx)
                iy = dr * Math.Sin(PI * nStep * idx)
                Try
                    pPointTmp = New ESRI.ArcGIS.Geometry.Point
                    pPointTmp.X = pPoint.X + ix
                    pPointTmp.Y = pPoint.Y + iy
                    If idx = 0 Then
                        ' A clone of the first vertex is kept so that the closing vertex is a
                        ' separate point object.
                        pClone = CType(pPointTmp, ESRI.ArcGIS.esriSystem.IClone)
                        pPointFirst = CType(pClone.Clone(), IPoint)
                    End If
                    pPointCol.AddPoint(pPointTmp)
                Catch ex As Exception
                    Write2Log("MakeCircle -485" & ex.ToString, False, -1L, True, "", Nothing)
                End Try
            Next
            ' Appending the first vertex again closes the ring. If the first vertex could not be
            ' built, pPointFirst is Nothing, the outer handler logs the failure, and the unclosed
            ' polygon is returned.
            pPointCol.AddPoint(pPointFirst)
        Catch ex As Exception
            Write2Log("MakeCircle -489" & ex.ToString, False, -1L, True, "", Nothing)
        Finally

        End Try

        Return pCirclePoly
    End Function
    ''' <summary>
    ''' Does nothing when no progress manager is set. DoEvents lets the form repaint the message
    ''' while long loops run on the UI thread.
    ''' </summary>
    Public Shared Sub SetMsg(ByVal sMsg As String)
        If pApProgMgr Is Nothing Then Exit Sub
        pApProgMgr.pUtils.SetMsg(sMsg)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Walks the envelope corners clockwise from lower left and ends on the same lower-left point
    ''' to close the ring. Returns Nothing if any step fails.
    ''' </summary>
    Public Shared Function ExtentToPolygon(ByVal pExt As IEnvelope) As IPolygon
        Dim pClone As ESRI.ArcGIS.esriSystem.IClone
        Dim pPnt, pFirstPnt As IPoint
        Dim pPointCol As IPointCollection
        Dim pPolygon As IPolygon
        Try
            pPolygon = New Polygon
            pPointCol = pPolygon
            pFirstPnt = pExt.LowerLeft
            pPointCol.AddPoint(pFirstPnt)
            pPnt = pExt.UpperLeft
            pClone = CType(pPnt, ESRI.ArcGIS.esriSystem.IClone)
            pPointCol.AddPoint(pClone.Clone)
            pPnt = pExt.UpperRight
            pClone = CType(pPnt, ESRI.ArcGIS.esriSystem.IClone)
            pPointCol.AddPoint(pClone.Clone)
            pPnt = pExt.LowerRight
            pClone = CType(pPnt, ESRI.ArcGIS.esriSystem.IClone)
            pPointCol.AddPoint(pClone.Clone)
            pPointCol.AddPoint(pFirstPnt)
        Catch ex As Exception
            pPolygon = Nothing
        End Try
        Return pPolygon
    End Function

    ''' <summary>
    ''' Fills the cell size from the X part of the mean cell size, the extent, and the statistics of
    ''' the first band. When that band has no statistics, they are computed first, which reads the
    ''' whole band. Returns True only when statistics were obtained. Errors are logged and give
    ''' False.
    ''' </summary>
    Public Shared Function GetGridProp(ByRef pGeoGrid As IGeoDataset, ByRef dCellSize As Double, _
         ByRef pExt As ESRI.ArcGIS.Geometry.IEnvelope, ByRef pRasterStats As IRasterStatistics) As Boolean
        Try
            Dim bHasStatistics As Boolean
            Dim pRasterProps As IRasterProps = CType(pGeoGrid, IRasterProps)
            If Not pRasterProps Is Nothing Then
                dCellSize = pRasterProps.MeanCellSize.X
                pExt = pRasterProps.Extent
                Dim pRasterBandCol As IRasterBandCollection = DirectCast(pRasterProps, IRasterBandCollection)
                Dim pRasterBand As IRasterBand = pRasterBandCol.Item(0)
                pRasterBand.HasStatistics(bHasStatistics)
                If Not bHasStatistics Then
                    pRasterBand.ComputeStatsAndHist()
                End If
                pRasterStats = pRasterBand.Statistics
            End If
            Return Not (pRasterStats Is Nothing)
        Catch ex As Exception
            ApConfigBasic.write2Log(",- " & ex.Message, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Produces an indented text tree: the object's ToString line, then one line per readable
    ''' property or field that is not Nothing, each indented nSpaces*iLevel spaces. When iIndex is 0
    ''' or more, the line is prefixed with that index, as used for array and collection elements.
    ''' </summary>
    Public Shared Function ToDescString(ByVal InObject As Object, ByVal nSpaces As Integer, _
    ByVal iLevel As Integer, Optional ByVal iIndex As Integer = -1) As String
        Dim OutString As String = ""
        Dim objValue As Object = Nothing
        Dim cName As String = InObject.GetType.Name
        Dim members() As MemberInfo = InObject.GetType.GetMembers()
        Dim tpeinfo As Type = InObject.GetType
        Dim mType As MemberTypes
        Dim cspaces As String = Space(nSpaces * iLevel)
        Dim sb As New Text.StringBuilder
        Dim item_str As String
        If iIndex >= 0 Then
            sb.Append(cspaces & CStr(iIndex) & ". " & InObject.ToString)
        Else
            sb.Append(cspaces & InObject.ToString)
        End If
        ' Member lines are indented one level deeper than the object's own line.
        cspaces = Space(nSpaces * (iLevel + 1))
        For Each mbinfo As MemberInfo In members
            cName = mbinfo.Name
            mType = mbinfo.MemberType
            If mbinfo.MemberType = MemberTypes.Property Or mbinfo.MemberType = MemberTypes.Field Then
                Try
                    objValue = Nothing
                    If mbinfo.MemberType = MemberTypes.Property Then
                        Try
                            ' Lookup is by name alone, so an ambiguous overloaded name or an
                            ' indexed property throws. The inner catch turns that into Nothing,
                            ' and the member is skipped.
                            Dim pProperty As PropertyInfo = InObject.GetType().GetProperty(cName)
                            objValue = pProperty.GetValue(InObject, Nothing)
                        Catch ex As Exception
                            objValue = Nothing
                        End Try
                        If Not objValue Is Nothing Then
                            sb.Append(vbCrLf & cspaces & cName & "=" & objValue.ToString)
                        End If
                    ElseIf mbinfo.MemberType = MemberTypes.Field Then
                        Try
                            Dim pFieldInfo As FieldInfo = InObject.GetType().GetField(cName)
                            objValue = pFieldInfo.GetValue(InObject)
                        Catch ex As Exception
                        End Try
                        If Not objValue Is Nothing Then
                            sb.Append(vbCrLf & cspaces & cName & "=" & objValue.ToString)
                        End If
                    End If
                    ' Recursion happens only for values that ApConfigBasic.IsTypeObject accepts.
                    ' Arrays and collections are walked element by element with their index, and
                    ' other objects are described one level deeper.
                    If ApConfigBasic.IsTypeObject(objValue, OutString) Then
                        If Not objValue Is Nothing Then
                            If IsArray(objValue) Then
                                ' length and objValue(i) are resolved by late binding on Object.
                                Dim asize As Integer = objValue.length
                                sb.Append(" " & objValue.length)
                                For i As Integer = 0 To asize - 1
                                    Dim vmi As Object = objValue(i)
                                    item_str = ToDescString(vmi, nSpaces, iLevel + 1, i)
                                    sb.Append(vbCrLf & item_str)
                                Next

                            ElseIf TypeOf (objValue) Is Microsoft.VisualBasic.Collection Then
                                Dim ic As Integer = 0
                                Dim col1 As Microsoft.VisualBasic.Collection = objValue
                                For Each icv As Object In col1
                                    item_str = ToDescString(icv, nSpaces, iLevel + 1, ic)
                                    sb.Append(vbCrLf & item_str)
                                    ic = ic + 1
                                Next
                            ElseIf TypeOf (objValue) Is ICollection Then
                                Dim ic As Integer = 0
                                Dim col1 As ICollection = objValue
                                For Each icv As Object In col1
                                    item_str = ToDescString(icv, nSpaces, iLevel + 1, ic)
                                    sb.Append(vbCrLf & item_str)
                                    ic = ic + 1
                                Next
                            Else
                                item_str = ToDescString(objValue, nSpaces, iLevel + 1, -1)
                                sb.Append(vbCrLf & item_str)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure while describing one member is shown in a message box, and the
                    ' walk goes on with the next member.
                    MsgBox("1. " & ex.ToString)
                End Try
            End If
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Unions two polygons after bringing them into one spatial reference. On any error it returns
    ''' pPoly1 as it stands at that point.
    ''' </summary>
    Public Shared Function Try2Union(ByVal pPoly1 As IPolygon, ByVal pPoly2 As IPolygon) As IPolygon
        Try
            Dim pTopo As ITopologicalOperator4
            Try
                ' The first polygon's reference wins when it has a nonzero factory code; otherwise
                ' the second polygon's is used. Project changes the polygons passed in, and a
                ' failed projection is ignored.
                If Not pPoly1.SpatialReference Is Nothing AndAlso pPoly1.SpatialReference.FactoryCode <> 0 Then
                    pPoly2.Project(pPoly1.SpatialReference)
                ElseIf Not pPoly2.SpatialReference Is Nothing AndAlso pPoly2.SpatialReference.FactoryCode <> 0 Then
                    pPoly1.Project(pPoly2.SpatialReference)
                End If
            Catch ex As Exception
            End Try
            pTopo = pPoly1
            ' pPoly1 is simplified in place so the union works on topologically correct geometry.
            pTopo.Simplify()
            Return pTopo.Union(pPoly2)
        Catch ex As Exception
            Return pPoly1
        End Try
    End Function
    
End Class
