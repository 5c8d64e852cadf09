' Two shared helpers of the hydro configuration class. The first makes an ordered list of
' elevation points stop rising along its direction of travel. The second rejoins string pieces
' with a replacement separator. SmoothListofPoints reorders the input according to bReverse and
' lFinalReversingPoint, then walks the ordered points, copying each anchor point and either
' flattening or linearly lowering any run that climbs above it, and at the end puts the result
' back into the caller's order. When bReverse is set together with a reversing index, the tail
' from the last point back to that index is smoothed as a separate run and spliced back after the
' head.
Option Strict Off
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Editor
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Framework
Partial Public Class ApHydroConfig
    Inherits ApConfig

#Region "HARV"

    ''' <summary>
    ''' Returns True and fills the ByRef lSmoothedPoints on success. With lFinalReversingPoint = -1,
    ''' bReverse True processes the whole list from end to start. With an index F, bReverse False
    ''' processes F down to 0 and then F+1 onward as one sequence; bReverse True processes 0..F-1
    ''' forward and, as a separate run, the last point back to F.
    ''' </summary>
    Public Shared Function SmoothListofPoints(ByVal lPoints As List(Of PointElev), ByRef lSmoothedPoints As List(Of PointElev), Optional ByVal strMsg As String = "", Optional ByVal bReverse As Boolean = False, Optional ByVal lFinalReversingPoint As Integer = -1) As Boolean
        Dim lReversePoints As List(Of PointElev) = Nothing
        Dim lSmoothedReversePoints As List(Of PointElev) = Nothing
        Try
            Dim dPerSummedLength As Double
            Dim dDistance As Double

            strMsg = ""
            lSmoothedPoints = New List(Of PointElev)
            Dim i As Integer
            Dim k As Integer
            Dim j As Integer
            Dim pPerShedCol As dCollection
            Dim pPv As PointElev, pPvPrev As PointElev, pPvNext As PointElev, pPvInterp As PointElev
            Dim dElev As Double

            If lFinalReversingPoint = -1 Then
                If bReverse Then
                    Dim lRPoints As New List(Of PointElev)
                    For i = 0 To lPoints.Count - 1
                        lRPoints.Add(lPoints(lPoints.Count - 1 - i))
                    Next
                    lPoints = New List(Of PointElev)
                    lPoints = lRPoints
                End If
            Else
                Dim lR As New List(Of PointElev)
                If bReverse = False Then
                    ' Example: with five points and F = 2 the processing order becomes 2,1,0,3,4.
                    For i = 0 To lFinalReversingPoint
                        lR.Add(lPoints(lFinalReversingPoint - i))
                    Next
                    For i = lFinalReversingPoint + 1 To lPoints.Count - 1
                        lR.Add(lPoints(i))
                    Next
                Else
                    lReversePoints = New List(Of PointElev)
                    ' Example: with five points and F = 2 the head is 0,1 and lReversePoints holds
                    ' 4,3,2, so index F starts the reversed tail rather than ending the head.
                    For i = 0 To lFinalReversingPoint - 1
                        lR.Add(lPoints(i))
                    Next
                    For i = lPoints.Count - 1 To lFinalReversingPoint Step -1
                        lReversePoints.Add(lPoints(i))
                    Next

                End If

                lPoints = New List(Of PointElev)
                lPoints = lR

            End If

            'For all points with greater elevation before it than after it, find the point with the 
            ' the next lowest greater elevation and interpolate the elevations of the intermediate points to 
            'go from high to low

            For i = 0 To lPoints.Count - 1
                Try
                    pPv = lPoints.Item(i)
                    ' The anchor goes to the output as a new PointElev built field by field from
                    ' X, Y, Z and S.
                    pPvPrev = New PointElev
                    pPvPrev.X = pPv.X
                    pPvPrev.Y = pPv.Y
                    pPvPrev.Z = pPv.Z
                    pPvPrev.S = pPv.S
                    lSmoothedPoints.Add(pPvPrev)

                    'BUG 7283
                    If i < lPoints.Count - 1 Then
                        pPvNext = lPoints.Item(i + 1) 'BUG 7283
                        ' A climb right after the anchor starts a run; a level or falling
                        ' successor needs no change.
                        If pPvNext.Z > pPvPrev.Z Then 'BUG 7283 
                            '   element k+1 > k then find the next lowest elevation e.g. k+2 if this 
                            'still results in an upstream rise then make it "k+3" etc
                            '  interpolate k+1, k+2 , etc back to element k
                            'for i+1 to next<preelem and for next<prez points get next element
                            j = i + 2
                            ' Search from i+2 for the first point strictly lower than the anchor,
                            ' leaving k at its index. If none exists, k ends as Count and pPvNext
                            ' is the last point, also when the loop body never runs because i+2 is
                            ' past the end.
                            For k = j To lPoints.Count - 1
                                pPvNext = lPoints.Item(k) 'BUG 7283
                                If pPvNext.Z < pPvPrev.Z Then 'BUG 7283
                                    Exit For
                                End If
                            Next
                            ' True only when no lower point was found and the last point is still
                            ' above the anchor; every point from i+1 to the end then takes the
                            ' anchor elevation.
                            If pPvNext.Z > pPvPrev.Z Then 'BUG 7283
                                For j = i + 1 To k - 1
                                    pPvInterp = lPoints.Item(j)
                                    pPvInterp.Z = pPvPrev.Z
                                    lSmoothedPoints.Add(pPvInterp)
                                Next
                            Else
                                ' Here pPvNext is the lower point at k, or a last point level with
                                ' the anchor. The cumulative XY distance from the anchor to each
                                ' intermediate point is stored under key Str(j); Z plays no part
                                ' in the distance.
                                pPerShedCol = New ESRI.PRIREFEN.ApFramework.dCollection
                                dPerSummedLength = 0
                                For j = i + 1 To k - 1
                                    dDistance = Sqrt(Pow(lPoints.Item(j).X - lPoints.Item(j - 1).X, 2) + Pow(lPoints.Item(j).Y - lPoints.Item(j - 1).Y, 2))
                                    dPerSummedLength = dPerSummedLength + dDistance
                                    pPerShedCol.Add(dPerSummedLength, Str(j))
                                Next
                                For j = i + 1 To k - 1
                                    pPvInterp = lPoints.Item(j)
                                    dDistance = pPerShedCol.GetValue(Str(j))
                                    ' A zero cumulative distance means the point sits on the
                                    ' anchor's XY; it is left out of the output, and this check
                                    ' also keeps a zero total from being divided by.
                                    If dDistance <> 0 Then
                                        ' Linear drop by share of distance: anchor Z = 10, target
                                        ' Z = 8, steps of 3 and 1 give a total of 4, so the points
                                        ' get 10 - 2/4*3 = 8.5 and 10 - 2 = 8. Because the total
                                        ' stops at k-1, the last intermediate point reaches the
                                        ' target elevation.
                                        dElev = (pPvPrev.Z) - (((pPvPrev.Z) - pPvNext.Z) / dPerSummedLength * dDistance)
                                        pPvInterp.Z = dElev
                                        lSmoothedPoints.Add(pPvInterp)
                                    End If
                                Next
                            End If
                            ' Setting i to k-1 lets Next move to k, so the point that ended the
                            ' run becomes the next anchor and the run's points are not processed
                            ' again.
                            i = k - 1

                        End If
                    End If

                Catch ex As Exception
                    ' A failure on one point is logged and the loop carries on with the next
                    ' index, so that point may be missing from the output.
                    Write2Log("SmoothListofPoints " & ex.ToString, , , True)
                End Try
            Next
