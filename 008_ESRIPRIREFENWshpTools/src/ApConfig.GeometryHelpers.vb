' Static helpers on ApConfig for ArcObjects work: joining a table to a feature layer in memory,
' opening datasets from path strings, filtering points by a polygon, rotating lines and points,
' building circle and envelope polygons, and reading raster properties. Most methods catch their
' own exceptions and signal failure by returning Nothing or False, some logging through Write2Log.
' RotateLine and RotatePoint share a sine/cosine pair: a forward RotateLine call derives it from
' the line's first and last vertices and hands it back ByRef, and the same pair passed with
' bReverse undoes that rotation. SetMsg depends on the shared pApProgMgr and does nothing while it
' is Nothing.
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports libStreamstatsDB
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Builds an in-memory one-to-one relationship class between the layer's display feature class
    ''' and the table, matched on the two field names, then applies it as a left outer join so every
    ''' feature stays and unmatched table fields read as null. On error exMessage receives the
    ''' exception text plus stack trace and the result is False.
    ''' </summary>
    Public Shared Function JoinTableToLayer(ByVal pFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal sLayerField As String, ByVal sTableField As String, ByRef exMessage As String) As Boolean
        Try
            Dim pMemoryRelFact As ESRI.ArcGIS.Geodatabase.IMemoryRelationshipClassFactory
            pMemoryRelFact = New ESRI.ArcGIS.Geodatabase.MemoryRelationshipClassFactory
            Dim pRelClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass
            pRelClass = pMemoryRelFact.Open("Join", pFeatureLayer.DisplayFeatureClass, sLayerField, pTable, sTableField, "forward", "backward", ESRI.ArcGIS.Geodatabase.esriRelCardinality.esriRelCardinalityOneToOne)
            '
            Dim pDisplayRelationshipClass As ESRI.ArcGIS.Carto.IDisplayRelationshipClass
            ' Implicit interface cast: the layer must also implement IDisplayRelationshipClass,
            ' otherwise the cast throws and the catch returns False.
            pDisplayRelationshipClass = pFeatureLayer
            pDisplayRelationshipClass.DisplayRelationshipClass(pRelClass, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)

            Return True
        Catch ex As Exception
            exMessage = ex.ToString + "," + ex.StackTrace
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new GPUtilities is created only when none is passed, so callers opening many paths can
    ''' reuse one instance. Any failure, including a path that does not open or an object that is
    ''' not a table, is logged and yields Nothing.
    ''' </summary>
    Public Shared Function TryToOpenTableFromString(ByVal sPathToTable As String, Optional ByVal gpUtilities As IGPUtilities2 = Nothing) As ESRI.ArcGIS.Geodatabase.ITable
        Dim pTable As ITable
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilities
            pTable = gpUtilities.OpenFromString(sPathToTable)
            Return pTable
        Catch ex As Exception
            Write2Log("TryToOpenTableFromString: " + ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The opened object must support IFeatureClass; it is then handed back typed as ITable, so
    ''' callers needing feature-class members must cast again.
    ''' </summary>
    Public Shared Function TryToOpenFeatureClassFromString(ByVal sPathToFC As String, Optional ByVal gpUtilities As IGPUtilities2 = Nothing) As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFC As IFeatureClass
        Try
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilities
            pFC = gpUtilities.OpenFromString(sPathToFC)
            Return pFC
        Catch ex As Exception
            Write2Log("TryToOpenfCFromString: " + ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps each point that is not disjoint from the area, so points on the boundary count as
    ''' inside. The polygon is buffered only for a positive distance, and a failed buffer falls back
    ''' to the unbuffered polygon.
    ''' </summary>
    Public Shared Function GetPointsInPolygon(ByVal lPoints As List(Of ESRI.ArcGIS.Geometry.IPoint), ByVal pPolygon As ESRI.ArcGIS.Geometry.IGeometry, Optional ByVal bufferDist As Double = 0) As List(Of ESRI.ArcGIS.Geometry.IPoint)
        Dim pNew As ESRI.ArcGIS.Geometry.IPoint
        Dim pArea As IPolygon = Nothing
        ' Starting at Nothing lets the catch tell whether the result list was ever created.
        GetPointsInPolygon = Nothing
        Try
            'buffer
            If bufferDist > 0 Then
                Try
                    Dim pbuff As ITopologicalOperator
                    pbuff = pPolygon
                    pArea = pbuff.Buffer(bufferDist)
                Catch ex As Exception
                    pArea = Nothing
                End Try
            End If
            If pArea Is Nothing Then
                pArea = pPolygon
            End If

            Dim pPolysRel As IRelationalOperator
            pPolysRel = pArea
            '
            GetPointsInPolygon = New List(Of ESRI.ArcGIS.Geometry.IPoint)
            For Each pNew In lPoints
                If pPolysRel.Disjoint(pNew) = False Then GetPointsInPolygon.Add(pNew)
            Next
        Catch ex As Exception
            ' If the list was never created or the input is empty, the input list itself is
            ' returned; otherwise the points collected before the error are returned.
            If GetPointsInPolygon Is Nothing OrElse lPoints.Count = 0 Then GetPointsInPolygon = lPoints
        End Try
    End Function

    ''' <summary>
    ''' Rotates every vertex about the first vertex by minus the angle of the first-to-last chord,
    ''' so the chord ends up along the positive x axis. Example: first (0,0), last (3,4) gives dLen
    ''' 5, sina 0.8, cosa 0.6, and the last vertex maps to (5,0).
    ''' </summary>
    Public Shared Function RotateLine(ByVal pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByRef sina As Double, ByRef cosa As Double, Optional ByVal bReverse As Boolean = False) As ESRI.ArcGIS.Geometry.IPolyline
        Dim px As Double
        Dim py As Double
        Dim pPointColl, pPointCollR, pnewColl As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pPoint0, pPoint1, pNewR, pNewT As ESRI.ArcGIS.Geometry.IPoint
        Dim dLen, dx, dy, nx, ny As Double
        Dim x1, x0, y1, y0 As Double
        Dim i As Integer
        Dim j As Integer

        Try
            pPointColl = pPolyline
            pPoint0 = pPointColl.Point(0)
            x0 = pPoint0.X
            y0 = pPoint0.Y

            j = pPointColl.PointCount

            pPoint1 = pPointColl.Point(j - 1)
            ' With bReverse the caller must supply sina and cosa, typically those returned by an
            ' earlier forward call.
            If bReverse = False Then
                dx = pPoint1.X - pPoint0.X
                dy = pPoint1.Y - pPoint0.Y
                dLen = Math.Sqrt(dx * dx + dy * dy)
                If dLen > 0 Then
                    sina = dy / dLen
                    cosa = dx / dLen
                Else
                    sina = 0
                    cosa = 1
                End If
            End If
            '
            pnewColl = New ESRI.ArcGIS.Geometry.Polyline
            ' First pass stores coordinates relative to the first vertex, which therefore sits at
            ' (0,0).
            pPointCollR = pnewColl
            pNewR = New ESRI.ArcGIS.Geometry.Point
            pNewR.X = 0
            pNewR.Y = 0
            pPointCollR.AddPoint(pNewR)

            For i = 1 To j - 1
                pPoint1 = pPointColl.Point(i)
                x1 = pPoint1.X - x0
                y1 = pPoint1.Y - y0
                If bReverse = False Then
                    px = x1 * cosa + y1 * sina
                    py = y1 * cosa - x1 * sina
                Else
                    ' Rotation by plus the angle, the inverse of the forward formulas: (5,0) with
                    ' sina 0.8, cosa 0.6 returns to (3,4).
                    px = x1 * cosa - y1 * sina
                    py = y1 * cosa + x1 * sina
                End If
                pNewR = New ESRI.ArcGIS.Geometry.Point
                pNewR.X = px
                pNewR.Y = py
                pPointCollR.AddPoint(pNewR)
            Next



            ' Second pass shifts every vertex back by (x0, y0), so the first vertex keeps its
            ' original position.
            RotateLine = New ESRI.ArcGIS.Geometry.Polyline
            pPointCollR = RotateLine
            For i = 0 To j - 1
                pNewR = pnewColl.Point(i)
                pNewT = New ESRI.ArcGIS.Geometry.Point
                pNewT.X = x0 + pNewR.X
                pNewT.Y = y0 + pNewR.Y
                pPointCollR.AddPoint(pNewT)
            Next

        Catch ex As Exception
            ' After logging, the return value is Nothing if the error came before the result
            ' polyline was created, otherwise whatever vertices were added.
            Write2Log("RotateLine: " + ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Same rotation as RotateLine but about pPoint0, using the given sine and cosine without
    ''' recomputing them. Example: origin (0,0), point (3,4), sina 0.8, cosa 0.6 forward gives
    ''' (5,0). Errors are swallowed and the result is then Nothing.
    ''' </summary>
    Public Shared Function RotatePoint(ByVal pPoint0 As ESRI.ArcGIS.Geometry.IPoint, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal sina As Double, ByVal cosa As Double, Optional ByVal bReverse As Boolean = False) As ESRI.ArcGIS.Geometry.IPoint
        Dim px As Double
        Dim py As Double
        Dim dx, dy As Double
        Try
            dx = pPoint.X - pPoint0.X
            dy = pPoint.Y - pPoint0.Y
            If bReverse = False Then
                px = dx * cosa + dy * sina
                py = dy * cosa - dx * sina
            Else
                px = dx * cosa - dy * sina
                py = dy * cosa + dx * sina
            End If
            RotatePoint = New ESRI.ArcGIS.Geometry.Point
            RotatePoint.X = pPoint0.X + px
            RotatePoint.Y = pPoint0.Y + py
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Produces a true curved circle: one ring holding a single circular arc, not a densified
    ''' vertex ring.
    ''' </summary>
    Public Shared Function MakeCircleEq(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal dr As Double) As ESRI.ArcGIS.Geometry.IPolygon
        Dim pCircleSegm As ICircularArc
        Dim pBCurve As IBezierCurve
        Dim pGColl As IGeometryCollection
        Dim pGeom As IGeometry
        Dim pSegCollection As ISegmentCollection
        Dim pSegment As ISegment

        Try
            MakeCircleEq = New ESRI.ArcGIS.Geometry.Polygon
            pCircleSegm = New ESRI.ArcGIS.Geometry.CircularArc
            pSegment = pCircleSegm
            pSegCollection = New ESRI.ArcGIS.Geometry.Ring
            pSegCollection.AddSegment(pSegment)
            pBCurve = New ESRI.ArcGIS.Geometry.BezierCurve
            '
            pGColl = MakeCircleEq
            pGeom = pSegCollection
            pGColl.AddGeometry(pGeom)

            ' The arc is set after it is already inside the ring, sweeping a full turn from angle
            ' 0 at radius dr, so GeometriesChanged must follow to refresh the polygon.
            pCircleSegm.PutCoordsByAngle(pPoint, 0, 6.28318530717958, dr)
            pGColl.GeometriesChanged()
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Approximates a circle with nPoints vertices, raised to at least 3, and closes the ring by
    ''' repeating a copy of the first vertex.
    ''' </summary>
    Public Shared Function MakeCircle(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal dr As Double, Optional ByVal nPoints As Integer = 36) As ESRI.ArcGIS.Geometry.IPolygon
        Dim nr As Integer
        Dim dAng As Single
        Dim dx, dy As Double
        Dim pPointNew, pPointNew0 As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointC As IPointCollection
        Dim deg2rad As Double = Math.PI / 180
        MakeCircle = Nothing
        pPointNew0 = Nothing
        Try
            If nPoints < 3 Then nPoints = 3
            MakeCircle = New ESRI.ArcGIS.Geometry.Polygon
            pPointC = MakeCircle
            ' Example: the default 36 points gives 10 degrees between vertices.
            dAng = 360 / nPoints
            For nr = 0 To nPoints - 1
                ' Vertex nr lies at dAng*nr degrees counterclockwise from the positive x axis.
                dx = dr * Math.Cos(deg2rad * dAng * nr)
                dy = dr * Math.Sin(deg2rad * dAng * nr)
                Try
                    pPointNew = New ESRI.ArcGIS.Geometry.Point
                    pPointNew.X = pPoint.X + dx
                    pPointNew.Y = pPoint.Y + dy
                    If nr = 0 Then
                        ' A clone is kept so the closing vertex is a separate point object from
                        ' the first one.
                        Dim pClone As IClone = pPointNew
                        pPointNew0 = pClone.Clone()
                    End If
                    pPointC.AddPoint(pPointNew)
                Catch ex As Exception
                    ' A failed vertex is logged and skipped; the loop continues with the next
                    ' angle.
                    Write2Log("MakeCircle -485" + ex.ToString)
                End Try
            Next nr
            'First point is the last point
            pPointC.AddPoint(pPointNew0)
        Catch ex As Exception
            Write2Log("MakeCircle -489" + ex.ToString)
        Finally
        End Try
    End Function



    ''' <summary>
    ''' Forwards the message to the progress manager's utilities; DoEvents lets the UI repaint
    ''' during long-running work.
    ''' </summary>
    Public Shared Sub SetMsg(ByVal sMsg As String)
        If pApProgMgr IsNot Nothing Then
            pApProgMgr.pUtils.SetMsg(sMsg)
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Corners go lower-left, upper-left, upper-right, lower-right and back to lower-left, a
    ''' clockwise closed ring.
    ''' </summary>
    Public Shared Function ExtentToPolygon(ByVal pExt As IEnvelope) As ESRI.ArcGIS.Geometry.IPolygon
        Dim pPointNew As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointFirst As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointNewD As ESRI.ArcGIS.esriSystem.IClone
        Try

            ExtentToPolygon = New ESRI.ArcGIS.Geometry.Polygon
            Dim pPointC As IPointCollection
            pPointC = ExtentToPolygon
            pPointFirst = pExt.LowerLeft
            pPointC.AddPoint(pPointFirst)

            pPointNew = pExt.UpperLeft
            pPointNewD = pPointNew
            pPointC.AddPoint(pPointNewD.Clone())

            pPointNew = pExt.UpperRight
            pPointNewD = pPointNew
            pPointC.AddPoint(pPointNewD.Clone())

            pPointNew = pExt.LowerRight
            pPointNewD = pPointNew
            pPointC.AddPoint(pPointNewD.Clone())
            'First point is the last point
            pPointC.AddPoint(pPointFirst)

        Catch ex As Exception
            ' Any failure, such as a null envelope, returns Nothing.
            ExtentToPolygon = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills the cell size (x component of the mean cell size), extent and statistics of the first
    ''' band, computing statistics and histogram when the band has none, which reads the whole band.
    ''' Returns True only when statistics end up in pRasterStats.
    ''' </summary>
    Public Shared Function GetGridProp(ByRef pGeoGrid As IGeoDataset, ByRef dCellSize As Double, ByRef pExt As IEnvelope, ByRef pRasterStats As IRasterStatistics) As Boolean
        Try
            Dim pRasterProps As IRasterProps
            ' Implicit cast: a dataset without IRasterProps throws and the catch returns False; a
            ' null dataset skips the block.
            pRasterProps = pGeoGrid
            Dim bHasStats As Boolean
            If pRasterProps IsNot Nothing Then
                dCellSize = pRasterProps.MeanCellSize.X
                pExt = pRasterProps.Extent
                Dim pRasterBandCollection As IRasterBandCollection = CType(pRasterProps, IRasterBandCollection)
                ' Only band 0 is read; other bands of a multiband raster are ignored.
                Dim pRasterBand As IRasterBand = pRasterBandCollection.Item(0)
                pRasterBand.HasStatistics(bHasStats)
                If Not (bHasStats) Then pRasterBand.ComputeStatsAndHist()
                pRasterStats = pRasterBand.Statistics
            End If
            GetGridProp = Not (pRasterStats Is Nothing)
        Catch ex As Exception
            ApConfigBasic.write2Log(",- " + ex.Message, False)
            GetGridProp = False
        End Try
    End Function

End Class
