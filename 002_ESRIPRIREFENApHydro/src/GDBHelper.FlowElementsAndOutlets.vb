' Traces hydrologic features up or down a flow network and summarises or writes values for
' features linked by relationship classes. The tracer puts its result into the layer's feature
' selection. The accumulation functions read whatever selection the layer currently holds, such as
' the one the tracer leaves, and reduce one field to a single number. SetRelatedFeaturesValueNew
' can then write such a number into related features. The two outlet finders follow next-down IDs
' or a drainage point to an outlet ID and report a status code, with their results in ByRef
' arguments. Each function releases its COM cursors explicitly, usually again in Finally.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Imports System.Runtime.InteropServices

Partial Public Class GDBHelper

    ''' <summary>
    ''' Finds every row reachable from pFeature by following ID and next-down-ID links, and
    ''' optionally links from a split table, in the chosen direction. It then replaces the layer's
    ''' selection with those rows plus the start feature. It returns Err.Number, and returns 0 if
    ''' the start feature is missing.
    ''' </summary>
    Public Shared Function FindFlowElementsById(ByVal pFLayer As IFeatureLayer, ByVal pFeature As IFeature, ByVal lIDFld As Long, _
                                                ByVal lDownIDFld As Long, ByVal bUpstream As Boolean, _
                                                 ByVal pSplitTable As ITable, ByVal lFeatureIDFld As Long, _
                                                Optional ByVal colNullIDs As Collection = Nothing) As Long
        Dim pFromCursor As ICursor
        Dim pRelCursor As ICursor
        Try
            Dim lID As Long
            Dim sId As String, sDownID As String
            Dim pTable As ITable, pFromRow As IRow, pRow As IRow, pDownRow As IRow
            Dim pQf As IQueryFilter

            Dim vID As Object, vDownID As Object
            Dim sDownIDFldName As String, eDownIDFldType As esriFieldType
            Dim sIDFldName As String, eIDFldType As esriFieldType
            Dim pSearch As Collection
            Dim pSelected As Collection
            Dim i As Long, X As Integer, lTargetId As Long
            Dim pTargetFeat As IFeature
            Dim varTargetId As Object
            Dim pSSet As ISet
            Dim sFromIDFldName As String, sToIDFldName As String
            Dim lSplitSearchIDField As Long
            Dim lNRows As Long
            Dim pRelRow As IRow
            Dim varSearchId As Object
            Dim lOIDFld As Long
            Dim pQFLow As IQueryFilter


            ' Holds every row found, for building the selection at the end; a row reached by two
            ' routes can be added more than once.
            pSSet = New ESRI.ArcGIS.esriSystem.Set
            pRow = pFeature
            ' Jumps to the label at the end, so the function returns its default of 0 and leaves
            ' the selection unchanged.
            If pRow Is Nothing Then GoTo Err

            pTable = pRow.Table
            pSelected = New Collection
            pSearch = New Collection
            X = 500
            pRelCursor = Nothing

            pFromCursor = Nothing
            pRelCursor = Nothing

            ' Keeps the original ID column index before the downstream branch reassigns lIDFld;
            ' this column's value is what the split table is matched against.
            lOIDFld = lIDFld
            ' Upstream, rows whose down-ID column equals the current row's ID are its upstream
            ' neighbours. Downstream, lIDFld is switched to the down-ID column, and rows whose ID
            ' equals that value are the next ones down. Example: the current ID is 7 and its
            ' down-ID is 9; upstream searches downID = 7, downstream searches ID = 9.
            If bUpstream Then
                sIDFldName = pTable.Fields.Field(lDownIDFld).Name
                eIDFldType = pTable.Fields.Field(lDownIDFld).Type

                'Use feature's hydroid as the 'key' to look into the near tbl; if it's not null
                'that key represents the downid in the near tbl.
                lIDFld = lIDFld

                sToIDFldName = "NEXTDOWNID"
                sFromIDFldName = "FEATUREID"
            Else
                sIDFldName = pTable.Fields.Field(lIDFld).Name
                eIDFldType = pTable.Fields.Field(lIDFld).Type
                lIDFld = lDownIDFld

                sFromIDFldName = "NEXTDOWNID"
                sToIDFldName = "FEATUREID"
            End If
            lTargetId = -1
            lSplitSearchIDField = -1
            lNRows = -1
            ' The split table is consulted only when it is supplied and has rows;
            ' lSplitSearchIDField is the column whose value names the linked feature.
            If Not pSplitTable Is Nothing Then
                lNRows = pSplitTable.RowCount(Nothing)
                lSplitSearchIDField = pSplitTable.FindField(sFromIDFldName)
            End If

            'Return search
            pSearch.Add(pRow.OID)
            If colNullIDs Is Nothing Then colNullIDs = New Collection
            ' Works as a queue. The upper bound is evaluated once, as 1, and every pass removes
            ' item 1 and resets X to 0, so each pass handles the current head. The loop ends only
            ' when the queue is empty.
            For X = 1 To pSearch.Count
                lID = pSearch(X)
                ' pSelected is keyed by OID, so a row that is queued again after it has been
                ' expanded is not searched a second time. This keeps the walk finite on looping
                ' links.
                If Not KeyInCollection(pSelected, lID) Then
                    pFromRow = pTable.GetRow(lID)
                    ' A row whose link value is null cannot be followed; its OID is recorded in
                    ' colNullIDs instead.
                    If Not IsDBNull(pFromRow.Value(lIDFld)) Then
                        vID = pFromRow.Value(lIDFld)

                        pQf = New QueryFilter


                        ' String keys are quoted and other keys are inserted bare, e.g. ID = 'A12'
                        ' against ID = 42.
                        If eIDFldType = esriFieldType.esriFieldTypeString Then
                            pQf.WhereClause = sIDFldName & " = '" & vID & "'"
                        Else
                            pQf.WhereClause = sIDFldName & " = " & vID
                        End If
                        ' Extra links: split rows whose sToIDFldName equals this row's ID give, in
                        ' sFromIDFldName, a HYDROID to follow. Upstream, a split row with
                        ' NEXTDOWNID = 7 and FEATUREID = 15 queues the feature with HYDROID 15.
                        ' This where clause is never quoted.
                        If lNRows > 0 AndAlso Not pSplitTable Is Nothing Then
                            Dim vFeatureID As Object
                            vFeatureID = pFromRow.Value(lOIDFld)

                            Dim pSplitQf As IQueryFilter = New QueryFilter
                            pSplitQf.WhereClause = sToIDFldName & " = " & vFeatureID
                            pRelCursor = pSplitTable.Search(pSplitQf, False)
                            Dim pSplitRow As IRow = pRelCursor.NextRow
                            Do While Not pSplitRow Is Nothing
                                varSearchId = pSplitRow.Value(lSplitSearchIDField)

                                If Not IsDBNull(varSearchId) Then
                                    pQFLow = New QueryFilter
                                    pQFLow.WhereClause = "HYDROID = " & varSearchId
                                    pFromCursor = pTable.Search(pQFLow, False)
                                    pDownRow = pFromCursor.NextRow
                                    Do While Not pDownRow Is Nothing
                                        pSSet.Add(pDownRow)
                                        If Not KeyInCollection(pSearch, pDownRow.OID) Then
                                            pSearch.Add(pDownRow.OID, , , )
                                        End If
                                        pDownRow = pFromCursor.NextRow
                                    Loop
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromCursor)
                                    pFromCursor = Nothing
                                End If
                                pSplitRow = pRelCursor.NextRow
                            Loop
                            If Not pRelCursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelCursor)
                                pRelCursor = Nothing
                            End If
                        End If
                        ' Follows the regular ID/down-ID link and queues any neighbour not already
                        ' waiting.
                        pFromCursor = pTable.Search(pQf, False)
                        pDownRow = pFromCursor.NextRow
                        Do While Not pDownRow Is Nothing
                            pSSet.Add(pDownRow)
                            If Not KeyInCollection(pSearch, pDownRow.OID) Then
                                pSearch.Add(pDownRow.OID, , , )
                            End If
                            pDownRow = pFromCursor.NextRow
                        Loop

                        ' Releases the cursor before the next queue item opens another; Finally
                        ' covers only the one still open on an exception.
                        If Not pFromCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromCursor)
                            pFromCursor = Nothing
                        End If

                    Else
                        ' Keyed by OID, so each null-link row is listed once. When the caller
                        ' passes no collection, a local one is created and the list is not
                        ' returned.
                        If Not KeyInCollection(colNullIDs, pFromRow.OID) Then
                            colNullIDs.Add(pFromRow.OID, pFromRow.OID)
                        End If
                    End If
                    pSelected.Add(pFromRow.OID, pFromRow.OID, , )
                End If

                ' Removing the head and stepping X back makes the next iteration read the new item
                ' 1.
                pSearch.Remove(X)
                X = X - 1
                If pSearch.Count = 0 Then Exit For
            Next



            pSSet.Reset()
            Dim pFS As IFeatureSelection
            pFS = pFLayer

            Dim pFCls As IFeatureClass
            pFCls = pFLayer.FeatureClass
            Dim pWk As IWorkspace
            pWk = CType(pFCls, IDataset).Workspace

            Dim pSelSet As ISelectionSet
            ' Starts from an empty selection set on the layer's workspace, so the previous
            ' selection is replaced, not extended.
            pSelSet = pFCls.Select(Nothing, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionEmpty, pWk)

            ' The loop count is the set's size, so duplicate entries just add the same OID again.
            For X = 1 To pSSet.Count
                Dim pFE As IFeature
                pFE = pSSet.Next
                pSelSet.Add(pFE.OID)
            Next X
            ' The start feature is added even when no neighbour was found.
            pSelSet.Add(pFeature.OID)
            pFS.SelectionSet = pSelSet
            pFS.SelectionChanged()



            FindFlowElementsById = Err.Number

        Catch ex As Exception
            FindFlowElementsById = Err.Number
        Finally
            If Not pRelCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelCursor)
                pRelCursor = Nothing
            End If
            If Not pFromCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromCursor)
                pFromCursor = Nothing
            End If
        End Try
