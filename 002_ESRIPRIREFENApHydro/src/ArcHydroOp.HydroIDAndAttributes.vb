Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Geometry

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' The result text or error text goes to exMessage. Failures return 20003 and cancellation
    ''' returns 20000 as the string result.
    ''' </summary>
    Public Shared Function AssignHydroID(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal sIDFieldName As String, ByVal overwrite As Boolean, ByVal useSelected As Boolean, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pFields As IFields
        Dim pTable As ITable
        Dim pInputDS As IDataset
        Dim pLayer As IFeatureLayer
        Dim pSelection As ITableSelection
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim rowCount As Long
        Dim totalRows As Long
        Dim valueID As Long
        Dim lowValueID As Long
        Dim highValueID As Long
        Dim startID As Long
        Dim assignThisID As Boolean
        Dim addMessage As String
        Dim pgpUtils As IGPUtilities2
        Dim uidgen As ApUIDGen
        Dim pStepPro As IStepProgressor

        Try
            pgpUtils = New GPUtilitiesClass
            If apLayers.Count = 0 Then
                exMessage = "No layer exists in the selected map!"
                Return 20003
            End If

            '&&& To instantiate and initialize an instance of the uidGen... the instance should be create once at map level
            If uidgen Is Nothing Then
                uidgen = New ApUIDGen()
            End If

            '&&& Get step progressor that is used by the tool dialog
            Try
                If Not trackcancel Is Nothing Then
                    ' If trackcancel is not also a step progressor, the cast fails, the error is
                    ' ignored, and no progress is shown.
                    pStepPro = CType(trackcancel, ESRI.ArcGIS.esriSystem.IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            '&&& This next function call create a unique ID table if it is not present
            For Each pLayerRef As ApLayer In apLayers.Values
                '&&& Check all layers and make sure that at least one unique ID table exists and proceed to retrieve ID's
                ' If it doesn't then create it.
                If pLayerRef.LayerType = ApLayer.ApLayerType.ApFeatureLayer Then
                    pLayer = pLayerRef.pLayer
                    pInputDS = CType(pLayer.FeatureClass, IDataset)
                End If

                If pLayerRef.LayerType = ApLayer.ApLayerType.ApStandAloneTable Then
                    pTable = pLayerRef.pTable
                    pInputDS = pTable
                End If

                ' If the first layer is neither a feature layer nor a standalone table, no unique
                ' ID tables are created.
                If pInputDS Is Nothing Then Exit For

                Dim pInputWS As IWorkspace
                pInputWS = pInputDS.Workspace

                If pInputWS Is Nothing Then Exit For

                ' A missing progress manager falls back to the configured one, then to a new
                ' instance.
                If apProgMgr Is Nothing Then apProgMgr = apConfigWork.apProgMgr
                If apProgMgr Is Nothing Then apProgMgr = New ApProgworkMgr()

                '&&& Create the unique id tables if the are missing
                apProgMgr.CreateUniqueIdTables(pInputWS, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ProgworkKeyword), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.UniqueidKeyword), "LAYERKEY", "HYDROID", "LAYERNAME", "")

                ' Unique ID tables are created only in the workspace of the first layer that
                ' resolves to a dataset.
                Exit For
            Next

            Dim valueRng() As Double

            For Each pLayerRef As ApLayer In apLayers.Values
                addMessage = ""

                '&&& Check for Feature layer first
                If pLayerRef.LayerType = ApLayer.ApLayerType.ApFeatureLayer Then
                    pLayer = pLayerRef.pLayer
                    pInputDS = CType(pLayer.FeatureClass, IDataset)
                    pFields = pLayer.FeatureClass.Fields
                    pTable = CType(pLayer.FeatureClass, ITable)
                    addMessage = pLayer.FeatureClass.AliasName
                    pSelection = CType(pLayer, ITableSelection)
                    totalRows = pLayer.FeatureClass.FeatureCount(Nothing)
                End If
                '&&& Check for StandAloneTable
                If pLayerRef.LayerType = ApLayer.ApLayerType.ApStandAloneTable Then
                    pTable = pLayerRef.pTable
                    pInputDS = pTable
                    pFields = pTable.Fields
                    addMessage = pLayerRef.Name

                    If useSelected Then
                        '&&& See if the table is stand alone table in the map
                        pSelection = GDBHelper.ReturnStandAlonetable(pMap, pLayerRef.Name)
                    End If

                    totalRows = pTable.RowCount(Nothing)
                End If

                '&&& Check for the existence of the sIDFieldName; else return.
                If pFields.FindField(sIDFieldName) <= 0 Then
                    If GDBHelper.AddFieldGP(pLayerRef, sIDFieldName, exMessage) = False Then
                        exMessage = sIDFieldName & " field not found" & " in " & addMessage & " layer." & vbCrLf & "Failed to add " & sIDFieldName & " field."
                        Return 20003
                    End If
                End If

                pgpUtils.SetupEditSession(pTable)
                Dim fieldid As Long
                ' A layer with no rows still opens and closes an edit session but receives no IDs.
                If Not (pFields.FindField(sIDFieldName) <= 0 OrElse totalRows <= 0) Then
                    '&&& Get the field type for sIDFieldName
                    fieldid = pFields.FindField(sIDFieldName)
                    ' Only editable integer fields receive IDs. A field of any other type leaves
                    ' the layer unchanged, with no message.
                    If pFields.Field(fieldid).Type = esriFieldType.esriFieldTypeInteger And pFields.Field(fieldid).Editable Then
                        '&&& Get the rows to check
                        Dim pQFilter As IQueryFilter
                        If useSelected Then

                            Dim pSelectionSet As ISelectionSet
                            pSelectionSet = pSelection.SelectionSet
                            ' An empty selection on any layer ends the whole run with code 20003,
                            ' even if earlier layers already received IDs.
                            If pSelectionSet.Count = 0 Then
                                exMessage = "You must select features if you want to assign " & vbCrLf & sIDFieldName & "s to selected features only."
                                pgpUtils.CleanupEditSession(False)
                                Return 20003
                            End If
                            pQFilter = New QueryFilterClass

                            If pSelectionSet.Count > 0 Then
                                ' rowCount counts the whole selection even when only Null rows are
                                ' read, so IDs are reserved for every selected row. For example,
                                ' 10 selected rows with 3 Null values reserve 10 IDs, and only the
                                ' first 3 of them are written.
                                rowCount = pSelectionSet.Count
                                If overwrite Then
                                    pSelectionSet.Search(Nothing, False, pCursor)
                                Else
                                    pQFilter.WhereClause = sIDFieldName & " Is Null"
                                    pSelectionSet.Search(pQFilter, False, pCursor)
                                End If
                                pRow = pCursor.NextRow
                                ' The first row is read here to see whether any row qualifies. If
                                ' none does, rowCount becomes 0 and no IDs are reserved.
                                If pRow Is Nothing Then
                                    rowCount = 0
                                End If
                            End If
                        Else
                            If overwrite Then
                                pCursor = pTable.Search(Nothing, False)
                                rowCount = totalRows
                            Else
                                pQFilter = New QueryFilterClass
                                pQFilter.WhereClause = sIDFieldName & " Is Null"
                                pCursor = pTable.Search(pQFilter, False)
                                rowCount = pTable.RowCount(pQFilter)
                            End If

                            pRow = pCursor.NextRow
                        End If
                        If Not pRow Is Nothing Then
                            ' A row without an ObjectID ends the run with 20003, so this layer
                            ' and all later ones get no IDs.
                            If pRow.HasOID = False Then
                                exMessage = addMessage & " has no ObjectID; " & sIDFieldName & "s were not assigned."
                                pgpUtils.CleanupEditSession(False)
                                Return 20003
                            End If
                        End If

                        If rowCount > 0 Then
                            '&&& Get enough ID numbers
                            ReDim valueRng(1)
                            If Not (uidgen Is Nothing) Then
                                uidgen.GetUniqueIDs(addMessage, pTable, rowCount, valueRng, "HYDROID", "", "")
                            End If
                            ' lowValueID comes only from the first layer that gets IDs, while
                            ' highValueID is replaced by each later layer, so the final message
                            ' spans all layers. If layer A reserves 101 to 150 and layer B
                            ' reserves 151 to 160, the message reports 101 to 160.
                            If lowValueID = 0 Then lowValueID = valueRng(0)
                            ' This is the last ID reserved for the layer, which can be above the
                            ' last one actually written.
                            highValueID = valueRng(rowCount - 1)

                            '&&& Create and start step progressor
                            If Not pStepPro Is Nothing Then
                                Dim n As Long
                                n = rowCount
                                If n > 0 Then
                                    pStepPro.MaxRange = n
                                    pStepPro.MinRange = 0
                                    pStepPro.Message = "Assigning " & sIDFieldName
                                    pStepPro.StepValue = 100
                                    pStepPro.Position = 0
                                End If
                                pStepPro.Show()
                            End If

                            '&&& Assign ID numbers
                            startID = -1 '&&& don't forget to change this when you implement changes for edit sessions.
                            Dim x As Long = 0 '&&& Loop counter anad editSession counter

                            While Not pRow Is Nothing
                                If Not trackcancel Is Nothing Then
                                    If Not trackcancel.Continue Then
                                        exMessage = "Operation cancelled by the user"
                                        pgpUtils.CleanupEditSession(True)
                                        Return 20000
                                    End If
                                End If

                                ' startID starts at -1, so the first row visited takes valueRng(0)
                                ' and the k-th row takes valueRng(k - 1).
                                startID = startID + 1
                                x = x + 1
                                If overwrite = True Then
                                    assignThisID = True
                                Else
                                    ' Without overwrite each row is checked again for Null, so an
                                    ' existing ID is never replaced.
                                    If IsDBNull(pRow.Value(fieldid)) = True Then
                                        assignThisID = True
                                    Else
                                        assignThisID = False
                                    End If
                                End If

                                If assignThisID = True Then
                                    ' startID advances for every row read, including rows that are
                                    ' skipped, so a skipped row leaves its reserved ID unused.
                                    valueID = valueRng(startID)
                                    pRow.Value(fieldid) = valueID
                                    pRow.Store()
                                End If
                                pRow = pCursor.NextRow

                                'step the progress bar 
                                If Not pStepPro Is Nothing Then
                                    ' The bar steps only at startID 0, 100, 200 and so on, while
                                    ' MaxRange is set to the full row count.
                                    If startID Mod 100 = 0 Then
                                        pStepPro.Step()
                                        pStepPro.Message = "Assigning " & sIDFieldName & " in " & addMessage & " " & startID & "... Hit Esc to Cancel"
                                    End If
                                End If

                                '&&& Restart the edit session in batches. This limit is arbitrary but works well especially as the number gets larger.
                                If x = 5000 Then
                                    x = 0
                                    pgpUtils.CleanupEditSession(False)
                                    pgpUtils.SetupEditSession(pTable)
                                End If
                            End While
                            If Not pCursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                pCursor = Nothing
                            End If
                        End If
                    End If
                End If

                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

                ' False saves this layer's edits before the next layer opens its own session.
                pgpUtils.CleanupEditSession(False)
            Next

            Dim strMsg As String
            ' lowValueID stays 0 only when no layer received any IDs.
            If lowValueID = 0 Then
                strMsg = "There were no features with Null " & sIDFieldName & ", " & sIDFieldName & "s were not assigned to the selected layers."
            Else
                strMsg = sIDFieldName & "s were successfully assigned to the selected" & vbCrLf & " layers. The " & sIDFieldName & "s ranged from " & lowValueID & " to " & highValueID & "."
            End If
            exMessage = strMsg

        Catch ex As Exception
            ' True discards the edits in the open session. Batches saved at a 5000-row restart and
            ' layers finished earlier are kept.
            pgpUtils.CleanupEditSession(True) '&&& Safeguard logic rollback if error occurs.
            exMessage = ex.Message
            Return 20003
        Finally
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    '''''This method consolidates the attributes of the features in the source (sourceFC)
    '''''feature class to the target feature class using the relationship class that relates
    '''''them. The user specifies a field in the source feature class which is summarized for
    '''''each target feature from its related source features. If the target feature class
    '''''does not contain the field, the field is added automatically. The summary methods
    '''''include the operations of ApSummarizeOperation and the weighted average.
    Public Shared Function ConsolidateAttributes(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal apProgMgr As ApProgworkMgr, ByVal sourceFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal sourceField As String, ByVal pTargetFLayer As IFeatureLayer, ByVal targetField As String, ByVal weightedAverageField As String, ByVal useSelected As Boolean, ByVal sumOp As ApHydroConfig.ApSummarizeOperation, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pFCursor As IFeatureCursor
        Dim count As Long
        Dim resultCode As Long
        Dim pRelClass As IRelationshipClass
        Dim sumValue As Double
        Dim selectionSet As ISet
        Dim pStepPro As IStepProgressor
        Dim pgpUtils As IGPUtilities2

        Try
            pgpUtils = New GPUtilitiesClass

            '&&& Get the target fc. 
            Dim pTargetFC As IFeatureClass
            pTargetFC = pTargetFLayer.FeatureClass
            Dim idxTargetField As Integer

            '&&& Create the accumulated field if it doesn't exist.
            idxTargetField = pTargetFC.FindField(targetField)
            ' A missing target field is added as Double and looked up again. If it is still not
            ' found, the run stops with 20003.
            If idxTargetField < 0 Then
                Dim fieldType As String = GDBHelper.ReturnFieldTypeString(esriFieldType.esriFieldTypeDouble, exMessage)
                GDBHelper.AddFieldToObjectClass(pTargetFC.AliasName, targetField, fieldType, exMessage, False)
                idxTargetField = pTargetFC.FindField(targetField)
            End If
            If idxTargetField < 0 Then
                exMessage = targetField & " field is not found!"
                Return 20003
            End If

            '&&& Find the features in the target layer for which values will be summarized
            If useSelected = False Then
                pTargetFC = pTargetFLayer.FeatureClass
                pFCursor = pTargetFC.Search(Nothing, False)
                count = CType(pTargetFC, ITable).RowCount(Nothing)
            Else
                Dim pSelectionSet As ISelectionSet
                ' GetLayerSelection fills the cursor and count. Any text in exMessage after the
                ' call is treated as a failure.
                GDBHelper.GetLayerSelection(pTargetFLayer, pFCursor, count, exMessage, pSelectionSet, False)
                If exMessage <> "" Then
                    Return 20003
                End If
            End If

            '&&& Start the edit session
            pgpUtils.SetupEditSession(pTargetFC)
            Dim pTargetFeat As IFeature
            pTargetFeat = pFCursor.NextFeature

            ' The relationship is looked up by the alias name of the source feature class.
            pRelClass = GDBHelper.GetRelationshipByName(pTargetFC, sourceFC.AliasName)

            Try
                If Not trackcancel Is Nothing Then
                    pStepPro = CType(trackcancel, ESRI.ArcGIS.esriSystem.IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            If Not pStepPro Is Nothing Then
                If count > 0 Then
                    pStepPro.MaxRange = count
                    pStepPro.MinRange = 0
                    pStepPro.Message = "Consolidating values.."
                    pStepPro.StepValue = 1
                    pStepPro.Position = 0
                End If
            End If

            Dim rcount As Long
            rcount = 0
            Do Until pTargetFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pgpUtils.CleanupEditSession(True)
                        Return 20000
                    End If
                End If
                rcount = rcount + 1
                ' sumValue is reset for each target, so a target with no related source features
                ' is written as 0.
                sumValue = 0.0

                If Not pRelClass Is Nothing Then
                    selectionSet = pRelClass.GetObjectsRelatedToObject(CType(pTargetFeat, IObject))
                    selectionSet.Reset()
                Else
                    Throw New Exception("No relationship was found between " & pTargetFC.AliasName & " and " & sourceFC.AliasName & ".")
                End If

                If selectionSet.Count > 0 Then
                    If Not sumOp = ApHydroConfig.ApSummarizeOperation.ApWeightedAverage Then
                        resultCode = GDBHelper.AccumulateFieldValuesObj(sumOp, selectionSet, sourceField, sumValue)
                    Else
                        resultCode = GDBHelper.AccumulateFieldValuesWeightedAverageObj(selectionSet, sourceField, weightedAverageField, sumValue)
                    End If
                End If

                If resultCode <> 0 Then
                    exMessage = "Could not accumulate upstream values!"
                    Return 20003
                End If

                ' A target field at index 0 is never written.
                If idxTargetField > 0 Then
                    pTargetFeat.Value(idxTargetField) = sumValue
                    pTargetFeat.Store()
                End If

                pTargetFeat = pFCursor.NextFeature

                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                    pStepPro.Message = "Consolidating values " & rcount & ".. Hit Esc to Cancel"
                End If
            Loop

            pgpUtils.CleanupEditSession(False)

        Catch ex As Exception
            ' A single edit session covers every target feature, so an error discards all values
            ' written in this run.
            pgpUtils.CleanupEditSession(True)
            exMessage = ex.Message
            Return 20003
        Finally

            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string on success, "20000" on cancel, "20002" when HydroID is missing for
    ''' next-down tracing, and "20003" for other failures, with details in exMessage.
    ''' </summary>
    Public Shared Function AccumulateAttributes(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal apProgMgr As ApProgworkMgr, ByVal tracebyNetwork As Boolean, ByVal pTraceFLayer As IFeatureLayer, ByVal pGN As IGeometricNetwork, ByVal NextDownIDField As String, ByVal sourceFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal sourceField As String, ByVal pTargetFLayer As IFeatureLayer, ByVal targetField As String, ByVal weightedAverageField As String, ByVal useSelected As Boolean, ByVal sumOp As ApHydroConfig.ApSummarizeOperation, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pFCursor As IFeatureCursor
        Dim count As Long
        Dim resultCode As Long
        Dim pStepPro As IStepProgressor
        Dim pgpUtils As IGPUtilities2

        Try
            pgpUtils = New GPUtilitiesClass

            '&&& Get the target fc. 
            Dim pTargetFC As IFeatureClass
            pTargetFC = pTargetFLayer.FeatureClass
            Dim idxTargetField As Integer

            '&&& Create the accumulated field if it doesn't exist.
            idxTargetField = pTargetFC.FindField(targetField)
            If idxTargetField < 0 Then
                Dim fieldType As String = GDBHelper.ReturnFieldTypeString(esriFieldType.esriFieldTypeDouble, exMessage)
                GDBHelper.AddFieldToObjectClass(pTargetFC.AliasName, targetField, fieldType, exMessage, False)
                idxTargetField = pTargetFC.FindField(targetField)
            End If
            If idxTargetField < 0 Then
                exMessage = targetField & " field is not found!"
                Return 20003
            End If

            Dim pSelectionSet As ISelectionSet
            Dim changeSelection As Boolean
            ' With changeSelection True, the selection read here is kept in pSelectionSet and
            ' assigned back to the trace layer after the loop.
            changeSelection = True

            Dim pLayerFC As IFeatureClass

            '&&& Find the features in the trace layer for which values will be summarized
            If useSelected = False Then
                pLayerFC = pTraceFLayer.FeatureClass
                pFCursor = pLayerFC.Search(Nothing, False)
                count = CType(pLayerFC, ITable).RowCount(Nothing)
            Else
                GDBHelper.GetLayerSelection(pTraceFLayer, pFCursor, count, exMessage, pSelectionSet, changeSelection)
                If exMessage <> "" Then
                    Return 20003
                End If
            End If

            '&&& Start the edit session
            pgpUtils.SetupEditSession(pTargetFC)

            Try
                If Not trackcancel Is Nothing Then
                    pStepPro = CType(trackcancel, ESRI.ArcGIS.esriSystem.IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            If Not pStepPro Is Nothing Then
                If count > 0 Then
                    pStepPro.MaxRange = count
                    pStepPro.MinRange = 0
                    pStepPro.Message = "Accumulating values..."
                    pStepPro.StepValue = 1
                    pStepPro.Position = 0
                End If
            End If

            '''''Here, if tracebyNetwork equals true, then the feature is traced
            '''''using the pGN.
            Dim rcount As Long
            rcount = 0

            'for tracing by relationship... a lookup table will be used to find the objectID
            Dim lookupTable As ITable = Nothing
            ' Assigning Nothing to a Long gives 0.
            Dim idxLookupSearchValue As Long = Nothing

            'to find the HydroID, we open the p_FS table associated
            'with the target table
            'and use that to look up the pTargetFC objectID using the related objectID and searching on HydroID
            'we need a hydroID field in the fc to trace by.
            pLayerFC = pTraceFLayer.FeatureClass
            Dim fcName As String = pLayerFC.AliasName

            Dim idxHydroID As Long = Nothing
            Dim idxNextDownID As Long = Nothing
            If tracebyNetwork = False Then
                Dim pWS As IWorkspace = CType(pLayerFC, IDataset).Workspace
                ' The lookup table is the trace class alias plus "_FS", in the same workspace. If
                ' it is absent, lookupTable stays Nothing and idxLookupSearchValue stays 0.
                lookupTable = apProgMgr.pUtils.OpenTable(pWS, fcName & "_FS", "")

                If Not lookupTable Is Nothing Then
                    idxLookupSearchValue = lookupTable.FindField("FEATUREID")
                End If
                ' HydroID is required only when tracing by next-downstream links. Network tracing
                ' never reads it.
                idxHydroID = pLayerFC.FindField("HydroID")
                If idxHydroID = -1 Then
                    exMessage = "HydroID field not found!"
                    Return 20002
                End If

                ' NextDownIDField is not checked here, so a missing field leaves the index at -1.
                idxNextDownID = pLayerFC.FindField(NextDownIDField)
            End If

            '''''Here, the value of pTargetFeat is set to the pFCursor, stepping through
            '''''each feature in pFCursor, using pTargetFeat as a temporary variable to
            '''''hold features which are stepped through using the pFCursor. Since pFCursor
            '''''contains the list of features that you want to summarize, stepping through
            '''''each feature one by one will allow for each feature passing through loop to
            '''''represent a single feature that is being accounted for.
            Dim pTargetFeat As IFeature
            pTargetFeat = pFCursor.NextFeature

            While Not pTargetFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pgpUtils.CleanupEditSession(True)
                        Return 20000
                    End If
                End If
                rcount = rcount + 1
                ' sumValue is declared inside the loop, so each traced feature starts from 0.
                Dim sumValue As Double = 0.0
                If Not pStepPro Is Nothing Then
                    pStepPro.Message = "Tracing " & rcount & ".. Hit Esc to Cancel"
                End If
                Dim pNetElementsEnum As IEnumNetEID = Nothing
                Dim pJunctionsEnum As IEnumNetEID = Nothing
                If tracebyNetwork = False Then
                    Dim flowElements As Collection
                    flowElements = New Collection
                    resultCode = GDBHelper.FindFlowElementsById(pTraceFLayer, _
                                                                pTargetFeat, _
                                                                idxHydroID, idxNextDownID, True, _
                                                                lookupTable, idxLookupSearchValue, flowElements)
                Else
                    '''''If pTargetFeat is a polyline, we select the first point from the
                    '''''polyline and use that point to obtain the sum of the values
                    '''''upstream of that point and assign that to the polyline feature.
                    '''''If pTargetFeature is a point, we accumulate the upstream values
                    '''''of that point and assign that to the pTargetFeatures attribute field.
                    If pTargetFeat.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                        resultCode = NetworkHelper.FindFlowElements(ApConfigWork.pApProgMgr.pApp, pGN, CType(pTargetFeat.ShapeCopy, IPoint), 0, 0, exMessage, pNetElementsEnum, pJunctionsEnum)
                    End If
                    ' Features that are neither points nor polylines are not traced.
                    If pTargetFeat.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                        Dim pPoint As IPoint
                        pPoint = (CType(pTargetFeat.ShapeCopy, ICurve)).FromPoint
                        ' Compared with the point call, the polyline call passes 1 instead of 0 as
                        ' the fifth argument and takes the two enums in the opposite order.
                        resultCode = NetworkHelper.FindFlowElements(ApConfigWork.pApProgMgr.pApp, pGN, pPoint, 0, 1, exMessage, pJunctionsEnum, pNetElementsEnum)
                    End If
                End If

                If resultCode <> 0 Then
                    exMessage = "Could not select the upstream features!"
                    Return 20003
                End If

                If Not pStepPro Is Nothing Then
                    pStepPro.Message = "Accumulating " & rcount & ".. Hit Esc to Cancel"
                End If

                ' Feature classes are matched by alias name, both here and when choosing how to
                ' write the result.
                If fcName = sourceFC.AliasName Then
                    '''''When the traced feature class is the source feature class, the values
                    '''''of the field given by sourceField are summarized directly from the
                    '''''features of the trace layer.
                    If Not sumOp = ApHydroConfig.ApSummarizeOperation.ApWeightedAverage Then
                        resultCode = GDBHelper.AccumulateFieldValues(sumOp, pTraceFLayer, sourceField, sumValue)
                    Else
                        resultCode = GDBHelper.AccumulateFieldValuesWeightedAverage(pTraceFLayer, sourceField, weightedAverageField, sumValue)
                    End If
                Else
                    '''''If the feature class being summarized fcName differs from the source feature
                    '''''class then use the call below to get the relevant attributes from the related
                    '''''tables.
                    If Not sumOp = ApHydroConfig.ApSummarizeOperation.ApWeightedAverage Then
                        resultCode = GDBHelper.AccumulateFieldValuesFromRelationNew(sumOp, pTraceFLayer, sourceFC.AliasName, sourceField, sumValue)
                    Else
                        resultCode = GDBHelper.AccumulateFieldValuesWeightedAverageFromRelationNew(pTraceFLayer, sourceFC.AliasName, sourceField, weightedAverageField, sumValue)
                    End If
                End If

                If resultCode <> 0 Then
                    exMessage = "Could not accumulate upstream values!"
                    Return 20003
                End If

                If Not pStepPro Is Nothing Then
                    pStepPro.Message = "Assigning " & rcount & ".. Hit Esc to Cancel"
                End If

                ' When the trace layer is the target, the sum is stored on the traced feature
                ' itself. Otherwise it is written to the related target features.
                If fcName = pTargetFC.AliasName Then
                    If idxTargetField > 0 Then
                        pTargetFeat.Value(idxTargetField) = sumValue
                        pTargetFeat.Store()
                    End If
                Else
                    If GDBHelper.SetRelatedFeaturesValueNew(pTargetFeat, pTargetFC.AliasName, idxTargetField, sumValue) <> 0 Then
                        exMessage = "Could not assign the accumulated values to related features!"
                        Return 20003
                    End If
                End If

                pTargetFeat = pFCursor.NextFeature

                '&&& Update progress bar
                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                    pStepPro.Message = "Accumulating values " & rcount & ".. Hit Esc to Cancel"
                End If
            End While

            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            pgpUtils.CleanupEditSession(False)

            '&&& RESET SELECTION
            If Not pSelectionSet Is Nothing Then
                If Not pMap Is Nothing Then
                    CType(pTraceFLayer, IFeatureSelection).SelectionSet = pSelectionSet
                    CType(pMap, ISelectionEvents).SelectionChanged()
                    CType(pMap, IActiveView).Refresh()
                End If
            End If

            Return ""

        Catch ex As Exception
            ' All edits of the run share one edit session, so an error discards every value
            ' written so far.
            pgpUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return 20003
        Finally
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function

End Class
