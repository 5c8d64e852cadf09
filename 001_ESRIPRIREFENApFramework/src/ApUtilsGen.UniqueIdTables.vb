Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
' ApUtilsGen.CreateUniqueIdTables, which ApProgworkMgr.CreateUniqueIdTables calls and no file defines.
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Creates in pWorkspace the layer key table (IDFLDNAME, LayerNameFld, LayerKeyFld, text) and
    ''' the unique id table (IDNameFld text, UniqueIdFld long) when they are missing, and gives the
    ''' unique id table a HYDROID row starting at 0 when it has none. Returns False when the unique
    ''' id table can be neither opened nor created.
    ''' </summary>
    Public Function CreateUniqueIdTables(ByVal pWorkspace As IWorkspace, ByVal UniqueIdTableName As String, ByVal LayerKeyTableName As String,
                                         Optional ByVal LayerKeyFld As String = "LAYERKEY", Optional ByVal UniqueIdFld As String = "LASTID",
                                         Optional ByVal LayerNameFld As String = "LAYERNAME", Optional ByVal IDNameFld As String = "IDNAME",
                                         Optional ByVal IDFLDNAME As String = "IDFLDNAME") As Boolean
        Dim pUniqueIDTable As ITable
        Dim pQueryFilter As IQueryFilter
        Dim pRow As IRow
        Try
            If pWorkspace Is Nothing Then Return False
            If UniqueIdTableName = "" Then UniqueIdTableName = "APUNIQUEID"
            If LayerKeyTableName <> "" AndAlso Me.GetpTableInWorkspace(pWorkspace, LayerKeyTableName) Is Nothing Then
                Me.CreatepTable(pWorkspace, LayerKeyTableName, New List(Of String)(New String() {IDFLDNAME & ",4,35,0", LayerNameFld & ",4,35,0", LayerKeyFld & ",4,35,0"}))
            End If
            pUniqueIDTable = Me.GetpTableInWorkspace(pWorkspace, UniqueIdTableName)
            If pUniqueIDTable Is Nothing Then
                pUniqueIDTable = Me.CreatepTable(pWorkspace, UniqueIdTableName, New List(Of String)(New String() {IDNameFld & ",4,35,0", UniqueIdFld & ",3,12,0"}))
            End If
            If pUniqueIDTable Is Nothing Then Return False
            pQueryFilter = New QueryFilter
            pQueryFilter.WhereClause = IDNameFld & "='HYDROID'"
            If pUniqueIDTable.RowCount(pQueryFilter) = 0 Then
                pRow = pUniqueIDTable.CreateRow()
                Me.SetValue(pRow, IDNameFld, "HYDROID")
                Me.SetValue(pRow, UniqueIdFld, 0)
                pRow.Store()
            End If
            Return True
        Catch ex As Exception
            ApConfigBasic.write2Log("ApUtilsGen.CreateUniqueIdTables: " & ex.Message, False)
            Return False
        End Try
    End Function

End Class
End Namespace
