' Accumulates parameter values down a traced drainage network. Each feature of the trace layer, or
' of its selection, is paired with its source features and wrapped in an ApParamFeature; the
' pairing goes through a relationship class, or uses the trace feature itself when trace and
' source share an alias. Headwater links not fed by a flow split are computed at once into a
' completed dictionary. All other links are queued in a pending dictionary along with the
' ObjectIDs of their upstream neighbours, and split descriptors are attached when a flow split
' table exists beside the trace class. Repeated passes then let pending entries compute against
' completed ones until none remain, six passes in a row add nothing, or the pass limit is
' exceeded.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Math
Imports System.Reflection
Imports ZedGraph

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Accumulate HydroNet attributes
    ''' </summary>
    ''' <param name="pFLSource"></param>
    ''' <param name="pFLTarget"></param>
    ''' <param name="pFLTrace"></param>
    ''' <param name="pApParams"></param>
    ''' <param name="KeyFld"></param>
    ''' <param name="NextDownFld"></param>
    ''' <param name="iMaxLoops"></param>
    ''' <param name="FeatureIDFLD"></param>
    ''' <param name="trackCancel"></param>
    ''' <param name="messages"></param>
    ''' <param name="debugLevel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AccumulateAttributes(ByVal pFLSource As IFeatureLayer, ByVal pFLTarget As IFeatureLayer, ByVal pFLTrace As IFeatureLayer, ByVal pApParams As ApParamFeature.ApParams, Optional ByVal KeyFld As String = "HYDROID", Optional ByVal NextDownFld As String = "NextDownID", Optional ByRef iMaxLoops As Integer = 5000, Optional ByVal FeatureIDFLD As String = "FEATUREID", Optional ByRef trackCancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing, Optional ByVal debugLevel As Integer = 0) As IFeatureClass

        Dim pFCNew As IFeatureClass

        Dim pGPUtil As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim pVarArrayInput As IVariantArray
        Dim overwriteloboutput, OverwriteOutput As Boolean
        Dim addoutput As Boolean
        Dim snaprasterstr As String


        Dim pFCTrace As IFeatureClass

        Dim pFCSource As IFeatureClass
        Dim pFCTarget As IFeatureClass
        Dim idxK_Src As Integer
        Dim idx_GridID_Tar As Integer


        ' Tick timestamps for the elapsed-time texts: tStart1 times the current pass, tStart0
        ' times the whole run, and tStartAll goes into the summary. GetDSMsg is given 10,000,000,
        ' the number of ticks per second, so 25,000,000 elapsed ticks show as 2.50 s.
        Dim tStart1 As Long = DateTime.Now.Ticks
        Dim tStart0 As Long = DateTime.Now.Ticks
        Dim tStartAll As Long = DateTime.Now.Ticks
        Dim dT As Long = DateTime.Now.Ticks
        ' In the first pass this counts trace features read. In later passes it counts pending
        ' entries visited. It sets how often cancellation is checked.
        Dim nProcessedCounter As Integer = 0


        Dim pCursorSelect As IFeatureCursor

        Dim pFeatureTrace As IFeature
        Dim pFeatureSource As IFeature
        Dim pFeatureTarget As IFeature
        Dim pFeatureTarget00 As IFeature
        pFeatureSource = Nothing
        pFeatureTarget = Nothing
        Dim pQueryFilterWhere As IQueryFilter


        Dim bCancel As Boolean = False

        Dim pPrg As IStepProgressor

        Dim pRelClass As IRelationshipClass
        Dim bChkRelationChangeHappened As Boolean
        Dim bHasRelationShips As Boolean
        Dim bCleanedUpOK As Boolean

        Dim s As String
        Dim pSet As ISet
        Dim pSet2 As ISet
        Dim pFeatureSource2 As IFeature
        Dim oFeatureTarget00 As IFeature
        Dim pParamFeaTmp As ApParamFeature
        Dim pParamFea As ApParamFeature
        Dim stSplitP As ApParamFeature.SplitP
        Dim nNumFlowSplit As Integer
        Dim nUpStreamHydroID As Integer
        Dim n_TraceIDKey As Integer
        Dim n_SourceIDKey As Integer
        Dim pSelectionSet As ISelectionSet
        Dim iCount As Integer
        Dim iCountThisPass As Integer

        Dim strHydroIDLast As String

        Try
            pGPUtil = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            pVarArrayInput = New VarArrayClass

            ' The geoprocessor's overwrite, add-to-map and SnapRaster settings are saved here so
            ' the outer Finally can put them back however the method exits. The run itself
            ' overwrites outputs and keeps them off the map.
            OverwriteOutput = pGP.OverwriteOutput
            addoutput = pGP.AddOutputsToMap
            snaprasterstr = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            pVarArrayInput = New VarArrayClass

            '------------------------------------------
            '1. Open up 3 featureLayers and get their featureClass
            '------------------------------------------
            pFCSource = pFLSource.FeatureClass
            pFCTarget = pFLTarget.FeatureClass
            pFCTrace = pFLTrace.FeatureClass

            ' ApConfigWork.s is a shared scratch string. It is cleared so the field check can fill
            ' it, and its text is appended to the warning. Exit Try jumps straight to the outer
            ' Finally, so nothing is accumulated when no parameter field is present.
            ApConfigWork.s = ""
            If pApParams.NumberOfSourceFieldsFound(ApConfigWork.s) = 0 Then
                messages.AddWarning("None of parameters source fields were found..." & ApConfigWork.s)
                Exit Try
            End If

            ApConfigWork.s = ""
            If pApParams.NumberOfTargetFieldsFound(ApConfigWork.s) = 0 Then
                messages.AddWarning("None of parameters target fields were found..." & ApConfigWork.s)
                Exit Try
            End If

            '-------------------------------------------------
            '3. See whether relation is singleUpstream or multipleUpstream
            '--------------------------------------------------
            Dim bSingleRelationship As Boolean

            Dim pTnFS As ITable = Nothing
            Dim pApFlowSplitMgr As ApFlowSplitMgr
            Dim strBasePath As String
            Dim bControlFlowSplits As Boolean

            ' Differing aliases mean trace and source are separate classes joined by a
            ' relationship class. Equal aliases mean each trace feature serves as its own source,
            ' and its ObjectID is what gets looked up in the target.
            bSingleRelationship = pFCTrace.AliasName <> pFCSource.AliasName

            '-----------------------------
            '11. create an ApFlowSplitMgr object from trace layer FlowSplit table
            '-----------------------------


            ApConfig.GetFCFullPath(pFCTrace, strBasePath)
            pTnFS = ApConfig.TryToOpenTableFromString(strBasePath & pFCTrace.AliasName & LN_FS_SUFFIX, pGPUtil)
            If Not pTnFS Is Nothing Then
                pApFlowSplitMgr = New ApFlowSplitMgr(pTnFS)
                ' Split handling is switched on only when the table opens and holds at least one
                ' split. The flag then selects ComputeFeatureValueWithFlowSplits and the split
                ' assignment pass after the first loop.
                If pApFlowSplitMgr.FlowSplits.Count > 0 Then
                    bControlFlowSplits = True
                Else
                    bControlFlowSplits = False
                End If
            Else
                bControlFlowSplits = False
            End If

            '-----------------------------
            '12. Check field OMITUP presence in trace and find Features with duplicated upstream Ids
            '-----------------------------

            Dim idx_OmitUp_Trace As Integer
            ' FindField returns -1 when OMITUP is absent. That case is treated below as an OmitUp
            ' value of 0 for every trace feature.
            idx_OmitUp_Trace = pFCTrace.Fields.FindField(FN_OMITUP)

            Dim pDSTarget As IDataset = CType(pFCTarget, IDataset)


            ' Every trace feature issues a count query on NextDownFld, and some also issue a
            ' search on it, so an index on that field is added when missing. The time taken is
            ' recorded in ApConfigWork.s.
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(CType(pFCTrace, ITable), NextDownFld & K_FN_INDEX) Then
                tStart1 = DateTime.Now.Ticks
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(CType(pFCTrace, ITable), NextDownFld, NextDownFld & K_FN_INDEX)
                ApConfigWork.s = "Add index to " & pFCTrace.AliasName & " on " & NextDownFld & " dt=" & ApConfigBasic.GetDSMsg(tStart1, -1, 10000000, "0.00", "s")
            End If
            pGPUtil.SetupEditSession(pFCTarget)


            If bSingleRelationship Then
                Dim pEnumRel As IEnumRelationshipClass

                ' The trace class's relationship classes are scanned in either role. The first one
                ' whose origin or destination alias matches the source class is kept.
                pEnumRel = pFCTrace.RelationshipClasses(esriRelRole.esriRelRoleAny)
                pRelClass = pEnumRel.Next
                Do Until pRelClass Is Nothing OrElse (pRelClass.OriginClass.AliasName = pFCSource.AliasName OrElse pRelClass.DestinationClass.AliasName = pFCSource.AliasName)
                    pRelClass = pEnumRel.Next
                Loop

                ' Without that relationship, source features cannot be reached from trace
                ' features. Error -6418 goes to messages when they are supplied and to the log
                ' otherwise, and the method ends.
                If pRelClass Is Nothing Then
                    If Not messages Is Nothing Then
                        messages.AddError(-6418, "Relationship Class between tracing layer: " & pFLTrace.Name & " AND " & pFLSource.Name & " is not found.")
                    Else
                        ApConfig.Write2Log("AccumulateAttributes: -6418 Relationship Class between tracing layer: " & pFLTrace.Name & " AND " & pFLSource.Name & " is not found.")
                    End If
                    Exit Try
                End If
            End If


            pGPUtil.SetupEditSession(pFCTarget)
            '-----------------------------
            '15. GetHash and idxKey from Target
            '-----------------------------


            If KeyFld = "" Then
                KeyFld = "HYDROID"
            End If

            Dim idx_K_Trace As Integer
            Dim idxTFrom As Integer
            Dim idxFeatureID_Tar As Integer

            ' Both dictionaries are keyed by source ObjectID. aSourceRowIDObjDict holds entries
            ' already computed. aTargetRowIDObjDict holds entries still waiting on upstream
            ' results; later passes move entries from it to the first.
            Dim aSourceRowIDObjDict As Dictionary(Of Integer, ApParamFeature)
            Dim aTargetRowIDObjDict As Dictionary(Of Integer, ApParamFeature)


            idxK_Src = pFCSource.Fields.FindField(KeyFld)
            idx_K_Trace = pFCTrace.Fields.FindField(KeyFld)
            idxTFrom = pFCTrace.Fields.FindField(NextDownFld)

            aSourceRowIDObjDict = New Dictionary(Of Integer, ApParamFeature)
            aTargetRowIDObjDict = New Dictionary(Of Integer, ApParamFeature)


            idxFeatureID_Tar = pFCTarget.Fields.FindField(FeatureIDFLD)
            idx_GridID_Tar = pFCTarget.Fields.FindField(FN_GRIDID)
            pQueryFilterWhere = New QueryFilterClass
            Dim nLoopCounter As Integer
            iCountThisPass = 0

            Dim s00 As String
            s00 = ""

            Try

                tStart1 = DateTime.Now.Ticks

                bChkRelationChangeHappened = False
                Dim nPass As Integer
                nPass = 1
                '------------------------------------------
                '4. Get selectionset of trace feature layer if selected some
                '------------------------------------------
                If Not trackCancel Is Nothing Then
                    ' The cancel tracker doubles as the progress bar when it also implements
                    ' IStepProgressor. A failed cast is swallowed and leaves pPrg Nothing, which
                    ' skips the progress display and keeps NumCode at 1.
                    Try
                        pPrg = trackCancel
                    Catch
                    End Try
                End If
                Dim pFSTrace As IFeatureSelection = CType(pFLTrace, IFeatureSelection)


                '------------------------------------------
                '7. Get Total feature count of trace feature class
                '------------------------------------------
                pSelectionSet = pFSTrace.SelectionSet
                ' With a selection, only the selected trace features are walked. Their ObjectIDs
                ' are also gathered into a filter that restricts every upstream lookup below.
                iCount = pSelectionSet.Count
                If iCount > 0 Then
                    Dim idsEnum As IEnumIDs
                    idsEnum = pSelectionSet.IDs
                    Dim i0 As Integer = idsEnum.Next
                    ' IEnumIDs.Next returns -1 after the last ID. For example, selected IDs 4, 9
                    ' and 15 give "OBJECTID in (4,9,15)" when the OID field is OBJECTID. A link
                    ' whose only upstream neighbours lie outside the selection is therefore
                    ' treated as a headwater.
                    While i0 >= 0
                        If s00 = "" Then
                            s00 = CStr(i0)
                        Else
                            s00 = s00 & "," & CStr(i0)
                        End If
                        i0 = idsEnum.Next
                    End While
                    If s00 <> "" Then
                        s00 = pFCTrace.OIDFieldName & " in (" & s00 & ")"
                    End If

                    pSelectionSet.Search(Nothing, False, pCursorSelect)
                Else
                    ' With no selection, every trace feature is read through a plain search with
                    ' no filter.
                    iCount = pFCTrace.FeatureCount(Nothing)
                    pCursorSelect = pFCTrace.Search(Nothing, False)
                End If


                '------------------------------------------
                '8. Get proper step number for progress bar
                '------------------------------------------
                Dim NumCode As Integer = 1
                ' NumCode spaces out cancel checks and progress messages. For 5,000 features it is
                ' 50, and for 500 it is also 50. CInt rounds halves to even, so 1,250 features
                ' give 12.5, which becomes 12.
                If Not pPrg Is Nothing Then
                    If iCount > 1000 Then
                        NumCode = CInt(iCount / 100)
                    ElseIf iCount > 100 Then
                        NumCode = CInt(iCount / 10)
                    Else
                        NumCode = 1
                    End If
                    pPrg.MinRange = 0
                    pPrg.MaxRange = 100
                    pPrg.StepValue = 1
                    pPrg.Message = "Accumulating attributes..."
                    pPrg.Position = 0
                    pPrg.Show()
                End If

                Dim nUpOmitID As Integer

                pFeatureTrace = pCursorSelect.NextFeature()


                Do Until pFeatureTrace Is Nothing
                    nUpOmitID = 0

                    nProcessedCounter = nProcessedCounter + 1
                    ' Cancellation is polled only on every NumCode-th feature. Exit Do ends the
                    ' first loop, but the split and pass stages below still run, and bCancel only
                    ' takes effect before the summary.
                    If (nProcessedCounter Mod NumCode) = 0 Then
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                bCancel = True
                                Exit Do
                            End If
                            If Not pPrg Is Nothing Then
                                s = "Processing " & CStr(nProcessedCounter) & " of " & CStr(iCount) & " features.  Features completed in this pass=" & CStr(aSourceRowIDObjDict.Count) & ". dt=" & ApConfigBasic.GetDSMsg(tStart1, -1, 10000000, "0.00", "s")
                                pPrg.Message = s
                            End If
                        End If
                    End If
                    '-----------------------------
                    'See whether this upstream of trace feature should be omitted from flux calculation. the case is
                    'that user need to do two traces: one on upstream of impaired areas with retaining barriers ignored
                    'and the other on the same layer with barriers honored. 
                    '-----------------------------
                    If idx_OmitUp_Trace < 0 Then
                        nUpOmitID = 0
                    Else
                        Try
                            nUpOmitID = CInt(pFeatureTrace.Value(idx_OmitUp_Trace))
                        Catch ex As Exception
                            nUpOmitID = 0
                        End Try

                    End If


                    ' A new list is built for each trace feature. It holds one ApParamFeature per
                    ' source feature that this trace link represents.
                    Dim pParamFeas As New Generic.List(Of ApParamFeature)

                    ' Each related source feature gets its own clone of the parameter set, so
                    ' values read by GetValueFromSrc stay separate per feature. Every entry
                    ' records the trace key, the OmitUp flag and the source ObjectID.
                    If bSingleRelationship Then
                        pSet = pRelClass.GetObjectsRelatedToObject(pFeatureTrace)
                        If pSet.Count > 0 Then
                            pFeatureSource = pSet.Next
                            Do Until pFeatureSource Is Nothing
                                pParamFeaTmp = New ApParamFeature
                                pParamFeaTmp.dApParams = pApParams.Clone
                                n_TraceIDKey = pFeatureTrace.Value(idx_K_Trace)
                                pParamFeaTmp.TraceHYDROID = n_TraceIDKey
                                pParamFeaTmp.OmitUp = nUpOmitID
                                n_SourceIDKey = pFeatureSource.Value(idxK_Src)
                                pParamFeaTmp.OID = pFeatureSource.OID
                                pParamFeaTmp.GetValueFromSrc(pFeatureSource)
                                pParamFeas.Add(pParamFeaTmp)
                                pFeatureSource = pSet.Next
                            Loop
                        Else
                            ' A trace feature with no related source leaves pParamFeas empty. The
                            ' Count check below then skips it entirely.
                            messages.AddWarning("TraceFeature: " & pFCTrace.AliasName & "." & pFCTrace.OIDFieldName & "=" & CStr(pFeatureTrace.OID) & " does not have any related features in source layer: " & pFLSource.Name)
                        End If
                    Else
                        ' In same-class mode, the single entry uses the trace feature as its
                        ' source. Its HYDROID equals the trace key, and its OID is the trace
                        ' ObjectID.
                        pParamFeaTmp = New ApParamFeature
                        pParamFeaTmp.dApParams = pApParams.Clone
                        n_TraceIDKey = pFeatureTrace.Value(idx_K_Trace)
                        pParamFeaTmp.TraceHYDROID = n_TraceIDKey
                        pParamFeaTmp.OmitUp = nUpOmitID


                        pFeatureSource = pFeatureTrace
                        n_SourceIDKey = n_TraceIDKey
                        pParamFeaTmp.OID = pFeatureSource.OID
                        pParamFeaTmp.HYDROID = n_TraceIDKey
                        pParamFeaTmp.GetValueFromSrc(pFeatureSource)
                        pParamFeas.Add(pParamFeaTmp)
                    End If


                    ' Only the first entry is restamped. It gets the trace key and the key of the
                    ' last source feature read, and is marked not done.
                    If pParamFeas.Count > 0 Then
                        pParamFeaTmp = pParamFeas.Item(0)

                        pParamFeaTmp.TraceHYDROID = n_TraceIDKey
                        pParamFeaTmp.HYDROID = n_SourceIDKey
                        pParamFeaTmp.IsDone = False

                        ' For example, trace key 101 gives "NextDownID=101", with the selection
                        ' filter added when present. A count of zero means nothing drains into
                        ' this link.
                        s = NextDownFld & "=" & CStr(n_TraceIDKey)
                        If s00 <> "" Then
                            s = s & " AND " & s00
                        End If

                        pQueryFilterWhere.WhereClause = s

                        If pFCTrace.FeatureCount(pQueryFilterWhere) = 0 Then 'This means you found the most upstream feature from pFeatureTrace
                            '-----------------------------
                            'If there are flowsplits and current link has its flow split, whether bContinue processing; bInheritFlag=True and pFeatureTarget does not have any inheritanceHYDROID
                            '     2.1. Get upstream links from flow split table
                            '          2.2. If found check whether bContinue processing; bInheritFlag=True and pFeatureTarget does not have any inheritanceHYDROID
                            '               2.2.1 Find all of links which split on their upstreamlinkID -1:    nSplitCamp=pApFlowSplitMgr.GetDownstreamSplits(nUpStreamHydroID)
                            '               2.2.2.Create dictionary for upstream link IDs
                            '               2.2.3.Find ID field value for all links in 2.2.2.
                            '               2.2.4.Loop through them; Create inheritance dictionary for keys (downstreamlinkID) and iDlist=(downstreamlinkID+nSplitCamp) flow split dictionary; 
                            '-----------------------------
                            Dim bDoItOldWay As Boolean = False
                            ' A headwater link that the split table lists as having an upstream
                            ' line is really fed by a split. It is queued rather than computed at
                            ' once; every other headwater is computed immediately.
                            If bControlFlowSplits AndAlso Not pApFlowSplitMgr Is Nothing Then
                                If Not pApFlowSplitMgr.HasUpStreamLine(pParamFeaTmp.TraceHYDROID) Then
                                    bDoItOldWay = True
                                Else
                                    bDoItOldWay = False

                                    Dim nUpStreamHydroIDs As List(Of Integer)
                                    ' The split table, not the NextDown field, supplies the
                                    ' upstream keys here. Each key is resolved to its trace row
                                    ' through KeyFld.
                                    nUpStreamHydroIDs = pApFlowSplitMgr.GetUpstreamIDs(pParamFeaTmp.TraceHYDROID)
                                    'Loop on each of it

                                    Dim nMaxUp As Integer
                                    Dim aUpIDList As Generic.List(Of Integer)
                                    Dim aSourceObjList As Generic.List(Of Integer)
                                    ' nMaxUp becomes the largest ObjectID among the upstream trace
                                    ' rows. Only that row gets a SplitP, so each entry receives
                                    ' one descriptor per split. For example, upstream OIDs 31 and
                                    ' 58 give 58.
                                    nMaxUp = K_MISSINGVALUE

                                    aUpIDList = New Generic.List(Of Integer)
                                    aSourceObjList = New Generic.List(Of Integer)

                                    ' This first sweep gathers the trace OIDs of all upstream rows
                                    ' in aUpIDList and their related source OIDs in
                                    ' aSourceObjList. These full lists go into the descriptor
                                    ' built in the second sweep.
                                    For Each nUpStreamHydroID In nUpStreamHydroIDs
                                        pFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable), CStr(nUpStreamHydroID), KeyFld)
                                        If pFeatureTarget00.OID > nMaxUp Then nMaxUp = pFeatureTarget00.OID
                                        aUpIDList.Add(pFeatureTarget00.OID)
                                        If bSingleRelationship Then
                                            pSet = pRelClass.GetObjectsRelatedToObject(pFeatureTarget00)
                                            If pSet.Count > 0 Then
                                                pFeatureSource = pSet.Next()
                                                Do Until pFeatureSource Is Nothing
                                                    aSourceObjList.Add(pFeatureSource.OID)
                                                    pFeatureSource = pSet.Next()
                                                Loop
                                            End If
                                        End If
                                    Next

                                    If nUpStreamHydroIDs.Count > 0 Then
                                        For Each nUpStreamHydroID In nUpStreamHydroIDs
                                            ' The number of downstream splits of this upstream
                                            ' key, plus one, becomes the descriptor's Count. Two
                                            ' downstream split links give a Count of 3.
                                            nNumFlowSplit = pApFlowSplitMgr.GetDownstreamSplits(nUpStreamHydroID).Count
                                            pFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable),
                                                                        CStr(nUpStreamHydroID),
                                                                        KeyFld)
                                            'Add nUpOmitID_SourceUpID from targetObjects for pFeatureTarget in HYDROID Dictionary
                                            If bSingleRelationship Then
                                                pSet = pRelClass.GetObjectsRelatedToObject(pFeatureTarget00)
                                                If pSet.Count > 0 Then
                                                    pFeatureSource = pSet.Next()
                                                    Do Until pFeatureSource Is Nothing


                                                        For Each pParamFea In pParamFeas
                                                            pParamFea.UpStreamIDs.Add(pFeatureSource.OID)
                                                            ' For the row with OID nMaxUp, a SplitP is built
                                                            ' whose HYDROID is the related source ObjectID. Its
                                                            ' HYDROIDLIST holds every upstream source OID, and
                                                            ' its InheritanceDict maps that OID to a list
                                                            ' containing only itself.
                                                            If pFeatureTarget00.OID = nMaxUp Then
                                                                Dim aIHYDs As Dictionary(Of Integer, List(Of Integer))
                                                                Dim aHYDs As List(Of Integer)

                                                                aIHYDs = New Dictionary(Of Integer, List(Of Integer))
                                                                aHYDs = New List(Of Integer)

                                                                aHYDs.Add(pFeatureSource.OID)
                                                                aIHYDs.Add(pFeatureSource.OID, aHYDs)

                                                                stSplitP = New ApParamFeature.SplitP()


                                                                With stSplitP
                                                                    .HYDROID = pFeatureSource.OID
                                                                    .Count = nNumFlowSplit + 1
                                                                    .HYDROIDLIST = aSourceObjList
                                                                    .InheritanceDict = aIHYDs
                                                                End With
                                                                pParamFea.SplitIDs.Add(stSplitP)

                                                            End If
                                                        Next
                                                        pFeatureSource = pSet.Next()
                                                    Loop
                                                End If
                                            Else
                                                ' In same-class mode the same descriptor is built
                                                ' from trace ObjectIDs. aUpIDList serves as the list
                                                ' of upstream members.
                                                For Each pParamFea In pParamFeas

                                                    pParamFea.UpStreamIDs.Add(pFeatureTarget00.OID)
                                                    If pFeatureTarget00.OID = nMaxUp Then
                                                        Dim aIHYDs As Dictionary(Of Integer, List(Of Integer))
                                                        Dim aHYDs As List(Of Integer)

                                                        aIHYDs = New Dictionary(Of Integer, List(Of Integer))
                                                        aHYDs = New List(Of Integer)

                                                        aHYDs.Add(pFeatureTarget00.OID)
                                                        aIHYDs.Add(pFeatureTarget00.OID, aHYDs)

                                                        stSplitP = New ApParamFeature.SplitP()


                                                        With stSplitP
                                                            .HYDROID = pFeatureTarget00.OID
                                                            .Count = nNumFlowSplit + 1

                                                            .HYDROIDLIST = aUpIDList
                                                            .InheritanceDict = aIHYDs
                                                        End With
                                                        pParamFea.SplitIDs.Add(stSplitP)


                                                    End If
                                                Next
                                            End If
                                        Next

                                    End If
                                    ' Entries are queued for later passes only when their OID is
                                    ' positive and not already queued. If two trace links share a
                                    ' source, the first one queued is kept.
                                    For Each pParamFea In pParamFeas
                                        If Not aTargetRowIDObjDict.Keys.Contains(pParamFea.OID) Then
                                            If pParamFea.OID > 0 Then
                                                aTargetRowIDObjDict.Add(pParamFea.OID, pParamFea)
                                            End If
                                        End If
                                    Next

                                End If
                            Else
                                bDoItOldWay = True
                            End If
                            ' Headwaters are computed immediately because they have no upstream
                            ' values to wait for. Each result is stored as completed so downstream
                            ' entries can use it in later passes.
                            If bDoItOldWay Then
                                For Each pParamFea In pParamFeas
                                    'Get the row by id. pParamFea.OID>0 means the source feature is found
                                    If pParamFea.OID > 0 Then
                                        ' The target feature is fetched with the source entry's
                                        ' ObjectID, so source and target rows must correspond by
                                        ' ObjectID.
                                        pFeatureTarget = pFCTarget.GetFeature(pParamFea.OID)
                                        If bControlFlowSplits Then
                                            ' Nothing is passed where later passes supply the
                                            ' per-pass dictionary of newly finished entries.
                                            pParamFea.ComputeFeatureValueWithFlowSplits(aSourceRowIDObjDict, aTargetRowIDObjDict, Nothing, pFeatureTarget, True)
                                        Else
                                            pParamFea.ComputeFeatureValue(aSourceRowIDObjDict, aTargetRowIDObjDict, Nothing, pFeatureTarget)
                                        End If
                                        ' Dictionary.Add throws on a repeated key. A source
                                        ' ObjectID reached here twice therefore ends the run
                                        ' through the inner Catch.
                                        aSourceRowIDObjDict.Add(pParamFea.OID, pParamFea)
                                    End If
                                Next
                                ' Headwaters computed so far are reported every 50, on the 50th,
                                ' the 100th and so on.
                                iCountThisPass += 1
                                If iCountThisPass Mod 50 = 0 Then
                                    ApConfigWork.s = "Pass " & CStr(nPass) & " Processing " & CStr(iCountThisPass) & " of " & CStr(iCount) & "."
                                    ApConfig.ShowMsgGP(messages, ApConfigWork.s, False, False, Nothing, ApConfig.AppDebugLevel)
                                End If
                            End If

                        Else
                            'This means more upstream features of pFeatureTrace is found
                            Dim pFCT As IFeatureCursor
                            Try
                                pFCT = pFCTrace.Search(pQueryFilterWhere, False)
                                pFeatureTarget00 = pFCT.NextFeature()
                                Do Until pFeatureTarget00 Is Nothing
                                    ' Only the first related source of each upstream trace link is
                                    ' recorded. In same-class mode, the upstream trace ObjectID
                                    ' itself is recorded.
                                    If bSingleRelationship Then
                                        pSet = pRelClass.GetObjectsRelatedToObject(pFeatureTarget00)

                                        If pSet.Count > 0 Then
                                            pFeatureSource = pSet.Next()

                                            For Each pParamFea In pParamFeas
                                                pParamFea.UpStreamIDs.Add(pFeatureSource.OID)
                                            Next


                                        End If
                                    Else
                                        For Each pParamFea In pParamFeas
                                            pParamFea.UpStreamIDs.Add(pFeatureTarget00.OID)
                                        Next


                                    End If

                                    pFeatureTarget00 = pFCT.NextFeature
                                Loop
                                'if flowsplits are defined, use flow split table to confirm upstream of the same looped upstream links
                                '2.1. Get upstream links from flow split table
                                If bControlFlowSplits AndAlso Not pApFlowSplitMgr Is Nothing Then
                                    Dim nUpStreamHydroIDs As List(Of Integer)
                                    nUpStreamHydroIDs = pApFlowSplitMgr.GetUpstreamIDs(pParamFeaTmp.TraceHYDROID)
                                    If nUpStreamHydroIDs.Count > 0 Then
                                        For Each nUpStreamHydroID In nUpStreamHydroIDs
                                            pFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable),
                                                                        CStr(nUpStreamHydroID),
                                                                        KeyFld)
                                            'Add nUpOmitID_SourceUpID from targetObjects for pFeatureTarget in HYDROID Dictionary
                                            If bSingleRelationship Then
                                                pSet = pRelClass.GetObjectsRelatedToObject(pFeatureTarget00)
                                                If pSet.Count > 0 Then
                                                    pFeatureSource = pSet.Next()
                                                    Do Until pFeatureSource Is Nothing


                                                        For Each pParamFea In pParamFeas
                                                            pParamFea.UpStreamIDs.Add(pFeatureSource.OID)
                                                        Next
                                                        pFeatureSource = pSet.Next()
                                                    Loop
                                                End If
                                            Else
                                                For Each pParamFea In pParamFeas

                                                    pParamFea.UpStreamIDs.Add(pFeatureTarget00.OID)
                                                Next
                                            End If
                                        Next

                                    End If
                                End If

                            Catch ex1 As Exception
                                If Not messages Is Nothing Then
                                    messages.AddMessage("Error1 " & ex1.ToString)
                                End If
                            Finally
                                ' The per-link cursor is released in Finally so a cursor is not
                                ' left open for each trace feature.
                                If Not pFCT Is Nothing Then
                                    Marshal.ReleaseComObject(pFCT)
                                    pFCT = Nothing
                                End If
                            End Try
                            For Each pParamFea In pParamFeas
                                If Not aTargetRowIDObjDict.Keys.Contains(pParamFea.OID) Then
                                    If pParamFea.OID > 0 Then
                                        aTargetRowIDObjDict.Add(pParamFea.OID, pParamFea)
                                    End If
                                End If
                            Next
                        End If

                    End If

                    pFeatureTrace = pCursorSelect.NextFeature
                    ' DoEvents lets the host window repaint and react to cancel between features.
                    System.Windows.Forms.Application.DoEvents()
                Loop
                Dim s1 As String
                ApConfigWork.s = ApConfigBasic.GetDSMsg(tStart1, -1, 10000000, "0.0", "s")

                s1 = ApConfigBasic.GetDSMsg(tStart0, -1, 10000000, "0.0", "s")

                ' Pass 1 reports completed headwaters against queued entries.
                If Not messages Is Nothing Then messages.AddMessage("Pass " & CStr(nPass) & ": " & CStr(aSourceRowIDObjDict.Count) & " features processed, " & CStr(aTargetRowIDObjDict.Count) & " remaining. dt=" & ApConfigWork.s & " dtTotal=" & s1)
                If Not pPrg Is Nothing Then
                    pPrg.Message = ""
                    pPrg.Hide()
                End If

                Dim aTempIds As New Generic.List(Of Integer)

                ' This pass attaches split descriptors to queued links that the split table marks
                ' as receiving a split but that got none in the first loop.
                If bControlFlowSplits Then
                    '------------------------------
                    '2. Create a list for catchments with splitid inherited. ObjectID of Dictionary is here. 
                    '------------------------------

                    Dim aInheritB As New Generic.List(Of Integer) 'a list for boundary line of the oneTarget featureID: usually the last found 
                    Dim pFilterTmp As IQueryFilter
                    pFilterTmp = New QueryFilterClass

                    Dim n_SplitHYDROID As Integer
                    Dim nSplitOID As Integer = -1
                    Dim n_IDList As List(Of Integer)
                    Dim aInheritE As New Generic.List(Of Integer) 'a list of features that hydroid will be inherited to other feature, usually the last found feature

                    'first set the downstream polyid from UpstreamHYDROID
                    For Each n_SplitHYDROID In pApFlowSplitMgr.FlowSplits.Keys
                        nSplitOID = -1
                        aInheritE.Clear() 'this list collects OBJECTID field values of eligible features to receive SPLITID assignments

                        ' The same downstream list supplies both the link count for Count and the
                        ' keys resolved below.
                        nNumFlowSplit = pApFlowSplitMgr.GetDownstreamSplits(n_SplitHYDROID).Count 'This is the count of links which splitid values are assigned to them

                        n_IDList = pApFlowSplitMgr.GetDownstreamSplits(n_SplitHYDROID) 'This is the list of HYDROID values of links that split id will be assigned for them
                        '-----------------------------
                        '1. Collect the split links of the current flow split
                        '-----------------------------
                        For Each nIDScrap As Integer In n_IDList
                            oFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable), CStr(nIDScrap), KeyFld)
                            If Not oFeatureTarget00 Is Nothing Then
                                nSplitOID = oFeatureTarget00.OID
                                If nSplitOID <> -1 AndAlso Not aInheritE.Contains(nSplitOID) Then
                                    aInheritE.Add(nSplitOID)
                                End If
                            End If
                        Next

                        '-----------------------------
                        '2. Add the downstream link of the flow split link
                        '-----------------------------
                        pFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable), CStr(n_SplitHYDROID), KeyFld)
                        If Not pFeatureTarget00 Is Nothing Then
                            Dim nNextDownID As Integer
                            nNextDownID = CInt(pFeatureTarget00.Value(idxTFrom))
                            oFeatureTarget00 = ApConfig.GetRowByID(CType(pFCTrace, ITable), CStr(nNextDownID), KeyFld)
                            If Not oFeatureTarget00 Is Nothing Then
                                nSplitOID = oFeatureTarget00.OID
                                If nSplitOID <> -1 AndAlso Not aInheritE.Contains(nSplitOID) Then
                                    aInheritE.Add(nSplitOID)
                                End If
                            End If
                        End If

                        '-----------------------------
                        '3. Assign the flow split to the features that do not have one yet
                        '-----------------------------
                        For Each nSplitOID In aInheritE
                            If nSplitOID <> -1 Then
                                ' In relationship mode, the related source features of each split
                                ' link are searched for in the pending dictionary by source
                                ' ObjectID.
                                If bSingleRelationship Then
                                    oFeatureTarget00 = pFCTrace.GetFeature(nSplitOID)
                                    pSet = pRelClass.GetObjectsRelatedToObject(oFeatureTarget00)
                                    pSet2 = pRelClass.GetObjectsRelatedToObject(oFeatureTarget00)
                                    If pSet.Count > 0 And pSet2.Count > 0 Then
                                        pFeatureSource = pSet.Next()
                                        Do Until pFeatureSource Is Nothing
                                            pFeatureSource2 = pSet2.Next()
                                            Do Until pFeatureSource2 Is Nothing
                                                If aTargetRowIDObjDict.ContainsKey(pFeatureSource2.OID) Then
                                                    pParamFea = aTargetRowIDObjDict.Item(pFeatureSource2.OID)
                                                    If Not pParamFea Is Nothing AndAlso pParamFea.SplitIDs.Count = 0 Then
                                                        ' The descriptor is built from the entry's own
                                                        ' upstream IDs. For example, UpStreamIDs {12, 40, 7}
                                                        ' with two downstream splits give HYDROID 40,
                                                        ' HYDROIDLIST [12, 40, 7], InheritanceDict {40:
                                                        ' [40]} and Count 3. An empty list leaves HYDROID at
                                                        ' K_MISSINGVALUE.
                                                        Dim nMaxUpID As Integer = K_MISSINGVALUE
                                                        Dim aUpList As New List(Of Integer)
                                                        Dim aIHYDs As New Dictionary(Of Integer, List(Of Integer))
                                                        Dim aHYDs As New List(Of Integer)

                                                        For Each ApConfigWork.i In pParamFea.UpStreamIDs
                                                            If ApConfigWork.i > nMaxUpID Then
                                                                nMaxUpID = ApConfigWork.i
                                                            End If
                                                            aUpList.Add(ApConfigWork.i)
                                                        Next

                                                        aHYDs.Add(nMaxUpID)
                                                        aIHYDs.Add(nMaxUpID, aHYDs)

                                                        stSplitP = New ApParamFeature.SplitP()
                                                        With stSplitP
                                                            .HYDROID = nMaxUpID
                                                            .Count = nNumFlowSplit + 1
                                                            .HYDROIDLIST = aUpList
                                                            .InheritanceDict = aIHYDs
                                                        End With
                                                        pParamFea.SplitIDs.Add(stSplitP)
                                                    End If
                                                End If
                                                pFeatureSource2 = pSet2.Next()
                                            Loop

                                            pFeatureSource = pSet.Next()
                                        Loop
                                    End If
                                ElseIf aTargetRowIDObjDict.ContainsKey(nSplitOID) Then
                                    pParamFea = aTargetRowIDObjDict.Item(nSplitOID)
                                    If Not pParamFea Is Nothing AndAlso pParamFea.SplitIDs.Count = 0 Then
                                        Dim nMaxUpID As Integer = K_MISSINGVALUE
                                        Dim aUpList As New List(Of Integer)

                                        For Each ApConfigWork.i In pParamFea.UpStreamIDs
                                            If ApConfigWork.i > nMaxUpID Then
                                                nMaxUpID = ApConfigWork.i
                                            End If
                                            aUpList.Add(ApConfigWork.i)
                                        Next

                                        Dim aIHYDs As New Dictionary(Of Integer, List(Of Integer))
                                        Dim aHYDs As New List(Of Integer)
                                        aHYDs.Add(nMaxUpID)
                                        aIHYDs.Add(nMaxUpID, aHYDs)

                                        stSplitP = New ApParamFeature.SplitP()
                                        With stSplitP
                                            .HYDROID = nMaxUpID
                                            .Count = nNumFlowSplit + 1
                                            .HYDROIDLIST = aUpList
                                            .InheritanceDict = aIHYDs
                                        End With
                                        pParamFea.SplitIDs.Add(stSplitP)
                                    End If
                                End If
                            End If
                        Next

                    Next
                End If


                bChkRelationChangeHappened = False

                s1 = ApConfigBasic.GetDSMsg(tStart0, -1, 10000000, "0.0", "s")

                Dim nCount As Integer
                Dim nCount0 As Integer
                Dim nCount1 As Integer
                ' nCount0 is the completed count after the last pass that made progress. nCount1
                ' counts consecutive passes since then that added nothing.
                nCount = aSourceRowIDObjDict.Count
                nCount0 = nCount
                nCount1 = 0

                ' Each pass offers every queued entry the chance to compute from the completed
                ' dictionary. Entries whose upstream neighbours finished in earlier passes can
                ' finish in this one.
                Do Until bChkRelationChangeHappened
                    tStart1 = DateTime.Now.Ticks
                    nProcessedCounter = 0

                    nPass = nPass + 1
                    'if no feature is processed for more than 5 times just exits
                    nLoopCounter = nPass Mod 9

                    ' A new dictionary is created for each pass and handed to the compute calls.
                    ' Whatever keys it holds afterwards are treated as finished in this pass.
                    Dim aTargetRowIDObjDict00 As New Dictionary(Of Integer, ApParamFeature)
                    nLoopCounter = 0
                    For Each pParamFeaTmp In aTargetRowIDObjDict.Values
                        System.Windows.Forms.Application.DoEvents()
                        ' Exit Do leaves both the For Each and the pass loop. bCancel then skips
                        ' the summary.
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                bCancel = True
                                Exit Do
                            End If
                        End If

                        nProcessedCounter = nProcessedCounter + 1


                        If pParamFeaTmp.OID > 0 Then
                            ' As in the first loop, the target feature is fetched with the entry's
                            ' source ObjectID.
                            pFeatureSource = pFCTarget.GetFeature(pParamFeaTmp.OID)


                            If Not pFeatureSource Is Nothing Then
                                If bControlFlowSplits Then
                                    pParamFeaTmp.ComputeFeatureValueWithFlowSplits(aSourceRowIDObjDict, aTargetRowIDObjDict, aTargetRowIDObjDict00, pFeatureSource, True)
                                Else
                                    pParamFeaTmp.ComputeFeatureValue(aSourceRowIDObjDict, aTargetRowIDObjDict, aTargetRowIDObjDict00, pFeatureSource)

                                End If
                            End If

                        End If

                    Next

                    nLoopCounter = 0
                    ' The moves happen after the For Each ends because changing
                    ' aTargetRowIDObjDict while enumerating its Values would throw. Each finished
                    ' key is added to completed and removed from pending.
                    For Each nLoopCounter In aTargetRowIDObjDict00.Keys
                        aSourceRowIDObjDict.Add(nLoopCounter, aTargetRowIDObjDict00.Item(nLoopCounter))
                        aTargetRowIDObjDict.Remove(nLoopCounter)
                    Next

                    nCount = aSourceRowIDObjDict.Count
                    ' A pass that leaves the completed count unchanged raises the stall counter.
                    ' Any growth resets it to 0.
                    If nCount = nCount0 Then
                        nCount1 = nCount1 + 1
                        If Not messages Is Nothing Then
                            messages.AddMessage("Zero feature is processed on this loop: nNoFeatureProcessed=" & CStr(nCount1))

                        End If
                    Else
                        nCount0 = nCount
                        nCount1 = 0
                    End If
                    ' The loop stops when the pass number exceeds iMaxLoops (with 5000, after pass
                    ' 5001), when nothing is pending, or when six passes in a row add nothing.
                    If (nPass > iMaxLoops Or (aTargetRowIDObjDict.Count = 0) Or nCount1 > 5) Then
                        bChkRelationChangeHappened = True
                    End If
                    ApConfigWork.s = ApConfigBasic.GetDSMsg(tStart1, -1, 10000000, "0.0", "s")

                    s1 = ApConfigBasic.GetDSMsg(tStart0, -1, 10000000, "0.0", "s")
                    If Not messages Is Nothing Then
                        messages.AddMessage("Pass " & CStr(nPass) & ": " & CStr(aSourceRowIDObjDict.Count) & " features processed, " & CStr(aTargetRowIDObjDict.Count) & " remaining. dt=" & ApConfigWork.s & " dtTotal=" & s1)

                    End If
                Loop


                ' A cancelled run skips the summary and goes to Finally, where bCleanedUpOK is
                ' still False.
                If bCancel Then
                    Exit Try
                End If
                '------------------------------------------
                '15 Clean up and References
                '------------------------------------------
                pGPUtil.CleanupEditSession(False)

                '-----------------------------
                'output results
                '-----------------------------
                s = "Accumulate shapes completed successfully." & vbCrLf & "Start: " & tStartAll.ToString & " End: " & DateTime.Now & vbCrLf
                s = s & vbCrLf & "Number of features processed: trace=" & CStr(iCount) & " source=" & CStr(aSourceRowIDObjDict.Count + aTargetRowIDObjDict.Count)
                s = s & vbCrLf & "Number of loops: " & CStr(nPass)

                s = s & vbCrLf & "Traced Layer: " & pFCTrace.AliasName & vbCrLf & "Source Layer:" & pFCSource.AliasName & vbCrLf & "Target Layer:" & pFCTarget.AliasName
                s = s & vbCrLf & "Number of source features not aggregated: " & CStr(aTargetRowIDObjDict.Count)
                ' Elapsed seconds are divided by 3600 for hours, so 5,400 s shows as 1.500 hrs.
                s = s & vbCrLf & "Total merge processing Time: " & ApConfigBasic.GetDSMsg(tStart0, -1, 10000000, "0.0", "s") & " " & Format(ApConfigBasic.GetDS(tStart0, -1, 10000000) / 3600, "0.000") & " hrs."
                bCleanedUpOK = True
            Catch exp As Exception
                ' Any failure in the passes is sent to messages and to the log with code -568, and
                ' bCleanedUpOK is marked False.
                If Not messages Is Nothing Then messages.AddMessage("Error " & exp.ToString)
                bCleanedUpOK = False
                ApConfigBasic.write2Log("AccumulateAttributes,-568 " & exp.ToString)
            Finally
                ' COM objects are released explicitly so cursors and features are freed at once
                ' rather than left for .NET finalization.
                If Not pCursorSelect Is Nothing Then
                    Marshal.ReleaseComObject(pCursorSelect)
                    pCursorSelect = Nothing

                End If

                If Not pQueryFilterWhere Is Nothing Then
                    Marshal.ReleaseComObject(pQueryFilterWhere)
                    pQueryFilterWhere = Nothing
                End If

                If Not pFeatureTrace Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureTrace)
                    pFeatureTrace = Nothing
                End If
                If Not pFeatureTarget00 Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureTarget00)
                    pFeatureTarget00 = Nothing
                End If
                If Not pFeatureTarget Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureTarget)
                    pFeatureTarget = Nothing
                End If
                ' The edit session cleanup receives the negation of bCleanedUpOK, so cancelled or
                ' failed runs pass True and completed runs pass False.
                pGPUtil.CleanupEditSession(Not bCleanedUpOK)

                ' The log receives the latest text left in the shared scratch string, usually the
                ' last pass's timing.
                ApConfigBasic.write2Log(ApConfigWork.s)
            End Try



        Catch exp As Exception
            ' Outer failures are logged with code -6306 only when bit 1 of ProgDebugLevel is set.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log(New System.Diagnostics.StackFrame().GetMethod().Name & ",-6306" & exp.Message, False, tStart0)
        Finally
            ' The saved geoprocessor settings are restored here. SnapRaster is written back only
            ' when a value had been read at the start.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = addoutput
                pGP.OverwriteOutput = OverwriteOutput
                If snaprasterstr <> "" Then
                    pGP.SetEnvironmentValue("SnapRaster", snaprasterstr)

                End If

            End If
        End Try
        Return pFCNew
    End Function
End Class
