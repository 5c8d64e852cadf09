' Holds geodatabase helper routines for an ArcGIS desktop extension. They copy a table's schema
' and optionally its rows into another workspace, read and write row values by field name, open
' cursors over tables and layer selections, compute a combined map extent, assign unique ids
' through an editor extension, and show status and dialog messages. CopyTable is the longest path:
' it opens or creates the target table, maps editable fields by name, then walks a source cursor,
' reporting progress through SetMsg with a path from GetWorkspacePath. SetMsg caches the status
' bar in the shared pStatusBar field. Most routines catch errors and fall back to a default return
' value, so callers must check results.
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.PRIREFEN.ApFramework
    Partial Public Class ApUtilsGen
        ''' <summary>
        ''' Returns the target table, or Nothing when either input is Nothing or an unexpected error
        ''' occurs. bExist tells the caller whether the table was already there. cExcludedFields
        ''' applies only when the table is created. An existing table keeps its schema, and rows are
        ''' copied into whichever source field names it can resolve.
        ''' </summary>
        Public Function CopyTable(ByVal pTableSource As ESRI.ArcGIS.Geodatabase.ITable, ByVal pWorkspaceTarget As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                  Optional ByVal bCopyData As Boolean = False, Optional ByVal sTargetName As String = "", Optional ByVal sConfigKey As String = "", _
                                  Optional ByVal bCleanRecs As Boolean = False, Optional ByRef bExist As Boolean = False, _
                                  Optional cExcludedFields As ApFields = Nothing) As ESRI.ArcGIS.Geodatabase.ITable

            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
            Dim pField As ESRI.ArcGIS.Geodatabase.IField
            Dim pSrcDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pClone As ESRI.ArcGIS.esriSystem.IClone
            Dim pTarTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

            Dim iField As Integer
            Dim n As Integer

            Dim pFieldCs As TrnFields
            Dim pFieldC As TrnField

            Dim i As Short
            Dim pSourceCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            Dim pSourceRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pTargetRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim bHasData As Boolean
            Dim pWorkspaceX As IWorkspace
            Dim sWorkspacePath As String
            Dim pFieldsTarget As IFields = Nothing

            Try
                ' The jump leaves the Try, so Finally still runs, and the function returns
                ' pTarTable, which is still Nothing here.
                If pTableSource Is Nothing Or pWorkspaceTarget Is Nothing Then GoTo ErrHandler

                pSrcDataset = pTableSource
                'get out target name and target class to use
                If Trim(sTargetName) = "" Then sTargetName = pSrcDataset.Name

                pFields = pTableSource.Fields
                pClone = pFields

                ' A target of that name that opens is reused as is. Only when OpenTable gives
                ' Nothing is a new table built from the source fields.
                pTarTable = OpenTable(pWorkspaceTarget, sTargetName, "")
                If pTarTable Is Nothing Then
                    pClone = pFields
                    If Not (cExcludedFields Is Nothing) Then
                        If cExcludedFields.Count > 0 Then
                            ' Fields are removed from a clone so the source table's own field
                            ' collection is left untouched.
                            pFieldsTarget = pClone.Clone
                            Dim pFieldsEdit As IFieldsEdit = pFieldsTarget
                            For Each pf As ApField In cExcludedFields.Values
                                ' The found index is written back into each ApField, so the
                                ' caller's collection afterwards holds -1 for names that are
                                ' absent from the source.
                                pf.index = pFieldsTarget.FindField(pf.Name)
                                If pf.index >= 0 Then
                                    pField = pFieldsTarget.Field(pf.index)
                                    pFieldsEdit.DeleteField(pField)
                                End If
                            Next
                        End If
                    End If
                    ' With no exclusions, or an empty collection, the target gets an unmodified
                    ' clone of every source field.
                    If pFieldsTarget Is Nothing Then
                        pFieldsTarget = pClone.Clone
                    End If
                    bExist = False
                    ' The new table takes the source's class and extension ids and the caller's
                    ' configuration keyword.
                    pTarTable = pWorkspaceTarget.CreateTable(sTargetName, pFieldsTarget, pTableSource.CLSID, pTableSource.EXTCLSID, sConfigKey)
                Else
                    bExist = True
                End If

                If Not pTarTable Is Nothing Then
                    If bCopyData Then
                        ' Data is copied only when requested and the source has at least one row.
                        ' n is also the total shown in the progress message.
                        n = pTableSource.RowCount(Nothing)
                        If n > 0 Then
                            pWorkspaceX = pWorkspaceTarget
                            sWorkspacePath = GetWorkspacePath(pWorkspaceX, Nothing, "")

                            If bExist Then
                                ' Emptying the target applies only to a table that already
                                ' existed, because a freshly created one has no rows.
                                If bCleanRecs Then
                                    iField = pTarTable.RowCount(Nothing)
                                    If iField > 0 Then
                                        pTarTable.DeleteSearchedRows(Nothing)
                                    End If
                                End If
                            End If
                            ' Only editable source fields are mapped, each to the same name in the
                            ' target. Fields the geodatabase maintains itself are therefore left
                            ' for the target to fill.
                            pFieldCs = New TrnFields

                            For i = 0 To pFields.FieldCount - 1
                                pField = pFields.Field(i)
                                If pField.Editable = True Then
                                    pFieldC = New TrnField
                                    With pFieldC
                                        .FromField = pField.Name
                                        .ToField = pField.Name
                                    End With
                                    pFieldCs.Add(pFieldC, "")
                                End If
                            Next i

                            ' UpdateIndex receives both tables before any lFromField or lToField
                            ' is read in the copy loop.
                            pFieldCs.UpdateIndex(pTableSource, pTarTable)

                            pSourceCursor = pTableSource.Search(Nothing, False)
                            pSourceRow = pSourceCursor.NextRow

                            ' iField is reused here as the count of rows processed so far, for the
                            ' progress text.
                            iField = 0

                            While Not pSourceRow Is Nothing
                                ' The status text is refreshed for every source row, e.g. "Copy 3
                                ' of 10 recs …" while the fourth of ten rows is copied.
                                SetMsg("Copy " & CStr(iField) & " of " & CStr(n) & " recs " & pSrcDataset.Name & "->" & sTargetName & " [" & sWorkspacePath & "]")
                                Try
                                    pTargetRow = pTarTable.CreateRow
                                    bHasData = False
                                    ' A field whose value reads as empty text is skipped and keeps
                                    ' the target default. A failing assignment is ignored, so one
                                    ' bad value loses only that field.
                                    For Each pFieldC In pFieldCs
                                        Try
                                            If "" & pSourceRow.Value(pFieldC.lFromField) <> "" Then
                                                pTargetRow.Value(pFieldC.lToField) = pSourceRow.Value(pFieldC.lFromField)
                                                bHasData = True
                                            End If
                                        Catch ex As System.Exception
                                        End Try
                                    Next
                                    ' A row is stored only if at least one field got a value. If a
                                    ' row has only empty values, Store is never called for it.
                                    If bHasData Then
                                        pTargetRow.Store()
                                    End If
                                    iField += 1
                                Catch ex As System.Exception
                                End Try
                                pSourceRow = pSourceCursor.NextRow
                            End While
                        End If
                    End If
                End If

                GoTo ErrHandler
            Catch ex As System.Exception
                ' Any other failure is logged, and Nothing is returned even if a table was already
                ' created or opened.
                ApConfigBasic.write2Log("ApUntilsGen.CopyTable,-8620 " & ex.Message)
                pTarTable = Nothing
            Finally
                ' The cursor is released explicitly so the COM object does not hold the source
                ' table until garbage collection.
                If Not pSourceCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceCursor)
                    pSourceCursor = Nothing
                End If
            End Try
