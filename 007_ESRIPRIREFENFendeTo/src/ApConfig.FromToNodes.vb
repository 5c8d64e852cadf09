' Assigns network node numbers to polyline features, and adds several geodatabase, file and map
' helpers to ApConfig. SetFromToNodeDict and SetFromToNodeList are interchangeable ways to number
' nodes. Each walks an update cursor over every feature and turns the line's start and end
' coordinates into "X,Y" text keys at the requested precision. Each distinct key gets a 1-based
' node number in order of first appearance, written into the from and to fields. The Dict version
' looks keys up in a hash table, the List version by linear search. Both report progress every 100
' records, hand a summary back through sMsg, and return 0 on every path.
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoDatabaseUI

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' <para>Set node ID for both flowline_from_node and to_node based 
    ''' on flow line pFC start and end points</para>
    ''' <para>Each point will have unique Node ID</para>
    ''' <para>From_Node and to_node on same end will have same node Id, so rounding are 
    ''' used to produce unique coordinates to productd same id</para>
    ''' <para>Format is of X,Y in sPrecisionFormat</para>
    ''' </summary>
    ''' <param name="pFC">flowline_from_node fc to use to set only first from and to </param>
    ''' <param name="FromNodeFld">Name number 1,2,3 ...</param>
    ''' <param name="ToNodeFld">Name number 1,2,3 ...</param>
    ''' <param name="sMsg">controlle </param>
    ''' <param name="sPrecisionFormat"> Format number to 6 decimal place # round to integer</param>
    ''' <returns>0 for success, error otherwize</returns>
    ''' <remarks></remarks>
    Public Shared Function SetFromToNodeDict(ByVal pFC As IFeatureClass, _
                               Optional ByVal FromNodeFld As String = "FROM_NODE", Optional ByVal ToNodeFld As String = "TO_NODE", Optional ByRef sMsg As String = "", _
                                             Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim pPolyLine As IPolyline
        Dim iMilliSecondDiv As Long
        Dim dTotalLength As Double = 0
        ' Maps each formatted "X,Y" key to its node number. A new key gets Count + 1 at the moment
        ' it is added, so node numbers run densely from 1 to N.
        Dim pDict As Dictionary(Of String, Int32) = Nothing
        ' Ticks are 100-nanosecond units, so the divisor 10000000 passed to GetDSMsg later turns
        ' elapsed ticks into seconds.
        Dim iMilliSecondStart As Long = DateTime.Now.Ticks
        Dim iFromFldIdx As Int32
        Dim iToFldIdx As Int32
        Dim iFromIdx As Int32
        Dim iToIdx As Int32
        Dim iNodeNumber As Int32

        Dim pCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing
        Dim pPointFrom As IPoint = Nothing
        Dim pPointTo As IPoint = Nothing
        Dim iRecCount As Int32 = 0
        Dim p1stTime As DateTime = DateTime.Now
        ' Only used in progress text; it is replaced by the real feature count before the loop
        ' starts.
        Dim nTotal As Int32 = 10000
        iMilliSecondDiv = DateTime.Now.Ticks

        Dim sb As New System.Text.StringBuilder
        Dim xStr As String = ""
        Dim sFromPoint As String
        Dim sToPoint As String
        Try
            pDict = New Dictionary(Of String, Int32)
            ' FindField returns -1 for a missing field. Writing Value(-1) then throws inside the
            ' per-feature Try, so every feature is logged and left unchanged.
            iFromFldIdx = pFC.Fields.FindField(FromNodeFld)
            iToFldIdx = pFC.Fields.FindField(ToNodeFld)
            nTotal = pFC.FeatureCount(Nothing)
            ' A non-recycling update cursor over all rows; each edited row is committed by
            ' UpdateFeature.
            pCursor = pFC.Update(Nothing, False)
            pFeature = pCursor.NextFeature
            sFromPoint = ""
            sToPoint = ""
            Do While Not pFeature Is Nothing
                iRecCount += 1

                Try
                    pPolyLine = CType(pFeature.Shape, IPolyline)
                    pPointFrom = pPolyLine.FromPoint
                    pPointTo = pPolyLine.ToPoint
                    ' Rounding to the format makes nearly coincident endpoints share one key. With
                    ' "0.000000", X values 10.0000004 and 9.9999996 both become "10.000000", so
                    ' the line ends that meet there get the same node.
                    sFromPoint = Format(pPointFrom.X, sPrecisionFormat) & "," & Format(pPointFrom.Y, sPrecisionFormat)
                    sToPoint = Format(pPointTo.X, sPrecisionFormat) & "," & Format(pPointTo.Y, sPrecisionFormat)
                    If sToPoint <> sFromPoint Then
                        'different points 1+1=2
                        iToIdx = -1
                        iFromIdx = -1
                        ' On the first record the dictionary is empty, so both keys are added
                        ' without a lookup.
                        If iRecCount > 1 Then
                            ' need to consider zero length and non-connected starting at the same point
                            If pDict.ContainsKey(sFromPoint) Then
                                iFromIdx = pDict.Item(sFromPoint)
                            End If
                            If pDict.ContainsKey(sToPoint) Then
                                iToIdx = pDict.Item(sToPoint)
                            End If
                            ' Example: feature 1 runs (0,0) to (1,0) and gets nodes 1 and 2.
                            ' Feature 2 runs (1,0) to (2,0): its from key is found (2), and its to
                            ' key is new and gets Count + 1 = 3.
                            If iFromIdx < 0 Then
                                iFromIdx = pDict.Count + 1
                                pDict.Add(sFromPoint, iFromIdx)
                            End If
                            ' Count is read again after any from insert, so a new to key always
                            ' gets the next number after it.
                            If iToIdx < 0 Then
                                iToIdx = pDict.Count + 1
                                pDict.Add(sToPoint, iToIdx)
                            End If
                        Else
                            iFromIdx = pDict.Count + 1
                            pDict.Add(sFromPoint, iFromIdx)
                            iToIdx = pDict.Count + 1
                            pDict.Add(sToPoint, iToIdx)
                        End If
                        pFeature.Value(iFromFldIdx) = iFromIdx
                        pFeature.Value(iToFldIdx) = iToIdx
                        pCursor.UpdateFeature(pFeature)
                    Else
                        'same point 1+1=1
                        iFromIdx = -1
                        If pDict.ContainsKey(sFromPoint) Then
                            iFromIdx = pDict.Item(sFromPoint)
                        End If
                        If iFromIdx < 0 Then
                            iFromIdx = pDict.Count + 1
                            pDict.Add(sFromPoint, iFromIdx)
                        End If
                        iToIdx = iFromIdx
                        pFeature.Value(iFromFldIdx) = iFromIdx
                        pFeature.Value(iToFldIdx) = iToIdx
                        pCursor.UpdateFeature(pFeature)
                    End If
                Catch ex As Exception
                    ' On failure the feature keeps its old values and the loop moves on. The point
                    ' strings are not reset per feature, so a shape error can log the previous
                    ' feature's keys.
                    write2Log("SetFromToNodeDict,-289 " & pFeature.OID & "|" & sFromPoint & "|" & sToPoint & "; " & iRecCount, False, iMilliSecondStart)
                Finally
                    ' COM wrappers for the points and polyline are released on every iteration.
                    ' Setting them to Nothing stops a later iteration's Finally from releasing the
                    ' same object twice.
                    If (Not pPointFrom Is Nothing) Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFrom)
                        pPointFrom = Nothing
                    End If
                    If (Not pPointTo Is Nothing) Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointTo)
                        pPointTo = Nothing
                    End If
                    If (Not pPolyLine Is Nothing) Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pPolyLine)
                        pPolyLine = Nothing
                    End If
                End Try

                ' Past this dictionary size, each feature's OID is appended to sb. When Count
                ' equals the second value exactly, the user gets a Yes/No box, and No leaves the
                ' remaining features unnumbered.
                If pDict.Count > 2893244 Then
                    sb.Append(pDict.Count & ": " & pFeature.OID)
                    If pDict.Count = 2893249 Then
                        i = MsgBox(sb.ToString, vbYesNo)
                        If i = vbNo Then
                            Exit Do
                        End If
                    End If
                End If
                pFeature = pCursor.NextFeature
                ' Every 100 records the progress text is updated and DoEvents keeps the UI
                ' responsive. Resetting iMilliSecondDiv makes the time shown cover only the latest
                ' 100 records.
                If iRecCount Mod 100 = 0 Then
                    apProgMgr.SetMsg(p1stTime.ToString & " Processing " & iRecCount & " of " & nTotal & " NodesAdded=" & pDict.Count & " " & GetDSMsg(iMilliSecondDiv, -1, 10000000, "0.00", "s"))
                    System.Windows.Forms.Application.DoEvents()
                    iMilliSecondDiv = DateTime.Now.Ticks
                End If
            Loop

            ' Each key received exactly one number, so the dictionary size is the number of nodes.
            iNodeNumber = pDict.Count
            apProgMgr.SetMsg("Start:" & p1stTime.ToString & " Processing " & iRecCount & " nPoints=" & iNodeNumber & "End:" & DateTime.Now.ToString)

        Catch ex As Exception

            ' Outer errors are logged only when bit 1 of ProgDebugLevel is set; otherwise they are
            ' swallowed and 0 is still returned.
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("SetFromToNode,_3049 " & ex.ToString, False, iMilliSecondStart)
            End If
        Finally


            ' The cursor is released even after an error, so its hold on the feature class ends
            ' here.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("Processing " & iRecCount & " recs. nPoints=" & iNodeNumber & ", ds=" & GetDSMsg(iMilliSecondStart, -1, 10000000, "0.00", "s"))
            End If
            If Not pDict Is Nothing Then
                pDict.Clear()
                pDict = Nothing
            End If

            ' Assigned in Finally so the caller always gets a summary. If the loop aborted,
            ' nPoints shows 0 because iNodeNumber was never set.
            sMsg = " Processing " & iRecCount & " recs. " & vbCrLf & "nPoints=" & iNodeNumber & vbCrLf & "ds=" & GetDSMsg(iMilliSecondStart, -1, 10000000, "0.00", "s") & _
            vbCrLf & "Start:" & p1stTime.ToString & " Processing " & iRecCount & " nPoints=" & iNodeNumber & " End:" & DateTime.Now.ToString
        End Try
        ' The result is 0 whether or not any feature was updated, so a caller learns of failures
        ' only from sMsg or the log.
        Return 0
    End Function
    ''' <summary>
    ''' <para>Set node ID for both flowline_from_node and to_node based 
    ''' on flow line pFC start and end points</para>
    ''' <para>Each point will have unique Node ID</para>
    ''' <para>From_Node and to_node on same end will have same node Id, so rounding are 
    ''' used to produce unique coordinates to productd same id</para>
    ''' <para>Format is of X,Y in sPrecisionFormat</para>
    ''' </summary>
    ''' <param name="pFC">flowline_from_node fc to use to set only first from and to </param>
    ''' <param name="FromNodeFld">Name number 1,2,3 ...</param>
    ''' <param name="ToNodeFld">Name number 1,2,3 ...</param>
    ''' <param name="sMsg">controlle </param>
    ''' <param name="sPrecisionFormat"> Format number to 6 decimal place # round to integer</param>
    ''' <returns>0 for success, error otherwize</returns>
    ''' <remarks></remarks>
    Public Shared Function SetFromToNodeList(ByVal pFC As IFeatureClass, _
                               Optional ByVal FromNodeFld As String = "FROM_NODE", Optional ByVal ToNodeFld As String = "TO_NODE", Optional ByRef sMsg As String = "", _
                                             Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim pPolyLine As IPolyline
        Dim iMilliSecondDiv As Long
        Dim dTotalLength As Double = 0
        ' Node number = list index + 1. Keys are appended in the same first-appearance order as
        ' the Dict version, so both give the same numbering. IndexOf scans the whole list, so the
        ' cost grows with the square of the node count.
        Dim pList As List(Of String) = Nothing
        Dim iMilliSecondStart As Long = DateTime.Now.Ticks
        Dim iFromFldIdx As Int32
        Dim iToFldIdx As Int32
        Dim iFromIdx As Int32
        Dim iToIdx As Int32
        Dim iNodeNumber As Int32

        Dim pCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing
        Dim iRecCount As Int32 = 0
        Dim p1stTime As DateTime = DateTime.Now
        Dim nTotal As Int32 = 10000
        iMilliSecondDiv = DateTime.Now.Ticks

        Dim pPointFrom As IPoint
        Dim pPointTo As IPoint
        Dim sFromPoint As String
        Dim sToPoint As String
        Try
            nTotal = pFC.FeatureCount(Nothing)
            ' The capacity is only a starting size; the list can grow past it because each feature
            ' may add two keys.
            pList = New List(Of String)(nTotal)
            iFromFldIdx = pFC.Fields.FindField(FromNodeFld)
            iToFldIdx = pFC.Fields.FindField(ToNodeFld)
            pCursor = pFC.Update(Nothing, False)
            pFeature = pCursor.NextFeature
            Do While Not pFeature Is Nothing
                iRecCount += 1
                Try
                    ' ShapeCopy gives a separate geometry; unlike the Dict version, these geometry
                    ' objects are not explicitly released.
                    pPolyLine = CType(pFeature.ShapeCopy, IPolyline)
                    pPointFrom = pPolyLine.FromPoint
                    pPointTo = pPolyLine.ToPoint
                    sFromPoint = Format(pPointFrom.X, sPrecisionFormat) & "," & Format(pPointFrom.Y, sPrecisionFormat)
                    sToPoint = Format(pPointTo.X, sPrecisionFormat) & "," & Format(pPointTo.Y, sPrecisionFormat)

                    iFromIdx = -1
                    iToIdx = -1
                    ' From and to are looked up separately. For a zero-length line the from key is
                    ' added first, so the to lookup finds it and both fields get the same number.
                    If iRecCount > 1 Then
                        ' need to consider zero length and non-connected starting at the same point
                        iFromIdx = pList.IndexOf(sFromPoint)
                        If iFromIdx < 0 Then
                            pList.Add(sFromPoint)
                            ' After Add, Count equals the new key's zero-based index plus one,
                            ' which is its 1-based node number.
                            iFromIdx = pList.Count
                        Else
                            ' IndexOf is zero-based; adding 1 gives the stored node number.
                            iFromIdx = iFromIdx + 1
                        End If
                        iToIdx = pList.IndexOf(sToPoint)
                        If iToIdx < 0 Then
                            pList.Add(sToPoint)
                            iToIdx = pList.Count
                        Else
                            iToIdx = iToIdx + 1
                        End If
                    Else
                        ' The first record has nothing to look up, so the two keys are compared
                        ' directly to avoid adding a duplicate.
                        iFromIdx = pList.Count + 1
                        pList.Add(sFromPoint)
                        If sToPoint = sFromPoint Then
                            iToIdx = iFromIdx
                        Else
                            iToIdx = pList.Count + 1
                            pList.Add(sToPoint)
                        End If
                    End If
                    pFeature.Value(iFromFldIdx) = iFromIdx
                    pFeature.Value(iToFldIdx) = iToIdx
                    pCursor.UpdateFeature(pFeature)

                Catch ex As Exception
                    ' A failed feature keeps its old field values, and processing continues with
                    ' the next one.
                    write2Log("SetFromToNode,-289 " & ex.ToString & ", " & iRecCount, False, iMilliSecondStart)
                End Try
                pFeature = pCursor.NextFeature
                If iRecCount Mod 100 = 0 Then
                    apProgMgr.SetMsg(p1stTime.ToString & " Processing " & iRecCount & " of " & nTotal & " NodesAdded=" & pList.Count & " " & GetDSMsg(iMilliSecondDiv, -1, 10000000, "0.00", "s"))
                    System.Windows.Forms.Application.DoEvents()
                    iMilliSecondDiv = DateTime.Now.Ticks
                End If
            Loop
            ' Each list entry is one distinct node.
            iNodeNumber = pList.Count
            apProgMgr.SetMsg("Start:" & p1stTime.ToString & " Processing " & iRecCount & " nPoints=" & iNodeNumber & "End:" & DateTime.Now.ToString)

        Catch ex As Exception

            If (ProgDebugLevel And 1) = 1 Then
                write2Log("SetFromToNode,_3049 " & ex.ToString, False, iMilliSecondStart)
            End If
        Finally

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("Processing " & iRecCount & " recs. nPoints=" & iNodeNumber & ", ds=" & GetDSMsg(iMilliSecondStart, -1, 10000000, "0.00", "s"))
            End If
            If Not pList Is Nothing Then
                pList.Clear()
                pList = Nothing
            End If
            sMsg = " Processing " & iRecCount & " recs. " & vbCrLf & "nPoints=" & iNodeNumber & vbCrLf & "ds=" & GetDSMsg(iMilliSecondStart, -1, 10000000, "0.00", "s") & _
            vbCrLf & "Start:" & p1stTime.ToString & " Processing " & iRecCount & " nPoints=" & iNodeNumber & " End:" & DateTime.Now.ToString
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' get the smallest length for this layer
    ''' </summary>
    ''' <param name="pFC">polyline feature class </param>
    ''' <returns>double length</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMinLengthFC(ByVal pFC As IFeatureClass) As Double
        Dim pPolyLine As IPolyline
        Dim dCurLength As Double
        Dim dMinLength As Double
        ' bFirst lets the first readable length seed the minimum instead of comparing against the
        ' default 0.
        Dim bFirst As Boolean = True
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing

        Try
            pFCursor = pFC.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            Do While Not pFeature Is Nothing
                ' Features whose shape is not a polyline or cannot be read are skipped silently.
                Try
                    pPolyLine = CType(pFeature.Shape, IPolyline)
                    dCurLength = pPolyLine.Length
                    If bFirst OrElse dCurLength < dMinLength Then
                        dMinLength = dCurLength
                        bFirst = False
                    End If
                Catch ex As Exception
                End Try
                pFeature = pFCursor.NextFeature
            Loop
        Catch ex As Exception
            write2Log("GetMinLengthFC,-3087 " & ex.Message, False)
        Finally
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        ' An empty class, or one where every feature failed, returns 0, which looks the same as a
        ' real zero-length line.
        Return dMinLength
    End Function

    ''' <summary>
    ''' Returns Double.MinValue when the field has no counted values or the statistics call throws.
    ''' Otherwise it returns the minimum that GetStats produced.
    ''' </summary>
    Public Shared Function GetMinValue(ByVal pTable As ITable, ByVal FieldName As String) As Double
        Dim dMax As Double, dMean As Double, dMin As Double, dSum As Double
        Try
            Dim iValidDataCount As Long = GetStats(pTable, FieldName, dMax, dMin, dMean, dSum)
            If iValidDataCount <= 0 Then
                dMin = Double.MinValue
            End If
        Catch ex As Exception
            dMin = Double.MinValue
        End Try
        Return dMin
    End Function

    ''' <summary>
    ''' <para>NOTE: Ignore \N values in attribute table and valid RECs only</para>
    ''' </summary>
    ''' <param name="pTable">IT Table to find stats on</param>
    ''' <param name="FieldName">Column name field to look at period is num converted any string</param>
    ''' <param name="dMax">maximum value of numeric field all</param>
    ''' <param name="dMin">minimume value of numeric field all</param>
    ''' <param name="dSum">Sum Value of all numbers in column</param>
    ''' <param name="dMean">Average Value Mean</param>
    ''' <returns>Count of numbers found in the column, valid Recs, 0 zero if none found</returns>
    ''' <remarks>-2,147,483,648 to 2,147,483,647</remarks>
    Public Shared Function GetStats(ByVal pTable As ITable, ByVal FieldName As String, ByRef dMax As Double, _
                                   ByRef dMin As Double, ByRef dMean As Double, ByRef dSum As Double) As Long
        Dim iMilliSecondStart As Long = DateTime.Now.Ticks
        Dim pFeatCur As ICursor = Nothing
        Dim pStatis As IDataStatistics = Nothing
        Dim iValidDataCount As Long = 0
        Dim pStatRes As IStatisticsResults = Nothing
        Try
            ' A null filter reads every row; DataStatistics consumes this cursor when Statistics
            ' is accessed.
            pFeatCur = pTable.Search(Nothing, False)

            pStatis = New DataStatistics
            pStatis.Field = FieldName
            pStatis.Cursor = pFeatCur

            pStatRes = pStatis.Statistics
            dMax = pStatRes.Maximum
            dMin = pStatRes.Minimum
            ' Count reflects only the rows that DataStatistics counted, which is what callers use
            ' to tell "no data" from a real minimum.
            iValidDataCount = pStatRes.Count
            dSum = pStatRes.Sum
            dMean = pStatRes.Mean

        Catch ex As Exception
            ' Errors are swallowed. Any outputs assigned before the failure keep their values, and
            ' the return stays 0 if Count was not yet read.
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("GetStats,-3152" + ex.ToString, False, iMilliSecondStart)
            End If
        Finally
            ' Writes an elapsed-time entry on every call when bit 1 of the debug level is set.
            If (ProgDebugLevel And 1) = 1 Then
                write2Log("GetStats", False, iMilliSecondStart)
            End If

            If Not pStatis Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatis)
                pStatis = Nothing
            End If
            If Not pStatRes Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatRes)
                pStatRes = Nothing
            End If

            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try
        Return iValidDataCount
    End Function

    Public Shared Function GetUniqueDirName(ByVal sDirPath As String, ByVal sDirHeader As String, ByRef sFullPath As String, Optional ByVal sDirSuffix As String = "", Optional ByVal bCreate As Boolean = False, Optional ByVal iMaxIndex As Integer = 10000) As String
        Dim iIdx As Integer = 0
        ' A limit of 10 or less is replaced by 10000.
        If iMaxIndex <= 10 Then
            iMaxIndex = 10000
        End If
        Dim pdir As DirectoryInfo = New DirectoryInfo(sDirPath)
        Dim sDirName As String

        Try
            ' The parent directory is created even when bCreate is False.
            If Not pdir.Exists Then
                pdir.Create()
            End If
            ' Guarantees a trailing backslash, so the candidate names can be appended directly.
            sDirPath = IIf(sDirPath.EndsWith("\"), sDirPath, sDirPath & "\")
            sDirName = sDirHeader
            If sDirSuffix <> "" Then
                sDirName = sDirHeader & sDirSuffix
            End If
            pdir = New DirectoryInfo(sDirPath & sDirName)
            ' Loops while the candidate exists and the index is at most iMaxIndex. Example: header
            ' "Run", suffix "_out" tries Run_out, Run1_out, Run2_out and so on. If every name up
            ' to the limit exists, the loop stops at index iMaxIndex + 1 and returns that name
            ' whether it exists or not.
            Do While Not (Not pdir.Exists OrElse iIdx > iMaxIndex)
                iIdx += 1
                If sDirSuffix <> "" Then
                    sDirName = sDirHeader & iIdx & sDirSuffix
                Else
                    sDirName = sDirHeader & iIdx
                End If
                pdir = New DirectoryInfo(sDirPath & sDirName)
            Loop
            ' Set only on success; after an exception the function returns "" and leaves sFullPath
            ' unchanged.
            sFullPath = pdir.FullName
            If bCreate Then
                pdir.Create()
            End If
        Catch ex As Exception
            sDirName = ""
        Finally
            pdir = Nothing
        End Try
        Return sDirName
    End Function
    ''' <summary>
    ''' Any exception from getExePath becomes an empty string.
    ''' </summary>
    Public Shared Function AppPath() As String
        Try
            Return getExePath
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Copies a geodatabase field's name, alias, type, length, scale and domain name into a new
    ''' ApField.
    ''' </summary>
    Public Shared Function IField2ApField(ByVal pField As IField) As ApField
        Dim pApfld As New ApField
        pApfld.Name = pField.Name
        pApfld.AliasName = pField.AliasName
        pApfld.FieldType = pField.Type
        ' CShort throws OverflowException for lengths or scales above 32767.
        pApfld.FieldWidth = CShort(pField.Length)
        pApfld.Decimals = CShort(pField.Scale)
        ' DomainName is left at its default when the field has no domain.
        If Not pField.Domain Is Nothing Then
            pApfld.DomainName = pField.Domain.Name
        End If
        Return pApfld
    End Function
    ''' <summary>
    ''' Example with "a.b.c", ".", "_": bToEnd True gives "a.b_", dropping everything after the last
    ''' match; False gives "a.b_c". If orgtext is not found, or an exception occurs, the original
    ''' string is returned.
    ''' </summary>
    Public Shared Function StringReplaceLast(ByVal OrgString As String, ByVal orgtext As String, ByVal newtext As String, Optional ByVal bToEnd As Boolean = True) As String
        Dim iPos As Integer
        Dim iStrLen As Integer
        Dim sEndStr As String
        Dim sAnswer As String = OrgString
        Try
            iPos = OrgString.LastIndexOf(orgtext)
            If iPos >= 0 Then
                If (bToEnd = True) Then
                    sAnswer = OrgString.Substring(0, iPos) & newtext
                Else
                    iStrLen = OrgString.Length
                    ' When the match ends the string, no tail is left to keep.
                    If iPos + orgtext.Length < iStrLen Then
                        sEndStr = OrgString.Substring(iPos + orgtext.Length)
                        sAnswer = OrgString.Substring(0, iPos) & newtext & sEndStr
                    Else
                        sAnswer = OrgString.Substring(0, iPos) & newtext
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return sAnswer
    End Function
    ''' <summary>
    ''' Searches the top-level layers, and one level inside group layers, for a feature layer whose
    ''' class alias matches without regard to case. The first match wins, and Nothing is returned if
    ''' none matches or an error occurs.
    ''' </summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, ByVal sFeatureClassAliasName As String) As IFeatureLayer
        Dim pFL As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim pFLay As IFeatureLayer
        Dim pGrpLayer As IGroupLayer
        Dim pComLayer As ICompositeLayer
        Try
            For inx As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(inx) Is IGroupLayer Then
                    pGrpLayer = CType(pMap.Layer(inx), IGroupLayer)
                    pComLayer = CType(pGrpLayer, ICompositeLayer)
                    For ino As Integer = 0 To pComLayer.Count - 1
                        If TypeOf pComLayer.Layer(ino) Is IFeatureLayer Then
                            pFLay = CType(pComLayer.Layer(ino), IFeatureLayer)
                            pFC = pFLay.FeatureClass
                            If pFC IsNot Nothing AndAlso UCase(pFC.AliasName) = UCase(sFeatureClassAliasName) Then
                                pFL = pFLay
                                Exit For
                            End If
                        End If
                    Next
                    ' The inner Exit For leaves only the group loop, so this check also stops the
                    ' outer loop once a match is found.
                    If pFL IsNot Nothing Then Exit For
                End If
                If TypeOf pMap.Layer(inx) Is IFeatureLayer Then
                    pFLay = CType(pMap.Layer(inx), IFeatureLayer)
                    If Not pFLay.FeatureClass Is Nothing Then
                        pFC = pFLay.FeatureClass
                        ' UCase on both sides makes the alias comparison case-insensitive.
                        If UCase(pFC.AliasName) = UCase(sFeatureClassAliasName) Then
                            pFL = pFLay
                            Exit For
                        End If
                    End If
                End If
            Next
            Return pFL
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
