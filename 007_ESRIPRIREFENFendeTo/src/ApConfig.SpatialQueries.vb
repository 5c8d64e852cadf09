' Provides shared geodatabase and map helpers for ApConfig: adding a field whose domain may be
' copied in from a schema workspace, copying one row into another table, resolving subtype codes
' and names, finding layers and tables, running spatial queries and building rectangular polygons.
' None of these methods calls another; the only shared state they read is ProgDebugLevel and
' apProgMgr, used by AddFieldAO. Failures are mostly caught and reported through return values: a
' False Boolean, exception text instead of an empty string, Nothing, -1, or a negated count.
' Selections these helpers create live in the default scratch workspace.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem.UID
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.FendeTo.ApUtilities

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Geodatabase Operations"
    ''' <summary>
    ''' Adds a nullable field described by pApField unless the table already has a field with that
    ''' name or alias, and returns True in that case too. The domain is attached only when both the
    ''' domain name and sConfigNodeName are non-empty. Returns False only when adding the field
    ''' throws. Messages go to pMessages when it is not Nothing.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, ByVal pApField As ApField, ByRef pMessages As IGPMessages, Optional ByVal sConfigNodeName As String = "") As Boolean
        ' Start tick count, used only for the debug timing message in Finally.
        Dim lcf As Long = System.DateTime.Now.Ticks
        Dim sMsg As String = ""

        Dim pField As IField
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pWorkspaceDomains As IWorkspaceDomains
        Dim pFieldEdit As IFieldEdit
        Dim pDomain As IDomain
        pDomain = Nothing
        Try
            ' Both the real field name and the alias are checked, so a field whose alias equals
            ' the requested name counts as already present.
            If pTable.Fields.FindField(pApField.Name) < 0 Then

                If pTable.Fields.FindFieldByAliasName(pApField.Name) < 0 Then

                    ' Domain lookup failures are logged with code -3725 and swallowed, so the
                    ' field is still added, possibly without a domain.
                    Try
                        If pApField.DomainName <> "" Then
                            If sConfigNodeName <> "" Then
                                '1. check if the domain exists in the workspace
                                pDataset = pTable
                                pWorkspace = pDataset.Workspace
                                pWorkspaceDomains = pWorkspace
                                ' The domain is looked for first in the table's own workspace.
                                pDomain = pWorkspaceDomains.DomainByName(pApField.DomainName)

                                If pDomain Is Nothing Then
                                    '2. not found, so search the schema workspace and copy if found
                                    Dim pSchemaWorkspace As IWorkspace
                                    Dim pSchemaWorkspaceDomains As IWorkspaceDomains
                                    ' Falls back to the schema workspace for this config node. A
                                    ' found domain is cloned and added to the target workspace,
                                    ' because a field's domain must exist in the table's own
                                    ' workspace.
                                    pSchemaWorkspace = apProgMgr.GetSchemaWorkspace(sConfigNodeName)
                                    If Not pSchemaWorkspace Is Nothing Then
                                        pSchemaWorkspaceDomains = pSchemaWorkspace
                                        pDomain = pSchemaWorkspaceDomains.DomainByName(pApField.DomainName)
                                        If Not pDomain Is Nothing Then
                                            'copy the domain
                                            Dim pClone As IClone
                                            pClone = pDomain
                                            pWorkspaceDomains = pWorkspace
                                            pDomain = CType(pClone.Clone, IDomain)
                                            pWorkspaceDomains.AddDomain(pDomain)
                                        Else
                                            'domain not exists
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Catch ex As Exception
                        If Not pMessages Is Nothing Then
                            pMessages.AddMessage("AddFieldAO: -3725 " & ex.ToString())
                        End If
                    End Try

                    ' Nullable is forced to True whatever the configuration says. Length comes
                    ' from FieldWidth even for types that ignore length.
                    pFieldEdit = New Field
                    pFieldEdit.Type = pApField.FieldType
                    pFieldEdit.Name = pApField.Name
                    pFieldEdit.IsNullable = True
                    pFieldEdit.AliasName = pApField.AliasName
                    pFieldEdit.Length = pApField.FieldWidth
                    If Not pDomain Is Nothing Then
                        pFieldEdit.Domain = pDomain
                    End If
                    pTable.AddField(pFieldEdit)
                End If
            End If
            AddFieldAO = True
        Catch ex As Exception
            If Not pMessages Is Nothing Then
                pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString())
            End If
            AddFieldAO = False
        Finally
            If Not pMessages Is Nothing Then
                ' Bit 1 of ProgDebugLevel enables the timing message. The start ticks and 10000000
                ' (the number of DateTime ticks in one second) are passed to GetDSMsg with a
                ' "0.00" format and an "s" suffix.
                If (ProgDebugLevel And 1) = 1 Then
                    sMsg = "AddFieldAO: FieldName=" & pApField.Name & ". ddt = " & GetDSMsg(lcf, -1, 10000000, "0.00", "s")
                    pMessages.AddMessage(sMsg)
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Creates a new row or feature in pTable and fills it from pRow by walking the target's
    ''' fields. With htNames, each target field name maps to a source field name, and the
    ''' area/length and excluded-field checks are skipped. Without it, fields are matched by the
    ''' same name. Returns False if anything outside the per-field copy throws.
    ''' </summary>
    Public Shared Function CopyRow2Table(ByVal pTable As ITable, ByVal pRow As IRow, Optional ByVal cApExcludedFields As ApFields = Nothing, Optional ByVal htNames As Hashtable = Nothing) As Boolean
        Dim bContinue As Boolean

        Dim pFeat As IFeature
        Dim pFeat2 As IFeature
        Dim pFeatCls As IFeatureClass
        Dim iField As Integer
        Dim iFieldOut As Integer
        Dim iFieldCount As Integer
        Dim sAreaField As String
        sAreaField = ""
        Dim sLengthField As String
        sLengthField = ""
        Dim pFields As IFields
        Dim pField As IField
        Dim pFieldName As String
        Dim pFieldNameOut As String
        Dim pApField As ApField
        Dim pRowOut As IRow
        Try
            ' For a feature class the output is created with CreateFeature. The
            ' geodatabase-maintained area and length field names are captured in upper case so
            ' they can be skipped later.
            If TypeOf pTable Is IFeatureClass Then
                pFeatCls = pTable
                pFeat2 = pFeatCls.CreateFeature
                pRowOut = pFeat2
                If TypeOf pRow Is IFeature Then
                    pFeat = pRow
                End If

                If Not (pFeatCls.AreaField Is Nothing) Then
                    sAreaField = UCase(pFeatCls.AreaField.Name)
                End If
                If Not (pFeatCls.LengthField Is Nothing) Then
                    sLengthField = UCase(pFeatCls.LengthField.Name)
                End If
            Else
                pRowOut = pTable.CreateRow
            End If

            pFields = pRowOut.Fields
            iFieldCount = pFields.FieldCount
            For iField = 0 To iFieldCount - 1
                pField = pFields.Field(iField)
                pFieldNameOut = ""
                ' Blob, geometry, ObjectID and GlobalID fields are never copied by value; the
                ' shape is handled separately after the loop.
                If Not pField.Type = esriFieldType.esriFieldTypeBlob And Not pField.Type = esriFieldType.esriFieldTypeGeometry And Not pField.Type = esriFieldType.esriFieldTypeOID And Not pField.Type = esriFieldType.esriFieldTypeGlobalID Then
                    If Not htNames Is Nothing Then
                        ' A target field with no entry in htNames gets "" and is therefore skipped
                        ' by the check below.
                        pFieldNameOut = HashtableGetString(htNames, pField.Name, "")
                        bContinue = True
                    Else
                        pFieldNameOut = pField.Name
                        pFieldName = UCase(pField.Name)

                        If Not (pFieldName = sLengthField) And Not (pFieldName = sAreaField) Then
                            If Not cApExcludedFields Is Nothing Then
                                ' Excluded fields are looked up by the upper-cased target name.
                                pApField = cApExcludedFields.GetApFieldByName(pFieldName)
                                If pApField Is Nothing Then
                                    'it is not an excluded field
                                    bContinue = True
                                Else
                                    'excluded
                                    bContinue = False
                                End If
                            Else
                                'no excluded fields
                                bContinue = True
                            End If
                        Else
                            'that is a length or area field
                            bContinue = False
                        End If
                    End If

                    ' The source index is found by name in pRow, so a source field missing under
                    ' that name is silently skipped.
                    If bContinue And pFieldNameOut <> "" Then
                        iFieldOut = pRow.Fields.FindField(pFieldNameOut)
                        If iFieldOut >= 0 Then
                            ' A failed assignment on one field, such as a read-only field, is
                            ' ignored and the remaining fields are still copied.
                            Try
                                If Not pFeat2 Is Nothing Then
                                    pFeat2.Value(iField) = pRow.Value(iFieldOut)
                                Else
                                    pRowOut.Value(iField) = pRow.Value(iFieldOut)
                                End If
                            Catch e As System.Exception
                                'some read only fields may not be able to set value
                            End Try
                        End If
                    End If
                End If
            Next iField

            ' The shape is copied only when both source and target are features. The row is stored
            ' in every branch so the new record is saved.
            If Not pFeat2 Is Nothing Then
                If Not pFeat Is Nothing Then
                    pFeat2.Shape = pFeat.Shape
                    pFeat2.Store()
                Else
                    pRowOut.Store()
                End If
            Else
                pRowOut.Store()
            End If
            CopyRow2Table = True
        Catch ex As Exception
            CopyRow2Table = False
        End Try
    End Function
    ''' <summary>
    ''' Trims the input and then requires only ASCII letters and digits. Because the pattern allows
    ''' zero characters, an empty or all-blank string returns True.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        IsAlphaNumeric = Regex.Match(str.Trim, "^[a-zA-Z0-9]*$").Success

    End Function
