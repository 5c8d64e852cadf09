' These routines trace geometric networks, follow relationship classes and summarise field values
' for an ArcGIS map. FindFlowElementsBySnappingServer snaps a point to the network and traces it
' into junction and edge EID enumerations, and GetNetFeatures turns one such enumeration into the
' features of a single class. The other routines work on a layer's current selection or on the
' objects related to a feature. They match relationship ends to map layers by class alias name
' through ReturnLayerByFeatureClassAliasName, then compare layer names to a requested name without
' regard to case. Results come back through ByRef parameters, while the return value carries the
' error number, which is 0 after a clean run. Some routines replace a layer's selection and raise
' SelectionChanged, and SetRelatedFeaturesValue stores edits to related features.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Data.OleDb

Partial Public Class ApConfigWSHP
    Inherits ApConfig
    ''' <summary>
    ''' Sets one trace origin by snapping pPoint to the nearest junction within dSnapDist, or to the
    ''' nearest edge if no junction is found. It then runs the trace with the given flow method and
    ''' element types, filling pJunctionEIDs and pEdgeEIDs. On success the function leaves through
    ''' Exit Function and returns the default 0. If neither a junction nor an edge is found, no
    ''' origin is set before the trace runs.
    ''' </summary>
    Public Shared Function FindFlowElementsBySnappingServer(ByRef pMap As IMap, ByRef pGeoNet As IGeometricNetwork, ByRef pPoint As IPoint, ByRef esriFlowMethod As Short, ByRef esriFlowElements As Short, ByRef dSnapDist As Double, _
                                                 ByRef pJunctionEIDs As IEnumNetEID, ByRef pEdgeEIDs As IEnumNetEID, Optional ByRef sErrMsg As String = "") As Integer

        Dim pJgeo As IGeometry
        Dim pEgeo As IGeometry
        Dim LinePos As Integer
        Dim pNet As INetwork
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pEdgeFlag(1) As IEdgeFlag
        Dim pNFlag As INetFlag
        Dim pJFlag(1) As IJunctionFlag
        Dim pNetElements As INetElements
        Dim iClassId As Integer
        Dim iUserId As Integer
        Dim iUserSubId As Integer
        Dim PointID As Integer
        Dim pPointToEID As IPointToEID
        Dim dSnapDistByPt As Double

        On Error GoTo EH

        ' LinePos records how far the routine got, and the error handler adds it to sErrMsg. For
        ' example, a failure inside GetNearestJunction reports "lineposition= 30".
        LinePos = 0

        pNet = pGeoNet.Network
        LinePos = 20
        pTraceFlowSolver = New TraceFlowSolver
        ' The solver must be bound to the logical network before origins are placed or the trace
        ' is run.
        CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNet
        pNetElements = pNet
        LinePos = 30
        pPointToEID = New PointToEID
        pPointToEID.GeometricNetwork = pGeoNet
        pPointToEID.SourceMap = pMap
        pPointToEID.SnapTolerance = dSnapDist
        ' PointID receives the junction EID, and a value above 0 means a junction lay within
        ' SnapTolerance. Otherwise the routine falls back to edge snapping.
        pPointToEID.GetNearestJunction(pPoint, PointID, pJgeo)
        LinePos = 40
        If PointID > 0 Then
            ' QueryIDs converts the network EID into the class ID, object ID and sub ID that a
            ' flag identifies its element by.
            pNetElements.QueryIDs(PointID, esriElementType.esriETJunction, iClassId, iUserId, iUserSubId)
            pNFlag = New JunctionFlag
            pNFlag.UserClassID = iClassId
            pNFlag.UserID = iUserId
            pNFlag.UserSubID = iUserSubId
            pNFlag.Label = "Junction"
            pJFlag(0) = pNFlag
            pTraceFlowSolver.PutJunctionOrigins(1, pJFlag(0))
        Else
            ' The same PointID variable is reused for the edge EID. dSnapDistByPt receives an
            ' output that is not read afterwards.
            pPointToEID.GetNearestEdge(pPoint, PointID, pEgeo, dSnapDistByPt)
            If PointID > 0 Then
                pNetElements.QueryIDs(PointID, esriElementType.esriETEdge, iClassId, iUserId, iUserSubId)
                pNFlag = New EdgeFlag
                pNFlag.UserClassID = iClassId
                pNFlag.UserID = iUserId
                pNFlag.UserSubID = iUserSubId
                pNFlag.Label = "Edge"
                pEdgeFlag(0) = pNFlag
                pTraceFlowSolver.PutEdgeOrigins(1, pEdgeFlag(0))
            End If
        End If
        LinePos = 50
        ' Both enumerations are filled here, and GetNetFeatures can turn either one into features.
        pTraceFlowSolver.FindFlowElements(esriFlowMethod, esriFlowElements, pJunctionEIDs, pEdgeEIDs)
        LinePos = 60

        Exit Function
EH:
        FindFlowElementsBySnappingServer = Err.Number
        sErrMsg = " Findflow " & Err.Description & " lineposition= " & LinePos

    End Function
    ''' <summary>
    ''' Walks a network EID enumeration and converts each EID to class and object IDs, as a junction
    ''' or edge according to bIsJunction. It keeps only elements whose class ID equals
    ''' pFeatureClass's FeatureClassID and fetches each such feature into a new dCollection keyed by
    ''' object ID. It returns 0 on success and -1 on any error.
    ''' </summary>
    Public Shared Function GetNetFeatures(ByRef pGeoNet As IGeometricNetwork, ByRef pEnumNetEID As IEnumNetEID, ByRef pFeatureClass As IFeatureClass, ByRef bIsJunction As Boolean, ByRef dnetfeaturecol As dCollection, Optional ByRef sErrMsg As String = "") As Integer
        Dim pItem As Object
        Dim pNetEle As INetElements
        On Error GoTo EH

        ' The caller's collection is replaced rather than appended to. After an error it holds
        ' whatever was added before the failure.
        dnetfeaturecol = New dCollection


        pNetEle = pGeoNet.Network
        Dim iCounter As Integer = 0
        Dim NewNetWorkEID As Integer

        ' Next yields 0 once the enumeration is exhausted, which ends the loop. The enumeration is
        ' not reset first, so reading starts from its current position.
        NewNetWorkEID = pEnumNetEID.Next
        pItem = pFeatureClass.FeatureClassID
        Do While Not NewNetWorkEID = 0
            iCounter = iCounter + 1

            Dim EID As Integer
            Dim classId As Integer, userSubId As Integer

            If bIsJunction Then
                ' Despite its name, the variable EID receives the element's object ID here, and
                ' that ID is what GetFeature is called with.
                pNetEle.QueryIDs(NewNetWorkEID, esriElementType.esriETJunction, classId, EID, userSubId)
            Else
                pNetEle.QueryIDs(NewNetWorkEID, esriElementType.esriETEdge, classId, EID, userSubId)
            End If
            If classId = pItem Then
                Dim pFeature As INetworkFeature
                pFeature = pFeatureClass.GetFeature(EID)
                dnetfeaturecol.Add(pFeature, EID)
            End If
            NewNetWorkEID = pEnumNetEID.Next
        Loop

        Return 0
EH:
        Return -1
    End Function
    ''' <summary>
    ''' Gathers the non-null sField values of the layer's selected features and passes them with
    ''' their count to GetStatistics, which applies Operation. For example, selected values 2, null
    ''' and 5 give oAccumulates(1)=2, oAccumulates(2)=5 and iCounter=2. On success it returns the
    ''' default 0, and it returns Err.Number on error.
    ''' </summary>
    Public Shared Function AccumulateFieldValues(ByRef Operation As ApSummarizeOperation, ByRef pFLayer As IFeatureLayer, ByRef sField As String, ByRef dAccumulate As Double) As Integer
        'Accumulate field values of selected features
        'INPUT: pFLayer - feature layer of accumulated [], sField - accumulated field name
        'OUTPUT: dAccumulate - accumlate value
        Dim iCounter As Integer, pFeature As IFeature
        Dim pSelSet As ISelectionSet, pFSel As IFeatureSelection, pFCursor As IFeatureCursor
        Dim iAccField As Short
        Dim oAccumulates() As Object

        On Error GoTo EH

        pFSel = pFLayer
        iAccField = pFLayer.FeatureClass.FindField(sField)
        pSelSet = pFSel.SelectionSet
        ' A Nothing filter returns every selected feature through a non-recycling cursor.
        pSelSet.Search(Nothing, False, pFCursor)
        pFeature = pFCursor.NextFeature
        iCounter = 0
        Do Until pFeature Is Nothing
            If Not IsDBNull(pFeature.Value(iAccField)) Then
                iCounter = iCounter + 1
                ' The array grows by one slot per value, so values occupy indices 1 to iCounter
                ' and slot 0 is never filled. With no non-null values the array stays Nothing and
                ' GetStatistics receives a count of 0.
                ReDim Preserve oAccumulates(iCounter)
                oAccumulates(iCounter) = pFeature.Value(iAccField)
            End If
            pFeature = pFCursor.NextFeature
        Loop
        dAccumulate = GetStatistics(oAccumulates, iCounter, Operation)

        Exit Function
EH:
        Return Err.Number

    End Function
    ''' <summary>
    ''' For each selected feature it loops over every relationship class of that feature's class, in
    ''' any role. When both ends are layers in the map and either layer is named sSourceLayer, it
    ''' collects the non-null sField values of the objects related to the feature. All collected
    ''' values go into one array for GetStatistics.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesFromRelation(ByRef pMap As IMap, ByRef Operation As ApSummarizeOperation, ByRef pFLayer As IFeatureLayer, ByRef sSourceLayer As String, ByRef sField As String, ByRef dAccumulate As Double) As Integer
        'Accumulate field values of selected features of related layers
        'INPUT: pFLayer - layer name of selected features, sSourceLayer - sSource layer name of accumulated [], sField - accumulated field name, Operation - ApSummarizeOperation
        'OUTPUT: dAccumulate - accumulate value
        Dim pFClass As IFeatureClass, pFeature As IFeature
        Dim pSelSet As ISelectionSet, pFSel As IFeatureSelection, pFCursor As IFeatureCursor
        Dim iField As Short
        Dim oAccumulates() As Object

        On Error GoTo EH

        pFSel = pFLayer
        pFClass = pFLayer.FeatureClass
        pSelSet = pFSel.SelectionSet
        pSelSet.Search(Nothing, False, pFCursor)
        pFeature = pFCursor.NextFeature
        Dim pRelEnum As IEnumRelationshipClass
        Dim pRelClass As IRelationshipClass
        Dim pRelSet As ISet
        Dim pRelFeature As IFeature
        Dim pOriginLayer As IFeatureLayer
        Dim pDestinationLayer As IFeatureLayer

        Dim iCounter As Integer = 0
        Do Until pFeature Is Nothing
            ' Relationship classes are fetched per feature, because each feature's own class
            ' supplies them.
            pRelEnum = pFeature.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pRelEnum.Next
            Do Until pRelClass Is Nothing
                pOriginLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.OriginClass.AliasName)
                pDestinationLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.DestinationClass.AliasName)
                ' The jump to Restart acts as a continue. A relationship whose origin or
                ' destination class has no layer in the map is skipped even if its other end
                ' matches sSourceLayer.
                If (pOriginLayer Is Nothing) Or (pDestinationLayer Is Nothing) Then GoTo Restart
                ' The match is case-insensitive and accepts either end. For example, sSourceLayer
                ' "wells" matches a layer named "Wells" at the origin or the destination.
                If (UCase(pOriginLayer.Name) = UCase(sSourceLayer)) Or (UCase(pDestinationLayer.Name) = UCase(sSourceLayer)) Then
                    pRelSet = pRelClass.GetObjectsRelatedToObject(pFeature)
                    pRelSet.Reset()
                    If pRelSet.Count > 0 Then
                        pRelFeature = pRelSet.Next
                        Do Until pRelFeature Is Nothing
                            ' The field index is looked up on each related object's own class,
                            ' since objects reached through different relationship classes can
                            ' come from different classes.
                            iField = pRelFeature.Class.FindField(sField)
                            If Not IsDBNull(pRelFeature.Value(iField)) Then
                                iCounter = iCounter + 1
                                ReDim Preserve oAccumulates(iCounter)
                                oAccumulates(iCounter) = pRelFeature.Value(iField)
                            End If
                            pRelFeature = pRelSet.Next
                        Loop
                    End If
                End If
