' Written for the build: this part's own settings and combo helpers that its forms call (ApConfigTSMgr.X and
' the form's unqualified PopulateTSTypes), written from those callers.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Module ApConfigTSMgr

    ''' <summary>The help file named by the loaded config.</summary>
    Public ReadOnly Property helpFileName() As String
        Get
            Return ApConfig.helpFileName
        End Get
    End Property

    ''' <summary>The time-series type id of a combo item: the combo's Tag holds the ids parallel to its items.</summary>
    Public Function GetItemData(ByVal cbo As ComboBox, ByVal index As Integer) As Integer
        Return CType(cbo.Tag, Integer())(index)
    End Function

    ''' <summary>Reads the variable-definition table (id in HYDROID, else VARID; name in VARNAME) into dTSTypes
    ''' (key: id, value: name) and returns the largest id.</summary>
    Public Function PopulateTSTypes(ByVal sTableName As String, ByVal pTable As ITable, ByVal dTSTypes As dCollection) As Integer
        Dim nMax As Integer = 0
        dTSTypes.removeAll()
        If pTable Is Nothing Then Return nMax
        Dim iID As Integer = pTable.Fields.FindField("HYDROID")
        If iID < 0 Then iID = pTable.Fields.FindField("VARID")
        Dim iName As Integer = pTable.Fields.FindField("VARNAME")
        If iID < 0 Then Return nMax
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        Dim nId As Integer
        While Not pRow Is Nothing
            If Integer.TryParse("" & pRow.Value(iID), nId) Then
                Dim sName As String = ""
                If iName >= 0 Then sName = Trim("" & pRow.Value(iName))
                dTSTypes.Add(sName, CStr(nId))
                If nId > nMax Then nMax = nId
            End If
            pRow = pCursor.NextRow
        End While
        Return nMax
    End Function

    Public Function PopulateTSTypes(ByVal pTable As ITable, ByVal dTSTypes As dCollection) As Integer
        Return PopulateTSTypes("", pTable, dTSTypes)
    End Function

    ''' <summary>Lists the types as "id [name]", keeps the ids in the combo's Tag and selects sSelect (else the first).</summary>
    Public Sub PopulateCombo(ByVal cbo As ComboBox, ByVal dTSTypes As dCollection, ByVal pProgMgr As ApProgworkMgr, ByVal bClear As Boolean, ByVal bSelect As Boolean, ByVal sSelect As String)
        If bClear Then cbo.Items.Clear()
        Dim ids As New List(Of Integer)
        If Not bClear AndAlso TypeOf cbo.Tag Is Integer() Then ids.AddRange(CType(cbo.Tag, Integer()))
        For Each sKey As String In dTSTypes.ReturnKeys()
            cbo.Items.Add(sKey & " [" & CStr(dTSTypes.GetValue(sKey)) & "]")
            ids.Add(CInt(sKey))
        Next
        cbo.Tag = ids.ToArray()
        If bSelect AndAlso cbo.Items.Count > 0 Then
            Dim i As Integer = If(sSelect = "", -1, cbo.Items.IndexOf(sSelect))
            cbo.SelectedIndex = If(i >= 0, i, 0)
        End If
    End Sub
End Module
End Namespace
