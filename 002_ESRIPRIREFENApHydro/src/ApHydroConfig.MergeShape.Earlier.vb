' Builds accumulated catchment polygons along a flow network and assigns each network feature a
' river order. An optional flow table is first loaded into ID lookups. One scan of the tracing
' layer then builds an MFeature record per feature and finishes headwaters at once with order 1.
' Repeated passes merge each waiting feature once all its upstream features are done, writing the
' union to the target layer with order one above its highest upstream. Passes stop when nothing is
' left, after a loop cap or after six passes without progress; the order can be copied back to the
' source layer, and a text summary is returned.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices

Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Merge shapes per water tracing layer
    ''' </summary>
    ''' <param name="pApProgMgr"> ApProgress messager </param>
    ''' <param name="pFCTracing"> Water tracing layer </param>
    ''' <param name="pFCSource">Source polygon feature class</param>
    ''' <param name="pFCTarget">Target polygon feature class (for aggregated layer)</param>
    ''' <param name="pTableFS">Flow table having NextDownField defined</param>
    ''' <param name="NextDownFld">Optional: default=NextDownID</param>
    ''' <param name="iMaxLoops">Optional: default=500, 0 means 5000</param>
    ''' <param name="bMergeShape">Optional: Do not perform actual merge shape is false. default=true</param>
    ''' <param name="bSaveRiverOrder">If true save river order to the source layer</param>
    ''' <param name="FeatureIDFLD">Feature ID field of the target layer. default=FEATUREID</param>
    Public Overloads Shared Function MergeShape(ByRef pApProgMgr As ApProgworkMgr, _
                                                 ByRef pFCTracing As IFeatureClass, _
                                                 ByRef pFCSource As IFeatureClass, _
                                                 ByRef pFCTarget As IFeatureClass, _
                                                 ByRef pTableFS As ITable, _
                                                 Optional ByRef NextDownFld As String = "NextDownID", _
                                                 Optional ByRef iMaxLoops As Integer = 500, _
                                                 Optional ByVal bMergeShape As Boolean = True, _
                                                 Optional ByVal bSaveRiverOrder As Boolean = False, _
                                                 Optional ByVal FeatureIDFLD As String = "FEATUREID", _
                                                 Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                                 Optional ByRef messages As IGPMessages = Nothing, Optional bStopOnValue As Boolean = False) As String
        ' ok decides how each CleanupEditSession call ends, since the Finally blocks pass Not ok;
        ' it becomes True only after a stage completes and stays False when an exception is
        ' rethrown.
        Dim ok As Boolean
        Dim iPass As Integer
        Dim iGridIdTracing As Integer
        Dim pFtrTgt As IFeature
        Dim pMergedGeom As IGeometry
        Dim FromIDs As List(Of String)
        Dim pNextDownDic As dCollection
        Dim sMsg As String
        Dim pGPUtils As IGPUtilities2
        Dim ipFromFeatCursor As IFeatureCursor
        Dim ipFromFeat As IFeature
        Dim iHydroID As Integer
        Dim iGridID As Integer
        Dim iNextDownID As Integer
        Dim bNextDownSet As Boolean
        Dim pCursorFS As ICursor
        Dim pRowAtt As IRow
        Dim pStepProg As IStepProgressor
        Dim pRelationshipClass As IRelationshipClass
        Dim pSpatRef As ISpatialReference
        Dim bSourceTracingIndependentOF As Boolean
        Dim bFlag As Boolean
        Dim bPass As Boolean
        Dim iHYDROIDTracing As Integer
        Dim iTgtFIDIndex As Integer
        Dim iTgtGridIDIndex As Integer
        Dim iFeatureCount As Integer
        Dim pEnumGeom As IEnumGeometry
        Dim pGeomBag As IGeometryBag
        Dim pGeomColl As IGeometryCollection
        Dim pMFTrDone As MFeature
        Dim pMFtrUp As MFeature
        Dim iUpStreamID As Integer
        Dim pFtrsToMerge As dCollection
        Dim pFTrsProc As dCollection
        Dim pDicTbl As dCollection
        Dim pUpstreamsDic As dCollection
        Dim pDictbl_rev As dCollection
        Dim bFSTableOK As Boolean
        Dim iFIDIndexFS As Integer
        Dim iNextDownIndexFS As Integer
        Dim sNextIDValue As String
        Dim sCurrentIDValue As String
        ' tBeginMS times the whole run and tBeginLS one stage or pass; both hold DateTime ticks,
        ' which is why every GetDSMsg call passes 10000000, the number of ticks in one second.
        Dim tBeginMS As Long = DateTime.Now.Ticks
        Dim tBeginLS As Long = DateTime.Now.Ticks
        Dim sHydroIDs As String
        Dim tBegin As Date = DateTime.Now
        Dim msg As String
        Dim S0 As String
        Dim bCancelled As Boolean = False
        Dim iNextDownIDIndex As Integer
        ' Both collections are keyed by the tracing HYDROID as a string. Done holds records whose
        ' accumulated polygon is final and may feed downstream merges; NotDone holds records still
        ' waiting on upstream features.
        Dim pTracingFID2MFTr_List_NotDone As dCollection
        Dim pTracingFID2MFTr_List_Done As dCollection
        Dim pFTrCursor As IFeatureCursor
        Dim pFTr As IFeature
        Dim pQfil As IQueryFilter
        Dim pMFtr As MFeature
        Dim iHYDROIDIndexTracing As Integer
        Dim iGridIDIndexTracing As Integer
        Dim iHYDROIDIndexSrc As Integer
        Dim iGRIDIDIndexSrc As Integer
        Dim iOmitUpIndex As Integer
        Dim iOmitup As Integer
        ' Counts tracing features read in the scan; checked against iRcStep to space out cancel
        ' and progress checks.
        Dim iFtrCounter As Integer = 0
        Try
            pGPUtils = New GPUtilities
            ' Replaced with fresh collections when a flow table is given; without one they stay
            ' empty and every flow-table lookup is skipped because bFSTableOK is False.
            pDicTbl = New dCollection
            pUpstreamsDic = New dCollection
            pDictbl_rev = New dCollection

            ' A zero cap means 5000 merge passes, since passes stop once iPass (1 for the scan)
            ' exceeds iMaxLoops.
            If iMaxLoops = 0 Then
                iMaxLoops = 5000
            End If
            ' Different alias names mean polygons come from a separate source class reached
            ' through a relationship class; equal names mean each tracing feature supplies its own
            ' polygon, next-down ID and grid ID.
            bSourceTracingIndependentOF = pFCTracing.AliasName <> pFCSource.AliasName
            ' OmitUp is optional: with no such field the index is -1 and every feature reads as 0.
            iOmitUpIndex = pFCTracing.Fields.FindField(FN_OMITUP)
            ' The cast is wrapped so a trackCancel that does not implement IStepProgressor just
            ' leaves pStepProg Nothing and progress text is skipped.
            If trackCancel IsNot Nothing Then
                Try
                    pStepProg = CType(trackCancel, IStepProgressor)
                Catch ex As Exception
                End Try
            End If
            ' This first edit session covers clearing the target and the headwater rows written
            ' during the scan; it is closed in the scan's Finally.
            pGPUtils.SetupEditSession(pFCTarget)

            Dim pEnumRelClass As IEnumRelationshipClass
            Dim pPolyTmp1 As IPolygon
            Dim iRcStep As Integer
            Dim iCountDone As Integer
            Dim pSet As ISet
            Dim pFtrSrc As IFeature
            Dim bNoMoreMerge As Boolean
            Dim bProcessFeature As Boolean
            Dim iOrder As Integer
            Dim sID As String
            Dim sTotalDT As String
            Dim sPassDT As String
            Dim nNoFeatureProcessed As Integer
            Dim iPrevDoneCount As Integer
            Dim iDoneCount As Integer

            ' Each flow-table row with both FEATUREID and the next-down field non-empty adds one
            ' link, recorded from both ends so features can later look up what drains into them
            ' and where they drain.
            If pTableFS IsNot Nothing Then
                bFSTableOK = True
                iFIDIndexFS = pTableFS.Fields.FindField("FEATUREID")
                iNextDownIndexFS = pTableFS.Fields.FindField(FN_NEXTDOWNID)
                pDicTbl = New dCollection
                pUpstreamsDic = New dCollection
                pNextDownDic = New dCollection
                pDictbl_rev = New dCollection
                Dim sUpList As String
                Dim sDownList As String
                Try
                    pCursorFS = pTableFS.Search(Nothing, False)
                    pRowAtt = pCursorFS.NextRow()
                    While pRowAtt IsNot Nothing
                        If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue() Then
                            bCancelled = True
                            Exit While
                        End If
                        ' Concatenating onto an empty string turns a null value into an empty
                        ' string instead of throwing, so rows with a null ID or null next-down are
                        ' skipped by the test below.
                        sCurrentIDValue = "" & pRowAtt.Value(iFIDIndexFS)
                        sNextIDValue = "" & pRowAtt.Value(iNextDownIndexFS)
                        If sCurrentIDValue <> "" And sNextIDValue <> "" Then
                            ' pDicTbl is looked up later by a feature's HYDROID only to learn
                            ' whether some row drains into it.
                            pDicTbl.Add(sCurrentIDValue, sNextIDValue)
                            pDictbl_rev.Add(sCurrentIDValue, sCurrentIDValue)
                            ' pUpstreamsDic maps a next-down ID to a comma list of IDs draining
                            ' into it: the first link adds the key, later links overwrite it with
                            ' the longer list. Example: rows 7→9 then 8→9 leave key "9" holding
                            ' "7,8".
                            sUpList = CStr(pUpstreamsDic.GetValueString(sNextIDValue, ""))
                            sDownList = CStr(pNextDownDic.GetValueString(sCurrentIDValue, ""))
                            If sUpList <> "" Then
                                sUpList = sUpList & "," & sCurrentIDValue
                                pUpstreamsDic.SetValue(sUpList, sNextIDValue)
                            Else
                                sUpList = sCurrentIDValue
                                pUpstreamsDic.Add(sCurrentIDValue, sNextIDValue)
                            End If
                            ' pNextDownDic maps an ID to a comma list of its next-down IDs; rows
                            ' 5→6 and 5→7 leave key "5" holding "6,7", which later gives that
                            ' record a NextDownIDs count above 1, i.e. a split.
                            If sDownList <> "" Then
                                sDownList = sDownList & "," & sNextIDValue
                                pNextDownDic.SetValue(sDownList, sCurrentIDValue)
                            Else
                                sDownList = sNextIDValue
                                pNextDownDic.Add(sNextIDValue, sCurrentIDValue)
                            End If
                        End If
                        pRowAtt = pCursorFS.NextRow()
                    End While
                    ' A table with no usable link is treated as if none were given.
                    If pDicTbl.Count = 0 Then
                        bFSTableOK = False
                    End If
                Catch ex As Exception
                    ' A read failure is logged and the run goes on with the links loaded so far.
                    If messages IsNot Nothing Then messages.AddWarning("Error5 " & ex.ToString())
                    ApConfig.Write2Log("MergeShape -4571: " & ex.ToString(), False, -1L, True, "", Nothing)
                Finally
                    If pCursorFS IsNot Nothing Then
                        Marshal.ReleaseComObject(pCursorFS)
                        pCursorFS = Nothing
                    End If
                    If pRowAtt IsNot Nothing Then
                        Marshal.ReleaseComObject(pRowAtt)
                        pRowAtt = Nothing
                    End If
                End Try
            Else
                bFSTableOK = False
            End If
            If pCursorFS IsNot Nothing Then
                Marshal.ReleaseComObject(pCursorFS)
                pCursorFS = Nothing
            End If
            ' Cancelling during the table read ends the run; Exit Try goes straight to the outer
            ' Finally with ok still False.
            If bCancelled Then Exit Try

            ' An empty field name falls back to the standard next-down field before the index
            ' check, which builds the index name from it.
            If NextDownFld = "" Then
                NextDownFld = FN_NEXTDOWNID
            End If

            ' Every tracing feature runs a where-clause query on the next-down field to find its
            ' upstream neighbours, so an attribute index is added when the named one is missing.
            If Not pApProgMgr.pUtils.FieldIndexExists(CType(pFCTracing, ITable), NextDownFld & K_FN_INDEX) Then
                tBeginLS = DateTime.Now.Ticks
                pApProgMgr.pUtils.AddFieldIndex(CType(pFCTracing, ITable), NextDownFld, NextDownFld & K_FN_INDEX)
                msg = "Add index to " & pFCTracing.AliasName & " on " & NextDownFld & " dt=" & ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.00", "s")
            End If

            ' The target is emptied so it holds only this run's output; the total timer restarts
            ' after the delete.
            If pFCTarget.FeatureCount(Nothing) > 0 Then
                CType(pFCTarget, ITable).DeleteSearchedRows(Nothing)
                tBeginMS = DateTime.Now.Ticks
            End If

            If NextDownFld = "" Then
                NextDownFld = FN_NEXTDOWNID
            End If

            ' The first relationship class whose origin or destination alias matches the source
            ' alias is used; if none matches, the loop ends with pRelationshipClass Nothing and
            ' the scan throws on its first feature.
            If bSourceTracingIndependentOF Then
                pEnumRelClass = pFCTracing.RelationshipClasses(esriRelRole.esriRelRoleAny)
                pRelationshipClass = pEnumRelClass.Next()
                While pRelationshipClass IsNot Nothing
                    If pRelationshipClass.OriginClass.AliasName = pFCSource.AliasName OrElse pRelationshipClass.DestinationClass.AliasName = pFCSource.AliasName Then
                        Exit While
                    End If
                    pRelationshipClass = pEnumRelClass.Next()
                End While
            End If

            ' Fields are resolved by name once; a missing GRIDID (index -1) leaves grid IDs at 0,
            ' while HYDROID is read without such a check.
            iHYDROIDIndexSrc = pFCSource.Fields.FindField("HYDROID")
            iGRIDIDIndexSrc = pFCSource.Fields.FindField(FN_GRIDID)
            iHYDROIDIndexTracing = pFCTracing.Fields.FindField("HYDROID")
            iGridIDIndexTracing = pFCTracing.Fields.FindField(FN_GRIDID)
            pTracingFID2MFTr_List_Done = New dCollection
            pTracingFID2MFTr_List_NotDone = New dCollection
            iNextDownIDIndex = pFCTracing.Fields.FindField(NextDownFld)
            bFlag = False
            iTgtFIDIndex = pFCTarget.Fields.FindField(FeatureIDFLD)
            iTgtGridIDIndex = pFCTarget.Fields.FindField(FN_GRIDID)
            pQfil = New QueryFilter
            iFeatureCount = pFCTracing.FeatureCount(Nothing)

            ' With a progressor, more than 1000 features gives a check every 1% (25000 features →
            ' every 250), more than 100 every 10%, otherwise every feature; without one iRcStep
            ' stays 1.
            iRcStep = 1
            If pStepProg IsNot Nothing Then
                If iFeatureCount > 1000 Then
                    iRcStep = CInt(iFeatureCount / 100)
                ElseIf iFeatureCount > 100 Then
                    iRcStep = CInt(iFeatureCount / 10)
                Else
                    iRcStep = 1
                End If
                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Computing River Order..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            ' The scan reads every tracing feature once, builds its MFeature record, and finishes
            ' headwaters immediately.
            pFTrCursor = pFCTracing.Search(Nothing, False)
            pFTr = pFTrCursor.NextFeature()
            iCountDone = 0
            Try
                tBeginLS = DateTime.Now.Ticks
                bNoMoreMerge = False
                ' iPass 1 is the scan and merge passes start at 2; iOrder is not changed during
                ' the scan, so every feature finished here gets river order 1.
                iPass = 1
                iOrder = 1
                While pFTr IsNot Nothing
                    iOmitup = 0
                    bNextDownSet = False
                    iFtrCounter += 1
                    ' Cancel and progress are checked only every iRcStep features and only when
                    ' trackCancel is given.
                    If iFtrCounter Mod iRcStep = 0 AndAlso trackCancel IsNot Nothing Then
                        If Not trackCancel.Continue() Then
                            bCancelled = True
                            Exit While
                        End If
                        If pStepProg IsNot Nothing Then
                            sMsg = "Processing " & iFtrCounter & " of " & iFeatureCount & " features.  Features completed in this pass = " & pTracingFID2MFTr_List_Done.Count & " dt=" & ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.00", "s")
                            pStepProg.Message = sMsg
                        End If
                    End If

                    If iOmitUpIndex >= 0 Then
                        Try
                            iOmitup = CInt(pFTr.Value(iOmitUpIndex))
                        Catch ex As Exception
                            iOmitup = 0
                        End Try
                    Else
                        iOmitup = 0
                    End If

                    ' Each record carries the IDs, polygon, upstream and next-down lists, done
                    ' flag and order, and stays in the collections for the rest of the run.
                    pMFtr = New MFeature
                    iHYDROIDTracing = CInt(pFTr.Value(iHYDROIDIndexTracing))
                    ' Without a GRIDID field iGridIdTracing keeps its initial 0.
                    If iGridIDIndexTracing > -1 Then
                        iGridIdTracing = CInt(pFTr.Value(iGridIDIndexTracing))
                    End If
                    pMFtr.TRACEHYDROID = iHYDROIDTracing
                    pMFtr.OmitUp = iOmitup
                    iHydroID = 0
                    iGridID = 0

                    If bSourceTracingIndependentOF Then
                        If pRelationshipClass Is Nothing Then Throw New Exception("No relationship was found between " & pFCTracing.AliasName & " and " & pFCSource.AliasName & ".")
                        ' The first related source feature supplies HYDROID, GRIDID, next-down ID
                        ' and OID. With no related feature these are not assigned, HYDROID and
                        ' GRIDID stay 0, and the record has no polygon.
                        pSet = pRelationshipClass.GetObjectsRelatedToObject(pFTr)
                        If pSet.Count > 0 Then
                            pFtrSrc = CType(pSet.Next(), IFeature)
                            iHydroID = CInt(pFtrSrc.Value(iHYDROIDIndexSrc))
                            If iGRIDIDIndexSrc > -1 Then
                                iGridID = CInt(pFtrSrc.Value(iGRIDIDIndexSrc))
                            End If
                            Try
                                ' A null or missing next-down value makes the read or CInt throw;
                                ' the catch leaves bNextDownSet False, so no own next-down ID is
                                ' recorded.
                                iNextDownID = CInt(pFtrSrc.Value(pFtrSrc.Fields.FindField(NextDownFld)))
                                bNextDownSet = True
                            Catch ex As Exception
                                msg = CStr(pFtrSrc.OID)
                            End Try
                            pMFtr.OID = pFtrSrc.OID
                            If pSet.Count = 1 Then
                                If pFtrSrc.Shape IsNot Nothing Then
                                    pMFtr.Polygon = CType(pFtrSrc.ShapeCopy, IPolygon)
                                    ' The first spatial reference seen is kept and reused for
                                    ' every geometry bag built later, here and in the merge
                                    ' passes.
                                    If pSpatRef Is Nothing Then
                                        pSpatRef = pMFtr.Polygon.SpatialReference
                                    End If
                                End If
                            Else
                                ' Several related source features are unioned into one polygon for
                                ' this record.
                                pGeomColl = Nothing
                                pGeomBag = New GeometryBag
                                If pSpatRef Is Nothing AndAlso pFtrSrc.Shape IsNot Nothing Then
                                    pSpatRef = pFtrSrc.ShapeCopy.SpatialReference
                                End If
                                pGeomBag.SpatialReference = pSpatRef
                                pGeomColl = CType(pGeomBag, IGeometryCollection)
                                ' The loop starts with the feature already taken from the set and
                                ' adds each following one until Next returns Nothing.
                                While pFtrSrc IsNot Nothing
                                    pGeomColl.AddGeometry(pFtrSrc.ShapeCopy)
                                    pFtrSrc = CType(pSet.Next(), IFeature)
                                End While
                                If pGeomColl.GeometryCount > 0 Then
                                    pEnumGeom = CType(pGeomBag, IEnumGeometry)
                                    Dim pTopoOp As ITopologicalOperator2 = New Polygon
                                    pTopoOp.ConstructUnion(pEnumGeom)
                                    pMergedGeom = CType(pTopoOp, IGeometry)
                                    pMFtr.Polygon = CType(pMergedGeom, IPolygon)
                                End If
                            End If
                        End If
                    Else
                        ' Same class: the tracing feature's own shape, HYDROID, next-down value
                        ' and grid ID are used directly.
                        pMFtr.Polygon = CType(pFTr.Shape, IPolygon)
                        iHydroID = iHYDROIDTracing
                        Try
                            iNextDownID = CInt(pFTr.Value(iNextDownIDIndex))
                            bNextDownSet = True
                        Catch ex As Exception
                            msg = CStr(pFTr.OID)
                        End Try
                        iGridID = iGridIdTracing
                        pMFtr.OID = pFTr.OID
                    End If

                    pMFtr.TRACEHYDROID = iHYDROIDTracing
                    pMFtr.HYDROID = iHydroID
                    pMFtr.GRIDID = iGridID
                    ' The feature's own next-down ID, when set, comes first in NextDownIDs. Flow-table links
                    ' are appended below, and a count above 1 marks a split used by the pass
                    ' checks.
                    If bNextDownSet Then pMFtr.NextDownIDs.Add(iNextDownID)
                    pMFtr.IsDone = False

                    ' Selects tracing features that drain into this one; with the default field
                    ' and HYDROID 42 the clause is NextDownID=42.
                    pQfil.WhereClause = NextDownFld & "=" & iHYDROIDTracing
                    ' A feature that no tracing feature points to through the next-down field, or
                    ' that has OmitUp = 1, is a headwater candidate.
                    If pFCTracing.FeatureCount(pQfil) = 0 Or iOmitup = 1 Then
                        bProcessFeature = False
                        ' With a flow table, a feature that some row drains into waits in NotDone
                        ' even if no tracing feature points to it; OmitUp = 1 skips this test, so
                        ' such a feature always starts as a headwater with its own polygon only.
                        If bFSTableOK AndAlso iOmitup = 0 Then
                            sCurrentIDValue = CStr(pDicTbl.GetValueString(CStr(pMFtr.TRACEHYDROID), ""))
                            If sCurrentIDValue <> "" Then
                                pTracingFID2MFTr_List_NotDone.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                                bProcessFeature = False
                            Else
                                bProcessFeature = True
                            End If
                        Else
                            bProcessFeature = True
                        End If
                        If bProcessFeature Then
                            ' With bMergeShape False no target row is written for a headwater, but
                            ' it is still marked done with order 1 so downstream merges can use
                            ' it.
                            If bMergeShape Then
                                pFtrTgt = pFCTarget.CreateFeature()
                                pFtrTgt.Value(iTgtFIDIndex) = pMFtr.HYDROID
                                If iTgtGridIDIndex > -1 Then
                                    pFtrTgt.Value(iTgtGridIDIndex) = pMFtr.GRIDID
                                End If
                                pFtrTgt.Shape = pMFtr.Polygon
                                pFtrTgt.Store()
                            End If
                            pMFtr.IsDone = True
                            pMFtr.Order = iOrder
                            pTracingFID2MFTr_List_Done.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                            iCountDone += 1
                            ' A progress message is posted after every 50 headwaters.
                            If iCountDone Mod 50 = 0 Then
                                msg = "Pass " & iPass & " Processing " & iCountDone & " of " & iFeatureCount & "."
                                ApConfig.ShowMsgGP(messages, msg, False, False, Nothing, ApConfig.AppDebugLevel)
                            End If
                        End If
                    Else
                        ' Upstream HYDROIDs come from the query result; a query failure is
                        ' reported and the record still joins NotDone with whatever IDs were read.
                        Try
                            ipFromFeatCursor = pFCTracing.Search(pQfil, False)
                            ipFromFeat = ipFromFeatCursor.NextFeature()
                            While ipFromFeat IsNot Nothing
                                iHYDROIDTracing = CInt(ipFromFeat.Value(iHYDROIDIndexTracing))
                                pMFtr.UpStreamIDs.Add(iHYDROIDTracing)
                                ipFromFeat = ipFromFeatCursor.NextFeature()
                            End While
                        Catch ex As Exception
                            If messages IsNot Nothing Then messages.AddMessage("Error1 " & ex.ToString())
                        Finally
                            If ipFromFeatCursor IsNot Nothing Then
                                Marshal.ReleaseComObject(ipFromFeatCursor)
                                ipFromFeatCursor = Nothing
                            End If
                        End Try
                        pTracingFID2MFTr_List_NotDone.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                    End If

                    ' Flow-table links are added on top of the tracing links, so a later merge
                    ' waits for both sets of upstream features, and table next-down IDs can raise
                    ' the NextDownIDs count above 1.
                    If bFSTableOK Then
                        Dim sUpIDs As String = CStr(pUpstreamsDic.GetValueString(CStr(pMFtr.TRACEHYDROID), ""))
                        If sUpIDs <> "" Then
                            For Each sUpID As String In sUpIDs.Split(","c)
                                pMFtr.UpStreamIDs.Add(CInt(sUpID))
                            Next
                        End If
                        Dim sDownIDs As String = CStr(pNextDownDic.GetValueString(CStr(pMFtr.TRACEHYDROID), ""))
                        If sDownIDs <> "" Then
                            For Each sDownID As String In sDownIDs.Split(","c)
                                pMFtr.NextDownIDs.Add(CInt(sDownID))
                            Next
                        End If
                    End If

                    pFTr = pFTrCursor.NextFeature()
                    ' DoEvents keeps the host UI responsive during the long scan.
                    System.Windows.Forms.Application.DoEvents()
                End While
                ok = True
            Catch ex As Exception
                ' Scan errors are reported, logged and rethrown to the outer handler after the
                ' Finally below closes the session and reports the pass.
                If messages IsNot Nothing Then messages.AddMessage("Error " & ex.ToString())
                ok = False
                ApConfigBasic.write2Log("MergeShapeWK_ND,-568 " & ex.ToString(), False)
                Throw
            Finally
                If pFTrCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pFTrCursor)
                    pFTrCursor = Nothing
                End If
                If pQfil IsNot Nothing Then
                    Marshal.ReleaseComObject(pQfil)
                    pQfil = Nothing
                End If
                If pFTr IsNot Nothing Then
                    Marshal.ReleaseComObject(pFTr)
                    pFTr = Nothing
                End If
                If ipFromFeat IsNot Nothing Then
                    Marshal.ReleaseComObject(ipFromFeat)
                    ipFromFeat = Nothing
                End If
                If pFtrTgt IsNot Nothing Then
                    Marshal.ReleaseComObject(pFtrTgt)
                    pFtrTgt = Nothing
                End If
                ' Closes the scan's edit session before the merge passes open a new one.
                pGPUtils.CleanupEditSession(Not ok)
                sTotalDT = ApConfigBasic.GetDSMsg(tBeginMS, -1L, 10000000L, "0.0", "s")
                sPassDT = ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.0", "s")
                ' The pass summary goes to the GP messages when given, otherwise to the progress
                ' manager, and is logged either way.
                msg = "Pass " & iPass & " Done:NotDone=" & pTracingFID2MFTr_List_Done.Count & ":" & pTracingFID2MFTr_List_NotDone.Count & ". dt=" & sPassDT & " dtTotal=" & sTotalDT
                If messages IsNot Nothing Then
                    messages.AddMessage("Pass " & iPass & ": " & pTracingFID2MFTr_List_Done.Count & " features processed, " & pTracingFID2MFTr_List_NotDone.Count & " remaining. dt=" & sPassDT & " dtTotal=" & sTotalDT)
                Else
                    pApProgMgr.SetMsg(msg)
                End If
                ApConfigBasic.write2Log(msg, False)
            End Try

            If pStepProg IsNot Nothing Then
                pStepProg.Message = ""
                pStepProg.Hide()
            End If
            If bCancelled Then Exit Try

            pGPUtils.SetupEditSession(pFCTarget)
            bNoMoreMerge = False
            S0 = ApConfigBasic.GetDSMsg(tBeginMS, -1L, 10000000L, "0.0", "s")
            iDoneCount = pTracingFID2MFTr_List_Done.Count
            iPrevDoneCount = iDoneCount
            nNoFeatureProcessed = 0
            ' Each pass visits every NotDone record and merges those whose upstream features are
            ' all in Done. Results are added to Done at once, so a chain can advance several steps
            ' in one pass when a downstream record is visited after its upstream one.
            While Not bNoMoreMerge
                tBeginLS = DateTime.Now.Ticks
                iPass += 1
                ' pFTrsProc gathers records finished in this pass; they leave NotDone only after
                ' the For Each, because that collection is being enumerated.
                pFTrsProc = New dCollection
                For Each pMFtr In pTracingFID2MFTr_List_NotDone
                    System.Windows.Forms.Application.DoEvents()
                    If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue() Then
                        bCancelled = True
                        ' Cancel leaves both the For Each and the pass loop in one step.
                        Exit While
                    End If
                    iHydroID = pMFtr.HYDROID
                    iHYDROIDTracing = pMFtr.TRACEHYDROID
                    pMFTrDone = CType(pTracingFID2MFTr_List_Done.GetValue(CStr(iHYDROIDTracing)), MFeature)
                    ' Records already in Done or flagged IsDone are skipped.
                    If pMFTrDone Is Nothing AndAlso Not pMFtr.IsDone Then
                        pFtrsToMerge = New dCollection
                        Try
                            FromIDs = New List(Of String)
                            ' Every upstream ID must be in Done: the first missing one clears
                            ' bFlag and ends the check, leaving this record for a later pass. With
                            ' no upstream IDs pFtrsToMerge stays empty and nothing is merged.
                            If pMFtr.UpStreamIDs.Count > 0 Then
                                bFlag = True
                                bPass = True
                                Dim bFirstCheck As Boolean = True
                                For Each iUpStreamID In pMFtr.UpStreamIDs
                                    pMFtrUp = CType(pTracingFID2MFTr_List_Done.GetValue(CStr(iUpStreamID)), MFeature)
                                    If pMFtrUp Is Nothing Then
                                        bFlag = False
                                        Exit For
                                    End If
                                    pFtrsToMerge.Add(pMFtrUp, CStr(pMFtrUp.TRACEHYDROID))
                                    FromIDs.Add(CStr(pMFtrUp.TRACEHYDROID))
                                    ' Split check: only the first upstream record with more than
                                    ' one next-down ID is tested, and bPass goes False if any of
                                    ' its other downstream targets is not yet in Done.
                                    If pMFtrUp.NextDownIDs.Count > 1 Then
                                        If bFirstCheck Then
                                            bFirstCheck = False
                                            For Each iDownID As Integer In pMFtrUp.NextDownIDs
                                                If iDownID <> pMFtr.TRACEHYDROID AndAlso CType(pTracingFID2MFTr_List_Done.GetValue(CStr(iDownID)), MFeature) Is Nothing Then
                                                    bPass = False
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                                ' Emptying FromIDs keeps the upstream polygons in memory after the
                                ' merge instead of releasing them, so a split upstream keeps its
                                ' polygon for its other branch.
                                If Not bFlag OrElse Not bPass Then
                                    FromIDs.Clear()
                                End If
                            End If
                        Catch ex As Exception
                            If messages IsNot Nothing Then messages.AddMessage("Error2 " & ex.ToString())
                            ApConfigBasic.write2Log("MergeShapeWK,-647: " & ex.ToString(), False)
                        Finally
                            ' The cursor is normally already released by the scan, so this block
                            ' only acts if one is still held.
                            If ipFromFeatCursor IsNot Nothing Then
                                Marshal.FinalReleaseComObject(ipFromFeatCursor)
                                ipFromFeatCursor = Nothing
                                pGeomColl = Nothing
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End If
                        End Try

                        ' With bMergeShape the record adds itself, so its own polygon joins the
                        ' union; otherwise only upstream polygons are unioned here and its own
                        ' polygon is added afterwards.
                        If bFlag And pFtrsToMerge.Count > 0 Then
                            If bMergeShape Then
                                pFtrsToMerge.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                            End If
                            pMFtr.IsDone = True
                            ' In the same-class case the spatial reference comes from the record's
                            ' own polygon; otherwise the one kept from the scan is reused.
                            If Not bSourceTracingIndependentOF Then
                                pSpatRef = pMFtr.Polygon.SpatialReference
                            End If
                            pGeomBag = New GeometryBag
                            pGeomBag.SpatialReference = pSpatRef
                            pGeomColl = CType(pGeomBag, IGeometryCollection)
                            ' River order is the highest Order in the merge set plus one. Example:
                            ' upstream orders 1 and 2 give 3; two order-1 upstreams give 2.
                            iOrder = -1
                            For Each pMFtrUp In pFtrsToMerge
                                ' Polygons are collected only when this record's OmitUp is 0, but
                                ' every record in the set is marked done either way.
                                If pMFtr.OmitUp = 0 AndAlso pMFtrUp.Polygon IsNot Nothing Then
                                    pGeomColl.AddGeometry(pMFtrUp.Polygon)
                                End If
                                If iOrder < pMFtrUp.Order Then
                                    iOrder = pMFtrUp.Order
                                End If
                                pMFtrUp.IsDone = True
                            Next
                            pMFtr.Order = iOrder + 1

                            ' The collected polygons are unioned into a new polygon. If
                            ' ConstructUnion throws, the HYDROIDs involved are logged and
                            ' Try2MergePolygons is tried on the same records instead.
                            If pGeomColl IsNot Nothing AndAlso pGeomColl.GeometryCount >= 1 Then
                                pEnumGeom = CType(pGeomBag, IEnumGeometry)
                                Try
                                    Dim pTopoOp2 As ITopologicalOperator2 = New Polygon
                                    pTopoOp2.ConstructUnion(pEnumGeom)
                                    pMergedGeom = CType(pTopoOp2, IGeometry)
                                Catch ex As Exception
                                    If messages IsNot Nothing Then messages.AddMessage("Error3 " & ex.ToString())
                                    Try
                                        sHydroIDs = ""
                                        For Each pMFtrUp In pFtrsToMerge
                                            If sHydroIDs = "" Then
                                                sHydroIDs = CStr(pMFtrUp.HYDROID)
                                            Else
                                                sHydroIDs = sHydroIDs & ", " & pMFtrUp.HYDROID
                                            End If
                                        Next
                                        ApConfigBasic.write2Log("Err:- HID=" & iHYDROIDTracing & " HIDs=" & sHydroIDs, False)
                                        pMergedGeom = Try2MergePolygons(pFtrsToMerge)
                                    Catch ex2 As Exception
                                        ApConfig.Write2Log("MergeShape: -5062" & ex2.ToString(), False, -1L, True, "", Nothing)
                                    End Try
                                End Try
                            End If

                            ' A target row gets river order, FEATUREID from HYDROID, GRIDID when
                            ' that field exists, and the merged shape, whether or not bMergeShape
                            ' is set.
                            pFtrTgt = pFCTarget.CreateFeature()
                            pApProgMgr.pUtils.SetValue(pFtrTgt, FN_RIVERORDER, pMFtr.Order)
                            pFtrTgt.Value(iTgtFIDIndex) = pMFtr.HYDROID
                            If iTgtGridIDIndex > -1 Then
                                pFtrTgt.Value(iTgtGridIDIndex) = pMFtr.GRIDID
                            End If
                            pFtrTgt.Shape = pMergedGeom
                            pFtrTgt.Store()
                            ' The record keeps an accumulated polygon for merges further
                            ' downstream: the union itself when merging shapes, otherwise the
                            ' upstream union combined with its own polygon.
                            If bMergeShape Then
                                pMFtr.Polygon = CType(pMergedGeom, IPolygon)
                            Else
                                pPolyTmp1 = pMFtr.Polygon
                                pPolyTmp1 = Try2MergePolygons(New List(Of IPolygon) From {CType(pMergedGeom, IPolygon), pPolyTmp1})
                                pMFtr.Polygon = pPolyTmp1
                            End If
                            pFTrsProc.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                            ' Adding to Done right away lets downstream records visited later in
                            ' this pass merge with it.
                            pTracingFID2MFTr_List_Done.Add(pMFtr, CStr(pMFtr.TRACEHYDROID))
                            pFtrsToMerge = Nothing
                            ' Upstream polygons absorbed into this result are dropped to free
                            ' memory; only IDs that passed the split check are in FromIDs.
                            For Each sID In FromIDs
                                pMFtrUp = CType(pTracingFID2MFTr_List_Done.GetValue(sID), MFeature)
                                pMFtrUp.Polygon = Nothing
                            Next
                            pMergedGeom = Nothing
                            pEnumGeom = Nothing
                            pGeomBag = Nothing
                        End If
                    End If
                Next

                For Each pMFtrUp In pFTrsProc
                    pTracingFID2MFTr_List_NotDone.RemoveByKey(CStr(pMFtrUp.TRACEHYDROID))
                Next

                ' A pass that adds nothing to Done raises nNoFeatureProcessed; any progress resets
                ' it to 0.
                iDoneCount = pTracingFID2MFTr_List_Done.Count
                If iDoneCount <> iPrevDoneCount Then
                    iPrevDoneCount = iDoneCount
                    nNoFeatureProcessed = 0
                Else
                    nNoFeatureProcessed += 1
                    If messages IsNot Nothing Then messages.AddMessage("Zero feature is processed on this loop: nNoFeatureProcessed=" & nNoFeatureProcessed)
                End If

                ' Passes stop when iPass exceeds iMaxLoops (default 500: the last pass is iPass
                ' 501, i.e. 500 merge passes after the scan), when NotDone is empty, or after six
                ' passes in a row without progress.
                If iPass > iMaxLoops Or pTracingFID2MFTr_List_NotDone.Count = 0 OrElse nNoFeatureProcessed > 5 Then
                    bNoMoreMerge = True
                End If
                msg = ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.0", "s")
                S0 = ApConfigBasic.GetDSMsg(tBeginMS, -1L, 10000000L, "0.0", "s")
                If messages IsNot Nothing Then
                    messages.AddMessage("Pass " & iPass & ": " & pTracingFID2MFTr_List_Done.Count & " features processed, " & pTracingFID2MFTr_List_NotDone.Count & " remaining. dt=" & msg & " dtTotal=" & S0)
                End If
            End While
            ' Cancellation skips the summary and the river-order write-back.
            If bCancelled Then Exit Try

            ' Closes the merge session as successful before the summary is built.
            pGPUtils.CleanupEditSession(False)
            sMsg = "Accumulate shapes completed successfully." & vbCrLf & "Start: " & tBegin.ToString() & " End: " & DateTime.Now & vbCrLf
            sMsg = sMsg & vbCrLf & "Number of features processed: " & iFeatureCount
            sMsg = sMsg & vbCrLf & "Number of loops: " & iPass
            sMsg = sMsg & vbCrLf & "Traced Layer: " & pFCTracing.AliasName & vbCrLf & "Source Layer:" & pFCSource.AliasName & vbCrLf & "Target Layer:" & pFCTarget.AliasName
            sMsg = sMsg & vbCrLf & "Number of source features not aggregated: " & pTracingFID2MFTr_List_NotDone.Count
            ' Total time is shown in seconds and in hours, the seconds divided by 3600; 5400 s
            ' gives 1.500 hrs.
            sMsg = sMsg & vbCrLf & "Total merge processing Time: " & ApConfigBasic.GetDSMsg(tBeginMS, -1L, 10000000L, "0.0", "s") & " " & Format(ApConfigBasic.GetDS(tBeginMS, -1L, 10000000L) / 3600, "0.000") & " hrs."
            If messages IsNot Nothing Then
                messages.AddMessage(sMsg)
            End If

            ' Records left in NotDone were never merged, for example when an upstream feature
            ' never finished or links form a loop; each is listed with source HYDROID, OID and
            ' tracing HYDROID.
            If pTracingFID2MFTr_List_NotDone.Count > 0 Then
                msg = "Inspect the following features PolygonLayer=" & pFCSource.AliasName & ".HYDROID," & pFCSource.AliasName & ".OID, " & pFCTracing.AliasName & ".HydroID (as TracingLayerHydroID)"
                For Each pMFTrDone In pTracingFID2MFTr_List_NotDone
                    msg = msg & vbCrLf & pMFTrDone.HYDROID & "," & pMFTrDone.OID & "," & pMFTrDone.TRACEHYDROID
                Next
                If messages IsNot Nothing Then
                    messages.AddMessage(msg)
                End If
            End If

            ' Each Done record's Order is written to the source feature whose OID the record holds
            ' (the source OID when the classes differ, the tracing OID otherwise), in a separate
            ' edit session, and only if the source has a river-order field.
            If bSaveRiverOrder Then
                pGPUtils.SetupEditSession(pFCSource)
                Dim iRiverOrderIndex As Integer = pFCSource.Fields.FindField(FN_RIVERORDER)
                If iRiverOrderIndex >= 0 Then
                    If messages IsNot Nothing Then
                        messages.AddMessage("Populating RiverOrder field...")
                    End If
                    tBeginLS = DateTime.Now.Ticks
                    ' Only records in Done are written; failures on a single row are reported and
                    ' the loop goes on.
                    For Each pMFtr In pTracingFID2MFTr_List_Done
                        If trackCancel IsNot Nothing AndAlso Not trackCancel.Continue() Then
                            bCancelled = True
                            Exit For
                        End If
                        Try
                            pRowAtt = pFCSource.GetFeature(pMFtr.OID)
                            pRowAtt.Value(iRiverOrderIndex) = pMFtr.Order
                            pRowAtt.Store()
                        Catch ex As Exception
                            If messages IsNot Nothing Then messages.AddMessage("Error6 " & ex.ToString())
                        End Try
                    Next
                    ' This time goes into the summary text; the log receives it with the full
                    ' summary below.
                    sMsg = sMsg & vbCrLf & "Update river order time: " & ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.0", "s")
                    If messages IsNot Nothing Then
                        messages.AddMessage("Update river order completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(tBeginLS, -1L, 10000000L, "0.0", "s") & ")")
                    End If
                End If
            End If

            sMsg = sMsg & vbCrLf & "Total Processing time: " & ApConfigBasic.GetDSMsg(tBeginMS, -1L, 10000000L, "0.0", "s") & " " & Format(ApConfigBasic.GetDS(tBeginMS, -1L, 10000000L) / 3600, "0.000") & " hrs."
            ApConfig.Write2Log(sMsg, False, -1L, True, "", Nothing)
            If messages IsNot Nothing AndAlso ApConfigBasic.LogFileOpened Then
                messages.AddMessage("See log file at: " & ApConfigBasic.LogFileName)
            End If
            ' Setting ok lets the Finally close the open edit session as successful.
            ok = True
        Catch ex As Exception
            If messages IsNot Nothing Then messages.AddWarning("Error4 " & ex.ToString())
            ApConfigBasic.write2Log("MergeShape,-5014" & ex.ToString(), False, tBeginMS)
            ok = False
            Throw
        Finally
            ' Runs after success, error or cancellation and is the only close for the river-order
            ' session; it passes Not ok like the other cleanups.
            pGPUtils.CleanupEditSession(Not ok)
            If pRowAtt IsNot Nothing Then
                Marshal.ReleaseComObject(pRowAtt)
                pRowAtt = Nothing
            End If
            ' Debug level bit 1 adds an elapsed-time entry to the log.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log("MergeShape", False, tBeginMS)
            ' A forced collection lets leftover COM wrappers from the many cursors and features be
            ' finalized before returning.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

        ' Returns the summary text built above; when the run was cancelled it is whatever sMsg
        ' last held.
        Return sMsg
    End Function

End Class
