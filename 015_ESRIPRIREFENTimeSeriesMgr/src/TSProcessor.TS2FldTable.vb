' Maintains a lookup table named TS2FLD that assigns each time-series variable ID and time-step
' name a TIMEINDEX, and turns its rows into link-field and field-definition collections for the
' feature layer's time-series display. FillTS2FLDTABLE rebuilds the table from the TS_STEP table
' through GetAllTimeSteps, numbering the steps in the order the cursor returns them. GetdTS2Fld
' and GetTSApFields read that numbering back to produce "TSFLD<n>" field names, and GetTSApFields
' creates and fills the table on demand first. SetField4ClassBreaksRenderer points the layer's
' class-breaks renderer at one of those fields, using value ranges from GetMaxMinMissingValues.
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.TimeSeriesMgr
Imports ESRI.ArcGIS.Display

Imports System
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Partial Public Class TSProcessor

    ''' <summary>
    ''' Suffix placed between the time-series table name and its block number when GetdTS2Fld builds
    ''' link table names.
    ''' </summary>
    Private Const TSINDEXHD As String = "TB"

    ''' <summary>
    ''' Looks for TS2FLD in the class workspace pWorkspace and creates it there if missing. Each
    ''' field definition is a "name,type,length,precision" string, with the type enum value written
    ''' as a number. Any runtime error, or a missing pWorkspace, returns Nothing.
    ''' </summary>
    Public Function CreateTS2FLDTABLE(Optional ByVal pWorkspaceIn As IWorkspace = Nothing, Optional ByVal bAlreadyExist As Boolean = False) As ITable
        Dim pTable As ITable

        On Error GoTo ErrHandler
        If Not pWorkspaceIn Is Nothing Then
            Dim pFrWS As IFeatureWorkspace = pWorkspaceIn
        Else
            Dim pFrWS As IFeatureWorkspace = pWorkspace
        End If

        ' The test is on the class workspace, not pWorkspaceIn, so passing a workspace does not
        ' get around a missing pWorkspace.
        If pWorkspace Is Nothing Then
            bAlreadyExist = False
            Exit Function
        End If
        pTable = GetpTable("TS2FLD")
        If pTable Is Nothing Then
            Dim FieldsNames As New List(Of String)
            Dim sdefinition As String = "TIMEINDEX," & ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger & ",8,0"
            FieldsNames.Add(sdefinition)

            sdefinition = TSTimeField & "," & ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString & ",50,0"
            FieldsNames.Add(sdefinition)
            sdefinition = TSVarIDField & "," & ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger & ",30,0"
            FieldsNames.Add(sdefinition)
            pTable = pApUtils.CreatepTable(pWorkspace, "TS2FLD", FieldsNames)
            bAlreadyExist = False
        Else
            bAlreadyExist = True
        End If
        Return pTable
ErrHandler:
        Return Nothing


    End Function

    ''' <summary>
    ''' Uses pWorkspaceIn when given, otherwise the class workspace. Assigning to IFeatureWorkspace
    ''' is a COM interface cast, so a workspace without that interface lands in ErrHandler and
    ''' yields Nothing.
    ''' </summary>
    Public Function GetpTable(ByVal sTableName As String, Optional ByVal pWorkspaceIn As IWorkspace = Nothing) As ITable
        On Error GoTo ErrHandler
        Dim pFrWS As IFeatureWorkspace
        If Not pWorkspaceIn Is Nothing Then
            pFrWS = pWorkspaceIn
        Else
            pFrWS = pWorkspace
        End If

        Return pApUtils.GetpTableInWorkspace(pFrWS, sTableName)
