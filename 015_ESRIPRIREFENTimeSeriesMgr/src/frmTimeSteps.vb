' A Windows Forms dialog that displays one time-series variable on a feature layer, one time step
' at a time, with a class-breaks renderer. Init fills the variable list. Choosing a variable loads
' its time steps from the TS_STEP table and a time-step-to-field map, dTS2Flds. Choosing a time
' step calls UpdateTSRenderer, which joins the matching time-series table to the layer and renders
' it. It can also save each step as a JPEG. A timer steps through the list to animate it. Reset
' rebuilds the helper tables and then reloads the current variable.
Option Strict Off
Option Explicit On
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Friend Class frmTimeSteps
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Number of classes for the class-breaks renderer; kept in step with cboClassCount.
    ''' </summary>
    Dim nBreaks As Short
    ''' <summary>
    ''' Class count saved when the options panel opens, so cmdCancel can put it back.
    ''' </summary>
    Dim nLastBreaks As Short
    ''' <summary>
    ''' Form heights: short hides the options panel, long shows it.
    ''' </summary>
    Const nHeightShortForm As Short = 132
    Const nHeightLongForm As Short = 185
    Dim pTSProcessor As TSProcessor
    Dim pLinkField As TSLinkField
    ''' <summary>
    ''' Passed to RenderTimeSeries by cmdUpdate; follows chkFullRange.
    ''' </summary>
    Dim bUseFullRange As Boolean
    Dim bDirty As Boolean
    Dim bAutoUpdate As Boolean
    Dim strCon As String
    ''' <summary>
    ''' While True, cboTSTypeID_SelectedIndexChanged returns at once, so filling the variable list
    ''' in Init does not load data for each item.
    ''' </summary>
    Dim bLoading As Boolean = True
    ''' <summary>
    ''' Zero-based index of the last rendered time step; Timer1_Tick moves on from here.
    ''' </summary>
    Dim iTimeStepIndex As Short

    ''' <summary>
    ''' Playback delay set from cboIntervals, which lists seconds.
    ''' </summary>
    Dim lTimeInterval As Integer      'Milliseconds
    ''' <summary>
    ''' Maps a time-step string, as shown in cboTSDateTime, to the TSLinkField that names the table
    ''' and field holding that step's values; replaced whenever a variable with time steps loads.
    ''' </summary>
    Dim dTS2Flds As dCollection
    Dim sStartColor As String
    Dim sEndColor As String
    ''' <summary>
    ''' Name of the last variable that loaded in full; used to skip a needless re-render and to
    ''' restore the selection when a load fails.
    ''' </summary>
    Dim LastTSTYPEID As String
    ''' <summary>
    ''' Time-series table given to Init; it gets field indexes there and is passed to
    ''' UpdateMgrTables.
    ''' </summary>
    Dim pTableTS As ITable

    ''' <summary>
    ''' Guards ResetTables against running twice at once.
    ''' </summary>
    Dim bResetting As Boolean

    ''' <summary>
    ''' Set when the last UpdateTSRenderer call raised an exception.
    ''' </summary>
    Dim bRenderFailed As Boolean

    ''' <summary>
    ''' Caption text "N time steps. &lt;variable&gt;", shown after the current step number.
    ''' </summary>
    Dim sCaption As String

    ''' <summary>
    ''' Returns 0 on success and 1 if any exception reaches the outer handler, which also shows it
    ''' in a message box. Must run before the form is used, because every handler relies on
    ''' pTSProcessor.
    ''' </summary>
    Public Function Init(ByRef pTSProcessorIn As TSProcessor, ByRef dParams As ApFramework.dCollection, ByRef pTableTSIn As ITable) As Short
        Dim lDTStart As Long
        Dim sMsg As String
        Dim iTSTypeID As String
        Try
            lDTStart = System.DateTime.Now.Ticks
            bResetting = False
            Me.pTSProcessor = pTSProcessorIn
            With pTSProcessor.ProgworkMgr
                pTSProcessor.ProgworkMgr.SetMsg("Initiating TSProcessor ....")
                pLinkField = pTSProcessor.LinkField
                pTableTS = pTableTSIn

                Dim lTime As Long
                pTSProcessorIn.Write2Log("IsFGDB=" & pTSProcessorIn.ISFGDB, False, -1)
                Try
                    ' Adds indexes on FEATUREID, VARID and TSTIME only when FEATUREID has none, so
                    ' later opens skip the slow step. Any error is swallowed, so a table that
                    ' cannot be indexed still opens.
                    If .pUtils.GetFieldIndexByName(pTableTS, "FEATUREID") Is Nothing Then
                        lTime = System.DateTime.Now.Ticks
                        pTSProcessor.ProgworkMgr.SetMsg("Add index to FEATUREID field...")
                        ' DoEvents lets the progress message show before the blocking index build.
                        System.Windows.Forms.Application.DoEvents()
                        .pUtils.AddFieldIndex(pTableTS, "FEATUREID", "")

                        pTSProcessor.ProgworkMgr.SetMsg("Add index to VARID field...")
                        System.Windows.Forms.Application.DoEvents()
                        pTSProcessorIn.Write2Log("Index ApConfigTSMgr.FD_FEATUREID", False, lTime)

                        lTime = System.DateTime.Now.Ticks
                        .pUtils.AddFieldIndex(pTableTS, "VARID", "")
                        pTSProcessorIn.Write2Log("Index ApConfigTSMgr.FD_TSVARID", False, lTime)

                        lTime = System.DateTime.Now.Ticks
                        pTSProcessor.ProgworkMgr.SetMsg("Add index to TSTIME field...")
                        System.Windows.Forms.Application.DoEvents()
                        .pUtils.AddFieldIndex(pTableTS, "TSTIME", "")
                        pTSProcessorIn.Write2Log("Index ApConfigTSMgr.FD_TSTIME", False, lTime)
                    End If
                Catch ex As Exception

                End Try

                cboClassCount.Items.Clear()
                ' Class counts 2 through 50; index 11 selects "13", and the SelectedIndexChanged
                ' handler sets nBreaks to 13.
                For i As Short = 2 To 50
                    cboClassCount.Items.Add(CStr(i))
                Next i
                cboClassCount.SelectedIndex = 11
                ' Checking and then unchecking fires each CheckStateChanged handler. Both boxes
                ' end unchecked, so bUseFullRange starts False whatever the designer set.
                chkFullRange.CheckState = System.Windows.Forms.CheckState.Checked
                chkAuto.CheckState = System.Windows.Forms.CheckState.Checked
                chkFullRange.CheckState = System.Windows.Forms.CheckState.Unchecked
                chkAuto.CheckState = System.Windows.Forms.CheckState.Unchecked

                pTSProcessor.ProgworkMgr.SetMsg("ISFGDB: " & pTSProcessorIn.ISFGDB)
                System.Windows.Forms.Application.DoEvents()

                bLoading = True
                ' Adds only type IDs whose name is not empty, so list positions need not match
                ' dTSTypeIDs order.
                For Each iTSTypeID In pTSProcessor.dTSTypeIDs.ReturnKeys
                    sMsg = pTSProcessor.TSTypeID2Name(iTSTypeID)
                    If sMsg <> "" Then cboTSTypeID.Items.Add(sMsg)
                Next
                bLoading = False

                ' Runs after bLoading is cleared, so selecting the first variable loads its time
                ' steps straight away.
                If cboTSTypeID.Items.Count > 0 Then cboTSTypeID.SelectedIndex = 0
                iTimeStepIndex = 0

                chkShowText.CheckState = IIf(pTSProcessor.ShowMsgText = True, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked)

                Init = 0
                pTSProcessorIn.Write2Log("FormDispTime.init()", False, lDTStart)
                pTSProcessorIn.Write2Log("iDebug=" & pTSProcessorIn.iDebug, False, -1)

            End With
        Catch ex As Exception
            MsgBox("From frmTimeSteps.init: " & ex.ToString)
            Init = 1
        Finally

        End Try
    End Function

    Private Sub cboClassCount_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboClassCount.SelectedIndexChanged
        ' The combo holds only numeric strings, so CShort cannot fail here.
        nBreaks = CShort(cboClassCount.Text)
        bDirty = True
    End Sub
    Private Sub cboIntervals_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboIntervals.SelectedIndexChanged
        ' Seconds to milliseconds, e.g. "2" gives 2000; used as Timer1.Interval when playback
        ' starts.
        lTimeInterval = CInt(1000 * CDbl(cboIntervals.Text)) ''milliseconds
    End Sub
    Private Sub cboTSDateTime_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cboTSDateTime.MouseUp
        ' Only a right click sorts the list; other buttons do nothing.
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub

        Dim iTotal As Integer
        Dim lDTStart As Long
        Dim sDateTime() As String
        Dim indexes() As Integer
        Dim j As Integer
        Dim sMsg As String = ""
        Dim a As MsgBoxResult

        lDTStart = System.DateTime.Now.Ticks  ' Get the tick count at start of procedure.

        iTotal = cboTSDateTime.Items.Count

        a = MsgBox("Please confirm to sort " & CStr(iTotal) & " datetime values.", MsgBoxStyle.OkCancel, "Display Time Series.")
        If a = MsgBoxResult.Ok Then
            Try
                lDTStart = System.DateTime.Now.Ticks  ' Get the tick count at start of procedure.
                ' Sorts the index array by the date values, then rebuilds the list in that order.
                ' An empty list gives empty arrays, and nothing is selected afterwards.
                ReDim sDateTime(iTotal - 1)
                ReDim indexes(iTotal - 1)
                For j = 0 To iTotal - 1
                    indexes(j) = j
                    sDateTime(j) = CStr(cboTSDateTime.Items.Item(j))
                Next j

                ApConfigBasic.SortByValueDate(sDateTime, indexes, 1)
                cboTSDateTime.Items.Clear()
                For j = 0 To iTotal - 1
                    cboTSDateTime.Items.Add(sDateTime(indexes(j)))
                Next j

                ' Selecting the first sorted step fires SelectedIndexChanged, which renders it.
                If cboTSDateTime.Items.Count > 0 Then cboTSDateTime.SelectedIndex = 0

                sMsg = "Sorting completed."
            Catch ex As Exception
                sMsg = ex.ToString
            Finally
                ' Elapsed time is reported whether sorting worked or not; the tick difference is
                ' divided by 10,000,000 ticks per second.
                sMsg = sMsg & vbCrLf & "dt=" & ApConfigBasic.GetDSMsg(lDTStart, -1, 10000000, "0.00", "s")
                MsgBox(sMsg, , "Time Series Display")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Renders the selected step and, when Save is checked and rendering succeeded, writes it as a JPEG. On Error Resume
    ''' Next lets a failed step skip to the next statement, so animation keeps running.
    ''' </summary>
    Private Sub cboTSDateTime_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSDateTime.SelectedIndexChanged
        On Error Resume Next
        Dim s As String
        Dim sPath As String
        Dim bExist As Boolean
        Dim sImageFolder As String = "Images\"
        Dim sLayerName As String
        Dim sIndex As String
        Dim iResol As Short = 85
        Dim sRes As String
        UpdateTSRenderer(False)
        ' Shows a one-based position, e.g. index 0 of 24 steps gives "1 of 24 time steps.
        ' <variable>".
        Me.Text = CStr(cboTSDateTime.SelectedIndex + 1) & " of " & sCaption

        If chkSave.CheckState = CheckState.Checked AndAlso Not bRenderFailed Then
            sLayerName = GetLayerName()
            ' Resolution comes from the TimeSeriesDisplay settings. A value that is not numeric
            ' keeps 85, and any value outside 5 to 200, e.g. 300, is reset to 85.
            sRes = pTSProcessor.pProgworkMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                        "TimeSeriesDisplay", "Resolution", "", "")
            If IsNumeric(sRes) Then
                iResol = CShort(sRes)
            End If
            If iResol > 200 Or iResol < 5 Then
                iResol = 85
            End If
            ' Images go in an Images folder beside the map document and are created on demand.
            sPath = pTSProcessor.pProgworkMgr.pUtils.GetMxdPath(pTSProcessor.pProgworkMgr.pApp)
            sPath = pTSProcessor.pProgworkMgr.pUtils.pUtilsSup.GetPathNameWithBackSlash(sPath)
            sPath = sPath & sImageFolder & "\"
            pTSProcessor.pProgworkMgr.pUtils.MakeSureDirectoryExist(sPath, bExist)
            ' File name is the layer alias plus the zero-based step padded to three digits, e.g.
            ' layer "Rivers" at index 4 gives "Rivers004.jpg".
            sIndex = GetIndexString(CShort(cboTSDateTime.SelectedIndex), 3, "0")
            sPath = sPath & sLayerName & sIndex & ".jpg"
            pTSProcessor.Save2Jepg(sPath, iResol)
        End If
    End Sub
    ''' <summary>
    ''' Left-pads i with s to iLen characters, e.g. 7 gives "007" and 12 gives "012". A number
    ''' already iLen or more digits long, such as 1234, comes back as it is.
    ''' </summary>
    Function GetIndexString(ByRef i As Short, Optional ByRef iLen As Short = 3, Optional ByRef s As String = "0") As String
        Dim sIndex As String = 1
        Try
            sIndex = CStr(i)
            Dim iStrLen As Short = Len(sIndex)
            If iStrLen < iLen Then
                Dim k As Short
                For k = 0 To iLen - iStrLen - 1
                    ' GetIndexString starts as Nothing, and concatenating Nothing gives an empty
                    ' string, so the first pass yields s.
                    GetIndexString = GetIndexString & s
                Next
            End If
            GetIndexString = GetIndexString & sIndex
        Catch ex As Exception
            ' If the padding fails, the plain number is returned.
            GetIndexString = sIndex
        End Try

    End Function

    ''' <summary>
    ''' Names saved images after the feature class alias, or "IMG" if the class cannot be read.
    ''' </summary>
    Private Function GetLayerName() As String
        Try
            Dim pFeatClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFeatClass = pTSProcessor.GetFeatureClass
            GetLayerName = pFeatClass.AliasName
        Catch ex As Exception
            GetLayerName = "IMG"
        End Try
    End Function
    ''' <summary>
    ''' Renders the time step selected in cboTSDateTime. bUpdate is passed on to
    ''' SetField4ClassBreaksRenderer. Any exception is swallowed and sets bRenderFailed, which stops
    ''' the JPEG save for that step.
    ''' </summary>
    Private Sub UpdateTSRenderer(ByRef bUpdate As Boolean)

        Try
            bRenderFailed = False
            Dim bImage As Boolean
            Dim iR, iG, iB, iR_End, iG_End, iB_End As Short
            Dim pStartColor, pEndColor As ESRI.ArcGIS.Display.IRgbColor
            Dim sTSField As String
            Dim pLinkTSField As TSLinkField
            Dim sLayerName As String
            ' Ramp colors come from the two color labels, so a change through SetColor takes
            ' effect on the next render.
            With lblStartColor.BackColor
                iR = .R
                iG = .G
                iB = .B
            End With

            pStartColor = pTSProcessor.ProgworkMgr.pUtils.GetRGBColor(iR, iG, iB)
            With lblEndColor.BackColor
                iR_End = .R
                iG_End = .G
                iB_End = .B
            End With
            pEndColor = pTSProcessor.ProgworkMgr.pUtils.GetRGBColor(iR_End, iG_End, iB_End)

            ' Nothing is rendered until a variable has loaded its time-step map.
            If (dTS2Flds Is Nothing) Then Exit Sub
            If dTS2Flds.Count <= 0 Then Exit Sub


            'Check if the table is joined, if not join table
            Dim pFeatureLayer As IFeatureLayer
            Dim pDisplayTable As IDisplayTable
            Dim pRelCls As IRelationshipClass
            Dim pRelTable As ITable
            Dim pDataset As IDataset
            pFeatureLayer = pTSProcessor.GetFeatureLayer()
            pDisplayTable = pFeatureLayer

            ' The map is keyed by the displayed step text, so the step must be one stored in
            ' dTS2Flds.
            pLinkTSField = dTS2Flds.GetValue(cboTSDateTime.Text)
            If pLinkTSField Is Nothing Then
                Exit Sub
            End If
            sTSField = pLinkTSField.ToField

            ' Joins the step's time-series table only when its value field is not yet on the
            ' layer. The join is an in-memory one-to-one relationship on the link fields. A left
            ' outer join keeps features that have no matching row.
            If CShort(pDisplayTable.DisplayTable.Fields.FindField(sTSField)) < 0 Then
                Dim pDispRC As ESRI.ArcGIS.Carto.IDisplayRelationshipClass
                pDispRC = pFeatureLayer
                pDataset = pFeatureLayer.FeatureClass
                pRelTable = pTSProcessor.pProgworkMgr.pUtils.OpenTable(pDataset.Workspace, pLinkTSField.TSTableName, "")

                pRelCls = New ESRI.ArcGIS.Geodatabase.MemoryRelationshipClassFactoryClass().Open(pLinkTSField.TSTableName, _
                            pFeatureLayer.FeatureClass, pTSProcessor.LinkField.FromField, pRelTable, pTSProcessor.LinkField.ToField, _
                            pLinkTSField.FromField, pLinkTSField.ToField, esriRelCardinality.esriRelCardinalityOneToOne)

                pDispRC.DisplayRelationshipClass(pRelCls, esriJoinType.esriLeftOuterJoin)
            End If
            sLayerName = "Data: " & cboTSTypeID.Text & " TimeStep:" & cboTSDateTime.Text
            pTSProcessor.SetField4ClassBreaksRenderer(pLinkTSField.ToField, nBreaks, _
                        pTSProcessor.GetFeatureLayer(), cboTSTypeID.Text, cboTSDateTime.Text, sLayerName, bUpdate, pStartColor, pEndColor)
            ' Recording the index here lets playback carry on from a step picked by hand.
            iTimeStepIndex = CShort(cboTSDateTime.SelectedIndex)
        Catch
            bRenderFailed = True

        Finally
            ' Runs on every path, so a failed render still clears the wait cursor.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        End Try

    End Sub
    ''' <summary>
    ''' Loads a variable: finds or builds its TS_STEP rows, fills cboTSDateTime with its time steps,
    ''' refreshes the manager tables and renders. If UpdateMgrTables reports failure, the Finally
    ''' block puts back the previous variable.
    ''' </summary>
    Private Sub cboTSTypeID_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeID.SelectedIndexChanged
        Dim a As String
        Dim itemCount As Integer
        Dim pQueryFilter As IQueryFilter
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow
        Dim iIndex As Short
        Dim bLoadTS As Boolean
        Dim bMissingOnly As Boolean
        Dim sTSID As String
        Dim pWrkSpace As IWorkspace
        Dim pTSTable As ITable
        Dim pFlds As IFields
        Dim pFld As IField
        Dim pCC As ICursor
        Try
            ' bLoadTS starts True, so early exits such as during Init or for a missing table do
            ' not undo the selection.
            bLoadTS = True
            bMissingOnly = False

            If bLoading Then
                Exit Sub
            End If

            'Get the TSID of the current TSTYPE
            bMissingOnly = True
            sTSID = pTSProcessor.TSTypeName2ID(cboTSTypeID.Text)
            ToolTip1.SetToolTip(cboTSTypeID, IIf(sTSID = "", cboTSTypeID.Text, sTSID & "," & cboTSTypeID.Text))

            pTSProcessor.ProgworkMgr.SetMsg("Current TSType: " & cboTSTypeID.Text & " Data is in FGDB:" & pTSProcessor.ISFGDB)
            System.Windows.Forms.Application.DoEvents()

            pWrkSpace = CType(pTSProcessor.pFeatureLayer.FeatureClass, IDataset).Workspace
            Dim pFWS As IFeatureWorkspace
            pFWS = pWrkSpace

            ' The time-series table is opened from the layer's own workspace, so it must live in
            ' the same database.
            pTSTable = pTSProcessor.pProgworkMgr.pUtils.OpenTable(pWrkSpace, pLinkField.ToTable, "")
            If pTSTable Is Nothing Then
                MsgBox("TimeSeries table " & pLinkField.ToTable & " must be located in the same database as the input display layer.", , "Display Time Series")
                Exit Sub    ''It has to be something wrong at this location
            End If

            EnableButtons(False)
            pQueryFilter = New QueryFilter
            ' The ID is placed unquoted in the where clause, so it must be numeric.
            pQueryFilter.WhereClause = pTSProcessor.TSVarIDField & "=" & sTSID

            Dim pTS As ITable
            Dim iCounter As Integer
            'Need to refresh the unique time step list. Open TS_Step First
            pTS = pTSProcessor.pProgworkMgr.pUtils.OpenTable(pWrkSpace, "TS_STEP", "")
            pTSProcessor.ShowMsg_Renamed("Opening TS_STEP")
            ' TS_STEP is built for this variable when the table is missing or has no rows for it.
            If pTS Is Nothing Then
                pTS = pTSProcessor.CreateTSTimeStepTBL(pWrkSpace, pTSTable, pTSProcessor.pProgworkMgr, CInt(sTSID), "TS_STEP", False)
            Else
                If pTS.RowCount(pQueryFilter) = 0 Then
                    pTS = pTSProcessor.CreateTSTimeStepTBL(pWrkSpace, pTSTable, pTSProcessor.pProgworkMgr, CInt(sTSID), "TS_STEP", False)
                End If
            End If

            Dim pMax, pMin, pMissing As Double
            pTSProcessor.GetMaxMinMissingValues(sTSID, pMin, pMax, pMissing, 1.0F)
            ' If the stored range is empty, e.g. min = max = 0, it is recomputed from the
            ' time-series table in the geodatabase.
            If (pMin = 0 And pMax = 0) Or (pMin = pMax) Then
                bMissingOnly = pTSProcessor.getMaxMinValuesGDB(pWrkSpace, pTSTable, pTSProcessor.pProgworkMgr, CInt(sTSID), pMin, pMax)
            End If

            iIndex = CShort(pTS.Fields.FindField("TSTIME"))
            pQueryFilter.WhereClause = pTSProcessor.TSVarIDField & " = " & sTSID
            pCursor = pTS.Search(pQueryFilter, False)

            pRow = pCursor.NextRow
            cboTSDateTime.Items.Clear()
            Do Until pRow Is Nothing
                System.Windows.Forms.Application.DoEvents()
                ' Prefixing "" turns a null TSTIME into an empty string; such rows are skipped and
                ' not counted.
                a = "" & pRow.Value(iIndex)
                If Not a = "" Then
                    cboTSDateTime.Items.Add(a)
                    iCounter = iCounter + 1
                End If
                pRow = pCursor.NextRow
            Loop
            sCaption = CStr(iCounter) & " time steps. " & cboTSTypeID.Text
            Me.Text = sCaption

            pTSProcessor.ProgworkMgr.SetMsg("Done with getting unique time steps..")


            bLoadTS = pTSProcessor.UpdateMgrTables(sTSID, False, pTableTS)

            ' Exiting here leaves bLoadTS False, so Finally reverts the variable combo.
            If bLoadTS = False Then Exit Sub

            ' dTS2Flds must be set before SelectedIndex, because the selection fires a render that
            ' looks up the step in it.
            If cboTSDateTime.Items.Count > 0 Then
                dTS2Flds = pTSProcessor.GetdTS2Fld(sTSID)
                cboTSDateTime.SelectedIndex = 0
            End If
            EnableButtons(True)
            cmdAuto.Enabled = True

            EnableButtons(True)
            cmdAuto.Enabled = True
            ' The step selection above has already rendered with bUpdate False; a full update runs
            ' only when the variable differs from the last one loaded.
            If Not LastTSTYPEID = cboTSTypeID.Text Then
                UpdateTSRenderer(True)
            End If
            LastTSTYPEID = cboTSTypeID.Text
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        Catch ex As Exception
            MsgBox(ex.ToString, , "Display Time Series")

        Finally
            ' Releasing the geodatabase cursor at once frees its COM resources without waiting for
            ' garbage collection.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If bLoadTS = False Then 'The update process is not complete
                ' Restores the last fully loaded variable, unless none has loaded yet or it is
                ' already shown.
                If (Not LastTSTYPEID = "") And (Not LastTSTYPEID = cboTSTypeID.Text) Then ApConfigG.CboSetText(cboTSTypeID, LastTSTYPEID, False, False)
            End If
            EnableButtons(True)
            cmdAuto.Enabled = True
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        End Try
    End Sub
    Private Sub chkAuto_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAuto.CheckStateChanged

    End Sub
    Private Sub chkShowText_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkShowText.CheckStateChanged
        If pTSProcessor Is Nothing Then Exit Sub
        ' Ignored before Init has set the processor.
        pTSProcessor.ShowMsgText = (chkShowText.CheckState = System.Windows.Forms.CheckState.Checked)
    End Sub
    Private Sub chkFullRange_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFullRange.CheckStateChanged
        bUseFullRange = (chkFullRange.CheckState = System.Windows.Forms.CheckState.Checked)
        bDirty = True
    End Sub
    Private Sub cmdAuto_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles cmdAuto.MouseDown
        ' Button and Shift are kept from the older event form and are not read below.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        ' A right click opens the options panel and keeps the current class count for cmdCancel;
        ' if the panel is already open, nothing changes.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            If Me.Height = nHeightShortForm Then
                Me.Height = nHeightLongForm
                nLastBreaks = nBreaks
            End If
            Exit Sub
        End If
        If cboTSDateTime.Items.Count > 0 Then
            ' The caption switches between Start and Pause. While playing, step and variable
            ' selection and the Update, Close and Help buttons are disabled, so the timer's index
            ' stays valid.
            If cmdAuto.Text = "Start" Then
                cmdAuto.Text = "Pause"
                Timer1.Enabled = True
                Timer1.Interval = lTimeInterval
                EnableButtons(False)
            Else
                cmdAuto.Text = "Start"
                Timer1.Enabled = False
                EnableButtons(True)
            End If
        Else
            Dim a As MsgBoxResult
            a = MsgBox("There are no time steps associated to the selected parameter.", , "Display Time Series")
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Undoes class-count edits made in the options panel; setting the combo fires its handler,
        ' which sets nBreaks again.
        ApConfigG.CboSetText(cboClassCount, CStr(nLastBreaks), False, False)

        Me.Height = nHeightShortForm
    End Sub
    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
    Private Sub EnableButtons(ByRef bEnable As Boolean)
        cmdUpdate.Enabled = bEnable
        cmdClose.Enabled = bEnable
        cmdHelp.Enabled = bEnable
        cboTSDateTime.Enabled = bEnable
        cboTSTypeID.Enabled = bEnable
    End Sub
    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        pTSProcessor.doHelp()
    End Sub
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Me.Height = nHeightShortForm
        ' Re-renders with the current class count and colors and passes True to the renderer.
        UpdateTSRenderer(True)
    End Sub
    Private Sub cmdUpdate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUpdate.Click
        ' Any error ends the update and is reported to the user.
        On Error GoTo L0
        Select Case MsgBox("Updating is a lengthy procedure, would you like to continue ?", MsgBoxStyle.OkCancel, "Display Time Series")
            Case MsgBoxResult.Ok
                ' The class count is read from the combo, not nBreaks; bUseFullRange comes from
                ' chkFullRange.
                pTSProcessor.RenderTimeSeries(pTSProcessor.TSTypeName2ID(cboTSTypeID.Text), _
                                            cboTSDateTime.Text, CShort(cboClassCount.Text), "#", "#", bUseFullRange, bAutoUpdate)
            Case MsgBoxResult.Cancel
        End Select
        Exit Sub
L0:
        MsgBox("The update did not finish: " & Err.Description, , "Display Time Series")

    End Sub

    Private Sub frmTimeSteps_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Escape (27) asks the user whether to set CancelAction on the processor. The key
        ' character is written back unchanged.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = 27 Then
            Select Case MsgBox("Would you like to cancel the current operation ?", MsgBoxStyle.YesNo, "Display Time Series")
                Case MsgBoxResult.Yes
                    pTSProcessor.CancelAction = True
                Case MsgBoxResult.No

            End Select
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub frmTimeSteps_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim iStepInterval As Short
        cboIntervals.Items.Clear()
        chkSave.CheckState = System.Windows.Forms.CheckState.Unchecked
        ' Playback delays of 1 to 60 seconds; index 0 gives a 1-second interval.
        For iStepInterval = 1 To 60
            cboIntervals.Items.Add(CStr(iStepInterval))
        Next iStepInterval
        cboIntervals.SelectedIndex = 0
        chkShowText.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.Height = nHeightShortForm

        ' Colors are stored per assembly as OLE color integers. A missing or non-numeric value
        ' falls back to blue for the start and red for the end.
        sStartColor = GetSetting(My.Application.Info.AssemblyName, "COLORSETTINGS", "STARTCOLOR", "")
        sEndColor = GetSetting(My.Application.Info.AssemblyName, "COLORSETTINGS", "ENDCOLOR", "")
        If IsNumeric(sStartColor) Then
            lblStartColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(sStartColor))
        Else
            lblStartColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(0, 0, 255))
        End If
        If IsNumeric(sEndColor) Then
            lblEndColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(sEndColor))
        Else
            lblEndColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(255, 0, 0))
        End If
    End Sub
    Private Sub frmTimeSteps_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        ' Closing is refused while a wait cursor shows, so a long operation is not cut off by
        ' closing the form.
        If Me.Cursor Is System.Windows.Forms.Cursors.WaitCursor Or System.Windows.Forms.Cursor.Current.Equals(System.Windows.Forms.Cursors.WaitCursor) Then
            Cancel = True
        End If
        eventArgs.Cancel = Cancel
    End Sub

    Private Sub frmTimeSteps_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Saves the ramp colors in the OLE format that the Load handler reads back.
        SaveSetting(My.Application.Info.AssemblyName, "COLORSETTINGS", "STARTCOLOR", CStr(System.Drawing.ColorTranslator.ToOle(lblStartColor.BackColor)))
        SaveSetting(My.Application.Info.AssemblyName, "COLORSETTINGS", "ENDCOLOR", CStr(System.Drawing.ColorTranslator.ToOle(lblEndColor.BackColor)))
    End Sub

    Private Sub lblEndColor_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblEndColor.DoubleClick
        SetColor(lblEndColor)
    End Sub

    Private Sub lblStartColor_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblStartColor.DoubleClick
        SetColor(lblStartColor)
    End Sub
    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        ' Wraps to the first step after the last, e.g. with 5 steps index 4 goes to 0. Setting
        ' SelectedIndex fires the render; with one step the index does not change, so no event
        ' fires.
        If iTimeStepIndex >= cboTSDateTime.Items.Count - 1 Then
            iTimeStepIndex = 0
        Else
            iTimeStepIndex = iTimeStepIndex + 1
        End If
        cboTSDateTime.SelectedIndex = iTimeStepIndex
    End Sub
    Private Sub SetColor(ByRef lblCtrl As System.Windows.Forms.Label)
        ' Opens the dialog on the current color; the label keeps its color when the dialog returns
        ' it unchanged.
        CommonDialog1Color.Color = lblCtrl.BackColor
        CommonDialog1Color.ShowDialog()
        lblCtrl.BackColor = CommonDialog1Color.Color
    End Sub

    Private Sub cmdReset_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdReset.MouseUp
        Dim kbd As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Try
            ' A plain right click does nothing. Right click with Shift and Ctrl deletes and
            ' rebuilds the helper tables; any other button only empties TS_STEP.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                kbd = New Microsoft.VisualBasic.Devices.Keyboard
                If kbd.ShiftKeyDown And kbd.CtrlKeyDown Then ResetTables(True)
                kbd = Nothing
            Else
                ResetTables(False)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not kbd Is Nothing Then
                kbd = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the helper tables. A full reset deletes TS_STEP and TS2FLD with the Delete
    ''' geoprocessing tool; a partial reset only empties TS_STEP. Both then refill TS2FLD, drop the
    ''' indexed time-series tables of the current variable and reload it.
    ''' </summary>
    Private Sub ResetTables(ByVal bDeleteTable As Boolean)
        Dim pTable As ITable
        Dim sTable As String
        Dim sTSTblName As String
        Dim iTSID As String
        Dim pDS As IDataset
        Dim lDTStart As Long
        lDTStart = System.DateTime.Now.Ticks
        ' bResetting is cleared on both the success and the exception path, so a failed reset does
        ' not block later ones.
        If bResetting Then
            MsgBox("Another resetting process is running...", , "Display Time Series")  'It may be better not come to here at all. Just make sure Reset cancel everything before returning to parent form.
            Exit Sub
        Else
            bResetting = True
        End If
        Try
            Dim pWorkspace As IWorkspace
            Dim pGP As ESRI.ArcGIS.Geoprocessor.Geoprocessor
            Dim pParamVariant As ESRI.ArcGIS.esriSystem.IVariantArray
            Dim pFPath As String
            Dim pCom As Object

            pWorkspace = pTSProcessor.GetWorkSpace()

            'The full reset deletes the TS_STEP and TS2FLD tables; the primary reset only empties TS_STEP.
            If bDeleteTable Then
                pGP = New ESRI.ArcGIS.Geoprocessor.Geoprocessor
                pParamVariant = New ESRI.ArcGIS.esriSystem.VarArray
                pFPath = pWorkspace.PathName
                ' Tool inputs are full paths, so the workspace path gets a trailing backslash
                ' first.
                pFPath = IIf(pFPath.EndsWith("\"), pFPath, pFPath & "\")
                sTable = pFPath & "TS_STEP"
                pParamVariant.Add(sTable)
                pCom = pGP.Execute("Delete_management", pParamVariant, Nothing)

                pParamVariant = New ESRI.ArcGIS.esriSystem.VarArray
                sTable = pFPath & "TS2FLD"
                pParamVariant.Add(sTable)
                pCom = pGP.Execute("Delete_management", pParamVariant, Nothing)
            Else
                If Not pTSProcessor.pProgworkMgr.pUtils.OpenTable(pWorkspace, "TS_STEP", "") Is Nothing Then
                    pTSProcessor.pProgworkMgr.pUtils.OpenTable(pWorkspace, "TS_STEP", "").DeleteSearchedRows(Nothing)
                End If
            End If

            pTSProcessor.ShowMsg_Renamed("Resetting TS2FLD Table...")
            pTSProcessor.FillTS2FLDTABLE(True)
            pTSProcessor.ShowMsg_Renamed("Resetting TS2FLD Table... Done.")

            iTSID = pTSProcessor.TSTypeName2ID(cboTSTypeID.Text)
            sTSTblName = pTSProcessor.GetTSTableName(iTSID, "")
            pTSProcessor.ShowMsg_Renamed("Populating " & sTSTblName & " tables...")
            sTSTblName = sTSTblName & pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSINDEXHD)

            Dim pFWS As IFeatureWorkspace
            Dim i, iMaxTS As Short
            pFWS = pTSProcessor.GetWorkSpace()
            iMaxTS = pTSProcessor.GetMaxTimeSteps(iTSID)
            ' Table names are the variable's base name, an index header and a number from 1; the
            ' loop runs 10 past the highest computed index. Missing tables and tables that cannot
            ' be deleted are skipped.
            For i = 1 To pTSProcessor.GetTSTBLIndex(iMaxTS, pTSProcessor.TSTblSteps) + 10 'To be safe
                sTable = sTSTblName & CStr(i)
                pTable = pTSProcessor.pProgworkMgr.pUtils.OpenTable(pFWS, sTable, "")
                If Not pTable Is Nothing Then
                    pDS = pTable
                    If pDS.CanDelete Then
                        pDS.Delete()
                    End If
                End If
            Next i

            ' On a file geodatabase the handler rebuilds the now-empty TS_STEP rows for this
            ' variable. Otherwise the manager tables are refreshed directly with True.
            If pTSProcessor.ISFGDB Then
                'Reload current parameter because the TS_STEP has been reset.
                cboTSTypeID_SelectedIndexChanged(cboTSTypeID, New System.EventArgs())
            Else
                pTSProcessor.ShowMsg_Renamed("Updating Mgr Tables....")
                System.Windows.Forms.Application.DoEvents()

                pTSProcessor.UpdateMgrTables(iTSID, True, pTableTS)
                pTSProcessor.ShowMsg_Renamed("Populating " & sTSTblName & " tables... Done.")
            End If

            bResetting = False
            MsgBox("The process of reset is finished. ds=" & ApConfigBasic.GetDSMsg(lDTStart, -1, 10000000, "0.00", "s"), , "Display Time Series")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        Catch ex As Exception
            bResetting = False
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub cmdAuto_Click(sender As Object, e As EventArgs) Handles cmdAuto.Click

    End Sub
End Class
End Namespace
