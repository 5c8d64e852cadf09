' Computes a river order for every row of a stream network table, whose rows are linked by HYDROID
' and a next-down field, and writes it to the named field using peak-upstream, Strahler or Shreve
' rules. An optional splitter table of FeatureID/next-down pairs is loaded into ApSplitters; each
' flow split then adds extra upstream links and split records (MFeature.SplitP). These records
' keep the Strahler increment and the Shreve sum from double counting branches that leave one
' split and rejoin later. A first pass reads every row into an MFeature, gives true headwaters
' order 1 in pDoneFC and queues the rest in pNotDoneFC with their upstream IDs. Later passes order
' each queued feature whose upstream features all sit in pDoneFC, store it and drop spent upstream
' entries, until the queue is empty, the pass limit is hit or the queue stops shrinking. Edit
' sessions are opened only when the cancel tracker is also a step progressor.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports Geodatabase = ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.GeoCEAP.ApConfigGP

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "River Order Functions"

    ''' <summary>
    ''' Returns True only when every pass completes without cancellation or an unhandled error.
    ''' NextDownFld and iMaxLoops are ByRef, so an empty field name replaced by FN_NEXTDOWNID and a
    ''' zero or raised loop limit are seen by the caller. sMsg ends holding the last progress or
    ''' summary text.
    ''' </summary>
    Public Shared Function AssignRiverOrder(ByRef pApProgMgr As ApFramework.ApProgworkMgr, _
      ByRef pTable As Geodatabase.ITable, _
      ByRef pTableFS As Geodatabase.ITable, _
      ByVal sRiverOrderField As String, _
      Optional ByVal OrderType As ApConfigGP.RiverOrderType = ApConfigGP.RiverOrderType.PU_Order, _
      Optional ByRef NextDownFld As String = "NextDownID", _
      Optional ByRef iMaxLoops As Integer = 1500, _
      Optional ByVal FeatureIDFLD As String = "FEATUREID", _
      Optional ByRef trackCancel As ITrackCancel = Nothing, _
      Optional ByRef messages As Geodatabase.IGPMessages = Nothing, _
      Optional ByRef sMsg As String = "" _
    ) As Boolean
        Const Proc_Name As String = "AssignRiverOrder"

        ' Tick counts of 100 ns each mark the start of the run and of the current stage; GetDSMsg
        ' is given 10^7 ticks per second so it reports them in seconds.
        Dim ds_Start As Long = DateTime.Now.Ticks
        Dim ds_MID As Long = DateTime.Now.Ticks
        Dim dtStart As DateTime = Date.Now
        Dim sMsgTmp As String
        Dim sMsgTotal As String
        Dim Success As Boolean = False

        Dim pGPUtil As IGPUtilities2
        Dim pCursor As Geodatabase.ICursor
        Dim pCursor2 As Geodatabase.ICursor
        Dim pRow As Geodatabase.IRow
        Dim pRow2 As Geodatabase.IRow

        Dim iMaxUpstreamOrder As Integer
        Dim iPass As Integer
        Dim iCount As Integer
        Dim iLoopCtr As Integer
        Dim bFCS As Boolean = False
        Dim sTempID As String
        Dim sNextID As String

        Dim pStepPro As IStepProgressor
        ' fit remembers the not-done count after the last pass that changed it, and itmploop
        ' counts the passes since then with no change; together they end the pass loop when the
        ' queue stalls.
        Dim fit As Integer = -1
        Dim itmploop As Integer = 0
        Dim bCancel As Boolean = False
        Try


            'Initialize datasets
            pGPUtil = New GPUtilities

            iCount = 0
            ' A zero limit is taken as 50,000 passes.
            If iMaxLoops = 0 Then iMaxLoops = 50000

            Dim pWS As Geodatabase.IWorkspace = CType(pTable, Geodatabase.IDataset).Workspace

            Dim hydroID As Integer
            Dim bDone As Boolean
            Dim OriginID As Integer
            Dim NextDownID As Integer
            Dim pSplitter As ApSplitter
            Dim iUpStreamOrder As Integer
            Dim iUpStreamSplitAmt As Integer
            Dim bComputingRO As Boolean

            Dim pNetWorkSplitter As ApSplitters

            ' Each splitter row maps a FeatureID to the feature it drains into; the next-down
            ' column read here is always FN_NEXTDOWNID, whatever NextDownFld is.
            If Not pTableFS Is Nothing Then
                bFCS = True
                Dim iOriginFld As Integer = pTableFS.Fields.FindField(FeatureIDFLD)
                Dim iNextFld As Integer = pTableFS.Fields.FindField(FN_NEXTDOWNID)

                pNetWorkSplitter = New ApSplitters 'ApSplitters stores splitters from coverage
                Try
                    pCursor = pTableFS.Search(Nothing, False)
                    pRow = pCursor.NextRow
                    While Not pRow Is Nothing 'Read  all 
                        If Not trackCancel Is Nothing Then
                            If trackCancel.Continue = False Then
                                bCancel = True
                                Exit While
                            End If
                        End If

                        ' The field values are turned into text so that TryParse can screen them;
                        ' a row whose IDs don't parse as integers is left out of the splitter set.
                        sTempID = "" & pRow.Value(iOriginFld)
                        sNextID = "" & pRow.Value(iNextFld)

                        If Integer.TryParse(sTempID, hydroID) AndAlso _
                           Integer.TryParse(sNextID, NextDownID) Then _
                           pNetWorkSplitter.Add(hydroID, NextDownID)

                        pRow = pCursor.NextRow
                    End While
                    ' An empty splitter set is handled exactly like having no splitter table.
                    If pNetWorkSplitter.Splitters.Count = 0 Then
                        bFCS = False 'No splitters found in featureclass
                    End If
                Catch ex As Exception
                    If Not messages Is Nothing Then
                        messages.AddError(-6752, ex.Message)
                    End If
                Finally
                    If Not pRow Is Nothing Then
                        Marshal.ReleaseComObject(pRow)
                        pRow = Nothing
                    End If
                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End Try
            Else
                bFCS = False
            End If
            ' Cancelling while splitters are read leaves Success False and jumps to the outer
            ' Finally.
            If bCancel Then Exit Try

            If NextDownFld = "" Then NextDownFld = FN_NEXTDOWNID
            ' Pass 1 runs one count query per row filtered on NextDownFld, so an attribute index
            ' on it, named with the K_FN_INDEX suffix, is created when missing.
            If pApProgMgr.pUtils.FieldIndexExists(pTable, NextDownFld & K_FN_INDEX) = False Then
                ds_MID = DateTime.Now.Ticks
                pApProgMgr.pUtils.AddFieldIndex(pTable, NextDownFld, NextDownFld & K_FN_INDEX)
            End If
            Dim iTotalCnt As Integer = pTable.RowCount(Nothing)

            ' The table's own ID is always read from the HYDROID field.
            Dim OriginIDFld As Integer = pTable.Fields.FindField("HYDROID")
            Dim omitUpFld As Integer = pTable.Fields.FindField(FN_OMITUP)
            ' pNotDoneFC holds features still waiting for an order and pDoneFC holds ordered
            ' features that some downstream feature may still need; both are keyed by TRACEHYDROID
            ' as text.
            Dim pNotDoneFC As New ApFramework.dCollection
            Dim pDoneFC As New ApFramework.dCollection
            Dim iNextDownFld As Integer = pTable.Fields.FindField(NextDownFld)
            Dim bInNextPass As Boolean = False
            Dim pQFilter As Geodatabase.IQueryFilter
            Dim iOmitUp As Integer
            Dim pFTemp As MFeature
            Dim pFUp As MFeature
            Dim pFeat As MFeature

            pQFilter = New Geodatabase.QueryFilter

            Dim iNoRows As Integer = pTable.RowCount(Nothing)
            ' Large tables raise the limit to one pass per thousand rows: 3,000,000 rows lift the
            ' default 1500 to 3000.
            If iMaxLoops < iNoRows / 1000 Then iMaxLoops = iNoRows / 1000

            ' A tracker that isn't also a step progressor leaves pStepPro Nothing, which turns off
            ' the progress bar and every edit-session call below.
            If Not trackCancel Is Nothing Then
                Try
                    pStepPro = CType(trackCancel, IStepProgressor)
                Catch
                End Try
            End If
            Dim iChkCancel As Integer = 1
            If Not pStepPro Is Nothing Then
                ' Cancel and progress checks run about every 1% of rows on big tables and every
                ' 10% on medium ones: 25,000 rows give a check every 250 rows, 500 rows every 50.
                If iNoRows > 1000 Then
                    iChkCancel = iNoRows / 100
                ElseIf iNoRows > 100 Then
                    iChkCancel = iNoRows / 10
                Else
                    iChkCancel = 1
                End If

                pStepPro.MinRange = 0
                pStepPro.MaxRange = 100
                pStepPro.StepValue = 1
                pStepPro.Message = "Computing River Order..."
                pStepPro.Position = 0
                pStepPro.Show()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Processing starts - reading all records ...")
            End If
            Dim ipctr As Integer = 0
            ds_MID = DateTime.Now.Ticks
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow
            ' Pass-1 summary messages are posted every fifth of the rows, and after every row when
            ' the table has fewer than five rows.
            Dim imod As Integer = iNoRows / 5
            If imod < 1 Then imod = 1
            Dim iDoneCtr As Integer = 0
            Try
                ds_MID = DateTime.Now.Ticks

                bComputingRO = False
                iPass = 1
                ' Headwaters found in this pass take this value, so every one of them gets order
                ' 1.
                iMaxUpstreamOrder = 1

                While Not pRow Is Nothing
                    ipctr = ipctr + 1
                    If Not trackCancel Is Nothing Then
                        If ipctr Mod iChkCancel = 0 Then
                            If trackCancel.Continue = False Then
                                bCancel = True
                                Exit While
                            End If
                            If Not pStepPro Is Nothing Then
                                sMsg = "Processed " & ipctr & " of " & iNoRows & " features. Order assigned in this pass =" & pDoneFC.Count
                                pStepPro.Message = sMsg
                            End If
                        End If

                    End If
                    ' A missing OmitUp field, an unreadable value or a non-integer value all count
                    ' as 0, meaning the feature is ordered normally.
                    If omitUpFld >= 0 Then
                        Dim strValue As String
                        Dim blnParse As Boolean
                        Try
                            strValue = "" & pRow.Value(omitUpFld)
                            blnParse = Integer.TryParse(strValue, iOmitUp)
                            If blnParse = False Then iOmitUp = 0
                        Catch ex As Exception
                            iOmitUp = 0
                        End Try
                    Else
                        iOmitUp = 0
                    End If

                    pFeat = New MFeature
                    ' Both IDs go through CInt, so a null HYDROID or next-down value throws and
                    ' fails the whole first pass through the catch below.
                    OriginID = CInt(pRow.Value(OriginIDFld))
                    NextDownID = CInt(pRow.Value(iNextDownFld))
                    ' TRACEHYDROID is the collection key; OID is kept so the row can be fetched
                    ' again when its order is written.
                    pFeat.OID = pRow.OID
                    pFeat.TRACEHYDROID = OriginID
                    pFeat.HYDROID = OriginID
                    pFeat.NEXTDOWNID = NextDownID
                    pFeat.IsDone = False
                    pFeat.OmitUp = iOmitUp

                    ' Rows whose next-down value equals this HYDROID are the features directly
                    ' upstream of it; a count of zero marks a headwater.
                    pQFilter.WhereClause = NextDownFld & "=" & OriginID
                    Dim iExists As Integer = pTable.RowCount(pQFilter)
                    Dim origcpID As Integer = K_MISSINGVALUE
                    If iExists = 0 Then 'no upstream feature (headwater)
                        bDone = False
                        ' A headwater fed by splitters is not a true source: the splitter
                        ' FeatureIDs become its upstream IDs and it waits in pNotDoneFC for their
                        ' orders.
                        If bFCS Then
                            Dim lstSplitter As List(Of ApSplitter) = pNetWorkSplitter.GetUpStreams(pFeat.TRACEHYDROID)
                            If Not lstSplitter Is Nothing AndAlso lstSplitter.Count > 0 Then
                                'Add all upstream splitters
                                sTempID = ""
                                For Each pSplitter In lstSplitter
                                    pFeat.UpStreamIDs.Add(pSplitter.FeatureID)
                                    If sTempID = "" Then
                                        sTempID = "" & pSplitter.FeatureID
                                    Else
                                        sTempID = sTempID & "," & pSplitter.FeatureID
                                    End If
                                Next

                                ' Starting from K_MISSINGVALUE, the largest splitter FeatureID is
                                ' kept as the key of this feature's split record.
                                For Each pSplitter In lstSplitter
                                    If pSplitter.FeatureID > origcpID Then
                                        origcpID = pSplitter.FeatureID
                                    End If
                                Next

                                'get downstream count from NetworkSplitter
                                iUpStreamSplitAmt = pNetWorkSplitter.GetDownStreams(origcpID).Count

                                ' The split record's Count is the number of features the splitter
                                ' drains into plus one, and its order stays K_MISSINGVALUE until
                                ' it is filled in from pDoneFC or by a downstream feature.
                                Dim s As New MFeature.SplitP
                                s.HYDROID = origcpID
                                s.Count = iUpStreamSplitAmt + 1
                                s.RiverOrder = K_MISSINGVALUE
                                pFeat.SplitIDs.Add(s) 'create a record in SplitIDs 

                                pNotDoneFC.Add(pFeat, pFeat.TRACEHYDROID)

                                If Not messages Is Nothing Then
                                    ' Bit 1 of ProgDebugLevel turns on one message per split
                                    ' found.
                                    If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                                        sMsg = "Split Found: FeatureID=" & sTempID & ", NextDownID=" & CStr(pFeat.HYDROID)
                                        messages.AddMessage(sMsg)
                                        ds_MID = DateTime.Now.Ticks
                                    End If
                                End If
                                bDone = False
                            Else
                                bDone = True
                            End If
                        Else ' no featureclass; so set the river order to 1
                            bDone = True
                        End If

                        ' True sources take iMaxUpstreamOrder, which is 1 here, and go straight to
                        ' pDoneFC.
                        If bDone Then
                            iCount = iCount + 1
                            pFeat.IsDone = True
                            pFeat.Order = iMaxUpstreamOrder
                            pFeat.IsDone = True
                            pDoneFC.Add(pFeat, pFeat.TRACEHYDROID)
                            iDoneCtr = iDoneCtr + 1
                            If iDoneCtr Mod 100 = 0 Then
                                If Not pStepPro Is Nothing Then
                                End If
                            End If
                        End If
                    Else
                        Try
                            ' Collect the HYDROID of each upstream row; an error here is
                            ' swallowed, keeping whatever IDs were read before it.
                            pCursor2 = pTable.Search(pQFilter, False)
                            pRow2 = pCursor2.NextRow
                            Do While Not pRow2 Is Nothing
                                OriginID = pRow2.Value(OriginIDFld)
                                pFeat.UpStreamIDs.Add(OriginID)
                                pRow2 = pCursor2.NextRow
                            Loop
                        Catch ex As Exception
                        Finally
                            If Not pRow2 Is Nothing Then
                                Marshal.ReleaseComObject(pRow2)
                                pRow2 = Nothing
                            End If
                            If Not pCursor2 Is Nothing Then
                                Marshal.ReleaseComObject(pCursor2)
                                pCursor2 = Nothing
                            End If
                        End Try
                        ' Splitters draining into this feature are added to the upstream IDs taken
                        ' from the table, so its order also waits for them.
                        If bFCS AndAlso pNetWorkSplitter.Splitters.Count > 0 Then 'has splitter
                            Dim lstSplitter As List(Of ApSplitter) = pNetWorkSplitter.GetUpStreams(pFeat.HYDROID)
                            If Not lstSplitter Is Nothing AndAlso lstSplitter.Count > 0 Then
                                For Each pSplitter In lstSplitter

                                    pFeat.UpStreamIDs.Add(pSplitter.FeatureID)

                                Next
                            End If
                        End If

                        pFeat.IsDone = False
                        pNotDoneFC.Add(pFeat, pFeat.TRACEHYDROID)
                    End If

                    If ipctr Mod imod = 0 Then
                        iLoopCtr = iLoopCtr + 1
                        If Not messages Is Nothing Then

                            messages.AddMessage("Pass 1." & iLoopCtr & ": Processed " & ipctr & " of " & iNoRows & ", " & pDoneFC.Count & " recs having RiverOrder=1. " & Date.Now)

                        End If
                    End If
                    pRow = pCursor.NextRow
                End While

                ' Elapsed time for pass 1 and for the run so far, in seconds with one decimal.
                Dim sMsgTmp1 As String = ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s")
                Dim sMsg1 As String = ApConfigBasic.GetDSMsg(ds_MID, -1, 10 ^ 7, "0.0", "s")
                sTempID = "Pass " & iPass & " Done:NotDone=" & pDoneFC.Count & ":" & pNotDoneFC.Count & ". dt=" & _
                  sMsg1 & " dtTotal=" & sMsgTmp1
                ds_MID = DateTime.Now.Ticks
                If Not messages Is Nothing Then messages.AddMessage("Pass " & iPass & ": " & ipctr & " of " & iNoRows & " records are processed, with " & pDoneFC.Count & " recs having RiverOrder value assigned to 1. dt=" & sMsg1 & " dtTotal=" & sMsgTmp1)
                Success = True

            Catch ex As Exception
                Success = False
                If Not messages Is Nothing Then messages.AddError(-6892, ex.Message)
            Finally
                ' The progressor is hidden after pass 1; after that it only acts as the flag that
                ' turns edit sessions on.
                If Not pStepPro Is Nothing Then
                    pStepPro.Message = ""
                    pStepPro.Hide()
                End If
                If Not pRow Is Nothing Then
                    Marshal.ReleaseComObject(pRow)
                    pRow = Nothing
                End If
                If Not pCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                Dim sMsgTmp1 As String = ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s")
                Dim sMsg1 As String = ApConfigBasic.GetDSMsg(ds_MID, -1, 10 ^ 7, "0.0", "s")
                If Not messages Is Nothing Then
                    If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                        sMsg = "Pass " & iPass & ": " & pDoneFC.Count & " features processed, " & pNotDoneFC.Count & _
                        " remaining. dt=" & sMsg1 & " dtTotal=" & sMsgTmp1
                        messages.AddMessage(sMsg)
                        ds_MID = DateTime.Now.Ticks
                    End If
                Else
                    If Not pStepPro Is Nothing Then
                        sTempID = "Pass " & iPass & " Done:NotDone=" & pDoneFC.Count & ":" & pNotDoneFC.Count & _
                          ". dt=" & sMsg1 & " dtTotal=" & sMsgTmp1
                        pApProgMgr.SetMsg(sTempID)
                    End If
                End If
            End Try
            ' A failed or cancelled first pass skips all writes and all later passes.
            If bCancel OrElse Not Success Then
                Success = False
                Exit Try
            End If

            pWS = CType(pTable, Geodatabase.IDataset).Workspace

            'Write pDoneFC to featurelayer (river order=1)
            'Set up edit session to write back the river order value
            If Not pStepPro Is Nothing Then
                pGPUtil.SetupEditSession(CType(pTable, Geodatabase.IClass))
            End If
            Dim iRoFld As Integer = pTable.Fields.FindField(sRiverOrderField)
            ' Order-1 values are written only when the order field exists; a failed row write is
            ' ignored and that row keeps its old value.
            If iRoFld >= 0 Then

                'Set River order of pDoneFC features (order=1)
                iCount = 0
                ds_MID = DateTime.Now.Ticks

                iLoopCtr = 0
                For Each pFeat In pDoneFC
                    If Not trackCancel Is Nothing Then
                        If trackCancel.Continue = False Then
                            bCancel = True
                            Exit For
                        End If
                    End If

                    iLoopCtr = iLoopCtr + 1
                    Try 'Write only RiverOrder, no NEXTpass is written.
                        pRow = pTable.GetRow(pFeat.OID)
                        pRow.Value(iRoFld) = pFeat.Order
                        pRow.Store()
                    Catch ex As Exception
                    End Try
                    iCount = iCount + 1
                Next
            End If

            Success = True

            ' Ends the edit session used for the order-1 writes and opens a fresh one for the
            ' later passes.
            If Not pStepPro Is Nothing Then
                pGPUtil.CleanupEditSession(False)
                pGPUtil.SetupEditSession(CType(pTable, Geodatabase.IClass))
            End If

            'Now start processing next pass.
            Dim DSLineNextCol As New List(Of Integer)
            Dim iMinCP As Integer = K_MISSINGVALUE

            'calculate DS
            If bFCS = True And (OrderType = RiverOrderType.Strahler Or OrderType = RiverOrderType.Shreve) Then
                Dim pDSSplitterList As New List(Of Integer)
                Dim origcpID As Integer
                Dim iDSID As Integer
                For Each pSplitter In pNetWorkSplitter.Splitters
                    origcpID = pSplitter.FeatureID
                    If Not pDSSplitterList.Contains(origcpID) Then
                        pDSSplitterList.Add(origcpID)
                        'don't add the same splits
                        'get downstream count from NetworkSplitter
                        iUpStreamSplitAmt = pNetWorkSplitter.GetDownStreams(origcpID).Count
                        'begin:get upstream river order
                        pFTemp = pDoneFC.GetValue(CStr(origcpID))
                        If (pFTemp Is Nothing) Then pFTemp = pNotDoneFC.GetValue(CStr(origcpID))
                        If (Not pFTemp Is Nothing) Then
                            pFeat = pNotDoneFC.GetValue(CStr(pFTemp.NEXTDOWNID))
                            If (Not pFeat Is Nothing) Then
                                If pFeat.SplitIDs.Count = 0 Then
                                    iMinCP = K_MISSINGVALUE
                                    For Each iDSID In pFeat.UpStreamIDs
                                        If iDSID > iMinCP Then iMinCP = iDSID
                                    Next

                                    Dim CS As New MFeature.SplitP
                                    CS.HYDROID = iMinCP
                                    CS.Count = iUpStreamSplitAmt + 1
                                    CS.RiverOrder = K_MISSINGVALUE
                                    pFeat.SplitIDs.Add(CS)
                                End If
                            End If
                        End If
                    End If
                Next

            End If

            iCount = 1
            bComputingRO = False
            sMsgTotal = ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s")
            Dim lStored As Long = 0
            Dim lRemoved As Long = 0

            ' Each iteration is one pass over the whole not-done queue.
            Do Until bComputingRO
                ds_MID = DateTime.Now.Ticks
                Dim iLoop As Integer = 0
                iPass = iPass + 1
                iLoopCtr = iPass Mod 9
                Dim pNextPass As New ApFramework.dCollection
                iLoopCtr = 0

                For Each pFeat In pNotDoneFC
                    ' DoEvents keeps a hosting window responsive during long passes.
                    System.Windows.Forms.Application.DoEvents()
                    If Not trackCancel Is Nothing Then
                        If trackCancel.Continue = False Then
                            bCancel = True
                            Exit Do
                        End If
                    End If

                    iLoop = iLoop + 1
                    OriginID = pFeat.TRACEHYDROID
                    pFTemp = pDoneFC.GetValue(CStr(OriginID))
                    ' A feature is ordered once: pFeat.IsDone, set when it gets its order, skips
                    ' it on later passes while it still sits in pNotDoneFC.
                    If (pFTemp Is Nothing) OrElse (pFTemp.IsDone = True) Then
                        If Not pFeat.IsDone Then
                            Dim pUpStreams As New ApFramework.dCollection 'for all upstream lines of pFeat
                            Try
                                Dim sUpStreamsID As New List(Of String)
                                ' A feature is ready only when every upstream ID is already in
                                ' pDoneFC; one missing ID defers it to a later pass. Upstream
                                ' features ordered earlier in the same pass count, because they go
                                ' into pDoneFC at once.
                                If pFeat.UpStreamIDs.Count > 0 Then
                                    bInNextPass = True
                                    ' iUpStreamOrder holds an upstream HYDROID here, not an order.
                                    For Each iUpStreamOrder In pFeat.UpStreamIDs
                                        pFUp = pDoneFC.GetValue(CStr(iUpStreamOrder))
                                        If (pFUp Is Nothing) Then
                                            bInNextPass = False
                                            Exit For
                                        Else
                                            pUpStreams.Add(pFUp, pFUp.TRACEHYDROID)
                                            sUpStreamsID.Add(pFUp.TRACEHYDROID)
                                        End If
                                    Next iUpStreamOrder
                                Else 'pfeat does not have upstream line
                                    bInNextPass = True
                                End If

                            Catch ex As Exception
                                ApConfigBasic.write2Log(Proc_Name & ",-647: " & ex.ToString, False)
                            Finally
                                If Not pCursor2 Is Nothing Then
                                    Marshal.FinalReleaseComObject(pCursor2)
                                    pCursor2 = Nothing
                                    System.GC.Collect()
                                    System.GC.WaitForPendingFinalizers()
                                End If
                            End Try
                            ' A queued feature with no upstream IDs never passes this test and
                            ' stays in pNotDoneFC.
                            If bInNextPass And pUpStreams.Count > 0 Then
                                iMaxUpstreamOrder = 0
                                'Find the largest upstream order
                                For Each pFUp In pUpStreams
                                    ' PU_Order and Strahler take the largest upstream order, while
                                    ' Shreve adds them: upstream orders 2 and 3 give 3 for the
                                    ' first two and 5 for Shreve.
                                    If OrderType = RiverOrderType.PU_Order OrElse OrderType = RiverOrderType.Strahler Then
                                        If iMaxUpstreamOrder < pFUp.Order Then
                                            iMaxUpstreamOrder = pFUp.Order
                                        End If
                                    Else   ' sum of the upstream features' river order
                                        iMaxUpstreamOrder = iMaxUpstreamOrder + pFUp.Order
                                    End If
                                    pFUp.IsDone = True  'all upstream IDs of pFeat is in pDoneFC 
                                Next
                                Dim icntmaxsplits As Integer = 0 'for this feature how many splits of max order

                                pFeat.IsDone = True
                                'adjusts Shreve ordering

                                Dim bHasSplit As Boolean = False
                                Dim iMaxSplitsAmt As Integer = 0
                                Dim iSplitMaxROCount As Integer = 0
                                ' Split bookkeeping runs only with a splitter table; a feature
                                ' with non-zero OmitUp gets an empty split list, so no split
                                ' record carries past it.
                                If bFCS Then
                                    If pFeat.OmitUp = 0 Then
                                        ' newSplits is the feature's own SplitIDs list, so the
                                        ' additions below change the feature directly until the
                                        ' list is replaced by a copy further down.
                                        Dim newSplits As List(Of MFeature.SplitP) = pFeat.SplitIDs
                                        Dim lstSplitIDS As List(Of MFeature.SplitP)
                                        Dim lstTmp As List(Of Integer) = New List(Of Integer)
                                        Dim CS As MFeature.SplitP
                                        Dim newS As MFeature.SplitP
                                        Dim iPrevRO As Integer = 0

                                        Dim valueList As New List(Of Integer)
                                        For Each pFUp In pUpStreams
                                            ' The first upstream branch's split records are merged
                                            ' into the feature's list. Any missing split order is
                                            ' filled from pDoneFC, and each split ID is recorded
                                            ' in valueList.
                                            If iPrevRO = 0 Then

                                                lstSplitIDS = pFUp.SplitIDs
                                                If lstSplitIDS.Count > 0 Then
                                                    For Each CS In lstSplitIDS
                                                        If CS.RiverOrder = K_MISSINGVALUE Then
                                                            pFTemp = pDoneFC.GetValue(CStr(CS.HYDROID))

                                                            If Not pFTemp Is Nothing Then
                                                                CS.RiverOrder = pFTemp.Order
                                                            End If
                                                        End If
                                                        Dim bFound1 As Boolean = False
                                                        For Each newS In newSplits
                                                            If newS.HYDROID = CS.HYDROID Then
                                                                newS.RiverOrder = CS.RiverOrder
                                                                bFound1 = True
                                                            End If
                                                        Next
                                                        If Not bFound1 Then
                                                            newSplits.Add(CS)
                                                        End If
                                                        valueList.Add(CS.HYDROID)
                                                    Next
                                                End If
                                            Else
                                                ' In a later branch, a split already in valueList
                                                ' means branches of one split rejoin here. The
                                                ' record's Count becomes the smaller of the two
                                                ' counts minus one, bHasSplit is set, and the
                                                ' highest order among the shared splits is kept.
                                                ' Splits not seen before are merged as new.
                                                lstSplitIDS = pFUp.SplitIDs
                                                If lstSplitIDS.Count > 0 Then
                                                    iSplitMaxROCount = 0
                                                    For Each CS In lstSplitIDS
                                                        If CS.RiverOrder = K_MISSINGVALUE Then
                                                            pFTemp = pDoneFC.GetValue(CStr(CS.HYDROID))
                                                            If Not pFTemp Is Nothing Then
                                                                CS.RiverOrder = pFTemp.Order
                                                            End If
                                                        End If
                                                        If valueList.Contains(CS.HYDROID) Then
                                                            iUpStreamSplitAmt = CS.Count
                                                            For Each newS In newSplits
                                                                If newS.HYDROID = CS.HYDROID Then
                                                                    If CS.Count < newS.Count Then
                                                                        iUpStreamSplitAmt = CS.Count - 1
                                                                    Else
                                                                        iUpStreamSplitAmt = newS.Count - 1
                                                                    End If
                                                                    newS.Count = iUpStreamSplitAmt
                                                                    Exit For
                                                                End If
                                                            Next
                                                            bHasSplit = True
                                                            If CS.RiverOrder > iSplitMaxROCount Then iSplitMaxROCount = CS.RiverOrder
                                                        Else
                                                            valueList.Add(CS.HYDROID)
                                                            newSplits.Add(CS)
                                                        End If
                                                    Next
                                                    ' Each later branch adds the highest order among its
                                                    ' shared splits: a branch sharing splits of orders 2
                                                    ' and 3 adds 3.
                                                    iMaxSplitsAmt = iMaxSplitsAmt + iSplitMaxROCount
                                                End If
                                            End If
                                            iPrevRO = iPrevRO + 1
                                        Next
                                        Dim newSplits1 As New List(Of MFeature.SplitP)
                                        For Each newS In newSplits
                                            If pFeat.OmitUp = 1 Then newS.RiverOrder = 1
                                            newSplits1.Add(newS)
                                        Next
                                        pFeat.SplitIDs = newSplits1
                                    Else
                                        Dim newSplits1 As List(Of MFeature.SplitP) = New List(Of MFeature.SplitP)
                                        pFeat.SplitIDs = newSplits1
                                    End If
                                End If

                                ' Non-zero OmitUp resets the order to 1 whatever the upstream
                                ' orders are.
                                If pFeat.OmitUp = 0 Then
                                    Select Case OrderType
                                        ' Peak upstream order: upstream orders 1 and 3 give 4.
                                        Case RiverOrderType.PU_Order ' peak upstream order
                                            pFeat.Order = iMaxUpstreamOrder + 1
                                        ' Strahler rises by one only when two or more upstream
                                        ' features share the highest order and no shared split was
                                        ' found: 2 and 2 give 3, 2 and 1 give 2, and two order-2
                                        ' branches of one split give 2.
                                        Case RiverOrderType.Strahler ' Strahler 
                                            For Each pFUp In pUpStreams
                                                If pFUp.Order = iMaxUpstreamOrder Then
                                                    icntmaxsplits = icntmaxsplits + 1
                                                End If
                                            Next
                                            If (icntmaxsplits > 1) And (Not bHasSplit) Then
                                                pFeat.Order = iMaxUpstreamOrder + 1
                                            Else
                                                pFeat.Order = iMaxUpstreamOrder
                                            End If
                                        ' Shreve subtracts the order counted twice by rejoining
                                        ' branches: two branches of one split with order 3 each
                                        ' sum to 6, iMaxSplitsAmt is 3, so the result is 3.
                                        Case RiverOrderType.Shreve
                                            pFeat.Order = iMaxUpstreamOrder - iMaxSplitsAmt
                                    End Select
                                Else
                                    pFeat.Order = 1
                                End If

                                'set same order number to split points within the same upstream reach
                                If (pFeat.SplitIDs.Count > 0) Then
                                    For Each CS As MFeature.SplitP In pFeat.SplitIDs
                                        'only update the RO for splits that are in this network path section
                                        If CS.RiverOrder = K_MISSINGVALUE AndAlso pFeat.UpStreamIDs.Contains(CS.HYDROID) Then
                                            CS.RiverOrder = pFeat.Order
                                        End If
                                    Next
                                End If

                                ' pNextPass collects this pass's results for writing; the pDoneFC
                                ' entry lets downstream features later in this same pass use them.
                                pNextPass.Add(pFeat, pFeat.TRACEHYDROID)

                                pDoneFC.Add(pFeat, pFeat.TRACEHYDROID)
                                pUpStreams = Nothing
                                iCount = iCount + 1
                            End If
                        End If
                    End If
                Next
                iLoopCtr = 0
                ' Writes happen only after the scan of pNotDoneFC, and only then are the finished
                ' features removed from it.
                For Each pFeat In pNextPass
                    iLoopCtr = iLoopCtr + 1
                    lStored = lStored + 1
                    pRow = pTable.GetRow(pFeat.OID)
                    pRow.Value(iRoFld) = pFeat.Order
                    pRow.Store()
                    'remove upstream features from pDoneFC unless they have downstream splits
                    Dim bIn As Boolean
                    ' After a feature is ordered, its upstream entries are dropped from pDoneFC.
                    ' The exception is an upstream feature that the splitter set says also drains
                    ' into splits, because another downstream feature still has to read its order.
                    ' With no splitters each row has a single next-down value, so this feature is
                    ' its only reader.
                    For Each iUpStreamOrder In pFeat.UpStreamIDs
                        If pDoneFC.ReturnKeys.Contains(CStr(iUpStreamOrder)) Then
                            bIn = True
                            If Not pNetWorkSplitter Is Nothing Then
                                If (Not pNetWorkSplitter.Splitters Is Nothing) AndAlso pNetWorkSplitter.Splitters.Count > 0 Then
                                    bIn = Not pNetWorkSplitter.HasDownStreamSplits(iUpStreamOrder)
                                End If
                            End If

                            If bIn Then
                                pDoneFC.RemoveByKey(CStr(iUpStreamOrder))
                                lRemoved = lRemoved + 1
                            End If
                        End If
                    Next iUpStreamOrder
                    'remove the feature from pNotDoneFC
                    pNotDoneFC.RemoveByKey(CStr(pFeat.TRACEHYDROID))
                Next

                ' Once more than 1000 rows have been stored in total, the edit session is closed
                ' and reopened after every pass, because lStored is never reset.
                If Not pStepPro Is Nothing Then
                    If lStored > 1000 Then
                        pGPUtil.CleanupEditSession(False)
                        pGPUtil.SetupEditSession(CType(pTable, Geodatabase.IClass))
                    End If
                End If
                ' Stops when the pass limit is passed or nothing is left to order.
                If iPass > iMaxLoops Or pNotDoneFC.Count = 0 Then
                    bComputingRO = True
                End If

                If bComputingRO = False Then
                    ' If the not-done count stays the same for six passes in a row, ordering stops
                    ' and a warning states how many features are left. This happens when some
                    ' feature's upstream IDs never all reach pDoneFC.
                    If fit = pNotDoneFC.Count Then
                        itmploop = itmploop + 1
                        If itmploop > 5 Then
                            bComputingRO = True
                            If Not messages Is Nothing Then
                                sMsg = pNotDoneFC.Count & " features could not be processed."
                                messages.AddWarning(sMsg)
                                ds_MID = DateTime.Now.Ticks
                            End If
                        End If
                    Else
                        itmploop = 0
                        fit = pNotDoneFC.Count
                    End If
                End If

                sMsgTmp = ApConfigBasic.GetDSMsg(ds_MID, -1, 10 ^ 7, "0.0", "s")
                sMsgTotal = ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s")

                If Not messages Is Nothing Then
                    ' lRemoved is added back because removed upstream features are still processed
                    ' but no longer sit in pDoneFC.
                    sMsg = "Pass " & iPass & ": " & pDoneFC.Count + lRemoved & " features processed." & _
                        " (UpStreamLine_Removed=" & lRemoved & ")" & ". " & _
                      pNotDoneFC.Count & " remaining. dt=" & sMsgTmp & " dtTotal=" & sMsgTotal

                    messages.AddMessage(sMsg)
                    ds_MID = DateTime.Now.Ticks
                End If
            Loop
            ' Cancelling during the passes returns False; rows already stored keep their new
            ' orders in the table.
            If bCancel Then
                Success = False
                Exit Try
            End If

            If Not messages Is Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    sMsg = "RiverOrder are computed successfully." & vbNewLine & _
                      "Start: " & dtStart.ToString & " End: " & Date.Now & vbNewLine
                    sMsg = sMsg & vbNewLine & "Number of features processed: " & iNoRows
                    sMsg = sMsg & vbNewLine & "Number of loops: " & iPass
                    ' GetDS gives seconds at 10^7 ticks each, and dividing by 3600 turns them into
                    ' hours.
                    sMsg = sMsg & vbNewLine & "Total processing Time: " & _
                       ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s") & " " & _
                       Format((ApConfigBasic.GetDS(ds_Start, -1, 10 ^ 7) / 3600), "0.000") & " hrs."
                    messages.AddMessage(sMsg)
                    ds_MID = DateTime.Now.Ticks
                End If
            End If
            sMsg = "Total Processing time: " & _
               ApConfigBasic.GetDSMsg(ds_Start, -1, 10 ^ 7, "0.0", "s") & " " & _
               Format((ApConfigBasic.GetDS(ds_Start, -1, 10 ^ 7) / 3600), "0.000") & " hrs."
            If Not messages Is Nothing Then messages.AddMessage(sMsg)

            Success = True
        Catch ex As Exception
            Success = False

        Finally
            ' Closes whichever edit session is still open, on both success and failure.
            If Not pStepPro Is Nothing Then
                pGPUtil.CleanupEditSession(False)
            End If
            ' With debug bit 1 set, the run and its start time are logged under the tool's name.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log(K_GPAssignRiverOrder_NAME, False, ds_Start)
            End If
        End Try

        Return Success
    End Function

#End Region

End Class
