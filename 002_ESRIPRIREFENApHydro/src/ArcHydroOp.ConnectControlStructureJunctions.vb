' Connects control-structure junctions in a hydro geometric network by adding new "Linear
' Structure" edges and end junctions, after which it sets the new edges' flow direction and
' assigns HydroIDs. It selects junctions whose hydraulic type is a key of junctionConnectionHash
' and whose include-connect value is 1, traces each one downstream over edges whose hydraulic type
' is a key of edgeConnectionHash, and sorts the junctions it reaches into start and target
' terminals by their catchments. From each terminal a cost path is run over the flow direction
' grid, cut back to the drainage line of the same catchment when one exists, and written as an
' edge, with a junction at its end unless one already sits at that rounded point. A first edit
' session inserts the features and a second connects them to the network. AssignHydroID then runs
' on both classes, and the user's junction selection is put back.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns a status string: a success text, a cancel or no-network text (also placed in
    ''' exMessage), or the exception text on failure. junctionConnectionHash and edgeConnectionHash
    ''' are read only for their keys, which are hydraulic-type values. debug is not read.
    ''' </summary>
    Public Shared Function ConnectControlStructureJunctions(apLayers As ApLayers, junctionConnectionHash As Hashtable, edgeConnectionHash As Hashtable, debug As Integer, ByRef trackcancel As ITrackCancel, _
                                                ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pJunctionCursor As IFeatureCursor
        Dim pEdgeCursor As IFeatureCursor
        Dim pCatchmentCursor As IFeatureCursor
        Dim pJunctionNetwork As IGeometricNetwork
        Dim pUNwk As IUtilityNetwork

        Dim includeConnectField As ApField

        Dim junctionEnabledField, junctionAnciRoleField, junctionftypeField, junctiontypeField, junctionSchemaroleField As ApField
        Dim junctionPlacementField, junctionHydraulicTypeField, junctionNextDownIDField, junctionISPreferredField As ApField
        Dim catchment As ApLayer

        'drainagelayer stuff
        Dim drainFC As IFeatureClass
        Dim drainHydroIDField As ApField
        Dim drainTraceApField As ApField

        'catchment stuff
        Dim catchmentFeatureClass As IFeatureClass
        Dim catchmentHydroIDField, catchmentJunctionIDField As ApField
        Dim apEdgeLayer, apJunctionLayer, drainageLineLayer As ApLayer

        Dim edgeFeatureClass As IFeatureClass
        Dim edgeHydroIDField, edgeFlowDirField, edgeFTypeField, EdgeTypeField, edgeEnabledField, edgeDrainIDField, _
            edgePlacementField, edgetypeDescField, edgeHydraulicTypeField, edgeNextDownIDField, edgeISPreferredField As ApField

        'junctions fields
        Dim junctionFeatureClass As IFeatureClass
        Dim junctionFeature As IFeature
        Dim tracedJunctionFeature As IFeature
        Dim totalSelectedSize As Long

        'raster stuff
        Dim flowDirGrid As IGeoDataset
        Dim lastDistanceGrid As String
        Dim mycellSize As Double

        Dim newFeature As IFeature

        ' Junction ObjectIDs already reached by an earlier downstream trace, so that a junction
        ' already covered by a trace is not used again as a starting point.
        Dim junctionOIDEIDPair, junctionOIDDrainIDPair As Hashtable
        ' Holds edges whose hydraulic type is not a key of edgeConnectionHash, or is null. Traces
        ' given this barrier can only move along the listed edge types.
        Dim junctionExcludeBarrier As ISelectionSetBarriers
        ' Holds edges whose hydraulic type is a key of edgeConnectionHash. The upstream terminal
        ' test is given this barrier so that it moves only along the other edge types.
        Dim junctionIncludeBarrier As ISelectionSetBarriers

        Dim junctionCnt As Long

        Dim tmpJunctionPt, tmpTargetPt As IPoint
        Dim pSpatialFilter As ISpatialFilter
        Dim userClick As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim junctionSelection As ISelectionSet
        Dim originalSelection As ISelectionSet
        Dim junctionQueryFilter As IQueryFilter
        Dim edgeQueryFilter As IQueryFilter
        ' Selected junction features keyed by CLng(OID). They are cached before any insert cursor
        ' opens, so the read cursor can be released first.
        Dim junctionOIDtofeature As New Hashtable
        Dim junctionRowBuffer As IFeatureBuffer
        Dim edgeRowBuffer As IFeatureBuffer
        Dim totalJunctionCntInserted As Long = 0

        Dim JunctionDistanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim selectedPts As IPointCollection
        Dim returnGeometries As IGeometryCollection
        Dim junctionIndexHydroID As Long
        Dim junctionElementHydroID As Object
        Dim junctionID As Long

        Dim catchmentFeature As IFeature
        Dim searchFlag As Boolean

        Dim tmpStartCatchmentID, tmpTargetCatchmentID As Long
        ' Each pair of lists is filled in step: junctionFeatureArray[i] goes with
        ' terminalIDArray[i], and tmpTargetPointArray[i] goes with catchmentPolygonIDArray[i].
        ' Both ID lists hold catchment ObjectIDs, not HydroIDs.
        Dim junctionFeatureArray, terminalIDArray, tmpTargetPointArray, catchmentPolygonIDArray As ArrayList

        Dim basekey As Object
        Dim edgeKey As Object
        Dim sComma As String
        Dim legacyStreamPolyline As ICurve
        Dim tmpTraceToEdge As ICurve
        Dim junctionPointCollection As IPointCollection
        Dim targetPointCollection As IPointCollection

        ' Existing and newly added junction locations keyed by "X,Y" text. It stops a second
        ' junction from being inserted at the same rounded point.
        Dim pPointHash As Dictionary(Of String, Integer)
        ' Three decimals for the point keys. For example, X 1234.56789 and Y 98.7654 give the key
        ' "1234.568,98.765". The same string is passed to SetPointDict so that both sets of keys
        ' are formatted alike.
        Dim strFormat As String = "0.000"

        ' Set only when a junction passed the start-terminal test and a catchment was found for
        ' it. This stops the same junction from also being tested as a target.
        Dim structureCatchmentFlag As Boolean
        Dim edgeSearchCursor As IFeatureCursor

        Try
            'Get access to functions in IGPUtilities2 that are not in geoprocessor
            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

            apJunctionLayer = apLayers.GetApLayerByTagName("HydroJunction")
            Dim featLayer As IFeatureLayer = apJunctionLayer.pLayer
            junctionFeatureClass = featLayer.FeatureClass
            ' UpdateFieldsIndex must run before the fields are read, so that every .index used
            ' below to read or write rows refers to this feature class.
            apJunctionLayer.Fields.UpdateFieldsIndex(junctionFeatureClass)

            includeConnectField = apJunctionLayer.Fields.GetApFieldByTagName("INCLUDECONNECT_DESC")
            junctionEnabledField = apJunctionLayer.Fields.GetApFieldByTagName("ENABLED")
            junctionAnciRoleField = apJunctionLayer.Fields.GetApFieldByTagName("ANCILLARYROLE")
            junctionftypeField = apJunctionLayer.Fields.GetApFieldByTagName("FTYPE")
            junctiontypeField = apJunctionLayer.Fields.GetApFieldByTagName("JUNCTION_TYPE_DESC")
            junctionSchemaroleField = apJunctionLayer.Fields.GetApFieldByTagName("SCHEMAROLE")
            junctionPlacementField = apJunctionLayer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")
            junctionHydraulicTypeField = apJunctionLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            junctionNextDownIDField = apJunctionLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            junctionISPreferredField = apJunctionLayer.Fields.GetApFieldByTagName("ISPREFERRED")

            ' HydroEdge is the class that receives the new structure edges. Its fields are indexed
            ' the same way as the junction fields.
            apEdgeLayer = apLayers.GetApLayerByTagName("HydroEdge")
            edgeFeatureClass = CType(apEdgeLayer.pLayer, IFeatureLayer).FeatureClass
            apEdgeLayer.Fields.UpdateFieldsIndex(edgeFeatureClass)

            edgeHydroIDField = apEdgeLayer.Fields.GetApFieldByTagName("HYDROID")
            edgeFlowDirField = apEdgeLayer.Fields.GetApFieldByTagName("FLOWDIR")
            edgeFTypeField = apEdgeLayer.Fields.GetApFieldByTagName("FTYPE")
            EdgeTypeField = apEdgeLayer.Fields.GetApFieldByTagName("EDGETYPE")
            edgeEnabledField = apEdgeLayer.Fields.GetApFieldByTagName("ENABLED")
            edgeDrainIDField = apEdgeLayer.Fields.GetApFieldByTagName("DRAINID")
            edgePlacementField = apEdgeLayer.Fields.GetApFieldByTagName("HYDROEDGE_PLACEMENT_TXT")
            edgetypeDescField = apEdgeLayer.Fields.GetApFieldByTagName("HYDROEDGE_TYPE_DESC")
            edgeHydraulicTypeField = apEdgeLayer.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC")
            edgeNextDownIDField = apEdgeLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            edgeISPreferredField = apEdgeLayer.Fields.GetApFieldByTagName("ISPREFERRED")

            'drainagelayer stuff
            drainageLineLayer = apLayers.GetApLayerByTagName("DrainageLine")
            ' The drainage line layer is optional. Without it, the raw cost paths are written
            ' unchanged, because TraceToLineUsingID is never called.
            If Not drainageLineLayer Is Nothing Then
                drainFC = CType(drainageLineLayer.pLayer, IFeatureLayer).FeatureClass
                drainageLineLayer.Fields.UpdateFieldsIndex(drainFC)

                drainHydroIDField = drainageLineLayer.Fields.GetApFieldByTagName("HYDROID")
                drainTraceApField = drainageLineLayer.Fields.GetApFieldByTagName("DRAINID")
            End If


            'set up catchment stuff
            catchment = apLayers.GetApLayerByTagName("Catchment")
            catchmentFeatureClass = CType(catchment.pLayer, IFeatureLayer).FeatureClass
            catchment.Fields.UpdateFieldsIndex(catchmentFeatureClass)
            catchmentHydroIDField = catchment.Fields.GetApFieldByTagName("HYDROID")
            catchmentJunctionIDField = catchment.Fields.GetApFieldByTagName("JUNCTIONID")

            ' The flow direction raster is later passed to CostPathAsPolyline as both the
            ' cost-distance raster and the backlink raster.
            flowDirGrid = CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster

            mycellSize = ESRI.PRIREFEN.ApHydro.RasterHelper.GetMeanCellSize(CType(flowDirGrid, IRaster), exMessage)
            mycellSize = mycellSize / 100


            ' Builds a SQL IN list from the junction hash keys, quoting each key and doubling any
            ' single quote. For example, keys A and O'B give ('A','O''B'). An empty hash leaves
            ' the text empty.
            Dim keyJunctionID As String = ""
            For Each basekey In junctionConnectionHash.Keys
                If keyJunctionID = "" Then
                    keyJunctionID = "('" & Replace(CStr(basekey), "'", "''") & "'"
                Else
                    keyJunctionID = keyJunctionID & ",'" & Replace(CStr(basekey), "'", "''") & "'"
                End If
            Next

            If keyJunctionID <> "" Then
                keyJunctionID = keyJunctionID & ")"
            End If


            ' Builds the same quoted IN list from the edge hash keys. It drives both edge barrier
            ' sets below.
            Dim keyEdgeID As String = ""
            For Each edgeKey In edgeConnectionHash.Keys
                If keyEdgeID = "" Then
                    keyEdgeID = "('" & Replace(CStr(edgeKey), "'", "''") & "'"
                Else
                    keyEdgeID = keyEdgeID & ",'" & Replace(CStr(edgeKey), "'", "''") & "'"
                End If
            Next
            If keyEdgeID <> "" Then
                keyEdgeID = keyEdgeID & ")"
            End If


            ' The layer's current selection is read here and later restored at the end, after the
            ' query below has replaced the local reference.
            userClick = CType(featLayer, ESRI.ArcGIS.Carto.IFeatureSelection)
            junctionSelection = userClick.SelectionSet


            Dim valString As String

            'covert to string
            If includeConnectField.FieldType = esriFieldType.esriFieldTypeString Then
                valString = "'"
            Else
                valString = ""
            End If

            junctionQueryFilter = New QueryFilter


            ' With example names, the clause reads HYDRAULIC_TYPE_DESC IN ('A','B') AND
            ' INCLUDECONNECT_DESC = 1.
            junctionQueryFilter.WhereClause = junctionHydraulicTypeField.Name & " IN " & keyJunctionID & " AND " & includeConnectField.Name & " = " & valString & "1" & valString
            ' When no junction keys were given, this clause can never be true. The selection is
            ' then empty and no junction is processed.
            If keyJunctionID = "" Then junctionQueryFilter.WhereClause = junctionHydraulicTypeField.Name & " IS NULL AND " & junctionHydraulicTypeField.Name & " IS NOT NULL"

            originalSelection = junctionSelection
            ' With no user selection the whole junction class is queried. Otherwise the query only
            ' narrows the features the user already selected.
            If junctionSelection.Count = 0 Then
                junctionSelection = junctionFeatureClass.Select(junctionQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            Else
                junctionSelection = junctionSelection.Select(junctionQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            totalSelectedSize = junctionSelection.Count

            Dim pStepProg As IStepProgressor
            ' trackcancel is cast to IStepProgressor where it supports that interface. A failed
            ' cast is ignored, which leaves pStepProg Nothing, and all progress updates are then
            ' skipped.
            Try

                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch ex As Exception
            End Try

            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = CInt(totalSelectedSize * 2)
                pStepProg.StepValue = 1
                pStepProg.Message = "Connecting control structure junctions to spiderweb..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Connecting control structure junctions to spiderweb. Processing " & totalSelectedSize & " junction(s)...")
            End If
            ' The cursor is non-recycling, so each feature returned is a separate object that
            ' stays valid after being stored in junctionOIDtofeature.
            junctionSelection.Search(Nothing, False, pJunctionCursor)

            junctionFeature = pJunctionCursor.NextFeature

            junctionOIDEIDPair = New Hashtable
            JunctionDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp

            ' Called with the flow direction grid before any CostPathAsPolyline call on
            ' JunctionDistanceOp.
            RasterHelper.SetNewDefaultEnvironment(flowDirGrid, lastDistanceGrid, Nothing)

            junctionOIDtofeature = New Hashtable
            Do While Not junctionFeature Is Nothing

                junctionOIDtofeature.Add(CLng(junctionFeature.OID), junctionFeature)
                junctionFeature = pJunctionCursor.NextFeature
            Loop

            If Not pJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If

            ' Built with the same "0.000" format used for sComma, so the existing junction
            ' locations can be compared directly against new end points.
            pPointHash = GDBHelper.SetPointDict(junctionFeatureClass, 0, Nothing, Nothing, exMessage, "", strFormat)
            junctionExcludeBarrier = New SelectionSetBarriers
            junctionIncludeBarrier = New SelectionSetBarriers

            edgeQueryFilter = New QueryFilter
            ' An empty where clause selects every edge, so with no edge keys every edge becomes a
            ' barrier and the downstream trace cannot move.
            If keyEdgeID = "" Then
                edgeQueryFilter.WhereClause = ""
            Else
                edgeQueryFilter.WhereClause = edgeHydraulicTypeField.Name & " NOT IN " & keyEdgeID & " OR " & edgeHydraulicTypeField.Name & " IS NULL"
            End If
            Dim excludeEIDSelection As ISelectionSet = edgeFeatureClass.Select(edgeQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)

            ' Each selected edge ObjectID is added under the edge class ID. The enumerator is
            ' reset and read exactly Count times.
            Dim ClassID1 As Integer = edgeFeatureClass.FeatureClassID
            Dim eidSelection As IEnumIDs = excludeEIDSelection.IDs
            eidSelection.Reset()
            For m As Long = 1 To excludeEIDSelection.Count
                junctionExcludeBarrier.Add(ClassID1, eidSelection.Next)
            Next

            If Not edgeQueryFilter Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(edgeQueryFilter)
                edgeQueryFilter = Nothing
            End If


            ' Builds the opposite set: the listed edge types. With no edge keys the clause matches
            ' nothing and the include barrier stays empty.
            edgeQueryFilter = New QueryFilter
            If keyEdgeID = "" Then
                edgeQueryFilter.WhereClause = edgeHydraulicTypeField.Name & " IS NULL AND " & edgeHydraulicTypeField.Name & " IS NOT NULL"
            Else
                edgeQueryFilter.WhereClause = edgeHydraulicTypeField.Name & " IN " & keyEdgeID
            End If
            Dim includeEIDSelection As ISelectionSet = edgeFeatureClass.Select(edgeQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)

            ClassID1 = edgeFeatureClass.FeatureClassID
            eidSelection = includeEIDSelection.IDs
            eidSelection.Reset()
            For m As Long = 1 To includeEIDSelection.Count
                junctionIncludeBarrier.Add(ClassID1, eidSelection.Next)
            Next
            If Not edgeQueryFilter Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(edgeQueryFilter)
                edgeQueryFilter = Nothing
            End If


            ' All new edges and junctions are written inside this edit session through buffered
            ' insert cursors. The cursors are flushed every 5000 terminals and again at the end,
            ' before the session is closed.
            pGPUtilities.SetupEditSession(CType(edgeFeatureClass, IClass))
            pJunctionCursor = junctionFeatureClass.Insert(True)
            junctionRowBuffer = junctionFeatureClass.CreateFeatureBuffer
            pEdgeCursor = edgeFeatureClass.Insert(True)
            edgeRowBuffer = edgeFeatureClass.CreateFeatureBuffer

            ' The junctions are visited in Hashtable key order, not in ObjectID order.
            ' junctionIndexHydroID holds the junction's OID, which is later stored as the value in
            ' pPointHash.
            For Each junctionIndexHydroID In junctionOIDtofeature.Keys

                junctionFeature = CType(junctionOIDtofeature.Item(junctionIndexHydroID), IFeature)

                ' On cancel, the edit session is closed with True, the value also used on failure,
                ' and the method returns before the flow-direction and HydroID steps.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtilities.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If

                'get the geometric network from the first network feature
                If pJunctionNetwork Is Nothing AndAlso TypeOf (junctionFeature) Is INetworkFeature Then
                    pJunctionNetwork = CType(junctionFeature, INetworkFeature).GeometricNetwork
                    pUNwk = pJunctionNetwork.Network
                End If

                ' If the first junction visited is not a network feature, no network is known yet.
                ' The method stops with a warning before inserting anything.
                If pJunctionNetwork Is Nothing Then
                    'if there is no network then return a warning message and exit the loop
                    exMessage = "No geometric network found for tracing..."
                    If Not messages Is Nothing Then
                        messages.AddWarning(exMessage)
                    End If
                    pGPUtilities.CleanupEditSession(True)
                    Return exMessage
                End If


                ' Junctions already reached by an earlier downstream trace are skipped, but they
                ' still advance the progress bar below.
                If junctionOIDEIDPair.ContainsKey(CLng(junctionFeature.OID)) = False Then

                    ' Per-junction working state. It is reset here and cleared again at the end of
                    ' the block, so each start junction builds its own start and target lists.
                    Dim connectedEdgesEIDMap As New Hashtable
                    junctionOIDDrainIDPair = New Hashtable
                    junctionFeatureArray = New ArrayList
                    terminalIDArray = New ArrayList
                    tmpTargetPointArray = New ArrayList
                    catchmentPolygonIDArray = New ArrayList
                    searchFlag = False
                    tmpStartCatchmentID = 0
                    tmpTargetCatchmentID = 0

                    ' Downstream trace from the junction, limited by the exclude barrier to the
                    ' listed edge types. The keys of connectedEdgesEIDMap are then treated as
                    ' junction ObjectIDs.
                    NetworkHelper.NetworkTracewithBarriersSet(pJunctionNetwork, CType(junctionFeature.ShapeCopy, IPoint), esriFlowMethod.esriFMDownstream, esriNetworkElementType.esriNETEdge, connectedEdgesEIDMap, junctionOIDDrainIDPair, exMessage, junctionExcludeBarrier)


                    ' The terminals are only evaluated when the trace filled
                    ' junctionOIDDrainIDPair. Otherwise the junction adds nothing.
                    If junctionOIDDrainIDPair.Count > 0 Then
                        Try
                            ' Every junction reached is recorded as seen, so the outer loop does
                            ' not start a second trace from it. A failure here is kept in
                            ' exMessage and processing goes on.
                            For Each lastJunctionA As Long In connectedEdgesEIDMap.Keys
                                If junctionOIDEIDPair.ContainsKey(lastJunctionA) = False Then
                                    junctionOIDEIDPair.Add(lastJunctionA, Str(lastJunctionA))
                                End If
                            Next
                        Catch ex As Exception
                            exMessage = ex.ToString
                        End Try

                        For Each lastJunctionA As Long In connectedEdgesEIDMap.Keys

                            structureCatchmentFlag = False
                            ' Each junction reached is re-read from the class. It is tested only
                            ' if its include-connect value is 1 and its hydraulic type is a key of
                            ' junctionConnectionHash.
                            tracedJunctionFeature = junctionFeatureClass.GetFeature(lastJunctionA)
                            If Not IsDBNull(tracedJunctionFeature.Value(includeConnectField.index)) Then
                                If tracedJunctionFeature.Value(includeConnectField.index) = 1 Then
                                    basekey = tracedJunctionFeature.Value(junctionHydraulicTypeField.index)

                                    If Not IsDBNull(basekey) Then
                                        If junctionConnectionHash.ContainsKey(basekey) Then

                                            Dim tmpJunctionConnectedEdgesEIDMap As New Hashtable
                                            Dim tmpJunctionConnectedEdgesEIDMap1 As New Hashtable
                                            Dim tmpJunctionConnectedEdgesEIDMap2 As New Hashtable
                                            Dim tmpJunctionOIDDrainIDPair As New Hashtable
                                            Dim tmpJunctionOIDDrainIDPair1 As New Hashtable
                                            Dim tmpJunctionOIDDrainIDPair2 As New Hashtable

                                            'Does this junction connect to an unconnected edge and loop (#3939)
                                            NetworkHelper.NetworkTracewithBarriersSet(pJunctionNetwork, CType(tracedJunctionFeature.ShapeCopy, IPoint), esriFlowMethod.esriFMConnected, esriNetworkElementType.esriNETEdge, tmpJunctionOIDDrainIDPair, tmpJunctionConnectedEdgesEIDMap1, exMessage, junctionExcludeBarrier)

                                            ' An empty sixth map from the connected trace sends
                                            ' the junction on to the upstream start test.
                                            If tmpJunctionConnectedEdgesEIDMap1.Count = 0 Then

                                                'If not, does this junction trace to a separate area (#3939)
                                                NetworkHelper.NetworkTracewithBarriersSet(pJunctionNetwork, CType(tracedJunctionFeature.ShapeCopy, IPoint), esriFlowMethod.esriFMUpstream, esriNetworkElementType.esriNETEdge, tmpJunctionOIDDrainIDPair2, tmpJunctionOIDDrainIDPair1, exMessage, junctionIncludeBarrier)

                                                'check if it is truly a terminal junction
                                                If tmpJunctionOIDDrainIDPair1.Count = 0 Then
                                                    pSpatialFilter = New SpatialFilter
                                                    pSpatialFilter.Geometry = tracedJunctionFeature.ShapeCopy
                                                    pSpatialFilter.GeometryField = edgeFeatureClass.ShapeFieldName
                                                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                                                    pCatchmentCursor = catchmentFeatureClass.Search(pSpatialFilter, False)
                                                    catchmentFeature = pCatchmentCursor.NextFeature

                                                    If Not catchmentFeature Is Nothing Then
                                                        tmpStartCatchmentID = catchmentFeature.OID

                                                        ' The pair is flagged when both IDs are known and
                                                        ' differ. For example, start 12 against a target 15
                                                        ' found earlier sets searchFlag. Start 12 against
                                                        ' target 12 does not.
                                                        If Not (tmpStartCatchmentID = 0 Or tmpTargetCatchmentID = 0) AndAlso tmpStartCatchmentID <> tmpTargetCatchmentID Then
                                                            searchFlag = True
                                                        End If

                                                        ' The catchment ObjectID and the junction point are
                                                        ' added together, so index i in both lists refers to
                                                        ' the same terminal.
                                                        terminalIDArray.Add(tmpStartCatchmentID)
                                                        junctionFeatureArray.Add(tracedJunctionFeature.ShapeCopy)

                                                        structureCatchmentFlag = True
                                                    End If

                                                    ' Released here because a new catchment cursor may
                                                    ' be opened for the next junction reached.
                                                    If Not pCatchmentCursor Is Nothing Then
                                                        Marshal.ReleaseComObject(pCatchmentCursor)
                                                        pCatchmentCursor = Nothing
                                                    End If

                                                End If
                                            End If


                                            ' A junction that did not become a start terminal gets
                                            ' an unrestricted upstream trace instead. If nothing
                                            ' is found upstream, it is treated as a target
                                            ' terminal.
                                            If structureCatchmentFlag = False Then
                                                NetworkHelper.NetworkTrace(pJunctionNetwork, CType(tracedJunctionFeature.ShapeCopy, IPoint), esriFlowMethod.esriFMUpstream, esriNetworkElementType.esriNETEdge, tmpJunctionConnectedEdgesEIDMap2, tmpJunctionConnectedEdgesEIDMap, exMessage)

                                                'check if it is truly a terminal junction
                                                If tmpJunctionConnectedEdgesEIDMap.Count = 0 Then
                                                    pSpatialFilter = New SpatialFilter
                                                    pSpatialFilter.Geometry = tracedJunctionFeature.ShapeCopy
                                                    pSpatialFilter.GeometryField = edgeFeatureClass.ShapeFieldName
                                                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                                                    pCatchmentCursor = catchmentFeatureClass.Search(pSpatialFilter, False)
                                                    catchmentFeature = pCatchmentCursor.NextFeature

                                                    If Not catchmentFeature Is Nothing Then
                                                        ' The catchment ObjectID goes into
                                                        ' tmpTargetCatchmentID and into
                                                        ' catchmentPolygonIDArray, at the same index as the
                                                        ' point in tmpTargetPointArray.
                                                        tmpTargetCatchmentID = catchmentFeature.OID

                                                        If Not (tmpStartCatchmentID = 0 Or tmpTargetCatchmentID = 0) AndAlso tmpStartCatchmentID <> tmpTargetCatchmentID Then
                                                            searchFlag = True
                                                        End If

                                                        tmpTargetPointArray.Add(tracedJunctionFeature.ShapeCopy)
                                                        catchmentPolygonIDArray.Add(tmpTargetCatchmentID)
                                                    End If

                                                    If Not pCatchmentCursor Is Nothing Then
                                                        Marshal.ReleaseComObject(pCatchmentCursor)
                                                        pCatchmentCursor = Nothing
                                                    End If

                                                End If
                                            End If

                                            ' The temporary trace tables are cleared for each
                                            ' junction reached, so no result from one junction's
                                            ' traces carries over into the next.
                                            If Not tmpJunctionConnectedEdgesEIDMap Is Nothing Then
                                                tmpJunctionConnectedEdgesEIDMap.Clear()
                                                tmpJunctionConnectedEdgesEIDMap = Nothing
                                            End If
                                            If Not tmpJunctionConnectedEdgesEIDMap1 Is Nothing Then
                                                tmpJunctionConnectedEdgesEIDMap1.Clear()
                                                tmpJunctionConnectedEdgesEIDMap1 = Nothing
                                            End If
                                            If Not tmpJunctionConnectedEdgesEIDMap2 Is Nothing Then
                                                tmpJunctionConnectedEdgesEIDMap2.Clear()
                                                tmpJunctionConnectedEdgesEIDMap2 = Nothing
                                            End If
                                            If Not tmpJunctionOIDDrainIDPair Is Nothing Then
                                                tmpJunctionOIDDrainIDPair.Clear()
                                                tmpJunctionOIDDrainIDPair = Nothing
                                            End If
                                            If Not tmpJunctionOIDDrainIDPair1 Is Nothing Then
                                                tmpJunctionOIDDrainIDPair1.Clear()
                                                tmpJunctionOIDDrainIDPair1 = Nothing
                                            End If
                                            If Not tmpJunctionOIDDrainIDPair2 Is Nothing Then
                                                tmpJunctionOIDDrainIDPair2.Clear()
                                                tmpJunctionOIDDrainIDPair2 = Nothing
                                            End If

                                        End If
                                    End If

                                End If
                            End If
                        Next

                        ' Edges are built unless both a start and a target catchment were found
                        ' and no comparison saw them differ. For example, start 0 and target 15
                        ' build edges, and start 12 and target 12 build none.
                        If tmpStartCatchmentID = 0 Or tmpTargetCatchmentID = 0 Then
                            searchFlag = True
                        End If

                        If searchFlag = True Then

                            ' For each start terminal, a cost path is run from its point over the
                            ' flow direction grid and becomes a candidate structure edge.
                            Dim maxArrayIndex As Long = junctionFeatureArray.Count - 1
                            Dim junctionCounter As Long
                            For junctionCounter = 0 To maxArrayIndex
                                ' Cleared for each terminal, so that the sink-or-confluence choice
                                ' below depends only on this terminal's TraceToLineUsingID call.
                                newFeature = Nothing

                                tmpJunctionPt = CType(junctionFeatureArray.Item(junctionCounter), IPoint)
                                selectedPts = New Multipoint
                                selectedPts.AddPoint(tmpJunctionPt)

                                ' RasterDistanceOp.CostPathAsPolyline follows the backlink raster
                                ' from the source point. Only the first returned geometry is used.
                                returnGeometries = JunctionDistanceOp.CostPathAsPolyline(selectedPts, flowDirGrid, flowDirGrid)

                                If returnGeometries.GeometryCount > 0 Then
                                    legacyStreamPolyline = CType(returnGeometries.Geometry(0), ICurve)

                                    If Not junctionPointCollection Is Nothing Then
                                        Marshal.ReleaseComObject(junctionPointCollection)
                                        junctionPointCollection = Nothing
                                    End If

                                    junctionPointCollection = CType(legacyStreamPolyline, IPointCollection)

                                    ' The junction point is inserted at index 0, so the new edge
                                    ' starts exactly on the junction rather than at a cell center.
                                    junctionPointCollection.AddPoint(tmpJunctionPt, 0)

                                    If legacyStreamPolyline.Length > 0 Then


                                        ' The catchment ObjectID stored for this terminal gives
                                        ' the catchment's HydroID. That HydroID picks the drainage
                                        ' line to cut to and fills DRAINID on the new edge.
                                        junctionID = terminalIDArray.Item(junctionCounter)
                                        catchmentFeature = catchmentFeatureClass.GetFeature(junctionID)

                                        junctionElementHydroID = catchmentFeature.Value(catchmentHydroIDField.index)

                                        tmpTraceToEdge = Nothing
                                        ' TraceToLineUsingID is only tried when there is a
                                        ' drainage layer and a non-null HydroID. If it returns
                                        ' Nothing, the full cost path is used.
                                        If Not drainageLineLayer Is Nothing AndAlso Not IsDBNull(junctionElementHydroID) Then
                                            tmpTraceToEdge = TraceToLineUsingID(legacyStreamPolyline, drainFC, drainTraceApField.Name, junctionElementHydroID, newFeature, exMessage)
                                        End If

                                        If tmpTraceToEdge Is Nothing Then
                                            tmpTraceToEdge = legacyStreamPolyline
                                        End If

                                        ' The edge length must round to at least one map unit. For
                                        ' example, a length of 0.4 is skipped and 0.6 is written.
                                        If Math.Round(tmpTraceToEdge.Length, 0) > 0 Then

                                            ' The same attribute set is written for every
                                            ' structure edge. DRAINID carries the catchment
                                            ' HydroID, and HydroID is left empty for the
                                            ' AssignHydroID step.
                                            edgeRowBuffer.Shape = tmpTraceToEdge
                                            edgeRowBuffer.Value(edgeFlowDirField.index) = 0
                                            edgeRowBuffer.Value(edgeFTypeField.index) = "Linear Structure"
                                            edgeRowBuffer.Value(EdgeTypeField.index) = 1
                                            edgeRowBuffer.Value(edgeEnabledField.index) = 1
                                            edgeRowBuffer.Value(edgeNextDownIDField.index) = -1
                                            edgeRowBuffer.Value(edgeDrainIDField.index) = junctionElementHydroID
                                            edgeRowBuffer.Value(edgetypeDescField.index) = "HYD"
                                            edgeRowBuffer.Value(edgeHydraulicTypeField.index) = "SC"
                                            edgeRowBuffer.Value(edgePlacementField.index) = "AH"
                                            edgeRowBuffer.Value(edgeISPreferredField.index) = 1
                                            pEdgeCursor.InsertFeature(edgeRowBuffer)

                                            ' This counts inserted edges. The final message
                                            ' reports it as the number of connected junctions.
                                            totalJunctionCntInserted = totalJunctionCntInserted + 1

                                            ' The edge's end point is keyed with three decimals,
                                            ' so an end point that rounds to an existing
                                            ' junction's location does not get a second junction.
                                            sComma = Format(tmpTraceToEdge.ToPoint.X, strFormat) & "," & Format(tmpTraceToEdge.ToPoint.Y, strFormat)
                                            If pPointHash.ContainsKey(sComma) = False Then


                                                junctionRowBuffer.Shape = tmpTraceToEdge.ToPoint
                                                junctionRowBuffer.Value(junctionEnabledField.index) = 1
                                                junctionRowBuffer.Value(junctionAnciRoleField.index) = 0

                                                junctionRowBuffer.Value(junctionNextDownIDField.index) = -1
                                                ' newFeature stays Nothing when TraceToLineUsingID
                                                ' did not set it, and the end junction then becomes
                                                ' a sink node. Otherwise the end junction is marked
                                                ' as a structure confluence.
                                                If newFeature Is Nothing Then
                                                    junctionRowBuffer.Value(junctionftypeField.index) = "Sink Node"
                                                    junctionRowBuffer.Value(junctiontypeField.index) = "HE"
                                                Else
                                                    junctionRowBuffer.Value(junctionftypeField.index) = "Structure Confluence"
                                                    junctionRowBuffer.Value(junctiontypeField.index) = "CON"

                                                End If
                                                junctionRowBuffer.Value(junctionSchemaroleField.index) = 1
                                                junctionRowBuffer.Value(junctionPlacementField.index) = "AH"
                                                junctionRowBuffer.Value(junctionHydraulicTypeField.index) = "NONE"
                                                junctionRowBuffer.Value(junctionISPreferredField.index) = 1


                                                pJunctionCursor.InsertFeature(junctionRowBuffer)

                                                'Issue 3755
                                                pPointHash.Add(sComma, junctionIndexHydroID)

                                            End If

                                        End If
                                    End If
                                End If

                                ' This counts terminals processed, not rows inserted. Both insert
                                ' cursors are flushed every 5000 terminals to bound the buffered
                                ' writes.
                                junctionCnt = junctionCnt + 1
                                If junctionCnt = 5000 Then
                                    pJunctionCursor.Flush()
                                    pEdgeCursor.Flush()

                                    junctionCnt = 0
                                End If

                                'geometries and objects created from feature classes must be released
                                If Not legacyStreamPolyline Is Nothing Then
                                    Marshal.ReleaseComObject(legacyStreamPolyline)
                                    legacyStreamPolyline = Nothing
                                End If

                                If Not tmpTraceToEdge Is Nothing Then
                                    Marshal.ReleaseComObject(tmpTraceToEdge)
                                    tmpTraceToEdge = Nothing
                                End If

                                If Not returnGeometries Is Nothing Then
                                    Marshal.ReleaseComObject(returnGeometries)
                                    returnGeometries = Nothing
                                End If

                                If Not selectedPts Is Nothing Then
                                    Marshal.ReleaseComObject(selectedPts)
                                    selectedPts = Nothing
                                End If

                                If Not junctionPointCollection Is Nothing Then
                                    Marshal.ReleaseComObject(junctionPointCollection)
                                    junctionPointCollection = Nothing
                                End If

                            Next

                            ' This loop repeats the start-terminal steps for each target terminal,
                            ' using tmpTargetPointArray and catchmentPolygonIDArray.
                            maxArrayIndex = tmpTargetPointArray.Count - 1

                            For junctionCounter = 0 To maxArrayIndex
                                tmpTargetPt = CType(tmpTargetPointArray.Item(junctionCounter), IPoint)
                                newFeature = Nothing
                                selectedPts = New Multipoint
                                selectedPts.AddPoint(tmpTargetPt)

                                returnGeometries = JunctionDistanceOp.CostPathAsPolyline(selectedPts, flowDirGrid, flowDirGrid)

                                If returnGeometries.GeometryCount > 0 Then

                                    legacyStreamPolyline = CType(returnGeometries.Geometry(0), ICurve)

                                    If Not targetPointCollection Is Nothing Then
                                        Marshal.ReleaseComObject(targetPointCollection)
                                        targetPointCollection = Nothing
                                    End If


                                    targetPointCollection = CType(legacyStreamPolyline, IPointCollection)
                                    ' As for the start terminals, the terminal point becomes the
                                    ' first vertex of the path.
                                    targetPointCollection.AddPoint(tmpTargetPt, 0)

                                    If legacyStreamPolyline.Length > 0 Then
                                        ' The catchment ObjectID recorded for this target is used
                                        ' to look up its HydroID for the cut and for DRAINID.
                                        junctionID = catchmentPolygonIDArray.Item(junctionCounter)
                                        catchmentFeature = catchmentFeatureClass.GetFeature(junctionID)

                                        junctionElementHydroID = catchmentFeature.Value(catchmentHydroIDField.index)

                                        tmpTraceToEdge = Nothing
                                        If Not drainageLineLayer Is Nothing AndAlso Not IsDBNull(junctionElementHydroID) Then
                                            tmpTraceToEdge = TraceToLineUsingID(legacyStreamPolyline, drainFC, drainTraceApField.Name, junctionElementHydroID, newFeature, exMessage)
                                        End If

                                        If tmpTraceToEdge Is Nothing Then
                                            tmpTraceToEdge = legacyStreamPolyline
                                        End If


                                        ' This applies the same one-unit rounding rule as for
                                        ' start terminals before an edge is written.
                                        If Math.Round(tmpTraceToEdge.Length, 0) > 0 Then

                                            edgeRowBuffer.Shape = tmpTraceToEdge
                                            edgeRowBuffer.Value(edgeFlowDirField.index) = 0
                                            edgeRowBuffer.Value(edgeFTypeField.index) = "Linear Structure"
                                            edgeRowBuffer.Value(EdgeTypeField.index) = 1
                                            edgeRowBuffer.Value(edgeEnabledField.index) = 1
                                            edgeRowBuffer.Value(edgeNextDownIDField.index) = -1
                                            edgeRowBuffer.Value(edgeDrainIDField.index) = junctionElementHydroID
                                            edgeRowBuffer.Value(edgetypeDescField.index) = "HYD"
                                            edgeRowBuffer.Value(edgeHydraulicTypeField.index) = "SC"
                                            edgeRowBuffer.Value(edgePlacementField.index) = "AH"
                                            edgeRowBuffer.Value(edgeISPreferredField.index) = 1
                                            pEdgeCursor.InsertFeature(edgeRowBuffer)

                                            totalJunctionCntInserted = totalJunctionCntInserted + 1

                                            sComma = Format(tmpTraceToEdge.ToPoint.X, strFormat) & "," & Format(tmpTraceToEdge.ToPoint.Y, strFormat)
                                            ' This applies the same rounded-point rule as for
                                            ' start terminals, sharing pPointHash with them.
                                            If pPointHash.ContainsKey(sComma) = False Then

                                                junctionRowBuffer.Shape = tmpTraceToEdge.ToPoint
                                                junctionRowBuffer.Value(junctionEnabledField.index) = 1
                                                junctionRowBuffer.Value(junctionAnciRoleField.index) = 0

                                                junctionRowBuffer.Value(junctionNextDownIDField.index) = -1
                                                If newFeature Is Nothing Then
                                                    junctionRowBuffer.Value(junctionftypeField.index) = "Sink Node"
                                                    junctionRowBuffer.Value(junctiontypeField.index) = "HE"
                                                Else
                                                    junctionRowBuffer.Value(junctionftypeField.index) = "Structure Confluence"
                                                    junctionRowBuffer.Value(junctiontypeField.index) = "CON"

                                                End If
                                                junctionRowBuffer.Value(junctionSchemaroleField.index) = 1
                                                junctionRowBuffer.Value(junctionPlacementField.index) = "AH"
                                                junctionRowBuffer.Value(junctionHydraulicTypeField.index) = "NONE"
                                                junctionRowBuffer.Value(junctionISPreferredField.index) = 1

                                                pJunctionCursor.InsertFeature(junctionRowBuffer)

                                                'Issue 3755
                                                pPointHash.Add(sComma, junctionIndexHydroID)

                                            End If
                                        End If

                                    End If
                                End If
                                ' This shares junctionCnt with the start loop, so the 5000 flush
                                ' interval counts terminals of both kinds.
                                junctionCnt = junctionCnt + 1
                                If junctionCnt = 5000 Then
                                    pEdgeCursor.Flush()
                                    pJunctionCursor.Flush()
                                    junctionCnt = 0
                                End If

                                'geometries and objects created from feature classes must be released
                                If Not legacyStreamPolyline Is Nothing Then
                                    Marshal.ReleaseComObject(legacyStreamPolyline)
                                    legacyStreamPolyline = Nothing
                                End If

                                If Not tmpTraceToEdge Is Nothing Then
                                    Marshal.ReleaseComObject(tmpTraceToEdge)
                                    tmpTraceToEdge = Nothing
                                End If

                                If Not returnGeometries Is Nothing Then
                                    Marshal.ReleaseComObject(returnGeometries)
                                    returnGeometries = Nothing
                                End If

                                If Not selectedPts Is Nothing Then
                                    Marshal.ReleaseComObject(selectedPts)
                                    selectedPts = Nothing
                                End If

                            Next

                        End If

                    End If

                    ' The per-junction tables and lists are released and the catchment IDs and
                    ' flag are reset, so the next start junction is evaluated from an empty state.
                    If Not junctionOIDDrainIDPair Is Nothing Then
                        junctionOIDDrainIDPair.Clear()
                        junctionOIDDrainIDPair = Nothing
                    End If

                    If Not connectedEdgesEIDMap Is Nothing Then
                        connectedEdgesEIDMap.Clear()
                        connectedEdgesEIDMap = Nothing
                    End If

                    If Not junctionFeatureArray Is Nothing Then
                        junctionFeatureArray.Clear()
                        junctionFeatureArray = Nothing
                    End If

                    If Not junctionFeatureArray Is Nothing Then
                        junctionFeatureArray.Clear()
                        junctionFeatureArray = Nothing
                    End If

                    If Not terminalIDArray Is Nothing Then
                        terminalIDArray.Clear()
                        terminalIDArray = Nothing
                    End If

                    If Not tmpTargetPointArray Is Nothing Then
                        tmpTargetPointArray.Clear()
                        tmpTargetPointArray = Nothing
                    End If

                    If Not catchmentPolygonIDArray Is Nothing Then
                        catchmentPolygonIDArray.Clear()
                        catchmentPolygonIDArray = Nothing
                    End If

                    tmpStartCatchmentID = 0
                    tmpTargetCatchmentID = 0

                    searchFlag = False
                End If

                ' The progressor steps once per cached junction, whether it was processed or
                ' skipped.
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()

                End If
            Next

            ' Remaining buffered rows must be flushed before the edit session closes, or the last
            ' terminals' features would not be written.
            pJunctionCursor.Flush()
            pEdgeCursor.Flush()
            ' False is passed on success here, while the cancel, no-network and exception paths
            ' pass True.
            pGPUtilities.CleanupEditSession(False)

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Setting flow direction to digitized direction for new edges...")
            End If
            ' A second edit session on the edge class wraps the network connection and
            ' flow-direction changes for the new edges.
            pGPUtilities.SetupEditSession(CType(edgeFeatureClass, IClass))
            Dim edgePointObj As IFeature

            Dim queryFilter As IQueryFilter

            Dim JunctionEIDSet As IEnumNetEID
            Dim JunctionEID As Long
            Dim EIDCount As Long

            queryFilter = New QueryFilter
            ' New edges are the rows without a HydroID, so this pass must run before
            ' AssignHydroID. Any older edge that still has no HydroID is also included. The field
            ' name from the layer is used as the column name here.
            queryFilter.WhereClause = edgeHydroIDField.Name & " is null"
            edgeSearchCursor = edgeFeatureClass.Search(queryFilter, False)
            edgePointObj = edgeSearchCursor.NextFeature

            Do While Not edgePointObj Is Nothing

                If TypeOf (edgePointObj) Is INetworkFeature Then

                    ' Connect joins the new edge to the geometric network. Only after that can its
                    ' element IDs be looked up and its flow direction set.
                    CType(edgePointObj, INetworkFeature).Connect()
                    JunctionEIDSet = NetworkHelper.GetFeatureEIDs(edgePointObj, esriElementType.esriETEdge, pJunctionNetwork.Network, exMessage)

                    If Not JunctionEIDSet Is Nothing Then

                        EIDCount = JunctionEIDSet.Count

                        ' Each edge element ID of the feature is set to flow in its digitized
                        ' direction, which runs from the terminal junction toward the path's end.
                        For JunctionEID = 1 To EIDCount
                            Dim tempEID As Integer = JunctionEIDSet.Next

                            pUNwk.SetFlowDirection(tempEID, esriFlowDirection.esriFDWithFlow)
                        Next

                    End If
                End If
                edgePointObj = edgeSearchCursor.NextFeature

            Loop

            pGPUtilities.CleanupEditSession(False)
            If Not edgeSearchCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(edgeSearchCursor)
                edgeSearchCursor = Nothing
            End If
            If Not queryFilter Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(queryFilter)
                queryFilter = Nothing
            End If

            ' AssignHydroID runs first on the edge class and then on the junction class, each
            ' given the full data path and OVERWRITE_NO.
            Dim GeoProc As New GeoProcessorClass

            Dim AssignHydroIDargs As IVariantArray = New VarArrayClass
            AssignHydroIDargs.Add(apEdgeLayer.FullDataPathFC)
            AssignHydroIDargs.Add("OVERWRITE_NO")
            CType(GeoProc, IGeoProcessor).Execute("AssignHydroID_archydro", AssignHydroIDargs, trackcancel)
            AssignHydroIDargs = New VarArrayClass
            AssignHydroIDargs.Add(apJunctionLayer.FullDataPathFC)
            AssignHydroIDargs.Add("OVERWRITE_NO")
            CType(GeoProc, IGeoProcessor).Execute("AssignHydroID_archydro", AssignHydroIDargs, trackcancel)

            ' The selection object captured before the query is put back, and SelectionChanged
            ' tells the layer to refresh.
            userClick.SelectionSet = originalSelection
            userClick.SelectionChanged()

            If Not messages Is Nothing Then
                messages.AddMessage(totalJunctionCntInserted & " control structure junction(s) connected.")
            End If

            Return "Connecting Control Structure Junctions completed successfully!"

        Catch ex As Exception
            ' The edit session is closed with True on any failure. exMessage and the return value
            ' both carry the full exception text.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return ex.ToString

        Finally


            ' DoEvents and the forced collection with waiting for finalizers run on every exit
            ' path, before the remaining COM cursors and the network are released.
            System.Windows.Forms.Application.DoEvents()

            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not pPointHash Is Nothing Then
                pPointHash.Clear()
                pPointHash = Nothing
            End If
            If Not pJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If
            If Not pEdgeCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pEdgeCursor)
                pEdgeCursor = Nothing
            End If
            If Not pJunctionNetwork Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionNetwork)
                pJunctionNetwork = Nothing
            End If
            If Not pCatchmentCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCatchmentCursor)
                pCatchmentCursor = Nothing
            End If
            If Not edgeSearchCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(edgeSearchCursor)
                edgeSearchCursor = Nothing
            End If
        End Try

    End Function

End Class
