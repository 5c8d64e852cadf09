' Walks a hydro network table breadth-first from one start row, following links between an ID
' field and a down-ID field upstream or downstream, and optionally jumping across links held in a
' split table. A queue of OIDs to visit and a collection of OIDs already expanded make each row
' expand once, so cyclic links still end. Each visit builds a WHERE clause from the current row's
' value, searches the same table, adds every match to the output set and queues it. Direct matches
' are numbered in discovery order in the ByRef hashtable, and rows with a null trace value are
' reported through colNullIDs.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN

<CLSCompliant(False)> Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' ApHydroConfig TraceIds routine. Trace up or down stream from a selected row
    ''' </summary>
    ''' <param name="pRow">Starting Row</param>
    ''' <param name="lIDFld">the field index of HYDROID</param>
    ''' <param name="lDownIDFld">the field index of DOWNHYDROID</param>
    ''' <param name="bUpstream">true is tracing up</param>
    ''' <param name="pSplitTable">Diversions, DamBreach or MergeSplitReach</param>
    ''' <param name="lFeatureIDFld">the field index of FEATUREID</param>
    ''' <param name="colNullIDs">Collection of id values that are null in the dataset</param>
    ''' <param name="htsortedID">Hashtable record sorted positions(like updatedowndist, traceddistance...)</param>
    ''' <returns>ISet of rows represent features traced</returns>
    Public Shared Function TraceByIDs(ByVal pRow As IRow, ByVal lIDFld As Long, _
    ByVal lDownIDFld As Long, ByVal bUpstream As Boolean, ByVal pSplitTable As ITable, _
    ByVal lFeatureIDFld As Long, Optional ByVal colNullIDs As Collection = Nothing, Optional ByRef htsortedID As Hashtable = Nothing) As ISet
        Dim lOidFld As Long
        Dim cDiverCursor As ICursor
        Dim cFeatureCursor As ICursor
        Dim pOutSet As ISet
        Dim colIDs As Collection
        Dim colRelateIDs As Collection
        Dim pFieldType As ESRI.ArcGIS.Geodatabase.esriFieldType
        Dim i As Integer
        Dim vJval As Object
        Dim lRelateOidFld As Long
        Dim lDivFromFld As Long
        Dim pQFilter As IQueryFilter
        Dim pFeature As IRow
        Dim pTable As ITable

        Try
            Dim lSortedID As Integer = 0

            Dim lRefID As Long
            Dim pRelateQFilter As IQueryFilter
            Dim pRelateFeature As IRow
            Dim pName As String
            Dim pNextName As String
            Dim pDownIDName As String
            Dim sErrMsg As String

            pOutSet = New SetClass()
            ' The ByRef hashtable is always replaced, so any entries the caller passed in are
            ' dropped.
            htsortedID = New Hashtable
            If pRow Is Nothing Then
                sErrMsg = "pRow is nothing. No feature selected!"
                Return Nothing
            End If
            pTable = pRow.Table
            colIDs = New Collection
            colRelateIDs = New Collection
            ' Keeps the original ID field index, because lIDFld is reassigned for the downstream
            ' case but the split-table lookup still needs the row's own ID.
            lRefID = lIDFld
            ' Upstream reads the current row's ID and searches the down-ID field for it;
            ' downstream reads the row's down ID and searches the ID field. pName and pFieldType
            ' describe the searched field, and pNextName and pDownIDName are the split-table
            ' fields to match and to follow.
            If bUpstream Then
                pName = pTable.Fields.Field(lDownIDFld).Name
                pFieldType = pTable.Fields.Field(lDownIDFld).Type
                lIDFld = lIDFld
                pNextName = FN_NEXTDOWNID
                pDownIDName = "FEATUREID"
            Else
                pName = pTable.Fields.Field(lIDFld).Name
                pFieldType = pTable.Fields.Field(lIDFld).Type
                lIDFld = lDownIDFld
                pNextName = "FEATUREID"
                pDownIDName = FN_NEXTDOWNID

            End If
            '//Find next down ID field in the split table
            If Not pSplitTable Is Nothing Then
                lDivFromFld = pSplitTable.FindField(pDownIDName)
            End If
            ' The start OID seeds the queue; the start row itself reaches the output set only if a
            ' later search finds it again.
            colRelateIDs.Add(pRow.OID)
            If colNullIDs Is Nothing Then
                colNullIDs = New Collection
            End If
            ' Works as a queue: the bound is fixed at 1 on entry, and removing item i then
            ' stepping i back to 0 makes each pass take the head item until the queue is empty.
            For i = 1 To colRelateIDs.Count
                'Get each feature from the input IDs
                lOidFld = colRelateIDs.Item(i)
                ' Skips OIDs already expanded, so two reaches pointing at each other do not cycle
                ' forever.
                If Not GDBHelper.KeyInCollection(colIDs, CStr(lOidFld)) Then
                    pRow = pTable.GetRow(lOidFld)
                    ' A null trace value ends that branch and the row goes into colNullIDs; if the
                    ' caller passed no collection, the one created above stays local.
                    If (Not IsDBNull(pRow.Value(lIDFld))) Then
                        vJval = pRow.Value(lIDFld)
                        pQFilter = New QueryFilter
                        If pFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                            ' Single quotes are doubled so the literal stays valid, e.g. A'1
                            ' becomes 'A''1'; non-text values are concatenated unquoted.
                            pQFilter.WhereClause = pName & " = '" & Replace(CStr(vJval), "'", "''") & "'"
                        Else
                            pQFilter.WhereClause = pName & " = " & vJval
                        End If

                        If Not pSplitTable Is Nothing Then
                            '//Query diversions that from polygon
                            Dim lPVal As Object = pRow.Value(lRefID)
                            pRelateQFilter = New QueryFilter
                            If TypeOf lPVal Is String Then
                                pRelateQFilter.WhereClause = pNextName & " = '" & Replace(CStr(lPVal), "'", "''") & "'"
                            Else
                                pRelateQFilter.WhereClause = pNextName & " = " & lPVal
                            End If
                            ' Each matching split row gives, in lDivFromFld, the HYDROID of a row
                            ' to jump to; split rows with a null target are skipped.
                            cDiverCursor = pSplitTable.Search(pRelateQFilter, False)
                            pRelateFeature = cDiverCursor.NextRow
                            While Not pRelateFeature Is Nothing
                                Dim jID As Object = pRelateFeature.Value(lDivFromFld)
                                If Not IsDBNull(jID) Then
                                    pRelateQFilter = New QueryFilter
                                    If TypeOf jID Is String Then
                                        pRelateQFilter.WhereClause = "HYDROID = '" & Replace(CStr(jID), "'", "''") & "'"
                                    Else
                                        pRelateQFilter.WhereClause = "HYDROID = " & jID
                                    End If
                                    cFeatureCursor = pTable.Search(pRelateQFilter, False)
                                    pFeature = cFeatureCursor.NextRow
                                    While Not pFeature Is Nothing
                                        ' Rows reached through the split table join the set and
                                        ' the queue but get no sequence number in htsortedID.
                                        pOutSet.Add(pFeature)
                                        '//Relate upstream reaches
                                        If Not GDBHelper.KeyInCollection(colRelateIDs, CStr(pFeature.OID)) Then
                                            colRelateIDs.Add(pFeature.OID)
                                        End If
                                        pFeature = cFeatureCursor.NextRow
                                    End While
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(cFeatureCursor)
                                    cFeatureCursor = Nothing
                                End If
                                pRelateFeature = cDiverCursor.NextRow
                            End While
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(cDiverCursor)
                            cDiverCursor = Nothing
                        End If
                        '////end diversions
                        'Query features toHydroID = fromHydroID
                        cFeatureCursor = pTable.Search(pQFilter, False)
                        pFeature = cFeatureCursor.NextRow
                        While Not pFeature Is Nothing
                            pOutSet.Add(pFeature)
                            ApConfigBasic.HashtableAddValue(htsortedID, lSortedID, pFeature.OID, True)
                            lSortedID = lSortedID + 1
                            'add related OIDs
                            If Not GDBHelper.KeyInCollection(colRelateIDs, CStr(pFeature.OID)) Then
                                colRelateIDs.Add(pFeature.OID)
                            End If
                            pFeature = cFeatureCursor.NextRow
                        End While
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(cFeatureCursor)
                        cFeatureCursor = Nothing
                    Else
                        If Not GDBHelper.KeyInCollection(colNullIDs, CStr(pRow.OID)) Then
                            colNullIDs.Add(pRow.OID, CStr(pRow.OID))
                        End If
                    End If
                    ' Marks the OID as expanded whether its trace value was null or not.
                    colIDs.Add(pRow.OID, CStr(pRow.OID))
                End If
                ' Removal also runs for skipped OIDs, so duplicate queue entries drain away.
                colRelateIDs.Remove(i)
                i = i - 1
                If colRelateIDs.Count = 0 Then
                    Exit For
                End If
            Next i
            ' The set is captured for return before the Finally block runs, so clearing pOutSet
            ' there does not change the caller's result.
            TraceByIDs = pOutSet
            Return TraceByIDs
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller gets Nothing, as
            ' for a missing start row.
            Write2Log("TraceByIDs " & ex.ToString, True)
        Finally
            pTable = Nothing
            pFeature = Nothing

            ' Cursors are cleared right after normal release, so only one left open by an
            ' exception is released here.
            If Not cFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cFeatureCursor)
                cFeatureCursor = Nothing
            End If
            If Not cDiverCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cDiverCursor)
                cDiverCursor = Nothing
            End If
            pQFilter = Nothing

            colIDs = Nothing
            colRelateIDs = Nothing
            'clean pSet
            pOutSet = Nothing
        End Try

    End Function
End Class
