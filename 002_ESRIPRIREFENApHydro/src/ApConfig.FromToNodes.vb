Option Explicit On
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Set From_Node and To_Node values for lines digitized underground based on matching coordinates
    ''' Use this method to set to and from node values for Reach_Line layer. Uses Setting to create to 
    ''' and from nodes of connected reaches.
    ''' </summary>
    ''' <param name="pFC">FeatureClas</param>
    ''' <param name="FromNodeFld">Optional. Default is "FROM_NODE"</param>
    ''' <param name="ToNodeFld">Optional. Default is "TO_NODE"</param>
    ''' <param name="sMsg">Optional Output. Processing summary message</param>
    ''' <returns>long, 0 If successful. </returns>
    ''' <remarks></remarks>
    ''' 
    '''  TDX-Hydro Reach_line features start and end at a node. 
    '''  This ensures proper network connectivity and allows data aggregation from drainage points to reach lines
    '''  from reach lines to waterareas
    '''  This also allows ability to traverse upstream and downstream from any reach to waterarea
    ''' 
    Public Shared Function SetFromToNode(ByVal pFC As IFeatureClass, _
           Optional ByVal FromNodeFld As String = "FROM_NODE", _
           Optional ByVal ToNodeFld As String = "TO_NODE", _
                                Optional ByRef sMsg As String = "") As Long
        Dim pFeat As IFeature
        Dim pCursor As IFeatureCursor = Nothing
        Dim pPolyline As IPolyline

        Dim ndx As Integer
        Dim lCount As DateTime
        Dim nPts As Integer
        Dim ptList As List(Of ESRI.ArcGIS.Geometry.Point)
        Dim pPt As IPoint
        Dim fldPos1, fldPos2 As Integer
        Dim ptFrom As IPoint
        Dim ptTo As IPoint
        Dim fromNodeID As Integer = -1
        Dim toNodeID As Integer = -1
        Dim nTol As Double
        Dim nStart As Integer
        Dim nDist As Double
        Dim sTemp As Long = System.DateTime.Now.Ticks
        Dim pField As IField

        Dim lenPos As Integer
        Dim nMin, nMax, nSum As Double
        Dim npoints As Integer
        Dim lStatus As Long
        Const LL As Long = 1

        ' This stays 0 unless a feature or the whole pass fails. Failures also show in the log and
        ' in sMsg.
        SetFromToNode = 0
        Try

            Dim dblTol As Double = 0.0F
            ' get iteration number
            nStart = 0
            lCount = System.DateTime.Now
            npoints = 10000
            ptList = New List(Of ESRI.ArcGIS.Geometry.Point)(npoints)


            ' FindField gives -1 when the field is absent. This test also skips a field at
            ' position 0.
            lenPos = pFC.Fields.FindField("Shape_Length")
            If (lenPos > 0) Then
                pField = pFC.Fields.Field(lenPos)
                ' GetStats fills its outputs in the order max, min, mean, sum. So dblTol receives
                ' the minimum Shape_Length, and nMin receives the mean. The return value is the
                ' record count, which is reused below as the progress total.
                lStatus = GetStats(pFC, pField.Name, nMax, dblTol, nMin, nSum)
                'check max and min here so we can know if Tol makes sense
                npoints = lStatus
            End If

            ' A missing Shape_Length field or failed statistics leave dblTol at zero, so the
            ' shortest length is found by a full scan instead. If that is also zero, nTol is zero
            ' and only endpoints that coincide exactly share a node.
            If dblTol <= 0.0F Then
                dblTol = GetMinLengthFC(pFC)
            End If
            ' The tolerance is a twentieth of the shortest reach, and it is squared so distances
            ' can be compared without a square root. Example: a shortest reach of 100 gives a
            ' tolerance of 5 and an nTol of 25. Endpoints 3 and 3 apart give 9 + 9 = 18, which
            ' matches.
            dblTol = dblTol / 20.0F
            nTol = dblTol * dblTol

            fldPos1 = pFC.Fields.FindField(FromNodeFld)

            fldPos2 = pFC.Fields.FindField(ToNodeFld)

            pCursor = pFC.Update(Nothing, False)
            pFeat = pCursor.NextFeature
            While Not pFeat Is Nothing
                nStart = nStart + 1
                ' A feature that throws is logged and keeps its old node values, and the loop goes
                ' on. A node field that is not found has position -1, so with a wrong field name
                ' every feature fails here.
                Try
                    ' ShapeCopy returns a clone, so points kept in ptList are not tied to the
                    ' feature's stored shape.
                    pPolyline = pFeat.ShapeCopy
                    ptFrom = pPolyline.FromPoint
                    ptTo = pPolyline.ToPoint
                    fromNodeID = -1 : toNodeID = -1

                    ' first point is always start
                    ' for reach lines the first point is always From and last point is always To
                    ' so work with polyline reverse to determine set to and from points
                    If nStart > 1 Then
                        nPts = ptList.Count - 1
                        ' The scan runs from the newest point back. When several stored points lie
                        ' within tolerance, the one with the highest index wins. Each feature
                        ' scans every stored node, so total time grows with the square of the node
                        ' count.
                        For ndx = nPts To 0 Step -1
                            pPt = ptList.Item(ndx)

                            If fromNodeID < 0 Then
                                nDist = (pPt.X - ptFrom.X) * (pPt.X - ptFrom.X) + (pPt.Y - ptFrom.Y) * (pPt.Y - ptFrom.Y)
                                If nDist <= nTol Then
                                    ' Node IDs are the list index plus one, so they start at 1 and
                                    ' equal ptList.Count right after an Add.
                                    fromNodeID = ndx + 1
                                End If
                            End If
                            If toNodeID < 0 Then
                                nDist = (pPt.X - ptTo.X) * (pPt.X - ptTo.X) + (pPt.Y - ptTo.Y) * (pPt.Y - ptTo.Y)
                                If nDist <= nTol Then
                                    toNodeID = ndx + 1
                                End If
                            End If
                            If fromNodeID > 0 AndAlso toNodeID > 0 Then Exit For
                        Next
                    End If
                    ' add point if not found; the first feature, with no search, adds its ends, one node
                    ' for both ends of a closed line
                    If fromNodeID < 0 Then
                        ptList.Add(ptFrom)
                        fromNodeID = ptList.Count

                    End If
                    If toNodeID < 0 AndAlso (ptTo.X - ptFrom.X) * (ptTo.X - ptFrom.X) + (ptTo.Y - ptFrom.Y) * (ptTo.Y - ptFrom.Y) <= nTol Then
                        toNodeID = fromNodeID
                    End If
                    If toNodeID < 0 Then
                        ptList.Add(ptTo)
                        toNodeID = ptList.Count
                    End If

                    pFeat.Value(fldPos1) = fromNodeID
                    pFeat.Value(fldPos2) = toNodeID
                    pCursor.UpdateFeature(pFeat)

                Catch ex As Exception

                    write2Log("SetFromToNode,-289 " & ex.ToString() & ", " & nStart.ToString(), False, sTemp)
                    SetFromToNode = -1
                End Try
                pFeat = pCursor.NextFeature

                ' The progress total is the Shape_Length record count, or 10000 when that field is
                ' absent. DoEvents keeps the form responsive during the long pass.
                If nStart Mod 100 = 0 Then
                    apProgMgr.SetMsg(lCount.ToString() & " Processing " & nStart.ToString() & " of " & npoints.ToString())
                    System.Windows.Forms.Application.DoEvents()
                End If

            End While
            nPts = ptList.Count
            apProgMgr.SetMsg("Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & "End:" & System.DateTime.Now.ToString())
            GoTo exitFunc
        Catch ex As Exception

            write2Log("SetFromToNode,_3049 " & ex.ToString(), False, sTemp)
            SetFromToNode = -1
        Finally
            ' The COM cursor is released now rather than at garbage collection. This runs on
            ' success and on failure.
            If pCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' 10000000 is the number of DateTime ticks in one second.
            If (ApConfigBasic.ProgDebugLevel And LL) = LL Then write2Log("Processing " & nStart.ToString() & " recs. " & "nPoints=" & nPts.ToString() & ", ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s"))
            ' Built in Finally so the caller gets a summary whether or not the loop completed.
            sMsg = " Processing " & nStart.ToString() & " recs. " & vbCrLf & "nPoints=" & nPts.ToString() & vbCrLf & "ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s") & vbCrLf & _
                "Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & " End:" & System.DateTime.Now.ToString()
        End Try
exitFunc:
        Return SetFromToNode
    End Function

    ''' <summary>
    ''' Set From_Node and To_Node values for lines digitized underground based on matching coordinates
    ''' Use this method to set to and from node values for Reach_Line layer. Uses Setting to create to 
    ''' and from nodes of connected reaches.
    ''' </summary>
    ''' <param name="pFC">FeatureClas</param>
    ''' <param name="FromNodeFld">Optional. Default is "FROM_NODE"</param>
    ''' <param name="ToNodeFld">Optional. Default is "TO_NODE"</param>
    ''' <param name="sMsg">Optional Output. Processing summary message</param>
    ''' <returns>long, 0 If successful. </returns>
    ''' <remarks></remarks>
    ''' 
    '''  TDX-Hydro Reach_line features start and end at a node. 
    '''  This ensures proper network connectivity and allows data aggregation from drainage points to reach lines
    '''  from reach lines to waterareas
    '''  This also allows ability to traverse upstream and downstream from any reach to waterarea
    '''
    Public Shared Function SetFromToNodeDict(ByVal pFC As IFeatureClass, _
           Optional ByVal FromNodeFld As String = "FROM_NODE", _
           Optional ByVal ToNodeFld As String = "TO_NODE", _
                               Optional ByRef sMsg As String = "", _
                               Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim pFeat As IFeature = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim pPolyline As IPolyline = Nothing
        Dim ptFrom As IPoint = Nothing
        Dim ptTo As IPoint = Nothing
        Dim fromNodeID As Integer
        Dim toNodeID As Integer

        Dim nStart As Integer = 0
        Dim lCount As DateTime
        Dim nPts As Integer
        Dim strPtDict As Dictionary(Of String, Integer) = Nothing
        Dim fldPos1, fldPos2 As Integer
        Dim ds As Long
        Dim sTemp As Long = System.DateTime.Now.Ticks
        Dim npoints As Integer

        Dim nTol As Double = 0.0F
        Const LL As Long = 1

        SetFromToNodeDict = 0
        Dim strfromN As String
        Dim strtoN As String
        Dim sb As New System.Text.StringBuilder()
        Dim nullpoint As String = ""

        Try
            ' get iteration number

            nTol = 0.0F
            strPtDict = New Dictionary(Of String, Integer)

            fldPos1 = pFC.Fields.FindField(FromNodeFld)

            fldPos2 = pFC.Fields.FindField(ToNodeFld)
            nStart = 0
            lCount = System.DateTime.Now
            npoints = 10000

            ds = System.DateTime.Now.Ticks
            ' The feature count only sets the progress total.
            npoints = pFC.FeatureCount(Nothing)
            'For limited count Use DataStat Max to figure number wil not work
            'as From nodes and To Node values are unique for the US and each reach line has a unique from and to node except when
            'reaches meet at a node (flcl)

            pCursor = pFC.Update(Nothing, False)
            pFeat = pCursor.NextFeature
            strfromN = ""
            strtoN = ""
            While Not pFeat Is Nothing
                nStart = nStart + 1
                Try

                    pPolyline = pFeat.Shape
                    ptFrom = pPolyline.FromPoint
                    ptTo = pPolyline.ToPoint

                    ' Matching is exact on the formatted text, so two endpoints share a node only
                    ' when both coordinates round to the same digits. With "0.000000", X values
                    ' 12.3456784 and 12.3456781 both give "12.345678". Format follows the current
                    ' culture.
                    strfromN = Format(ptFrom.X, sPrecisionFormat) & "," & Format(ptFrom.Y, sPrecisionFormat)
                    strtoN = Format(ptTo.X, sPrecisionFormat) & "," & Format(ptTo.Y, sPrecisionFormat)

                    ' When both ends format alike, as on a closed loop, the feature gets one node
                    ' for both ends. Otherwise the from and to nodes are looked up separately.
                    If strfromN <> strtoN Then
                        '' as point strings should be unique we should be able to find from node
                        ' and add to node always
                        fromNodeID = -1 : toNodeID = -1
                        ' On the first feature the dictionary is empty, so adding both keys
                        ' without a lookup gives the same IDs the lookup path would.
                        If nStart > 1 Then
                            If strPtDict.ContainsKey(strfromN) Then
                                fromNodeID = strPtDict.Item(strfromN)
                            End If
                            If strPtDict.ContainsKey(strtoN) Then
                                toNodeID = strPtDict.Item(strtoN)
                            End If
                            If fromNodeID < 0 Then
                                ' Each ID is Count + 1 taken before the Add, so IDs run 1, 2, 3
                                ' with no gaps or repeats while nothing is removed.
                                fromNodeID = strPtDict.Count + 1
                                strPtDict.Add(strfromN, fromNodeID)
                            End If
                            If toNodeID < 0 Then
                                toNodeID = strPtDict.Count + 1
                                strPtDict.Add(strtoN, toNodeID)
                            End If

                        Else ' add first point
                            fromNodeID = strPtDict.Count + 1
                            strPtDict.Add(strfromN, fromNodeID)

                            toNodeID = strPtDict.Count + 1
                            strPtDict.Add(strtoN, toNodeID)
                        End If

                        pFeat.Value(fldPos1) = fromNodeID
                        pFeat.Value(fldPos2) = toNodeID
                        pCursor.UpdateFeature(pFeat)
                    Else
                        'FromNode = ToNode
                        fromNodeID = -1
                        If strPtDict.ContainsKey(strfromN) Then
                            fromNodeID = strPtDict.Item(strfromN)
                        End If
                        If fromNodeID < 0 Then
                            fromNodeID = strPtDict.Count + 1
                            strPtDict.Add(strfromN, fromNodeID)
                        End If
                        toNodeID = fromNodeID
                        pFeat.Value(fldPos1) = fromNodeID
                        pFeat.Value(fldPos2) = toNodeID
                        pCursor.UpdateFeature(pFeat)
                    End If

                Catch ex As Exception

                    ' If the failure came before the keys were formatted, strfromN and strtoN
                    ' still hold the previous feature's values in this line.
                    write2Log("SetFromToNodeDict,-289 " & pFeat.OID & "|" & strfromN & "|" & strtoN & "; " & nStart.ToString(), False, sTemp)
                    SetFromToNodeDict = -1
                Finally
                    ' Point and polyline wrappers are released per feature so COM references do
                    ' not accumulate across a large feature class.
                    If ptFrom IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(ptFrom)
                        ptFrom = Nothing
                    End If
                    If ptTo IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(ptTo)
                        ptTo = Nothing
                    End If
                    If pPolyline IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pPolyline)
                        pPolyline = Nothing
                    End If
                End Try


                ' Past the first count, each feature appends its node count and OID to sb. When
                ' the count is exactly the second value, the text is shown with a Yes/No prompt,
                ' and No ends the loop, leaving later features unnumbered. The count can grow by
                ' two per feature, so it may step over that value and never prompt.
                If strPtDict.Count > 2893244 Then
                    sb.Append(strPtDict.Count.ToString() & ": " & pFeat.OID.ToString())
                    If strPtDict.Count = 2893249 Then
                        i = MsgBox(sb.ToString(), MsgBoxStyle.YesNo)
                        If i = vbNo Then Exit While
                    End If

                End If
                pFeat = pCursor.NextFeature

                If nStart Mod 100 = 0 Then
                    apProgMgr.SetMsg(lCount.ToString() & " Processing " & nStart.ToString() & " of " & npoints.ToString() & " NodesAdded=" & strPtDict.Count.ToString() & " " & GetDSMsg(ds, -1L, 10000000L, "0.00", "s"))
                    System.Windows.Forms.Application.DoEvents()
                    ' ds is reset after each report, so the time shown covers only the last 100
                    ' features.
                    ds = System.DateTime.Now.Ticks
                End If

            End While
            nPts = strPtDict.Count
            apProgMgr.SetMsg("Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & "End:" & System.DateTime.Now.ToString())
            GoTo exitFunts
        Catch ex As Exception

            write2Log("SetFromToNode,_3049 " & ex.ToString(), False, sTemp)
            SetFromToNodeDict = -1
        Finally
            If pCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ApConfigBasic.ProgDebugLevel And LL) = LL Then write2Log("Processing " & nStart.ToString() & " recs. " & "nPoints=" & nPts.ToString() & ", ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s"))
            If strPtDict IsNot Nothing Then
                strPtDict.Clear()
                strPtDict = Nothing
            End If

            sMsg = " Processing " & nStart.ToString() & " recs. " & vbCrLf & "nPoints=" & nPts.ToString() & vbCrLf & "ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s") & vbCrLf & _
                "Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & " End:" & System.DateTime.Now.ToString()
        End Try