Restart:
                pRelClass = pRelEnum.Next
            Loop
            pFeature = pFCursor.NextFeature
        Loop
        ' Values are pooled across all selected features and relationship classes without removing
        ' duplicates. An object related to two selected features therefore contributes its value
        ' twice.
        dAccumulate = GetStatistics(oAccumulates, iCounter, Operation)
        Return Err.Number

EH:

        Return Err.Number

    End Function
    ''' <summary>
    ''' Uses the same relationship traversal as AccumulateFieldValuesFromRelation but computes a
    ''' weighted mean of sSourceField by sWeightedField. For example, related values 10 (weight 1)
    ''' and 20 (weight 3) give (10 + 60) / 4 = 17.5.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesWeightedAverageFromRelation(ByRef pMap As IMap, ByRef pFLayer As IFeatureLayer, ByRef sSourceLayer As String, ByRef sSourceField As String, ByRef sWeightedField As String, ByRef dAccumulate As Double) As Integer
        'Accumulate field values of selected features and related layers using specified weights
        'INPUT: pFLayer - layer name of selected features, sSourceLayer - sSource layer name of accumulated [], sField - accumulated field name
        'OUTPUT: dAccumulate - average from weighted field
        Dim pFClass As IFeatureClass, pFeature As IFeature
        Dim pSelSet As ISelectionSet, pFSel As IFeatureSelection, pFCursor As IFeatureCursor
        Dim iSourceField As Short, iWeightedField As Short
        Dim dSumWeightedSource As Double, dSumWeight As Double

        On Error GoTo EH

        pFSel = pFLayer
        pFClass = pFLayer.FeatureClass
        pSelSet = pFSel.SelectionSet
        pSelSet.Search(Nothing, False, pFCursor)
        pFeature = pFCursor.NextFeature
        Dim pRelEnum As IEnumRelationshipClass
        Dim pRelClass As IRelationshipClass
        Dim pRelSet As ISet
        Dim pRelFeature As IFeature
        Dim pOriginLayer As IFeatureLayer
        Dim pDestinationLayer As IFeatureLayer

        Do Until pFeature Is Nothing
            pRelEnum = pFeature.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pRelEnum.Next
            Do Until pRelClass Is Nothing
                pOriginLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.OriginClass.AliasName)
                pDestinationLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.DestinationClass.AliasName)
                If (pOriginLayer Is Nothing) Or (pDestinationLayer Is Nothing) Then GoTo Restart
                If (UCase(pOriginLayer.Name) = UCase(sSourceLayer)) Or (UCase(pDestinationLayer.Name) = UCase(sSourceLayer)) Then
                    pRelSet = pRelClass.GetObjectsRelatedToObject(pFeature)
                    pRelSet.Reset()
                    If pRelSet.Count > 0 Then
                        pRelFeature = pRelSet.Next
                        Do Until pRelFeature Is Nothing
                            iSourceField = pRelFeature.Class.FindField(sSourceField)
                            iWeightedField = pRelFeature.Class.FindField(sWeightedField)
                            ' An object counts only when both its value and its weight are
                            ' non-null, so a null in either leaves both sums unchanged.
                            If Not IsDBNull(pRelFeature.Value(iSourceField)) AndAlso Not IsDBNull(pRelFeature.Value(iWeightedField)) Then
                                dSumWeightedSource += pRelFeature.Value(iSourceField) * pRelFeature.Value(iWeightedField)
                                dSumWeight += pRelFeature.Value(iWeightedField)
                            End If
                            pRelFeature = pRelSet.Next
                        Loop
                    End If
                End If
