' Maps a form field to a row and column, and snaps a point on a raster grid to a nearby cell that
' holds a numeric value. GetFieldRowColumn reads R, C and a display format from the field's extra
' parameters, and falls back to a fixed table keyed on the tag name. The snapping functions build
' candidate points offset from snapPoint by whole multiples of cellSize and run each one through
' the raster layer's identify. They keep the candidates whose identify text is numeric and, when
' more than one is kept, pick the one nearest curvePoint by squared distance. CheckClosestCells
' runs the same test on a 3 by 3 block but only reports whether the count of numeric cells differs
' from one, and every function returns False on any runtime error.
Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Sets r and C only when a numeric row or column is found, so the caller's values survive a
    ''' field with no parameters or an unknown tag; sFormat is likewise left as passed when the
    ''' field has no parameters.
    ''' </summary>
    Public Shared Sub GetFieldRowColumn(ByRef pApField As ApFramework.ApField, ByRef r As Short, ByRef C As Short, Optional ByRef sFormat As String = "")
        Dim sCaption As String, sOutValue As String
        Dim dProperty As ApFramework.dCollection
        Dim sR As String, sC As String

        ' Get Field Row and Column property
        dProperty = pApField.GetAdditionalParams()

        If Not dProperty Is Nothing Then
            sR = dProperty.GetValueString("R", "")
            sC = dProperty.GetValueString("C", "")
            ' The table below replaces both values whenever either one is blank, even if the other
            ' was set; a tag not listed keeps whatever R and C held, so a blank stays blank and
            ' fails the IsNumeric checks at the end.
            If sR = "" Or sC = "" Then ' alternative way to get Row and Column
                ' Tags are compared upper-cased, so "area2mi" matches; the FN_SLP1085FM case
                ' matches only if that constant's text is itself upper-case.
                Select Case UCase(pApField.TagName)
                    Case "AREA2MI"
                        ' Integers are stored as text, e.g. "7", and converted back to Short by
                        ' the IsNumeric assignments at the end.
                        sR = 7
                        sC = 2
                    Case "FORESTPCT"
                        sR = 13
                        sC = 2
                    Case FN_SLP1085FM
                        sR = 9
                        sC = 2
                    Case "PRECIP25YR"
                        sR = 8
                        sC = 2
                    Case "SNOWFALL"
                        sR = 12
                        sC = 2
                    Case "STORAGEPCT"
                        sR = 12
                        sC = 2
                    Case "PERMEAB"
                        sR = 11
                        sC = 2

                    ' A1 to A5 share row 15 and step two columns apart, from 3 up to 11; a tag of
                    ' "a4" yields row 15, column 9.
                    Case "A1"
                        sR = 15
                        sC = 3
                    Case "A2"
                        sR = 15
                        sC = 5
                    Case "A3"
                        sR = 15
                        sC = 7
                    Case "A4"
                        sR = 15
                        sC = 9
                    Case "A5"
                        sR = 15
                        sC = 11

                    ' MDBPATH maps to row 33 and TABLENAME to the row below it, both in column 2.
                    Case "MDBPATH"
                        sR = 33
                        sC = 2
                    Case "TABLENAME"
                        sR = 34
                        sC = 2

                    Case "HYDROID"
                        sR = 3
                        sC = 2
                End Select
            End If

            ' The format is read whether R and C came from the parameters or from the table, and
            ' is an empty string when the key is absent.
            sFormat = dProperty.GetValueString(WshDispFormat, "")
        End If


        ' When the field has no parameters, sR and sC are never assigned, IsNumeric is False, and
        ' r and C keep their incoming values.
        If IsNumeric(sR) Then r = sR
        If IsNumeric(sC) Then C = sC
    End Sub
    ''' <summary>
    ''' Tests only the eight cells around snapPoint, never the cell it sits on, and moves snapPoint
    ''' to the qualifying neighbour nearest curvePoint. If no neighbour qualifies, snapPoint is left
    ''' unchanged and True is still returned, so True means the search ran, not that a cell was
    ''' found.
    ''' </summary>
    Public Shared Function SnapToClosestCellWithinPoly(ByRef snapPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal curvePoint As ESRI.ArcGIS.Geometry.IPoint, _
                                        ByVal geoDEMCutLayer As ESRI.ArcGIS.Carto.IRasterLayer, ByVal cellSize As Double) As Boolean
        ' Any runtime error, such as an identify result that cannot be cast to a raster result,
        ' jumps to ErrHand and returns False; snapPoint may already have been moved by then.
        On Error GoTo ErrHand
        Dim sCell As String
        Dim dMinSquareD As Double, dSquareDist As Double, x As Double, y As Double, X1 As Double, Y1 As Double, min As Double
        Dim i As Integer, j As Short, k As Short
        Dim pIdentifyArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify
        Dim pIdentifyResult As ESRI.ArcGIS.Carto.IIdentifyResults
        Dim pIdentifyObject As ESRI.ArcGIS.Carto.IIdentifyObj
        Dim pIdentifyDEM As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim pArealFeature As ESRI.ArcGIS.Carto.IArealIdentifyObj
        Dim pArealMPts As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pUnitMPts1 As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pMapPt As ESRI.ArcGIS.Geometry.IPoint, pMapPt1 As ESRI.ArcGIS.Geometry.IPoint

        pArealMPts = New ESRI.ArcGIS.Geometry.Multipoint
        pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint

        Dim yRow As Short, xCol As Short

        j = 0
        x = snapPoint.X
        y = snapPoint.Y

        ' Neighbours are added at offsets (0,+1), (0,-1), (-1,0), (-1,-1), (-1,+1), (+1,0),
        ' (+1,-1), (+1,+1) cells; this order decides ties below, since only a strictly smaller
        ' distance replaces the current pick.
        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x
        pMapPt1.Y = y + cellSize
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x
        pMapPt1.Y = y - cellSize
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x - cellSize
        pMapPt1.Y = y
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x - cellSize
        pMapPt1.Y = y - cellSize
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x - cellSize
        pMapPt1.Y = y + cellSize
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x + cellSize
        pMapPt1.Y = y
        pArealMPts.AddPoint(pMapPt1)

        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x + cellSize
        pMapPt1.Y = y - cellSize
        pArealMPts.AddPoint(pMapPt1)


        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
        pMapPt1.X = x + cellSize
        pMapPt1.Y = y + cellSize
        pArealMPts.AddPoint(pMapPt1)

        ' find the closest cell within the study area 
        i = 0

        pIdentify = geoDEMCutLayer

        ' A point for which Identify returns Nothing is skipped.
        While i <> pArealMPts.PointCount
            pMapPt = pArealMPts.Point(i)
            pIdentifyArray = pIdentify.Identify(pMapPt)

            If Not pIdentifyArray Is Nothing Then
                ' Only the first identify result is read; its MapTip holds the cell value as text,
                ' and the cell counts as inside the study area only when that text is numeric.
                pIdentifyDEM = pIdentifyArray.Element(0)

                sCell = pIdentifyDEM.MapTip

                If IsNumeric(sCell) Then
                    pUnitMPts1.AddPoint(pMapPt)
                    ' Assigned on every hit, so with exactly one hit snapPoint already holds it
                    ' and the distance pass below is skipped.
                    snapPoint = pMapPt
                End If
            End If
            i = i + 1
        End While

        'find the minimum square dist if there is more than one point within the study area
        dSquareDist = 0
        ' Example: with cellSize 10, snapPoint at (100,100) and curvePoint at (112,95), hits at
        ' (100,90) and (110,100) give squared distances 144+25=169 and 4+25=29, so (110,100) is
        ' chosen.
        If pUnitMPts1.PointCount > 1 Then
            i = 0
            While i <> pUnitMPts1.PointCount
                pMapPt = pUnitMPts1.Point(i)
                dSquareDist = (curvePoint.X - pMapPt.X) * (curvePoint.X - pMapPt.X) + (curvePoint.Y - pMapPt.Y) * (curvePoint.Y - pMapPt.Y)
                ' The first candidate, at i = 0, sets the starting minimum.
                If i = 0 Then
                    dMinSquareD = dSquareDist
                    snapPoint = pMapPt
                Else
                    If dSquareDist < dMinSquareD Then
                        dMinSquareD = dSquareDist
                        snapPoint = pMapPt
                    End If
                End If
                i = i + 1
            End While
        End If

        Return True
ErrHand:
        Return False

    End Function
    ''' <summary>
    ''' Grows a square search block around snapPoint level by level, up to level 9, and stops at the
    ''' first level that yields any numeric cell. Level 1 includes the cell under snapPoint itself,
    ''' so a point already on a numeric cell stays put when it is the candidate nearest curvePoint.
    ''' </summary>
    Public Shared Function SnapToClosestCellWithinPoly1(ByRef snapPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal curvePoint As ESRI.ArcGIS.Geometry.IPoint, _
                                        ByVal geoDEMCutLayer As ESRI.ArcGIS.Carto.IRasterLayer, ByVal cellSize As Double) As Boolean
        On Error GoTo ErrHand
        Dim sCell As String
        Dim dMinSquareD As Double, dSquareDist As Double, x As Double, y As Double, X1 As Double, Y1 As Double, min As Double
        Dim i As Integer, j As Short, k As Short, iLevel As Integer
        Dim pIdentifyArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify
        Dim pIdentifyResult As ESRI.ArcGIS.Carto.IIdentifyResults
        Dim pIdentifyObject As ESRI.ArcGIS.Carto.IIdentifyObj
        Dim pIdentifyDEM As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim pArealFeature As ESRI.ArcGIS.Carto.IArealIdentifyObj
        Dim pArealMPts As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pUnitMPts1 As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pMapPt As ESRI.ArcGIS.Geometry.IPoint, pMapPt1 As ESRI.ArcGIS.Geometry.IPoint

        pArealMPts = New ESRI.ArcGIS.Geometry.Multipoint
        pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint

        Dim yRow As Short, xCol As Short

        x = snapPoint.X
        y = snapPoint.Y
        ' Level n covers a (2n+1) by (2n+1) block, so level 1 adds 9 points and level 9 adds 361;
        ' the x offset j is the outer loop.
        For iLevel = 1 To 9
            ' Candidates are cleared for each level but pArealMPts is not, so each level
            ' identifies every earlier point again; a later level is reached only when those
            ' earlier points gave nothing numeric.
            pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint
            For j = -iLevel To iLevel
                For k = -iLevel To iLevel
                    pMapPt1 = New ESRI.ArcGIS.Geometry.Point
                    pMapPt1.X = x + j * cellSize
                    pMapPt1.Y = y + k * cellSize
                    pArealMPts.AddPoint(pMapPt1)
                Next
            Next

            ' find the closest cell within the study area 
            i = 0


            pIdentify = geoDEMCutLayer
            ' At level 2 this loop makes 34 identify calls: the 9 points from level 1 plus the 25
            ' just added.
            While i <> pArealMPts.PointCount
                pMapPt = pArealMPts.Point(i)
                pIdentifyArray = pIdentify.Identify(pMapPt)

                If Not pIdentifyArray Is Nothing Then
                    pIdentifyDEM = pIdentifyArray.Element(0)

                    sCell = pIdentifyDEM.MapTip

                    If IsNumeric(sCell) Then
                        pUnitMPts1.AddPoint(pMapPt)
                        snapPoint = pMapPt
                    End If
                End If
                i = i + 1
            End While

            'find the minimum square dist if there is more than one point within the study area
            dSquareDist = 0
            ' Ties go to the candidate identified first within the block, that is the lower x
            ' offset, then the lower y offset.
            If pUnitMPts1.PointCount > 1 Then
                i = 0
                While i <> pUnitMPts1.PointCount
                    pMapPt = pUnitMPts1.Point(i)
                    dSquareDist = (curvePoint.X - pMapPt.X) * (curvePoint.X - pMapPt.X) + (curvePoint.Y - pMapPt.Y) * (curvePoint.Y - pMapPt.Y)
                    If i = 0 Then
                        dMinSquareD = dSquareDist
                        snapPoint = pMapPt
                    Else
                        If dSquareDist < dMinSquareD Then
                            dMinSquareD = dSquareDist
                            snapPoint = pMapPt
                        End If
                    End If
                    i = i + 1
                End While
            End If

            ' If all nine levels fail, snapPoint keeps its original position and True is still
            ' returned.
            If pUnitMPts1.PointCount > 0 Then
                Exit For
            End If
        Next

        Return True