#Region "2 Way Sort"
            ' The tail of the bReverse-with-index case, already ordered from the last point back
            ' to the reversing index, is smoothed into its own list by the same rules as the main
            ' loop.
            If Not lReversePoints Is Nothing Then
                If lReversePoints.Count > 0 Then
                    lPoints = New List(Of PointElev)
                    lPoints = lReversePoints

                    lSmoothedReversePoints = New List(Of PointElev)
                    For i = 0 To lPoints.Count - 1
                        Try
                            pPv = lReversePoints.Item(i)
                            pPvPrev = New PointElev
                            pPvPrev.X = pPv.X
                            pPvPrev.Y = pPv.Y
                            pPvPrev.Z = pPv.Z
                            pPvPrev.S = pPv.S
                            lSmoothedReversePoints.Add(pPvPrev)

                            'BUG 7283
                            If i < lPoints.Count - 1 Then
                                pPvNext = lReversePoints.Item(i + 1) 'BUG 7283
                                If pPvNext.Z > pPvPrev.Z Then 'BUG 7283 
                                    '   element k+1 > k then find the next lowest elevation e.g. k+2 if this 
                                    'still results in an upstream rise then make it "k+3" etc
                                    '  interpolate k+1, k+2 , etc back to element k
                                    'for i+1 to next<preelem and for next<prez points get next element
                                    j = i + 2
                                    For k = j To lPoints.Count - 1
                                        pPvNext = lReversePoints.Item(k) 'BUG 7283
                                        If pPvNext.Z < pPvPrev.Z Then 'BUG 7283
                                            Exit For
                                        End If
                                    Next
                                    If pPvNext.Z > pPvPrev.Z Then 'BUG 7283
                                        For j = i + 1 To k - 1
                                            pPvInterp = lReversePoints.Item(j)
                                            pPvInterp.Z = pPvPrev.Z
                                            lSmoothedReversePoints.Add(pPvInterp)
                                        Next
                                    Else
                                        pPerShedCol = New ESRI.PRIREFEN.ApFramework.dCollection
                                        dPerSummedLength = 0
                                        For j = i + 1 To k - 1
                                            dDistance = Sqrt(Pow(lReversePoints.Item(j).X - lReversePoints.Item(j - 1).X, 2) + Pow(lReversePoints.Item(j).Y - lReversePoints.Item(j - 1).Y, 2))
                                            dPerSummedLength = dPerSummedLength + dDistance
                                            pPerShedCol.Add(dPerSummedLength, Str(j))
                                        Next
                                        For j = i + 1 To k - 1
                                            pPvInterp = lReversePoints.Item(j)
                                            dDistance = pPerShedCol.GetValue(Str(j))
                                            If dDistance <> 0 Then
                                                dElev = (pPvPrev.Z) - (((pPvPrev.Z) - pPvNext.Z) / dPerSummedLength * dDistance)
                                                pPvInterp.Z = dElev
                                                lSmoothedReversePoints.Add(pPvInterp)
                                            End If
                                        Next
                                    End If
                                    ' As in the main loop, the next pass starts at the point that
                                    ' ended the run.
                                    i = k - 1
                                End If
                            End If

                        Catch ex As Exception
                            Write2Log("SmoothListofPoints " & ex.ToString, , , True)
                        End Try
                    Next
                End If
            End If