ErrHandler:
        Return Nothing

    End Function

    ''' <summary>
    ''' The lookup always goes through the class workspace, which can differ from the layer
    ''' workspace that GetWorkSpace returns.
    ''' </summary>
    Public Function GetTS2FldTable(Optional ByVal Ts2FldTableName As String = "TS2FLD") As ITable

        Return GetpTable(Ts2FldTableName)
    End Function
    ''' <summary>
    ''' Writes to the first status-bar pane and shows the bar if it is hidden. Does nothing when no
    ''' status bar is set.
    ''' </summary>
    Sub ShowMsg_Renamed(ByVal strMsg As String)
        If Not pStatusBar Is Nothing Then
            pStatusBar.Message(0) = strMsg
            If pStatusBar.Visible = False Then pStatusBar.Visible = True
        End If
    End Sub
    Public Function GetFeatureLayer() As IFeatureLayer
        Return Me.pFeatureLayer
    End Function

    ''' <summary>
    ''' Reads "MaxValue&lt;sType&gt;" and "MinValue&lt;sType&gt;" from the TimeSeriesDisplay section
    ''' of the configuration. Returns False when the two are equal, which includes both being zero.
    ''' Because of On Error Resume Next, a failed read leaves the caller's value in place.
    ''' </summary>
    Public Function GetMaxMinMissingValues(ByVal sType As String, ByRef nMaxValue As Double, ByRef nMinValue As Double, _
                                                    ByRef nMissingValue As Double, Optional ByVal nPercent As Single = 1) As Boolean
        On Error Resume Next
        nMaxValue = pProgworkMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                    "TimeSeriesDisplay", "MaxValue" & sType, "", "")
        nMinValue = pProgworkMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                    "TimeSeriesDisplay", "MinValue" & sType, "", "")

        ' And binds tighter than Or here. Equal bounds are rejected because the range width would
        ' be zero.
        If nMaxValue = 0 And nMinValue = 0 Or nMaxValue = nMinValue Then Return False
        ' The missing value sits below the range by nPercent of its width. For example, max 100,
        ' min 0 and nPercent 0.5 give 0 - 100 * 0.5 = -50, and the next line keeps whichever of
        ' -50 and nTSMissingValue is lower.
        nMissingValue = nMinValue - (nMaxValue - nMinValue) * nPercent

        nMissingValue = IIf(nMissingValue < nTSMissingValue, nMissingValue, nTSMissingValue)
        Return True
    End Function

    ''' <summary>
    ''' Reads the same configuration keys as GetMaxMinMissingValues, keyed by sTypeID.
    ''' </summary>
    Public Function GetMaxMinMissingValuesWithTableName(ByVal TableName As String, ByVal FieldName As String, _
                                                  ByVal nMaxValue As Double, ByVal nMinValue As Double, _
                                                  ByVal nMissingValue As Double, Optional ByVal nPercent As Single = 1, Optional ByVal sTypeID As String = "") As Boolean

        nMaxValue = pProgworkMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                    "TimeSeriesDisplay", "MaxValue" & sTypeID, "", "")
        nMinValue = pProgworkMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                    "TimeSeriesDisplay", "MinValue" & sTypeID, "", "")

    End Function

    ''' <summary>
    ''' Sets which attribute field drives the layer's class-breaks symbology, for example when
    ''' stepping to another time step. On Error Resume Next means any failing call is skipped and
    ''' the rest still runs.
    ''' </summary>
    Public Sub SetField4ClassBreaksRenderer(ByVal sFieldName As String, Optional ByVal nBreaks As Short = 10, _
                                                Optional ByVal pFeatureLayer As IFeatureLayer = Nothing, Optional ByVal sDataType As String = "", _
                                                Optional ByVal sTimeStep As String = "", Optional ByVal sMsg As String = "", Optional ByVal bUpdate As Boolean = False, _
                                                Optional ByVal pStartColor As IRgbColor = Nothing, Optional ByVal pEndColor As IRgbColor = Nothing)


        On Error Resume Next
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pProgworkMgr.pMxDoc
        pActiveView = pMxDoc.FocusMap
        Dim dUpRatio = getUpRatio()

        ' Falls back to the class feature layer. The sub stops without changes when neither layer
        ' is available or the layer has no feature class.
        If pFeatureLayer Is Nothing Then
            Dim pFeatureLayer1 = GetFeatureLayer()
            pFeatureLayer = pFeatureLayer1
        End If
        If pFeatureLayer Is Nothing Then Exit Sub


        Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
        If pFeatureClass Is Nothing Then Exit Sub

        Dim pShapeType As ESRI.ArcGIS.Geometry.esriGeometryType = pFeatureClass.ShapeType
        Dim pGeoFeatureLayer As IGeoFeatureLayer = pFeatureLayer
        Dim pFeatureRenderer As IFeatureRenderer = pGeoFeatureLayer.Renderer
        ' An existing class-breaks renderer is reused unless bUpdate is set: only its field and
        ' legend heading change, so its breaks and colours stay as they are.
        If TypeOf pFeatureRenderer Is IClassBreaksRenderer And Not bUpdate Then

            Dim pClassBreaksRenderer As IClassBreaksRenderer = pFeatureRenderer
            With pClassBreaksRenderer
                .Field = sFieldName
            End With
            pGeoFeatureLayer.Renderer = pClassBreaksRenderer
            Dim plegenInfo As ILegendInfo = pGeoFeatureLayer.Renderer
            If Not plegenInfo Is Nothing Then
                plegenInfo.LegendGroup(0).Heading = sMsg
            End If
            Dim pContentsView As IContentsView = pProgworkMgr.pMxDoc.CurrentContentsView
            pContentsView.Refresh(plegenInfo.LegendItem)
        Else
            ' Otherwise the renderer is rebuilt from the configured range for the data type, with
            ' percent 0.5 passed for the missing value.
            Dim nMaxValue, nMinValue, nMissingValue As Double
            GetMaxMinMissingValues(TSTypeName2ID(sDataType), nMaxValue, nMinValue, nMissingValue, 0.5)
            Call SetLayerClassBreaksRenderer(sFieldName, sMsg, nMaxValue, nMinValue, nBreaks, pFeatureLayer, True, pStartColor, pEndColor, ESRI.ArcGIS.Geometry.esriShapeType.esriShapePolygon, dUpRatio)
            pMxDoc.UpdateContents()
        End If
        ' strMsg still holds the previous call's heading here, so the old text is erased before
        ' the new trimmed message replaces it.
        If strMsg <> "" Then Call EraseText(strMsg)
        sCurrentTimeStep = sTimeStep
        strMsg = Trim(sMsg)
        pActiveView.Refresh()


    End Sub


    ''' <summary>
    ''' Returns a dCollection of TSLinkField objects, one per TS2FLD row for the given variable ID,
    ''' keyed by the time-step name. The collection links each time step to its column
    ''' "TSFLD&lt;n&gt;" in a numbered time-series table. Returns Nothing when TS2FLD is absent,
    ''' after showing a message.
    ''' </summary>
    Public Function GetdTS2Fld(ByVal sType As String) As dCollection
        '    ' generate and fill a dcollection with the time series values
        Dim ITimeStep As Integer
        Dim sValue As String

        Dim pTSTable As ITable
        Dim pRow As IRow
        Dim nType As Short
        Dim pCursor As ICursor


        Try
            pTSTable = GetTS2FldTable("TS2FLD")
            If pTSTable Is Nothing Then MsgBox("Cannot find TS2FLD") : Exit Function

            Dim pVarField As IField
            pVarField = pTSTable.Fields.Field(pTSTable.Fields.FindField(FD_TSVARID))

            Dim pQueryFilter As IQueryFilter = New QueryFilterClass
            ' The ID is quoted and its single quotes doubled only when the ID field is a text
            ' field. A numeric field gets sType inserted as is.
            If pVarField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                pQueryFilter.WhereClause = TSVarIDField & "='" & Replace(sType, "'", "''") & "'"
            Else
                pQueryFilter.WhereClause = TSVarIDField & "=" & sType
            End If
            pCursor = pTSTable.Search(pQueryFilter, False)

            Dim FromFielIndex As Integer = pCursor.Fields.FindField(TSTimeField)
            Dim TSIndexFlIndex As Integer = pCursor.Fields.FindField("TIMEINDEX")
            Dim sTSTableName As String = GetTSTableName(sType, "")
            ' Base table name plus "TB". The block number for each row is appended inside the
            ' loop.
            sTSTableName = sTSTableName & TSINDEXHD

            If FromFielIndex >= 0 And FromFielIndex >= 0 Then
                GetdTS2Fld = New dCollection
                pRow = pCursor.NextRow()

                Dim linkfield As TSLinkField
                Dim i As Short = 0
                While Not pRow Is Nothing
                    linkfield = New TSLinkField
                    i = i + 1
                    With linkfield
                        ' TIMEINDEX is converted to Short, so index values must stay within 32767.
                        .TSIndex = CType(pRow.Value(TSIndexFlIndex), Short)
                        ' GetTSTBLIndex maps the step index and TSTblSteps to the block number,
                        ' giving names of the form base & "TB" & block.
                        .TSTableName = sTSTableName & GetTSTBLIndex(.TSIndex, TSTblSteps)
                        .FromField = CType(pRow.Value(FromFielIndex), String)
                        ' For example, index 7 in table "XTB1" gives ToField "XTB1.TSFLD7".
                        .ToField = .TSTableName & ".TSFLD" & pRow.Value(TSIndexFlIndex)
                        .ToTable = TimeSeriesTableName
                    End With

                    GetdTS2Fld.Add(linkfield, linkfield.FromField)
                    pRow = pCursor.NextRow()
                End While
            End If
        Catch ex As Exception
            ' Errors are logged only when bit 1 of ProgDebugLevel is set. The caller then gets
            ' whatever collection had been built so far, or Nothing.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log("GetdTS2Fld,-1783 " & ex.ToString, False)

            End If

        Finally
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reverse lookup in dTSTypeName2ID: returns the name whose stored value matches the ID.
    ''' </summary>
    Public Function TSTypeID2Name(ByVal ID As String) As String


        TSTypeID2Name = dTSTypeName2ID.FindValueKey(ID)

    End Function

    ''' <summary>
    ''' Returns "" when the name is not in dTSTypeName2ID.
    ''' </summary>
    Public Function TSTypeName2ID(ByVal Name As String) As String
        TSTypeName2ID = dTSTypeName2ID.GetValueString(Name, "")
    End Function

    Public Function GetAllTSTypeIDs() As dCollection
        Return dTSTypeIDs
    End Function

    ''' <summary>
    ''' The workspace is taken from the current feature layer's feature class through IDataset.
    ''' Returns Nothing when there is no layer or the cast fails.
    ''' </summary>
    Public Function GetWorkSpace() As IWorkspace

        Try

            Dim lDTs As IDataset = GetFeatureClass()
            If Not lDTs Is Nothing Then
                GetWorkSpace = lDTs.Workspace
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetFeatureClass() As IFeatureClass

        If pFeatureLayer Is Nothing Then
            Return Nothing
        Else
            Return pFeatureLayer.FeatureClass
        End If
    End Function

    ''' <summary>
    ''' Rebuilds TS2FLD when the table had to be created or bReset is set; otherwise it leaves the
    ''' table alone and returns 0. On rebuild, every existing row is deleted, then one row is
    ''' written per (variable ID, time step), with TIMEINDEX equal to the step's position from
    ''' GetAllTimeSteps. Returns the total step count over all types, skipped duplicates included.
    ''' For example, types with 3 and 2 steps return 5.
    ''' </summary>
    Public Function FillTS2FLDTABLE(Optional ByVal bReset As Boolean = False) As Integer
        Dim pTSTable As ITable
        Dim nSteps As Integer
        Dim lTableRowCount As Integer
        Dim strValue As String
        Dim nTimeStep As Integer
        Dim qFilter As IQueryFilter
        Dim pCursor As ICursor
        Dim bEditting As Boolean
        Dim pEditor As IWorkspaceEdit


        Try

            Dim bAlreadyExist, bReload As Boolean
            pTSTable = GetTS2FldTable("TS2FLD")
            If pTSTable Is Nothing Then
                pTSTable = CreateTS2FLDTABLE(, bAlreadyExist)
                bReload = True
            Else
                If bReset Then
                    bReload = True
                End If
            End If

            If bReload Then
                ' The edit interface comes from the layer workspace; the function ends, returning
                ' 0, when there is no layer.
                pEditor = GetWorkSpace()
                If pEditor Is Nothing Then Exit Function
                lTableRowCount = pTSTable.RowCount(Nothing)
                If lTableRowCount <> 0 Then
                    pTSTable.DeleteSearchedRows(Nothing)

                End If
                Dim sType As String
                Dim sID As String
                Dim sTimestep As String

                Dim pVarField As IField
                pVarField = pTSTable.Fields.Field(pTSTable.Fields.FindField(FD_TSVARID))
                Dim strQuote As String

                If pVarField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                    strQuote = "'"
                Else
                    strQuote = ""
                End If

                ' Records whether an edit session was already open, so the Finally block only
                ' closes a session it did not find open here.
                bEditting = pApUtils.GetWorkspaceEditStatus(pEditor)
                Dim indeIndex As Integer = pTSTable.Fields.FindField("TIMEINDEX")
                Dim StrTypeIDIndex As Integer = pTSTable.Fields.FindField(TSVarIDField)
                Dim sTimeStepIndex As Integer = pTSTable.Fields.FindField(TSTimeField)
                If indeIndex >= 0 And StrTypeIDIndex >= 0 And sTimeStepIndex >= 0 Then

                    lTableRowCount = 0
                    For Each sType In dTSTypeIDs
                        ' Fills the shared dTimeSteps with keys "1" to nSteps. A result of -1 or 0
                        ' skips the type.
                        nSteps = GetAllTimeSteps(sType, dTimeSteps)
                        If nSteps > 0 Then
                            For nTimeStep = 1 To nSteps
                                sTimestep = dTimeSteps.GetValueString(CStr(nTimeStep), "")

                                qFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                                ' After the delete above, a match can only come from a time-step
                                ' name repeated within the same type. The repeat is skipped and
                                ' its index is left unused.
                                qFilter.WhereClause = TSVarIDField & "=" & strQuote & Replace(sType, "'", "''") & strQuote & " AND " & TSTimeField & "='" & Replace(sTimestep, "'", "''") & "'"
                                pCursor = pTSTable.Search(qFilter, False)
                                If pCursor.NextRow Is Nothing Then
                                    Dim sTIRow As IRow = pTSTable.CreateRow
                                    sTIRow.Value(indeIndex) = nTimeStep
                                    sTIRow.Value(StrTypeIDIndex) = sType
                                    sTIRow.Value(sTimeStepIndex) = sTimestep
                                    sTIRow.Store()
                                    ' The count is cumulative across types: with a first type of 3
                                    ' steps, the second type's steps report 4 and 5.
                                    Call ShowMsg_Renamed(CStr(lTableRowCount + nTimeStep) & " time steps added for " & sType)
                                Else
                                    Call ShowMsg_Renamed(nTimeStep & " features skipped for type: " & sType & " Time:" & sTimestep)
                                End If
                                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                pCursor = Nothing

                            Next
                            lTableRowCount = lTableRowCount + nSteps
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure is shown in a message box, and the rows counted up to that point are
            ' returned.
            MsgBox(ex.ToString)

        Finally
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Saves and closes the edit session when the workspace was not being edited at the
            ' earlier check.
            If Not bEditting Then
                If Not pEditor Is Nothing Then
                    If (pEditor.IsBeingEdited) Then
                        pEditor.StopEditOperation()
                        pEditor.StopEditing(True)
                    End If
                End If
            End If
        End Try

        Return lTableRowCount
    End Function

    ''' <summary>
    ''' Opens sTableName in pWorkspaceIn, or in the layer workspace when none is given, and creates
    ''' it with no field definitions if absent. bExist reports whether it was found, and the status
    ''' bar shows the elapsed time computed from the start ticks.
    ''' </summary>
    Public Function CreateTable(ByVal sTableName As String, ByRef bExist As Boolean, Optional ByVal pWorkspaceIn As IWorkspace = Nothing) As ITable
        Dim st, en As Date, ts As Long

        st = Now : ts = st.Ticks
        If pWorkspaceIn Is Nothing Then pWorkspaceIn = GetWorkSpace()

        CreateTable = pApUtils.GetpTableInWorkspace(pWorkspaceIn, sTableName)
        If CreateTable Is Nothing Then
            CreateTable = pApUtils.CreatepTable(pWorkspaceIn, sTableName, Nothing)
            bExist = False
        Else
            bExist = True
        End If
        ShowMsg_Renamed(sTableName & " is created. Exist=" & bExist & " ds=" & ApConfigBasic.GetDS(ts, -1, 10000000))

    End Function

    ''' <summary>
    ''' Builds an ApFields set of double fields (length 12, scale 4) named "TSFLD&lt;n&gt;", one per
    ''' TS2FLD row for sType, where the data name is the time-step text. -99 in FromFieldIndex or
    ''' ToFieldIndex means that end of the TIMEINDEX range is open.
    ''' </summary>
    Public Function GetTSApFields(ByVal sType As String, Optional ByVal FromFieldIndex As Integer = -99, _
                                                Optional ByVal ToFieldIndex As Integer = -99, Optional ByVal TS2FLD As String = "") As ApFields
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pField As ApField
        Dim sFieldName, sDataName As String

        If TS2FLD = "" Then TS2FLD = "TS2FLD"
        Dim pTSTable As ITable
        ' The table is looked up in the layer workspace, not the class workspace used by
        ' GetTS2FldTable.
        Dim pLayerWorkspace As IWorkspace = GetWorkSpace()
        Try

            If Not pLayerWorkspace Is Nothing Then
                pTSTable = pApUtils.GetpTableInWorkspace(pLayerWorkspace, TS2FLD)
                Dim bExist As Boolean = True
                If pTSTable Is Nothing Then
                    pTSTable = CreateTS2FLDTABLE(pLayerWorkspace, bExist)
                End If
                ' An empty or newly created table triggers a full rebuild before it is read.
                If Not pTSTable Is Nothing AndAlso (pTSTable.RowCount(Nothing) = 0 Or Not bExist) Then
                    FillTS2FLDTABLE(True)
                End If

                If Not pTSTable Is Nothing Then

                    Dim attFilter1, attFilter2 As String
                    Dim pVarField As IField
                    pVarField = pTSTable.Fields.Field(pTSTable.Fields.FindField(FD_TSVARID))
                    Dim strQuote As String

                    If pVarField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                        strQuote = "'"
                    Else
                        strQuote = ""
                    End If
                    attFilter1 = TSVarIDField & "=" & strQuote & Replace(sType, "'", "''") & strQuote
                    ' Both bounds are inclusive. For example, 3 and 5 add " AND TIMEINDEX>=3 AND
                    ' TIMEINDEX<=5".
                    If FromFieldIndex <> -99 Then attFilter1 = attFilter1 & " AND TIMEINDEX>=" & FromFieldIndex
                    If ToFieldIndex <> -99 Then attFilter1 = attFilter1 & " AND TIMEINDEX<=" & ToFieldIndex

                    Dim pQFilter As IQueryFilter = New QueryFilterClass
                    pQFilter.WhereClause = attFilter1
                    pCursor = pTSTable.Search(pQFilter, False)

                    pRow = pCursor.NextRow()
                    GetTSApFields = New ApFields
                    Dim TSIndexFlIndex As Integer = pCursor.Fields.FindField("TIMEINDEX")
                    Dim FromFielIndex As Integer = pCursor.Fields.FindField(TSTimeField)
                    If TSIndexFlIndex >= 0 Then
                        Dim nIndex As Short
                        While Not pRow Is Nothing

                            pField = New ApField
                            nIndex = CType(pRow.Value(TSIndexFlIndex), Short)
                            sFieldName = "TSFLD" & CStr(nIndex)
                            ' Concatenating with "" turns a null time-step value into an empty
                            ' string.
                            sDataName = "" & pRow.Value(FromFielIndex)
                            pField = GetTSApFields.Create(sDataName, ApField.ApFieldMustExist.E_Yes, _
                            esriFieldType.esriFieldTypeDouble, sFieldName, CStr(nIndex), 12, 4, sFieldName, 1)

                            GetTSApFields.Add(pField, pField.TagName)
                            pProgworkMgr.SetMsg(CStr(nIndex) & " time steps added. GetTSApFields...")
                            pRow = pCursor.NextRow()
                        End While


                    End If


                End If
            End If

        Catch ex As Exception
            ' Errors are always logged, and the partly built set (or Nothing) is returned.
            ApConfigBasic.write2Log("GetTSApFields,-2083 " & ex.Message, False)
        Finally
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces dTimeSteps with a new collection of the non-empty time-step names for sType from
    ''' TS_STEP, keyed "1", "2", ... in cursor order with no sort applied. Returns the count, 0 when
    ''' TS_STEP cannot be opened, and -1 on a query failure, which can leave the collection partly
    ''' filled.
    ''' </summary>
    Public Function GetAllTimeSteps(ByVal sType As String, ByRef dTimeSteps As dCollection) As Integer
        ' this function reads the TS_STEP table and creates a collection of time step names that matche sType
        Dim nTimeStep As Integer, column2Index As Short
        Dim sTimeStep As String

        dTimeSteps = New dCollection
        Dim pCursor As ICursor
        Dim pRow As IRow

        Try
            Dim pLayerWorkspace As IWorkspace = GetWorkSpace()
            Dim pTSSETTable As ITable = pProgworkMgr.pUtils.OpenTable(pLayerWorkspace, "TS_STEP", "")
            If Not pTSSETTable Is Nothing Then
                Dim pQueryFilter As IQueryFilter = New QueryFilterClass
                ' The ID is not quoted, so this filter relies on the ID field being numeric.
                pQueryFilter.WhereClause = FD_TSVARID & "=" & sType
                pCursor = pTSSETTable.Search(pQueryFilter, False)
                column2Index = pTSSETTable.Fields.FindField(FD_TSTIME)

                If column2Index >= 0 Then
                    nTimeStep = 0
                    pRow = pCursor.NextRow()
                    While Not pRow Is Nothing
                        ' A failure on one row is ignored, so only that row is skipped.
                        Try
                            sTimeStep = "" & pRow.Value(column2Index)
                            If sTimeStep <> "" Then
                                nTimeStep = nTimeStep + 1
                                dTimeSteps.Add(sTimeStep, CStr(nTimeStep))
                            End If

                        Catch ex As Exception
                        End Try

                        pRow = pCursor.NextRow()
                    End While

                End If
            End If
        Catch ex As Exception
            nTimeStep = -1
        Finally
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

        Return nTimeStep
    End Function
End Class
End Namespace
