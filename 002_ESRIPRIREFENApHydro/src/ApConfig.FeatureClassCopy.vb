' Shared helpers on ApConfig for copying geodatabase schema and data and for a few UI and editing
' tasks. CopyFeatureClass and CopyFeatureClassRoot open a target feature class by name and, only
' when it is absent, create it from a clone of the source fields after renaming fields per
' TRNFIELDS and dropping excluded ones; bExist tells the caller which case happened.
' CopyFeatureClass can place the new class inside a feature dataset, using GetLayerBaseName to
' derive that dataset's name. CopyTable2FC then loads rows from a table into a feature class,
' building point shapes from X/Y columns. The remaining helpers build a TreeView from XML
' recursively, retry stopping an edit session, and add OIDs to a selection set.
Imports System.Data.OleDb
Imports System.Xml
Imports System.Windows.Forms
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApGeoProcessing
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGeoDbj
Imports ESRI.PRIREFEN.ApFramework.ApUtilsXML

Partial Public Class ApConfig
    Inherits ApConfigWork
    ''' <summary>
    ''' Creates an empty copy of pFeatureClass's schema in pWorkspace, or returns the existing class
    ''' of the target name with bExist set True. dParams may supply TRNFIELDS, SPATIALREF, TONAME,
    ''' FDNAME and CONFIGKEYWORD, and a missing dParams means all defaults. Any exception is logged
    ''' and Nothing is returned.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass

        Dim sFDName As String = ""
        Dim cTrnFields As TrnFields = Nothing
        Dim aField As ApField
        Dim iFieldIndex As Long
        Dim toName As String = ""
        Dim sConfigKeyword As String = ""
        Dim toFields As IFields = Nothing
        Try
            Dim pUtils As ApUtilsGen = apProgMgr.pUtils
            If Not dParams Is Nothing Then
                cTrnFields = dParams.GetValue("TRNFIELDS")
                ' An explicit pSpRefIn argument wins over the SPATIALREF parameter.
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF")
                End If
                toName = dParams.GetValueString("TONAME", "")
                sFDName = dParams.GetValueString("FDNAME", "")
                sConfigKeyword = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            ' Without TONAME the target takes the source alias name, so a source aliased "Streams"
            ' is copied to a class named "Streams".
            If toName = "" Then
                toName = pFeatureClass.AliasName
            End If
            Dim pFeatGdb As IFeatureWorkspace = pWorkspace

            ' When the target already exists, no renames, exclusions or dataset handling are
            ' applied to it.
            CopyFeatureClass = pUtils.OpenFeatureClass(pWorkspace, toName)
            If CopyFeatureClass Is Nothing Then
                bExist = False
                ' source fields
                Dim sourceFields As IFields = pFeatureClass.Fields
                ' The fields are cloned so that renaming and deleting never touch the source
                ' class's field set.
                Dim pClone4 As IClone = sourceFields
                ' copied fields
                toFields = pClone4.Clone()

                If Not cTrnFields Is Nothing Then
                    Dim trnField As TrnField
                    For Each trnField In cTrnFields
                        ' A rename whose FromField is not in the source is skipped silently, and
                        ' an entry mapping a name to itself changes nothing.
                        iFieldIndex = toFields.FindField(trnField.FromField)
                        If iFieldIndex >= 0 Then
                            Dim pField As IField
                            pField = toFields.Field(iFieldIndex)
                            If trnField.FromField <> trnField.ToField Then
                                Dim pFieldEdit As IFieldEdit
                                Dim pField2 As IFieldEdit2
                                pFieldEdit = pField
                                pField2 = pField
                                ' Both alias and name take the new value, so a TRNFIELDS entry
                                ' from "NAME" to "GNIS_NAME" produces a field called and labelled
                                ' "GNIS_NAME".
                                pField2.AliasName = trnField.ToField
                                pField2.Name = trnField.ToField
                            End If
                        End If
                    Next
                End If

                Dim pFDS As IFeatureDataset
                pFDS = pFeatureClass.FeatureDataset
                If Not pFDS Is Nothing Then
                    ' FDNAME wins; otherwise the source's dataset name is reused without its
                    ' qualifier, e.g. "owner.Hydro" becomes "Hydro". A source outside any dataset
                    ' with no FDNAME is created at the workspace root.
                    If sFDName = "" Then
                        sFDName = GetLayerBaseName(pFDS.Name)
                    End If
                End If
                Dim toFieldsDeleted As IFields = Nothing
                pClone4 = toFields
                ' remove user defined excluded fields
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then
                        ' Exclusions work on a second clone, so toFields keeps the renamed but
                        ' complete field set.
                        toFieldsDeleted = pClone4.Clone
                        Dim pFieldsEdit As IFieldsEdit = toFieldsDeleted
                        Dim pField As IField
                        For Each aField In cExcludedFields.Values
                            ' The index is looked up again for each excluded field because every
                            ' deletion shifts later positions. This also writes the found index,
                            ' or -1, back into the caller's ApField objects.
                            aField.index = toFieldsDeleted.FindField(aField.Name)
                            If aField.index >= 0 Then
                                pField = toFieldsDeleted.Field(aField.index)
                                pFieldsEdit.DeleteField(pField)
                            End If
                        Next
                    End If
                End If
                ' Without exclusions the renamed field set is still cloned, so the create call
                ' always receives a field set.
                If toFieldsDeleted Is Nothing Then      ' no excluded fields
                    toFieldsDeleted = pClone4.Clone
                End If
                If sFDName <> "" Then
                    Dim pFeatDS As IFeatureDataset
                    ' An existing feature dataset of that name in the target workspace is reused;
                    ' otherwise one is created.
                    pFeatDS = pUtils.GetDatasetByName(0, pUtils.GetWorkspacePath(pWorkspace, Nothing, ""), "", sFDName, esriDatasetType.esriDTFeatureDataset, pWorkspace)
                    If pFeatDS Is Nothing Then
                        bExist = False
                        ' The spatial reference for a new dataset falls back from the argument, to
                        ' SPATIALREF, to the source's own dataset.
                        If pSpRefIn Is Nothing Then
                            If Not pFDS Is Nothing Then
                                Dim pGeoDataset As IGeoDataset
                                pGeoDataset = pFDS
                                pSpRefIn = pGeoDataset.SpatialReference
                            End If
                        End If
                        pFeatDS = pFeatGdb.CreateFeatureDataset(sFDName, pSpRefIn)
                    End If


                    If Not pFeatDS Is Nothing Then
                        bExist = False
                        ' The class and extension CLSIDs, feature type and shape field name come
                        ' from the source, so the copy behaves like the source class.
                        CopyFeatureClass = pFeatDS.CreateFeatureClass(toName, toFieldsDeleted, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                          pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                    End If
                Else
                    bExist = False
                    CopyFeatureClass = pFeatGdb.CreateFeatureClass(toName, toFieldsDeleted, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                          pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                End If
            Else
                bExist = True
            End If

        Catch ex As Exception
            ' bExist may already be False here even though nothing was created.
            write2Log("CopyFeatureClass: " & ex.ToString, False)
            CopyFeatureClass = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same as CopyFeatureClass, but a new class is always created at the workspace root with no
    ''' feature dataset. On error it logs and returns Nothing, because the result is only assigned
    ''' by the open or a successful create.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        ' copy feature class using template filed tokens
        CopyFeatureClassRoot = Nothing
        Dim cTrnFields As TrnFields = Nothing
        Dim trnField As TrnField
        Dim toName As String = ""
        Dim sFDName As String = ""
        Dim sConfigKeyword As String = ""
        Dim iFieldIndex As Long
        Dim aField As ApField

        Dim toFields As IFields = Nothing
        Try
            Dim pUtils As ApUtilsGen = apProgMgr.pUtils

            If Not dParams Is Nothing Then
                cTrnFields = dParams.GetValue("TRNFIELDS")
                ' An explicit pSpRefIn argument takes precedence over SPATIALREF.
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF")
                End If
                toName = dParams.GetValueString("TONAME", "")
                sFDName = dParams.GetValueString("FDNAME", "")
                sConfigKeyword = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            If toName = "" Then
                toName = pFeatureClass.AliasName
            End If
            Dim pFeatGdb As IFeatureWorkspace = pWorkspace

            CopyFeatureClassRoot = pUtils.OpenFeatureClass(pWorkspace, toName)
            If CopyFeatureClassRoot Is Nothing Then
                bExist = False
                ' source fields
                Dim sourceFields As IFields = pFeatureClass.Fields
                Dim pClone As IClone = sourceFields
                ' copied fields
                Dim tmpFields As IFields = pClone.Clone()

                If Not cTrnFields Is Nothing Then
                    Dim pField As IField
                    For Each trnField In cTrnFields
                        ' Missing source fields are skipped, and the alias and name are both set
                        ' to ToField.
                        iFieldIndex = tmpFields.FindField(trnField.FromField)
                        If iFieldIndex >= 0 Then
                            pField = tmpFields.Field(iFieldIndex)
                            If trnField.FromField <> trnField.ToField Then
                                Dim pField2 As IFieldEdit2
                                pField2 = pField
                                pField2.AliasName = trnField.ToField
                                pField2.Name = trnField.ToField
                            End If
                        End If
                    Next
                End If

                ' The renamed set is cloned again before deleting, so exclusions never alter
                ' tmpFields.
                pClone = tmpFields
                Dim toFieldsDeleted As IFields = Nothing
                ' remove user defined excluded fields
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then
                        toFieldsDeleted = pClone.Clone
                        Dim pFieldsEdit As IFieldsEdit = toFieldsDeleted
                        Dim pField As IField
                        For Each aField In cExcludedFields.Values
                            ' Each index is found fresh, because deleting earlier fields shifts
                            ' positions, and it is stored back into the caller's ApField.
                            aField.index = toFieldsDeleted.FindField(aField.Name)
                            If aField.index >= 0 Then
                                pField = toFieldsDeleted.Field(aField.index)
                                pFieldsEdit.DeleteField(pField)
                            End If
                        Next
                    End If
                End If
                If toFieldsDeleted Is Nothing Then      ' no excluded fields
                    toFieldsDeleted = pClone.Clone
                End If
                bExist = False
                CopyFeatureClassRoot = pFeatGdb.CreateFeatureClass(toName, toFieldsDeleted, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                      pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
            Else
                bExist = True
            End If

        Catch ex As Exception
            write2Log("CopyFeatureClassRoot: " & ex.ToString, False)
        End Try
    End Function

    ''' <summary>
    ''' Appends one new feature to pFC for every row of pTable, copying values of same-named fields
    ''' and setting a point shape from the X/Y columns. It returns the source row count, or -1 if an
    ''' unexpected error stops the copy. The last progress message is left in htParams under
    ''' RETURNMSG.
    ''' </summary>
    Public Shared Function CopyTable2FC(ByVal pFC As IFeatureClass, ByVal pTable As ITable, ByVal bDeleteExistingRecords As Boolean, ByVal ShapeXFld As String, ByVal ShapeYFld As String, ByVal htParams As Hashtable) As Integer
        ' copy table to feature class

        Dim iRecCount As Integer, iShapeCount As Integer
        Dim iMyFieldCount As Integer
        Dim iFieldIndex As Integer, i As Integer
        Dim iFieldCount As Integer, iXFldIndex As Integer, iYFldIndex As Integer
        Dim pFCFld As IField
        Dim pFLDs As IFields, pTFLDs As IFields
        Dim pCur As ICursor = Nothing
        Dim pPointin As IPoint, pFeat As IFeature
        Dim pRow As IRow
        Dim pTableDelete As ITable, htFieldNames As Hashtable, pTField As IField

        Dim dX As Double, dY As Double
        htFieldNames = New Hashtable

        Try
            Dim l_dateTick As System.Int64 = DateTime.Now.Ticks
            If htParams Is Nothing Then
                htParams = New Hashtable
            End If
            ' DeleteSearchedRows with no filter empties the target before loading.
            If bDeleteExistingRecords = True Then
                pTableDelete = pFC
                pTableDelete.DeleteSearchedRows(Nothing)
            End If
            ' If either coordinate column is missing, FindField gives -1 and features are stored
            ' without shapes.
            iXFldIndex = pTable.Fields.FindField(ShapeXFld)
            iYFldIndex = pTable.Fields.FindField(ShapeYFld)
            pTFLDs = pTable.Fields
            pFLDs = pFC.Fields
            iFieldCount = pTable.Fields.FieldCount
            ' Builds a map from source field name to target index once, leaving out target OID and
            ' geometry fields. For example, source "NAME" at position 3 matching target "NAME" at
            ' position 5 gives NAME→5.
            For iMyFieldCount = 0 To iFieldCount - 1
                pTField = pTFLDs.Field(iMyFieldCount)
                iFieldIndex = pFLDs.FindField(pTField.Name)
                If iFieldIndex >= 0 Then
                    pFCFld = pFLDs.Field(iFieldIndex)
                    If Not pFCFld.Type = esriFieldType.esriFieldTypeOID And Not pFCFld.Type = esriFieldType.esriFieldTypeGeometry Then
                        htFieldNames.Add(pTField.Name, iFieldIndex)
                    End If
                End If
            Next
            iShapeCount = pTable.RowCount(Nothing)
            iRecCount = 0
            ' The cursor is non-recycling, so each fetched row is a distinct object.
            pCur = pTable.Search(Nothing, False)
            pRow = pCur.NextRow
            Dim iShapeAdded As Integer = 0

            Do While Not pRow Is Nothing
                ' DoEvents keeps the form responsive and lets progress messages repaint during
                ' long loads.
                Application.DoEvents()
                iRecCount = iRecCount + 1
                pFeat = pFC.CreateFeature
                For i = 0 To iFieldCount - 1
                    pFCFld = pTable.Fields.Field(i)
                    If htFieldNames.ContainsKey(pFCFld.Name) Then
                        Try
                            ' A value that cannot be assigned, such as one with a type mismatch,
                            ' is ignored, and that field keeps its default.
                            pFeat.Value(htFieldNames.Item(pFCFld.Name)) = pRow.Value(i)
                        Catch ex As Exception

                        End Try
                    End If
                Next
                If iXFldIndex >= 0 And iYFldIndex >= 0 Then
                    Try
                        ' A null or non-numeric coordinate fails to convert to Double. The feature
                        ' is then kept without a shape and is not counted in iShapeAdded.
                        dX = pRow.Value(iXFldIndex)
                        dY = pRow.Value(iYFldIndex)
                        pPointin = New PointClass
                        pPointin.X = dX
                        pPointin.Y = dY
                        pFeat.Shape = pPointin
                        iShapeAdded = iShapeAdded + 1
                    Catch ex As Exception
                        pPointin = Nothing
                    End Try

                End If

                s = "Processing " & iRecCount & " of " & iShapeCount & " recs, " & iShapeAdded & " shapes added."
                If Not apProgMgr Is Nothing Then
                    apProgMgr.SetMsg(s)
                End If
                Try
                    ' A failed Store is reported through the progress message and the loop
                    ' continues with the next row.
                    pFeat.Store()
                Catch ex As Exception
                    If Not apProgMgr Is Nothing Then
                        s = "Processing " & iRecCount & " of " & iShapeCount & " recs. err:" & ex.ToString
                        apProgMgr.SetMsg(s)
                    End If
                End Try
                pRow = pCur.NextRow
            Loop
            HashtableAddValue(htParams, "RETURNMSG", s, False)
            ' This is the table's row count from before the loop, not the number of features
            ' stored or shapes set.
            CopyTable2FC = iShapeCount
        Catch ex As Exception
            write2Log("CopyTable2FC,-3087 " & ex.ToString, False)
            CopyTable2FC = -1
        Finally
            If Not pCur Is Nothing Then
                ' The cursor is released explicitly so its COM object and any locks are freed even
                ' after an error.
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last dot. "db.owner.Streams" gives "Streams", a name without a
    ''' dot comes back unchanged, and a trailing dot gives "".
    ''' </summary>
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String

        Dim strT As String
        strT = InStrRev(sName, ".")
        If strT > 0 Then
            GetLayerBaseName = Right(sName, Len(sName) - strT)
        Else
            GetLayerBaseName = sName
        End If
    End Function


    ''' <summary>
    ''' Splits the comma-separated exclude and skip lists and delegates to the array overload.
    ''' Exclude entries are trimmed there, but skip names are compared exactly, so "a, b" only skips
    ''' " b".
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As TreeView, ByRef oElem As XmlNode, ByRef oTreeNode As TreeNode, ByVal sExclude As String, Optional ByVal DisplayField As String = "TagName", Optional ByVal sSkipNodeNames As String = "")
        ' add the Elem to treeview
        Dim arExlucde() As String = Nothing
        Dim arSkipNodeNames() As String = Nothing

        If sExclude <> "" Then
            arExlucde = sExclude.Split(",")
        End If
        If sSkipNodeNames <> "" Then
            arSkipNodeNames = sSkipNodeNames.Split(",")
        End If

        addNode2TreeView(oTreeView, oElem, oTreeNode, arExlucde, DisplayField, arSkipNodeNames)

    End Sub

    ''' <summary>
    ''' Recursively mirrors an XML element and its descendants as tree nodes, with each node's Tag
    ''' holding its XmlNode. Skipped element names get no node of their own, and their children
    ''' attach to the parent instead. Excluded child names, matched exactly or by a prefix ending in
    ''' "*", are not visited at all.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As TreeView, ByRef oElem As XmlNode, Optional ByRef oTreeNode As TreeNode = Nothing, Optional ByVal arExclude() As String = Nothing, Optional ByVal DisplayField As String = "TagName", Optional ByVal arSkipNodeNames() As String = Nothing)
        ' add the Elem to treeview

        Dim l As Long
        Dim i As Integer
        Dim oNode As TreeNode
        Dim ChildNodelist As XmlNodeList
        Dim attrib As XmlAttribute, oAtttributes As XmlAttributeCollection
        Dim bAddHUC As Boolean = False, sName As String = "", sNewValue As String = ""
        Dim bSkipNodeNames As Boolean = False, sDisplayField As String
        Dim sSkipName As String
        ' With no parent, a top-level node is added, labelled from the DisplayField attribute or
        ' the element name. The label is recomputed further down.
        If oTreeNode Is Nothing Then
            If DisplayField = "" Then
                sDisplayField = oElem.Name
            Else
                sDisplayField = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If sDisplayField = "" Then
                    sDisplayField = oElem.Name
                End If
            End If

            oNode = oTreeView.Nodes.Add(sDisplayField)
        Else
            If Not arSkipNodeNames Is Nothing Then
                If arSkipNodeNames.Length > 0 Then
                    For Each sSkipName In arSkipNodeNames
                        If oElem.Name = sSkipName Then
                            bSkipNodeNames = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If bSkipNodeNames = False Then
                ' The parent's text is only a placeholder, replaced once the label is built.
                oNode = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                ' For a skipped element the parent node is reused, so its children flatten one
                ' level up.
                oNode = oTreeNode
            End If

        End If
        If Not oElem Is Nothing Then
            If bSkipNodeNames = False Then
                oAtttributes = oElem.Attributes
                If Not oAtttributes Is Nothing Then
                    If oAtttributes.Count > 0 Then
                        sNewValue = ""
                        sName = ""
                        ' Looks for the TagName and FN_HUCFIELD attributes and stops scanning once
                        ' both have been found.
                        For Each attrib In oAtttributes
                            If attrib.Name = "TagName" Then
                                sName = attrib.Value

                            ElseIf attrib.Name = FN_HUCFIELD Then
                                sNewValue = attrib.Value

                            End If
                            If sName <> "" And sNewValue <> "" Then
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' With no DisplayField, an element "Basin" with only a HUC value "0102" shows
                ' "Basin(0102)", while TagName "Upper" plus that HUC shows "Basin (Upper,0102)".
                If DisplayField = "" Then

                    If sName = "" Then
                        sNewValue = oElem.Name & IIf(sNewValue = "" Or sNewValue = sName, "", "(" & sNewValue & ")")
                    Else
                        sNewValue = oElem.Name & " (" & sName & IIf(sNewValue = "" Or sNewValue = sName, ")", "," & sNewValue & ")")
                    End If

                Else
                    ' Otherwise the DisplayField attribute value replaces the element name, e.g.
                    ' "Upper Basin (Upper,0102)".
                    sDisplayField = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    If sDisplayField = "" Then
                        sDisplayField = oElem.Name
                    End If
                    sNewValue = sDisplayField & " (" & sName & IIf(sNewValue = "" Or sNewValue = sName, ")", "," & sNewValue & ")")
                End If

            End If


            If Not oNode Is Nothing Then
                If bSkipNodeNames = False Then
                    oNode.Text = sNewValue
                    oNode.Tag = oElem
                End If
                ChildNodelist = oElem.ChildNodes()
                For l = 0 To ChildNodelist.Count - 1
                    ' Every child starts as included and is dropped on the first exclude entry
                    ' that matches.
                    bAddHUC = True
                    If Not arExclude Is Nothing Then
                        For i = 0 To arExclude.Length - 1
                            sNewValue = Trim(arExclude(i))
                            ' A trailing "*" makes a prefix match, so "Field*" excludes children
                            ' named "Field1" or "FieldMap". sNewValue is reused here as scratch
                            ' because the label was already applied.
                            If sNewValue.EndsWith("*") Then

                                If ChildNodelist.Item(l).Name.StartsWith(sNewValue.Substring(0, sNewValue.Length - 1)) = True Then
                                    bAddHUC = False
                                    Exit For
                                End If
                            Else
                                If ChildNodelist.Item(l).Name = sNewValue Then
                                    bAddHUC = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If bAddHUC = True Then
                        ' For a skipped element, oNode is its parent, so grandchildren are
                        ' attached there.
                        addNode2TreeView(oTreeView, ChildNodelist.Item(l), oNode, arExclude, DisplayField, arSkipNodeNames)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Calls stopEditor up to nTry times and sleeps between failed attempts, including after the
    ''' last one. nTry is clamped to at most 10, with values of 0 or less becoming 2, and the
    ''' interval is capped at 5000 ms, with values of 0 or less becoming 500. For example, nTry 20
    ''' with 8000 ms gives 10 tries 5 s apart. It returns the last attempt's result, or False on an
    ''' exception.
    ''' </summary>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String, Optional ByVal nTry As Integer = 2, Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        Dim nCnt As Integer
        Dim bStop As Boolean
        tryToStopEditor = True
        Try
            If nTry <= 0 Then
                nTry = 2
            End If
            If nTry > 10 Then
                nTry = 10
            End If
            If nSleepIntervel <= 0 Then
                nSleepIntervel = 500
            End If
            If nSleepIntervel > 5000 Then
                nSleepIntervel = 5000
            End If
            For nCnt = 1 To nTry
                ' The message passed depends only on bSave.
                bStop = stopEditor(pWorkspace, bSave, IIf(bSave, "Editing Saved.", "Editing Aborted."))
                If bStop = True Then
                    Exit For
                End If
                Thread.Sleep(nSleepIntervel)
            Next
            tryToStopEditor = bStop
        Catch ex As Exception
            tryToStopEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Adds the OIDs in aOIDs to pSelectionSet, first creating a selection on pFC in its own
    ''' workspace when none is given. The default Empty option makes that new set start empty, and
    ''' the explicit OIDs are then added.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As String, ByVal pSelectionSet As ISelectionSet, Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet

        Dim element As String

        Try
            If pSelectionSet Is Nothing Then
                Dim pdataset As IDataset
                pdataset = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pdataset.Workspace)
            End If

            For Each element In aOIDs
                ' Each string is converted implicitly to an OID. A non-numeric entry, or a Nothing
                ' array, raises an error that is swallowed, so the set is returned as built up to
                ' that point.
                pSelectionSet.Add(element)
            Next

        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function

End Class
