' Fills "next downstream" link fields in two ways. UpdateNextDownID links each river feature to
' every feature whose from-node equals its to-node. It writes the key ID of a single match, or the
' outlet code when nothing matches. For several matches it records the links in a flowsplit table.
' It removes any existing index on the next-down field first, adds indexes on the node fields for
' the per-row searches, and rebuilds the next-down index at the end. FindNextDownstreamJunction
' first finds simple-junction layers and gives them a next-down field. It then stores, for each
' junction, the HydroID of its single downstream junction or -1, and logs junctions it could not
' resolve to the temp folder.
Imports System.IO

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB


Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Create NextDownID based on FROMNODE and TONODE
    ''' </summary>
    ''' <param name="pFCRiver">Rivier FeatureClass</param>
    ''' <param name="FromNodeField">From node field</param>
    ''' <param name="ToNodeField">To node field</param>
    ''' <param name="NextDownIDField">Next downstream field</param>
    Public Shared Function UpdateNextDownID(ByRef pFCRiver As IFeatureClass, _
                                            Optional ByRef pFSTable As ITable = Nothing, _
                                            Optional ByVal FromNodeField As String = "FROMNODE", _
                                            Optional ByVal ToNodeField As String = "TONODE", _
                                            Optional ByVal NextDownIDField As String = "NEXTDOWNID", _
                                            Optional ByVal KeyIDField As String = "HYDROID", _
                                            Optional ByVal OutletCode As Integer = -1, _
                                            Optional ByRef trackcancel As ITrackCancel = Nothing, _
                                            Optional ByRef messages As IGPMessages = Nothing, _
                                            Optional ByVal SplitValue As Integer = -99999, _
                                            Optional ByVal bCreateFSTable As Boolean = True, _
                                            Optional ByRef sMsg As String = "", Optional ByRef flowsplitTableName As String = "") As Boolean

        ' Both cursors are released with ReleaseComObject inside the loop and again in Finally, so
        ' each is set to Nothing after release to keep the Finally block from releasing it twice.
        Dim pCursor As ICursor = Nothing
        Dim pUpCursor As ICursor = Nothing
        Dim wc As IQueryFilter
        Dim pGP As IGeoProcessor2
        Dim bAddOutputsToMap As Boolean
        Dim pStepProg As IStepProgressor
        Dim pGPUtil As IGPUtilities2 = Nothing
        Dim pWS As IWorkspace = Nothing
        Dim pDS As IDataset
        ' ltimer marks the start of the whole run and is used for the final elapsed time; ltimer2
        ' is reset after each stage, so each progress message reports only the time since the
        ' previous checkpoint.
        Dim ltimer As Long = System.DateTime.Now.Ticks
        Dim ltimer2 As Long = System.DateTime.Now.Ticks
        Dim iCounter As Integer
        Dim nNumFeat As Integer
        Dim nNumFeatSel As Integer
        Dim dText As String = System.DateTime.Now.ToString
        ' These stay -1 when there is no flowsplit table or it lacks the columns, and then a row
        ' with several downstream matches gets nothing written at all.
        Dim nIdx_FeatureID As Integer = -1
        Dim nIdx_NextDownID As Integer = -1
        Dim bRet As Boolean = True
        Dim strMsg As String

        Dim ipToID, ipNextDownID, ipKeyID As Integer
        Dim pApFlds As ApFields
        Dim pApFld As ApField

        Dim KeyIDValue As Long
        Dim KeyIDValueCur As Integer
        Dim wcCur As IQueryFilter = Nothing

        Dim listNextDown As List(Of Integer)

        Try
            ' The map setting is saved and switched off so the RemoveIndex and AddIndex tool runs
            ' add nothing to the map; Finally restores the saved value.
            pGP = New GeoProcessorClass()
            bAddOutputsToMap = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False

            ' If trackcancel does not support IStepProgressor, the cast throws and is swallowed,
            ' leaving pStepProg Nothing; all progress updates and cancel checks are then skipped.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch
            End Try

            Dim pArgList As IVariantArray

            ''Remove Index if exists
            Dim fieldIndex As String = NextDownIDField & "_Index"
            ' The next-down index is dropped before any values are written and added again with
            ' AddIndex_management after the loop; a failure to drop it is ignored.
            If ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFCRiver, fieldIndex) Then
                Try
                    pArgList = New ESRI.ArcGIS.esriSystem.VarArray
                    pArgList.Add(pFCRiver)
                    pArgList.Add(NextDownIDField & "_Index")
                    pGP.Execute("RemoveIndex_management", pArgList, trackcancel)
                Catch ex As Exception

                End Try
            End If

            pGPUtil = New GPUtilities
            pDS = pFCRiver
            pWS = pDS.Workspace

            ' An empty string gets the same default as the omitted optional argument, so callers
            ' can pass "" to mean the default name.
            If FromNodeField = "" Then
                FromNodeField = "FROMNODE"
            End If
            If ToNodeField = "" Then
                ToNodeField = "TONODE"
            End If
            If NextDownIDField = "" Then
                NextDownIDField = "NEXTDOWNID"
            End If

            Dim ipUp As Integer = pFCRiver.Fields.FindField(FromNodeField)
            ipToID = pFCRiver.Fields.FindField(ToNodeField)
            ipNextDownID = pFCRiver.Fields.FindField(NextDownIDField)
            ' All three fields must exist, and the message names all three because they are not
            ' checked one by one; the function returns before any edit session is opened.
            If ipUp < 0 Or ipToID < 0 Or ipNextDownID < 0 Then
                sMsg = FromNodeField & " or " & ToNodeField & " or " & NextDownIDField & " does not exist in " & pFCRiver.AliasName
                If Not messages Is Nothing Then messages.AddMessage(sMsg)
                Return False
            End If

            If KeyIDField = "" Then
                KeyIDField = "HYDROID"
            End If
            ' Values of the key field are what the next-down field will hold, so without it there
            ' is nothing to link to.
            ipKeyID = pFCRiver.Fields.FindField(KeyIDField)
            If ipKeyID < 0 Then
                sMsg = KeyIDField & " does not exist in " & pFCRiver.AliasName
                If Not messages Is Nothing Then messages.AddMessage(sMsg)
                Return False
            End If

            'Flowsplit
            'create a flowsplit table if None exists
            If pFSTable Is Nothing Then
                ' The default flowsplit table is "<workspace path>\<alias name>_FS". If it fails
                ' to open it stays Nothing, so it can be created below when bCreateFSTable is
                ' True.
                Try
                    pFSTable = pGPUtil.OpenTableFromString(pWS.PathName & "\" & pFCRiver.AliasName & "_FS")
                Catch ex As Exception
                    pFSTable = Nothing
                End Try
            End If
            If Not pFSTable Is Nothing Then
                ' Old flowsplit rows are deleted before new ones are added. The table name is
                ' returned only when messages is set.
                If TypeOf messages Is IGPMessages Then
                    flowsplitTableName = pWS.PathName & "\" & pFCRiver.AliasName & "_FS"
                End If

                pGPUtil.SetupEditSession(pFSTable)
                pFSTable.DeleteSearchedRows(Nothing)
                pGPUtil.CleanupEditSession(False)
            End If

            ' The new table has FEATUREID (the upstream feature's key) and NEXTDOWNID (one
            ' downstream key), both nullable integers, with one row per link. Its name follows the
            ' same "<alias>_FS" pattern used for opening, so a later run finds and reuses it.
            If pFSTable Is Nothing Then
                If bCreateFSTable Then
                    pApFlds = New ApFields
                    pApFld = New ApField
                    With pApFld
                        .Name = "FEATUREID"
                        .TagName = "FEATUREID"
                        .FieldType = esriFieldType.esriFieldTypeInteger
                        .AllowNull = True
                    End With
                    pApFlds.Add(pApFld, pApFld.Name)
                    pApFld = New ApField
                    With pApFld
                        .Name = "NEXTDOWNID"
                        .TagName = "NEXTDOWNID"
                        .FieldType = esriFieldType.esriFieldTypeInteger
                        .AllowNull = True
                    End With
                    pApFlds.Add(pApFld, pApFld.Name)
                    pFSTable = ApConfigWork.pApProgMgr.pUtils.CreatepTableWithApFields(pWS, pFCRiver.AliasName & "_FS", pApFlds)
                    flowsplitTableName = pWS.PathName & "\" & pFCRiver.AliasName & "_FS"
                End If
            End If

            ' FindField returns -1 for a missing column, which the multi-match branch checks
            ' before writing.
            If Not pFSTable Is Nothing Then
                nIdx_FeatureID = pFSTable.Fields.FindField("FEATUREID")
                nIdx_NextDownID = pFSTable.Fields.FindField("NEXTDOWNID")
            End If

            ''Index Field
            fieldIndex = FromNodeField & "_Index"
            ' The per-row search in the loop filters on FromNodeField, so an index on it serves
            ' every one of those searches; the to-node index is added the same way.
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFCRiver, fieldIndex) Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(pFCRiver, FromNodeField, FromNodeField & "_Index")
                ApHydroConfig.WriteMsg(sMsg, ltimer, ltimer2)
            End If
            ltimer2 = System.DateTime.Now.Ticks

            fieldIndex = ToNodeField & "_Index"
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFCRiver, fieldIndex) Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(pFCRiver, ToNodeField, ToNodeField & "_Index")
                ApHydroConfig.WriteMsg(sMsg, ltimer, ltimer2)
            End If

            ltimer2 = System.DateTime.Now.Ticks

            ' A single filter is reused for every row search: it fetches only the key field, and
            ' its WhereClause is replaced for each row.
            wcCur = New QueryFilter
            wcCur.SubFields = KeyIDField

            iCounter = 0

            ' Both the river class and the flowsplit table are put in edit sessions before the
            ' update cursor opens, because the loop writes to both.
            pGPUtil.SetupEditSession(pFCRiver)
            If Not pFSTable Is Nothing Then
                pGPUtil.SetupEditSession(pFSTable)
            End If

            wc = New QueryFilter
            wc.SubFields = FromNodeField & "," & ToNodeField & "," & NextDownIDField & "," & KeyIDField
            ' Rows whose from-node and to-node are both zero are left out here and given -1 after
            ' the loop.
            wc.WhereClause = FromNodeField & " <> 0 OR " & ToNodeField & " <> 0"

            strMsg = "Getting the count of records with none-zero values in " + FromNodeField + " or " + ToNodeField + " field."
            If Not messages Is Nothing Then
                messages.AddMessage(strMsg)
            End If

            ' The first count covers all rows and the second only those the loop will visit; if
            ' the first is larger, the zero-node pass after the loop runs.
            nNumFeat = pFCRiver.FeatureCount(Nothing)
            nNumFeatSel = pFCRiver.FeatureCount(wc)

            strMsg = "Records Count Total=" & nNumFeat & ", NonZero=" & nNumFeatSel & " dt=" & ApConfigBasic.GetDSMsg(ltimer2, -1, 10000000, "0.00", "s")

            If Not messages Is Nothing Then
                messages.AddMessage(strMsg)
            End If
            ltimer2 = System.DateTime.Now.Ticks

            ' Rows per percent of progress. The division gives a Double that is rounded to even
            ' when stored as Integer: 250 rows give 2.5, stored as 2. 40 rows give 0, which is
            ' raised to 1 so the Mod below never divides by zero.
            Dim dUpdStep As Integer = nNumFeatSel / 100
            If dUpdStep = 0 Then dUpdStep = 1

            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Update NextdownID field..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            pUpCursor = pFCRiver.Update(wc, False)
            Dim pNextRow As IRow = pUpCursor.NextRow
            Do Until pNextRow Is Nothing
                iCounter += 1

                ' A new list for each row collects the keys of all features that start where this
                ' row ends.
                listNextDown = New List(Of Integer)
                Try
                    If iCounter Mod dUpdStep = 0 Then
                        If Not pStepProg Is Nothing Then
                            ' Cancellation is checked only at these checkpoints and only when a
                            ' progressor exists; pStepProg came from trackcancel, so trackcancel
                            ' is non-null here.
                            If iCounter Mod dUpdStep = 0 Then
                                ' A cancel seen at a checkpoint ends the row loop.
                                If Not trackcancel.Continue Then
                                    If Not messages Is Nothing Then messages.AddMessage("Cancelled by user...")
                                    pNextRow = pUpCursor.NextRow
                                    ' Rows after the cancel keep their old next-down values, but
                                    ' the zero-node pass and the index rebuild below still run.
                                    Exit Do
                                End If
                                strMsg = iCounter & " of " & nNumFeatSel & ". dt=" & ApConfigBasic.GetDSMsg(ltimer2, -1, 10000000, "0.00", "s") & " " & System.DateTime.Now.ToString
                                pStepProg.Message = "Processing " & strMsg
                                If Not messages Is Nothing Then messages.AddMessage(strMsg)
                                ltimer2 = System.DateTime.Now.Ticks
                            End If
                        End If

                    End If

                    ' The to-node value goes straight into the filter: a to-node of 57 gives
                    ' "FROMNODE=57", which matches every feature starting at node 57. A null
                    ' to-node makes CLng throw, and the Catch below records it and moves on.
                    KeyIDValue = CLng(pNextRow.Value(ipToID))
                    wcCur.WhereClause = FromNodeField & "=" & KeyIDValue
                    pCursor = pFCRiver.Search(wcCur, False)
                    Dim pRow As IRow

                    pRow = pCursor.NextRow
                    Do Until pRow Is Nothing
                        KeyIDValueCur = pRow.Value(ipKeyID)
                        listNextDown.Add(KeyIDValueCur)
                        pRow = pCursor.NextRow
                    Loop

                    Dim njunc As Integer = listNextDown.Count
                    ' Example: no match stores OutletCode (default -1) to mark an outlet; one
                    ' match stores that feature's key; two or more matches form a flow split.
                    Select Case njunc
                        Case 0
                            pNextRow.Value(ipNextDownID) = OutletCode
                            pUpCursor.UpdateRow(pNextRow)
                        Case 1
                            For Each KeyIDValueCur In listNextDown
                                pNextRow.Value(ipNextDownID) = KeyIDValueCur
                                pUpCursor.UpdateRow(pNextRow)
                            Next
                        Case Else
                            ' Flow split: iFID is this row's key and becomes FEATUREID in each
                            ' table row written for it.
                            If Not pFSTable Is Nothing Then
                                If nIdx_FeatureID >= 0 AndAlso nIdx_NextDownID >= 0 Then
                                    Dim iFID As Integer
                                    iFID = pNextRow.Value(ipKeyID)
                                    i = 0
                                    For Each ND As Integer In listNextDown
                                        ' With a negative SplitValue (the default -99999), the
                                        ' field gets the literal -99999 once, and every downstream
                                        ' key goes to the table. Keys 11 and 12 give two rows,
                                        ' (iFID, 11) and (iFID, 12). Otherwise the first key in
                                        ' the list goes into the field and only the remaining keys
                                        ' get table rows.
                                        If SplitValue < 0 Then
                                            If i = 0 Then
                                                pNextRow.Value(ipNextDownID) = -99999
                                                pUpCursor.UpdateRow(pNextRow)
                                            End If
                                            Dim pRowFS As IRow = pFSTable.CreateRow
                                            pRowFS.Value(nIdx_FeatureID) = iFID
                                            pRowFS.Value(nIdx_NextDownID) = ND
                                            pRowFS.Store()
                                        Else
                                            If i = 0 Then
                                                pNextRow.Value(ipNextDownID) = ND
                                                pUpCursor.UpdateRow(pNextRow)
                                            Else
                                                Dim pRowFS As IRow = pFSTable.CreateRow
                                                pRowFS.Value(nIdx_FeatureID) = iFID
                                                pRowFS.Value(nIdx_NextDownID) = ND
                                                pRowFS.Store()
                                            End If
                                        End If
                                        i += 1
                                    Next
                                End If
                            End If
                    End Select
                Catch ex As Exception
                    ' A failing row adds its exception to sMsg and is reported, but the loop goes
                    ' on with the next row; that row keeps its previous next-down value.
                    sMsg = sMsg & ", " & ex.ToString
                    If Not messages Is Nothing Then
                        messages.AddMessage(ex.Message)
                    End If
                Finally
                    ' The per-row search cursor is released whether the row succeeded or failed,
                    ' so one cursor is open at a time.
                    If Not pCursor Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                    listNextDown = Nothing
                End Try

                pNextRow = pUpCursor.NextRow
            Loop
            If Not pUpCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pUpCursor)
                pUpCursor = Nothing
            End If

            ' Rows with both nodes zero get the literal -1, not OutletCode; this pass runs only
            ' when the earlier counts show such rows exist.
            If nNumFeat > nNumFeatSel Then
                wc.SubFields = NextDownIDField
                wc.WhereClause = FromNodeField & " = 0 AND " & ToNodeField & " = 0"
                pUpCursor = pFCRiver.Update(wc, False)
                pNextRow = pUpCursor.NextRow
                Do Until pNextRow Is Nothing
                    pNextRow.Value(ipNextDownID) = -1
                    pUpCursor.UpdateRow(pNextRow)
                    pNextRow = pUpCursor.NextRow
                Loop
            End If

            sMsg = System.DateTime.Now.ToString

            ' The summary gives start time, rows processed against rows selected, elapsed seconds
            ' since ltimer, and end time; it is returned through sMsg.
            sMsg = "Starts: " & dText & vbCrLf & "Update " & NextDownIDField & " " & iCounter & " of " & nNumFeatSel & " in " & ApConfigBasic.GetDSMsg(ltimer, -1, 10000000, "0.00", "s") & vbCrLf & "Ends: " & sMsg

            ApHydroConfig.WriteMsg(sMsg, ltimer, ltimer2)

            ' The next-down field is indexed again (non-unique, ascending) now that all values are
            ' written; a failure here is ignored and the function still returns True.
            Try
                pArgList = New ESRI.ArcGIS.esriSystem.VarArray
                pArgList.Add(pFCRiver)
                pArgList.Add(NextDownIDField)
                pArgList.Add(NextDownIDField & "_Index")
                pArgList.Add("NON_UNIQUE")
                pArgList.Add("ASCENDING")
                pGP.Execute("AddIndex_management", pArgList, trackcancel)
            Catch ex As Exception
            End Try

            bRet = True
        Catch ex As Exception
            ' Only errors outside the per-row Catch reach here; they turn the result to False and
            ' are appended after any per-row messages already in sMsg.
            bRet = False
            If sMsg = "" Then
                sMsg = ex.ToString
            Else
                sMsg &= vbCrLf & ex.ToString
            End If
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bAddOutputsToMap
            End If
            If Not pUpCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pUpCursor)
                pUpCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not wcCur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(wcCur)
                wcCur = Nothing
            End If
            If Not wc Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(wc)
                wc = Nothing
            End If

            ' The edit session is cleaned up only if the workspace had been reached, since no
            ' session can be open before that point.
            If Not pWS Is Nothing Then
                If Not pGPUtil Is Nothing Then
                    pGPUtil.CleanupEditSession(False)
                End If
            End If

        End Try

        Return bRet
    End Function


    ''' <summary>
    ''' Finding the next downstream junction for a feature class layer
    ''' </summary>
    ''' <param name="aplayers">ApLayers instance</param>
    ''' <param name="hydroIDFieldName">HydroID Field Name</param>
    ''' <param name="nextDownIDFieldName">NextDownID Field Name</param>
    ''' <param name="featureIDFieldName">FeatureID Field Name (FID,OID)</param>
    ''' <param name="bChkSpatCoin">True for check Spatial Coincident; False for Nonspatial Coincident</param>
    ''' <param name="trackcancel">Track Cancel</param>
    ''' <param name="messages">Message</param>
    ''' <param name="exMessage">Return Message</param>
    ''' <returns>Return True for success; False for failure, check exMessage</returns>
    Public Shared Function FindNextDownstreamJunction(ByRef aplayers As ApLayers, ByVal hydroIDFieldName As String, _
            ByVal nextDownIDFieldName As String, ByVal featureIDFieldName As String, _
             ByVal bChkSpatCoin As Boolean, _
             ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, _
            ByRef exMessage As String) As Boolean

        ' The progressor comes from trackcancel as in the function above; when the cast fails,
        ' progress and the progressor's Hide in Finally are skipped.
        Dim pStepProg As IStepProgressor
        Dim lFIDFrom As Long
        Dim pJunctionCursor As ICursor = Nothing
        Dim pGNW As IGeometricNetwork = Nothing
        Dim pSW As StreamWriter = Nothing
        ' Holds the ObjectIDs of downstream junctions whose HydroID is null for the layer being
        ' processed; it is copied into sErrMsg and cleared after each layer.
        Dim pColIncorrectJunctions As Collection
        Dim pWSE As IWorkspaceEdit = Nothing
        Dim bHasIncorrectHydroID As Boolean
        Dim sErrMsg As String

        Dim uid As New UIDClass
        Try
            Dim N As Integer

            Dim ifld As Integer
            Dim cRow As Long

            Dim pFLayer As IFeatureLayer
            Dim pFClass As IFeatureClass

            Dim pLayer As ApLayer
            Dim pFLayerJunction As IFeatureLayer
            Dim pFClassJunction As IFeatureClass

            Dim util As New ApUtilsGen
            Dim pGPUtil As IGPUtilities2 = New GPUtilities

            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch ex As Exception

            End Try

            Dim collayersHasNextDownID As Collection
            collayersHasNextDownID = New Collection
            Dim pAeFeatDS As INetworkCollection

            ' First pass over all layers: only simple-junction classes are handled. A missing
            ' HydroID or next-down field sets exMessage, but only a missing next-down field that
            ' cannot be added keeps a layer out.
            For Each pLayer In aplayers.Values
                pFLayerJunction = pLayer.pLayer
                pFClassJunction = pFLayerJunction.FeatureClass
                If pFClassJunction.FeatureType = esriFeatureType.esriFTSimpleJunction Then
                    pLayer.Fields.UpdateFieldsIndex(pFClassJunction)
                    ifld = pFClassJunction.FindField(hydroIDFieldName)
                    N = pFClassJunction.FindField(nextDownIDFieldName)
                    If ifld < 0 Or N < 0 Then
                        exMessage = pFClassJunction.AliasName & " must have HydroID/NextDownID field"
                    End If
                    If N < 0 Then
                        ' The field is added under the literal name "NEXTDOWNID" and then looked
                        ' up again by nextDownIDFieldName to learn whether it now exists.
                        If Not GDBHelper.AddFieldGP(pLayer, "NEXTDOWNID", exMessage) Then
                            GDBHelper.WriteMsg("NextDownID field could not be created in " & pLayer.Name & ".", "-1", "ArcHydroOp.Try2FindNextDownstreamJunction")
                            GDBHelper.WriteMsg("Ignoring this layer!", "-1", "ArcHydroOp.Try2FindNextDownstreamJunction")
                        Else
                            N = pFClassJunction.Fields.FindField(nextDownIDFieldName)
                        End If
                    End If

                    ' The layer joins the list before the network lookup, so it stays in the list
                    ' even when the lookup below ends early with Continue For.
                    If N > -1 Then
                        collayersHasNextDownID.Add(pFLayerJunction)
                    End If

                    pAeFeatDS = pFClassJunction.FeatureDataset
                    Dim pUtilNet As IUtilityNetwork
                    Dim pFCC As IFeatureClassContainer
                    Dim i As Long

                    Try
                        ' With one geometric network in the dataset, that network is used. With
                        ' several, the one holding a class named like the junction class
                        ' is used. With none, the lookup for this layer ends here.
                        If pAeFeatDS.GeometricNetworkCount = 1 Then
                            pGNW = pAeFeatDS.GeometricNetwork(0)
                        ElseIf pAeFeatDS.GeometricNetworkCount > 1 Then
                            For i = 0 To pAeFeatDS.GeometricNetworkCount - 1
                                pFCC = pAeFeatDS.GeometricNetwork(i)
                                Try
                                    ' ClassByName is matched against the dataset name of the
                                    ' junction class; an exception from one network only skips
                                    ' that network.
                                    If Not pFCC.ClassByName(CType(pFClassJunction, IDataset).Name) Is Nothing Then
                                        pGNW = pAeFeatDS.GeometricNetwork(i)
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                            Next i
                        Else
                            exMessage = "No network found for feature class " & pFLayerJunction.Name & "."
                            Continue For
                        End If
                        ' Any exception while finding the network or its logical network moves on
                        ' to the next layer.
                        pUtilNet = pGNW.Network
                    Catch ex As Exception
                        Continue For
                    End Try
                End If
            Next

            Dim pNextJunctionIDs As Collection
            Dim pNextJunctionRow As IRow
            Dim allNextRowIdx As Long
            bHasIncorrectHydroID = False
            pColIncorrectJunctions = New Collection

            ' Second pass: each layer with a next-down field gets its own edit session and is
            ' saved before the next layer starts.
            For Each pFLayer In collayersHasNextDownID
                pFClass = pFLayer.FeatureClass
                Dim pTable As ITable = pFLayer
                Dim pDataset As IDataset

                Dim nextIDFieldIdx As Long = pFClass.Fields.FindField(nextDownIDFieldName)
                Dim hydroIdFieldIdx As Long = pTable.Fields.FindField(hydroIDFieldName)

                ' The cursor and row count come from GDBHelper.GetCursorSelNoSel; a count of zero
                ' or less means nothing to update, so the cursor is released and the layer
                ' skipped.
                GDBHelper.GetCursorSelNoSel(pTable, pJunctionCursor, cRow, False)
                If cRow <= 0 Then
                    If Not pJunctionCursor Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                        pJunctionCursor = Nothing
                    End If
                    Continue For
                End If
                pDataset = pFClass
                pWSE = pDataset.Workspace

                util.Try2RegisterAsVersioned(pDataset, True)

                ' StartEditing(False) starts the session without undo/redo; everything for this
                ' layer is one edit operation, committed by StopEditing(True) after the loop.
                pWSE.StartEditing(False)
                pWSE.StartEditOperation()

                ' The progress range is the row count, so each junction advances it by one Step.
                If Not pStepProg Is Nothing Then
                    If cRow > 0 Then
                        pStepProg.MaxRange = cRow
                        pStepProg.MinRange = 0
                        pStepProg.Message = "Finding NextDown Junction"
                        pStepProg.StepValue = 1
                        pStepProg.Position = 0
                    End If
                    pStepProg.Show()
                End If

                allNextRowIdx = 0
                pNextJunctionRow = pJunctionCursor.NextRow
                Do While pNextJunctionRow Is Nothing = False
                    If Not trackcancel Is Nothing Then
                        ' On cancel, only the current layer's edits are dropped; layers already
                        ' saved stay saved, and the function returns True with exMessage set.
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            pWSE.AbortEditOperation()
                            pWSE.StopEditing(False)
                            Return True
                        End If
                    End If
                    ' Only a return value of 1 is handled as a single downstream junction, whose
                    ' ObjectID is the first item of pNextJunctionIDs; any other value writes -1.
                    lFIDFrom = NetworkHelper.NextDSJunctionsIDs(pNextJunctionRow, pNextJunctionIDs, bChkSpatCoin)
                    If lFIDFrom = 1 Then
                        Dim toFeatureID As Long
                        Dim nextJunFeature As IFeature
                        toFeatureID = pNextJunctionIDs.Item(1)
                        ' The ObjectID is looked up in this same layer's feature class, so the
                        ' downstream junction is expected to belong to that class.
                        nextJunFeature = pFLayer.FeatureClass.GetFeature(toFeatureID)

                        If Not IsDBNull(nextJunFeature.Value(hydroIdFieldIdx)) Then  'the nextfeature hydroid can be different than toFeatureID, so can not put the criterion  toFeatureID > 0
                            pNextJunctionRow.Value(nextIDFieldIdx) = nextJunFeature.Value(hydroIdFieldIdx)
                        Else
                            ' With a null HydroID the field is left as it was, and the downstream
                            ' ObjectID is recorded for the log.
                            pColIncorrectJunctions.Add(toFeatureID)
                        End If
                        If pNextJunctionIDs.Count > 0 Then
                        End If
                    Else
                        pNextJunctionRow.Value(nextIDFieldIdx) = -1
                    End If
                    ' The row is stored in every case, including when its field was left
                    ' unchanged.
                    pNextJunctionRow.Store()
                    pNextJunctionRow = pJunctionCursor.NextRow
                    allNextRowIdx += 1
                    If Not pStepProg Is Nothing Then
                        pStepProg.Step()
                        pStepProg.Message = "Finding Next Downstream Junction " & allNextRowIdx & ".. Hit Esc to Cancel"
                    End If
                Loop

                ' Each layer with bad junctions adds a header naming its class, followed by one
                ' ObjectID per line; the list is then cleared so the next layer starts empty.
                If pColIncorrectJunctions.Count > 0 Then
                    bHasIncorrectHydroID = True
                    If sErrMsg = "" Then
                        sErrMsg = "ObjectIDs for junctions with incorrectly-assigned HydroIDs within " & pFClass.AliasName & ":" & vbCrLf
                    Else
                        sErrMsg = sErrMsg & vbCrLf & "ObjectIDs for junctions with incorrectly-assigned HydroIDs within " & pFClass.AliasName & ":" & vbCrLf
                    End If
                    For N = 1 To pColIncorrectJunctions.Count
                        sErrMsg = sErrMsg & pColIncorrectJunctions.Item(N) & vbCrLf
                    Next
                    pColIncorrectJunctions.Clear()
                End If

                pWSE.StopEditOperation()
                pWSE.StopEditing(True)

                If Not pJunctionCursor Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                    pJunctionCursor = Nothing
                End If
            Next

            If bHasIncorrectHydroID Then

                ' The log goes to the temp folder, and FileMode.Create replaces any log from an
                ' earlier run. exMessage is replaced by a warning pointing to the file, and the
                ' function still returns True.
                Dim pathname As String = System.IO.Path.GetTempPath
                Dim filename As String = pathname & "NextDSJunctionErrors.log"
                pSW = ApConfigBasic.OpenTextFileAsWriterStream(filename, FileMode.Create)
                pSW.WriteLine(sErrMsg)
                Dim strMsg As String = "Warning: Some HydroIDs were not assigned correctly.  NextDownIDs for those HydroIDs could not be determined." & vbCrLf & "The ObjectIDs for these junctions have been written to " & filename

                exMessage = strMsg
            End If

            Return True
        Catch ex As Exception
            ' On an error, the open edit operation is stopped and the session ends without saving,
            ' which affects only the current layer.
            If Not pWSE Is Nothing Then
                If pWSE.IsBeingEdited Then
                    pWSE.StopEditOperation()
                    pWSE.StopEditing(False)
                End If
            End If
            exMessage = ex.ToString
            Return False
        Finally
            ' Finally closes the log, releases the cursor, network and workspace references, and
            ' hides the progressor, whichever way the function exits.
            If Not pSW Is Nothing Then
                pSW.Close()
                pSW = Nothing
            End If
            If Not pJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            If Not pGNW Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGNW)
                pGNW = Nothing
            End If

            If Not pWSE Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWSE)
                pWSE = Nothing
            End If

            ' Pending messages are processed, then a collection is forced and finalizers are
            ' awaited, so COM wrappers that were not released explicitly are finalized before the
            ' function returns.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try

    End Function

End Class
