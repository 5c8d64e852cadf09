' Builds and maintains wide time-series tables for the current feature layer, with one row per
' feature and one column per time step, and links those tables back to the layer. AppendTSTables
' splits the step fields for a data type into numbered tables of TSTblSteps columns plus a link
' column, and calls FillTSTable for each table that is empty or needs a reset. FillTSTable walks
' every feature, pulls its series through GetTSValues4TypeFID and inserts one row. These routines
' share pFeatureLayer, m_pLinkField (the field names and their resolved column indices) and the
' cancel flag. The remaining routines build the layer join, look up step counts and table names,
' fill a type combo box, collect time steps and show help.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Partial Public Class TSProcessor
    '---private variables

    Public Function FillTSTable(ByVal sDataType As String, ByVal pTable As ITable,
                                Optional ByVal pApFields As ApFields = Nothing,
                                Optional ByVal bReset As Boolean = True,
                                Optional ByVal pTableTS As ITable = Nothing,
                                Optional nTableCnt As Short = 1) As Integer
        Dim i As Integer
        Dim bEditing As Boolean
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As ICursor
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pRowBuf As IRowBuffer
        Dim sLinkValue As String
        Dim oTimeSeries As dCollection
        Dim j As Integer
        Dim nSteps As Integer
        Dim oVal As Object
        Dim sTimeMin As Date
        Dim sTimeMax As Date

        ' With bReset every existing row is deleted first, so a table is rebuilt from scratch
        ' rather than appended to.
        If bReset Then pTable.DeleteSearchedRows(Nothing)
        ShowMsg_Renamed("Processing Data Type " & sDataType)
        ' With no field set given, the full step-field set for the data type is used.
        If pApFields Is Nothing Then pApFields = GetTSApFields(sDataType, -99, -99, "")
        CancelAction = False
        Dim pApField As ApField
        Dim oCursor As IMouseCursor
        oCursor = New MouseCursorClass
        oCursor.SetCursor(2)
        Dim nFeatureCount As Integer
        Dim nIncrement As Short = 20
        '---only get one series to get the missing val in the master table
        Dim sTSVal As Double, sMinVal As Double, sMaxVal As Double
        Dim sTableName As String
        Dim sFromTime As String = ""
        Try
            sTableName = CType(pTable, IDataset).Name
            If pFeatureLayer Is Nothing = False Then
                Dim sTimeQuery As String
                pFeatureClass = pFeatureLayer.FeatureClass

                For Each pApField In pApFields.Values
                    ' AliasName is reused here to hold the field's column index in pTable, or -1
                    ' when the column is missing, and later steps rely on this.
                    pApField.AliasName = pTable.FindField(pApField.Name)
                    If pApField.AliasName > 0 Then
                        ' The time range is only gathered when the caller's table count is above
                        ' 2; a count of 1 or 2 leaves sFromTime empty and the query unfiltered.
                        If nTableCnt > 2 Then
                            If sFromTime = "" Then
                                If pApField.TagName = FD_FEATUREID Then
                                Else
                                    sFromTime = pApField.TagName
                                    ' The first step tag seeds both bounds; the feature-ID column
                                    ' is skipped because its tag is not a time.
                                    sTimeMin = pApField.TagName
                                    sTimeMax = pApField.TagName
                                End If
                            Else
                                sFromTime = pApField.TagName
                                If pApField.TagName = FD_FEATUREID Then
                                Else
                                    Dim xTime As Date = pApField.TagName
                                    ' DateDiff(xTime, sTimeMin) is negative when xTime is later,
                                    ' so sTimeMin ends up holding the latest tag and sTimeMax the
                                    ' earliest. With tags 2001-01-01 and 2001-03-01, sTimeMax is
                                    ' Jan 1 and sTimeMin is Mar 1.
                                    If DateDiff(DateInterval.Second, xTime, sTimeMin) < 0 Then
                                        sTimeMin = xTime
                                    End If

                                    If DateDiff(DateInterval.Second, xTime, sTimeMax) > 0 Then
                                        sTimeMax = xTime
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                If nTableCnt > 2 And sFromTime <> "" Then
                    ' Because of the swap above, the filter runs from the earliest step
                    ' (sTimeMaxText) to the latest (sTimeMinText).
                    Dim sTimeMaxText As String = sTimeMax.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    Dim sTimeMinText As String = sTimeMin.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    If ISFGDB = True Then
                        ' File geodatabases need the date keyword before the literal, and other
                        ' workspaces compare against a plain quoted string. Both use an invariant
                        ' yyyy-MM-dd HH:mm:ss literal.
                        sTimeQuery = " (" & FD_TSTIME & ">= date '" & sTimeMaxText & "' AND " & FD_TSTIME & "<= date '" & sTimeMinText & "')"
                    Else
                        sTimeQuery = " (" & FD_TSTIME & ">='" & sTimeMaxText & "' AND " & FD_TSTIME & "<='" & sTimeMinText & "')"
                    End If
                Else
                    sTimeQuery = ""
                End If

                nFeatureCount = pFeatureClass.FeatureCount(Nothing)
                Dim nCount As Integer = 10 * nIncrement

                If Not (pProgworkMgr.pApp Is Nothing) Then pStatusBar = pProgworkMgr.pApp.StatusBar
                ' sMinVal, sMaxVal and sTSVal are passed to this call before the loop; sMaxVal is
                ' later used to fill empty columns.
                GetMaxMinMissingValuesWithTableName(TimeSeriesTableName, TSValueField, sMinVal, sMaxVal, sTSVal, 0.2, sDataType)

                pFeatureCursor = pFeatureClass.Search(Nothing, False)
                ' The link indices are resolved once, in the feature class and in the target
                ' table. A from-index below 0 makes the loop skip every feature, and only the
                ' counter advances.
                m_pLinkField.lFromField = pFeatureClass.Fields.FindField(m_pLinkField.FromField)
                m_pLinkField.lToField = pTable.FindField(m_pLinkField.ToField)

                pRow = pFeatureCursor.NextRow
                If Not oCursor Is Nothing Then oCursor.SetCursor(2)
                System.Windows.Forms.Application.DoEvents()

                pWorkspaceEdit = GetWorkSpace()
                bEditing = pApUtils.GetWorkspaceEditStatus(pWorkspaceEdit)

                ' An insert cursor opened with buffering holds rows in memory until Flush, so the
                ' periodic and final Flush calls are what write the rows.
                pCursor = pTable.Insert(True)

                While Not pRow Is Nothing
                    ' Cancelling jumps to L0, past the final Flush; the Finally block then deletes
                    ' the whole table.
                    If m_bCancelAction Then
                        GoTo L0
                    End If
                    If m_pLinkField.lFromField >= 0 Then
                        ' Prefixing "" turns a null link value into an empty string, and such
                        ' features are counted but get no row.
                        sLinkValue = "" & pRow.Value(m_pLinkField.lFromField)
                        If sLinkValue = "" Then GoTo L1

                        ' The time filter built above is passed along, so only steps inside the
                        ' range come back from this call.
                        oTimeSeries = GetTSValues4TypeFID(sDataType, sLinkValue, sMaxVal, sMinVal, sTSVal, pTableTS, sTimeQuery)


                        If oTimeSeries Is Nothing = False Then
                            nSteps = oTimeSeries.Count

                            ' A fresh row buffer is created for each feature. Each insert sets the
                            ' link value and the matching step columns before InsertRow.
                            pRowBuf = pTable.CreateRowBuffer
                            pRowBuf.Value(m_pLinkField.lToField) = sLinkValue
                            ' Each series key is a step tag. It is matched to a field by tag, and
                            ' only fields with a valid column index receive a value.
                            For Each oVal In oTimeSeries.ReturnKeys
                                If Not oCursor Is Nothing Then oCursor.SetCursor(2)
                                pApField = pApFields.GetApFieldByTagName(oVal)
                                If Not pApField Is Nothing Then
                                    If pApField.AliasName <> -1 Then pRowBuf.Value(pApField.AliasName) = oTimeSeries.GetValueString(oVal, "")
                                End If
                            Next

                            ' Every column still empty after the series is written, including the
                            ' link column if it was blank, gets sMaxVal. No empty cell is left in
                            ' an inserted row.
                            For j = 0 To pTable.Fields.FieldCount - 1
                                If "" & pRowBuf.Value(j) = "" Then
                                    pRowBuf.Value(j) = sMaxVal
                                End If
                            Next

                            pCursor.InsertRow(pRowBuf)
                        End If
                    End If