exitFunts:
        Return SetFromToNodeDict
    End Function

    ''' <summary>
    ''' Set From_Node and To_Node values for lines digitized underground based on matching coordinates
    ''' Use this method to set to and from node values for Reach_Line layer. Uses Setting to create to 
    ''' and from nodes of connected reaches.
    ''' this method will fail in large files due to memory constraint. 4 Million nodes for Hydrography
    ''' Use this List for test runs only
    ''' a work around is to set a Multi-part flag and Export each record to SDF2
    ''' Run this on Batch and clean up
    ''' </summary>
    ''' <param name="pFC">FeatureClas</param>
    ''' <param name="FromNodeFld">Optional. Default is "FROM_NODE"</param>
    ''' <param name="ToNodeFld">Optional. Default is "TO_NODE"</param>
    ''' <param name="sMsg">Optional Output. Processing summary message</param>
    ''' <returns>long, 0 If successful. </returns>
    ''' <remarks></remarks>
    ''' 
    '''  TDX-Hydro Reach_line features start and end at a node. 
    '''  This ensures proper network connectivity and allows data aggregation from drainage points to reach lines
    '''  from reach lines to waterareas
    '''  This also allows ability to traverse upstream and downstream from any reach to waterarea
    '''
    Public Shared Function SetFromToNodeList(ByVal pFC As IFeatureClass, _
           Optional ByVal FromNodeFld As String = "FROM_NODE", _
           Optional ByVal ToNodeFld As String = "TO_NODE", _
                                Optional ByRef sMsg As String = "", _
           Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim pFeat As IFeature = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim pPolyline As IPolyline
        Dim ptFrom As IPoint
        Dim ptTo As IPoint
        Dim fromNode As Integer
        Dim toNode As Integer

        Dim nStart As Integer = 0
        Dim lCount As DateTime
        Dim nPts As Integer
        Dim ptList As List(Of String) = Nothing
        Dim fldPos1, fldPos2 As Integer
        Dim ds As Long
        Dim sTemp As Long = System.DateTime.Now.Ticks

        Dim nTol As Double = 0.0F
        Const LL As Long = 1

        SetFromToNodeList = 0
        Dim strfromN As String
        Dim strtoN As String

        Dim npoints As Integer = 10000

        Try
            ' get iteration number
            nTol = 0.0F

            ds = System.DateTime.Now.Ticks
            npoints = pFC.FeatureCount(Nothing)
            'For limited count Use DataStat Max to figure number wil not work
            'as From nodes and To Node values are unique for the US and each reach line has a unique from and to node except when
            'reaches meet at a node (flcl)
            ptList = New List(Of String)(npoints)

            fldPos1 = pFC.Fields.FindField(FromNodeFld)

            fldPos2 = pFC.Fields.FindField(ToNodeFld)
            nStart = 0
            lCount = System.DateTime.Now


            pCursor = pFC.Update(Nothing, False)
            pFeat = pCursor.NextFeature
            While Not pFeat Is Nothing
                nStart = nStart + 1
                Try

                    pPolyline = pFeat.ShapeCopy
                    ptFrom = pPolyline.FromPoint
                    ptTo = pPolyline.ToPoint

                    strfromN = Format(ptFrom.X, sPrecisionFormat) & "," & Format(ptFrom.Y, sPrecisionFormat)
                    strtoN = Format(ptTo.X, sPrecisionFormat) & "," & Format(ptTo.Y, sPrecisionFormat)

                    fromNode = -1 : toNode = -1
                    If nStart > 1 Then
                        ' since we insert the points match on value
                        fromNode = ptList.IndexOf(strfromN)
                        If fromNode < 0 Then
                            ptList.Add(strfromN)
                            fromNode = ptList.Count
                        Else
                            ' Converts the zero-based index to the one-based node ID used by the
                            ' other methods.
                            fromNode = fromNode + 1
                        End If

                        ' The from key is already in the list at this point. So a closed loop
                        ' finds it here and gets the same ID at both ends.
                        toNode = ptList.IndexOf(strtoN)
                        If toNode < 0 Then
                            ptList.Add(strtoN)
                            toNode = ptList.Count
                        Else
                            toNode = toNode + 1
                        End If

                    Else ' add first point
                        ' The first feature always gets 1 and 2. If its ends format alike, the
                        ' list holds that key twice, and later lookups return the first copy, ID
                        ' 1.
                        fromNode = ptList.Count + 1
                        ptList.Add(strfromN)
                        toNode = ptList.Count + 1
                        ptList.Add(strtoN)
                    End If

                    pFeat.Value(fldPos1) = fromNode
                    pFeat.Value(fldPos2) = toNode
                    pCursor.UpdateFeature(pFeat)

                Catch ex As Exception

                    write2Log("SetFromToNode,-289 " & ex.ToString() & ", " & nStart.ToString(), False, sTemp)
                    SetFromToNodeList = -1
                End Try


                pFeat = pCursor.NextFeature

                If nStart Mod 100 = 0 Then
                    apProgMgr.SetMsg(lCount.ToString() & " Processing " & nStart.ToString() & " of " & npoints.ToString() & " NodesAdded=" & ptList.Count.ToString() & " " & GetDSMsg(ds, -1L, 10000000L, "0.00", "s"))
                    System.Windows.Forms.Application.DoEvents()
                    ds = System.DateTime.Now.Ticks
                End If

            End While
            nPts = ptList.Count
            apProgMgr.SetMsg("Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & "End:" & System.DateTime.Now.ToString())
            GoTo exitFunts
        Catch ex As Exception

            write2Log("SetFromToNode,_3049 " & ex.ToString(), False, sTemp)
            SetFromToNodeList = -1
        Finally
            If pCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ApConfigBasic.ProgDebugLevel And LL) = LL Then write2Log("Processing " & nStart.ToString() & " recs. " & "nPoints=" & nPts.ToString() & ", ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s"))
            If ptList IsNot Nothing Then
                ptList.Clear()
                ptList = Nothing
            End If

            sMsg = " Processing " & nStart.ToString() & " recs. " & vbCrLf & "nPoints=" & nPts.ToString() & vbCrLf & "ds=" & GetDSMsg(sTemp, -1L, 10000000L, "0.00", "s") & vbCrLf & _
                "Start:" & lCount.ToString() & " Processing " & nStart.ToString() & " nPoints=" & nPts.ToString() & " End:" & System.DateTime.Now.ToString()
        End Try
exitFunts:
        Return SetFromToNodeList
    End Function
    ''' <summary>
    ''' Make a list out of shape length so that we can get an idea of min length
    ''' </summary>
    ''' <param name="pFC">Feature Class</param>
    ''' <returns>Min length as Double</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMinLengthFC(ByVal pFC As IFeatureClass) As Double
        Dim minLength As Double = Double.MaxValue
        Dim pLen As Double
        Dim pCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing
        Dim pLine As IPolyline
        Try

            pCursor = pFC.Search(Nothing, False)
            pFeat = pCursor.NextFeature
            While Not pFeat Is Nothing
                ' Features whose shape or length cannot be read are skipped silently and do not
                ' affect the minimum.
                Try

                    pLine = pFeat.Shape
                    pLen = pLine.Length
                    If pLen < minLength Then minLength = pLen

                Catch ex As Exception

                End Try
                pFeat = pCursor.NextFeature
            End While
            GoTo exitproc
        Catch ex As Exception

            write2Log("GetMinLengthFC,-3087 " & ex.Message, False)
        Finally
            If pCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