Restart:
                pRelClass = pRelEnum.Next
            Loop
            pFeature = pFCursor.NextFeature
        Loop
        ' When the total weight is 0, whether because no objects qualified or because the weights
        ' cancel, dAccumulate keeps whatever value the caller passed in.
        If Not dSumWeight = 0 Then dAccumulate = dSumWeightedSource / dSumWeight
        Return Err.Number

EH:

        Return Err.Number
    End Function
    ''' <summary>
    ''' Selects on pRelatedLayer the objects related to pFeature, through each relationship class
    ''' whose origin or destination layer carries pRelatedLayer's name. The layer's existing
    ''' selection is replaced, not merged.
    ''' </summary>
    Public Shared Function SelectFromRelation(ByRef pMap As IMap, ByRef pFeature As IFeature, ByRef pRelatedLayer As IFeatureLayer) As Integer
        'INPUT: pFeature -  feature input for relationship, relatedLayer - related layer
        'OUTPUT: SelectionSet of related features
        Dim pFClass As IFeatureClass, pRelFeature As IFeature
        Dim pFSet As ISelectionSet, pFSel As IFeatureSelection
        Dim pDataset As IDataset

        On Error GoTo EH

        pFSel = pRelatedLayer
        pFClass = pRelatedLayer.FeatureClass
        pDataset = pFClass
        ' A Nothing filter with esriSelectionOptionEmpty produces an empty selection bound to the
        ' class, which is then filled one OID at a time.
        pFSet = pFClass.Select(Nothing, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionEmpty, pDataset.Workspace)
        Dim strLayer As String = pRelatedLayer.Name
        Dim pRelEnum As IEnumRelationshipClass
        Dim pRelClass As IRelationshipClass
        Dim pRelSet As ISet
        pRelEnum = pFeature.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
        pRelClass = pRelEnum.Next
        Do Until pRelClass Is Nothing
            Dim pOriginLayer As IFeatureLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.OriginClass.AliasName)
            Dim pDestinationLayer As IFeatureLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.DestinationClass.AliasName)
            If (pOriginLayer Is Nothing) Or (pDestinationLayer Is Nothing) Then GoTo Restart
            If (UCase(pOriginLayer.Name) = UCase(strLayer)) Or (UCase(pDestinationLayer.Name) = UCase(strLayer)) Then
                pRelSet = pRelClass.GetObjectsRelatedToObject(pFeature)
                pRelSet.Reset()
                If pRelSet.Count > 0 Then
                    pRelFeature = pRelSet.Next
                    Do Until pRelFeature Is Nothing
                        ' Related objects are added by OID alone into a selection on
                        ' pRelatedLayer's class.
                        pFSet.Add(pRelFeature.OID)
                        pRelFeature = pRelSet.Next
                    Loop
                End If
            End If
Restart:
            pRelClass = pRelEnum.Next
        Loop

        ' The return value is set to 0 before the selection is applied. If applying the selection
        ' fails, the handler returns that error instead.
        SelectFromRelation = Err.Number
        pFSel.SelectionSet = pFSet
        pFSel.SelectionChanged()
        Exit Function
EH:

        Return Err.Number

    End Function
    ''' <summary>
    ''' Writes dAccumulate into field iTargetField of each object related to pFeature, through
    ''' relationship classes whose end layer is named sTargetLayer. Each object is stored as it is
    ''' changed. The same index is used for every related class, so the field must sit at that
    ''' position in each of them. An error part-way through leaves the earlier stores in place.
    ''' </summary>
    Public Shared Function SetRelatedFeaturesValue(ByRef pMap As IMap, ByRef pFeature As IFeature, ByRef sTargetLayer As String, ByRef iTargetField As Short, ByRef dAccumulate As Double) As Integer
        'Sets a value for a field to all features that are related (this iTargetField should be normalized within all objects of a class)
        'OUTPUT: Value written to field

        On Error GoTo EH

        Dim pRelFeature As IFeature
        Dim pRelEnum As IEnumRelationshipClass = pFeature.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
        Dim pRelClass As IRelationshipClass
        Dim pRelSet As ISet
        pRelClass = pRelEnum.Next
        Do Until pRelClass Is Nothing
            Dim pOriginLayer As IFeatureLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.OriginClass.AliasName)
            Dim pDestinationLayer As IFeatureLayer = ReturnLayerByFeatureClassAliasName(pMap, pRelClass.DestinationClass.AliasName)
            If (pOriginLayer Is Nothing) Or (pDestinationLayer Is Nothing) Then GoTo Restart
            If (UCase(pOriginLayer.Name) = UCase(sTargetLayer)) Or (UCase(pDestinationLayer.Name) = UCase(sTargetLayer)) Then
                pRelSet = pRelClass.GetObjectsRelatedToObject(pFeature)
                pRelSet.Reset()
                If pRelSet.Count > 0 Then
                    pRelFeature = pRelSet.Next
                    Do Until pRelFeature Is Nothing
                        ' Only indices above 0 are written, so -1 from FindField and field 0 both
                        ' leave the object unchanged.
                        If iTargetField > 0 Then
                            pRelFeature.Value(iTargetField) = dAccumulate
                            pRelFeature.Store()
                        End If
                        pRelFeature = pRelSet.Next
                    Loop
                End If
            End If
Restart:
            pRelClass = pRelEnum.Next
        Loop
        Return Err.Number

EH:

        Return Err.Number

    End Function
    ''' <summary>
    ''' Computes a weighted mean of sSourceField over the layer's selected features, with both field
    ''' indices found once on the layer's class. For example, 4 (weight 2) and 8 (weight 6) give (8
    ''' + 48) / 8 = 7. A total weight of 0 leaves dAccumulate unchanged.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesWeightedAverage(ByRef pFLayer As IFeatureLayer, ByRef sSourceField As String, ByRef sWeightedField As String, ByRef dAccumulate As Double) As Integer
        'Accumulate field values of selected features using specified weights
        'INPUT: pFLayer - layer name of selected features, sField - accumulated field name
        'OUTPUT: dAccumulate - average from weighted field
        Dim pFClass As IFeatureClass, pFeature As IFeature
        Dim pSelSet As ISelectionSet, pFSel As IFeatureSelection, pFCursor As IFeatureCursor
        Dim iSourceField As Short, iWeightedField As Short
        Dim dSumWeightedSource As Double, dSumWeight As Double

        On Error GoTo EH

        pFSel = pFLayer
        pFClass = pFLayer.FeatureClass
        iSourceField = pFClass.FindField(sSourceField)
        iWeightedField = pFClass.FindField(sWeightedField)
        pSelSet = pFSel.SelectionSet
        pSelSet.Search(Nothing, False, pFCursor)
        pFeature = pFCursor.NextFeature
        Do Until pFeature Is Nothing
            If Not IsDBNull(pFeature.Value(iSourceField)) AndAlso Not IsDBNull(pFeature.Value(iWeightedField)) Then
                dSumWeightedSource += pFeature.Value(iSourceField) * pFeature.Value(iWeightedField)
                dSumWeight += pFeature.Value(iWeightedField)
            End If
            pFeature = pFCursor.NextFeature
        Loop
        If Not dSumWeight = 0 Then dAccumulate = dSumWeightedSource / dSumWeight
        Return Err.Number

EH:

        Return Err.Number
    End Function
    ''' <summary>
    ''' Walks a table linked through ID and DownID columns, starting at pFeature. Upstream, it finds
    ''' rows whose DownID equals the current row's ID, and downstream, rows whose ID equals the
    ''' current DownID. lReviewedIDs serves as the work queue and lCheckIDs as the set of rows
    ''' already searched. Rows found go into pSearchedSet and become the selection on pFLayer, and
    ''' rows without a link value are added to colNullIDs.
    ''' </summary>
    Public Shared Function FindFlowElementsById(ByRef pFLayer As IFeatureLayer, ByRef pFeature As IFeature, lIDFld As Integer, lDownIDFld As Integer, ByRef bUpstream As Boolean, Optional ByRef colNullIDs As Collection = Nothing) As Integer
        'Finds upstream or downstream objects and selects them. This should be performed for various line layers.
        'INPUT: pFLayer - layer of objects to select, pFeature - outlet or inlet object to start the search, lIDFld - ID field in record layer, lDownIDFld - DownID field, bUpstream - true/false value for delineation flags to locate upstream or downstream objects, colNullIDs - objects that are missing DownIDs
        Dim pWorkspace As IWorkspace, pFClass As IFeatureClass, pTable As ITable, pRow As IRow, pCursor As ICursor
        Dim pFSel As IFeatureSelection, pQFilter As IQueryFilter, pSelectSet As ISelectionSet
        Dim pNextRow As IRow
        Dim pSearchedFeature As IFeature
        Dim lLoc As Integer
        Dim ID As Object
        Dim lCheckIDs As Collection, lReviewedIDs As Collection
        Dim lUpID As Integer
        Dim uValueFld As esriFieldType
        Dim lScratchID As String
        Dim lOID As Integer
        Dim X As Integer

        On Error GoTo EH

        Dim pSearchedSet As New ESRI.ArcGIS.esriSystem.SetClass

        pRow = pFeature
        ' A feature that is not a row ends the function with the default return of 0.
        If pRow Is Nothing Then Exit Function
        pTable = pRow.Table
        lCheckIDs = New Collection
        lReviewedIDs = New Collection
        ' The pairing is chosen here. Upstream, a current ID of 7 yields the where clause "<DownID
        ' field> = 7", while downstream the ID field is searched with the current row's DownID.
        If bUpstream Then
            lScratchID = pTable.Fields.Field(lDownIDFld).Name
            uValueFld = pTable.Fields.Field(lDownIDFld).Type
            lUpID = lIDFld
        Else
            lScratchID = pTable.Fields.Field(lIDFld).Name
            uValueFld = pTable.Fields.Field(lIDFld).Type
            lUpID = lDownIDFld
        End If
        '' Begin search upstream using record if of feature selected
        lReviewedIDs.Add(pRow.OID)
        If colNullIDs Is Nothing Then colNullIDs = New Collection

        ' The For bound is fixed at 1 on entry. Removing item lLoc and stepping lLoc back means
        ' each pass reads the first queued OID, and the loop ends only through the Exit For once
        ' the queue is empty.
        For lLoc = 1 To lReviewedIDs.Count
            '' Set up loop control variable
            lOID = lReviewedIDs(lLoc)

            '' Only search for objects missing from dataset
            If Not KeyInCollection(lCheckIDs, CStr(lOID)) Then
                '' Find feature with proper RecNo / OBJECTID in table
                pRow = pTable.GetRow(lOID)

                '' If row fails to show objects upstream or downstream then likely due to null adjacency
                If Not (IsDBNull(pRow.Value(lUpID))) Then
                    '' Get UpstreamID of current object
                    ID = pRow.Value(lUpID)

                    '' Create new query filter
                    pQFilter = New QueryFilter
                    '' Set where clause to UpstreamID to search object's Upstream objects
                    If Not uValueFld = esriFieldType.esriFieldTypeString Then
                        ' Numeric values are placed into the clause as they are. String values are
                        ' quoted, with embedded quotes doubled, so O'Neil becomes 'O''Neil'.
                        pQFilter.WhereClause = lScratchID & " = " & ID
                    Else
                        pQFilter.WhereClause = lScratchID & " = '" & Replace(CStr(ID), "'", "''") & "'"
                    End If
                    '' Create RecordSet from search
                    pCursor = pTable.Search(pQFilter, False)

                    '' Add found object to collection if it has upstream objects
                    pNextRow = pCursor.NextRow
                    Do While Not pNextRow Is Nothing
                        ' Found rows are both kept for the final selection and queued by OID so
                        ' that their own neighbours are searched.
                        pSearchedSet.Add(pNextRow)

                        ''if  reviewed collection doesn't include the OID, add it
                        If Not KeyInCollection(lReviewedIDs, CStr(pNextRow.OID)) Then
                            lReviewedIDs.Add(pNextRow.OID)
                        End If
                        pNextRow = pCursor.NextRow
                    Loop
                    ' The cursor is released on each pass rather than left for garbage collection.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                Else
                    ' A row with a null link value is recorded under its OID as a key, so it
                    ' appears at most once in colNullIDs.
                    If Not KeyInCollection(colNullIDs, CStr(pRow.OID)) Then colNullIDs.Add(pRow.OID, pRow.OID)
                End If

                '' Add object to collection of objects that don't need to be checked
                lCheckIDs.Add(pRow.OID, pRow.OID)
            End If
            ' Remove loc from lReviewConnectionS
            lReviewedIDs.Remove(lLoc)
            lLoc = lLoc - 1
            If lReviewedIDs.Count = 0 Then Exit For
        Next lLoc

        pSearchedSet.Reset()
        pFSel = pFLayer
        pFClass = pFLayer.FeatureClass
        pWorkspace = CType(pFClass, IDataset).Workspace
        ' The OIDs come from pFeature's table but are applied to a new empty selection on
        ' pFLayer's class.
        pSelectSet = pFClass.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeHybrid, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionEmpty, pWorkspace)
        For X = 1 To pSearchedSet.Count
            pSearchedFeature = pSearchedSet.Next
            pSelectSet.Add(pSearchedFeature.OID)
        Next
        ' The start feature is added as well, so it is selected even when nothing was found.
        pSelectSet.Add(pFeature.OID)
        ' The layer's previous selection is replaced, and SelectionChanged notifies listeners.
        pFSel.SelectionSet = pSelectSet
        pFSel.SelectionChanged()
        Return Err.Number
EH:
        Return Err.Number
    End Function
    ''' <summary>
    ''' Adds pField to the class, then opens and flushes an unfiltered update cursor before
    ''' releasing it. It returns the new field's index found by name, or -1 if any step raises an
    ''' error.
    ''' </summary>
    Public Shared Function AddFieldToFeatureClass(ByRef pFC As IFeatureClass, ByRef pField As IField) As Short
        'INPUT: pFC - feature class, pField - field
        'OUTPUT: index of added field in feature class if successful
        On Error GoTo EH

        pFC.AddField(pField)
        Dim pUpdCursor As IFeatureCursor = pFC.Update(Nothing, True)
        pUpdCursor.Flush()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpdCursor)

        Return pFC.FindField(pField.Name)
EH:
        AddFieldToFeatureClass = -1
    End Function

End Class
