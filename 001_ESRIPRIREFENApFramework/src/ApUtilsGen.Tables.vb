' Helpers for geodatabase tables and the map document. They find a layer's workspace, open a table
' next to a layer, build tables from text field specifications or from ApFields, create single
' fields, and delete rows. Table creation always adds an OBJECTID field first, then one field per
' valid specification string. ApFields2cFields produces the strings that CreatepTable parses, so
' the two must agree on the "name,type,width,precision" order. The two delete helpers open an edit
' session only for remote database workspaces; other workspaces are deleted from directly.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen


    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' return the workspace of the given feature layer's feature class.
    ''' </summary>
    ''' <param name="pFeatureLayer">the feature layer as input param. </param>
    ''' <returns>pWorkspace</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Function GetWorkSpaceOfFeatureLayer(ByRef pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer) As ESRI.ArcGIS.Geodatabase.IWorkspace

        ' Starts as Nothing and stays so when the layer or its feature class is missing, or when
        ' reading them throws, because the Catch swallows the error.
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Try
            If pFeatureLayer IsNot Nothing Then
                Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset = pFeatureLayer.FeatureClass
                If pDs IsNot Nothing Then
                    pWorkspace = pDs.Workspace
                Else
                    pWorkspace = Nothing
                End If
            End If
        Catch ex As Exception
        End Try

        Return pWorkspace
    End Function
    ''' <summary>
    ''' Resolves the workspace through the feature class's feature dataset, not through the class
    ''' itself, so a feature class outside any feature dataset yields Nothing. Nothing is also
    ''' returned when OpenTable fails, for example when sTableName does not exist.
    ''' </summary>
    Public Function GetpTableViaFeatureLayer(ByRef pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByRef sTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFeatureDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

        Try
            '-- Get Work Space
            pFeatureDataset = pFeatureLayer.FeatureClass.FeatureDataset

            '--- get the featurworkspace. from feature dataset.
            If pFeatureDataset IsNot Nothing Then
                pFWorkspace = pFeatureDataset.Workspace
            Else
                '-- failed
                pFWorkspace = Nothing
            End If

            '--- get the pFTable
            If pFWorkspace IsNot Nothing Then
                ' OpenTable runs only when a workspace was found; any exception it raises is
                ' caught below and turns into Nothing.
                pTable = pFWorkspace.OpenTable(sTableName)
            End If

        Catch ex As Exception
            '-- failed
            pTable = Nothing
        End Try

        Return pTable

    End Function
    ''' <summary>
    ''' Each entry of cFields is "name,type,width,precision[,alias]". For example, "AREA,3,12,4,Area
    ''' m2" becomes a Double field with length 12, precision 12, scale 4 and alias "Area m2". Errors
    ''' are shown in a message box and logged, and the function returns Nothing.
    ''' </summary>
    Public Function CreatepTable(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByRef sTableName As String, Optional ByRef cFields As Generic.List(Of String) = Nothing) As ESRI.ArcGIS.Geodatabase.ITable

        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

        Try

            Dim pFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            pFields = New ESRI.ArcGIS.Geodatabase.FieldsClass
            Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit
            Dim pNewField As ESRI.ArcGIS.Geodatabase.IField
            Dim i As Int16
            '//*** create OBJECTID field
            pNewField = New ESRI.ArcGIS.Geodatabase.Field
            ' The OBJECTID field is added before any caller field, so every table built here has
            ' it even when cFields is Nothing or empty.
            pField = pNewField
            pField.Name = "OBJECTID"
            pField.Type = esriFieldType.esriFieldTypeOID
            pField.IsNullable = False
            pFields.AddField(pNewField)
            '//***
            If cFields IsNot Nothing Then
                Dim strHeads() As String = Nothing
                Dim iXtraHead As Int16
                Dim iWidth As Int16
                Dim iPrecision As Int16
                Dim iType As Int16
                i = 0
                For Each sFld As String In cFields
                    i += 1
                    ' Entries for which StringParser reports fewer than four parts are skipped
                    ' silently, with no field added.
                    iXtraHead = StringParser(sFld, ",", strHeads) '-- parse sFld with Seperator ","
                    If iXtraHead >= 4 Then  ' Field Name+FieldType+Width+Precision
                        pField = New ESRI.ArcGIS.Geodatabase.Field
                        ' Falls back to 4 (esriFieldTypeString) unless the second part is numeric
                        ' and within 0 to 8, the range of esriFieldType values from SmallInteger
                        ' to Blob.
                        iType = 4 '-- TextHeader
                        If IsNumeric(strHeads(1)) Then
                            If CDbl(strHeads(1)) >= 0 And CDbl(strHeads(1)) <= 8 Then
                                iType = CShort(strHeads(1))
                            End If
                        End If
                        ' The width must be 1 to 255; a non-numeric or out-of-range value becomes
                        ' 10.
                        If IsNumeric(strHeads(2)) Then
                            iWidth = CShort(strHeads(2))
                            If iWidth <= 0 Or iWidth > 255 Then
                                iWidth = 10
                            End If
                        Else
                            iWidth = 10
                        End If
                        ' A scale below 0 or above the width becomes 2. For example, width 10 with
                        ' precision 12 gives 2.
                        If IsNumeric(strHeads(3)) Then
                            iPrecision = CShort(strHeads(3))
                            If iPrecision < 0 Or iPrecision > iWidth Then
                                iPrecision = 2
                            End If
                        End If

                        With pField
                            .Name = strHeads(0)
                            .Type = CType(iType, esriFieldType)
                            .Length = iWidth
                            ' Only types 2 (Single) and 3 (Double) receive precision and scale;
                            ' precision is set equal to the width. An alias is applied only when
                            ' exactly five parts were parsed.
                            If iType = 2 Or iType = 3 Then
                                .Precision = iWidth
                                .Scale = iPrecision
                            End If
                        End With
                        '//*** optional
                        If iXtraHead = 5 Then pField.AliasName = strHeads(4)
                        '//*** end of optional
                        pFields.AddField(pField)
                    End If
                Next

            End If
            Dim pUID As New ESRI.ArcGIS.esriSystem.UID
            ' This fixed class ID is passed to CreateTable as the table's CLSID.
            pUID.Value = "{7A566981-C114-11D2-8A28-006097AFF44E}"
            Dim lyrName As String = GetLayerBaseName(sTableName)
            ' The name actually created is whatever GetLayerBaseName returns for sTableName, which
            ' may differ from the name the caller passed.
            pTable = pWorkspace.CreateTable(lyrName, pFields, pUID, Nothing, "")
            pField = Nothing
        Catch ex As Exception
            MsgBox("CreatepTable, -5641 " & ex.ToString)
            write2Log("CreatepTable, -5641 " & ex.ToString, False)
        End Try

        Return pTable
    End Function
    ''' <summary>
    ''' A missing or empty ApFields still produces a table, but with only the OBJECTID field.
    ''' </summary>
    Public Function CreatepTableWithApFields(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByRef sTableName As String, ByRef pApFields As ApFields) As ESRI.ArcGIS.Geodatabase.ITable
        On Error Resume Next

        Dim cFields As Generic.List(Of String)
        If pApFields IsNot Nothing Then
            If pApFields.Count > 0 Then
                cFields = ApFields2cFields(pApFields)
            Else
                cFields = New Generic.List(Of String)
            End If
        Else
            cFields = New Generic.List(Of String)
        End If

        Return CreatepTable(pWorkspace, sTableName, cFields)

    End Function
    ''' <summary>
    ''' Builds four-part specifications with no alias. For example, Name "", TagName "PARCEL",
    ''' FieldType 4, FieldWidth 0 and Decimals 0 give "PARCEL,4,10,0".
    ''' </summary>
    Public Function ApFields2cFields(ByRef pApFields As ApFields) As Generic.List(Of String)
        On Error Resume Next
        Dim cFields As New Generic.List(Of String)
        Dim oField As ApField
        Dim sTmp As String

        For Each oField In pApFields.Values
            ' TagName stands in when Name is empty, so every entry gets a non-empty first part if
            ' either value is set.
            sTmp = IIf(oField.Name = "", oField.TagName, oField.Name)
            sTmp = sTmp & "," & oField.FieldType & "," & IIf(oField.FieldWidth = 0, 10, oField.FieldWidth) & "," & oField.Decimals
            Call cFields.Add(sTmp)
        Next

        Return cFields
    End Function

    Public Function GetMxdFullName(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As String

        Dim pTemplates As ESRI.ArcGIS.Framework.ITemplates = pApp.Templates
        ' Takes the last entry of the application's templates list as the document's full path. An
        ' empty list gives index -1, and the resulting error reaches the caller.
        Dim sName As String = pTemplates.Item(pTemplates.Count - 1)

        Return sName
    End Function
    Public Function GetMxdName(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As String

        Dim sName As String = pApp.Document.Title

        Return sName
    End Function
    ''' <summary>
    ''' Returns only the folder of GetMxdFullName's result. For example, "D:\work\site.mxd" gives
    ''' "D:\work".
    ''' </summary>
    Public Function GetMxdPath(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As String

        GetMxdPath = ""

        Dim sFullName As String = GetMxdFullName(pApp)

        Dim fi As New System.IO.FileInfo(sFullName)

        GetMxdPath = fi.DirectoryName

    End Function
    ''' <summary>
    ''' Returns True after AddField succeeds. It returns False on any error, and also when pTable is
    ''' Nothing, because Exit Function leaves the default False.
    ''' </summary>
    Public Function AddField2ITable(ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, _
             Optional ByRef pField As ESRI.ArcGIS.Geodatabase.IField = Nothing) As Boolean
        'ipField.Name: e.g. "NFld"

        '##############################################
        On Error GoTo ErrHandler
        ''#########################################

        If pTable Is Nothing Then Exit Function
        ' Without a field argument, a nullable 255-character string field named "NFld" is created.
        ' Because pField is ByRef, the caller's variable then refers to this new field.
        If pField Is Nothing Then
            pField = New ESRI.ArcGIS.Geodatabase.Field
            Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
            pFieldEdit = pField
            With pFieldEdit
                .Name = "NFld"
                .Type = esriFieldType.esriFieldTypeString
                .Length = 255
                .IsNullable = True
            End With
        Else
            Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
            pFieldEdit = pField

        End If

        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
        pFieldsEdit = pTable.Fields
        pTable.AddField(pField)

        Return True

ErrHandler:
        Return False

    End Function

    ''' <summary>
    ''' Returns how many rows matched pQF before the delete, 0 when none matched (nothing is deleted
    ''' then), or -1 on error. A Nothing filter counts and deletes every row.
    ''' </summary>
    Public Function Try2RemoveRecords(ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, Optional ByRef pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing) As Int32
        Dim pWkspEdit As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = Nothing

        On Error GoTo ErrHandler
        Dim i As Integer = pTable.RowCount(pQF)
        If i > 0 Then
            Dim pWks As ESRI.ArcGIS.Geodatabase.IWorkspace
            pWks = CType(pTable, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
            If pWks.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWkspEdit = pWks

                ' StartEditing(False) opens the session without undo/redo.
                pWkspEdit.StartEditing(False)

                pWkspEdit.StartEditOperation()
                pTable.DeleteSearchedRows(pQF)
                pWkspEdit.StopEditOperation()

                ' Passing True saves the deletions. Clearing pWkspEdit afterwards keeps the
                ' CleanUp block from stopping the session a second time.
                pWkspEdit.StopEditing(True)
                pWkspEdit = Nothing

            Else
                pTable.DeleteSearchedRows(pQF)
            End If
        End If

        Try2RemoveRecords = i
        GoTo CleanUp

ErrHandler:
        ' After an error inside the remote branch, pWkspEdit is still set, so CleanUp below ends
        ' the session with StopEditing(False) and the deletions are discarded.
        i = -1
        Try2RemoveRecords = i

CleanUp:
        ' pWkspEdit stays set only while a remote workspace session is still open, so other deletes skip this block.
        If pWkspEdit IsNot Nothing Then
            pWkspEdit.StopEditOperation()
            If i < 0 Then
                pWkspEdit.StopEditing(False)
            Else
                pWkspEdit.StopEditing(True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds an unattached field definition. Short arguments left at Nothing arrive as 0 and pick
    ''' up the defaults below. Returns Nothing if any step throws.
    ''' </summary>
    Public Function CreateIField(ByRef strName As String, ByRef FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, _
                                 Optional ByRef strAliasName As String = "", Optional ByRef geoDef As ESRI.ArcGIS.Geodatabase.IGeometryDef = Nothing, _
                                 Optional ByRef blnNullable As Boolean = True, Optional ByRef intLength As Short = Nothing, _
                               Optional ByRef intPrecision As Short = Nothing, Optional ByRef intScale As Short = Nothing, _
                               Optional ByRef pDomain As ESRI.ArcGIS.Geodatabase.IDomain = Nothing, Optional sDefaultValue As String = "") As ESRI.ArcGIS.Geodatabase.IField
        Try
            Dim pFld As ESRI.ArcGIS.Geodatabase.IField = Nothing
            Dim pFldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit = Nothing
            pFld = New ESRI.ArcGIS.Geodatabase.Field
            pFldEdit = pFld
            pFldEdit.IsNullable = blnNullable

            ' Geometry fields get only the name, type, alias and optional GeometryDef; length,
            ' domain and default value are ignored for them.
            If FieldType = esriFieldType.esriFieldTypeGeometry Then
                pFldEdit.Name = strName
                pFldEdit.Type = FieldType
                pFldEdit.AliasName = IIf(strAliasName = "", strName, strAliasName)
                If geoDef IsNot Nothing And Not IsNothing(geoDef) Then
                    pFldEdit.GeometryDef = geoDef
                End If
            Else
                With pFldEdit
                    .AliasName = IIf(strAliasName = "", strName, strAliasName)
                    .Name = strName
                    If pDomain IsNot Nothing Then pFldEdit.Domain = pDomain

                    Select Case FieldType
                        ' Double and Single default to precision 8 when none is given, and scale
                        ' to 0. Length is fixed at 8 bytes for Double and 4 for Single, whatever
                        ' intLength says.
                        Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                            .Precision = CInt(IIf(intPrecision <= 0, 8, intPrecision))
                            .Scale = CInt(IIf(intScale > 0, intScale, 0))
                            If FieldType = esriFieldType.esriFieldTypeDouble Then
                                .Length = 8
                            Else
                                .Length = 4
                            End If
                        ' Small integer and integer fields get no explicit length.
                        Case esriFieldType.esriFieldTypeSmallInteger
                        Case esriFieldType.esriFieldTypeInteger
                        Case Else
                            ' All other types, such as String or Date, use intLength, or 8 when it
                            ' is 0 or negative.
                            .Length = CInt(IIf(intLength <= 0, 8, intLength))
                    End Select
                    .Type = FieldType

                    If Not sDefaultValue Is Nothing AndAlso sDefaultValue <> "" Then
                        Try

                            If FieldType = esriFieldType.esriFieldTypeString Then
                                ' A string default longer than the field grows the field to one
                                ' more than the default's length. For example, length 8 with
                                ' default "Unassigned" (10 characters) becomes length 11.
                                If .Length < sDefaultValue.Length Then
                                    .Length = sDefaultValue.Length + 1
                                End If
                                .DefaultValue = sDefaultValue

                            ElseIf FieldType = esriFieldType.esriFieldTypeInteger OrElse FieldType = esriFieldType.esriFieldTypeSmallInteger Then
                                Dim iTmp As Integer
                                ' A numeric default that fails to parse is dropped without error,
                                ' and the field is still returned.
                                If Integer.TryParse(sDefaultValue, iTmp) Then
                                    .DefaultValue = iTmp
                                End If
                            ElseIf FieldType = esriFieldType.esriFieldTypeDouble Then
                                Dim dTmp As Double
                                If Double.TryParse(sDefaultValue, dTmp) Then
                                    .DefaultValue = dTmp
                                End If
                            ElseIf FieldType = esriFieldType.esriFieldTypeSingle Then
                                Dim fTmp As Single
                                If Single.TryParse(sDefaultValue, fTmp) Then
                                    .DefaultValue = fTmp
                                End If
                            ElseIf FieldType = esriFieldType.esriFieldTypeDate Then
                                ' An unparsable date default is ignored by this inner Try.
                                Try
                                    .DefaultValue = CDate(sDefaultValue)
                                Catch ex As Exception
                                End Try
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                End With
            End If
            Return pFld

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of pTable, but only when ChkEditState(pApp) returns True. Returns True on
    ''' success and False when that check fails or the delete throws.
    ''' </summary>
    Public Function RemoveAllRecords(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Boolean
        '// *******************************************************
        '// remove all records in the table.
        Dim iClassID As New ESRI.ArcGIS.esriSystem.UID
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor = Nothing

        Try

            '////// check edit state //////////////////////
            RemoveAllRecords = ChkEditState(pApp)
            If RemoveAllRecords Then

                '------------enter the edit session-------------------
                If pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    ' Remote database workspaces are edited through the application's Editor
                    ' extension, found by its ProgID. Other workspaces delete without an edit
                    ' session.
                    iClassID.Value = "esriEditor.Editor"

                    pEditor = pApp.FindExtensionByCLSID(iClassID)
                    pEditor.StartEditing(pWorkspace)
                    pEditor.StartOperation()
                End If

                '-- Remove All Records
                pTable.DeleteSearchedRows(Nothing)

                RemoveAllRecords = True
            End If

        Catch ex As Exception
            RemoveAllRecords = False
        Finally
            ' The editor operation and session end even after an exception. StopEditing receives
            ' the function's result, so edits are saved only when the delete succeeded.
            If pEditor IsNot Nothing Then
                pEditor.StopOperation("Records deleted")
                pEditor.StopEditing(RemoveAllRecords)
            End If
        End Try
    End Function


End Class
End Namespace