L1:
                    i = i + 1
                    ' Every 10th feature the status bar is updated and the buffer flushed, which
                    ' bounds the rows held in memory. With 25 features, flushes occur at 10 and
                    ' 20, and the final Flush writes the last 5.
                    If (i Mod 10) = 0 Then
                        If Not pStatusBar Is Nothing Then
                            pStatusBar.Message(0) = "Updating " & i & " of " & nFeatureCount & " features. " & sTableName & ", " & nTableCnt & ", nSteps:" & nSteps
                        End If
                        pCursor.Flush()
                    End If

                    pRow = pFeatureCursor.NextRow
                End While

                '-----commit the edit
                pCursor.Flush()
            End If
L0:
        Catch ex As Exception
            ' Errors are only logged, so a failed fill still returns the count reached so far.
            ApConfigBasic.write2Log("FillTSTable,-2290 " & ex.Message, False)
        Finally
            ' On cancel the table is dropped and the count is negated. A cancel after 30 features
            ' returns -30, so callers can tell a cancel from a normal count.
            If m_bCancelAction Then
                pProgworkMgr.pUtils.DeleteDataset(pTable)
                i = -1 * i
            End If

            ' An edit session is only stopped, with saving, when the workspace was not already
            ' being edited before the inserts began. A session the caller opened is left running.
            If Not bEditing Then
                If Not pWorkspaceEdit Is Nothing Then
                    If pWorkspaceEdit.IsBeingEdited = True Then
                        pWorkspaceEdit.StopEditOperation()
                        pWorkspaceEdit.StopEditing(True)
                    End If
                End If
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            oCursor.SetCursor(0)
        End Try
        ' The result counts every feature visited, including those skipped for an empty link, not
        ' only the rows inserted.
        Return i
    End Function

    ''' <summary>
    ''' Returns Nothing when no status bar is given. Otherwise it shows the status bar's progress
    ''' bar with the given range, step and message, and starts it at position 0.
    ''' </summary>
    Public Function ProgressBarInit(ByVal pStatusBar As IStatusBar, ByVal nMaxValue As Integer, Optional ByVal nMinValue As Integer = 0, Optional ByVal Step_Renamed As Integer = 1, Optional ByVal sMsg As String = "StartOperation...") As IStepProgressor
        Dim pProgressBar As IStepProgressor
        '"GetProgressBarFromStatusBar APMAP_KeepMe"
        If Not pStatusBar Is Nothing Then
            pProgressBar = pStatusBar.ProgressBar
            pProgressBar.Show()
            pProgressBar.MaxRange = nMaxValue
            pProgressBar.MinRange = nMinValue
            pProgressBar.Message = sMsg
            pProgressBar.StepValue = Step_Renamed
            pProgressBar.Position = 0
        End If
        Return pProgressBar

    End Function
    ''' <summary>
    ''' Hides the given progressor. The progressor must not be Nothing, because there is no check
    ''' before Hide.
    ''' </summary>
    Public Function ProgressBarTerminate(ByVal pPro As IProgressor)

        pPro.Hide()

    End Function


    '--------------------------------------------------------------
    '--This function will drop time series tables and recreate 
    '--these time series tables
    '---when needed.
    Public Function UpdateMgrTables(ByVal sDataType As String, Optional ByVal bReset As Boolean = False, Optional ByVal pTableTS As ITable = Nothing) As Boolean
        ' The result is False only when an exception escapes AppendTSTables. The cursor is reset
        ' to the default in either case.
        Dim bUpdateTblStatus As Boolean = True
        Try
            Call AppendTSTables(sDataType, bReset, pTableTS)
        Catch ex As Exception
            bUpdateTblStatus = False
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
        Return bUpdateTblStatus
    End Function

    ''' <summary>
    ''' Resets the cursor and reports True; the L0 handler path resets the cursor and reports False.
    ''' </summary>
    Private Function UpdateMgrTablesOrg(ByVal sDataType As String) As Boolean
        On Error GoTo L0
        Dim bUpdateTblStatus As Boolean = True
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Return bUpdateTblStatus
L0:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Return False
    End Function
    ''' <summary>
    ''' Returns the full step-field set for the data type. As a side effect it creates or refills
    ''' the numbered tables that hold those steps.
    ''' </summary>
    Private Function AppendTSTables(ByVal sDataType As String,
                                    Optional ByVal bReset As Boolean = False,
                                    Optional ByVal pTableTS As ITable = Nothing) As ApFields
        Dim pApLayer As ApLayer
        Dim i As Short, k As Short, nMax As Short, cntr As Short, JJ As Short
        Dim sTableName As String, sFullName As String
        Dim pTable As ITable
        Dim fldIndex As Object
        Dim oFields As ApFields
        Dim pNewApField As ApField
        Dim pApField As ApField
        Dim bCreated As Boolean
        Try
            cntr = 1
            '----First get all time step fileds.
            AppendTSTables = GetTSApFields(sDataType, -99, -99, "")
            nMax = AppendTSTables.Count
            ShowMsg_Renamed("Processing " & nMax & " time steps....")
            System.Windows.Forms.Application.DoEvents()
            ' JJ is a Double result rounded into a Short. With 250 steps and TSTblSteps 100, 2.5 +
            ' 1 = 3.5 rounds to 4, which enables the time filter in FillTSTable. With 50 steps,
            ' 1.5 rounds to 2, so no filter is applied.
            JJ = nMax / TSTblSteps + 1

            sTableName = GetTSTableName(sDataType, "")

            ' Table names are the base name, the index header and a 1-based counter, so the first
            ' chunk goes to the name ending in 1.
            sTableName = sTableName & GetParamConst(ParameterConst.E_TSINDEXHD)
            oFields = New ApFields
            ' Each chunk's field set starts with the integer link column, so every numbered table
            ' can be joined to the layer on its own.
            pNewApField = oFields.Create(m_pLinkField.ToField, ApField.ApFieldMustExist.E_Yes,
                                         esriFieldType.esriFieldTypeInteger,
                                         m_pLinkField.ToField, m_pLinkField.ToField, 12, 0,
                                         m_pLinkField.ToField, 1)
            oFields.Add(pNewApField, pNewApField.TagName)

            For i = 1 To AppendTSTables.Count
                pApField = AppendTSTables.GetApFieldByDesc(i)
                oFields.Add(pApField, pApField.TagName)
                ' A table is emitted each time TSTblSteps step fields have been collected. With
                ' 250 steps and chunks of 100, tables 1 and 2 are written inside the loop.
                If i Mod TSTblSteps = 0 Then
                    sFullName = sTableName & cntr
                    pTable = CreateTable(sFullName, bCreated, Nothing)
                    ' When CreateTable reports bCreated as False, bReset is forced on so the table
                    ' is refilled even if it already has rows.
                    If bCreated = False And bReset = False Then
                        bReset = True
                    End If
                    If pTable Is Nothing = False Then
                        pApLayer = New ApLayer()
                        pApLayer.pTable = pTable

                        ' A table is only filled when it is empty or a reset is pending. After one
                        ' fill, bReset is cleared, so later tables are filled only when empty or
                        ' forced by their own CreateTable result.
                        If pTable.RowCount(Nothing) = 0 Or bReset Then
                            ' The field check runs against this chunk's fields before filling, so
                            ' the step columns the insert targets are present.
                            pApUtils.AllFieldsOk(pProgworkMgr.pApp, pApLayer, oFields, Nothing, "")
                            '---populate data
                            k = FillTSTable(sDataType, pTable, oFields, True, pTableTS, JJ)
                            bReset = False
                        End If
                        '----link this new table
                        oFields = New ApFields
                        ' A fresh field set is started with only the link column, ready for the
                        ' next chunk.
                        pNewApField = oFields.Create(m_pLinkField.ToField, ApField.ApFieldMustExist.E_Yes,
                                                     esriFieldType.esriFieldTypeInteger,
                                                     m_pLinkField.ToField, m_pLinkField.ToField,
                                                     12, 0, m_pLinkField.ToField, _
                                                     1)
                        oFields.Add(pNewApField, pNewApField.TagName)

                        ' An attribute index on the feature-ID column is added when none exists
                        ' yet.
                        fldIndex = pProgworkMgr.pUtils.GetFieldIndexByName(pTable, FD_FEATUREID)


                        If fldIndex Is Nothing Then
                            pProgworkMgr.pUtils.AddFieldIndex(pTable, FD_FEATUREID, "")
                        End If
                    End If
                    cntr = cntr + 1
                End If
            Next

            '----if the last table has not been filled yet, do it now.
            If oFields.Count > 1 Then
                sFullName = sTableName & cntr
                pTable = CreateTable(sFullName, bCreated, Nothing)
                If bCreated = False Then
                    bReset = True
                End If
                If pTable Is Nothing = False Then
                    pApLayer = New ApLayer()
                    pApLayer.pTable = pTable
                    pApUtils.AllFieldsOk(pProgworkMgr.pApp, pApLayer, oFields, Nothing, "")
                    If Not pTable Is Nothing Then
                        If pTable.RowCount(Nothing) = 0 Or bReset Then
                            '---populate data
                            k = FillTSTable(sDataType, pTable, oFields, bReset, pTableTS, JJ)
                            bReset = False
                        End If
                    End If
                End If

            End If
            ' A reset still pending here refills the last table opened, this time with the full
            ' step-field set rather than one chunk.
            If bReset = True Then
                k = FillTSTable(sDataType, pTable, AppendTSTables, bReset, pTableTS, JJ)
            End If
            If Not pTable Is Nothing Then
                fldIndex = pProgworkMgr.pUtils.GetFieldIndexByName(pTable, FD_FEATUREID)
                If fldIndex Is Nothing Then
                    pProgworkMgr.pUtils.AddFieldIndex(pTable, FD_FEATUREID, "")
                End If
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("AppendTSTables,-2468 " & ex.Message, False)
        End Try
        Return AppendTSTables
    End Function

    ''' <summary>
    ''' Runs the field check on the given table against the full step-field set for the data type
    ''' and returns that set, without creating or filling any table.
    ''' </summary>
    Private Function AppendTSTablesOrg(ByVal pTable As ITable, ByVal sDataType As String) As ApFields
        Dim pApLayer As ApLayer

        AppendTSTablesOrg = GetTSApFields(sDataType, -99, -99, "")
        pApLayer = New ApLayer()
        pApLayer.pTable = pTable
        pApUtils.AllFieldsOk(pProgworkMgr.pApp, pApLayer, AppendTSTablesOrg, Nothing, "")
    End Function

    Public Function UpdateTableLinkage(ByVal sTableName As String) As Boolean
        Dim pWorkspace As IWorkspace
        Dim pAttributeTable As ITable
        Dim pFeatureClass As IFeatureClass
        Dim pMemoryRelateFactory As IMemoryRelationshipClassFactory
        Dim pMemRelClass As IRelationshipClass
        Dim pDisplayRelationshipClass As IDisplayRelationshipClass
        Dim bDone As Boolean
        Dim iErrorNumber As Short
        Dim bCreated As Boolean

        pWorkspace = GetWorkSpace()
        iErrorNumber = 0
        If pWorkspace Is Nothing = False Then
            If pFeatureLayer Is Nothing = False Then
                pFeatureClass = pFeatureLayer.FeatureClass
                pAttributeTable = CreateTable(sTableName, bCreated, Nothing)
                ' A False bCreated is treated as a missing table: the user is told, and setting
                ' iErrorNumber to 1 suppresses the second, generic message at L0.
                If Not bCreated Then
                    MsgBox(sTableName & " does not exist. ")
                    iErrorNumber = 1

                    GoTo L0
                End If

                '-----Remember to join the to_fcs with the line feature class.'
                pDisplayRelationshipClass = CType(pFeatureLayer, IDisplayRelationshipClass)
                pMemoryRelateFactory = New MemoryRelationshipClassFactoryClass
                ' An in-memory one-to-one relationship is built from the layer's link field to the
                ' table's link field and shown as a left inner join on the layer.
                pMemRelClass = pMemoryRelateFactory.Open(sTableName, CType(pFeatureClass, IObjectClass), m_pLinkField.FromField, CType(pAttributeTable, IObjectClass), m_pLinkField.ToField, m_pLinkField.FromField, m_pLinkField.ToField, esriRelCardinality.esriRelCardinalityOneToOne)
                pDisplayRelationshipClass.DisplayRelationshipClass(pMemRelClass, esriJoinType.esriLeftInnerJoin)
            End If
        End If
        ' When the workspace or the layer is missing, no join is made but True is still returned.
        bDone = True

        GoTo L1
L0:
        If iErrorNumber = 0 Then
            MsgBox("From UpdateTableLinkage: " & CStr(Err.Number) & ", " & Err.Description)
        End If
        bDone = False
L1:
        UpdateTableLinkage = bDone
    End Function


    Public Function GetMaxTimeSteps(ByVal sDataType As String) As Short
        ' Errors are passed over, so a missing table or field yields -1 instead of an exception.
        On Error Resume Next

        Dim pTable As ITable
        Dim iTimeStep As Short
        Dim pCursor As ICursor

        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pQFilter As IQueryFilter
        Dim pRow As IRow
        Dim iTime As Short
        Dim iIndex As Short

        pFeatureWorkspace = pWorkspace

        pTable = pFeatureWorkspace.OpenTable("TS2FLD")
        pQFilter = New QueryFilterClass
        ' Single quotes in the type are doubled so the value stays one SQL string literal.
        pQFilter.WhereClause = TSVarIDField & "='" & Replace(sDataType, "'", "''") & "'"
        pCursor = pTable.Search(pQFilter, False)

        ' -1 is the result when no row matches. FindField on a missing row fails, and the loop
        ' never runs.
        iTimeStep = -1
        pRow = pCursor.NextRow
        iIndex = pRow.Fields.FindField("TIMEINDEX")
        While Not pRow Is Nothing
            iTime = CShort(pRow.Value(iIndex))

            ' Keeps the largest TIMEINDEX seen and reports the running maximum through the
            ' progress manager.
            If iTime > iTimeStep Then iTimeStep = iTime

            pProgworkMgr.SetMsg("Max Time Step: " & iTimeStep)

            pRow = pCursor.NextRow
        End While

        If Not pCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        If Not pQFilter Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
            pQFilter = Nothing
        End If

        GetMaxTimeSteps = iTimeStep
    End Function


    '--------------------------------------------------------------
    'Return the layer name based on its data type
    '--------------------------------------------------------------
    Public Function GetTSTableName(ByVal sDataType As String, Optional ByVal sHeader As String = "") _
    As String
        Dim pFeatureClass As IFeatureClass

        ' The default header is used only when the layer has no feature class. pFeatureLayer
        ' itself must be set.
        If sHeader = "" Then
            sHeader = "TSTBL"
        End If
        pFeatureClass = pFeatureLayer.FeatureClass
        If pFeatureClass Is Nothing Then
            GetTSTableName = sHeader & Trim(sDataType)
        Else
            ' With a feature class, the name is "TS", then the layer's base alias name, then the
            ' trimmed data type, and sHeader is ignored.
            GetTSTableName = "TS" & pApUtils.GetLayerBaseName(pFeatureClass.AliasName) & Trim(sDataType)
        End If
    End Function
    Public Sub doHelp()
        Try
            If sHelpFileName <> "" Then
                ' A .HLP file is opened with a WinHelp partial-key search. Any other file is
                ' opened from the application path with the topic.
                If InStr(UCase(sHelpFileName), ".HLP") > 0 Then
                    Call WinHelpSearch(pProgworkMgr.pApp.hWnd, sHelpFileName, HELP_PARTIALKEY, sHelpTopic)
                Else
                    ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & sHelpFileName, sHelpTopic, "")
                End If
            Else
                ' Without a help file, the topic text, or a default caption, is shown in a message
                ' box. All errors are swallowed.
                If sHelpTopic <> "" Then
                    MsgBox(sHelpTopic)
                Else
                    MsgBox("Time Series Display.")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    '---------------------------------------------
    'Loading Time Series Type ID into combo box
    '---------------------------------------------
    Public Function LoadUniqueTSTypeIDToCbo(ByVal cboTSTypeID As System.Windows.Forms.ComboBox,
                                            ByVal bLoading As Boolean,
                                            Optional ByVal TSTable As String = "",
                                            Optional ByVal tsTypeIDFieldIn As String = "",
                                            Optional ByVal pWKS As IWorkspace = Nothing) As Boolean
        Dim pCursor As ICursor, pRow As IRow
        Dim rowidx As Short
        Dim TSTypeIDV As String
        Dim tsTypeIDIndex As String
        Dim tsTypeID2Varname As ITable, tsTypeIDVarnameIndex As Short
        Dim tsTypeIDVarName As String
        Dim TSTypeIDValue As VarID
        bLoading = True
        Dim bUnique As Boolean = True
        Try

            bUnique = True

            If TSTable = "" Then
                TSTable = LinkField.ToTable
            End If
            If tsTypeIDFieldIn = "" Then
                tsTypeIDFieldIn = TSVarIDField
            End If
            If pWKS Is Nothing Then pWKS = GetWorkSpace()
            ' Types come from the VariableDefinition table of the given workspace, or the default
            ' workspace when none is given.
            tsTypeID2Varname = pProgworkMgr.pUtils.OpenTable(pWKS, "VariableDefinition", "")

            tsTypeIDVarnameIndex = tsTypeID2Varname.Fields.FindField(FD_TSVARID_DEFVARTABLE)
            tsTypeIDIndex = tsTypeID2Varname.FindField(FD_TSVARNAME)

            pCursor = tsTypeID2Varname.Search(Nothing, False)
            pRow = pCursor.NextRow
            Dim nId As Integer
            cboTSTypeID.Items.Clear()
            While Not pRow Is Nothing
                TSTypeIDV = "" & pRow.Value(tsTypeIDVarnameIndex)

                If TSTypeIDV <> "" Then
                    ' Rows whose ID is empty or not an integer are skipped. Each kept row shows
                    ' its variable name, or the raw ID when the name is blank.
                    If Integer.TryParse(TSTypeIDV, nId) = True Then
                        TSTypeIDValue = New VarID
                        TSTypeIDValue.value = nId
                        tsTypeIDVarName = "" & pRow.Value(tsTypeIDIndex)
                        If tsTypeIDVarName <> "" Then
                            TSTypeIDValue.text = tsTypeIDVarName
                        Else
                            TSTypeIDValue.text = TSTypeIDV
                        End If
                        cboTSTypeID.Items.Add(TSTypeIDValue)
                        rowidx = rowidx + 1
                    End If
                End If

                pRow = pCursor.NextRow
            End While
            bLoading = False
            If cboTSTypeID.Items.Count > 0 Then
                ' The first item is selected when any were loaded. Only an exception makes the
                ' result False, and the cursor is released either way.
                cboTSTypeID.SelectedIndex = 0
            End If
            Return True
        Catch ex As Exception
            ApConfigBasic.write2Log("LoadingUniqueTSTypeIDToCbo,-2833 " & ex.Message, False)
            Return False
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function
    '------------------------------------------------------------------
    'given a workspace. Select all records where the TSTypeID=TSTypeIDV
    '------------------------------------------------------------------
    Public Function GetUniqueTimeStepsFGDB(ByVal TSTypeIDV As String, ByVal pTable As ITable, _
    ByVal pWorkspace As IWorkspace, ByVal pProgMgr As ApProgworkMgr) As dCollection
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pQF As IQueryFilter
        Dim pTimeSteps As dCollection
        Dim col_time As Short
        Dim sTime As String
        Dim pTableTS As ITable
        ' Start ticks are recorded so the second log call can report elapsed time.
        Dim time0 As Double = System.DateTime.Now.Ticks
        Write2Log("GetUniqueTimeStepsFGDB,starts ", True, -1)
        Try
            pQF = New QueryFilterClass
            ' CInt raises for a non-numeric type, which is caught and yields Nothing.
            pQF.WhereClause = FD_TSVARID & "=" & CInt(TSTypeIDV)

            pTableTS = pProgMgr.pUtils.OpenTable(pWorkspace, "TS_STEP", "")
            If pTableTS Is Nothing Then
                pTableTS = Me.CreateTSTimeStepTBL(pWorkspace, pTable, pProgMgr, TSTypeIDV, "TS_STEP", False)
            Else
                ' TS_STEP is built by CreateTSTimeStepTBL when the table is missing or has no rows
                ' for this type, so later calls can reuse it.
                If pTableTS.RowCount(pQF) = 0 Then
                    pTableTS = Me.CreateTSTimeStepTBL(pWorkspace, pTable, pProgMgr, TSTypeIDV, "TS_STEP", False)
                End If
            End If

            If pTableTS Is Nothing = False Then
                col_time = pTableTS.Fields.FindField(FD_TSTIME)
                ' Nothing is returned when the step table could not be obtained or has no
                ' FD_TSTIME column. Otherwise the result holds each non-empty time string, keyed
                ' by itself.
                If col_time >= 0 Then

                    pCursor = pTableTS.Search(pQF, False)
                    pTimeSteps = New dCollection
                    pRow = pCursor.NextRow
                    While Not pRow Is Nothing
                        sTime = "" & pRow.Value(col_time)
                        If sTime <> "" Then
                            pTimeSteps.Add(sTime, sTime)
                        End If

                        pRow = pCursor.NextRow
                    End While
                End If
            End If
            Write2Log("GetUniqueTimeStepsFGDB,starts ", False, time0)

        Catch ex As Exception
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return pTimeSteps
    End Function

End Class
End Namespace
