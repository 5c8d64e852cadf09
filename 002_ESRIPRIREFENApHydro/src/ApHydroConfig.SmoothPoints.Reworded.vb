Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.APUniqueIDMgr
Imports System.IO
Imports SDF2XML

<CLSCompliant(False)>
Public Class ApHydroConfig
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig

    ''' <summary>
    ''' Smooth list of points
    ''' </summary>
    ''' <param name="lPoints">Input list of points</param>
    ''' <remarks>New</remarks>
    Public Shared Function SmoothListofPoints(ByVal lPoints As List(Of PointElev), ByRef lSmoothedPoints As List(Of PointElev),
                                           Optional ByRef strMsg As String = "", Optional bReverse As Boolean = False,
                                           Optional ByVal lFinalReversingPoint As Integer = -1) As Boolean
        '2013-04-11
        '2015-01-27: changed smooth method with predefined slope on selected path
        '2022-04-21: add reverse for special cases, e.g., Host location is provided in the list of points
        SmoothListofPoints = True

        Dim st As Long = DateTime.Now.Ticks
        '  Return list 
        Dim i As Long, strMsg2 As String
        Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double, s1 As Double, s2 As Double, z1 As Double, z2 As Double
        Dim dz As Double, dl As Double, dz_dl As Double, lstNewPointElev As PointElev, dl_total As Double, dz_dl_pre As Double, dz_pre As Double, dz_dl_next As Double
        Dim j As Int32, ptElev As PointElev, k As Int32, l As Int32, m As Int32
        Dim pList As PointElev, ddCollection3 As dCollection
        Dim strD As String, d_dist As Double, dReverseZ As Double, lTmpPoints As List(Of PointElev)
        Dim lSmoothedPoints2 As List(Of PointElev)
        Dim lSmoothedPoints3 As List(Of PointElev)
        Try
            strMsg = ""
            'list of smoothed points
            lSmoothedPoints = New List(Of PointElev)()
            ' -1 means there is no turning point. Any other value must be a valid index, or the
            ' exception makes the function return False.
            If lFinalReversingPoint = -1 Then
                If bReverse Then
                    'reverse list of points for special cases
                    lTmpPoints = New List(Of PointElev)()
                    For i = 0 To lPoints.Count - 1
                        lTmpPoints.Add(lPoints(lPoints.Count - 1 - i))
                    Next
                    lPoints = New List(Of PointElev)()
                    ' lPoints is ByVal, so replacing it here does not change the caller's list.
                    lPoints = lTmpPoints
                End If
            Else
                lTmpPoints = New List(Of PointElev)()
                If Not bReverse Then
                    ' Example with a turning point of 2: a b c d e is smoothed as c b a d e.
                    For i = 0 To lFinalReversingPoint
                        lTmpPoints.Add(lPoints(lFinalReversingPoint - i))
                    Next
                    For i = lFinalReversingPoint + 1 To lPoints.Count - 1
                        lTmpPoints.Add(lPoints(i))
                    Next
                Else
                    ' The head 0..p-1 keeps its order. The tail from p to the end is taken
                    ' backwards, so it is smoothed running from the last point toward p.
                    lSmoothedPoints2 = New List(Of PointElev)()
                    For i = 0 To lFinalReversingPoint - 1
                        lTmpPoints.Add(lPoints(i))
                    Next
                    For i = lPoints.Count - 1 To lFinalReversingPoint Step -1
                        lSmoothedPoints2.Add(lPoints(i))
                    Next
                End If
                lPoints = New List(Of PointElev)()
                lPoints = lTmpPoints
            End If
            'loop through list of points
            For k = 0 To lPoints.Count - 1
                'different for different stream
                Try
                    ptElev = lPoints(k)
                    ' A new point is added for the anchor, but rewritten run points are added as
                    ' the same objects taken from lPoints.
                    lstNewPointElev = New PointElev()
                    lstNewPointElev.X = ptElev.X
                    lstNewPointElev.Y = ptElev.Y
                    lstNewPointElev.Z = ptElev.Z
                    lstNewPointElev.S = ptElev.S
                    lSmoothedPoints.Add(lstNewPointElev)
                    'check slpe
                    If k < lPoints.Count - 1 Then
                        pList = lPoints(k + 1)
                        If pList.Z > lstNewPointElev.Z Then
                            '' Longitudinal smoothing
                            ''from 2 to n-1, if Hj < Hj+1 then
                            ''   Find m= Hj+m > Hj OR Hj+m < Hj
                            ''   for i=j+1 to m-1 Hi=Hj‘Smooth using  Hi = Hj OR using Hj+m
                            ''END if
                            ''END for
                            ''If Hm > Hj then
                            ''   For i = j+1 to m-1  Hi = Hi - (Hj-Hm)/(Hj-Hm) * distance from (Xi,Yi) to (Xm, Ym)
                            ''End for
                            m = k + 2
                            ' Finds the first point from k+2 on that is lower than z(k). If none
                            ' is lower, the loop ends with l = Count and pList is the last point.
                            ' If k+2 is past the end, l stays k+2 and pList is still point k+1.
                            l = m
                            If m <= lPoints.Count - 1 Then
                                For l = m To lPoints.Count - 1
                                    pList = lPoints(l)
                                    If pList.Z < lstNewPointElev.Z Then
                                        ' => z(k+1) < z(k)
                                        Exit For
                                    End If
                                Next
                            End If
                            '
                            If pList.Z > lstNewPointElev.Z Then
                                ' an error, placed it manually(z(m) > z(k))
                                For j = k + 1 To l - 1
                                    ' No lower point lies ahead, so the run from k+1 to l-1 is
                                    ' flattened to z(k) and never rises.
                                    ptElev = lPoints(j)
                                    ptElev.Z = lstNewPointElev.Z
                                    lSmoothedPoints.Add(ptElev)
                                Next
                            Else
                                ''Else with dollars for i = j+1 to m-1
                                ''    smooth the line between Hj and Hm as distance ratio (dist from j to i / dist from Xj to m) 
                                ''End for
                                ddCollection3 = New dCollection()
                                ' When pList.Z equals z(k), dReverseZ is 0 and the run is set to
                                ' z(k), the same as flattening.
                                d_dist = 0
                                For j = k + 1 To l - 1
                                    dl = Math.Sqrt(Math.Pow((lPoints(j).X - lPoints(j - 1).X), 2) + Math.Pow((lPoints(j).Y - lPoints(j - 1).Y), 2))
                                    d_dist += dl
                                    ' The key must be built with Str(j) here and in GetValue
                                    ' below, or the lookup will not match.
                                    ddCollection3.Add(d_dist, Str(j))
                                Next
                                For j = k + 1 To l - 1
                                    ptElev = lPoints(j)
                                    dl = CDbl(ddCollection3.GetValue(Str(j)))
                                    ' A point whose running distance from k is zero takes z(k),
                                    ' so coincident points stay in the output.
                                    ' This check also keeps d_dist=0 from being a
                                    ' divisor.
                                    If dl <> 0 Then
                                        ' Interpolates by distance from k. Example: z(k)=10, next
                                        ' points 12 and 11, then z(l)=6, each step 5 long.
                                        ' d_dist=10, so the first gets 10-(4/10*5)=8 and the
                                        ' second 10-(4/10*10)=6, the value of point l.
                                        dReverseZ = (lstNewPointElev.Z - pList.Z) / d_dist * dl
                                        dz = lstNewPointElev.Z - dReverseZ
                                        ptElev.Z = dz
                                    Else
                                        ptElev.Z = lstNewPointElev.Z
                                    End If
                                    lSmoothedPoints.Add(ptElev)
                                Next
                            End If
                            ' Next turns k into l, so the rewritten run is skipped and point l
                            ' becomes the next anchor.
                            k = l - 1
                        End If
                    End If
                Catch ex As Exception
                    ' An error at one point is logged and the loop goes on, so that point can be
                    ' missing from the result.
                    Write2Log("SmoothListofPoints " + ex.ToString(), False, -1, True, "", Nothing)
                End Try
            Next
            '2022-04-21
            If Not lSmoothedPoints2 Is Nothing AndAlso lSmoothedPoints2.Count > 0 Then
                lPoints = New List(Of PointElev)
                lPoints = lSmoothedPoints2
                '
                lSmoothedPoints3 = New List(Of PointElev)()
                ' Same smoothing as the main pass, applied to the reversed tail only.
                For k = 0 To lPoints.Count - 1
                    'different for different stream
                    Try
                        ptElev = lSmoothedPoints2(k)
                        lstNewPointElev = New PointElev()
                        lstNewPointElev.X = ptElev.X
                        lstNewPointElev.Y = ptElev.Y
                        lstNewPointElev.Z = ptElev.Z
                        lstNewPointElev.S = ptElev.S
                        lSmoothedPoints3.Add(lstNewPointElev)
                        'check slpe
                        If k < lPoints.Count - 1 Then
                            pList = lSmoothedPoints2(k + 1)
                            If pList.Z > lstNewPointElev.Z Then
                                '' Longitudinal smoothing
                                ''from 2 to n-1, if Hj < Hj+1 then
                                ''   Find m= Hj+m > Hj OR Hj+m < Hj
                                ''   for i=j+1 to m-1 Hi=Hj‘Smooth using  Hi = Hj OR using Hj+m
                                ''END if
                                ''END for
                                ''If Hm > Hj then
                                ''   For i = j+1 to m-1  Hi = Hi - (Hj-Hm)/(Hj-Hm) * distance from (Xi,Yi) to (Xm, Ym)
                                ''End for
                                m = k + 2
                                l = m
                                If m <= lPoints.Count - 1 Then
                                    For l = m To lPoints.Count - 1
                                        pList = lSmoothedPoints2(l)
                                        If pList.Z < lstNewPointElev.Z Then
                                            ' => z(k+1) < z(k)
                                            Exit For
                                        End If
                                    Next
                                End If
                                '
                                If pList.Z > lstNewPointElev.Z Then
                                    ' an error, placed it manually(z(m) > z(k))
                                    For j = k + 1 To l - 1
                                        ptElev = lSmoothedPoints2(j)
                                        ptElev.Z = lstNewPointElev.Z
                                        lSmoothedPoints3.Add(ptElev)
                                    Next
                                Else
                                    ''Else with dollars for i = j+1 to m-1
                                    ''    smooth the line between Hj and Hm as distance ratio (dist from j to i / dist from Xj to m) 
                                    ''End for
                                    ddCollection3 = New dCollection()
                                    d_dist = 0
                                    For j = k + 1 To l - 1
                                        dl = Math.Sqrt(Math.Pow((lSmoothedPoints2(j).X - lSmoothedPoints2(j - 1).X), 2) + Math.Pow((lSmoothedPoints2(j).Y - lSmoothedPoints2(j - 1).Y), 2))
                                        d_dist += dl
                                        ddCollection3.Add(d_dist, Str(j))
                                    Next
                                    For j = k + 1 To l - 1
                                        ptElev = lSmoothedPoints2(j)
                                        dl = CDbl(ddCollection3.GetValue(Str(j)))
                                        If dl <> 0 Then
                                            dReverseZ = (lstNewPointElev.Z - pList.Z) / d_dist * dl
                                            dz = lstNewPointElev.Z - dReverseZ
                                            ptElev.Z = dz
                                        Else
                                            ptElev.Z = lstNewPointElev.Z
                                        End If
                                        lSmoothedPoints3.Add(ptElev)
                                    Next
                                End If
                                k = l - 1
                            End If
                        End If
                    Catch ex As Exception
                        Write2Log("SmoothListofPoints " + ex.ToString(), False, -1, True, "", Nothing)
                    End Try
                Next
            End If
            If lFinalReversingPoint = -1 Then
                If bReverse Then
                    'reverse list of points for special cases
                    lTmpPoints = New List(Of PointElev)()
                    For i = 0 To lSmoothedPoints.Count - 1
                        lTmpPoints.Add(lSmoothedPoints(lSmoothedPoints.Count - 1 - i))
                    Next
                    lSmoothedPoints = New List(Of PointElev)()
                    lSmoothedPoints = lTmpPoints
                End If
            Else
                lTmpPoints = New List(Of PointElev)()
                If Not bReverse Then
                    ' Applies the same reversal of 0..lFinalReversingPoint as on the way in, which
                    ' is its own inverse. Positions only line up if smoothing kept every point.
                    For i = 0 To lFinalReversingPoint
                        lTmpPoints.Add(lSmoothedPoints(lFinalReversingPoint - i))
                    Next
                    For i = lFinalReversingPoint + 1 To lSmoothedPoints.Count - 1
                        lTmpPoints.Add(lSmoothedPoints(i))
                    Next
                Else
                    For i = 0 To lFinalReversingPoint - 1
                        lTmpPoints.Add(lSmoothedPoints(i))
                    Next
                    For i = 0 To lSmoothedPoints3.Count - 1
                        ' Reverses the separately smoothed tail back into the input order and
                        ' appends it after the head.
                        lTmpPoints.Add(lSmoothedPoints3(lSmoothedPoints3.Count - 1 - i))
                    Next
                End If
                lSmoothedPoints = New List(Of PointElev)()
                lSmoothedPoints = lTmpPoints
            End If
            Return True
        Catch ex As Exception
            ' On any failure lSmoothedPoints may be partial, so callers must check the return
            ' value.
            SmoothListofPoints = False
            strMsg = strMsg + " " + vbNewLine + "SmoothListofPoints error " + Err.Description
            Write2Log(strMsg + " " + vbNewLine + "SmoothListofPoints error " + Err.Description, False, -1, True, "", Nothing)
        Finally
        End Try
    End Function

    Public Shared Function StringReplaceChars(ByVal strIn As String, ByVal StrRemove As String, ByVal strReplace As String) As String
        StringReplaceChars = ""
        StringReplaceChars = strIn
        Dim i As Int32, lBMPCount As Int32, strBMPTmp() As String
        ' The pieces returned by stringparser are joined with strReplace in their order. A count
        ' of zero or less returns strIn unchanged.
        lBMPCount = stringparser(strIn, StrRemove, strBMPTmp)
        If lBMPCount <= 0 Then Exit Function
        StringReplaceChars = ""
        For i = 0 To lBMPCount - 1
            If i = 0 Then
                StringReplaceChars = strBMPTmp(i)
            Else
                StringReplaceChars = StringReplaceChars + strReplace + strBMPTmp(i)
            End If
        Next
    End Function

End Class