#End Region

    ''' <summary>
    ''' Opens a cursor over the layer's selected features, or over every feature when nothing is
    ''' selected. Returns "" on success or the exception text on failure. selectedAll is set to True
    ''' only in the no-selection case; otherwise it keeps whatever value the caller passed.
    ''' </summary>
    Public Shared Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, Optional ByRef selectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String
        Dim featureClass As IFeatureClass
        Dim sMsg As String
        sMsg = ""
        Try

            featureClass = featureLayer.FeatureClass
            Dim featureSelection As IFeatureSelection
            featureSelection = featureLayer
            selectionSet = featureSelection.SelectionSet

            ' With an empty selection, all features are selected into a snapshot selection in the
            ' scratch workspace. The count then comes from the table's total RowCount instead of
            ' the selection.
            If selectionSet.Count = 0 Then

                Dim scratchWorkspaceFactory As New ScratchWorkspaceFactory
                Dim workspace As IWorkspace
                workspace = scratchWorkspaceFactory.DefaultScratchWorkspace

                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, workspace)
                selectionSet.Search(Nothing, False, featureCursor)
                Dim table As ITable
                table = featureClass
                selCount = CType(table.RowCount(Nothing), Long)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, featureCursor)
                selCount = selectionSet.Count
            End If
            Return ""
        Catch ex As Exception
            sMsg = ex.ToString()
            Return sMsg
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Replaces the layer's selection with the given set. It then raises SelectionChanged on the
    ''' map so listeners such as views and tools react. Returns False if either step throws.
    ''' </summary>
    Public Shared Function ReAssignSelectionSet(ByVal map As IMap, ByVal featureLayer As IFeatureLayer, ByVal selectionset As ISelectionSet) As Boolean
        Try
            'if no feature in selection set then assign selection set to featureLayer(which one is snappingLayer)
            Dim featSel As IFeatureSelection
            featSel = featureLayer
            featSel.SelectionSet = selectionset
            Dim selectionEvents As ESRI.ArcGIS.Carto.ISelectionEvents
            selectionEvents = map
            selectionEvents.SelectionChanged()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every element whose name matches case-insensitively and returns how many were
    ''' deleted. On an exception it returns the negated count deleted so far, which is 0 if none
    ''' were deleted yet.
    ''' </summary>
    Public Shared Function DeleteElementsByName(ByVal graphContainer As ESRI.ArcGIS.Carto.IGraphicsContainer, ByVal name As String) As Integer
        Dim count As Integer
        Try
            Dim currentElement As ESRI.ArcGIS.Carto.IElement
            Dim elementProperties As ESRI.ArcGIS.Carto.IElementProperties
            count = 0
            graphContainer.Reset()
            currentElement = graphContainer.Next()
            Do Until currentElement Is Nothing
                elementProperties = currentElement
                If UCase(elementProperties.Name) = UCase(name) Then
                    graphContainer.DeleteElement(currentElement)
                    count = count + 1 'Count the elements being deleted.
                    ' The enumeration is restarted after each deletion because the container
                    ' changed under it. The scan continues until a full pass finds no more
                    ' matches.
                    graphContainer.Reset()
                End If
                currentElement = graphContainer.Next()
                'Loop until currentElement is nothing.
            Loop
            Return count
        Catch ex As Exception
            Return count * -1
        End Try
    End Function
    ''' <summary>
    ''' Returns "" on success, or the exception text if the element does not support
    ''' IElementProperties or the assignment fails.
    ''' </summary>
    Public Shared Function SetElementName(ByVal element As IElement, ByVal name As String) As String
        Dim eleProp As IElementProperties
        Dim sMsg As String = ""
        Try
            eleProp = element
            eleProp.Name = name
        Catch ex As Exception
            sMsg = ex.ToString()
        End Try
        Return sMsg
    End Function
    ''' <summary>
    ''' Returns a non-recycling cursor over features meeting the spatial relation to geometry. The
    ''' same filter is used for a separate FeatureCount query whose result goes to featureCount.
    ''' Returns Nothing on any error.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor
        SpatialQuery = Nothing
        Dim SpatialFilter As ISpatialFilter
        Try
            SpatialFilter = New SpatialFilter
            With SpatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            SpatialQuery = featureClass.Search(SpatialFilter, False)
            featureCount = featureClass.FeatureCount(SpatialFilter)
            Return SpatialQuery
        Catch ex As Exception
            Return Nothing
        Finally
            SpatialFilter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same filter as the cursor overload, but returns an IDSet selection in the default scratch
    ''' workspace, so it can be searched again or assigned to a layer.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum) As ISelectionSet
        SpatialQuery = Nothing
        Dim SpatialFilter As ISpatialFilter
        Try
            SpatialFilter = New SpatialFilter
            With SpatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            Dim scratchWorkspace As IScratchWorkspaceFactory
            Dim workspace As IWorkspace
            scratchWorkspace = New ScratchWorkspaceFactory
            workspace = scratchWorkspace.DefaultScratchWorkspace
            SpatialQuery = featureClass.Select(SpatialFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, workspace)
            Return SpatialQuery
        Catch ex As Exception
            Return Nothing
        Finally
            SpatialFilter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Searches only within an existing selection set and returns the cursor that Search fills
    ''' through its third argument. The geometry field name is fixed as "SHAPE", so the selection
    ''' must come from a class whose shape field has that name.
    ''' </summary>
    Public Shared Function SpatialQueryFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum) As IFeatureCursor
        SpatialQueryFromSelectionSet = Nothing
        Dim SpatialFilter As ISpatialFilter
        Try
            SpatialFilter = New SpatialFilter
            With SpatialFilter
                .Geometry = geometry
                .GeometryField = "SHAPE"
                .SpatialRel = SpatialRelation
            End With
            selectionSet.Search(SpatialFilter, False, SpatialQueryFromSelectionSet)
            Return SpatialQueryFromSelectionSet
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Walks the subtypes, where Next returns each name and sets iSub to its code, until an empty
    ''' name ends the enumeration. The name comparison ignores case; for example, with subtypes 1
    ''' "Main" and 2 "Service", the input "service" returns 2. Returns -1 when no name matches or an
    ''' error occurs.
    ''' </summary>
    Public Shared Function ReturnSubTypeCode(ByVal subTypes As ISubtypes, ByVal subTypeName As String) As Long
        Dim iSub As Long
        Dim enumSubtypes As IEnumSubtype
        Dim gotName As Boolean = False
        Dim sSubName As String = ""
        Try
            enumSubtypes = subTypes.Subtypes
            sSubName = enumSubtypes.Next(iSub)

            Do Until Len(sSubName) <= 0
                If (StrComp(subTypeName, sSubName, CompareMethod.Text)) = 0 Then
                    gotName = True
                    ReturnSubTypeCode = iSub
                    Exit Do
                End If
                sSubName = enumSubtypes.Next(iSub)
            Loop
            If gotName = False Then
                ReturnSubTypeCode = -1
            End If
        Catch ex As Exception
            ReturnSubTypeCode = -1
        End Try
    End Function
    ''' <summary>
    ''' The reverse lookup: returns the name whose code equals subTypeCode, or "" when no code
    ''' matches or an error occurs.
    ''' </summary>
    Public Shared Function ReturnSubTypeName(ByVal subTypes As ISubtypes, ByVal subTypeCode As Long) As String
        Dim iSub As Long
        Dim enumSubtypes As IEnumSubtype
        Dim gotName As Boolean = False
        Dim sSubName As String = ""
        ReturnSubTypeName = ""
        Try
            enumSubtypes = subTypes.Subtypes
            sSubName = enumSubtypes.Next(iSub)
            Do Until Len(sSubName) <= 0
                If iSub = subTypeCode Then
                    gotName = True
                    ReturnSubTypeName = sSubName
                    Exit Do
                End If
                sSubName = enumSubtypes.Next(iSub)
            Loop

            If gotName = False Then
                ReturnSubTypeName = ""
            End If
        Catch ex As Exception
            ReturnSubTypeName = ""
        End Try
    End Function

