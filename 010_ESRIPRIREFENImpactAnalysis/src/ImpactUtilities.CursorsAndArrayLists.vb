' Shared helpers move data between ArcObjects cursors, tables and rows and .NET strings,
' ArrayLists, Hashtables and WinForms combo boxes, and also build SQL IN clauses and read or write
' single row fields by type. The methods that take a cursor call NextRow until it returns Nothing,
' so they leave that cursor exhausted; SumFieldInTable and Table2ArrayList open their own cursor
' and release it in Finally. Lists built here can go to CreateWhereClauseString or
' CreateWhereClauseNumber to make a filter, or to AddList2ComboBox for display. Every method
' except SumFieldInTable catches its own exceptions, then shows a warning, returns an empty list,
' or returns Nothing or 0.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor


Imports ESRI.ArcGIS.esriSystem


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.AHMapExporter

Imports MSScriptControl

Partial Public Class ImpactUtilities

    ''' <summary>
    ''' Builds one text line per cursor row from the fields named in sSubField, in list order.
    ''' Values are joined with tabs and each line ends with vbCr. Each value is optionally converted
    ''' by a script expression, formatted, and wrapped in a prefix and suffix; all three hashtables
    ''' are keyed by the upper-cased field name. On error a warning is shown and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function Cursor2CommaDelimitedTextWithFieldList(ByVal pCur As ICursor,
                               Optional ByVal sSubField As String = "",
                                Optional ByRef htPrefix As Hashtable = Nothing,
                                Optional ByRef htSuffix As Hashtable = Nothing,
                                Optional ByVal htFormat As Hashtable = Nothing,
                                Optional ByVal htConversion As Hashtable = Nothing) As String
        Try

            Dim sValue As String

            Dim iFieldIndex As Integer

            Dim pField As IField
            Dim i As Integer

            Dim pSingleRow As IRow
            Dim sFieldValue As String
            Dim sbuffer As String
            Dim iCountFields As Integer
            Dim findFieldname As String
            Dim findFieldIndex As Integer
            Dim qFields As String()
            Dim sCommaDelimitedString As String

            ' Names may carry spaces around the commas because each name is trimmed before lookup.
            qFields = Split(sSubField, ",")

            If qFields.Length <= 0 Then
                Return sCommaDelimitedString
            End If

            sCommaDelimitedString = ""

            pSingleRow = pCur.NextRow
            While Not pSingleRow Is Nothing

                sbuffer = ""

                ' Starting at -1 makes the first field that is written take index 0, so it is
                ' stored without a leading tab.
                iCountFields = -1

                For iFieldIndex = 0 To qFields.Length - 1

                    ' A name with no match gives -1 and is skipped. It adds no column and no empty
                    ' tab slot, so columns shift left for missing names.
                    findFieldIndex = pCur.FindField(Trim(qFields(iFieldIndex)))

                    pField = Nothing
                    If findFieldIndex >= 0 Then pField = pCur.Fields.Field(findFieldIndex)

                    If Not pField Is Nothing Then

                        ' Geometry, ObjectID, blob, raster, GlobalID and GUID fields are left out
                        ' even when they are named in the list.
                        If Not pField.Type = esriFieldType.esriFieldTypeGeometry And
                                       Not pField.Type = esriFieldType.esriFieldTypeOID And
                                       Not pField.Type = esriFieldType.esriFieldTypeBlob And
                                       Not pField.Type = esriFieldType.esriFieldTypeRaster And
                                       Not pField.Type = esriFieldType.esriFieldTypeGlobalID And
                                       Not pField.Type = esriFieldType.esriFieldTypeGUID Then

                            iCountFields = iCountFields + 1

                            Try
                                ' A null field value cannot be turned into a string by CStr, so
                                ' nulls come out as empty text.
                                sFieldValue = CStr(pSingleRow.Value(findFieldIndex))
                            Catch ex As Exception
                                sFieldValue = ""
                            End Try

                            ' check for prefix and suffix to add and perform attribute conversion
                            Dim sPrefix As String = ""
                            Dim sSuffix As String = ""
                            Dim sConversion As String = ""

                            If Not htPrefix Is Nothing Then
                                sPrefix = ApConfigBasic.HashtableGetString(htPrefix, UCase(pField.Name), "")
                            End If
                            If Not htSuffix Is Nothing Then
                                sSuffix = ApConfigBasic.HashtableGetString(htSuffix, UCase(pField.Name), "")
                            End If

                            ' Conversion applies only to values that already look numeric. Text
                            ' and empty values pass through unchanged.
                            If IsNumeric(sFieldValue) Then
                                If Not htConversion Is Nothing Then
                                    sConversion = ApConfigBasic.HashtableGetString(htConversion, UCase(pField.Name), "")
                                    If Not Trim(sConversion) = "" Then
                                        ' Every occurrence of the field name in the expression is
                                        ' replaced, ignoring case. Example: with "AREA/10000" and
                                        ' AREA = 25000, "25000/10000" is evaluated as VBScript and
                                        ' gives 2.5.
                                        sConversion = Replace(sConversion, pField.Name, sFieldValue, 1, -1, CompareMethod.Text)
                                        Try
                                            ' A new script engine is created for each converted
                                            ' value. A failing expression blanks that value and
                                            ' shows a message box for that row.
                                            Dim sc As ScriptControl = New ScriptControl()
                                            sc.Language = "VBScript"
                                            sFieldValue = CStr(sc.Eval(sConversion))
                                        Catch ex As Exception
                                            sFieldValue = ""
                                            MsgBox("Conversion failed for " & pField.Name & ".")
                                        End Try
                                    End If
                                End If
                            End If

                            ' check format in hashtable for numeric values
                            Dim sFormat As String
                            ' Formatting runs after conversion, so it sees the converted number.
                            ' Example: a format of "0.00" turns 2.5 into "2.50".
                            sFormat = ApConfigBasic.HashtableGetString(htFormat, UCase(pField.Name), "")
                            If Not sFormat = "" Then
                                If IsNumeric(sFieldValue) Then
                                    sFieldValue = Format(CDbl(sFieldValue), sFormat)
                                End If
                            End If

                            ' add any pre- suffix

                            sFieldValue = sPrefix & sFieldValue & sSuffix

                            If iCountFields = 0 Then
                                sbuffer = sFieldValue
                            Else
                                ' Every output field after the first is appended.
                                sbuffer = sbuffer & vbTab & sFieldValue
                            End If
                        End If
                    End If
                Next
                ' Rows are separated by vbCr alone, and the last row also ends with one.
                sbuffer = sbuffer & vbCr
                sCommaDelimitedString = sCommaDelimitedString & sbuffer

                pSingleRow = pCur.NextRow
            End While

            Return sCommaDelimitedString

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Function

    ''' <summary>
    ''' Same row-to-text output as the field-list version, but it takes every field of the cursor in
    ''' schema order and applies no prefix, suffix, format or conversion.
    ''' </summary>
    Public Shared Function Cursor2CommaDelimitedText(ByVal pCur As ICursor) As String
        Try

            Dim sValue As String
            Dim i As Integer
            Dim pField As IField
            Dim pSingleRow As IRow
            Dim sFieldValue As String
            Dim iColCount As Integer
            Dim sbuffer As String
            Dim iCountFields As Integer
            Dim sCommaDelimitedString As String

            sCommaDelimitedString = ""
            ' The field count is read once before the loop and is used for every row.
            iColCount = pCur.Fields.FieldCount

            pSingleRow = pCur.NextRow
            While Not pSingleRow Is Nothing

                sbuffer = ""

                iCountFields = -1

                For i = 0 To iColCount - 1
                    pField = pCur.Fields.Field(i)

                    If Not pField Is Nothing Then

                        If Not pField.Type = esriFieldType.esriFieldTypeGeometry And
                                       Not pField.Type = esriFieldType.esriFieldTypeOID And
                                       Not pField.Type = esriFieldType.esriFieldTypeBlob And
                                       Not pField.Type = esriFieldType.esriFieldTypeRaster And
                                       Not pField.Type = esriFieldType.esriFieldTypeGlobalID And
                                       Not pField.Type = esriFieldType.esriFieldTypeGUID Then

                            iCountFields = iCountFields + 1

                            Try
                                sFieldValue = CStr(pSingleRow.Value(i))
                            Catch ex As Exception
                                sFieldValue = ""
                            End Try

                            If iCountFields = 0 Then
                                sbuffer = sFieldValue
                            Else
                                ' As in the field-list version, every output field after the
                                ' first is appended.
                                sbuffer = sbuffer & vbTab & sFieldValue
                            End If
                        End If
                    End If
                Next
                sbuffer = sbuffer & vbCr
                sCommaDelimitedString = sCommaDelimitedString & sbuffer

                pSingleRow = pCur.NextRow
            End While

            Return sCommaDelimitedString

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Function

    ''' <summary>
    ''' Adds the names of the map's standalone tables to the combo box. Existing items are kept, so
    ''' repeated calls add the names again.
    ''' </summary>
    Public Shared Sub AddTable2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap, Optional ByVal selectFirstItem As Boolean = False, Optional ByVal selectItem As String = "")
        Try

            Dim sc As IStandaloneTableCollection = CType(map, IStandaloneTableCollection)

            For i = 0 To sc.StandaloneTableCount - 1
                Dim stn As IStandaloneTable = sc.StandaloneTable(i)
                ComboBox.Items.Add(stn.Name)
            Next

            ' A non-empty selectItem wins over selectFirstItem. It sets the box text, whether or
            ' not that text matches an item.
            If selectItem.Length > 0 Then
                ComboBox.Text = selectItem
            Else
                If selectFirstItem Then
                    If ComboBox.Items.Count > 0 Then
                        ComboBox.SelectedIndex = 0
                    End If
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Lists only top-level map layers; layers nested inside group layers are not visited. The
    ''' selection options work as in AddTable2ComboBox.
    ''' </summary>
    Public Shared Sub AddFeatureLayers2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap, Optional ByVal selectFirstItem As Boolean = False, Optional ByVal selectItem As String = "")
        Try

            Dim sc As IStandaloneTableCollection = CType(map, IStandaloneTableCollection)

            For i = 0 To map.LayerCount - 1
                Dim pL As ILayer = map.Layer(i)
                ' The test is against the FeatureLayer class, so only layers of that class are
                ' listed.
                If TypeOf (pL) Is FeatureLayer Then
                    ComboBox.Items.Add(pL.Name)
                End If
            Next


            If selectItem.Length > 0 Then
                ComboBox.Text = selectItem
            Else
                If selectFirstItem Then
                    If ComboBox.Items.Count > 0 Then
                        ComboBox.SelectedIndex = 0
                    End If
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Lists top-level raster layers. Unlike the other two map helpers, it always selects the first
    ''' item when there is one.
    ''' </summary>
    Public Shared Sub AddRasterLayers2ComboBox(ByRef ComboBox As ComboBox, ByRef map As IMap)
        Try

            Dim sc As IStandaloneTableCollection = CType(map, IStandaloneTableCollection)

            For i = 0 To map.LayerCount - 1
                Dim pL As ILayer = map.Layer(i)
                If TypeOf (pL) Is RasterLayer Then
                    ComboBox.Items.Add(pL.Name)
                End If
            Next
            If ComboBox.Items.Count > 0 Then
                ComboBox.SelectedIndex = 0
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the combo box items with the list items in order and selects the first one. An item
    ''' that fails to add is skipped, and any other error is ignored.
    ''' </summary>
    Public Shared Sub AddList2ComboBox(ByVal AL As ArrayList, ByVal CB As ComboBox)
        Try
            Dim i As Integer
            Dim s As Object

            CB.Items.Clear()
            For i = 0 To AL.Count - 1
                Try
                    s = AL.Item(i)
                    CB.Items.Add(s)

                Catch ex As Exception

                End Try
            Next

            If CB.Items.Count > 0 Then
                CB.SelectedIndex = 0
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes duplicates by using each item as a Hashtable key. The result follows the hashtable's
    ''' enumeration order, not the input order. On error it returns Nothing.
    ''' </summary>
    Public Shared Function GetUniqueValuedArraylist(ByVal ArrayList As ArrayList) As ArrayList
        Try
            Dim ie As IEnumerator
            ie = ArrayList.GetEnumerator()

            Dim o As Object
            Dim htItem As Hashtable

            htItem = New Hashtable

            While ie.MoveNext
                o = ie.Current
                ApConfigBasic.HashtableAddValue(htItem, o, o, False)
            End While

            Dim AL As ArrayList
            AL = HashtableKeys2ArrayList(htItem)

            Return AL

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds "FieldName IN ('a','b')" from the list, with every item quoted as text.
    ''' </summary>
    Public Shared Function CreateWhereClauseString(ByVal ArrayList As ArrayList, ByVal FieldName As String) As String
        Try
            Dim sWhereClause As String
            sWhereClause = ""

            Dim i As Integer
            Dim sID As String
            For i = 0 To ArrayList.Count - 1
                sID = ArrayList.Item(i)
                ' Embedded quotes are doubled. Example: items A and O'Neil with field NAME give
                ' NAME IN ('A','O''Neil').
                sID = Replace(sID, "'", "''")
                If i < ArrayList.Count - 1 Then
                    sWhereClause = sWhereClause & "'" & sID & "',"
                Else
                    If i = ArrayList.Count - 1 Then
                        sWhereClause = sWhereClause & "'" & sID & "'"
                    End If
                End If
            Next
            ' An empty list gives "FieldName IN ()", with nothing between the parentheses.
            sWhereClause = FieldName & " IN (" & sWhereClause & ")"
            Return sWhereClause
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds "FieldName IN (3,7)" from items such as 3 and 7, writing each item's text without
    ''' quotes.
    ''' </summary>
    Public Shared Function CreateWhereClauseNumber(ByVal ArrayList As ArrayList, ByVal FieldName As String) As String
        Try
            Dim sWhereClause As String
            sWhereClause = ""

            Dim i As Integer
            Dim sID As String
            For i = 0 To ArrayList.Count - 1
                ' Each item is converted to text as it stands, so the list must already hold
                ' values that read as numbers in SQL.
                sID = ArrayList.Item(i)
                If i < ArrayList.Count - 1 Then
                    sWhereClause = sWhereClause & sID & ","
                Else
                    If i = ArrayList.Count - 1 Then
                        sWhereClause = sWhereClause & sID
                    End If
                End If
            Next
            sWhereClause = FieldName & " IN (" & sWhereClause & ")"
            Return sWhereClause
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Collects the value at FieldIndex from each remaining cursor row. Nulls are added as DBNull,
    ''' rows whose read fails are skipped, and the cursor is left open for the caller.
    ''' </summary>
    Public Shared Function Cursor2ArrayList(ByVal Cur As ICursor, ByVal FieldIndex As Integer) As ArrayList
        Try
            Dim pRow As IRow
            Dim AL As ArrayList
            Dim o As Object

            AL = New ArrayList
            pRow = Cur.NextRow
            While Not pRow Is Nothing
                Try
                    o = pRow.Value(FieldIndex)
                    AL.Add(o)
                Catch ex As Exception

                End Try
                pRow = Cur.NextRow
            End While
            Return AL

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds up a numeric field over all rows, or over the rows that pass QF. Unlike its neighbours
    ''' it has no Catch, so any failure reaches the caller.
    ''' </summary>
    Public Shared Function SumFieldInTable(ByVal MyTable As ITable, ByVal iFieldIndex As Integer, Optional ByVal QF As IQueryFilter = Nothing) As Double
        Dim Cur As ICursor
        Try

            Dim pdTotal As Double
            Dim pdvalue As Double
            Dim Row As IRow

            If QF Is Nothing Then
                ' A Nothing filter searches the whole table.
                Cur = MyTable.Search(Nothing, False)
            Else
                Cur = MyTable.Search(QF, False)
            End If


            pdTotal = 0
            Row = Cur.NextRow
            While Not Row Is Nothing
                ' A null value comes back as Nothing, and CDbl turns it into 0, so nulls add
                ' nothing to the total. Any other conversion error leaves the loop and is
                ' passed on to the caller after the cursor is released.
                pdvalue = CDbl(GetValueFromField(Row, iFieldIndex))
                pdTotal = pdTotal + pdvalue
                Row = Cur.NextRow
            End While

            Return pdTotal

        Finally
            ' The Finally block releases the cursor's COM object on success and on error alike, so
            ' no search cursor stays open on the table.
            If Not Cur Is Nothing Then
                Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads one field from every row that matches QF into a list. With IsUnique, repeated values
    ''' are dropped. Rows whose read fails are skipped, and any other error returns Nothing; the
    ''' cursor is released either way.
    ''' </summary>
    Public Shared Function Table2ArrayList(ByVal Table As ITable,
                                           ByVal QF As IQueryFilter,
                                           ByVal FieldIndex As Integer,
                                           Optional ByVal IsUnique As Boolean = False) As ArrayList
        Dim Cur As ICursor
        Try
            Dim pRow As IRow
            Dim AL As ArrayList
            Dim o As Object

            Cur = Table.Search(QF, False)
            AL = New ArrayList
            pRow = Cur.NextRow
            While Not pRow Is Nothing
                Try

                    o = pRow.Value(FieldIndex)
                    If IsUnique Then
                        ' Contains checks by equality and scans the list each time, so the first
                        ' occurrence of each value keeps its position.
                        If AL.Contains(o) = False Then
                            AL.Add(o)
                        End If
                    Else
                        AL.Add(o)
                    End If
                Catch ex As Exception

                End Try
                pRow = Cur.NextRow
            End While
            Return AL
        Catch ex As Exception

        Finally

            If Not Cur Is Nothing Then
                Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Copies the keys in the hashtable's enumeration order, which is not insertion order. If HT is
    ''' Nothing, the error is swallowed and an empty list is returned.
    ''' </summary>
    Public Shared Function HashtableKeys2ArrayList(ByVal HT As Hashtable) As ArrayList
        Dim AL As New ArrayList
        Try
            Dim ie As IEnumerator
            ie = HT.Keys.GetEnumerator

            While ie.MoveNext
                AL.Add(ie.Current)
            End While
        Catch ex As Exception

        End Try
        Return AL
    End Function

    ''' <summary>
    ''' Copies the values in the same enumeration order as the keys. If HT is Nothing, an empty list
    ''' is returned.
    ''' </summary>
    Public Shared Function HashtableValues2ArrayList(ByVal HT As Hashtable) As ArrayList
        Dim AL As New ArrayList
        Try
            Dim ie As IEnumerator
            ie = HT.Values.GetEnumerator

            While ie.MoveNext
                AL.Add(ie.Current)
            End While
        Catch ex As Exception

        End Try
        Return AL
    End Function

    ''' <summary>
    ''' Maps one field of each remaining cursor row to another field of that row. How repeated keys
    ''' are handled depends on ApConfigBasic.HashtableAddValue. On error it returns Nothing.
    ''' </summary>
    Public Shared Function Cursor2HashTable(ByVal Cur As ICursor,
                                               ByVal FieldIndexKey As Integer, ByVal FieldIndexValue As Integer) As Hashtable
        Try
            Dim pRow As IRow
            Dim HT As Hashtable

            HT = New Hashtable
            HT.Clear()

            pRow = Cur.NextRow
            While Not pRow Is Nothing
                ApConfigBasic.HashtableAddValue(HT, pRow.Value(FieldIndexKey), pRow.Value(FieldIndexValue), False)
                pRow = Cur.NextRow
            End While
            Return HT

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns a clock-based number. If the body fails, the function returns the Integer default of
    ''' 0.
    ''' </summary>
    Public Shared Function AssignUniqueID() As Integer
        Try

            Dim sSec As String ' day of year + time of day
            Dim iSec As Integer ' day of year + time of day
            Dim iID As Integer ' day of year + time of day

            ' The clock is read once, so the day and the time come from the same moment.
            Dim dNow As DateTime = System.DateTime.Now

            ' Example: at 10:30:15 plus 250 ms this gives 378152 tenths of a second, at most
            ' 863999, so it always fits in six digits. The value steps every 100 ms through
            ' the whole day.
            iSec = ((dNow.Hour * 60 * 60) + (dNow.Minute * 60) + dNow.Second) * 10 + dNow.Millisecond \ 100

            ' The day of year is followed by the tenths padded to six digits. Day 45 with
            ' 378152 gives 45378152. The largest possible value, 366863999, still fits in an
            ' Integer. The same IDs come back every year, and calls within one step get the
            ' same ID.
            iID = dNow.DayOfYear * 1000000 + iSec

            Return iID

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes Value into a row field after converting it to the Integer, Short, Single, Double,
    ''' Date or String type given in FieldType. A Nothing row, negative index, or null or empty
    ''' value is rejected with a message when WriteLog is set. The row is changed only in memory, so
    ''' saving it is left to the caller.
    ''' </summary>
    Public Shared Sub AssignValue2Field(ByVal Row As IRow,
                                        ByVal FieldIndex As Integer,
                                        ByVal FieldType As esriFieldType,
                                        ByVal Value As Object,
                                        Optional ByVal sFName As String = "",
                                        Optional ByVal WriteLog As Boolean = True,
                                        Optional roundNumbers As Boolean = False,
                                        Optional numberDecimals As Integer = 2)
        Dim sFieldName As String
        Dim sTableName As String
        Try

            If Row Is Nothing Then
                ' ErrMsg is shared state outside this method and keeps the last message even when
                ' WriteLog is False.
                ErrMsg = "Failed to assign value to field as row is null"
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            Dim pTable As ITable

            pTable = Row.Table
            sTableName = CType(pTable, IDataset).Name

            Dim iFieldLength As Integer
            ' Negative indexes, such as -1 for a missing field, are rejected.
            If FieldIndex >= 0 Then
                sFieldName = pTable.Fields.Field(FieldIndex).Name
                iFieldLength = pTable.Fields.Field(FieldIndex).Length
            Else
                ErrMsg = " Field index not found in table " & sTableName
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            If IsDBNull(Value) Then
                ErrMsg = "Value is null or invalid. Failed to assign value to field " & sFieldName & " in table " & sTableName
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            ' CStr of Nothing gives Nothing, so this check catches Nothing values. A zero, which
            ' becomes "0", still passes.
            If CStr(Value) Is Nothing Then
                ErrMsg = "Value is null or invalid. Failed to assign value to field " & sFieldName & " in table " & sTableName
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            Else
                If CStr(Value).Length = 0 Then
                    ErrMsg = "Value is null or invalid. Failed to assign value to field " & sFieldName & " in table " & sTableName
                    If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
                    Exit Sub
                End If
            End If

            ' Field types not listed here, such as GUID or blob, fall through and nothing is
            ' written, with no message.
            Select Case FieldType
                Case esriFieldType.esriFieldTypeDate
                    ' The time of day is dropped. Example: 5 March 14:20 becomes 5 March at
                    ' midnight before it is stored.
                    Value = CStr(CDate(Value).Date)
                    Dim dateValue As System.DateTime
                    dateValue = CDate(Value)
                    Row.Value(FieldIndex) = dateValue
                Case esriFieldType.esriFieldTypeDouble
                    Dim doubleValue As Double = CDbl(Value)
                    If roundNumbers Then
                        ' FormatNumber returns text that is converted back to Double. Example:
                        ' 3.14159 with 2 decimals becomes "3.14" and then 3.14.
                        doubleValue = FormatNumber(doubleValue, numberDecimals)
                    End If
                    Row.Value(FieldIndex) = doubleValue
                Case esriFieldType.esriFieldTypeInteger
                    Dim iValue As Integer
                    ' CInt, CShort and CSng round or fail on overflow or non-numeric text. A
                    ' failure goes to the Catch below and writes nothing.
                    iValue = CInt(Value)
                    Row.Value(FieldIndex) = iValue
                Case esriFieldType.esriFieldTypeSingle
                    Dim sValue As Single
                    sValue = CSng(Value)
                    Row.Value(FieldIndex) = sValue
                Case esriFieldType.esriFieldTypeSmallInteger
                    Dim siValue As Short
                    siValue = CShort(Value)
                    Row.Value(FieldIndex) = siValue
                Case esriFieldType.esriFieldTypeString
                    If CStr(Value).Length > iFieldLength Then
                        ErrMsg = "Field length of " & CStr(iFieldLength) &
                            " characters can not fit text that is " &
                            CStr(CStr(Value).Length) &
                            " long. Assigned partially the value " &
                            CStr(Value) & " to field " & sFieldName & " in table " & sTableName

                        If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)

                        Dim sPartValue As String
                        ' Over-long text keeps iFieldLength characters. Example: a
                        ' 10-character field gets the first 10 characters. Text exactly as long
                        ' as the field is stored whole.
                        sPartValue = CStr(Value).Substring(0, iFieldLength)
                        Row.Value(FieldIndex) = sPartValue
                        Exit Sub
                    End If
                    Row.Value(FieldIndex) = CStr(Value)
            End Select

        Catch ex As Exception
            ' The field name is known only when the index was valid. Otherwise the caller-supplied
            ' sFName is used in the message.
            If FieldIndex >= 0 Then
                ErrMsg = "Failed to assign value " & CStr(Value) & " to field " & sFieldName & " in table " & sTableName
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
            Else
                ErrMsg = "Failed to find field " & sFName & " in table " & sTableName
                If WriteLog Then ApConfigBasic.ShowMsg(ErrMsg, MsgBoxStyle.OkOnly, "", False, -1L)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the field value, or Nothing when it is DBNull or when reading it fails, for example
    ''' with an index out of range. Callers cannot tell these cases apart.
    ''' </summary>
    Public Shared Function GetValueFromField(ByRef Row As IRow, ByVal FieldIndex As Integer) As Object
        Try
            If Not TypeOf Row.Value(FieldIndex) Is System.DBNull Then
                Return Row.Value(FieldIndex)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as GetValueFromField but looks the field up by name. A missing name gives index -1, the
    ''' read fails, and Nothing is returned as for a null.
    ''' </summary>
    Public Shared Function GetValueFromField1(ByRef Row As IRow, ByVal Fieldname As String) As Object
        Try
            Dim i As Integer

            i = Row.Fields.FindField(Fieldname)

            If Not TypeOf Row.Value(i) Is System.DBNull Then
                Return Row.Value(i)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
