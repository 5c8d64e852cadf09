' Shared ArcObjects helpers on ApConfig: unique directory naming, field and row copying between
' tables, layer lookup in a map, spatial and selection queries, subtype lookup, and naming or
' deleting graphics elements. Almost every method catches its own exceptions and signals failure
' through its return value (an empty string, Nothing, False, -1 or a negated count) instead of
' throwing. AddFieldAO can fetch a missing domain from a schema workspace supplied by apProgMgr
' and clone it into the target workspace before adding the field. GetSelectionFeatureLayer yields
' a selection set and cursor for a layer, and ReAssignSelectionSet puts a selection set on a layer
' and raises the map's selection-changed event.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry

Partial Public Class ApConfig
    Inherits ApConfigWork
#Region "General tool"
    ''' <summary>
    ''' Returns only the new folder's name; its full path comes back through sFullPath. The parent
    ''' folder is created if missing. Candidates are header+suffix, then header1+suffix,
    ''' header2+suffix and so on. For example, with header "Run" and suffix "_out", if "Run_out" and
    ''' "Run1_out" exist, the result is "Run2_out". The folder itself is created only when bCreate
    ''' is True.
    ''' </summary>
    Public Shared Function GetUniqueDirName(sDirPath As String, sDirHeader As String,
                                            ByRef sFullPath As String, Optional sDirSuffix As String = "",
                                            Optional bCreate As Boolean = False, Optional iMaxIndex As Integer = 10000) As String
        Dim iIndex As Integer = 0
        Dim DirInfo As DirectoryInfo
        Dim sDirName As String = ""
        ' A cap of 10 or less is treated as unset and replaced with 10000.
        If iMaxIndex <= 10 Then iMaxIndex = 10000

        DirInfo = New DirectoryInfo(sDirPath)
        Try
            If Not DirInfo.Exists Then
                DirInfo.Create()
            End If
            ' The trailing backslash lets the folder name be appended directly to form a path.
            sDirPath = IIf(sDirPath.EndsWith("\"), sDirPath, sDirPath & "\")
            sDirName = sDirHeader
            If sDirSuffix <> "" Then
                sDirName = sDirHeader & sDirSuffix
            End If
            DirInfo = New DirectoryInfo(sDirPath & sDirName)
            Do While True
                ' Once iIndex passes iMaxIndex, the current candidate is accepted even if that
                ' folder already exists. This stops the loop from running forever.
                If Not DirInfo.Exists OrElse iIndex > iMaxIndex Then
                    sFullPath = DirInfo.FullName
                    If bCreate Then
                        DirInfo.Create()
                    End If
                    Exit Do
                Else
                    iIndex += 1
                    If sDirSuffix <> "" Then
                        sDirName = sDirHeader & iIndex & sDirSuffix
                    Else
                        sDirName = sDirHeader & iIndex
                    End If
                    DirInfo = New DirectoryInfo(sDirPath & sDirName)
                End If
            Loop
        Catch ex As Exception
            ' On any failure, such as the parent folder not being creatable, "" is returned and
            ' sFullPath keeps whatever value it already had.
            sDirName = ""
        Finally
            DirInfo = Nothing
        End Try
        Return sDirName
    End Function

    ''' <summary>
    ''' Returns getExePath, or "" if reading it throws.
    ''' </summary>
    Public Shared Function AppPath() As String
        Try
            Return getExePath

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds an ApField from a geodatabase field. There is no exception handling here, so a
    ''' failing pField property read goes straight to the caller.
    ''' </summary>
    Public Shared Function IField2ApField(ByVal pField As ESRI.ArcGIS.Geodatabase.IField) As ApField
        Dim pApField As New ApField
        pApField.Name = pField.Name
        pApField.AliasName = pField.AliasName
        pApField.FieldType = pField.Type
        pApField.FieldWidth = pField.Length
        ' The scale is stored as Decimals. DomainName is set only when the field has a domain.
        pApField.Decimals = pField.Scale
        If Not pField.Domain Is Nothing Then
            pApField.DomainName = pField.Domain.Name
        End If
        Return pApField
    End Function
    ''' <summary>
    ''' Works on the last occurrence of orgtext. With bToEnd True, everything from that occurrence
    ''' onward becomes newtext, so ("a.b.c", ".", "_") gives "a.b_". With bToEnd False, only the
    ''' match itself is replaced, giving "a.b_c". If there is no match or an exception occurs, the
    ''' original string is returned unchanged.
    ''' </summary>
    Public Shared Function StringReplaceLast(ByVal OrgString As String, ByVal orgtext As String, ByVal newtext As String, Optional ByVal bToEnd As Boolean = True) As String
        Dim iIndxFnd As Integer
        Dim sRtnString As String = OrgString
        Try
            iIndxFnd = OrgString.LastIndexOf(orgtext)
            If iIndxFnd >= 0 Then
                If bToEnd = True Then
                    sRtnString = OrgString.Substring(0, iIndxFnd) & newtext
                Else
                    Dim iLen As Integer = OrgString.Length
                    ' Text is kept after the match only when the match ends before the end of the
                    ' string. A match that ends the string gives the same result as bToEnd.
                    If (iIndxFnd + orgtext.Length) < iLen Then
                        Dim sEndString As String = OrgString.Substring(iIndxFnd + orgtext.Length)
                        sRtnString = OrgString.Substring(0, iIndxFnd) & newtext & sEndString
                    Else
                        sRtnString = OrgString.Substring(0, iIndxFnd) & newtext
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return sRtnString
    End Function
    ''' <summary>
    ''' Compares feature class alias names case-insensitively, scanning top-level layers in map
    ''' order. Inside a group layer, only its direct feature-layer children are checked, so feature
    ''' layers in nested groups are not reached. Returns the first match, or Nothing if there is no
    ''' match or an exception occurs.
    ''' </summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, ByVal sFeatureClassAliasName As String) As IFeatureLayer
        Dim i As Integer, j As Integer
        Try
            Dim pCompLayer As ICompositeLayer
            Dim pTmpFeatCls As IFeatureClass
            Dim pFLayer As IFeatureLayer
            Dim pGrpLayer As IGroupLayer
            Dim pResultLayer As IFeatureLayer = Nothing

            For i = 0 To pMap.LayerCount - 1
                If TypeOf (pMap.Layer(i)) Is IGroupLayer Then
                    pGrpLayer = pMap.Layer(i)
                    pCompLayer = pGrpLayer
                    For j = 0 To pCompLayer.Count - 1
                        If TypeOf (pCompLayer.Layer(j)) Is IFeatureLayer Then
                            pFLayer = pCompLayer.Layer(j)
                            pTmpFeatCls = pFLayer.FeatureClass
                            ' A layer whose feature class is Nothing, such as one with a broken
                            ' data source, is skipped instead of raising an error.
                            If pTmpFeatCls IsNot Nothing AndAlso UCase(pTmpFeatCls.AliasName) = UCase(sFeatureClassAliasName) Then
                                pResultLayer = pFLayer
                                ' This Exit For leaves only the group loop. The check after
                                ' the group loop then ends the outer scan, so the first match
                                ' is kept.
                                Exit For
                            End If
                        End If
                    Next
                    If pResultLayer IsNot Nothing Then Exit For
                End If
                ' Checks top-level feature layers. It also runs after a group layer whose children
                ' held no match.
                If TypeOf (pMap.Layer(i)) Is IFeatureLayer Then
                    pFLayer = pMap.Layer(i)
                    If Not pFLayer.FeatureClass Is Nothing Then
                        pTmpFeatCls = pFLayer.FeatureClass
                        If UCase(pTmpFeatCls.AliasName) = UCase(sFeatureClassAliasName) Then
                            pResultLayer = pFLayer
                            Exit For
                        End If
                    End If
                End If
            Next
            Return pResultLayer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a field only when no existing field has pApField.Name as its name or its alias. It
    ''' returns True both when the field is added and when it already existed, and False only if the
    ''' outer block throws. The new field takes its type, name, alias and length from pApField and
    ''' is always nullable.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, ByVal pApField As ApField, _
                                      ByRef pMessages As IGPMessages, _
                                      Optional ByVal sConfigNodeName As String = "") As Boolean
        ' The start time in ticks, used by the timing message written in Finally.
        Dim lTime1 As Long = DateTime.Now.Ticks
        Dim pDomain As IDomain
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pWsDomains As IWorkspaceDomains
        pDomain = Nothing
        pWorkspace = Nothing
        Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Dim sElapsedTime As String = ""
        Try
            If pTable.Fields.FindField(pApField.Name) < 0 AndAlso pTable.Fields.FindFieldByAliasName(pApField.Name) < 0 Then
                Try
                    ' A domain is looked up only when both a domain name and a config node name
                    ' are given. The node name selects the schema workspace used as a fallback.
                    If pApField.DomainName <> "" AndAlso sConfigNodeName <> "" Then
                        pDataset = pTable
                        pWorkspace = pDataset.Workspace
                        pWsDomains = pWorkspace
                        ' The table's own workspace is searched first, so a domain it already
                        ' holds is reused and not added again.
                        pDomain = pWsDomains.DomainByName(pApField.DomainName)
                        If pDomain Is Nothing Then
                            Dim pSchemaWorkSpace As IWorkspace
                            pSchemaWorkSpace = apProgMgr.GetSchemaWorkspace(sConfigNodeName)
                            If Not pSchemaWorkSpace Is Nothing Then
                                Dim pScWsDomains As IWorkspaceDomains
                                pScWsDomains = pSchemaWorkSpace
                                pDomain = pScWsDomains.DomainByName(pApField.DomainName)
                                If Not pDomain Is Nothing Then
                                    Dim pClone As IClone
                                    pClone = pDomain
                                    Dim pWsDomains2 As IWorkspaceDomains
                                    pWsDomains2 = pWorkspace
                                    ' The domain from the schema workspace is cloned, and that
                                    ' copy is added to the table's workspace. The new field then
                                    ' references a domain stored in its own workspace.
                                    pDomain = CType(pClone.Clone, IDomain)
                                    pWsDomains2.AddDomain(pDomain)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A domain failure is only reported. Field creation still continues below.
                    If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3725 " & ex.ToString)
                End Try

                pField = New ESRI.ArcGIS.Geodatabase.FieldClass()

                pField.Type = pApField.FieldType
                pField.Name = pApField.Name
                pField.IsNullable = True
                pField.AliasName = pApField.AliasName
                pField.Length = pApField.FieldWidth

                If Not pDomain Is Nothing Then pField.Domain = pDomain

                pTable.AddField(pField)
            End If
            Return True
        Catch ex As Exception
            If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString)
            Return False
        Finally
            ' The timing message is written only when bit 1 of ProgDebugLevel is set. The divisor
            ' 10000000 matches DateTime ticks per second, so the elapsed time is shown in seconds
            ' with two decimals.
            If Not pMessages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sElapsedTime = "AddFieldAO: FieldName=" & pApField.Name & ". " & "ddt = " & ApConfigBasic.GetDSMsg(lTime1, -1, 10000000, "0.00", "s")
                pMessages.AddMessage(sElapsedTime)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a new row or feature in pTable, copies matching attribute values from pRow, copies
    ''' the shape when both sides are features, then stores the new row and returns it. Without
    ''' htNames, fields are matched by identical name, and the target's area and length fields plus
    ''' any fields in cApExcludedFields are skipped. With htNames, each destination field name maps
    ''' to a source field name, and neither exclusions nor the area/length skip apply.
    ''' </summary>
    Public Shared Function CopyRow2Table(ByVal pTable As ITable, ByVal pRow As IRow, _
                                         Optional ByVal cApExcludedFields As ApFields = Nothing, _
                                         Optional ByVal htNames As Hashtable = Nothing) As IRow
        Dim pRowNew As IRow = Nothing
        Try
            Dim iDestFieldCount As Integer
            Dim idx As Integer, j As Integer
            Dim bEmpty As Boolean
            Dim sFldName As String = ""
            Dim sArea As String = ""
            Dim pApField As ApField
            Dim pFeatCls As IFeatureClass
            Dim pFtNew As IFeature
            Dim pFtNewEdit As IFeature
            Dim pSrcFt As IFeature
            Dim pField As IField
            Dim pFields As IFields
            Dim sTargetFld As String
            pFeatCls = Nothing
            pFtNew = Nothing
            pFtNewEdit = Nothing
            pSrcFt = Nothing
            If TypeOf pTable Is IFeatureClass Then
                pFeatCls = pTable
                pFtNew = pFeatCls.CreateFeature
                pRowNew = pFtNew
                If TypeOf pRow Is IFeature Then pSrcFt = pRow
                ' The uppercased area and length field names are compared against each uppercased
                ' destination name in the name-matching branch below.
                If Not pFeatCls.AreaField Is Nothing Then sArea = UCase(pFeatCls.AreaField.Name)
                If Not pFeatCls.LengthField Is Nothing Then sFldName = UCase(pFeatCls.LengthField.Name)
            Else
                pRowNew = pTable.CreateRow
            End If

            pFields = pRowNew.Fields
            iDestFieldCount = pFields.FieldCount
            For idx = 0 To iDestFieldCount - 1
                pField = pFields.Field(idx)

                sTargetFld = ""
                ' Blob, geometry, ObjectID and GlobalID fields are never copied by value. The
                ' shape is handled after the loop.
                If pField.Type <> esriFieldType.esriFieldTypeBlob And
                    pField.Type <> esriFieldType.esriFieldTypeGeometry And
                    pField.Type <> esriFieldType.esriFieldTypeOID And
                    pField.Type <> esriFieldType.esriFieldTypeGlobalID Then
                    If Not htNames Is Nothing Then
                        ' Looks up the source field name using the destination field name as the
                        ' key, with "" as the fallback. An empty result leaves the field unset
                        ' because of the check below.
                        sTargetFld = HashtableGetString(htNames, pField.Name, "")
                        bEmpty = True
                    Else
                        sTargetFld = pField.Name
                        Dim sFld As String = UCase(sTargetFld)
                        If Not sFld = sFldName And Not sFld = sArea Then
                            If Not cApExcludedFields Is Nothing Then
                                ' An exclusion is looked up with the uppercased destination name.
                                ' A hit sets bEmpty False, which skips the field.
                                pApField = cApExcludedFields.GetApFieldByName(sFld)
                                If pApField Is Nothing Then
                                    bEmpty = True
                                Else
                                    bEmpty = False
                                End If
                            Else
                                bEmpty = True
                            End If
                        Else
                            bEmpty = False
                        End If
                    End If
                    If bEmpty And (Not sTargetFld = "") Then
                        ' A destination field that has no same-named field in the source row is
                        ' left at its default value.
                        j = pRow.Fields.FindField(sTargetFld)
                        If j >= 0 Then
                            ' A failed assignment, for example from a type mismatch, is ignored.
                            ' The remaining fields are still copied.
                            Try
                                If pFtNew IsNot Nothing Then
                                    pFtNew.Value(idx) = pRow.Value(j)
                                Else
                                    pRowNew.Value(idx) = pRow.Value(j)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next
            If pFtNew IsNot Nothing Then
                If Not pSrcFt Is Nothing Then
                    If cApExcludedFields Is Nothing Then
                        bEmpty = True
                    Else
                        ' The shape exclusion is checked with ShapeFieldName as returned, without
                        ' uppercasing, unlike the attribute exclusions above.
                        pApField = cApExcludedFields.GetApFieldByName(pFeatCls.ShapeFieldName)
                        If pApField Is Nothing Then
                            bEmpty = True
                        Else
                            bEmpty = False
                        End If
                    End If
                    ' ShapeCopy gives the new feature its own geometry object instead of sharing
                    ' the source's.
                    If bEmpty = True Then pFtNew.Shape = pSrcFt.ShapeCopy
                    pRowNew = pFtNew
                    pRowNew.Store()
                Else
                    pRowNew.Store()
                End If
            Else
                pRowNew.Store()
            End If
            Return pRowNew

        Catch ex As Exception
            ' After a failure the return value may be a created but unstored row, or Nothing if
            ' creating the row failed.
            write2Log(ex.ToString)
        End Try
        Return pRowNew
    End Function