#Region "Feature Class Operations"
    ''' <summary>
    ''' Resolves sTblName against the layer collection by layer name, then by tag name, then by
    ''' alias name, stopping at the first hit. Returns Nothing when none match or an error occurs.
    ''' </summary>
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        GetTableFromApLayers = Nothing
        Dim pApLayer As ApLayer
        Try
            pApLayer = cApLayers.GetApLayerByName(sTblName)
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.GetApLayerByTagName(sTblName)
            End If
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.GetApLayerByAliasName(sTblName)
            End If
            If Not pApLayer Is Nothing Then
                ' An ApLayer without a map layer stands for a standalone table. Otherwise the
                ' feature layer's feature class is returned as the table.
                If pApLayer.pLayer Is Nothing Then
                    'Table
                    GetTableFromApLayers = pApLayer.pTable
                Else
                    'Feature Layer
                    Dim pFLayer As IFeatureLayer
                    pFLayer = pApLayer.pLayer
                    GetTableFromApLayers = pFLayer.FeatureClass
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a rectangle ring bottom-left, top-left, top-right, bottom-right, then back to
    ''' bottom-left, which is clockwise for a y-up system. For example, (0,0,10,5) gives
    ''' (0,0),(0,5),(10,5),(10,0),(0,0). No spatial reference is set.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As IGeometry
        Dim pPointC As IPointCollection
        Dim pPolygon As IGeometry
        Dim pPtBL As IPoint
        Dim pPtTL As IPoint
        Dim pPtTR As IPoint
        Dim pPtBR As IPoint
        pPointC = New Polygon
        pPtBL = New Point
        pPtTL = New Point
        pPtTR = New Point
        pPtBR = New Point
        pPtBL.PutCoords(xMin, yMin)
        pPtTL.PutCoords(xMin, yMax)
        pPtTR.PutCoords(xMax, yMax)
        pPtBR.PutCoords(xMax, yMin)
        pPointC.AddPoint(pPtBL)
        pPointC.AddPoint(pPtTL)
        pPointC.AddPoint(pPtTR)
        pPointC.AddPoint(pPtBR)
        pPointC.AddPoint(pPtBL)
        pPolygon = pPointC
        MakePolygon = pPolygon
    End Function
    ''' <summary>
    ''' The points are used in the given order, so the caller controls ring orientation; p1 is added
    ''' again at the end to close the ring.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry
        Dim pPointC As IPointCollection
        Dim pPolygon As IGeometry
        pPointC = New Polygon
        pPointC.AddPoint(p1)
        pPointC.AddPoint(p2)
        pPointC.AddPoint(p3)
        pPointC.AddPoint(p4)
        pPointC.AddPoint(p1)
        pPolygon = pPointC
        MakePolygon = pPolygon
    End Function

    ''' <summary>
    ''' Finds the feature layer whose feature class alias, after its last ".", matches
    ''' sLayerDatabaseName ignoring case; for example, "OWNER.Parcels" matches "parcels". It scans
    ''' top-level layers and the direct children of group layers only. Two or more matches show a
    ''' message and return Nothing.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        ReturnFeatureLayerByDatabaseName = Nothing
        Dim iLy As Integer
        Dim iSubLayer As Integer
        Dim iSplit As Integer
        Dim iOK As Integer
        Dim pLayer As ILayer
        Dim pGLayer As IGroupLayer
        Dim pCpLayer As ICompositeLayer
        Dim pFLayer As IFeatureLayer
        Dim pFeatCls As IFeatureClass
        Dim LayerName() As String
        Dim iLayer As Integer
        Try
            For iLy = 0 To map.LayerCount - 1
                pLayer = map.Layer(iLy)
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IGroupLayer Then
                    pGLayer = pLayer
                    pCpLayer = pGLayer
                    For iSubLayer = 0 To pCpLayer.Count - 1
                        If TypeOf pCpLayer.Layer(iSubLayer) Is IFeatureLayer Then
                            pFLayer = pCpLayer.Layer(iSubLayer)
                            pFeatCls = pFLayer.FeatureClass
                            If Not pFeatCls Is Nothing Then
                                LayerName = pFeatCls.AliasName.Split(".")
                                iLayer = LayerName.GetLength(0) - 1
                                If StrComp(LayerName(iLayer), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                    ReturnFeatureLayerByDatabaseName = pFLayer
                                    iOK += 1
                                    ' This exits only the sublayer loop; the check below then
                                    ' leaves the outer loop as well.
                                    If iOK > 1 Then Exit For
                                End If
                            End If
                        End If
                    Next iSubLayer
                End If
                If iOK > 1 Then
                    Exit For
                ElseIf TypeOf pLayer Is IFeatureLayer Then
                    pFLayer = pLayer
                    pFeatCls = pFLayer.FeatureClass
                    If Not pFeatCls Is Nothing Then
                        LayerName = pFeatCls.AliasName.Split(".")
                        iLayer = LayerName.GetLength(0) - 1
                        If StrComp(LayerName(iLayer), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pFLayer
                            iOK += 1
                            If iOK > 1 Then Exit For
                        End If
                    End If
                End If
            Next iLy
            If iOK > 1 Then
                ApConfigBasic.ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information, "ReturnFeatureLayerByDatabaseName", False, -1)
                ReturnFeatureLayerByDatabaseName = Nothing
            End If
        Catch ex As Exception
            ' Errors are written to the log and the method returns Nothing.
            ApConfigBasic.write2Log(ex.ToString(), True)
            ReturnFeatureLayerByDatabaseName = Nothing
        End Try
    End Function

End Class
