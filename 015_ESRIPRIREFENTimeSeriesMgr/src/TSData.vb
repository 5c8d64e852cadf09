' Holds time series values and loads them from a table. TSHolder runs a query for one feature and
' variable, parses each row's time and value, and stores them in a TSValues collection keyed by
' date. From and to keys and percentages sit alongside for combining or reporting. TSHolders is a
' plain list of holders.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows.Forms

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class TSDataItem
    ' This class accommodates two kinds of tables, time series with FeatureID, and time series without 
    Public TSValue As Double
    Public TSTime As Date
    Public FeatureID As Integer
End Class
Public Class TSHolder
    'This class is used to store TSValues.
    'When combining tables (NEW TimeSeries), When reporting results with pctFrom and pctTo. 
    Public FromKey As String
    Public ToKey As String
    Public PctFrom As Double
    Public PctTo As Double
    Private pValues As TSValues
    Public Property Values() As TSValues
        Get
            Return pValues
        End Get
        Set(ByVal Value As TSValues)
            pValues = Value
        End Set
    End Property

    ''' <summary>
    ''' The where clause is built by plain concatenation without quotes, so the feature ID and type
    ''' ID must be numeric literals. For example, FEATUREID, "12", VARID and "3" give "FEATUREID=12
    ''' AND VARID=3". Rows with an empty or unparseable time, or an empty value, are skipped. On any
    ''' exception the result and the Values property become Nothing.
    ''' </summary>
    Public Function SetTSValues4TypeFID(ByVal pTSTable As ITable, ByVal sDataType As String, ByVal sFeatureID As String, _
                                    ByVal TSTypeIDField As String, ByVal TSTimeField As String, ByVal TSValueField As String, ByVal FIDField As String) As TSValues

        Dim lCount As Long
        Dim ValuesByDataType As dCollection
        Dim pQF As IQueryFilter
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim TSValueFieldIndex As Integer
        Dim TSTimeFieldIndex As Integer
        Dim TimeStr As String
        Dim ValueStr As String
        Dim dTS As Date
        Try
            pValues = New TSValues
            ValuesByDataType = New dCollection ' hash table by time 
            Dim pTSValue As TSValue
            pQF = New QueryFilter
            pQF.WhereClause = FIDField & "=" & sFeatureID & " AND " & TSTypeIDField & "=" & sDataType
            TSValueFieldIndex = pTSTable.Fields.FindField(TSValueField)
            TSTimeFieldIndex = pTSTable.Fields.FindField(TSTimeField)
            ' A non-recycling cursor gives a fresh row object on each NextRow.
            pCursor = pTSTable.Search(pQF, False)
            pRow = pCursor.NextRow
            Do While Not pRow Is Nothing
                ' Keeps the form responsive while long tables are read row by row.
                Application.DoEvents()
                ' Concatenating with "" turns a null field into an empty string, which the check
                ' below then skips.
                TimeStr = "" & pRow.Value(TSTimeFieldIndex)
                If TimeStr <> "" Then
                    If Date.TryParse(TimeStr, dTS) Then
                        ValueStr = "" & pRow.Value(TSValueFieldIndex)
                        If ValueStr <> "" Then
                            lCount = lCount + 1
                            pTSValue = New TSValue
                            pTSValue.Value = CDbl(ValueStr)
                            pTSValue.TSDateTime = dTS
                            pTSValue.sDateTime = TimeStr
                            ' Values are keyed by the parsed date.
                            pValues.AddValue(pTSValue, dTS, True)
                        End If
                    End If
                End If
                pRow = pCursor.NextRow
            Loop
        Catch ex As Exception
            ApConfigBasic.write2Log("SetTSValues4TypeFID,-71 " & ex.Message, False)
            pValues = Nothing
        Finally
            ' The cursor's COM object is released even when reading fails, so the table is not
            ' left with an open cursor.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return pValues
    End Function ' returns a collection of values for a variable 

End Class
Public Class TSHolders
    Inherits List(Of TSHolder)
    ''' <summary>
    ''' Returning Nothing from a Boolean function yields False, so callers get False after every
    ''' add.
    ''' </summary>
    Public Function AddValue(ByVal pHolder As TSHolder) As Boolean
        Add(pHolder)
        Return Nothing
    End Function
End Class
End Namespace
