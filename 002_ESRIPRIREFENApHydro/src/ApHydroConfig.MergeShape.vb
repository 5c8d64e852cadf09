' Rebuilds a target polygon feature class from a flow network. Each tracing feature gets one
' output polygon, built from the features that drain into it, and a river order one higher than
' the highest order among those features. MergeShape first reads an optional flow statistics table
' into ID-to-ID maps, empties the target and scans the tracing layer once. In that scan, headwater
' features finish at order 1 and the rest are queued as MFeature objects. Later passes take each
' queued feature whose upstreams are all finished, union the polygons, store the result and hand
' the accumulated polygon to the next feature downstream. Target writes happen inside edit
' sessions opened and closed through GPUtilities, and a run ends on a pass limit, an empty queue,
' stalled progress or cancellation.
Imports SDF2XML
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Math
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports RAS41

Partial Public Class ApHydroConfig
    Inherits ApConfig
#Region "Function to merge Adjoint Polygons"

    ''' <summary>
    ''' Method to aggregate polygon shape based on HydroID using NEXTDOWNID attribute: Combine adjoint polygons when
    ''' there is no stream confluence.
    ''' </summary>
    ''' <param name="pApProgMgr"></param>
    ''' <param name="pFCTracing">The feature Class NHD tracing layer (e.g. Stream/River Network)</param>
    ''' <param name="pFCSource">Input Hydro Polygon Layer</param>
    ''' <param name="pFCTarget">Output Hydro network layer.</param>
    ''' <param name="pTableFS">Flow Statistics Table</param>
    ''' <param name="NextDownFld"></param>
    ''' <param name="iMaxLoops">Maximum number of passes through the input network</param>
    ''' <param name="trackCancel"></param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function MergeShape( _
            ByRef pApProgMgr As ApProgworkMgr, _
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
            Optional ByRef messages As IGPMessages = Nothing, _
            Optional ByVal bStopOnValue As Boolean = False) As String
        Dim strOutputMsg As String
        Const cSubName As String = "MergeShape"
        Dim strMsg As String
        ' Both tick counters start here. timeFuncStart measures the whole run for the final
        ' summary and restarts after old target rows are deleted. timeFuncStart2 is reset for each
        ' pass or timed step.
        Dim timeFuncStart As Long = Date.Now.Ticks
        Dim timeFuncStart2 As Long = Date.Now.Ticks
        Dim dtStart As Date = Date.Now
        Dim bolErr As Boolean = False
        Dim bFoundRelationShip As Boolean = False
        ' Set whenever trackCancel reports a cancel. After the table read, the scan and the merge
        ' passes, a set flag sends control to gpError, which returns whatever strOutputMsg holds
        ' at that moment.
        Dim bolStoppOnValueProcessed As Boolean = False
        ' True only when a flow statistics table was given and at least one of its rows had both a
        ' FEATUREID and a NextDownID. It decides whether table links are added to queued features
        ' and whether a feature with no layer upstreams is still queued.
        Dim bHasInstreamNextDownIDInTraceLayer As Boolean = False
        Dim iLoopFeatureCount As Integer = 0
        Dim iNextDownId As Integer
        Dim iHydroIDFromTraceLayer As Integer
        Dim iHydroIDFromSourceLayer As Integer
        Dim iHydroIDValueFromSource As Integer
        Dim iGridCode As Integer
        Dim iGridID As Integer
        Dim iOmitUpFromTrace As Integer
        Dim pFeature As IFeature
        Dim pSourceFeature As IFeature
        Dim pFeatureDelete As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pTraceLayerFeatureCursor As IFeatureCursor
        Dim pTraceLayerFeature As IFeature = Nothing
        Dim pCursor As ICursor
        Dim pDataset As IDataset
        Dim pFeatureClass As IFeatureClass
        Dim pRowDelete As IRow
        Dim pRow As IRow
        Dim pGPUtilities2 As IGPUtilities2
        Dim pQueryDef As IQueryDef
        Dim pRelationshipClass As IRelationshipClass
        Dim pEnumRelClass As IEnumRelationshipClass
        Dim pObjectClass As IObjectClass
        Dim pGeom As IGeometry = Nothing
        Dim pPolygon As IPolygon
        Dim pBag As IGeometryBag
        Dim pGeoCol As IGeometryCollection
        Dim pEnumGeom As IEnumGeometry
        Dim colField As IFields
        Dim sFldWKRef As String
        Dim pStepProg As IStepProgressor
        Dim lgDeletedCount As Integer
        Dim lgProcessedCount As Integer
        Dim colFN As Collection
        Dim pSpatRef As ISpatialReference
        Dim bolOmitFromSourceLayer As Boolean
        Dim dcSourceFeature As dCollection
        Dim dcStaticSourceFeature As dCollection
        Dim bHasSourceLayer As Boolean
        Dim pGeometryBag As IGeometryBag
        Dim pGeometryCollection As IGeometryCollection
        Dim pTopologicalOperator As ITopologicalOperator2
        Dim strMsgDone As String
        Dim strMsgNotDone As String
        Dim lgOrder As Integer
        Dim lgDone As Integer = 0
        Dim sglDone As Single = 0
        Dim lgOmittedUpFeat As Integer
        ' MFeature objects keyed by tracing HydroID text. Presence of a key here is the only test
        ' used to decide that a feature is finished when its downstream features check their
        ' upstreams.
        Dim dcDoneTraceFeatures As dCollection
        ' The queue of MFeature objects still waiting for their upstreams, keyed by tracing
        ' HydroID text. It is rebuilt empty before the scan fills it.
        Dim dcNotDoneTraceFeatures As dCollection
        ' Features finished during the current pass. They are removed from the queue after the
        ' pass ends.
        Dim dcPassDoneFeatures As dCollection
        Dim strTemp As String = ""
        Dim dcUpStreamIDsFromInput As dCollection
        Dim dcNextDownIDsFromInput As dCollection
        Dim nDoneFeatures As Integer = 0
        Dim nNotDoneFeatures As Integer = 0
        Dim pFeatureRiverOrder As IFeature
        Dim nZeroFeatureLoops As Integer
        Dim dtStart2 As Date
        Dim dtStart3 As Date
        Dim strName As String
        Dim lgProcessedSourceCount As Integer = 0
        Dim nFeaturesProcessed As Integer = 0
        Dim nTotConfirmed As Integer = 0
        Dim nTotDone As Integer = 0
        Dim bStopProcessingNextDownID As Boolean = False
        Dim pMFeatureToGet As MFeature = Nothing
        Dim pMFeatureRiverOrderToGet As MFeature
        Dim pMFeature As MFeature
        Dim bAllUSFromTraceLayerValid As Boolean
        Dim strUpstream As List(Of String)
        Dim j As Integer
        Dim pRelQueryTable As IRelQueryTable
        Dim nFCTargetFeatureCount As Integer
        Dim pFCTracingClone As IFeatureClass
        Dim bOmitPolygon As Boolean
        Try
            pGPUtilities2 = New GPUtilitiesClass
            dcSourceFeature = New dCollection
            dcStaticSourceFeature = New dCollection
            dcNotDoneTraceFeatures = New dCollection
            lgProcessedCount = 0
            If bMergeShape = False Then
                strName = "Create Adjoint Polygon"
            Else
                strName = "Merge Shape"
            End If
            ' Zero means a pass limit of 5000. Because the parameter is ByRef, the caller's
            ' variable is changed as well.
            If iMaxLoops = 0 Then iMaxLoops = 5000
            ' Source and tracing layers are treated as one layer when their alias names match. The
            ' tracing features then supply their own polygons and NextDownID values instead of
            ' related source features.
            bHasSourceLayer = Not (pFCTracing.AliasName = pFCSource.AliasName)
            ' FindField gives -1 when the tracing layer has no FN_OMITUP field, and every feature
            ' is then read with OmitUp 0.
            lgOmittedUpFeat = pFCTracing.Fields.FindField(FN_OMITUP)
            pDataset = pFCTarget
            'If we cancel
            If Not trackCancel Is Nothing Then
                Try
                    ' The assignment casts the cancel tracker to IStepProgressor. If it does not
                    ' support that interface, the exception is swallowed, pStepProg stays Nothing
                    ' and no progress text is shown.
                    pStepProg = trackCancel
                Catch
                End Try
            End If

            ' The target is emptied and headwater rows are written before the first pass ends, so
            ' its edit session opens before either step.
            pGPUtilities2.SetupEditSession(pFCTarget)
            If Not pTableFS Is Nothing Then
                bHasInstreamNextDownIDInTraceLayer = True
                iHydroIDFromTraceLayer = pTableFS.Fields.FindField("FEATUREID")
                iNextDownId = pTableFS.Fields.FindField(FN_NEXTDOWNID)
                ' All four maps are keyed by ID text. dcUpStreamIDsFromInput is keyed by a
                ' NextDownID and holds an ID that drains into it, so a key lookup by a feature's
                ' HydroID tells whether the table gives that feature any upstream.
                dcUpStreamIDsFromInput = New dCollection
                dcNextDownIDsFromInput = New dCollection
                dcSourceFeature = New dCollection
                dcNotDoneTraceFeatures = New dCollection
                Try
                    pCursor = pTableFS.Search(Nothing, False)
                    pRow = pCursor.NextRow
                    While Not pRow Is Nothing
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                bolStoppOnValueProcessed = True
                                Exit While
                            End If
                        End If
                        ' Each row is one link from FEATUREID to a NextDownID. A feature with
                        ' several rows has several downstream links, and rows lacking either value
                        ' are ignored.
                        strTemp = "" & pRow.Value(iHydroIDFromTraceLayer)
                        strMsg = "" & pRow.Value(iNextDownId)
                        If strTemp <> "" And strMsg <> "" Then
                            dcUpStreamIDsFromInput.Add(strTemp, strMsg)
                            dcNotDoneTraceFeatures.Add(strTemp, strTemp)
                            strMsgDone = ""
                            strMsgNotDone = ""
                            ' The two maps are built in parallel as comma lists. Rows 10->30,
                            ' 20->30 and 10->40 leave dcNextDownIDsFromInput with 30 -> "10,20"
                            ' and 40 -> "10", which are the upstreams per downstream. They leave
                            ' dcSourceFeature with 10 -> "30,40" and 20 -> "30", which are the
                            ' downstreams per feature.
                            strMsgDone = CStr(dcNextDownIDsFromInput.GetValueString(strMsg, ""))
                            strMsgNotDone = CStr(dcSourceFeature.GetValueString(strTemp, ""))
                            If strMsgDone <> "" Then
                                strMsgDone = strMsgDone & "," & strTemp
                                dcNextDownIDsFromInput.SetValue(strMsgDone, strMsg)
                            Else
                                strMsgDone = strTemp
                                dcNextDownIDsFromInput.Add(strTemp, strMsg)
                            End If
                            If strMsgNotDone <> "" Then
                                strMsgNotDone = strMsgNotDone & "," & strMsg
                                dcSourceFeature.SetValue(strMsgNotDone, strTemp)
                            Else
                                strMsgNotDone = strMsg
                                dcSourceFeature.Add(strMsg, strTemp)
                            End If
                        End If
                        pRow = pCursor.NextRow
                    End While
                    ' A table with no usable rows is handled exactly like no table at all.
                    If dcUpStreamIDsFromInput.Count = 0 Then bHasInstreamNextDownIDInTraceLayer = False
                Catch ex As Exception
                    If Not messages Is Nothing Then
                        messages.AddWarning("Error5 " & ex.ToString)
                    End If
                    Call ApConfig.Write2Log("MergeShape -4571: " & ex.ToString, False, -1, True, "", Nothing)
                Finally
                    If Not pCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                    If Not pRow Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                        pRow = Nothing
                    End If
                End Try
            Else
                bHasInstreamNextDownIDInTraceLayer = False
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' A cancel during the table read returns before anything is written. strOutputMsg has
            ' not been assigned at this point.
            If bolStoppOnValueProcessed Then GoTo gpError

            ' NextDownFld is ByRef, so an empty value is replaced with FN_NEXTDOWNID in the
            ' caller's variable too, before the index is made on it.
            If NextDownFld = "" Then NextDownFld = FN_NEXTDOWNID
            ' The scan runs a count query on NextDownFld for every tracing feature, plus a search
            ' for each one that has upstreams. An attribute index on that field is therefore added
            ' once if it is absent.
            If Not pApProgMgr.pUtils.FieldIndexExists(pFCTracing, NextDownFld & K_FN_INDEX) Then
                timeFuncStart2 = Date.Now.Ticks
                pApProgMgr.pUtils.AddFieldIndex(pFCTracing, NextDownFld, NextDownFld & K_FN_INDEX)
                strMsg = "Add index to " & pFCTracing.AliasName & " on " & NextDownFld & " dt=" & ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.00", "s")
            End If

            ' All existing target rows are removed so the run rebuilds the output from scratch.
            ' The total timer restarts after the delete, so the summary time leaves it out.
            lgProcessedCount = pFCTarget.FeatureCount(Nothing)
            If lgProcessedCount > 0 Then
                Dim pTable As ITable
                pTable = pFCTarget
                pTable.DeleteSearchedRows(Nothing)
                timeFuncStart = Date.Now.Ticks
            End If

            ' A relationship class must link the tracing layer to the source layer, on either
            ' its origin or its destination side, matched by alias name. If none matches, the
            ' run stops with that error at the first tracing feature.
            If bHasSourceLayer Then
                'Get the relationship class for tracing layer
                pEnumRelClass = pFCTracing.RelationshipClasses(esriRelRole.esriRelRoleAny)
                pRelationshipClass = pEnumRelClass.Next
                While Not pRelationshipClass Is Nothing
                    pObjectClass = pRelationshipClass.OriginClass
                    If pObjectClass.AliasName = pFCSource.AliasName Then Exit While
                    pObjectClass = pRelationshipClass.DestinationClass
                    If pObjectClass.AliasName = pFCSource.AliasName Then Exit While
                    pRelationshipClass = pEnumRelClass.Next
                End While
            End If
            'Save Hydro Field index
            Dim iHydroIDSource As Integer = pFCSource.Fields.FindField("HYDROID")
            Dim iGridIDSource As Integer = pFCSource.Fields.FindField(FN_GRIDID)
            ' The HYDROID field must exist in both layers, because its indexes are used directly.
            ' A GridID index of -1 simply skips that attribute.
            Dim iHydroID As Integer = pFCTracing.Fields.FindField("HYDROID")
            Dim iGridIDTrace As Integer = pFCTracing.Fields.FindField(FN_GRIDID)
            Dim strMFeatureArray As Object
            dcDoneTraceFeatures = New dCollection
            dcNotDoneTraceFeatures = New dCollection
            ' The NextDownFld index on the tracing layer is read only when the tracing layer also
            ' acts as the source.
            Dim iNextDownIDIndex As Integer = pFCTracing.Fields.FindField(NextDownFld)
            Dim bDataRemainInTarget As Boolean = False
            Dim bOmitIDField As Boolean = False
            ' FeatureIDFLD must exist in the target, because its index is written without a check.
            ' The target GridID field is optional.
            Dim iTargetFeatureIDFieldIndex As Integer = pFCTarget.Fields.FindField(FeatureIDFLD)
            Dim iTargetGridIDFieldIndex As Integer = pFCTarget.Fields.FindField(FN_GRIDID)
            'Move all of the source features to a collection
            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilter
            Dim nTraceLayerFeatureCount As Integer
            nTraceLayerFeatureCount = pFCTracing.FeatureCount(Nothing)
            Dim nDebugID As Integer = 1
            If Not pStepProg Is Nothing Then
                ' Cancel checks and progress text come every nDebugID features. Up to 100 features
                ' that is every feature. Up to 1000 it is about a tenth of the count, so 500
                ' features gives 50. Above that it is about a hundredth, so 25,000 gives 250.
                ' Without a progressor the interval stays 1.
                If nTraceLayerFeatureCount > 1000 Then
                    nDebugID = CInt(nTraceLayerFeatureCount / 100)
                ElseIf nTraceLayerFeatureCount > 100 Then
                    nDebugID = CInt(nTraceLayerFeatureCount / 10)
                Else
                    nDebugID = 1
                End If
                pStepProg.MinRange = 0
                pStepProg.MaxRange = 100
                pStepProg.StepValue = 1
                pStepProg.Message = "Computing River Order..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If
            ' The scan visits each tracing feature once. It turns each one into an MFeature that
            ' either finishes at once as a headwater or is queued with its upstream IDs for the
            ' later passes.
            pTraceLayerFeatureCursor = pFCTracing.Search(Nothing, False)
            pTraceLayerFeature = pTraceLayerFeatureCursor.NextFeature
            Dim nProcessed2 As Integer = 0
            Dim bFoundStreamConfluence As Boolean
            Dim nPasses As Integer
            Dim nNoFeatureProcessed As Integer = 0
            Dim nLoopFeatureProcessed As Integer
            Dim nRiverOrder As Integer
            Try
                timeFuncStart2 = Date.Now.Ticks
                bFoundStreamConfluence = False
                nPasses = 1
                nRiverOrder = 1
                While Not pTraceLayerFeature Is Nothing
                    'get Traceables
                    iOmitUpFromTrace = 0
                    nProcessed2 += 1
                    ' Only every nDebugID-th feature checks for a cancel, so a cancel can take up
                    ' to that many more features to be noticed.
                    If nProcessed2 Mod nDebugID = 0 Then
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                bolStoppOnValueProcessed = True
                                Exit While
                            End If
                            If Not pStepProg Is Nothing Then
                                strOutputMsg = "Processing " & nProcessed2 & " of " & nTraceLayerFeatureCount & " features.  Features completed in this pass = " & dcDoneTraceFeatures.Count & " dt=" & ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.00", "s")
                                pStepProg.Message = strOutputMsg
                            End If
                        End If
                    End If

                    If lgOmittedUpFeat >= 0 Then
                        Try
                            ' A value that cannot be read as an integer, such as a null, counts as
                            ' 0. Only the value 1 is tested later.
                            iOmitUpFromTrace = pTraceLayerFeature.Value(lgOmittedUpFeat)
                        Catch ex As Exception
                            iOmitUpFromTrace = 0
                        End Try
                    Else
                        iOmitUpFromTrace = 0
                    End If
                    pMFeatureToGet = New MFeature
                    ' The scalar IDs are shared across iterations, so each is set or reset here
                    ' before the feature's own values are read.
                    iHydroIDFromTraceLayer = pTraceLayerFeature.Value(iHydroID)
                    If iGridIDTrace > -1 Then iGridID = pTraceLayerFeature.Value(iGridIDTrace)
                    pMFeatureToGet.TRACEHYDROID = iHydroIDFromTraceLayer
                    pMFeatureToGet.OmitUp = iOmitUpFromTrace
                    iHydroIDFromSourceLayer = 0
                    iGridCode = 0
                    iNextDownId = 0
                    'get HydroID from source layer
                    If bHasSourceLayer Then
                        Dim pEnumObjects As ISet
                        If pRelationshipClass Is Nothing Then Throw New Exception("No relationship was found between " & pFCTracing.AliasName & " and " & pFCSource.AliasName & ".")
                        ' Only the first related source feature supplies HydroID, GridID,
                        ' NextDownID and OID. If reading NextDownFld fails, NextDownID stays 0.
                        ' With no related feature, the MFeature keeps HydroID 0 and no polygon.
                        pEnumObjects = pRelationshipClass.GetObjectsRelatedToObject(pTraceLayerFeature)
                        If pEnumObjects.Count > 0 Then
                            pSourceFeature = pEnumObjects.Next
                            'Get the source hydro ID from related MFeature
                            iHydroIDFromSourceLayer = pSourceFeature.Value(iHydroIDSource)
                            If iGridIDSource > -1 Then iGridCode = pSourceFeature.Value(iGridIDSource)
                            Try
                                iNextDownId = pSourceFeature.Value(pSourceFeature.Fields.FindField(NextDownFld))
                            Catch ex As Exception
                                strMsg = pSourceFeature.OID
                            End Try
                            pMFeatureToGet.OID = pSourceFeature.OID
                            ' A single related feature gives its shape copy directly, while
                            ' several related features are unioned into one polygon. The first
                            ' spatial reference seen is kept in pSpatRef for all later geometry
                            ' bags.
                            If pEnumObjects.Count = 1 Then
                                If Not pSourceFeature.Shape Is Nothing Then
                                    ' ShapeCopy gives a geometry separate from the feature, so
                                    ' later changes to the MFeature polygon do not touch the
                                    ' source row.
                                    pMFeatureToGet.Polygon = pSourceFeature.ShapeCopy
                                    If pSpatRef Is Nothing Then pSpatRef = pMFeatureToGet.Polygon.SpatialReference
                                End If
                            Else
                                pGeoCol = Nothing
                                pGeometryBag = New GeometryBag
                                If Not pSourceFeature.Shape Is Nothing Then
                                    If pSpatRef Is Nothing Then pSpatRef = pSourceFeature.ShapeCopy.SpatialReference
                                End If
                                pGeometryBag.SpatialReference = pSpatRef

                                pGeoCol = pGeometryBag
                                ' Each related shape copy goes into the bag until the set runs
                                ' out, so the union covers every source polygon linked to this
                                ' tracing feature.
                                While Not pSourceFeature Is Nothing
                                    pGeoCol.AddGeometry(pSourceFeature.ShapeCopy)
                                    pSourceFeature = pEnumObjects.Next
                                End While
                                'Construct Union
                                If pGeoCol.GeometryCount > 0 Then
                                    pEnumGeom = pGeometryBag
                                    'create topological operator object
                                    pTopologicalOperator = New Polygon
                                    pTopologicalOperator.ConstructUnion(pEnumGeom)
                                    pGeom = pTopologicalOperator
                                    pMFeatureToGet.Polygon = pGeom
                                End If
                            End If
                        End If
                    Else
                        ' With no separate source layer, the tracing feature's own shape, HydroID,
                        ' GridID, OID and NextDownFld value are used. A failed NextDownFld read
                        ' leaves 0.
                        pMFeatureToGet.Polygon = pTraceLayerFeature.Shape
                        iHydroIDFromSourceLayer = iHydroIDFromTraceLayer
                        Try
                            iNextDownId = pTraceLayerFeature.Value(iNextDownIDIndex)
                        Catch
                            strMsg = pTraceLayerFeature.OID
                        End Try
                        iGridCode = iGridID
                        pMFeatureToGet.OID = pTraceLayerFeature.OID
                    End If
                    pMFeatureToGet.TRACEHYDROID = iHydroIDFromTraceLayer
                    pMFeatureToGet.HYDROID = iHydroIDFromSourceLayer
                    pMFeatureToGet.GRIDID = iGridCode
                    ' The attribute NextDownID is the first entry in the list; table links can add
                    ' more later in this iteration.
                    pMFeatureToGet.NextDownIDs.Add(iNextDownId)
                    pMFeatureToGet.IsDone = False
                    ' This counts the tracing features that drain into this one, which is the
                    ' number of its direct upstreams. The NextDownFld field is used here.
                    pQueryFilter.WhereClause = NextDownFld & "=" & iHydroIDFromTraceLayer
                    ' With NextDownFld set to NextDownID and HydroID 123, the filter reads
                    ' NextDownID=123, and the count is the number of direct upstreams in the
                    ' tracing layer.
                    Dim nCount As Integer = pFCTracing.FeatureCount(pQueryFilter)
                    ' Features with no upstream in the tracing layer, or marked OmitUp 1, are
                    ' candidates to finish in this scan without waiting for anything.
                    If nCount = 0 Or iOmitUpFromTrace = 1 Then
                        bOmitPolygon = False
                        ' A candidate is still queued when the flow statistics table names it as
                        ' some row's NextDownID and it is not marked OmitUp, since it then has
                        ' upstreams by the table. Every other candidate finishes here.
                        If bHasInstreamNextDownIDInTraceLayer Then
                            If iOmitUpFromTrace = 0 Then
                                strMsgNotDone = CStr(dcUpStreamIDsFromInput.GetValueString(CStr(pMFeatureToGet.TRACEHYDROID), ""))
                                If strMsgNotDone <> "" Then
                                    dcNotDoneTraceFeatures.Add(pMFeatureToGet, CStr(pMFeatureToGet.TRACEHYDROID))
                                    bOmitPolygon = False
                                Else
                                    bOmitPolygon = True
                                End If
                            Else
                                bOmitPolygon = True
                            End If
                        Else
                            bOmitPolygon = True
                        End If

                        ' A finished candidate gets order 1 and goes straight into
                        ' dcDoneTraceFeatures. Only in merge mode is a target row written for it,
                        ' carrying its own polygon and no river order value. In adjoint mode it
                        ' gets no target row.
                        If bOmitPolygon Then
                            Dim pTargetTable As ITable
                            If bMergeShape Then
                                pFeatureRiverOrder = pFCTarget.CreateFeature
                                pFeatureRiverOrder.Value(iTargetFeatureIDFieldIndex) = pMFeatureToGet.HYDROID
                                If iTargetGridIDFieldIndex > -1 Then
                                    pFeatureRiverOrder.Value(iTargetGridIDFieldIndex) = pMFeatureToGet.GRIDID
                                End If
                                pFeatureRiverOrder.Shape = pMFeatureToGet.Polygon
                                pFeatureRiverOrder.Store()
                            End If
                            nNoFeatureProcessed += 1
                            pMFeatureToGet.IsDone = True
                            'put into dcDoneTraceFeatures
                            pMFeatureToGet.Order = 1
                            dcDoneTraceFeatures.Add(pMFeatureToGet, CStr(pMFeatureToGet.TRACEHYDROID))
                            nDoneFeatures += 1
                            ' Every 50th finished headwater sends a progress line to the
                            ' geoprocessing messages.
                            If nDoneFeatures Mod 50 = 0 Then
                                strMsg = "Pass " & nPasses & " Processing " & nDoneFeatures & " of " & nTraceLayerFeatureCount & "."
                                Call ApConfig.ShowMsgGP(messages, strMsg, False, False, Nothing, ApConfig.AppDebugLevel)
                            End If
                        End If
                    Else
                        'Deal with merge
                        Try
                            'Get Upstream features and put into flow statistics table
                            pFeatureCursor = pFCTracing.Search(pQueryFilter, False)
                            pFeature = pFeatureCursor.NextFeature
                            While Not pFeature Is Nothing
                                iHydroIDFromTraceLayer = pFeature.Value(iHydroID)
                                pMFeatureToGet.UpStreamIDs.Add(iHydroIDFromTraceLayer)
                                pFeature = pFeatureCursor.NextFeature
                            End While
                        Catch ex As Exception
                            If Not messages Is Nothing Then
                                messages.AddMessage("Error1 " & ex.ToString)
                            End If
                        Finally
                            If Not pFeatureCursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                                pFeatureCursor = Nothing
                            End If
                        End Try
                        ' The queue key matches the key used in dcDoneTraceFeatures, so the same
                        ' text answers whether this feature has finished.
                        dcNotDoneTraceFeatures.Add(pMFeatureToGet, CStr(pMFeatureToGet.TRACEHYDROID))

                    End If
                    'Replace Upstream IDs using source object if available
                    If bHasInstreamNextDownIDInTraceLayer Then
                        strMsgNotDone = CStr(dcNextDownIDsFromInput.GetValueString(CStr(pMFeatureToGet.TRACEHYDROID), ""))
                        j = 0
                        Dim strHydroIDs() As String
                        If strMsgNotDone <> "" Then
                            strHydroIDs = strMsgNotDone.Split(","c)
                            While Not j = strHydroIDs.Length
                                strMsgNotDone = strHydroIDs(j)
                                pMFeatureToGet.UpStreamIDs.Add(CInt(strMsgNotDone))
                                j = j + 1
                            End While
                        End If
                        strMsgNotDone = CStr(dcSourceFeature.GetValueString(CStr(pMFeatureToGet.TRACEHYDROID), ""))
                        j = 0
                        If strMsgNotDone <> "" Then
                            strHydroIDs = strMsgNotDone.Split(","c)
                            While Not j = strHydroIDs.Length
                                strMsgNotDone = strHydroIDs(j)
                                pMFeatureToGet.NextDownIDs.Add(CInt(strMsgNotDone))
                                j = j + 1
                            End While
                        End If
                    End If
                    pTraceLayerFeature = pTraceLayerFeatureCursor.NextFeature
                    ' DoEvents keeps the host window responsive during a long scan.
                    System.Windows.Forms.Application.DoEvents()
                End While
                ' Reaching this point marks the scan as successful, so the Finally closes the edit
                ' session with False. The Catch path leaves the flag False, so the close passes
                ' True.
                bStopProcessingNextDownID = True

            Catch ex As Exception
                If Not messages Is Nothing Then
                    messages.AddMessage("Error " & ex.ToString)
                End If

                ' An exception in the first pass ends the method. The edit session is
                ' closed in Finally, and the exception is passed to the outer handler.
                bStopProcessingNextDownID = False
                Call ApConfigBasic.write2Log("MergeShapeWK_ND,-568 " & ex.ToString, False)
                Throw
            Finally
                If Not pTraceLayerFeatureCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pTraceLayerFeatureCursor)
                    pTraceLayerFeatureCursor = Nothing
                End If
                If Not pQueryFilter Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                    pQueryFilter = Nothing
                End If
                If Not pTraceLayerFeature Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pTraceLayerFeature)
                    pTraceLayerFeature = Nothing
                End If
                If Not pFeature Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                    pFeature = Nothing
                End If
                If Not pFeatureRiverOrder Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureRiverOrder)
                    pFeatureRiverOrder = Nothing
                End If
                pGPUtilities2.CleanupEditSession(Not bStopProcessingNextDownID)
                strMsgNotDone = ApConfigBasic.GetDSMsg(timeFuncStart, -1, 10000000, "0.0", "s")
                strMsgDone = ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.0", "s")
                ' The pass summary goes to the geoprocessing messages when they exist, otherwise
                ' to the progress manager, and always to the log.
                strMsg = "Pass " & nPasses & " Done:NotDone=" _
                                & dcDoneTraceFeatures.Count & ":" _
                                & dcNotDoneTraceFeatures.Count & ". dt=" _
                                & strMsgDone & " dtTotal=" & strMsgNotDone
                If Not messages Is Nothing Then
                    messages.AddMessage("Pass " & nPasses & ": " & dcDoneTraceFeatures.Count & " features processed, " _
                              & dcNotDoneTraceFeatures.Count & " remaining. dt=" _
                              & strMsgDone & " dtTotal=" & strMsgNotDone)
                Else
                    pApProgMgr.SetMsg(strMsg)
                End If
                Call ApConfigBasic.write2Log(strMsg, False)
            End Try
            If Not pStepProg Is Nothing Then
                pStepProg.Message = ""
                pStepProg.Hide()
            End If
            ' A cancel during the scan stops here, after the edit session has been closed and the
            ' pass summary written.
            If bolStoppOnValueProcessed Then GoTo gpError
            lgDone = 1

            strMsgNotDone = "PolysNotDone:"

            ' A new edit session opens for the target writes made by the merge passes.
            pGPUtilities2.SetupEditSession(pFCTarget)
            bStopProcessingNextDownID = False
            strMsgDone = ApConfigBasic.GetDSMsg(timeFuncStart, -1, 10000000, "0.0", "s")
            Dim nLastCount As Integer = dcDoneTraceFeatures.Count
            ' nCountEQ keeps the done count from the previous pass. lNoFCounter counts consecutive
            ' passes in which that count did not change.
            Dim nCountEQ As Integer = nLastCount
            Dim lNoFCounter As Integer = 0
            ' Each pass walks the whole queue and takes any feature whose upstreams are finished.
            ' Finished features enter dcDoneTraceFeatures immediately, so a feature can rely on
            ' upstreams that finished earlier in the same pass.
            While Not bStopProcessingNextDownID
                timeFuncStart2 = Date.Now.Ticks
                nZeroFeatureLoops = 0
                nPasses += 1
                nDebugID = nPasses Mod 9
                dcPassDoneFeatures = New dCollection
                nDebugID = 0
                For Each pMFeatureRiverOrderToGet In dcNotDoneTraceFeatures
                    System.Windows.Forms.Application.DoEvents()
                    If Not trackCancel Is Nothing Then
                        If Not trackCancel.Continue Then
                            bolStoppOnValueProcessed = True
                            ' Exit While leaves both the For Each and the pass loop at once. It
                            ' skips the queue cleanup and reaches the cancel check after the loop.
                            Exit While
                        End If
                    End If
                    nZeroFeatureLoops += 1

                    iHydroIDFromSourceLayer = pMFeatureRiverOrderToGet.HYDROID
                    iHydroIDFromTraceLayer = pMFeatureRiverOrderToGet.TRACEHYDROID
                    ' Features already finished are skipped. They stay in the queue only until the
                    ' end of the pass in which they finished.
                    pMFeatureToGet = dcDoneTraceFeatures.GetValue(CStr(iHydroIDFromTraceLayer))
                    If pMFeatureToGet Is Nothing Then
                        If pMFeatureRiverOrderToGet.IsDone = False Then
                            dcStaticSourceFeature = New dCollection
                            Try
                                ' We either get two return values.
                                '   1)  There are no upstreams.  Return the current feature OR
                                '   2)  There is at least one upstream. Return all features that have not been processed yet.
                                '       If there is only one up stream and that stream is not done, we flag to not process the current feature yet.
                                '       If there is more than one up stream and ALL up stream features have a next down ID,
                                '       then process the current feature.
                                strUpstream = New List(Of String)
                                ' A queued feature with no upstream IDs leaves
                                ' dcStaticSourceFeature empty, so the test that follows never
                                ' takes it and it stays queued to the end of the run.
                                If pMFeatureRiverOrderToGet.UpStreamIDs.Count > 0 Then
                                    Dim bAllUSFromSourceValid As Boolean = True
                                    bAllUSFromTraceLayerValid = True
                                    Dim bCheckNextDown As Boolean = True
                                    Dim iUSId As Integer
                                    ' The loop stops at the first upstream that is not yet
                                    ' finished. Finished upstreams are collected in
                                    ' dcStaticSourceFeature for the union, and their IDs go into
                                    ' strUpstream for release afterward.
                                    For Each iUSId In pMFeatureRiverOrderToGet.UpStreamIDs
                                        pMFeatureToGet = dcDoneTraceFeatures.GetValue(CStr(iUSId))
                                        If pMFeatureToGet Is Nothing Then
                                            bAllUSFromTraceLayerValid = False
                                            Exit For
                                        Else
                                            dcStaticSourceFeature.Add(pMFeatureToGet, CStr(pMFeatureToGet.TRACEHYDROID))
                                            strUpstream.Add(CStr(pMFeatureToGet.TRACEHYDROID))
                                            ' For the first finished upstream that drains into
                                            ' several features, each of its other downstream
                                            ' features must already be done. If upstream 10 drains
                                            ' to 30 and 40, processing 30 needs 40 in
                                            ' dcDoneTraceFeatures.
                                            If pMFeatureToGet.NextDownIDs.Count > 1 Then
                                                If bCheckNextDown Then
                                                    bCheckNextDown = False
                                                    For Each iInt In pMFeatureToGet.NextDownIDs
                                                        If iInt <> pMFeatureRiverOrderToGet.TRACEHYDROID Then
                                                            pMFeature = dcDoneTraceFeatures.GetValue(CStr(iInt))
                                                            If pMFeature Is Nothing Then
                                                                bAllUSFromSourceValid = False
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                        'Looping thru upstream
                                    Next
                                    ' A failed downstream check only empties strUpstream, so no
                                    ' upstream polygons are released afterward. Whether the
                                    ' feature is processed is decided by bAllUSFromTraceLayerValid
                                    ' and the size of dcStaticSourceFeature.
                                    If Not bAllUSFromSourceValid Or Not bAllUSFromTraceLayerValid Then
                                        strUpstream.Clear()
                                    End If
                                End If
                            Catch ex As Exception
                                If Not messages Is Nothing Then
                                    messages.AddMessage("Error2 " & ex.ToString)
                                End If
                                Call ApConfigBasic.write2Log("MergeShapeWK,-647: " & ex.ToString, False)
                            Finally
                                If Not pFeatureCursor Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pFeatureCursor)
                                    pFeatureCursor = Nothing
                                    pGeoCol = Nothing
                                    System.GC.Collect()
                                    System.GC.WaitForPendingFinalizers()
                                End If
                                If dcStaticSourceFeature.Count > 1 Then
                                End If
                            End Try
                            ' The feature finishes when every upstream is done. In merge mode it
                            ' joins the set, so its own polygon is part of the union. In adjoint
                            ' mode only the upstream polygons are unioned.
                            If bAllUSFromTraceLayerValid And dcStaticSourceFeature.Count > 0 Then
                                'Create the union and save the  geometry to the shape file
                                If bMergeShape Then
                                    dcStaticSourceFeature.Add(pMFeatureRiverOrderToGet, CStr(pMFeatureRiverOrderToGet.TRACEHYDROID))
                                End If

                                pMFeatureRiverOrderToGet.IsDone = True

                                ' With a source layer, pSpatRef was fixed during the scan;
                                ' otherwise it comes from this feature's polygon.
                                If bHasSourceLayer = False Then
                                    pSpatRef = pMFeatureRiverOrderToGet.Polygon.SpatialReference
                                End If
                                pBag = New GeometryBag
                                pBag.SpatialReference = pSpatRef
                                pGeoCol = pBag
                                ' lgOrder starts at -1 and rises to the highest Order in the set,
                                ' and the new order is one more. Upstreams with orders 1 and 3
                                ' give this feature order 4.
                                lgOrder = -1
                                'Load the geometry collection
                                For Each pMFeature In dcStaticSourceFeature
                                    ' Polygons are added only when this feature is not OmitUp. An
                                    ' upstream whose polygon was already released adds nothing,
                                    ' which happens when one upstream feeds more than one finished
                                    ' downstream feature.
                                    If pMFeatureRiverOrderToGet.OmitUp = 0 Then
                                        If Not pMFeature.Polygon Is Nothing Then
                                            pGeoCol.AddGeometry(pMFeature.Polygon)
                                        End If
                                    End If
                                    If lgOrder < pMFeature.Order Then
                                        lgOrder = pMFeature.Order
                                    End If
                                    pMFeature.IsDone = True
                                Next


                                pMFeatureRiverOrderToGet.Order = lgOrder + 1
                                Dim strErrMsg = ""
                                If Not pGeoCol Is Nothing Then
                                    If pGeoCol.GeometryCount >= 1 Then
                                        pEnumGeom = pBag
                                        Try
                                            'Construct Union
                                            'create topological operator object
                                            pTopologicalOperator = New Polygon
                                            ' ConstructUnion merges the whole bag into one
                                            ' polygon. If it throws, the HydroIDs involved are
                                            ' logged and Try2MergePolygons is tried on the same
                                            ' set.
                                            pTopologicalOperator.ConstructUnion(pEnumGeom)
                                            pGeom = pTopologicalOperator
                                        Catch ex As Exception
                                            If Not messages Is Nothing Then
                                                messages.AddMessage("Error3 " & ex.ToString)
                                            End If
                                            Try
                                                strErrMsg = ""
                                                For Each pMFeature In dcStaticSourceFeature
                                                    If strErrMsg = "" Then
                                                        strErrMsg = CStr(pMFeature.HYDROID)
                                                    Else
                                                        strErrMsg = strErrMsg & ", " & CStr(pMFeature.HYDROID)
                                                    End If
                                                Next
                                                Call ApConfigBasic.write2Log("Err:- HID=" & CStr(iHydroIDFromTraceLayer) & " HIDs=" & strErrMsg, False)
                                                pGeom = Try2MergePolygons(dcStaticSourceFeature)
                                            Catch exError As Exception
                                                Call ApConfig.Write2Log("MergeShape: -5062" & exError.ToString, False, -1, True, "", Nothing)
                                            End Try
                                        End Try
                                    End If
                                End If
                                ' One target row is written per finished feature. It carries the
                                ' river order, set by field name, and FeatureIDFLD taken from the
                                ' source HydroID. GridID is written when the target has that
                                ' field.
                                pFeatureRiverOrder = pFCTarget.CreateFeature

                                pApProgMgr.pUtils.SetValue(pFeatureRiverOrder, FN_RIVERORDER, pMFeatureRiverOrderToGet.Order)
                                pFeatureRiverOrder.Value(iTargetFeatureIDFieldIndex) = pMFeatureRiverOrderToGet.HYDROID
                                If iTargetGridIDFieldIndex > -1 Then
                                    pFeatureRiverOrder.Value(iTargetGridIDFieldIndex) = pMFeatureRiverOrderToGet.GRIDID
                                End If

                                pFeatureRiverOrder.Shape = pGeom
                                pFeatureRiverOrder.Store()
                                ' The feature's polygon becomes what downstream features will
                                ' union. In merge mode that is the stored union, which already
                                ' contains its own area. In adjoint mode the stored shape holds
                                ' only upstream area, and the feature's own polygon is merged with
                                ' it for later use.
                                If bMergeShape Then
                                    pMFeatureRiverOrderToGet.Polygon = pGeom
                                Else
                                    'Add the new aggregate feature
                                    pPolygon = pMFeatureRiverOrderToGet.Polygon
                                    Dim pListPolygons As New List(Of IPolygon)
                                    pListPolygons.Add(pGeom)
                                    pListPolygons.Add(pPolygon)
                                    pPolygon = Try2MergePolygons(pListPolygons)
                                    pMFeatureRiverOrderToGet.Polygon = pPolygon
                                End If
                                dcPassDoneFeatures.Add(pMFeatureRiverOrderToGet, CStr(pMFeatureRiverOrderToGet.TRACEHYDROID))
                                ' Adding the feature to dcDoneTraceFeatures at once lets features
                                ' later in the same pass see it as finished.
                                dcDoneTraceFeatures.Add(pMFeatureRiverOrderToGet, CStr(pMFeatureRiverOrderToGet.TRACEHYDROID))
                                dcStaticSourceFeature = Nothing
                                ' Absorbed upstream polygons are dropped to limit memory, since
                                ' their area now lives in this feature's polygon.
                                For Each iUSId In strUpstream
                                    pMFeatureToGet = dcDoneTraceFeatures.GetValue(iUSId)
                                    pMFeatureToGet.Polygon = Nothing
                                Next
                                lgDone = lgDone + 1

                                pTopologicalOperator = Nothing
                                pGeom = Nothing
                                pEnumGeom = Nothing
                                pBag = Nothing
                            End If
                        End If
                    End If
                Next
                'remove from not do feature
                nDebugID = 0
                ' Finished features are removed from the queue only after the For Each, so the
                ' collection being enumerated is not changed while the loop runs over it.
                For Each pMFeatureToGet In dcPassDoneFeatures
                    nDebugID += 1
                    bFoundRelationShip = dcNotDoneTraceFeatures.RemoveByKey(CStr(pMFeatureToGet.TRACEHYDROID))
                Next

                ' If the done count stays at 120 from one pass to the next, lNoFCounter becomes 1.
                ' Six unchanged passes in a row push it past 5 and end the loop.
                nLastCount = dcDoneTraceFeatures.Count
                If nLastCount <> nCountEQ Then
                    nCountEQ = nLastCount
                    lNoFCounter = 0
                Else
                    lNoFCounter += 1
                    If Not messages Is Nothing Then
                        messages.AddMessage("Zero feature is processed on this loop: nNoFeatureProcessed=" & CStr(lNoFCounter))
                    End If
                End If

                ' The loop ends once the pass number, which counts the scan as pass 1, exceeds
                ' iMaxLoops, or when the queue is empty, or after a stall. Features still queued
                ' are reported afterward.
                If nPasses > iMaxLoops Or dcNotDoneTraceFeatures.Count = 0 Or lNoFCounter > 5 Then 'End of the loop
                    bStopProcessingNextDownID = True
                End If

                strMsg = ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.0", "s")
                strMsgDone = ApConfigBasic.GetDSMsg(timeFuncStart, -1, 10000000, "0.0", "s")
                If Not messages Is Nothing Then
                    messages.AddMessage("Pass " & nPasses & ": " & dcDoneTraceFeatures.Count & " features processed, " _
                              & dcNotDoneTraceFeatures.Count & " remaining. dt=" _
                              & strMsg & " dtTotal=" & strMsgDone)
                End If

            End While
            'Output Records that are not done
            If bolStoppOnValueProcessed Then GoTo gpError
            ' A cancel from the passes skips this close and the summary. The outer Finally still
            ' runs on the way to gpError.
            pGPUtilities2.CleanupEditSession(False)

            strOutputMsg = "Accumulate shapes completed successfully." & vbCrLf & _
                "Start: " & dtStart.ToString & " End: " & Date.Now & vbCrLf

            strOutputMsg = strOutputMsg & vbCrLf & "Number of features processed: " & nTraceLayerFeatureCount
            strOutputMsg = strOutputMsg & vbCrLf & "Number of loops: " & nPasses
            strOutputMsg = strOutputMsg & vbCrLf & "Traced Layer: " & pFCTracing.AliasName & vbCrLf & "Source Layer:" & pFCSource.AliasName & vbCrLf & "Target Layer:" & pFCTarget.AliasName
            ' Features left in the queue are those whose upstreams never all finished.
            strOutputMsg = strOutputMsg & vbCrLf & "Number of source features not aggregated: " & dcNotDoneTraceFeatures.Count
            strOutputMsg = strOutputMsg & vbCrLf & "Total merge processing Time: " & ApConfigBasic.GetDSMsg(timeFuncStart, -1, 10000000, "0.0", "s") & " " & Format(ApConfigBasic.GetDS(timeFuncStart, -1, 10000000) / 3600, "0.000") & " hrs."
            If Not messages Is Nothing Then
                messages.AddMessage(strOutputMsg)
            End If
            If dcNotDoneTraceFeatures.Count > 0 Then
                strMsg = "Inspect the following features PolygonLayer=" & pFCSource.AliasName & ".HYDROID," _
                               & pFCSource.AliasName & ".OID, " _
                               & pFCTracing.AliasName & ".HydroID (as TracingLayerHydroID)"
                ' Each line lists the source HydroID, the OID and the tracing HydroID, so
                ' unfinished features can be found in both layers.
                For Each pMFeatureRiverOrderToGet In dcNotDoneTraceFeatures
                    strMsg = strMsg & vbCrLf & pMFeatureRiverOrderToGet.HYDROID & "," _
                                   & pMFeatureRiverOrderToGet.OID & "," _
                                   & pMFeatureRiverOrderToGet.TRACEHYDROID
                Next
                If Not messages Is Nothing Then
                    messages.AddMessage(strMsg)
                End If
            End If

            ' River orders are written back only when asked, and only if the source layer has an
            ' FN_RIVERORDER field. The edit session on the source opens before that field check.
            If bSaveRiverOrder = True Then
                'Save river order to source table if it has river order field initialized
                pFeatureClass = pFCSource
                pDataset = pFeatureClass
                pGPUtilities2.SetupEditSession(pFeatureClass)
                Dim iIndexRiverOrder2 = pFeatureClass.Fields.FindField(FN_RIVERORDER)
                If iIndexRiverOrder2 >= 0 Then

                    If Not messages Is Nothing Then
                        messages.AddMessage("Populating RiverOrder field...")
                    End If
                    lgDeletedCount = 0
                    timeFuncStart2 = Date.Now.Ticks
                    nProcessed2 = 0
                    ' Each finished MFeature updates the row with its stored OID. That is the
                    ' first related source feature's OID, or the tracing feature's OID when the
                    ' two layers are the same. Headwaters carry order 1.
                    For Each pMFeatureRiverOrderToGet In dcDoneTraceFeatures
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                ' A cancel here ends only this loop; the summary is still
                                ' completed and returned.
                                bolStoppOnValueProcessed = True
                                Exit For
                            End If
                        End If
                        nProcessed2 += 1

                        ' A failed row update is reported, and the loop moves on to the next
                        ' feature.
                        Try
                            pRow = pFCSource.GetFeature(pMFeatureRiverOrderToGet.OID)
                            pRow.Value(iIndexRiverOrder2) = pMFeatureRiverOrderToGet.Order
                            pRow.Store()
                        Catch ex As Exception
                            If Not messages Is Nothing Then
                                messages.AddMessage("Error6 " & ex.ToString)
                            End If
                        End Try
                        ' lgDeletedCount counts every update attempt, successful or not.
                        lgDeletedCount = lgDeletedCount + 1
                    Next
                    strOutputMsg = strOutputMsg & vbCrLf & "Update river order time: " & ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.0", "s")
                    If Not messages Is Nothing Then
                        messages.AddMessage("Update river order completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(timeFuncStart2, -1, 10000000, "0.0", "s") & ")")
                    End If

                End If

            End If

            strOutputMsg = strOutputMsg & vbCrLf & "Total Processing time: " & ApConfigBasic.GetDSMsg(timeFuncStart, -1, 10000000, "0.0", "s") & " " & Format(ApConfigBasic.GetDS(timeFuncStart, -1, 10000000) / 3600, "0.000") & " hrs."

            Call ApConfig.Write2Log(strOutputMsg, False, -1, True, "", Nothing)
            If Not messages Is Nothing Then
                If ApFramework.ApConfigBasic.LogFileOpened = True Then
                    messages.AddMessage("See log file at: " & ApFramework.ApConfigBasic.LogFileName)
                End If
            End If
            ' lgDone 0 marks success, so the outer Finally closes the session with False. The
            ' Catch sets -1, so the close passes True.
            lgDone = 0
            bStopProcessingNextDownID = True
        Catch ex As Exception
            If Not messages Is Nothing Then
                messages.AddWarning("Error4 " & ex.ToString)
            End If
            lgDone = -1
            Call ApConfigBasic.write2Log("MergeShape,-5014" & ex.ToString, False, timeFuncStart)
            bStopProcessingNextDownID = False
            Throw
        Finally
            pGPUtilities2.CleanupEditSession(lgDone = -1)
            If Not pRow Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
            ' Bit 1 of ProgDebugLevel adds a timing line for the whole method to the log.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Call ApConfigBasic.write2Log(cSubName, False, timeFuncStart)
            End If
            ' A forced collection helps release COM wrappers left from the many cursors and
            ' features used above.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
gpError:
        ' Normal completion and every cancel jump arrive here. After a cancel, the return holds
        ' whatever strOutputMsg held last, which can be Nothing or a progress line.
        Return strOutputMsg
    End Function

#End Region
End Class
