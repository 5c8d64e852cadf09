' Adds and looks up attribute indexes on geodatabase tables, adds a table to a map, lists a
' table's field definitions as strings, exposes the shared debug level, and runs the Con_sa
' geoprocessing tool. AddFieldIndex calls GetFieldIndexByName first so that it creates no index
' whose name is already taken, and FieldIndexExists is a Boolean wrapper over the same lookup.
' ConOpGP makes a scratch output name when none is given, restores the geoprocessor's add-to-map
' setting afterwards, and opens the result raster from its path.
Imports System.Data.OleDb

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Returns a status code: -1 when the field is missing or an outer exception occurs (only the
    ''' exception is logged), 0 when an index of that name already exists, 1 when one was created,
    ''' and -2 when creating it failed. IndexName is ByRef, so when it is empty the caller gets back
    ''' the field name that was used.
    ''' </summary>
    Public Function AddFieldIndex(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal strFieldName As String, Optional ByRef IndexName As String = "") As Short
        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        Dim iFieldIndex As Integer
        Try
            pFieldsEdit = New ESRI.ArcGIS.Geodatabase.Fields

            '/'''Check if the dbf file already has the field.
            iFieldIndex = pTable.FindField(strFieldName)
            ' A missing field jumps straight to the return with -1, without logging.
            If iFieldIndex = -1 Then
                GoTo ByeBye
            End If


            If IndexName = "" Then
                IndexName = strFieldName
            End If
            Dim pIdx As ESRI.ArcGIS.Geodatabase.IIndex
            ' The name match is case-insensitive and does not look at which fields the existing
            ' index covers, so any index with that name yields 0.
            pIdx = Me.GetFieldIndexByName(pTable, IndexName)
            If pIdx Is Nothing Then
                Try
                    pField = pTable.Fields.Field(iFieldIndex)
                    ' The new Fields collection holds only this field, so the index is a
                    ' single-field index.
                    pFieldsEdit.AddField(pField)
                    '/''add an index
                    pIdx = New ESRI.ArcGIS.Geodatabase.Index
                    With CType(pIdx, ESRI.ArcGIS.Geodatabase.IIndexEdit)
                        .Fields = pFieldsEdit
                        .Name = IndexName
                    End With
                    pTable.AddIndex(pIdx)
                    ' iFieldIndex is reused from here on as the status code, not as a field
                    ' position.
                    iFieldIndex = 1
                Catch ex As Exception
                    iFieldIndex = -2
                End Try
            Else
                iFieldIndex = 0
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("AddFieldIndex,-9443 " + ex.Message, False)
            iFieldIndex = -1
        End Try
ByeBye:
        Return CType(iFieldIndex, Short)

    End Function

    ''' <summary>
    ''' Scans the indexes in order and returns the first whose name matches ignoring case. It
    ''' returns Nothing when none matches or when any call raises an error.
    ''' </summary>
    Public Function GetFieldIndexByName(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal strIndexName As String) As ESRI.ArcGIS.Geodatabase.IIndex
        Dim pIndex As ESRI.ArcGIS.Geodatabase.IIndex
        Dim pIndexes As ESRI.ArcGIS.Geodatabase.IIndexes
        Dim i As Integer
        GetFieldIndexByName = Nothing
        On Error GoTo ErrorHandler
        pIndexes = pTable.Indexes
        For i = 0 To pIndexes.IndexCount - 1
            pIndex = pIndexes.Index(i)
            If UCase(pIndex.Name) = UCase(strIndexName) Then
                GetFieldIndexByName = pIndex
                Exit For
            End If
        Next
        Exit Function
ErrorHandler:
        GetFieldIndexByName = Nothing
    End Function

    ''' <summary>
    ''' GetFieldIndexByName already traps its own errors, so the Try only guards the call itself.
    ''' </summary>
    Public Function FieldIndexExists(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal sIndexName As String) As Boolean
        Dim pIndex As ESRI.ArcGIS.Geodatabase.IIndex = Nothing

        Try
            pIndex = Me.GetFieldIndexByName(pTable, sIndexName)
        Catch ex As Exception
            pIndex = Nothing
        End Try

        Return (Not pIndex Is Nothing)

    End Function

    '23 May 2008
    Public Property ProgDebugLevel() As ApConfigBasic.DebugType
        Get
            ' Reads and writes the shared ApConfigBasic setting, so every instance sees the same
            ' level.
            Dim aa As ApConfigBasic.DebugType
            aa = ApConfigBasic.ProgDebugLevel
            Return aa
        End Get

        Set(ByVal value As ApConfigBasic.DebugType)
            ApConfigBasic.ProgDebugLevel = value
        End Set
    End Property

    Public Function AddTableToMap(pMap As IMap, pTable As ITable) As Boolean
        Dim bReturn As Boolean = True
        Try
            Dim pTblCol As ITableCollection
            ' The implicit cast fails when the map does not implement ITableCollection. That
            ' exception, or one from AddTable, is caught and gives False.
            pTblCol = pMap
            pTblCol.AddTable(pTable)
        Catch ex As Exception
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Each entry is "name,type,size,scale", with type as the integer value of esriFieldType.
    ''' Strings and dates use Length and scale 0, and other types use Precision and Scale. For
    ''' example, a string field NAME of length 50 gives "NAME,4,50,0".
    ''' </summary>
    Public Function ExportTable2Collection(pTable As ITable,
                                           Optional bAttributeOnly As Boolean = True) As List(Of String)

        'Convert A Tables Fields To A List
        'NOTE: DO NOT INPUT GEOMETRIC FIELDS. ONLY ATTRIBUTES
        ExportTable2Collection = New List(Of String)


        ' A statement that fails is skipped and the loop carries on, so a bad field never stops
        ' the export.
        On Error Resume Next
        If pTable Is Nothing Then Return ExportTable2Collection

        Dim pLFields As IFields
        pLFields = pTable.Fields

        Dim pLField As IField
        Dim shtLFC As Short
        Dim shtA As Short

        shtLFC = pLFields.FieldCount
        Dim sTableName As String

        For shtA = 0 To shtLFC - 1
            pLField = pLFields.Field(shtA)
            sTableName = pLField.Name()
            '/''Bypass Shape Field.
            If bAttributeOnly Then
                ' Geometry and OID fields are dropped by type. The name list also drops shape area
                ' and length columns and OID-named fields, compared in upper case.
                If pLField.Type = esriFieldType.esriFieldTypeGeometry Or pLField.Type = esriFieldType.esriFieldTypeOID Then
                    Continue For
                ElseIf sTableName.ToUpper() = "SHAPE.AREA" _
                    Or sTableName.ToUpper() = "SHAPE.LEN" _
                    Or sTableName.ToUpper() = "OBJECTID" _
                    Or sTableName.ToUpper = "OID" _
                    Or sTableName.ToUpper = "SHAPE_LENGTH" _
                    Or sTableName.ToUpper = "SHAPE_AREA" Then
                    Continue For
                End If
            End If

            Dim sFieldDef As String
            If pLField.Type = esriFieldType.esriFieldTypeString Or pLField.Type = esriFieldType.esriFieldTypeDate Then

                sFieldDef = sTableName & "," & CType(pLField.Type, Integer) & "," & pLField.Length & ",0"
            Else
                sFieldDef = sTableName & "," & CType(pLField.Type, Integer) & "," & pLField.Precision & "," & pLField.Scale
            End If
            ExportTable2Collection.Add(sFieldDef)
        Next
ByeBye:
        Return ExportTable2Collection

    End Function

    ''' <summary>
    ''' Shared counter for scratch names, incremented atomically across all calls.
    ''' </summary>
    Private Shared m_ScratchSeq As Integer = 0

    Public Shared Function ConOpGP(ByVal conGrid As IRaster,
                                   ByVal trueGrid As IRaster,
                                   Optional ByVal falseGrid As Object = Nothing,
                                   Optional ByVal sWhere As String = "",
                                   Optional ByVal rsltPath As String = "") As IRasterDataset
        Dim pGp As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
        Dim pArgArr As IVariantArray
        Dim pUtils As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim pRasDS As IRasterDataset = Nothing
        ' An omitted false value is passed to the tool as an empty string argument.
        If falseGrid Is Nothing Then falseGrid = ""
        Dim lCurrentTime As Long
        ' The current setting is saved so that Finally restores it even when the tool fails.
        Dim iniValue As Boolean = pGp.AddOutputsToMap
        pGp.AddOutputsToMap = False

        Try
            ' Masking with Integer.MaxValue keeps the sequence non-negative after the counter
            ' wraps.
            If rsltPath = "" Then
                lCurrentTime = DateTime.Now.Ticks
                ' Ticks \ 10000000 gives whole seconds, followed by a three-digit call sequence,
                ' e.g. 63845123456 gives "xrs123456001". Calls 1,000,000 seconds apart with the
                ' same sequence number produce the same name.
                rsltPath = "%ScratchWorkspace%/xrs" & Trim(Right(Str(lCurrentTime \ 10000000), 6)) &
                    ((System.Threading.Interlocked.Increment(m_ScratchSeq) And Integer.MaxValue) Mod 1000).ToString("000")
            End If

            pArgArr = New VarArray
            ' Arguments follow the Con tool's parameter order: condition raster, true value,
            ' output, false value, where clause.
            pArgArr.Add(conGrid)
            pArgArr.Add(trueGrid)
            pArgArr.Add(rsltPath)
            pArgArr.Add(falseGrid)
            pArgArr.Add(sWhere)
            ' If the tool or the open fails, a message box shows the exception and Nothing is
            ' returned.
            pGp.Execute("Con_sa", pArgArr, Nothing)
            pRasDS = pUtils.OpenRasterDatasetFromString(rsltPath)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            pGp.AddOutputsToMap = iniValue
        End Try
        Return pRasDS
    End Function

End Class
End Namespace