#End Region
            ' The initial reordering is undone so the result follows the caller's point order
            ' again.
            If lFinalReversingPoint = -1 Then
                If bReverse Then
                    Dim lRPoints As New List(Of PointElev)
                    For i = 0 To lSmoothedPoints.Count - 1
                        lRPoints.Add(lSmoothedPoints(lSmoothedPoints.Count - 1 - i))
                    Next
                    lSmoothedPoints = New List(Of PointElev)
                    lSmoothedPoints = lRPoints
                End If
            Else

                Dim lR As New List(Of PointElev)
                If bReverse = False Then
                    ' The first F+1 output entries were built in the order F down to 0, so reading
                    ' them backwards restores 0..F.
                    For i = 0 To lFinalReversingPoint
                        lR.Add(lSmoothedPoints(lFinalReversingPoint - i))
                    Next
                    For i = lFinalReversingPoint + 1 To lSmoothedPoints.Count - 1
                        lR.Add(lPoints(i))
                    Next
                Else
                    For i = 0 To lFinalReversingPoint - 1
                        lR.Add(lSmoothedPoints(i))
                    Next
                    ' The smoothed tail was built from the end backward, so it is appended in
                    ' reverse to continue after the head in original order.
                    For i = 0 To lSmoothedReversePoints.Count - 1
                        lR.Add(lSmoothedReversePoints(lSmoothedReversePoints.Count - 1 - i))
                    Next
                End If

                lSmoothedPoints = New List(Of PointElev)
                lSmoothedPoints = lR

            End If
            SmoothListofPoints = True

        Catch ex As Exception
            ' Only errors outside the per-point Try blocks reach here; the message is written to
            ' the log and False is returned.
            SmoothListofPoints = False
            strMsg = strMsg + " " & vbCrLf + "SmoothListofPoints error " + Err.Description
            Write2Log(strMsg + " " & vbCrLf + "SmoothListofPoints error " + Err.Description)
        End Try
    End Function
    ''' <summary>
    ''' Rejoins the pieces that stringparser gives for strIn and StrRemove, with strReplace between
    ''' consecutive pieces; when the count it returns is zero, strIn comes back unchanged. Example:
    ''' pieces "a", "b", "c" with strReplace "-" give "a-b-c".
    ''' </summary>
    Public Shared Function StringReplaceChars(ByVal strIn As String, ByVal StrRemove As String, ByVal strReplace As String) As String
        Dim pStrings() As String
        Dim iStr1 As Integer
        Dim i As Integer
        Dim strReturn As String
        strReturn = strIn
        iStr1 = stringparser(strIn, StrRemove, pStrings)
        If iStr1 > 0 Then
            strReturn = ""
            For i = 0 To iStr1 - 1
                ' The first piece starts the result with no leading separator, so n pieces get n-1
                ' copies of strReplace.
                If i = 0 Then
                    strReturn = pStrings(i)
                Else
                    strReturn = strReturn + strReplace + pStrings(i)
                End If
            Next

        End If
        StringReplaceChars = strReturn
        pStrings = Nothing
        strReturn = ""
    End Function
#End Region


End Class
