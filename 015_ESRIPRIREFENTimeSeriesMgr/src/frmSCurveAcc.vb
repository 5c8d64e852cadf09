' Collects the settings for accumulating one time-series variable into a second, target variable,
' then hands the sorted source time steps to its caller. initForm must run first: it binds the
' variable-definition table, the source time-series table, the target table and the drainage-area
' layer, and builds a HYDROID list from that layer's selection. That list then narrows every date
' lookup. The Get Date buttons fill the date boxes from the stored series. cmdAdd can create a new
' "Accumulated" variable definition, and cmdOK validates the inputs and fills TimeSteps, TSDF and
' TSIndex. After the form hides, the caller reads bCancelled, the public IDs, the dates and
' OpTypeValue, and calls GetTSArrays.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.GeoDatabaseMgr

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.TimeSeriesMgr.SQLStrings
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Namespace ESRI.PRIREFEN.TimeSeriesMgr
	''' <summary>
	''' Dialog whose public fields act as its output; the caller inspects them after the form hides
	''' rather than through a dialog result.
	''' </summary>
	Friend Class frmSCurveAcc
		Inherits System.Windows.Forms.Form

		''' <summary>
		''' Drainage-area layer; its current selection decides which features' series are queried.
		''' </summary>
		Public pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
		''' <summary>
		''' Variable-definition table; it is both read to fill the combos and written to by cmdAdd.
		''' </summary>
		Private pTableTSType As ITable
		Private pTableTSTypeName As String
		''' <summary>
		''' Collection filled by ApConfigTSMgr.PopulateTSTypes; both combos are built from it, so it
		''' is rebuilt after a new variable is added.
		''' </summary>
		Private dTSTypes As dCollection

		Private pProgMgr As ApProgworkMgr

        Private m_TSProcessor As TSProcessor

		''' <summary>
		''' Source series table and target accumulation table, both set in initForm; they may be
		''' different tables.
		''' </summary>
		Public pTSTableS, pTSTableT As ITable
		Private nMaxTSType As Integer
		Public FieldTSValue As String
		''' <summary>
		''' Source and target variable IDs, set only in cmdOK from the combos' item data.
		''' </summary>
		Public TSTypeID_S As Integer
		Public TSTypeID_T As Integer
		Public StartDate As Date
		Public EndDate As Date
		Public bCancelled As Boolean
		Public bFeatureRelated As Boolean
		Public iFeatureIDConst As Short
		''' <summary>
		''' Comma-separated HYDROID list from the layer selection, for example "12,15", or empty
		''' when nothing is selected, in which case queries are not filtered by feature.
		''' </summary>
		Public RegionNotDefined As String
		Public OpTypeValue As Short
		Public sSelectedHIDs As String

		''' <summary>
		''' Filled together by TSProcessor.GetSortedTimeSteps in cmdOK and returned unchanged by
		''' GetTSArrays; they stay unset until OK succeeds.
		''' </summary>
		Private TimeSteps() As String
		Private TSDF() As Double
		Private TSIndex() As Integer

		Private Sub cboTSTypeS_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeS.TextChanged

		End Sub

		Private Sub cboTSTypeS_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeS.SelectedIndexChanged
			Dim ID As Integer = ApConfigTSMgr.GetItemData(Me.cboTSTypeS, Me.cboTSTypeS.SelectedIndex)
			Me.ToolTip1.SetToolTip(Me.cboTSTypeS, Me.cboTSTypeS.Text)
		End Sub

		Private Sub cboTSTypeT_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeT.TextChanged
			Dim ID As Integer = ApConfigTSMgr.GetItemData(Me.cboTSTypeT, Me.cboTSTypeT.SelectedIndex)
			Me.ToolTip1.SetToolTip(Me.cboTSTypeT, Me.cboTSTypeT.Text)
		End Sub

		Private Sub cboTSTypeT_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeT.SelectedIndexChanged
			Dim ID As Integer = ApConfigTSMgr.GetItemData(Me.cboTSTypeT, Me.cboTSTypeT.SelectedIndex)
			Me.ToolTip1.SetToolTip(Me.cboTSTypeT, Me.cboTSTypeT.Text)
		End Sub

		''' <summary>
		''' Keeps OpTypeValue in step with the checkbox: 0 when overwrite is checked, 3 otherwise;
		''' cmdOK recomputes the same value, so the result does not depend on this handler having
		''' fired.
		''' </summary>
		Private Sub chkOverwrite_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOverwrite.CheckStateChanged
			If (Me.chkOverwrite.CheckState = System.Windows.Forms.CheckState.Checked) Then
				OpTypeValue = 0
			Else
				OpTypeValue = 3
			End If
		End Sub

		''' <summary>
		''' With On Error Resume Next, any failing step is skipped and the next one runs, so a
		''' missing field or a failed lookup does not stop the handler.
		''' </summary>
		Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
			On Error Resume Next

			Dim HIDFldIndex, VarNameFldIndex, VarUnitFldIndex, VarRegularFldIndex, VarTimeStepFldIndex As Short
            Dim VarTimeunitsFldIndex As Short

			Dim VarTimeDatatypeFldIndex As Short
			Dim NewVarName As String
			Dim nMaxID, vVarID As Integer
			Dim sMsg As String
			Dim iRes As Short
			Dim pDataset As IDataset
			Dim ID As Integer
			Dim pCursor As ICursor

			Dim pVarRow As IRow
			Dim pRowBuffer As IRowBuffer
			Dim pWS As IWorkspace
			Dim pWSEdit As IWorkspaceEdit
			Dim oUIDGen As ApUIDGen

			Dim VarUnitsValue As String
			Dim VarRegularValue As String
			Dim VarTimeStepValue As String
            Dim VarTimeunitsValue As String

			Dim VarTimeDatatypeValue As String
			Dim pQFilter As IQueryFilter
			' The definition of the variable selected as source is looked up by its HYDROID, used
			' as a template for the new variable.
			pDataset = CType(pTableTSType, IDataset)
			ID = ApConfigTSMgr.GetItemData(Me.cboTSTypeS, Me.cboTSTypeS.SelectedIndex)

			pQFilter = New QueryFilter
			With pQFilter
				.WhereClause = "HYDROID=" & ID
			End With
			pCursor = pTableTSType.Search(pQFilter, False)
			pVarRow = pCursor.NextRow()

			If (pVarRow Is Nothing = False) Then
				HIDFldIndex = pTableTSType.Fields.FindField("HYDROID")
				VarNameFldIndex = pTableTSType.Fields.FindField("VARNAME")
				If (HIDFldIndex >= 0 And VarNameFldIndex >= 0) Then
					NewVarName = CStr(pVarRow.Value(VarNameFldIndex))
					' The copied name gets a prefix, for example "Rainfall" becomes "Accumulated
					' Rainfall"; units, regularity, time step, time units and data type are copied
					' as they are.
					NewVarName = "Accumulated " & NewVarName
					VarUnitFldIndex = pTableTSType.Fields.FindField("VARUNITS")
					VarRegularFldIndex = pTableTSType.Fields.FindField("ISREGULAR")
					VarTimeStepFldIndex = pTableTSType.Fields.FindField("TIMESTEP")
                    VarTimeunitsFldIndex = pTableTSType.Fields.FindField("TIMEUNITS")

					VarTimeDatatypeFldIndex = pTableTSType.Fields.FindField("DATATYPE")

					' Concatenating with "" turns a null field value into an empty string; empty
					' values are later left unset on the new row.
					VarUnitsValue = "" & pVarRow.Value(VarUnitFldIndex)
					VarRegularValue = "" & pVarRow.Value(VarRegularFldIndex)
					VarTimeStepValue = "" & pVarRow.Value(VarTimeStepFldIndex)
                    VarTimeunitsValue = "" & pVarRow.Value(VarTimeunitsFldIndex)

					VarTimeDatatypeValue = "" & pVarRow.Value(VarTimeDatatypeFldIndex)
					' The ID generator is created through COM by ProgID; the array gets room for
					' the single ID requested.
					If (oUIDGen Is Nothing) Then oUIDGen = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen")
					Dim dMinID(1) As Double
					If (oUIDGen Is Nothing = False) Then
						oUIDGen.GetUniqueIDs(pTableTSTypeName, pTableTSType, 1, dMinID, "HYDROID", "", "")
					End If
					' If the generator could not be created, dMinID(0) keeps its default of 0, and
					' 0 is proposed as the HYDROID.
					nMaxTSType = dMinID(0)

					sMsg = "Confirm to add a record of following values to " & pDataset.Name
					sMsg = sMsg & vbCrLf & "HYDROID=" & nMaxTSType
					sMsg = sMsg & vbCrLf & "VARNAME=" & NewVarName
					sMsg = sMsg & vbCrLf & "VARUNITS=" & VarUnitsValue
					sMsg = sMsg & vbCrLf & "ISREGULAR=" & VarRegularValue
					sMsg = sMsg & vbCrLf & "TIMESTEP=" & VarTimeStepValue
                    sMsg = sMsg & vbCrLf & "TIMEUNITS=" & VarTimeunitsValue
					sMsg = sMsg & vbCrLf & "DATATYPE=" & VarTimeDatatypeValue

					' Nothing is written unless the user confirms the values shown.
					iRes = MsgBox(Prompt:=sMsg, Buttons:=MsgBoxStyle.YesNo, Title:="Add Temporal Variable")
					If (iRes = MsgBoxResult.Yes) Then
						pWS = pDataset.Workspace
						' An edit session is opened only for remote database workspaces; for other
						' workspace types the row is stored with no edit operation, and pWSEdit
						' stays Nothing, so the session is not closed either.
						If (pWS.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace) Then
							pWSEdit = CType(pWS, IWorkspaceEdit)
							pWSEdit.StartEditing(False)
							pWSEdit.StartEditOperation()
						End If

                        ' A new row is created instead of copying the template row, so only
                        ' HYDROID, VARNAME and the non-empty copied attributes are set.
                        pVarRow = pTableTSType.CreateRow()
                        pVarRow.Value(HIDFldIndex) = nMaxTSType
                        pVarRow.Value(VarNameFldIndex) = NewVarName
                        If (VarUnitsValue <> "") Then
                            pVarRow.Value(VarUnitFldIndex) = VarUnitsValue
                        End If
                        If (VarRegularValue <> "") Then
                            pVarRow.Value(VarRegularFldIndex) = VarRegularValue
                        End If
                        If (VarTimeStepValue <> "") Then
                            pVarRow.Value(VarTimeStepFldIndex) = VarTimeStepValue
                        End If
                        If (VarTimeunitsValue <> "") Then
                            pVarRow.Value(VarTimeunitsFldIndex) = VarTimeunitsValue
                        End If
                        If (VarTimeDatatypeValue <> "") Then
                            pVarRow.Value(VarTimeDatatypeFldIndex) = VarTimeDatatypeValue
                        End If

                        pVarRow.Store()

                        If (pWSEdit Is Nothing = False) Then
                            pWSEdit.StopEditOperation()
                            ' StopEditing(True) saves the edits, making the new row visible to the
                            ' repopulation that follows.
                            pWSEdit.StopEditing(True)
                        End If

                        nMaxTSType = ApConfigTSMgr.PopulateTSTypes(pTableTSTypeName, pTableTSType, dTSTypes)

                        ' The source combo is rebuilt while keeping its current text as the
                        ' selection.
                        ApConfigTSMgr.PopulateCombo(Me.cboTSTypeS, dTSTypes, pProgMgr, True, True, Me.cboTSTypeS.Text)

                        ' Preselects the new variable in the target combo using the "ID [name]"
                        ' text form, for example "57 [Accumulated Rainfall]".
                        ApConfigTSMgr.PopulateCombo(Me.cboTSTypeT, dTSTypes, pProgMgr, True, True, nMaxTSType & " [" & Trim(NewVarName) & "]")

                    End If

				End If

			End If

			' The COM cursor is released explicitly so the geodatabase lock is not held until
			' garbage collection.
			If Not pCursor Is Nothing Then
				runtime.interopservices.marshal.ReleaseComObject(pCursor)
				pCursor = Nothing
			End If

		End Sub

		''' <summary>
		''' Hides rather than closes, so the caller can still read bCancelled and the other fields.
		''' </summary>
		Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
			bCancelled = True
			Me.Hide()
		End Sub

		''' <summary>
		''' Reads the date range of the source variable, limited to the selected features, and puts
		''' it into the date boxes; errors are skipped through On Error Resume Next.
		''' </summary>
		Private Sub cmdGetDateS_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGetDateS.Click
			On Error Resume Next
			Dim index As Short
			Dim StartDate, EndDate As Date
			Dim pQFilter As IQueryFilter
			Dim sStartDate, sEndDate As String

			Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
			pQFilter = New QueryFilter
			Dim TSTypeID As Integer = ApConfigTSMgr.GetItemData(Me.cboTSTypeS, Me.cboTSTypeS.SelectedIndex)
			Dim sWhereClause As String = "VARID=" & TSTypeID

			If (sSelectedHIDs <> "") Then
                sWhereClause = sWhereClause & " and FEATUREID in (" & sSelectedHIDs & ")"
			End If
			pQFilter.WhereClause = sWhereClause
			' The where clause has the form "VARID=<id> and FEATUREID in (<list>)"; the FEATUREID
			' part is added only when features are selected.
			Dim bResult As Boolean = m_TSProcessor.GetMaxMinDatesQ(pTSTableS, "TSTIME", StartDate, EndDate, TSTypeID, sWhereClause)
			If (bResult = True) Then
				' The date returned in EndDate fills the start box and the date in StartDate fills
				' the end box.
				sStartDate = EndDate
				sEndDate = StartDate
			Else
				sStartDate = ""
				sEndDate = ""
			End If
			' When no dates were found the labels show the expected input format instead.
			If (sStartDate <> "") Then
				Me.lblStartDate.Text = "Start Date: " & "[" & EndDate & "]"
			Else
				Me.lblStartDate.Text = "Start Date: [MM/DD/YYYY hh:mm:ss AM|PM]"
			End If

			If (sEndDate <> "") Then
				Me.lblEndDate.Text = "End Date: " & "[" & sEndDate & "]"
			Else
				Me.lblEndDate.Text = "End Date: [MM/DD/YYYY hh:mm:ss AM|PM]"
			End If
			Me.txtStartDate.Text = sStartDate
			Me.txtEndDate.Text = sEndDate
			' The boxes stay editable after a source lookup, so the user can narrow the range.
			Me.txtStartDate.Enabled = True
			Me.txtEndDate.Enabled = True
			Me.Cursor = System.Windows.Forms.Cursors.Arrow
		End Sub

		''' <summary>
		''' Checks whether the target variable already has rows for the selected features; if it
		''' does, its range is shown and the date boxes are locked.
		''' </summary>
		Private Sub cmdGetDateT_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGetDateT.Click
			On Error Resume Next

            Dim index As Short
            Dim TSTypeID As Integer
			Dim sWhereClause As String
			Dim StartDate, EndDate As Date
			Dim pQFilter As IQueryFilter
			Dim sStartDate, sEndDate As String
			Dim AttIndex As Short
			Dim bResult As Boolean
			Dim RowCount As Integer
			Dim pStatTable As ITable

			Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
			pQFilter = New QueryFilter
			TSTypeID = ApConfigTSMgr.GetItemData(Me.cboTSTypeT, Me.cboTSTypeT.SelectedIndex)
			sWhereClause = "VARID=" & TSTypeID

			If (sSelectedHIDs <> "") Then
                sWhereClause = sWhereClause & " and FEATUREID in (" & sSelectedHIDs & ")"
			End If
			pQFilter.WhereClause = sWhereClause
			' The rows are counted first, so the date query runs only when the target holds
			' matching records.
			RowCount = pTSTableT.RowCount(pQFilter)
			If (RowCount > 0) Then
				bResult = m_TSProcessor.GetMaxMinDatesQ(pTSTableT, "TSTIME", StartDate, EndDate, TSTypeID, sWhereClause)
				sStartDate = EndDate
				sEndDate = StartDate
			Else
				sStartDate = ""
				sEndDate = ""
            End If

			Me.lblStartDate.Text = "Start Date:" & IIf(sStartDate = "", "", "[" & sStartDate & "]")

			Me.lblEndDate.Text = "End Date:" & IIf(sEndDate = "", "", "[" & sEndDate & "]")

			Me.txtEndDate.Text = sEndDate
			Me.txtStartDate.Text = sStartDate
			' A box is locked only when it got a value, so an empty target leaves both dates free
			' to enter.
			If (Me.txtStartDate.Text <> "") Then
				Me.txtStartDate.Enabled = False
			Else
				Me.txtStartDate.Enabled = True
			End If
			If (Me.txtEndDate.Text <> "") Then
				Me.txtEndDate.Enabled = False
			Else
				Me.txtEndDate.Enabled = True
			End If
			Me.Cursor = System.Windows.Forms.Cursors.Default
		End Sub

		''' <summary>
		''' When the help file is not found from the current directory, the executable's path is put
		''' in front of the file name.
		''' </summary>
		Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
			Dim topic As String = "Accumulate SCurve"
			topic = ApConfigBasic.ConstructHelpTopic(topic)

			Dim sFileName As String = ApConfigTSMgr.helpFileName
			Dim fi As System.IO.FileInfo = New System.IO.FileInfo(sFileName)
			If (fi.Exists = False) Then
				sFileName = ApConfig.getExePath & sFileName
			End If

			GetTopicHelp(sFileName, topic)

		End Sub

		''' <summary>
		''' Bit 2 of the debug level turns on logging of the help request; a non-empty topic is
		''' shown through HtmlHelp with the topic appended to the file name, and otherwise the whole
		''' file is opened.
		''' </summary>
		Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
			If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
				pProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
			End If
			If (sHelpTopic <> "") Then
				ApConfigG.HtmlHelp(0, sHelpFileName & sHelpTopic, 0, 0)
			Else
				Help.ShowHelp(Me, sHelpFileName)
			End If
		End Sub

		Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

            Dim sStartDate, sEndDate As String
			Try
                TSTypeID_S = ApConfigTSMgr.GetItemData(Me.cboTSTypeS, Me.cboTSTypeS.SelectedIndex)

                TSTypeID_T = ApConfigTSMgr.GetItemData(Me.cboTSTypeT, Me.cboTSTypeT.SelectedIndex)

                ' bCancelled is set to True before validation, so every early Exit Sub leaves the
                ' form open with the cancelled flag set; it becomes False only after the time
                ' steps are built.
                bCancelled = True

				' The source and target must be different variables, since the accumulated values
				' are written as a separate variable.
				If (TSTypeID_S = TSTypeID_T) Then
					MsgBox("You cannot select the same Target TSTypeID as the Source TSTypeID.", , "Accumulate SCurve")
					Exit Sub
				Else
					sStartDate = Trim(Me.txtStartDate.Text)
					sEndDate = Trim(Me.txtEndDate.Text)

                    ' The dates are parsed into the public StartDate and EndDate fields read by
                    ' the caller; the parsing follows the current culture.
                    If (Date.TryParse(sStartDate, StartDate) = False) Then
						MsgBox("Invalid start date. " & sStartDate, , "Accumulate SCurve")
						Exit Sub
					End If
                    If (Date.TryParse(sEndDate, EndDate) = False) Then
						MsgBox("Invalid end date. " & sEndDate, , "Accumulate SCurve")
						Exit Sub
					End If

					' Equal dates pass this check; only a start later than the end is rejected,
					' for example 5/2 to 5/1.
					If (Date.Compare(StartDate, EndDate) > 0) Then
						MsgBox("Invalid date entries." & vbCrLf & "Start Date > End Date", , "Accumulate SCurve")
						Exit Sub
					End If

					If (Me.chkOverwrite.CheckState = System.Windows.Forms.CheckState.Checked) Then
                        OpTypeValue = 0
					Else
						OpTypeValue = 3
					End If

				End If

                ' Sorts the source variable's time steps within the chosen range into TimeSteps,
                ' TSDF and TSIndex, which GetTSArrays later hands back.
                m_TSProcessor.GetSortedTimeSteps(pProgMgr, pTSTableS, TSTypeID_S, StartDate, EndDate, TimeSteps, TSDF, TSIndex)

				bCancelled = False

            Catch ex As Exception
				MsgBox(ex.ToString)
				bCancelled = True
			End Try

			If (bCancelled = False) Then
				Me.Hide()
			End If
		End Sub

		''' <summary>
		''' Resets the cancelled flag and shows the date format hint each time the form loads.
		''' </summary>
		Private Sub frmSCurveAcc_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
			bCancelled = False
			Me.lblStartDate.Text = "Start Date: [MM/DD/YYYY hh:mm:ss AM|PM]"
			Me.lblEndDate.Text = "End Date: [MM/DD/YYYY hh:mm:ss AM|PM]"
		End Sub

        ''' <summary>
        ''' Returns 0 on success, 1 when the time-series layer is missing, and 2 when a table is
        ''' missing or the target layer is missing. Exceptions are only logged, so a failure after
        ''' the start still returns 0. The function is declared without a return type, so it returns
        ''' Object.
        ''' </summary>
        Public Function initForm(ByRef cApLayers As ApLayers, ByRef pTSProcessor As TSProcessor, Optional ByRef DefaultFieldName As String = "DesignRainfall")
            Dim FeatureClass As IFeatureClass
            Dim Feature As IFeature
            Dim pFeatCur As IFeatureCursor
			Dim HydroIDFieldIndex As Short
			Dim iFC As Integer

			Try
                m_TSProcessor = pTSProcessor
                pProgMgr = pTSProcessor.pProgworkMgr

				initForm = 0
                'Do temporal variable first
                Dim tapVar As ApLayer = cApLayers.GetApLayerByTagName(pTSProcessor.LN_VARIABLEDEFINITION)
                pTableTSType = tapVar.pTable
                pTableTSTypeName = tapVar.Name

                Dim tap As ApLayer = cApLayers.GetApLayerByTagName(pTSProcessor.LN_TIMESERIES)
                If (tap Is Nothing) Then
                    MsgBox("Table: " & pTSProcessor.LN_TIMESERIES & " is not found.", , "Accumulate SCurve")
                    initForm = 1
                    Exit Function
                End If
                pTSTableS = tap.pTable

                If (pTSTableS Is Nothing) Then
                    MsgBox("Table: " & pTSProcessor.LN_TIMESERIES & " is not found.", , "Accumulate SCurve")
                    initForm = 2
                    Exit Function
                End If

                tap = cApLayers.GetApLayerByTagName(pTSProcessor.LN_TSSCurveAcc)
                If (tap Is Nothing) Then
                    MsgBox("Table: " & pTSProcessor.LN_TSSCurveAcc & " is not found.", , "Accumulate SCurve")
                    initForm = 2
                    Exit Function
                End If
                pTSTableT = tap.pTable

                If (pTSTableT Is Nothing) Then
                    MsgBox("Table: " & pTSProcessor.LN_TSSCurveAcc & " is not found.", , "Accumulate SCurve")
                    initForm = 2
                    Exit Function
                End If

                Dim tlayer As ApLayer = cApLayers.GetApLayerByTagName(pTSProcessor.LN_DRAINAGEAREA)
                pFLayer = tlayer.pLayer

                Dim nHydroIDIndex As Short

                nHydroIDIndex = pFLayer.FeatureClass.Fields.FindField("HYDROID")

                Dim pSelectionSet As ISelectionSet
                ' Only the selected drainage areas are gathered; their HYDROIDs are joined with
                ' commas in cursor order to form sSelectedHIDs.
                pSelectionSet = CType(pFLayer, IFeatureSelection).SelectionSet
                If (pSelectionSet.Count > 0) Then
                    pSelectionSet.Search(Nothing, False, pFeatCur)
                    Feature = pFeatCur.NextFeature()
                    iFC = 0
                    Do Until Feature Is Nothing
                        ' The first feature starts the list and each later one is appended after a
                        ' comma, so the list has no leading or trailing separator.
                        If (iFC = 0) Then
                            sSelectedHIDs = CStr(Feature.Value(nHydroIDIndex))
                        Else
                            sSelectedHIDs = sSelectedHIDs & "," & Feature.Value(nHydroIDIndex)
                        End If
                        Feature = pFeatCur.NextFeature
                        iFC = iFC + 1
                    Loop
                Else
                    sSelectedHIDs = ""
                End If

                dTSTypes = New dCollection
                ' The combos are filled only after the selection list is built, and the source
                ' date lookup then runs with both in place.
                nMaxTSType = ApConfigTSMgr.PopulateTSTypes(tapVar.Name, pTableTSType, dTSTypes)

                ApConfigTSMgr.PopulateCombo(Me.cboTSTypeS, dTSTypes, pProgMgr, True, True, "")

                ApConfigTSMgr.PopulateCombo(Me.cboTSTypeT, dTSTypes, pProgMgr, True, True, "")

                ' Fills the date boxes for the initially selected source variable, just as a click
                ' would.
                Call cmdGetDateS_Click(Me.cmdGetDateS, New System.EventArgs)

            Catch ex As Exception
                ApConfigBasic.write2Log("frmSCurveAcc.initForm,-518 " & ex.ToString, False)
            Finally
                ' The Finally block releases the feature cursor whether or not an exception was
                ' raised.
                If (pFeatCur Is Nothing = False) Then
                    runtime.interopservices.marshal.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                End If

            End Try

        End Function

        ''' <summary>
        ''' Returns the arrays built by the last successful OK; the references are handed over
        ''' directly, so the caller shares the form's arrays, and before OK they are Nothing. The
        ''' result is False only if an assignment throws.
        ''' </summary>
        Public Function GetTSArrays(ByRef rtTimeSteps As String(), ByRef rtTSDF As Double(), ByRef rtTSIndex As Integer()) As Boolean
            Dim msg As String
            Dim x, X0 As Double
            Dim jj As Integer
            GetTSArrays = True
            Try
                rtTimeSteps = TimeSteps
                rtTSDF = TSDF
                rtTSIndex = TSIndex
            Catch ex As Exception
                GetTSArrays = False
                ApConfigBasic.write2Log("frmSCurveAcc.GetTSArrays,-528 " & ex.ToString, False)
            End Try

        End Function

    End Class
End Namespace
