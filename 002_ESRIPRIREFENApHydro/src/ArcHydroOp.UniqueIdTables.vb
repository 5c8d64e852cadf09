Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Create and loads the APUNIQUEID and the LayerKeyTable tables,
    ''' contained in the geodatabase defined in the pWorkspace, if it doesn't exist.
    ''' <param name="UIDRecs">The records to insert in the UniqueIDTable
    '''  The format is as follow ;<RecordString>
    '''  Each record is a string whose format is:
    '''  <IDName>,<LASTID></param>
    ''' <param name="LKRecs">The records to insert in the LayerKeyTable
    '''  The format is as follow ;<RecordString>
    '''  Each record is a string whose format is:
    '''  <IDName>,<LAYERNAME>,<LAYERKEY></param>
    ''' </summary>
    ''' <remarks></remarks>

    Public Shared Function CreateUniqueIdTables(ByRef pWorkspace As IWorkspace, Optional ByVal UniqueIdTableName As String = "", Optional ByVal LayerKeyTableName As String = "", Optional ByVal LayerKeyFld As String = "LAYERKEY", Optional ByVal UniqueIdFld As String = "LASTID", _
                                                Optional ByVal LayerNameFld As String = "LAYERNAME", Optional ByVal IDNameFld As String = "IDNAME", Optional ByVal IDFLDNAME As String = "IDFLDNAME", Optional ByVal UIDRecs As String = "", _
                                                Optional ByVal LKRecs As String = "", Optional ByRef messages As IGPMessages = Nothing) As Boolean
        Dim intID As Integer
        Dim pTable As ITable = Nothing
        Dim pLayerKeyTable As ITable = Nothing
        Dim pWorkspaceEdit As IWorkspaceEdit = Nothing
        Dim pRow As IRow = Nothing
        Dim idxLKField As Integer
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim RecString As List(Of String)
        Dim FunctionReturn As Boolean = True
        Dim UIDRecsCount As Short
        Dim IncludeOthers As Boolean
        Dim kString As Short
        Dim UIDRecsArray() As String = Nothing
        Dim RecArray() As String = Nothing
        Dim idxLastID As Integer
        Dim FieldCount As Short
        Dim LKRecsCount As Short
        Dim pUniqueIDTable As ITable = Nothing
        Dim LastIDValueI As Integer

        Dim LastIDValue As String
        Dim WADDID As String
        Dim i As Integer
        Dim pUniqueCursor As ICursor = Nothing
        Dim pLayerKeyCursor As ICursor = Nothing
        Dim pLayerKeyRow As IRow = Nothing
        Dim LKStr As String

        FunctionReturn = True
        Dim apUtils As New ApFramework.ApUtilsGen

        Try

            If pWorkspace Is Nothing Then
                FunctionReturn = False
                Exit Try
            End If

            ' The table name defaults to APUNIQUEID when no name is given.
            If UniqueIdTableName = "" Then
                UniqueIdTableName = "APUNIQUEID"
            End If
            'If not LayerKeyTableName is provided, use 
            'LayerKeyTable, 

            'at a later stage the LayerKey, HydroID and others
            'must be cross checked

            If Not LayerKeyTableName = "" Then
                ' The layer key table is opened or created only when a name is given. Its three
                ' columns use the same field spec as the IDNAME column below.
                pLayerKeyTable = apUtils.GetpTableInWorkspace(pWorkspace, LayerKeyTableName)
                If pLayerKeyTable Is Nothing Then

                    RecString = Nothing
                    RecString = New List(Of String)
                    RecString.Add(IDFLDNAME & ",4,35,0")
                    RecString.Add(LayerNameFld & ",4,35,0")
                    RecString.Add(LayerKeyFld & ",4,35,0")

                    pLayerKeyTable = apUtils.CreatepTable(pWorkspace, LayerKeyTableName, RecString)
                End If
            End If

            pUniqueIDTable = apUtils.GetpTableInWorkspace(pWorkspace, UniqueIdTableName)
            If pUniqueIDTable Is Nothing Then
                RecString = New List(Of String)
                RecString.Add(IDNameFld & ",4,35,0")
                RecString.Add(UniqueIdFld & ",3,12,0")
                pUniqueIDTable = apUtils.CreatepTable(pWorkspace, UniqueIdTableName, RecString)
            End If

            If Not pUniqueIDTable Is Nothing Then
                ' Inserts on a remote database workspace go through an edit session. A session
                ' that is already open is reused rather than started again.
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pWorkspaceEdit = pWorkspace
                    If pWorkspaceEdit.IsBeingEdited() = False Then
                        pWorkspaceEdit.StartEditing(False)
                    Else
                        pWorkspaceEdit = Nothing
                    End If
                End If

                idxLKField = pUniqueIDTable.Fields.FindField(IDNameFld)
                idxLastID = pUniqueIDTable.Fields.FindField(UniqueIdFld)

                If UIDRecs = "" Then
                    IncludeOthers = True
                Else
                    'Note: 20090611 Is caused for Watershed and Batchwat. If None UniqueIdRecs are going to go in.
                    UIDRecsCount = ApFramework.ApConfigBasic.StringParser(UIDRecs, ";", UIDRecsArray)
                    IncludeOthers = False
                    If UIDRecsCount = 0 Then
                        IncludeOthers = True
                    Else
                        'Checks if the passed values are OK.
                        pQueryFilter = New QueryFilter
                        ' A record with other than two fields, or with a non-numeric LASTID, ends
                        ' the check and falls back to seeding HYDROID. Records before it have
                        ' already been stored.
                        For kString = 0 To UIDRecsCount - 1
                            FieldCount = ApFramework.ApConfigBasic.StringParser(UIDRecsArray(kString), ",", RecArray)
                            If FieldCount = 2 Then
                                If Not IsNumeric(RecArray(1)) Then
                                    IncludeOthers = True
                                    Exit For
                                Else
                                    ' Single quotes are doubled for the SQL literal, so A'B is
                                    ' matched as 'A''B'.
                                    pQueryFilter.WhereClause = IDNameFld & "='" & Replace(RecArray(0), "'", "''") & "'"
                                    UIDRecsCount = pUniqueIDTable.RowCount(pQueryFilter)
                                    If UIDRecsCount = 0 Then
                                        pRow = pUniqueIDTable.CreateRow()
                                        apUtils.SetValue(pRow, IDNameFld, RecArray(0))
                                        apUtils.SetValue(pRow, UniqueIdFld, RecArray(1))
                                        pRow.Store()
                                    End If
                                    IncludeOthers = False
                                End If
                            Else
                                IncludeOthers = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                pQueryFilter = New QueryFilter

                ' HYDROID is seeded with LASTID 0 only when it has no row, so an existing value is
                ' never lowered here.
                If IncludeOthers Then
                    pQueryFilter.WhereClause = IDNameFld & "='HYDROID'"
                    kString = pUniqueIDTable.RowCount(pQueryFilter)
                    If kString = 0 Then
                        pRow = pUniqueIDTable.CreateRow()
                        apUtils.SetValue(pRow, IDNameFld, "HYDROID")
                        apUtils.SetValue(pRow, UniqueIdFld, 0)
                        pRow.Store()
                    End If
                Else
                    pQueryFilter = New QueryFilter
                    For kString = 0 To UIDRecsCount - 1
                        FieldCount = ApFramework.ApConfigBasic.StringParser(UIDRecsArray(kString), ",", RecArray)
                        pQueryFilter.WhereClause = IDNameFld & "='" & Replace(RecArray(0), "'", "''") & "'"

                        ' Names already present keep their LASTID; only missing names are
                        ' inserted.
                        If pUniqueIDTable.RowCount(pQueryFilter) = 0 Then
                            pRow = pUniqueIDTable.CreateRow()
                            apUtils.SetValue(pRow, IDNameFld, RecArray(0))
                            apUtils.SetValue(pRow, UniqueIdFld, CInt(RecArray(1)))
                            pRow.Store()
                        End If
                    Next
                End If

                ' Each LKRecs record is IDName,LAYERNAME,LAYERKEY. A row whose IDFLDNAME and
                ' LAYERNAME pair already exists is left as it is.
                If Not LKRecs = "" And Not pLayerKeyTable Is Nothing Then
                    LKRecsCount = ApFramework.ApConfigBasic.StringParser(LKRecs, ";", UIDRecsArray)
                    If LKRecsCount > 0 Then
                        pQueryFilter = New QueryFilter
                        ' From here on, idxLKField indexes LAYERKEY in the layer key table.
                        idxLKField = pLayerKeyTable.Fields.FindField(LayerKeyFld)
                        Dim idxLKIDField As Short = pLayerKeyTable.Fields.FindField(IDFLDNAME)
                        Dim idxLKLYRField As Short = pLayerKeyTable.Fields.FindField(LayerNameFld)
                        For kString = 0 To LKRecsCount - 1
                            FieldCount = ApFramework.ApConfigBasic.StringParser(UIDRecsArray(kString), ",", RecArray)
                            pQueryFilter.WhereClause = IDFLDNAME & "='" & Replace(RecArray(0), "'", "''") & "' AND " & LayerNameFld & "='" & Replace(RecArray(1), "'", "''") & "'"

                            If pLayerKeyTable.RowCount(pQueryFilter) = 0 Then
                                pRow = pLayerKeyTable.CreateRow()
                                pRow.Value(idxLKIDField) = RecArray(0)
                                pRow.Value(idxLKLYRField) = RecArray(1)
                                pRow.Value(idxLKField) = RecArray(2)
                                pRow.Store()
                            End If
                        Next
                    End If
                End If
                ' These are released here because the repair section below reassigns both.
                If (pQueryFilter IsNot Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                    pQueryFilter = Nothing
                End If
                If (pRow IsNot Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                    pRow = Nothing
                End If

                FunctionReturn = True
            Else
                FunctionReturn = False
            End If

            'The following attempts to fix the missing HYDROID in the APUNIQUEIDTABLE if
            'the HYDROIDTABLE is present. This originally occurred when reading a dataframe
            'that was created prior to version 9.2.3.9.
            If UCase(UniqueIdTableName) <> "HYDROIDTABLE" Then

                'Sometimes the last ID is larger in the other table, we need to correct when this occurs
                LastIDValueI = 0

                ' The repair below runs only when an older HYDROIDTABLE exists and the unique-id
                ' table is not itself named HYDROIDTABLE.
                pTable = apUtils.OpenTable(pWorkspace, "HYDROIDTABLE", "")
                If Not pTable Is Nothing Then
                    pUniqueIDTable = apUtils.OpenTable(pWorkspace, UniqueIdTableName, "")
                    If Not pUniqueIDTable Is Nothing Then
                        'search the APUNIQUEIDTABLE, to determine the HYDROID last id
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = IDNameFld & "='HYDROID'"

                        pUniqueCursor = pUniqueIDTable.Search(pQueryFilter, False)
                        pRow = pUniqueCursor.NextRow()
                        If Not pRow Is Nothing Then
                            LastIDValue = apUtils.GetValue(pRow, UniqueIdFld)
                            If IsNumeric(LastIDValue) Then
                                intID = CInt(LastIDValue)
                            Else
                                intID = 0
                            End If
                        End If
                    End If

                    ' The repair runs only when the HYDROID LASTID is 0 or not numeric, which is
                    ' the state of a freshly seeded table.
                    If pUniqueIDTable IsNot Nothing And pRow IsNot Nothing And intID = 0 Then

                        'Prepare to correct the LastId of the APUNIQUEID, in case it needs to be corrected
                        'open APHydroID table and find out the LAYERKEY = "OTHERS"

                        'find the LAYERKEY = "OTHERS" in the APHydroIDTable, get the Hydroid
                        'get the HYDROID value from the APHydroIDTable
                        pQueryFilter = New QueryFilter
                        ' The new HYDROID LASTID is the HYDROID value of the OTHERS row plus that
                        ' of the HYDROID row. With 1500 and 20 it becomes 1520. A sum of 0 leaves
                        ' it unchanged.
                        pQueryFilter.WhereClause = LayerKeyFld & "='OTHERS'"
                        i = 0 : LastIDValueI = 0
                        LastIDValueI = pTable.RowCount(pQueryFilter)
                        If LastIDValueI > 0 Then
                            pLayerKeyCursor = pTable.Search(pQueryFilter, False)
                            pLayerKeyRow = pLayerKeyCursor.NextRow()
                            If Not pLayerKeyRow Is Nothing Then
                                WADDID = apUtils.GetValue(pLayerKeyRow, "HYDROID")
                                If IsNumeric(WADDID) Then
                                    LastIDValueI = CInt(WADDID)
                                Else
                                    LastIDValueI = 0
                                End If
                            End If
                        End If

                        'Check if there is an HYDROID defined in the APHydroID 
                        pQueryFilter.WhereClause = "LAYERKEY='HYDROID'"
                        'get the HYDROID value from the APHydroIDTable
                        i = pTable.RowCount(pQueryFilter)
                        If i > 0 Then
                            If Not (pLayerKeyCursor Is Nothing) Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(pLayerKeyCursor)
                                pLayerKeyCursor = Nothing
                            End If
                            pLayerKeyCursor = pTable.Search(pQueryFilter, False)
                            pLayerKeyRow = pLayerKeyCursor.NextRow()
                            If Not pLayerKeyRow Is Nothing Then
                                WADDID = apUtils.GetValue(pLayerKeyRow, "HYDROID")
                                If IsNumeric(WADDID) Then
                                    i = CInt(WADDID)
                                Else
                                    i = 0
                                End If
                            End If
                        End If

                        'add an additional greater than zero condition
                        LastIDValueI = LastIDValueI + i
                        If LastIDValueI > 0 Then

                            'Update the LastID Value

                            apUtils.SetValue(pRow, UniqueIdFld, LastIDValueI)
                            pRow.Store()

                        End If

                        ' Every other layer key in HYDROIDTABLE is copied as an IDName row, with
                        ' its HYDROID as LASTID. Existing rows are overwritten with that value and
                        ' missing ones are created.
                        If Not (pLayerKeyCursor Is Nothing) Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pLayerKeyCursor)
                            pLayerKeyCursor = Nothing
                        End If
                        pLayerKeyCursor = pTable.Search(Nothing, False)

                        'read the row values, and compare the values to the APUNIQUEIDTABLE
                        pLayerKeyRow = pLayerKeyCursor.NextRow()
                        Do While Not pLayerKeyRow Is Nothing

                            LKStr = apUtils.GetValue(pLayerKeyRow, "LAYERKEY")
                            WADDID = Trim(UCase(LKStr))
                            'OTHERS have zero values for HYDROID, but it is not an otion for us
                            'we need the highest HydroID value.. because we cannot start and free
                            'up other HydroID 
                            If WADDID <> "OTHERS" And WADDID <> "HYDROID" And Len(WADDID) > 0 Then

                                pQueryFilter.WhereClause = IDNameFld & "='" & Replace(LKStr, "'", "''") & "'"

                                ' CORRECTION 20090720 in some cases the other layers and the HYDROID have similar
                                ' entries for LAYERKEY. However, the value of the HYDROID entry must
                                ' not be used to modify the APUNIQUEIDTABLE's HYDROID entry....
                                i = pUniqueIDTable.RowCount(pQueryFilter)
                                ' The previous row, which may be the HYDROID row stored above, is
                                ' released before pRow is reused.
                                If Not (pRow Is Nothing) Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                                    pRow = Nothing
                                End If
                                If i > 0 Then
                                    If Not (pUniqueCursor Is Nothing) Then
                                        Runtime.InteropServices.Marshal.ReleaseComObject(pUniqueCursor)
                                        pUniqueCursor = Nothing
                                    End If
                                    pUniqueCursor = pUniqueIDTable.Search(pQueryFilter, False)
                                    pRow = pUniqueCursor.NextRow()
                                Else
                                    pRow = pUniqueIDTable.CreateRow()
                                End If

                                If Not pRow Is Nothing Then
                                    'CORRECTION 20090527
                                    'There is one instance when a hydroid string is passed on to the LayerKey field
                                    'This is now filtered out
                                    WADDID = apUtils.GetValue(pLayerKeyRow, "HYDROID")
                                    ' Keys whose HYDROID is not numeric are skipped and nothing is
                                    ' stored for them.
                                    If IsNumeric(WADDID) Then
                                        LastIDValueI = CInt(WADDID)

                                        apUtils.SetValue(pRow, UniqueIdFld, LastIDValueI)
                                        apUtils.SetValue(pRow, IDNameFld, LKStr)
                                        pRow.Store()

                                    End If

                                End If

                            End If

                            pLayerKeyRow = pLayerKeyCursor.NextRow()

                        Loop

                    End If
                End If

            End If

            ' Only a missing workspace, a unique-id table that cannot be opened or created, or
            ' an exception makes this function return False.

        Catch ex As Exception
            FunctionReturn = False
            If Not messages Is Nothing Then
                messages.AddMessage("error in createuniqueidtables: " & ex.ToString())
            End If

        Finally

            If Not (pWorkspaceEdit Is Nothing) Then
                ' An edit session started here is stopped on every exit, and its edits are
                ' saved only on success.
                pWorkspaceEdit.StopEditing(FunctionReturn)
            End If

            If Not (pLayerKeyCursor Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pLayerKeyCursor)
                pLayerKeyCursor = Nothing

            End If
            If Not (pUniqueCursor Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pUniqueCursor)
                pUniqueCursor = Nothing

            End If

            If Not (pUniqueIDTable Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pUniqueIDTable)
                pUniqueIDTable = Nothing
            End If

            If Not (pLayerKeyTable Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pLayerKeyTable)
                pLayerKeyTable = Nothing
            End If

            If Not (pTable Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If

            If (pLayerKeyRow IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pLayerKeyRow)
                pLayerKeyRow = Nothing
            End If
            If (pRow IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If

            If (pQueryFilter IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

        End Try

        Return FunctionReturn


    End Function

    ''' <summary>
    ''' Increment the next unique ID name in the APUNIQUEID table and returns it
    ''' (start at the LASTID and increments it by Increment)
    ''' </summary>
    ''' <param name="pWorkspace">The workspace holding the uniquid ID  table, type : IWorkspace</param>
    ''' <param name="IDName">The Identifier to look for in the uniqueID table</param>
    ''' <param name="Increment">The number of unique ID to return, normaly =1, >0 to get multiple ID</param>
    ''' <param name="IDs">The array to receive the IDs, could be null if Increment = 1</param>
    ''' <param name="messages">The GP messages to pass runtime messages</param>
    ''' <returns>The next ID to use if Increment =1, the first ID to use when Increment >1, 
    ''' the IDs array is filled with Increment ID to use if Increment > 1
    ''' negative number in case of errors</returns>
    ''' <remarks>Does not set the layerkey table entries yet ...</remarks>
    ''' 

    Public Shared Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal IDName As String, ByVal Increment As Integer, ByRef IDs() As Integer, Optional ByVal messages As IGPMessages = Nothing) As Integer
        Dim fromID As Integer
        Dim pTable As ITable = Nothing
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow = Nothing
        Dim idFieldIndex As Integer
        Dim g As Integer
        Dim LastIDName As String
        Dim tn As IFeatureWorkspace
        Dim dname As String
        Dim wstype As esriWorkspaceType
        Dim apUtils As New ApFramework.ApUtilsGen

        ' Return codes are -1 when the LASTID field is missing, -100 when LASTID is not an
        ' integer, -279 when neither IDName nor HYDROID has a row, and -281 on any exception.
        fromID = -1

        Try
            'If it is a MDB type, the upper case function must be UCASE
            tn = pWorkspace
            wstype = pWorkspace.Type
            ' The name is matched without regard to case by upper-casing the stored name in SQL.
            ' Personal geodatabases (.mdb) take UCASE and other workspaces take UPPER.
            LastIDName = "UPPER("

            If wstype = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                dname = pWorkspace.PathName
                If UCase(ApFramework.ApConfigBasic.GetFileExtension(dname, True)) = ".MDB" Then LastIDName = "UCASE("
            End If

            ' The table and field names come from the ApConfigWork constants, not from the names
            ' passed to CreateUniqueIdTables.
            pTable = apUtils.OpenTable(pWorkspace, ApFramework.ApConfigWork.TB_UNIQUEID, "")
            'id name is the name of the feature layer looked for in the table

            idFieldIndex = pTable.Fields.FindField(ApFramework.ApConfigWork.FD_LASTID)
            If idFieldIndex < 0 Then Exit Try

            pQueryFilter = New QueryFilter
            pQueryFilter.WhereClause = LastIDName & ApFramework.ApConfigWork.FD_IDNAME & ")='" & Replace(IDName.ToUpper(), "'", "''") & "'"
            pCursor = pTable.Search(pQueryFilter, False)
            pRow = pCursor.NextRow()
            ' An IDName without its own row draws from the HYDROID counter, so all such names
            ' share one sequence.
            If pRow Is Nothing Then
                pQueryFilter.WhereClause = LastIDName & ApFramework.ApConfigWork.FD_IDNAME & ")='HYDROID'"
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
                pCursor = pTable.Search(pQueryFilter, False)
                pRow = pCursor.NextRow()
            End If

            If Not pRow Is Nothing Then

                If Integer.TryParse(pRow.Value(idFieldIndex), fromID) Then
                    ' Reserves a block of Increment IDs and stores the last one as LASTID. With
                    ' LASTID 100 and Increment 3, 103 is stored and returned, and IDs becomes
                    ' {101, 102, 103}. The return value is the last ID of the block, the same as
                    ' IDs(Increment - 1).
                    fromID = fromID + Increment
                    pRow.Value(idFieldIndex) = fromID
                    pRow.Store()
                    ' IDs is always reallocated to Increment elements, so any array passed in is
                    ' replaced. With Increment 0 it becomes empty and the current LASTID is
                    ' returned unchanged.
                    If IDs Is Nothing Then
                        IDs = New Integer() {Increment - 1}
                    End If
                    If Not IDs Is Nothing Then
                        ReDim IDs(Increment - 1)
                        For g = 0 To Increment - 1
                            IDs(g) = fromID - (Increment - 1 - g)
                        Next
                    End If
                Else
                    'could not convert to integer return -100
                    fromID = -100
                End If

            Else
                fromID = -279
            End If

        Catch failure As System.Exception
            fromID = -281
        Finally

            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pRow Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            If Not (pTable Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If

        End Try

        Return fromID

    End Function

    ''' <summary>
    ''' Create a fish net layer for create AssociateAttributeToLayer
    ''' </summary>
    ''' <param name="fishNetFullName"></param>
    ''' <param name="ExtentAreaLayer"></param>
    ''' <param name="daTotalFeatureCount"></param>
    ''' <param name="FishNetRowColumnCountDivider">number to divide row or column count of fishnet by.</param>
    ''' <param name="trackcancel"></param>
    ''' <param name="messages"></param>
    ''' <param name="exMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function CreateFishnetForProcessingByPart(ByVal fishNetFullName As String, ByRef ExtentAreaLayer As IFeatureLayer, ByVal daTotalFeatureCount As Integer, ByVal FishNetRowColumnCountDivider As Integer, _
             ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As System.Collections.Hashtable
        Dim pFClass As IFeatureClass = Nothing
        Dim pFeature As IFeature = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        Dim fishNetRowColumnCount As Integer
        Dim daGeoDS As IGeoDataset
        Dim oldaddOutputsToMap As Boolean
        Dim oldOverwriteOutput As Boolean
        Dim params As IVariantArray
        Dim idevents As IEnumIDs
        Dim subsetID As Integer
        Dim subsetIDList As List(Of Integer)
        ' Maps the subset number, starting at 1, to the list of ExtentAreaLayer OIDs selected by
        ' one fishnet cell.
        Dim ExtentFeatureLayerCntDic As New System.Collections.Hashtable

        Try

            Dim utils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            oldaddOutputsToMap = gp.AddOutputsToMap
            oldOverwriteOutput = gp.OverwriteOutput

            gp.AddOutputsToMap = False
            ' Outputs stay off the map, and an existing fishnet at fishNetFullName is replaced.
            ' Both settings are put back in Finally.
            gp.OverwriteOutput = True

            Dim dafsel As IFeatureSelection = CType(ExtentAreaLayer, IFeatureSelection)
            daGeoDS = CType(ExtentAreaLayer, IGeoDataset)
            Dim dasset As ISelectionSet = dafsel.SelectionSet
            ' With no selection, each cell selects from the whole layer. With a selection,
            ' SUBSET_SELECTION limits each cell to the features selected on entry.
            Dim dca As Integer = dasset.Count
            Dim useSubset As Boolean = True
            If dca = 0 Then
                useSubset = False
            End If

            ' Rows and columns are equal: Int(Sqrt(count) / divider) + 1. With 10000 features and
            ' a divider of 10 this gives 11, so 121 cells. The +1 keeps at least one cell when the
            ' count is small.
            fishNetRowColumnCount = Int(System.Math.Sqrt(daTotalFeatureCount) / FishNetRowColumnCountDivider) + 1
            params = New ESRI.ArcGIS.esriSystem.VarArray
            params.Add(fishNetFullName)
            ' The origin at the lower-left of the layer extent and a y-axis point 10 units above
            ' it keep the grid unrotated. Cell width and height of 0 let the tool size the cells
            ' from the row and column counts and the opposite corner.
            params.Add(daGeoDS.Extent.XMin & " " & daGeoDS.Extent.YMin)
            params.Add(daGeoDS.Extent.XMin & " " & daGeoDS.Extent.YMin + 10)
            params.Add("0")
            params.Add("0")
            params.Add(fishNetRowColumnCount)
            params.Add(fishNetRowColumnCount)
            params.Add(daGeoDS.Extent.XMax & " " & daGeoDS.Extent.YMax)
            params.Add("NO_LABELS")
            params.Add("#")
            params.Add("POLYGON")

            gp.Execute("CreateFishnet", params, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Reselecting subsets to process using fishnet with " & fishNetRowColumnCount * fishNetRowColumnCount & " features.")
            End If

            pFClass = utils.OpenFeatureClassFromString(fishNetFullName)

            pFCursor = pFClass.Search(Nothing, False)

            pFeature = pFCursor.NextFeature

            subsetID = 1
            ' j is a shared field used only to number the progress messages; it restarts at 1 on
            ' each call.
            j = 1
            Do While Not pFeature Is Nothing

                params = New ESRI.ArcGIS.esriSystem.VarArray
                params.Add(fishNetFullName)
                params.Add("fishnet_layer")
                params.Add(pFClass.OIDFieldName & "=" & pFeature.OID)
                gp.Execute("MakeFeatureLayer_management", params, trackcancel)

                params = New ESRI.ArcGIS.esriSystem.VarArray
                params.Add(ExtentAreaLayer)
                params.Add("INTERSECT")
                params.Add("fishnet_layer")
                params.Add("")
                If useSubset = True Then
                    params.Add("SUBSET_SELECTION")
                Else
                    params.Add("NEW_SELECTION")
                End If

                ' INTERSECT puts a feature that crosses a cell edge into every cell it touches, so
                ' the same OID can appear in more than one subset.
                gp.Execute("SelectLayerByLocation", params, trackcancel)

                params = New ESRI.ArcGIS.esriSystem.VarArray
                params.Add("fishnet_layer")
                ' The temporary layer is deleted so that the name fishnet_layer can be made again
                ' for the next cell.
                gp.Execute("Delete_management", params, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Fishnet " & j & ": number of feature(s) to process = " & dafsel.SelectionSet.Count)
                End If

                dafsel = ExtentAreaLayer
                idevents = dafsel.SelectionSet.IDs
                Dim intId As Integer = idevents.Next()
                subsetIDList = New List(Of Integer)
                ' IEnumIDs.Next returns -1 after the last ID.
                Do While intId >= 0
                    subsetIDList.Add(intId)
                    intId = idevents.Next()
                Loop
                ' Empty cells get no entry, so subset numbers run 1, 2, 3 with no gaps even when
                ' cells are skipped.
                If subsetIDList.Count > 0 Then
                    ApFramework.ApConfigBasic.HashtableAddValue(ExtentFeatureLayerCntDic, subsetID, subsetIDList, False)
                    subsetID += 1
                End If
                ' Each cell starts again from dasset, the selection held before the loop. A
                ' SUBSET_SELECTION on the previous cell's result would keep only features lying in
                ' both cells.
                dafsel.SelectionSet = dasset

                j = j + 1
                'Do until all the features have been selected
                pFeature = pFCursor.NextFeature

            Loop

        Catch ex As Exception
            ' exMessage is written only here. The table returned still holds the cells finished
            ' before the failure, so callers need exMessage to tell a partial result from a full
            ' one.
            exMessage = ex.Message

            If Not messages Is Nothing Then
                messages.AddMessage(ex.ToString)
            End If

        Finally
            'set back old value.
            If (Not gp Is Nothing) Then
                gp.AddOutputsToMap = oldaddOutputsToMap
                gp.OverwriteOutput = oldOverwriteOutput
            End If

            If (pFeature IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If (pFCursor IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If (pFClass IsNot Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
        End Try

        Return ExtentFeatureLayerCntDic
    End Function


End Class