ErrHandler:
            Return pTarTable
        End Function

        ''' <summary>
        ''' The status bar is looked up from the running application only once and then kept in
        ''' pStatusBar. Later calls just make it visible and set the text of its first pane.
        ''' </summary>
        Public Sub SetMsg(ByVal strMsg As String)
            If pStatusBar Is Nothing Then
                Dim pApp As ESRI.ArcGIS.Framework.IApplication
                pApp = New ESRI.ArcGIS.Framework.AppRef
                If Not pApp Is Nothing Then
                    pStatusBar = pApp.StatusBar
                End If
            End If
            If Not pStatusBar Is Nothing Then
                If pStatusBar.Visible = False Then
                    pStatusBar.Visible = True
                End If
                pStatusBar.Message(0) = strMsg
            End If
        End Sub
        ''' <summary>
        ''' Errors are ignored throughout. The dialog is modal unless ShowModal is 0, and an owner
        ''' is used only when it is a Windows Form. An owner of any other type always gets a
        ''' modeless window without an owner.
        ''' </summary>
        Public Sub ShowMsgBox(ByVal strMsg As String, Optional ByVal sTitle As String = "", Optional ByVal OwnerForm As Object = Nothing, Optional ByVal ShowModal As Integer = 1)
            Dim sMsg As String
            Dim iMsgLength As Integer
            Dim iMaxLineLength As Integer
            Dim sDisplay As String
            Dim i As Integer
            Dim iFromIndex As Integer
            Dim tchar As String

            On Error Resume Next
            Dim fMsg As frmMessage = New frmMessage
            fMsg.ShowMessage(strMsg, sTitle)
            If OwnerForm Is Nothing Then
                If ShowModal = 0 Then
                    fMsg.Show()
                Else
                    fMsg.ShowDialog()
                End If
            Else
                If TypeOf (OwnerForm) Is System.Windows.Forms.Form Then
                    If ShowModal = 0 Then
                        fMsg.Show(OwnerForm)
                    Else
                        fMsg.ShowDialog(OwnerForm)
                    End If
                Else
                    fMsg.Show()
                End If
            End If
        End Sub
        ''' <summary>
        ''' pCursor is left unchanged when the table is Nothing or the search fails, so callers
        ''' should set it to Nothing first and test it afterwards. The cursor is non-recycling, so
        ''' each row it returns is a separate object.
        ''' </summary>
        Public Sub GetCursor(ByVal pTbl As ESRI.ArcGIS.Geodatabase.ITable, ByVal sWhere As String, ByRef pCursor As ICursor) 'returning cursor
            Dim pQFilter As IQueryFilter = Nothing

            Try
                If Not pTbl Is Nothing Then
                    If Trim(sWhere <> "") Then
                        pQFilter = New QueryFilter
                        pQFilter.WhereClause = sWhere
                        pCursor = pTbl.Search(pQFilter, False)
                    Else
                        pCursor = pTbl.Search(Nothing, False)
                    End If
                End If
            Catch ex As System.Exception
            End Try

        End Sub
        ''' <summary>
        ''' A non-empty sWhere first changes the layer's selection through SelType. The default adds
        ''' the matches to the current selection. The cursor and nSelected then cover the whole
        ''' resulting selection, not only the rows that matched the clause.
        ''' </summary>
        Public Sub GetSelectionFCursor(ByVal pFL As ESRI.ArcGIS.Carto.IFeatureLayer, ByRef sWhere As String, ByRef pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, ByRef nSelected As Integer, Optional ByVal SelType As ESRI.ArcGIS.Carto.esriSelectionResultEnum = esriSelectionResultEnum.esriSelectionResultAdd)
            Dim pQ As IQueryFilter
            Dim pFS As IFeatureSelection
            Dim pSelSet As ISelectionSet
            Try
                If Not pFL Is Nothing Then
                    pFS = pFL
                    If Trim(sWhere) <> "" Then
                        pQ = New QueryFilter
                        pQ.WhereClause = sWhere
                        pFS.SelectFeatures(pQ, SelType, False)
                    End If
                    pSelSet = pFS.SelectionSet
                    nSelected = pSelSet.Count
                    pSelSet.Search(Nothing, False, pFCursor)
                End If
            Catch ex As System.Exception
            End Try

        End Sub


        ''' <summary>
        ''' Starts from the map's spatial reference domain, then widens the bounds by each layer.
        ''' Raster layers use their actual extent; other layers use the domain of their spatial
        ''' reference. Group layers are searched one level deep. Any error makes the result False,
        ''' with the outputs possibly half updated.
        ''' </summary>
        Function GetMapExtentFull(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByRef xMin As Double, ByRef xMax As Double, ByRef yMin As Double, ByRef yMax As Double) As Boolean
            Dim i As Short
            Dim j As Short
            Dim iLayerCount As Short
            Dim curMinX As Double
            Dim curMaxX As Double
            Dim curMinY As Double
            Dim curMaxY As Double
            Dim pGL As ICompositeLayer
            Dim pLayer As ILayer
            Dim pRL As ESRI.ArcGIS.Carto.IRasterLayer
            Dim pRP As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
            Dim pSpRef As ISpatialReference
            Dim bi As Boolean
            Try
                pSpRef = pMap.SpatialReference
                iLayerCount = pMap.LayerCount
                bi = False
                If iLayerCount > 0 Then
                    pSpRef = pMap.SpatialReference
                    If Not pSpRef Is Nothing Then
                        ' Seeding from the map domain means later layers can only enlarge these
                        ' bounds, never shrink them.
                        If GetSpatialDomain(pSpRef, xMin, xMax, yMin, yMax) = True Then bi = True

                    End If
                    For i = 0 To iLayerCount - 1
                        'get full extent
                        pLayer = pMap.Layer(i)
                        If TypeOf pLayer Is IGroupLayer Then
                            pGL = pLayer
                            For j = 0 To pGL.Count - 1
                                pLayer = pGL.Layer(j)
                                If TypeOf pLayer Is IRasterLayer Then
                                    pRL = pLayer
                                    ' The layer's raster is read through IRasterProps to get its
                                    ' extent.
                                    pRP = pRL.Raster
                                    If Not (pRP.Extent) Is Nothing Then
                                        curMinX = pRP.Extent.XMin
                                        curMaxX = pRP.Extent.XMax
                                        curMinY = pRP.Extent.YMin
                                        curMaxY = pRP.Extent.YMax
                                        If bi = False Then
                                            xMin = curMinX
                                            xMax = curMaxX
                                            yMin = curMinY
                                            yMax = curMaxY
                                            bi = True
                                        Else
                                            ' Union of extents. With current xMin 0 and xMax 100
                                            ' and a raster spanning 50 to 200, xMin stays 0 and
                                            ' xMax becomes 200.
                                            xMin = IIf(xMin < curMinX, xMin, curMinX)
                                            yMin = IIf(yMin < curMinY, yMin, curMinY)
                                            xMax = IIf(xMax > curMaxX, xMax, curMaxX)
                                            yMax = IIf(yMax > curMaxY, yMax, curMaxY)
                                        End If
                                    End If
                                Else
                                    ' A layer that does not expose IGeoDataset makes this cast
                                    ' throw, which ends the whole scan through the Catch.
                                    pSpRef = CType(pLayer, IGeoDataset).SpatialReference
                                    If Not pSpRef Is Nothing Then
                                        If GetSpatialDomain(pSpRef, curMinX, curMaxX, curMinY, curMaxY) = True Then
                                            If bi = False Then
                                                xMin = curMinX
                                                xMax = curMaxX
                                                yMin = curMinY
                                                yMax = curMaxY
                                                bi = True
                                            Else
                                                xMin = IIf(xMin < curMinX, xMin, curMinX)
                                                yMin = IIf(yMin < curMinY, yMin, curMinY)
                                                xMax = IIf(xMax > curMaxX, xMax, curMaxX)
                                                yMax = IIf(yMax > curMaxY, yMax, curMaxY)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf TypeOf pLayer Is IRasterLayer Then
                            pRL = pLayer
                            pRP = pRL.Raster
                            If Not (pRP.Extent) Is Nothing Then
                                curMinX = pRP.Extent.XMin
                                curMaxX = pRP.Extent.XMax
                                curMinY = pRP.Extent.YMin
                                curMaxY = pRP.Extent.YMax
                                If bi = False Then
                                    xMin = curMinX
                                    xMax = curMaxX
                                    yMin = curMinY
                                    yMax = curMaxY
                                    bi = True
                                Else
                                    xMin = IIf(xMin < curMinX, xMin, curMinX)
                                    yMin = IIf(yMin < curMinY, yMin, curMinY)
                                    xMax = IIf(xMax > curMaxX, xMax, curMaxX)
                                    yMax = IIf(yMax > curMaxY, yMax, curMaxY)
                                End If
                            End If
                        Else
                            pSpRef = CType(pLayer, IGeoDataset).SpatialReference
                            If Not pSpRef Is Nothing Then
                                If GetSpatialDomain(pSpRef, curMinX, curMaxX, curMinY, curMaxY) = True Then
                                    If bi = False Then
                                        xMin = curMinX
                                        xMax = curMaxX
                                        yMin = curMinY
                                        yMax = curMaxY
                                        bi = True
                                    Else
                                        xMin = IIf(xMin < curMinX, xMin, curMinX)
                                        yMin = IIf(yMin < curMinY, yMin, curMinY)
                                        xMax = IIf(xMax > curMaxX, xMax, curMaxX)
                                        yMax = IIf(yMax > curMaxY, yMax, curMaxY)
                                    End If
                                End If
                            End If
                        End If
                    Next i
                End If
                ' Reaching here counts as success even when no layer contributed, e.g. an empty
                ' map. The outputs are then left as the caller passed them.
                bi = True
            Catch ex As System.Exception
                bi = False
                ApConfigBasic.write2Log("GetMapExtent,-8856 " & ex.Message)
            End Try
            Return bi
        End Function

        ''' <summary>
        ''' Returns True even when pSpRef is Nothing, in which case the outputs are not touched.
        ''' Only a failing GetDomain call gives False.
        ''' </summary>
        Function GetSpatialDomain(ByRef pSpRef As ESRI.ArcGIS.Geometry.ISpatialReference, ByRef xMin As Double, ByRef xMax As Double, ByRef yMin As Double, ByRef yMax As Double) As Boolean
            Try
                If Not pSpRef Is Nothing Then
                    With pSpRef
                        .GetDomain(xMin, xMax, yMin, yMax)
                    End With
                End If
                Return True
            Catch ex As System.Exception
                GetSpatialDomain = False
            End Try
        End Function


        ''' <summary>
        ''' Returns -9 when the field is missing, its value is not numeric, or reading fails. A
        ''' value reading "42" gives 42. An empty field name falls back to the default field.
        ''' </summary>
        Function GetHydroID(ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, Optional ByVal HYDROIDFLD As String = "HYDROID") As Integer
            Dim sVal As String
            Dim iV As Integer
            GetHydroID = -9
            Try
                If HYDROIDFLD = "" Then HYDROIDFLD = "HYDROID"
                iV = pRow.Fields.FindField(HYDROIDFLD)
                If iV >= 0 Then
                    sVal = "" & pRow.Value(iV)
                    If IsNumeric(sVal) Then GetHydroID = CInt(sVal)
                End If
            Catch ex As System.Exception
                ApConfigBasic.write2Log("GetHydroID,-8904 " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Returns empty text for a Nothing row, a missing field or any read error, so an absent
        ''' field cannot be told apart from an empty value.
        ''' </summary>
        Function GetValue(ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldName As String) As String
            Dim iV As Integer
            GetValue = ""
            Try
                If Not pRow Is Nothing Then
                    iV = pRow.Fields.FindField(FieldName)
                    If iV >= 0 Then
                        GetValue = "" & pRow.Value(iV)
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End Function

        ''' <summary>
        ''' The layer's selection is replaced by the given set. Only when a map is passed and
        ''' bRefresh is set are selection listeners notified and the whole view redrawn.
        ''' </summary>
        Public Sub ReApplySelection(ByRef pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer _
                    , ByRef pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, Optional ByRef pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal bRefresh As Boolean = False)
            Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
            If Not pFeatureLayer Is Nothing Then
                pFeatureSelection = pFeatureLayer
                pFeatureSelection.SelectionSet = pSelectionSet
                If Not pMap Is Nothing Then
                    If (bRefresh) Then
                        Dim pSevt As ESRI.ArcGIS.Carto.ISelectionEvents
                        pSevt = pMap
                        pSevt.SelectionChanged()
                        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
                        pActiveView = pMap
                        pActiveView.Refresh()
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Sets the value in memory only; the caller must Store the row. Returns False when the
        ''' field is missing or the assignment throws.
        ''' </summary>
        Public Function SetValue(ByRef pRow As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldName As String, ByVal sValue As Object) As Boolean
            Dim iV As Integer
            Try
                SetValue = True
                iV = pRow.Fields.FindField(FieldName)
                If iV >= 0 Then
                    pRow.Value(iV) = sValue
                    SetValue = True
                Else
                    SetValue = False
                End If
            Catch ex As System.Exception
                ApConfigBasic.write2Log("SetValue, -8973 " & ex.Message)
                SetValue = False
            End Try
        End Function

        ''' <summary>
        ''' Returns the assigned or existing id, or 0 when the field is missing, the unique-id
        ''' extension is not found, or anything fails, since errors are swallowed. With bOverwrite
        ''' False, a non-empty current value is kept and parsed instead. Text that does not parse
        ''' gives 0.
        ''' </summary>
        Function SetHydroID(ByRef pRow As ESRI.ArcGIS.Geodatabase.IRow, ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                       Optional ByRef pApp As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal UniqueIdFld As String = "HYDROID", _
                       Optional ByVal bOverwrite As Boolean = True) As Integer
            Dim pUID As ESRI.ArcGIS.esriSystem.UID
            Dim pEd As ESRI.ArcGIS.Editor.IEditor
            Dim pMemExt As System.Object
            Dim sX As String
            Dim iV As Integer
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Try
                If pApp Is Nothing Then pApp = New ESRI.ArcGIS.Framework.AppRefClass
                If Trim(UniqueIdFld) = "" Then UniqueIdFld = "HYDROID"
                iV = pRow.Fields.FindField(UniqueIdFld)
                If iV >= 0 Then
                    ' Get the IEditor interface so that we can find the Editor extension  
                    pUID = New ESRI.ArcGIS.esriSystem.UID
                    pUID.Value = "esriEditor.Editor"
                    ' The unique-id manager is reached through the Editor extension, so the
                    ' application must have the Editor loaded.
                    pEd = pApp.FindExtensionByCLSID(pUID)
                    pUID = New ESRI.ArcGIS.esriSystem.UID
                    pUID.Value = "UniqueIDMgrExt.UniqueIdMgr"
                    ' pMemExt is a plain Object, so the UniqueIdServer call on it is resolved at
                    ' run time.
                    pMemExt = pEd.FindExtension(pUID)
                    If Not pMemExt Is Nothing Then
                        If Not bOverwrite Then
                            sX = "" & pRow.Value(iV)
                        Else
                            sX = ""
                        End If
                        If sX = "" Then
                            pDataset = pTable
                            ' The server is asked for the next id keyed by the dataset name. The
                            ' row is stored at once, unlike SetValue, which leaves storing to the
                            ' caller.
                            SetHydroID = pMemExt.UniqueIdServer.GetUniqueId(pDataset.Name, pTable)
                            pRow.Value(iV) = SetHydroID
                            pRow.Store()
                        Else
                            Integer.TryParse(sX, SetHydroID)
                        End If
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End Function

        ''' <summary>
        ''' On Error Resume Next makes every failing step fall through, so the result can be empty
        ''' text. Local workspaces give their PathName directly.
        ''' </summary>
        Public Function GetWorkspacePath(ByVal pWorkspace As IWorkspace, _
                                         Optional ByVal pDataset As IDataset = Nothing, Optional ByRef sVersion As String = "") As String
            Dim pVObj As IVersionedObject2
            Dim pVWkspace As IVersionedWorkspace
            Dim pVer As IVersion
            Dim pWk As IWorkspace
            Dim sVal As String

            sVal = ""
            On Error Resume Next
            If Not pWorkspace Is Nothing Then
                sVal = pWorkspace.PathName
                If sVal = "" Then
                    ' Only a remote database with an empty path falls back to the PathName of its
                    ' default version.
                    If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then    'versioned workspace
                        pVWkspace = pWorkspace
                        pWk = pVWkspace.DefaultVersion
                        sVal = pWk.PathName
                    End If
                    ' sVersion is filled only on that empty-path route and only when a dataset is
                    ' given. Otherwise it keeps the caller's value.
                    If Not pDataset Is Nothing Then
                        pVObj = pDataset
                        pVer = pVObj.Version
                        sVersion = pVer.VersionName
                    End If
                End If
            End If
            Return sVal
        End Function
    End Class
End Namespace