Err:
    End Function
    ''' <summary>
    ''' For each relationship class of the feature whose origin or destination alias matches
    ''' sTargetLayer (ignoring case), writes dAccumulate into field iTargetField of every related
    ''' object and stores it. It returns Err.Number.
    ''' </summary>
    Public Shared Function SetRelatedFeaturesValueNew(ByVal pFeature As IFeature, _
                                          ByVal sTargetLayer As String, ByVal iTargetField As Integer, _
                                          ByRef dAccumulate As Double) As Long
        Try
            Dim pUtil As New ApFramework.ApUtilsGen
            Dim pTargetFeat As IFeature
            Dim varTargetId As Object
            Dim pRelClasses As IEnumRelationshipClass
            Dim pRelClass As IRelationshipClass
            Dim pSSet As ISet
            Dim pTargetOC As IObjectClass
            Dim pSourceOC As IObjectClass

            pRelClasses = pFeature.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pRelClasses.Next
            Do Until pRelClass Is Nothing
                pTargetOC = pRelClass.OriginClass
                pSourceOC = pRelClass.DestinationClass
                If Not (pTargetOC Is Nothing Or pSourceOC Is Nothing) Then
                    If UCase(pTargetOC.AliasName) = UCase(sTargetLayer) Or UCase(pSourceOC.AliasName) = UCase(sTargetLayer) Then
                        pSSet = pRelClass.GetObjectsRelatedToObject(pFeature)
                        pSSet.Reset()
                        If pSSet.Count > 0 Then
                            pTargetFeat = pSSet.Next
                            Do Until pTargetFeat Is Nothing
                                ' Field indexes of 0 or less are skipped, so -1 from a failed
                                ' FindField writes nothing.
                                If iTargetField > 0 Then
                                    pTargetFeat.Value(iTargetField) = dAccumulate
                                    pTargetFeat.Store()
                                End If
                                pTargetFeat = pSSet.Next
                            Loop
                        End If
                    End If
                End If
                pRelClass = pRelClasses.Next
            Loop

            SetRelatedFeaturesValueNew = Err.Number
        Catch ex As Exception
            SetRelatedFeaturesValueNew = Err.Number
        End Try
    End Function


    ''' <summary>
    ''' Gathers the non-null values of sField from all objects related to any selected feature
    ''' through relationship classes whose origin or destination alias matches sSourceLayer. It
    ''' reduces them with GetStatistics into dAccumulate. It returns Err.Number.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesFromRelationNew(ByVal Operation As ApHydroConfig.ApSummarizeOperation, ByVal pFLayer As IFeatureLayer, _
                                                      ByVal sSourceLayer As String, _
                                          ByVal sField As String, _
                                          ByRef dAccumulate As Double) As Long
        Dim ftrCursor As IFeatureCursor
        Try
            Dim pUtil As New ApFramework.ApUtilsGen
            Dim pFS As IFeatureSelection
            Dim pFCls As IFeatureClass
            Dim pSSet As ISelectionSet
            Dim bUseBaseClause As Boolean
            Dim lFldIndex As Integer
            Dim pFeat As IFeature, pSourceFeat As IFeature
            Dim pRelClasses As IEnumRelationshipClass
            Dim pRelClass As IRelationshipClass
            Dim pSSet2 As ISet
            Dim Max As Double, lngCount As Long
            Dim pTargetOC As IObjectClass
            Dim pSourceOC As IObjectClass
            Dim sName As String
            Dim arValues() As Double


            pFS = pFLayer
            pFCls = pFLayer.FeatureClass
            pSSet = pFS.SelectionSet
            bUseBaseClause = False

            ' The selection cursor covers only the selected features; a null filter takes all of
            ' them.
            pSSet.Search(Nothing, bUseBaseClause, ftrCursor)
            pFeat = ftrCursor.NextFeature

            Max = 0
            lngCount = 0
            Do While Not pFeat Is Nothing

                pRelClasses = pFeat.Class.RelationshipClasses(esriRelRole.esriRelRoleAny)
                pRelClass = pRelClasses.Next
                Do Until pRelClass Is Nothing

                    pTargetOC = pRelClass.OriginClass
                    pSourceOC = pRelClass.DestinationClass
                    If Not (pTargetOC Is Nothing Or pSourceOC Is Nothing) Then
                        If UCase(pTargetOC.AliasName) = UCase(sSourceLayer) Or UCase(pSourceOC.AliasName) = UCase(sSourceLayer) Then
                            pSSet2 = pRelClass.GetObjectsRelatedToObject(pFeat)
                            pSSet2.Reset()
                            If pSSet2.Count > 0 Then
                                pSourceFeat = pSSet2.Next
                                Do Until pSourceFeat Is Nothing
                                    ' The index is looked up for each object because related
                                    ' objects can belong to different classes.
                                    lFldIndex = pSourceFeat.Class.FindField(sField)
                                    If Not IsDBNull(pSourceFeat.Value(lFldIndex)) Then
                                        ' Grows the array by one per non-null value, so it holds
                                        ' exactly lngCount entries; values from objects reached
                                        ' through several selected features are counted each time.
                                        ReDim Preserve arValues(lngCount)
                                        arValues(lngCount) = pSourceFeat.Value(lFldIndex)
                                        lngCount = lngCount + 1
                                    End If
                                    pSourceFeat = pSSet2.Next
                                Loop

                            End If
                        End If
                    End If
                    pRelClass = pRelClasses.Next
                Loop
                pFeat = ftrCursor.NextFeature
            Loop
            ' Setting the cursor to Nothing after releasing it keeps Finally from releasing it
            ' twice.
            If Not ftrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ftrCursor)
                ftrCursor = Nothing
            End If
            ' With no values found, an unallocated array and a count of 0 are passed on.
            dAccumulate = GetStatistics(arValues, lngCount, Operation)
            AccumulateFieldValuesFromRelationNew = Err.Number


        Catch ex As Exception
            AccumulateFieldValuesFromRelationNew = Err.Number
        Finally
            If Not ftrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ftrCursor)
                ftrCursor = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same reduction as the relation version, but over sField of the layer's own selected
    ''' features; null values are left out of both the array and the count.
    ''' </summary>
    Public Shared Function AccumulateFieldValues(ByVal Operation As ApHydroConfig.ApSummarizeOperation, ByVal pFLayer As IFeatureLayer, _
                                                      ByVal sField As String, _
                                          ByRef dAccumulate As Double) As Long
        Dim ftrCursor As IFeatureCursor
        Try
            Dim pFS As IFeatureSelection
            Dim pFCls As IFeatureClass
            Dim pSSet As ISelectionSet
            Dim bUseBaseClause As Boolean
            Dim pFeat As IFeature
            Dim Max As Double, lngCount As Long
            Dim lValueField As Integer
            Dim dValue As Double
            Dim arValues() As Double

            pFS = pFLayer
            pFCls = pFLayer.FeatureClass
            lValueField = pFCls.FindField(sField)
            pSSet = pFS.SelectionSet
            bUseBaseClause = False

            pSSet.Search(Nothing, bUseBaseClause, ftrCursor)
            pFeat = ftrCursor.NextFeature


            lngCount = 0
            Do While Not pFeat Is Nothing
                If Not IsDBNull(pFeat.Value(lValueField)) Then
                    ReDim Preserve arValues(lngCount)
                    arValues(lngCount) = pFeat.Value(lValueField)
                    lngCount = lngCount + 1
                End If
                pFeat = ftrCursor.NextFeature
            Loop
            If Not ftrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ftrCursor)
                ftrCursor = Nothing
            End If
            ' The result only goes to dAccumulate; the return value is set only on the exception
            ' path.
            dAccumulate = GetStatistics(arValues, lngCount, Operation)


        Catch ex As Exception
            AccumulateFieldValues = Err.Number
        Finally
            If Not ftrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ftrCursor)
                ftrCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Weighted average over the selected features: sSourceField is the value and sWeightedField
    ''' the weight. Features where either is null are ignored. Example: values 10 and 20 with
    ''' weights 2 and 3 give (20 + 60) / 5 = 16.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesWeightedAverage(ByVal pFLayer As IFeatureLayer, sSourceField As String, sWeightedField As String, _
                                          ByRef dAccumulate As Double) As Long
        Dim ftrCursor As IFeatureCursor
        Try
            Dim pFS As IFeatureSelection
            Dim pFCls As IFeatureClass
            Dim pSSet As ISelectionSet
            Dim bUseBaseClause As Boolean
            Dim pFeat As IFeature
            Dim Max As Double, lngCount As Long
            Dim lIDFld As Integer, lValueFld As Integer
            Dim dSum As Double, dFactor As Double

            pFS = pFLayer
            pFCls = pFLayer.FeatureClass
            lIDFld = pFCls.FindField(sSourceField)
            lValueFld = pFCls.FindField(sWeightedField)

            pSSet = pFS.SelectionSet
            bUseBaseClause = False

            pSSet.Search(Nothing, bUseBaseClause, ftrCursor)
            pFeat = ftrCursor.NextFeature

            Do While Not pFeat Is Nothing
                If Not IsDBNull(pFeat.Value(lIDFld)) Then
                    If Not IsDBNull(pFeat.Value(lValueFld)) Then
                        dSum = dSum + pFeat.Value(lIDFld) * pFeat.Value(lValueFld)
                        dFactor = dFactor + pFeat.Value(lValueFld)
                    End If
                End If
                pFeat = ftrCursor.NextFeature
            Loop
            ' When the weights sum to 0, or nothing qualifies, dAccumulate keeps the value the
            ' caller passed in.
            If dFactor <> 0 Then
                dAccumulate = dSum / dFactor
            End If

        Catch ex As Exception
            AccumulateFieldValuesWeightedAverage = Err.Number
        Finally
            If Not ftrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ftrCursor)
                ftrCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Assigns the geometry to the feature's shape without storing it; returns False when the
    ''' assignment throws.
    ''' </summary>
    Public Shared Function SetShape(ByVal pFeature As IFeature, ByVal pGeom As IGeometry, ByVal strMsg As String) As Boolean
        Dim bRet As Boolean
        Try
            pFeature.Shape = pGeom
            bRet = True
        Catch ex As Exception
            strMsg = "Set Shape: " & ex.Message
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Adds to pTable a copy of each field in pFields that the table lacks by name. OID and
    ''' geometry fields are skipped, and for a feature class so are its area and length fields. It
    ''' returns False on any exception, keeping fields already added.
    ''' </summary>
    Public Shared Function EnsureFieldsExist _
       (ByVal pTable As ITable, ByVal pFields As IFields) _
       As Boolean
        Try
            Dim i As Long, lFldIndex As Long
            Dim j As Long
            Dim pClone As IClone
            Dim bIsFC As Boolean
            Dim pFC As IFeatureClass
            Dim sAreaFldName As String, sLenFldName As String
            Dim pFld As IField
            Dim pFlds As IFields

            bIsFC = False
            ' A feature class maintains its own area and length fields, so they must not be added
            ' as ordinary fields.
            If TypeOf pTable Is IFeatureClass Then
                'Check only if feature class has indexed field:
                bIsFC = True
                pFC = pTable
                sAreaFldName = ""
                sLenFldName = ""

                pFld = pFC.AreaField
                If Not pFld Is Nothing Then
                    sAreaFldName = pFld.Name
                End If
                pFld = pFC.LengthField
                If Not pFld Is Nothing Then
                    sLenFldName = pFld.Name
                End If

                ' Tables without such fields fall back to these common names, so template fields
                ' with these names are still skipped.
                If sAreaFldName = "" Then sAreaFldName = "SHAPE_AREA"
                If sLenFldName = "" Then sLenFldName = "SHAPE_LENGTH"
            End If

            pFlds = pTable.Fields
            For i = 0 To pFields.FieldCount - 1
                pFld = pFields.Field(i)
                ' 1000 is a non-negative placeholder meaning skip; only a FindField result of -1
                ' triggers an add.
                lFldIndex = 1000
                If bIsFC = True Then
                    If pFld.Type <> esriFieldType.esriFieldTypeOID And pFld.Type <> esriFieldType.esriFieldTypeGeometry And _
                       UCase(pFld.Name) <> UCase(sAreaFldName) And _
                       UCase(pFld.Name) <> UCase(sLenFldName) Then
                        lFldIndex = pFlds.FindField(pFld.Name)
                    End If
                Else
                    If pFld.Type <> esriFieldType.esriFieldTypeOID And pFld.Type <> esriFieldType.esriFieldTypeGeometry Then
                        lFldIndex = pFlds.FindField(pFld.Name)
                    End If
                End If
                If lFldIndex < 0 Then
                    pClone = pFld
                    ' The clone is added, not the caller's field object.
                    pTable.AddField(pClone.Clone)
                End If
            Next i
            EnsureFieldsExist = True
            Exit Function
        Catch
            EnsureFieldsExist = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Follows next-down IDs from pAFeature through the area layer until it reaches an area whose
    ''' outlet-ID field holds a value other than 0 or -1. It returns 1 and sets lOutletID. Example:
    ''' the start has next-down 5, area 5 has outlet 0 and next-down 7, and area 7 has outlet 123,
    ''' so the result is 1 with lOutletID = 123.
    ''' </summary>
    Public Shared Function OutletByNextDownID(ByRef lOutletID As Long, _
                                 ByVal pAFeature As IFeature, _
                                 ByVal pAreaLayer As IFeatureLayer, _
                                 ByVal lngNDIDFld As Long, _
                                 ByVal strAHIDFld As String, ByVal lngAIDFld As Long, _
                                 Optional ByRef lBadOID As Long = 0, _
                                 Optional ByRef exMessage As String = "") As Long

        'Return Values:
        '   1: Outlet lOutlet found
        '   -1: Outlet not found (containing hydroarea is outlet). 
        '   -2: ro field for pAFeature is null
        '   -3: No containing hydroarea found
        '   0: Error (exception), message in exMessage
        Dim pFeatCursor As IFeatureCursor
        Try
            Dim pQFilter As IQueryFilter
            Dim pNextFeat As IFeature
            Dim pTempFeat As IFeature

            pTempFeat = pAFeature
            Do
                ' A null next-down value ends the walk with -2, and lBadOID names the area where
                ' it was found.
                If Not (IsDBNull(pTempFeat.Value(lngNDIDFld))) Then
                    pQFilter = New QueryFilter
                    pQFilter.WhereClause = strAHIDFld & " = " & _
                                         pTempFeat.Value(lngNDIDFld)
                    ' Each step opens a new cursor, so the previous one is released first.
                    If Not pFeatCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = pAreaLayer.Search(pQFilter, False)
                    pNextFeat = pFeatCursor.NextFeature
                    If Not pNextFeat Is Nothing Then
                        ' An area whose next-down ID returns the same area as the current area
                        ' ends the chain with -1.
                        If pNextFeat.OID = pTempFeat.OID AndAlso pNextFeat.Class Is pTempFeat.Class Then
                            Exit Do
                        Else
                            ' Outlet values 0 and -1 count as no outlet, so the walk moves on to
                            ' the found area.
                            If (Not IsDBNull(pNextFeat.Value(lngAIDFld))) AndAlso _
                               ((pNextFeat.Value(lngAIDFld) <> 0) And (pNextFeat.Value(lngAIDFld) <> -1)) Then
                                OutletByNextDownID = 1
                                lOutletID = pNextFeat.Value(lngAIDFld)
                                Exit Function
                            End If
                        End If

                    Else
                        'no containing hydroarea???????
                        OutletByNextDownID = -3
                        ' No area carries the requested ID; lBadOID is the area whose next-down
                        ' value led nowhere.
                        lBadOID = pTempFeat.OID
                        Exit Function
                    End If
                    If pNextFeat Is Nothing Then Exit Do
                    pTempFeat = pNextFeat
                Else
                    'ro field for pAFeature is null
                    lBadOID = pTempFeat.OID
                    OutletByNextDownID = -2
                    Exit Function
                End If
            Loop
            ' Reached only when an area points back to itself, meaning the chain ends without an
            ' outlet.
            OutletByNextDownID = -1
        Catch ex As Exception
            ' The function still returns its default of 0 here, with the reason in exMessage.
            exMessage = ex.Message
        Finally
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds the drainage point whose ID equals the area's ID field and takes the nearest junction
    ''' within dblSearchTol of it. It returns 1 with that junction's ID in lOutletID, or a negative
    ''' status with lBadOID naming the feature at fault. An exception returns 0.
    ''' </summary>
    Public Shared Function OutletByDrainID(ByRef lOutletID As Long, _
                                         ByVal pAFeature As IFeature, _
                                         ByVal lAreaHydroIDField As Long, _
                                         ByVal pDrainPtLayer As IFeatureLayer, _
                                         ByVal lngPDIDFld As Long, _
                                         ByVal dblSearchTol As Double, _
                                         ByVal pJunctionLayer As IFeatureLayer, _
                                         ByVal lngJIDFld As Long, _
                                         Optional ByRef lBadOID As Long = 0) As Long
        'Return values:
        '   1: Exact outlet found 
        '   -1: Outlet not found 
        '   -2: DrainID field of containing hydroarea is null
        '   -3: Containing hydroarea found, OutletID is null
        '   -4: Containing drainage point not found (include hydroid in message)
        '   0: Error (exception)
        Dim pDrainFeatCursor As IFeatureCursor
        Dim pTopoOp As ITopologicalOperator
        Dim pSearchCursor As IFeatureCursor
        Try

            Dim pQFilter As IQueryFilter
            Dim pDrainFeat As IFeature
            Dim pBufferGeom As IGeometry
            Dim lNRows As Long
            Dim sDrainWC As String
            Dim pJunctionFeat As IFeature
            Dim pJunctionFeatNew As IFeature
            Dim pDrainPt As IPoint, pMinPt As IPoint
            Dim dX As Double, dY As Double, dXDiff As Double, dYDiff As Double
            Dim dTempDist As Double
            Dim dMinDist As Double = Double.MaxValue
            Dim strPtID As String
            Dim sOutletID As String

            strPtID = pDrainPtLayer.FeatureClass.Fields.Field(lngPDIDFld).Name
            'find drain feature
            If IsDBNull(pAFeature.Value(lAreaHydroIDField)) Then
                ' The area has no ID to match against the drainage points.
                OutletByDrainID = -2
                lBadOID = pAFeature.OID
                Exit Function
            End If

            pQFilter = New QueryFilter
            ' Only the ID and shape columns are fetched, which is all the code below reads; the ID
            ' value is inserted unquoted.
            pQFilter.SubFields = strPtID & "," & pDrainPtLayer.FeatureClass.ShapeFieldName
            pQFilter.WhereClause = strPtID & " = " & (pAFeature.Value(lAreaHydroIDField))
            pDrainFeatCursor = pDrainPtLayer.FeatureClass.Search(pQFilter, False)
            pDrainFeat = pDrainFeatCursor.NextFeature
            If pDrainFeat Is Nothing Then
                OutletByDrainID = -4
                lBadOID = pAFeature.OID
                Exit Function
            End If

            ' A copy of the shape is buffered into a search circle of radius dblSearchTol around
            ' the point.
            pDrainPt = pDrainFeat.ShapeCopy
            pTopoOp = pDrainPt
            pBufferGeom = pTopoOp.Buffer(dblSearchTol)

            ' Junctions are taken from the cursor the helper returns for an intersects test
            ' against the buffer.
            pSearchCursor = SpatialQuery(pJunctionLayer.FeatureClass, pBufferGeom, _
                    esriSpatialRelEnum.esriSpatialRelIntersects, _
                    lNRows, sDrainWC)

            pJunctionFeat = pSearchCursor.NextFeature
            dX = pDrainPt.X
            dY = pDrainPt.Y
            Do Until pJunctionFeat Is Nothing
                pMinPt = pJunctionFeat.ShapeCopy
                dXDiff = dX - pMinPt.X
                dYDiff = dY - pMinPt.Y
                ' Squared distances keep the same order as true distances, so no square root is
                ' needed. Example: for a drain point at (0,0), junctions at (3,4) and (1,1) give
                ' 25 and 2, so the second is chosen.
                dTempDist = dXDiff * dXDiff + dYDiff * dYDiff
                If dTempDist < dMinDist Then
                    pJunctionFeatNew = pJunctionFeat
                    dMinDist = dTempDist
                End If
                pJunctionFeat = pSearchCursor.NextFeature
            Loop
            ' No junction lies within the tolerance.
            If pJunctionFeatNew Is Nothing Then
                OutletByDrainID = -1
                Exit Function
            End If

            If Not pJunctionFeatNew Is Nothing Then

                ' A nearest junction with a null ID gives -3, and lBadOID is that junction's OID.
                If Not IsDBNull(pJunctionFeatNew.Value(lngJIDFld)) Then

                    OutletByDrainID = 1
                    lOutletID = pJunctionFeatNew.Value(lngJIDFld)

                Else
                    OutletByDrainID = -3
                    lBadOID = pJunctionFeatNew.OID
                End If
            End If
            Exit Function
        Catch ex As Exception
        Finally
            ' Finally releases both cursors and the point object used for buffering on every path,
            ' including the early exits.
            If Not pDrainFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainFeatCursor)
                pDrainFeatCursor = Nothing
            End If
            If Not pSearchCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSearchCursor)
                pSearchCursor = Nothing
            End If
            If Not pTopoOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOp)
                pTopoOp = Nothing
            End If
        End Try
    End Function

End Class