#End Region
    ''' <summary>
    ''' Trims the string, then requires only ASCII letters and digits. Because of the *, an empty or
    ''' all-space string also passes. "  ab12 " returns True and "a-b" returns False.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        Return Regex.Match(str.Trim(), "^[a-zA-Z0-9]*$").Success
    End Function

    ''' <summary>
    ''' Returns "" on success or the exception text on failure. If the layer has a selection, the
    ''' cursor runs over it and selCount is its size. If nothing is selected, every feature is
    ''' selected into a snapshot in the default scratch workspace, selCount becomes the table's full
    ''' row count, and selectedAll is set True. selectionSet receives whichever set was used.
    ''' </summary>
    Public Shared Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, _
                                                    ByRef featureCursor As IFeatureCursor, _
                                                    ByRef selCount As Long, _
                                                    Optional ByRef selectionSet As ISelectionSet = Nothing, _
                                                    Optional ByRef selectedAll As Boolean = False) As String
        Dim sRtnMsg As String = ""
        Dim pFeatureClass As IFeatureClass
        Dim pTable As ITable
        Dim pFeatureSelection As IFeatureSelection
        Dim pScratchWorkspaceFactory As IScratchWorkspaceFactory
        Dim pScratchWorkspace As IWorkspace
        Try
            pFeatureClass = featureLayer.FeatureClass
            pFeatureSelection = featureLayer
            selectionSet = pFeatureSelection.SelectionSet
            If selectionSet.Count = 0 Then
                pScratchWorkspaceFactory = New ScratchWorkspaceFactoryClass()
                pScratchWorkspace = pScratchWorkspaceFactory.DefaultScratchWorkspace

                ' A Nothing query filter selects every row of the feature class.
                selectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeSnapshot, _
                                                    esriSelectionOption.esriSelectionOptionNormal, pScratchWorkspace)

                ' Passing False for recycling makes the cursor return a separate feature object
                ' for each row.
                selectionSet.Search(Nothing, False, featureCursor)
                pTable = pFeatureClass
                selCount = pTable.RowCount(Nothing)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, featureCursor)
                selCount = selectionSet.Count
            End If


        Catch ex As Exception
            sRtnMsg = ex.ToString
        Finally

        End Try
        Return sRtnMsg
    End Function

    ''' <summary>
    ''' Replaces the layer's selection and then raises SelectionChanged on the map so that listeners
    ''' can update. Returns False if either step throws, for example when the map does not implement
    ''' ISelectionEvents.
    ''' </summary>
    Public Shared Function ReAssignSelectionSet(ByVal map As IMap, _
                                                ByVal featureLayer As IFeatureLayer, _
                                                ByVal selectionset As ISelectionSet) As Boolean
        Try
            ' Set the selected features in the feature layer
            Dim pFeatureSelection As IFeatureSelection
            pFeatureSelection = featureLayer
            pFeatureSelection.SelectionSet = selectionset

            'Refresh the map
            Dim pEvents As ISelectionEvents
            pEvents = map

            pEvents.SelectionChanged()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every element whose name matches case-insensitively and returns how many were
    ''' removed. If an exception occurs, the count so far is returned negated: three deletions
    ''' followed by a failure returns -3. A failure before any deletion returns 0, the same as
    ''' finding no match.
    ''' </summary>
    Public Shared Function DeleteElementsByName(ByVal graphContainer As IGraphicsContainer, ByVal name As String) As Integer
        Dim iCount As Integer
        Try
            iCount = 0
            graphContainer.Reset()
            Dim element As IElement = graphContainer.Next
            While (element IsNot Nothing)
                Dim pEleProp As IElementProperties
                pEleProp = element
                If UCase(pEleProp.Name) = UCase(name) Then
                    graphContainer.DeleteElement(element)
                    iCount = iCount + 1
                    ' Deleting changes the container, so enumeration restarts from the first
                    ' element. The loop ends after a full pass that finds no match.
                    graphContainer.Reset()
                End If
                element = graphContainer.Next
            End While
        Catch ex As Exception
            iCount = iCount * -1
        End Try
        Return iCount
    End Function
    ''' <summary>
    ''' Returns "" on success or the exception text, for example when the element does not implement
    ''' IElementProperties.
    ''' </summary>
    Public Shared Function SetElementName(ByVal element As IElement, ByVal name As String) As String
        Dim sMsg As String = ""
        Try
            Dim pEleProp As IElementProperties
            pEleProp = element
            pEleProp.Name = name
        Catch ex As Exception
            sMsg = ex.ToString
        End Try
        Return sMsg
    End Function
    ''' <summary>
    ''' Returns a non-recycling cursor of features meeting the spatial relation with geometry on the
    ''' class's shape field. featureCount is filled by a separate count query that uses the same
    ''' filter. On failure the result is Nothing and featureCount is left unchanged.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, _
                                        ByRef geometry As IGeometry, _
                                        ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, _
                                        ByRef featureCount As Long) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim featureCursor As IFeatureCursor = Nothing
        Dim spatialFilter As ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With

            featureCursor = featureClass.Search(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            Return featureCursor
        Catch ex As Exception
            SpatialQuery = Nothing
            featureCursor = Nothing
        Finally
            spatialFilter = Nothing
        End Try
        Return featureCursor
    End Function
    ''' <summary>
    ''' This overload has no count parameter. It returns an ID-only selection set built in the
    ''' default scratch workspace, or Nothing on failure.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, _
                                        ByRef geometry As IGeometry, _
                                        ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim spatialFilter As ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            Dim pScratchWorkspaceFactory As IScratchWorkspaceFactory
            Dim pScratchWorkspace As IWorkspace
            pScratchWorkspaceFactory = New ScratchWorkspaceFactoryClass()
            pScratchWorkspace = pScratchWorkspaceFactory.DefaultScratchWorkspace
            Dim pmySelectionset As ESRI.ArcGIS.Geodatabase.ISelectionSet
            pmySelectionset = featureClass.Select(spatialFilter, esriSelectionType.esriSelectionTypeIDSet, _
                                                esriSelectionOption.esriSelectionOptionNormal, _
                                                pScratchWorkspace)
            Return pmySelectionset
        Catch ex As Exception
            Return Nothing
        Finally
            spatialFilter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters an existing selection set spatially and returns a non-recycling cursor over the
    ''' members that meet the relation. Only the selection set is passed in, so the geometry field
    ''' name is fixed as "SHAPE". Returns Nothing on failure.
    ''' </summary>
    Public Shared Function SpatialQueryFromSelectionSet(ByVal selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, _
                                                        ByVal geometry As IGeometry, _
                                                        ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim featureCursor As IFeatureCursor = Nothing
        Try
            Dim spatialFilter As ISpatialFilter
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            With spatialFilter
                .Geometry = geometry
                .GeometryField = "SHAPE"
                .SpatialRel = SpatialRelation
            End With
            selectionSet.Search(spatialFilter, False, featureCursor)

            Return featureCursor
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Walks the subtypes and compares names case-insensitively. Next returns each name and writes
    ''' its code into lCode, and an empty name ends the walk. With subtypes 1 "Main" and 2
    ''' "Lateral", the name "lateral" returns 2. The result is -1 when no name matches or an
    ''' exception occurs.
    ''' </summary>
    Public Shared Function ReturnSubTypeCode(ByVal subTypes As ESRI.ArcGIS.Geodatabase.ISubtypes, _
                                             ByVal subTypeName As String) As Long
        Dim lCode As Long
        Dim pEnumSubty As ESRI.ArcGIS.Geodatabase.IEnumSubtype
        Dim sSubtyName As String
        Dim bFound As Boolean = False
        Try
            pEnumSubty = subTypes.Subtypes
            sSubtyName = pEnumSubty.Next(lCode)
            Do While Len(sSubtyName) > 0
                If StrComp(subTypeName, sSubtyName, CompareMethod.Text) = 0 Then
                    bFound = True
                    Exit Do
                End If
                sSubtyName = pEnumSubty.Next(lCode)
            Loop
            If Not bFound Then
                lCode = -1
            End If
            Return lCode
        Catch ex As Exception
            Return -1
        Finally
        End Try
    End Function
    ''' <summary>
    ''' The reverse of ReturnSubTypeCode. Returns the name of the first subtype whose code equals
    ''' subTypeCode, or "" when none matches or an exception occurs.
    ''' </summary>
    Public Shared Function ReturnSubTypeName(ByVal subTypes As ESRI.ArcGIS.Geodatabase.ISubtypes, _
                                             ByVal subTypeCode As Long) As String
        Dim lCode As Long
        Dim pEnumSubty As ESRI.ArcGIS.Geodatabase.IEnumSubtype
        Dim sSubtyName As String
        Dim bFound As Boolean = False
        Dim sRtn As String = ""
        Try
            pEnumSubty = subTypes.Subtypes
            sSubtyName = pEnumSubty.Next(lCode)
            Do While Len(sSubtyName) > 0
                If lCode = subTypeCode Then
                    bFound = True
                    sRtn = sSubtyName
                    Exit Do
                End If
                sSubtyName = pEnumSubty.Next(lCode)
            Loop
            If Not bFound Then
                sRtn = ""
            End If
            Return sRtn
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Resolves sTblName by layer name first, then by tag name, then by alias name, and the first
    ''' hit wins. A layer entry without a map layer supplies its pTable. Otherwise the feature class
    ''' of its feature layer is returned as an ITable. Returns Nothing when nothing matches or an
    ''' exception occurs.
    ''' </summary>
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        Dim pApLayer As ApLayer
        Dim pFtLy As IFeatureLayer
        pFtLy = Nothing
        Dim pTable As ITable = Nothing
        Try
            pApLayer = cApLayers.GetApLayerByName(sTblName)
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.GetApLayerByTagName(sTblName)
            End If
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.GetApLayerByAliasName(sTblName)
            End If

            If Not pApLayer Is Nothing Then
                If pApLayer.pLayer Is Nothing Then
                    pTable = pApLayer.pTable
                Else
                    pFtLy = pApLayer.pLayer
                    pTable = pFtLy.FeatureClass
                End If
            End If
            Return pTable
        Catch ex As Exception
            Return pTable
        End Try

    End Function
End Class