ErrHand:
        Return False

    End Function
    ''' <summary>
    ''' Identifies the 3 by 3 block centred on snapPoint, centre included, and returns False when
    ''' exactly one of the nine cells is numeric, True when none or two or more are. snapPoint is
    ''' read but never moved.
    ''' </summary>
    Public Shared Function CheckClosestCells(ByRef snapPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal curvePoint As ESRI.ArcGIS.Geometry.IPoint, _
                                        ByVal geoDEMCutLayer As ESRI.ArcGIS.Carto.IRasterLayer, ByVal cellSize As Double) As Boolean
        On Error GoTo ErrHand
        Dim sCell As String
        Dim dMinSquareD As Double, dSquareDist As Double, x As Double, y As Double, X1 As Double, Y1 As Double, min As Double
        Dim i As Integer, j As Short, k As Short, iLevel As Integer
        Dim pIdentifyArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify
        Dim pIdentifyResult As ESRI.ArcGIS.Carto.IIdentifyResults
        Dim pIdentifyObject As ESRI.ArcGIS.Carto.IIdentifyObj
        Dim pIdentifyDEM As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim pArealFeature As ESRI.ArcGIS.Carto.IArealIdentifyObj
        Dim pArealMPts As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pUnitMPts1 As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pMapPt As ESRI.ArcGIS.Geometry.IPoint, pMapPt1 As ESRI.ArcGIS.Geometry.IPoint

        pArealMPts = New ESRI.ArcGIS.Geometry.Multipoint
        pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint

        Dim yRow As Short, xCol As Short

        x = snapPoint.X
        y = snapPoint.Y
        iLevel = 1
        pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint
        For j = -iLevel To iLevel
            For k = -iLevel To iLevel
                pMapPt1 = New ESRI.ArcGIS.Geometry.Point
                pMapPt1.X = x + j * cellSize
                pMapPt1.Y = y + k * cellSize
                pArealMPts.AddPoint(pMapPt1)
            Next
        Next

        ' find the closest cell within the study area 
        i = 0


        pIdentify = geoDEMCutLayer
        While i <> pArealMPts.PointCount
            pMapPt = pArealMPts.Point(i)
            pIdentifyArray = pIdentify.Identify(pMapPt)

            If Not pIdentifyArray Is Nothing Then
                pIdentifyDEM = pIdentifyArray.Element(0)

                sCell = pIdentifyDEM.MapTip

                If IsNumeric(sCell) Then
                    pUnitMPts1.AddPoint(pMapPt)
                End If
            End If
            i = i + 1
        End While


        ' Example: if only the centre cell is numeric the count is 1 and False is returned; with
        ' the centre and one neighbour numeric the count is 2 and True is returned.
        If pUnitMPts1.PointCount = 1 Then
            Return False
        End If

        Return True
' Runtime errors also yield False, the same value as the single-cell result.
ErrHand:
        Return False

    End Function
    ''' <summary>
    ''' Same ring search, but the point under snapPoint itself is not tested. Level 1 tests its eight
    ''' neighbours, and level 2 tests 24 points.
    ''' </summary>
    Public Shared Function SnapToClosestOtherCellWithinPoly1(ByRef snapPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal curvePoint As ESRI.ArcGIS.Geometry.IPoint, _
                                        ByVal geoDEMCutLayer As ESRI.ArcGIS.Carto.IRasterLayer, ByVal cellSize As Double) As Boolean
        ' Points accumulate across levels here too, so level 2 makes 32 identify calls, the 8
        ' level 1 neighbours again plus the new ring. Because the centre is never tested, a
        ' snapPoint on a numeric cell is moved to a neighbour whenever any cell within nine levels
        ' is numeric.
        On Error GoTo ErrHand
        Dim sCell As String
        Dim dMinSquareD As Double, dSquareDist As Double, x As Double, y As Double, X1 As Double, Y1 As Double, min As Double
        Dim i As Integer, j As Short, k As Short, iLevel As Integer
        Dim pIdentifyArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify
        Dim pIdentifyResult As ESRI.ArcGIS.Carto.IIdentifyResults
        Dim pIdentifyObject As ESRI.ArcGIS.Carto.IIdentifyObj
        Dim pIdentifyDEM As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim pArealFeature As ESRI.ArcGIS.Carto.IArealIdentifyObj
        Dim pArealMPts As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pUnitMPts1 As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pMapPt As ESRI.ArcGIS.Geometry.IPoint, pMapPt1 As ESRI.ArcGIS.Geometry.IPoint

        pArealMPts = New ESRI.ArcGIS.Geometry.Multipoint
        pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint

        Dim yRow As Short, xCol As Short

        x = snapPoint.X
        y = snapPoint.Y
        For iLevel = 1 To 9
            pUnitMPts1 = New ESRI.ArcGIS.Geometry.Multipoint
            For j = -iLevel To iLevel
                For k = -iLevel To iLevel
                    ' This drops only the centre.
                    If Not (j = 0) Or Not (k = 0) Then
                        pMapPt1 = New ESRI.ArcGIS.Geometry.Point
                        pMapPt1.X = x + j * cellSize
                        pMapPt1.Y = y + k * cellSize
                        pArealMPts.AddPoint(pMapPt1)
                    End If
                Next
            Next

            ' find the closest cell within the study area 
            i = 0


            pIdentify = geoDEMCutLayer
            While i <> pArealMPts.PointCount
                pMapPt = pArealMPts.Point(i)
                pIdentifyArray = pIdentify.Identify(pMapPt)

                If Not pIdentifyArray Is Nothing Then
                    pIdentifyDEM = pIdentifyArray.Element(0)

                    sCell = pIdentifyDEM.MapTip

                    If IsNumeric(sCell) Then
                        pUnitMPts1.AddPoint(pMapPt)
                        ' With a single hit this assignment is the final result, because the
                        ' distance pass runs only for two or more hits.
                        snapPoint = pMapPt
                    End If
                End If
                i = i + 1
            End While

            'find the minimum square dist if there is more than one point within the study area
            dSquareDist = 0
            If pUnitMPts1.PointCount > 1 Then
                i = 0
                While i <> pUnitMPts1.PointCount
                    pMapPt = pUnitMPts1.Point(i)
                    dSquareDist = (curvePoint.X - pMapPt.X) * (curvePoint.X - pMapPt.X) + (curvePoint.Y - pMapPt.Y) * (curvePoint.Y - pMapPt.Y)
                    If i = 0 Then
                        dMinSquareD = dSquareDist
                        snapPoint = pMapPt
                    Else
                        If dSquareDist < dMinSquareD Then
                            dMinSquareD = dSquareDist
                            snapPoint = pMapPt
                        End If
                    End If
                    i = i + 1
                End While
            End If

            ' If no level finds a numeric cell, snapPoint is returned unchanged and the result is
            ' still True.
            If pUnitMPts1.PointCount > 0 Then
                Exit For
            End If


        Next

        Return True
ErrHand:
        Return False

    End Function

End Class