exitproc:
        ' Double.MaxValue here means no length was read, as with an empty class or every shape
        ' failing. That case is reported as 0, which makes SetFromToNode use a zero tolerance.
        If minLength = Double.MaxValue Then minLength = 0
        Return minLength
    End Function

    ''' <summary>
    ''' Get minimum value of all elements in Field Name
    ''' </summary>
    ''' <param name="pTable">ITable</param>
    ''' <param name="FieldName">Field name</param>
    ''' <returns>Double value or double.minvalue if error</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMinValue(ByVal pTable As ITable, ByVal FieldName As String) As Double
        Dim iMax, iMin, iStandard, iSum As Double
        Dim nStats As Long
        Try
            nStats = GetStats(pTable, FieldName, iMax, iMin, iStandard, iSum)
            ' GetStats returns 0 after its own errors, so this check covers those failures as well
            ' as an empty table. The mean lands in iStandard, because of the output order.
            If nStats <= 0 Then iMin = Double.MinValue
        Catch ex As Exception
            iMin = Double.MinValue
        End Try
        Return iMin
    End Function

    ''' <summary>
    ''' Get a table |Statistics for nominated field
    ''' </summary>
    ''' <param name="pTable">ITable</param>
    ''' <param name="FieldName">Field name</param>
    ''' <param name="dMax">[out] Field maximum value</param>
    ''' <param name="dMin">[out] Field minimum value</param>
    ''' <param name="dMean">[out] Field mean value</param>
    ''' <param name="dSum">[out] Field sum value</param>
    ''' <returns>Long. Number of record used to obtain stats</returns>
    ''' <remarks></remarks>
    Public Shared Function GetStats(ByVal pTable As ITable, _
        ByVal FieldName As String, _
        ByRef dMax As Double, _
        ByRef dMin As Double, _
        ByRef dMean As Double, _
        ByRef dSum As Double) As Long
        Dim ds As Long = System.DateTime.Now.Ticks
        Dim pCursor As ICursor = Nothing
        Dim pDataStatistics As IDataStatistics = Nothing
        Dim pStatisticsResults As ESRI.ArcGIS.esriSystem.IStatisticsResults = Nothing
        GetStats = 0L
        Try
            pCursor = pTable.Search(Nothing, False)
            pDataStatistics = New DataStatistics
            pDataStatistics.Field = FieldName
            pDataStatistics.Cursor = pCursor
            pStatisticsResults = pDataStatistics.Statistics

            ' Outputs are written one at a time. If a later property throws, the ones already set
            ' keep their new values while the return stays 0.
            dMax = pStatisticsResults.Maximum
            dMin = pStatisticsResults.Minimum
            ' This is the number of records DataStatistics used, and it is the only success signal
            ' callers get.
            GetStats = pStatisticsResults.Count
            dSum = pStatisticsResults.Sum
            dMean = pStatisticsResults.Mean
            GoTo exitFunc

        Catch ex As Exception
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then write2Log("GetStats,-3152" & ex.ToString(), False, ds)
        Finally

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then write2Log("GetStats", False, ds)
            If pDataStatistics IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pDataStatistics)
                pDataStatistics = Nothing
            End If
            If pStatisticsResults IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pStatisticsResults)
                pStatisticsResults = Nothing
            End If
            If pCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

exitFunc:
        Return GetStats
    End Function

End Class
