' Merges small catchment polygons into neighbouring catchments along a river network, working
' upward by river order, and deletes river rows whose grid IDs belong to merged head catchments.
' MergePUPolygons first resets an ISHEAD integer field to 0 through CalculateFieldGP, then flags
' every order-1 catchment as a head. For each higher-order catchment it finds the catchments whose
' next-down value equals its HYDROID, unions some or all of them with MergePolygonsViaUnion, and
' deletes the absorbed features. ISHEAD values written at one order are read back when a later
' order queries those features, so the ascending order of the pass matters.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Returns True only when every river order has been processed. A missing ISHEAD or river-order
    ''' field returns False without throwing, and any other exception is reported as error -6560 and
    ''' also returns False. AreaMin is compared against IArea.Area, so it is in the catchment's area
    ''' units. sMsg receives the summary or the error text.
    ''' </summary>
    Public Shared Function MergePUPolygons(ByRef pApProgMgr As ApProgworkMgr, ByRef pFCCatchment As IFeatureClass, pFCRiver As IFeatureClass, AreaMin As Double, _
                                           Optional GridIDCatFld As String = "GridID", _
                                           Optional GridIDRivFld As String = "GridID", _
                                           Optional NextDownFld As String = "NextDownID", _
                                           Optional RiverOrderField As String = "RIVERORDER", _
                                           Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                           Optional ByRef messages As IGPMessages = Nothing, _
                                           Optional ByRef sMsg As String = "") As Boolean
        ' Merge polygons in polygon/lin feat class (pFCCatchment) and pFCRiver.
        '
        Dim pGPUtils As IGPUtilities2 'This class is crucial for editing the feature class and any other gp operations

        Dim pCursor As ICursor
        Dim pFeatCursor As IFeatureCursor
        Dim pFeatCursor2 As IFeatureCursor
        Dim pFeat As IFeature
        Dim pfeatUp As IFeature
        Dim pfeatUp2 As IFeature
        Dim RiverID As Integer
        Dim pQuerFilter As IQueryFilter
        Dim pQuerFilter2 As IQueryFilter

        Dim j As Integer
        Dim FeatureCount As Integer
        Dim max As Integer
        Dim min As Integer
        ' fldMax first holds the maximum river order from GetStats; inside the order loop it is
        ' reused for polygon areas.
        Dim fldMax As Double
        Dim fldMin As Double
        Dim nextDownID As Integer
        Dim HydroID As Integer
        Dim ddt As Long
        Dim dt As Long
        Dim nextDownIDIndex As Integer
        Dim HydroIDIndex As Integer
        Dim isHeadIndex As Integer
        Dim isHeadUpID As Integer
        Dim index2 As Integer
        ' Holds the index of the catchment grid-ID field, not a grid-ID value; it is passed to
        ' Value() to read each upstream feature's grid ID.
        Dim GridIDCat As Integer
        Dim GridIDRiv As Integer
        Dim FeatureCount2 As Integer

        Dim pgeomIn As IGeometry
        Dim pgeomOut As IGeometry
        Dim HUPossValues As List(Of Integer)
        Dim pField As ApField
        Dim PolHead As IPolygon
        Dim PolHeadUp1 As IPolygon
        Dim PolHeadUp2 As IPolygon
        Dim areaHead As Double
        Dim areaHD1 As Double
        Dim areaHD2 As Double
        Dim lQueryFilter As IQueryFilter
        Dim FDict As System.Collections.Generic.Dictionary(Of String, Integer)
        Dim sKey As String
        Dim MFeat As MFeature
        Dim MFeatHead As MFeature
        Dim MfeatUp1 As MFeature
        Dim MfeatUp2 As MFeature
        Dim HeadGridIDs As List(Of Integer)
        Dim HeadGridIDS2 As String
        Dim idxIsHead As Integer
        Dim iCnt As Integer

        Dim lstFeature As List(Of IFeature)
        Dim HUupFlag As Boolean
        Dim dtS As Long

        Dim bSuccess As Boolean

        '
        dtS = System.DateTime.Now.Ticks
        ' ddt keeps the start ticks for the total-time figure, while dt is restarted after each
        ' progress report.
        ddt = DateTime.Now.Ticks
        dt = DateTime.Now.Ticks
        Dim bWhereClauseEndPart As Boolean = False

        Try
            '
            pGPUtils = New GPUtilities

            '
            ' ISHEAD
            '
            pField = New ApField()
            pField.Name = FN_ISHEAD
            pField.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger

            ' FindField is checked afterwards, so the method continues whether the field was just
            ' added or already existed.
            AddFieldAO(pFCCatchment, pField, messages, "")
            idxIsHead = pFCCatchment.Fields.FindField(FN_ISHEAD)
            If (idxIsHead < 0) Then
                sMsg = "Field: ISHEAD does not exist in " & pFCCatchment.AliasName
                ' bSuccess has not been set yet, so this returns False.
                Return bSuccess
            End If

            ' Sets ISHEAD to 0 on every row so that only the flags set in this pass count. Under
            ' Option Strict Off, the integer 0 is converted to the expression string "0".
            CalculateFieldGP(pFCCatchment, FN_ISHEAD, 0)

            '
            ' index NextDownFld
            Dim sFN As String
            ' The attribute index speeds up the per-feature upstream query, which filters on this
            ' field once for each catchment of order 2 and above.
            If (pApProgMgr.pUtils.FieldIndexExists(pFCCatchment, NextDownFld & K_FN_INDEX) = False) Then
                dt = DateTime.Now.Ticks
                sFN = NextDownFld & K_FN_INDEX
                pApProgMgr.pUtils.AddFieldIndex(pFCCatchment, NextDownFld, sFN)
                If IsNothing(messages) = False AndAlso CBool(ApConfigBasic.ProgDebugLevel And 1) Then
                    sMsg = "Add index to " & pFCCatchment.AliasName & " on " & NextDownFld & " dt=" & ApConfigBasic.GetDSMsg(dt)
                    messages.addmessage(sMsg)
                    dt = DateTime.Now.Ticks
                End If
            End If
            '
            If NextDownFld = "" Then
                ' The empty-name fallback happens after the index step above, so that step uses
                ' the field name exactly as it was passed in.
                NextDownFld = FN_NEXTDOWNID
            End If
            '
            nextDownIDIndex = pFCCatchment.Fields.FindField(NextDownFld)
            ' The HYDROID field name is fixed. Upstream links are found by matching NextDownFld
            ' values against a feature's HYDROID.
            HydroIDIndex = pFCCatchment.Fields.FindField("HYDROID")
            GridIDCat = pFCCatchment.Fields.FindField(GridIDCatFld)

            '
            If pFCCatchment.Fields.FindField(RiverOrderField) < 0 Then
                If IsNothing(messages) = False Then
                    sMsg = "Field: " & RiverOrderField & " does not exist in " & pFCCatchment.AliasName
                    messages.addmessage(sMsg)
                End If
                Return bSuccess
            End If
            '
            ' find max and min river order
            '
            pGPUtils.SetupEditSession(pFCCatchment)
            ' The integer max sets the upper bound of the order loop. min is overwritten because
            ' it doubles as the loop counter.
            ApConfig.GetStats(pFCCatchment, RiverOrderField, min, max, fldMin, fldMax)

            FeatureCount = pFCCatchment.FeatureCount(Nothing)

            Dim step1 As Integer      ' used to show progress

            If fldMax > 0 AndAlso fldMin > 0 Then
                ' FeatureCount2 is used only in progress messages. For example, a maximum order of
                ' 6 and a minimum of 1 gives 6. When either statistic is 0 or less, the total
                ' feature count is used instead.
                FeatureCount2 = fldMax / fldMin
            Else
                FeatureCount2 = FeatureCount
            End If
            step1 = CInt(FeatureCount2 / 100)

            If IsNothing(messages) = False AndAlso CBool(ApConfigBasic.ProgDebugLevel And 1) Then
                sMsg = "Getting max river order. ddt=" & ApConfigBasic.GetDSMsg(dt)
                messages.addmessage(sMsg)
                dt = DateTime.Now.Ticks
            End If
            Dim count As Int64 = 0
            Dim lCnt1 As Integer

            pQuerFilter = New QueryFilter
            pQuerFilter2 = New QueryFilter

            lCnt1 = 0


            ' A feature's merged shape and ISHEAD value are stored before the loop moves to the
            ' next order, so a later order sees the updated values when it queries that feature as
            ' upstream.
            For min = 1 To max
                dt = DateTime.Now.Ticks

                ' The clause is built numerically; for example, order 3 gives RIVERORDER=3.
                pQuerFilter.WhereClause = RiverOrderField & "=" & min
                iCnt = 0

                If min = 1 Then

                    ' Order-1 catchments are only flagged as heads here and never merged. The
                    ' update cursor writes each flag through UpdateFeature.
                    pFeatCursor = pFCCatchment.Update(pQuerFilter, False)
                    pFeat = pFeatCursor.NextFeature

                    While (Not pFeat Is Nothing)
                        lCnt1 += 1
                        iCnt += 1
                        pFeat.Value(idxIsHead) = 1

                        pFeatCursor.UpdateFeature(pFeat)
                        pFeat = pFeatCursor.NextFeature
                    End While
                Else
                    ' Edits at higher orders go through Store and Delete on the feature objects,
                    ' not through this cursor. The non-recycling cursor gives each row its own
                    ' object.
                    pFeatCursor = pFCCatchment.Search(pQuerFilter, False)
                    pFeat = pFeatCursor.NextFeature

                    While (Not pFeat Is Nothing)
                        lCnt1 += 1
                        iCnt += 1

                        PolHead = pFeat.Shape
                        fldMax = CType(PolHead, IArea).Area

                        RiverID = pFeat.Value(HydroIDIndex)
                        MFeat = New MFeature
                        MFeat.Polygon = PolHead
                        MFeat.HYDROID = RiverID
                        MFeat.Area = fldMax

                        Try

                            ' Find immediate upstream feature
                            ' (should return 2 if type 1)
                            pQuerFilter2.WhereClause = NextDownFld & "=" & RiverID
                            ' Non-recycling is needed because the upstream features are kept
                            ' together in lstFeature. A recycling cursor would reuse one object
                            ' for every row.
                            pFeatCursor2 = pFCCatchment.Search(pQuerFilter2, False)
                            lstFeature = New List(Of IFeature)

                            ' There should only be 2
                            pfeatUp = pFeatCursor2.NextFeature

                            While (Not pfeatUp Is Nothing)
                                lstFeature.Add(pfeatUp)
                                pfeatUp = pFeatCursor2.NextFeature
                            End While

                            ' Combine upstream polygons with each other or with the downstream polygon
                            Dim lPolygons As New List(Of IPolygon)
                            Dim lHeadGridIDs As New List(Of Integer)

                            ' Only exactly two upstream features go through the area tests. Any
                            ' other count, including 0, 1 or 3 or more, falls to the branch below
                            ' that merges everything.
                            If lstFeature.Count = 2 Then
                                pfeatUp = lstFeature(0)
                                PolHeadUp1 = pfeatUp.ShapeCopy

                                areaHD1 = CType(PolHeadUp1, IArea).Area
                                MfeatUp1 = New MFeature
                                MfeatUp1.Polygon = PolHeadUp1
                                MfeatUp1.Area = areaHD1
                                MfeatUp1.IsHead = pfeatUp.Value(idxIsHead)
                                MfeatUp1.HYDROID = pfeatUp.Value(HydroIDIndex)
                                MfeatUp1.GRIDID = pfeatUp.Value(GridIDCat)

                                ' 2nd feature
                                pfeatUp2 = lstFeature(1)
                                PolHeadUp2 = pfeatUp2.ShapeCopy
                                areaHD2 = CType(PolHeadUp2, IArea).Area
                                MfeatUp2 = New MFeature
                                MfeatUp2.Polygon = PolHeadUp2
                                MfeatUp2.Area = areaHD2
                                MfeatUp2.IsHead = pfeatUp2.Value(idxIsHead)
                                MfeatUp2.HYDROID = pfeatUp2.Value(HydroIDIndex)
                                MfeatUp2.GRIDID = pfeatUp2.Value(GridIDCat)

                                ' Special Case
                                ' all three polygons together are smaller than the minimum area

                                fldMax = MFeat.Area + MfeatUp1.Area + MfeatUp2.Area

                                ' Example with AreaMin 100: downstream 30, Up1 40 and Up2 20 sum
                                ' to 90, so all three are unioned into the downstream feature and
                                ' both upstream features are deleted.
                                If (fldMax < AreaMin) Then
                                    lPolygons.Add(MFeat.Polygon)
                                    lPolygons.Add(MfeatUp1.Polygon)
                                    lPolygons.Add(MfeatUp2.Polygon)

                                    pgeomOut = MergePolygonsViaUnion(lPolygons)
                                    pFeat.Shape = pgeomOut   'save downstream feature

                                    ' The downstream feature stays a head only when both absorbed
                                    ' upstream features were heads. Every absorbed head's grid ID
                                    ' is queued for river-row deletion.
                                    If MfeatUp1.IsHead = 1 AndAlso MfeatUp2.IsHead = 1 Then
                                        lHeadGridIDs.Add(MfeatUp1.GRIDID)
                                        lHeadGridIDs.Add(MfeatUp2.GRIDID)
                                        pFeat.Value(idxIsHead) = 1
                                    Else
                                        pFeat.Value(idxIsHead) = 0
                                        If MfeatUp1.IsHead = 1 Then
                                            lHeadGridIDs.Add(MfeatUp1.GRIDID)
                                        End If
                                        If MfeatUp2.IsHead = 1 Then
                                            lHeadGridIDs.Add(MfeatUp2.GRIDID)
                                        End If
                                    End If

                                    pfeatUp.Delete()
                                    pfeatUp2.Delete()
                                    pFeat.Store()

                                Else

                                    ' Example with AreaMin 100: downstream 70, Up1 60 and Up2 20
                                    ' sum to 150, which is not small enough. The upstream pair
                                    ' sums to 80, so the two upstream polygons are unioned without
                                    ' the downstream one.
                                    If MfeatUp1.Area + MfeatUp2.Area < AreaMin Then
                                        lPolygons.Add(MfeatUp1.Polygon)
                                        lPolygons.Add(MfeatUp2.Polygon)

                                        pgeomOut = MergePolygonsViaUnion(lPolygons)
                                        ' The larger upstream feature keeps the union and the
                                        ' smaller one is deleted. On equal areas, Up2 is kept. The
                                        ' deleted feature's grid ID is queued if it was a head;
                                        ' otherwise the kept feature's grid ID is queued if it was
                                        ' a head. The kept feature's ISHEAD value is not changed.
                                        If MfeatUp1.Area > MfeatUp2.Area Then
                                            pfeatUp2.Delete()
                                            pfeatUp.Shape = pgeomOut
                                            If MfeatUp2.IsHead = 1 Then
                                                lHeadGridIDs.Add(MfeatUp2.GRIDID)
                                            Else
                                                If (MfeatUp1.IsHead = 1) Then
                                                    lHeadGridIDs.Add(MfeatUp1.GRIDID)
                                                End If
                                            End If
                                            pfeatUp.Store()
                                        Else
                                            pfeatUp.Delete()
                                            pfeatUp2.Shape = pgeomOut
                                            If MfeatUp1.IsHead = 1 Then
                                                lHeadGridIDs.Add(MfeatUp1.GRIDID)
                                            Else
                                                If (MfeatUp2.IsHead = 1) Then
                                                    lHeadGridIDs.Add(MfeatUp2.GRIDID)
                                                End If
                                            End If
                                            pfeatUp2.Store()
                                        End If
                                    Else

                                        ' check if Feature < AreaMin
                                        If MfeatUp1.Area < MfeatUp2.Area Then
                                            ' Only the smaller upstream feature is tried, and ties
                                            ' go to Up2. Example with AreaMin 100: downstream 30,
                                            ' Up1 60 and Up2 50. The total is 140 and the pair is
                                            ' 110, so Up2 plus downstream (80) is merged. If this
                                            ' test fails, nothing is changed.
                                            If (MfeatUp1.Area + MFeat.Area < AreaMin) Then
                                                ' merge MFeat and pFeatUp1
                                                lPolygons.Add(MfeatUp1.Polygon)
                                                lPolygons.Add(MFeat.Polygon)

                                                pgeomOut = MergePolygonsViaUnion(lPolygons)

                                                pFeat.Shape = pgeomOut
                                                ' The enlarged downstream feature is no longer
                                                ' treated as a head, whatever it was before.
                                                pFeat.Value(idxIsHead) = 0
                                                pFeat.Store()

                                                pfeatUp.Delete()
                                                If MfeatUp1.IsHead = 1 Then
                                                    lHeadGridIDs.Add(MfeatUp1.GRIDID)
                                                End If

                                            End If
                                        Else
                                            If (MfeatUp2.Area + MFeat.Area < AreaMin) Then
                                                ' merge MFeat and pFeatUp2
                                                lPolygons.Add(MfeatUp2.Polygon)
                                                lPolygons.Add(MFeat.Polygon)

                                                pgeomOut = MergePolygonsViaUnion(lPolygons)
                                                pFeat.Shape = pgeomOut
                                                pFeat.Value(idxIsHead) = 0
                                                pFeat.Store()

                                                pfeatUp2.Delete()
                                                If MfeatUp2.IsHead = 1 Then
                                                    lHeadGridIDs.Add(MfeatUp2.GRIDID)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            Else
                                ' only if they are a head
                                Dim bMergeHeads As Boolean = True
                                ' No area test applies here; every upstream feature is absorbed.
                                ' With zero upstream features, bMergeHeads stays True, so the
                                ' downstream feature becomes a head and keeps its own shape.
                                For Each pfeatUp In lstFeature
                                    ' In this branch nextDownID holds the upstream feature's
                                    ' HYDROID and isHeadUpID holds its grid ID.
                                    nextDownID = pfeatUp.Value(HydroIDIndex)
                                    isHeadUpID = pfeatUp.Value(GridIDCat)
                                    lPolygons.Add(pfeatUp.ShapeCopy)

                                    ' This tests the ISHEAD value of the upstream feature being
                                    ' merged.
                                    HUupFlag = CBool(pfeatUp.Value(idxIsHead) = 1)
                                    If (HUupFlag = True) Then
                                        lHeadGridIDs.Add(isHeadUpID)
                                    Else
                                        bMergeHeads = False
                                    End If
                                    ' Each feature is deleted right after its ShapeCopy is taken,
                                    ' so the union works on copies.
                                    pfeatUp.Delete()

                                Next
                                ' merge all the polygons
                                lPolygons.Add(pFeat.ShapeCopy)
                                pgeomOut = MergePolygonsViaUnion(lPolygons)
                                pFeat.Shape = pgeomOut
                                ' The result is a head only if every absorbed upstream feature was
                                ' a head.
                                pFeat.Value(idxIsHead) = IIf(bMergeHeads, 1, 0)
                                pFeat.Store()
                                ' Clearing the loop variable means the Finally block does not
                                ' release the last feature from this loop.
                                pfeatUp = Nothing

                                ' Write Message
                                If IsNothing(messages) = False AndAlso CBool(ApConfigBasic.ProgDebugLevel And 1) Then
                                    sMsg = lstFeature.Count & " upstream polys. DownStreamHID=" & pFeat.Value(HydroIDIndex) & ". ddt=" & ApConfigBasic.GetDSMsg(dt)
                                    messages.addmessage(sMsg)
                                    dt = DateTime.Now.Ticks
                                End If

                            End If

                            ' Create SQL Statement to delete records in pFCRiver
                            If lHeadGridIDs.Count > 0 Then
                                ' Builds a comma list; for example, grid IDs 12 and 15 give
                                ' "GridID in (12,15)".
                                HeadGridIDS2 = ""
                                For Each i In lHeadGridIDs
                                    If HeadGridIDS2 = "" Then
                                        HeadGridIDS2 = i
                                    Else
                                        HeadGridIDS2 += "," & i
                                    End If
                                Next
                                If HeadGridIDS2 <> "" Then
                                    pQuerFilter2.WhereClause = GridIDRivFld & " in (" & HeadGridIDS2 & ")"
                                    ' Deletes every river row whose grid ID matches, in one call.
                                    CType(pFCRiver, ITable).DeleteSearchedRows(pQuerFilter2)
                                End If
                            End If

                        Catch ex As Exception
                            If IsNothing(messages) = False AndAlso CBool(ApConfigBasic.ProgDebugLevel And 1) Then
                                sMsg = "MergePUPolygons,-2651 " & ex.Message
                                messages.AddError(-2651, sMsg)
                                dt = DateTime.Now.Ticks
                            End If
                            ' Rethrowing stops the whole pass; the outer handler then reports
                            ' error -6560 and returns False. The -2651 message is written only
                            ' when debug bit 1 is set.
                            Throw
                        Finally
                            '
                            If pfeatUp Is Nothing = False Then
                                ' Releases the COM references after every catchment, whether or
                                ' not it succeeded, so rows and cursors are not held across
                                ' iterations.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatUp)
                                pfeatUp = Nothing
                            End If
                            If pfeatUp2 Is Nothing = False Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfeatUp2)
                                pfeatUp2 = Nothing
                            End If
                            '
                            If (pFeatCursor2 Is Nothing = False) Then
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pFeatCursor2)
                                pFeatCursor2 = Nothing
                            End If
                        End Try

                        pFeat = pFeatCursor.NextFeature
                    End While
                End If ' end if min = 1 then
                If (pFeatCursor Is Nothing = False) Then
                    ' The cursor for each order is fully released before the next order's query
                    ' opens a new one.
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If

                ' When no message object is supplied, progress goes to the progress manager
                ' instead. DoEvents lets the window process its message queue during the long
                ' loop.
                If CBool(ApConfigBasic.ProgDebugLevel And 1) Then
                    sMsg = iCnt & " polygons on order " & min & " of " & max & " river orders. " _
                           & lCnt1 & " of " & FeatureCount2 & " features. ddt=" & ApConfigBasic.GetDSMsg(dt) & " dt=" & ApConfigBasic.GetDSMsg(ddt)
                    If IsNothing(messages) = False Then
                        messages.AddMessage(sMsg)
                    Else
                        pApProgMgr.pUtils.SetMsg(sMsg)
                        Windows.Forms.Application.DoEvents()
                    End If
                    '
                    ApConfigBasic.write2Log(sMsg, False)

                    dt = DateTime.Now.Ticks
                End If
            Next       ' min

            If bWhereClauseEndPart Then Return bSuccess

            ' The count is taken again so that the summary reflects the features deleted by
            ' merging.
            FeatureCount = pFCCatchment.FeatureCount(Nothing)

            sMsg += vbNewLine & FeatureCount & " result polygons on " & pFCCatchment.AliasName & "."
            sMsg += vbNewLine & "Total Processing time: " & ApConfigBasic.GetDSMsg(ddt) & " " & Format(ApConfigBasic.GetDS(ddt) / 3600, "0.000") & " hrs."
            If IsNothing(messages) = False Then
                messages.addmessage(sMsg)

                dt = DateTime.Now.Ticks
            End If

            ' Success
            bSuccess = True
            Return bSuccess


        Catch ex As Exception
            ' The exception text is appended to whatever sMsg already held, so earlier progress
            ' text is kept.
            sMsg = sMsg & ex.ToString
            If IsNothing(messages) = False Then
                messages.AddError(-6560, sMsg)
                dt = DateTime.Now.Ticks
            End If
            Return False
        Finally
            If (pFeatCursor Is Nothing = False) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            ' The edit session is cleaned up on both the success and the failure paths.
            If IsNothing(pGPUtils) = False Then pGPUtils.CleanupEditSession(False)
            If IsNothing(pCursor) = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If (CBool(ApConfigBasic.ProgDebugLevel And 1)) Then
                ApConfigBasic.write2Log(sMsg, False, dtS)
            End If

        End Try

        '
    End Function

    ''' <summary>
    ''' Runs the CalculateField geoprocessing tool with a Python expression. Any exception is
    ''' swallowed and returns False, so callers see only the Boolean result. pTable is passed
    ''' straight to the tool as its input table.
    ''' </summary>
    Public Shared Function CalculateFieldGP(ByVal pTable As Object, FieldName As String, sExp As String, _
                     Optional ByVal pTrackCancel As ITrackCancel = Nothing) As Boolean
        ' wrapper for GP call
        Dim m_GP As IGeoProcessor
        Dim bGPOutputResults As Boolean
        Dim pInArray As IVariantArray

        Try

            m_GP = New GeoProcessor

            ' The geoprocessor's AddOutputsToMap setting is saved here and restored in Finally, so
            ' the call leaves that setting as it found it.
            bGPOutputResults = m_GP.AddOutputsToMap
            m_GP.AddOutputsToMap = False
            pInArray = New VarArrayClass
            pInArray.Add(pTable)
            pInArray.Add(FieldName)
            pInArray.Add(sExp)
            ' The items are added in the tool's parameter order: input table, field name,
            ' expression, expression type.
            pInArray.Add("PYTHON")

            ' Execute the base Geoprocessing tool
            m_GP.Execute("CalculateField_management", pInArray, pTrackCancel)

            Return True
        Catch ex As Exception
            Return False
        Finally
            If m_GP Is Nothing = False Then
                m_GP.AddOutputsToMap = bGPOutputResults
            End If
            m_GP = Nothing
            pInArray = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unions all polygons into one new polygon. The spatial reference is taken from the first
    ''' polygon. An empty list returns Nothing; a failed union throws.
    ''' </summary>
    Shared Function MergePolygonsViaUnion(lPolygons As List(Of IPolygon)) As IPolygon
        ' Merge polygons using construct union

        Dim pEnumGeo As IEnumGeometry
        Dim pGeoBag As IGeometryBag = Nothing
        Dim pGeoCol As IGeometryCollection = Nothing
        Dim pGeomOut As IGeometry
        Dim pSpatRef As ISpatialReference2 = Nothing

        Try
            ' The bag is created only when the first polygon arrives, so an empty list never
            ' allocates one.
            For Each p As IPolygon In lPolygons
                If IsNothing(pGeoBag) = True Then
                    pGeoBag = New GeometryBag
                    If pSpatRef Is Nothing Then
                        pSpatRef = p.SpatialReference
                        pGeoBag.SpatialReference = pSpatRef
                    End If
                    pGeoCol = pGeoBag
                End If
                '
                pGeoCol.AddGeometry(p)
            Next
            If (pGeoCol Is Nothing = False) AndAlso (pGeoCol.GeometryCount > 0) Then
                pEnumGeo = pGeoBag
                ' ConstructUnion fills the new empty polygon with the union of every geometry in
                ' the bag.
                Dim pTopOp2 As ITopologicalOperator2 = New Polygon
                pTopOp2.ConstructUnion(pEnumGeo)
                pGeomOut = pTopOp2
            End If
        Catch ex As Exception
            Throw
        End Try

        ' pGeomOut is assigned only when the bag holds geometries, so an empty list returns
        ' Nothing.
        Return pGeomOut

    End Function

End Class
