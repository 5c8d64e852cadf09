' Provides the dialog that manages the APUNIQUEID and LAYERKEYTABLE tables of a chosen workspace
' and rewrites their LASTID values with a regional ID prefix. init collects workspaces from the
' configured target location and from the visible feature layers of the focus map, keyed by path.
' ProcessCboWorkspacesChanged then creates any missing table in the selected workspace and loads
' both tables into two list views. A mouse-down on a list records the clicked item, the tab click
' picks the current table, and the context menu adds, edits or deletes that table's row. Add and
' Edit are handed to a frmHydroIDEdit window whose EditCompleted event ends an active edit session
' and refreshes the list, while bLoading silences the combo and text-box handlers during init.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

Friend Class frmHydroID
	Dim pMap As IMap
	Dim pCurrentFeatureClass As IFeatureClass
    Dim pProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Workspaces offered in cboWorkspaces, keyed by their path string; the key is what the combo
    ''' shows and what ProcessCboWorkspacesChanged looks up.
    ''' </summary>
    Dim dWorkspaces As dCollection
	Dim pCurrentWorkspace As IWorkspace
    ''' <summary>
    ''' True while init fills the controls, so the selection and text-change handlers do nothing
    ''' until the list is complete.
    ''' </summary>
    Dim bLoading As Boolean
	Dim sHelpTopic As String
	''' <summary>
	''' Table the context menu and the edit form act on: APUNIQUEID by default, switched by
	''' TabControl1_Click.
	''' </summary>
	Dim sCurrentTableName As String
	''' <summary>
	''' List item under the last mouse-down on either list view, or Nothing when the click missed
	''' every item; HandleCtxMenu reads its Tag as the row's object ID.
	''' </summary>
	Dim oCurrentItem As ListViewItem
	Dim nX As Short
	Dim nY As Short
	WithEvents oHydroIdEditForm As frmHydroIDEdit
	''' <summary>
	''' Edit status captured by HandleCtxMenu and read later by the EditCompleted handler to decide
	''' whether to stop the edit session.
	''' </summary>
	Dim bIsEditing As Boolean
	Dim pWorkSpaceEdit As IWorkspaceEdit
    ''' <summary>
    ''' Caption of the last context-menu command; the EditCompleted handler refreshes the list only
    ''' after Add or Edit.
    ''' </summary>
    Dim sName As String

    ''' <summary>
    ''' Fills the workspace list from the target location and the layers of the focus map. Any
    ''' exception is reported, and a failure may leave the dialog partly filled.
    ''' </summary>
    Public Sub init(ByVal pApp As Object, ByRef pProgMgrIn As ApProgworkMgr, ByRef dParams As dCollection)
        Dim pDoc As IMxDocument

        Try

            pDoc = pApp.Document

            pMap = pDoc.FocusMap
            pProgMgr = pProgMgrIn

            ' Set before the combo is filled so that cboWorkspaces_SelectedIndexChanged and
            ' Text1_TextChanged ignore the changes made here.
            bLoading = True

            '//Keep the collections for workspaces and corresponding layers
            dWorkspaces = New dCollection

            '//Get references to frrequently-used tags (for better performance).
            sHelpTopic = CStr(dParams.GetValue(pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic)))

            cboWorkspaces.Items.Clear()

            '//Found Target Location
            Dim sTargetLocation As String
            ' The target location is looked up under the HydroConfig key and the map name, or an
            ' empty name when there is no focus map.
            If Not IsNothing(pMap) Then
                sTargetLocation = pProgMgrIn.GetVectorLocation("HydroConfig", pMap.Name)
            Else
                sTargetLocation = pProgMgrIn.GetVectorLocation("HydroConfig", "")
            End If

            ' Only a real path is opened; an empty value or the DefaultLocation marker leaves the
            ' text box red with a message and adds no workspace.
            If sTargetLocation <> "" And sTargetLocation <> "DefaultLocation" Then

                Dim pTestTargetWorkspace As IWorkspace
                'vector target location shoud be always a gdbworkspce - just add it
                pTestTargetWorkspace = pProgMgrIn.pUtils.OpenVectorWorkSpace(sTargetLocation, 0)
                If Not IsNothing(pTestTargetWorkspace) Then
                    dWorkspaces.Add(pTestTargetWorkspace, pTestTargetWorkspace.PathName)
                    txtTargetLocation.Text = pTestTargetWorkspace.PathName
                    txtTargetLocation.BackColor = System.Drawing.ColorTranslator.FromOle(&H80000018)
                Else
                    txtTargetLocation.Text = sTargetLocation & " is not a workspace."
                    txtTargetLocation.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(255, 0, 0)) 'red
                End If

            Else
                txtTargetLocation.Text = "Target location is not defined."
                txtTargetLocation.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(255, 10, 10)) 'light red
            End If

            Dim pDataset As IDataset
            Dim pWorkspace As IWorkspace

            If Not IsNothing(pMap) Then
                If pMap.LayerCount > 0 Then
                    Dim pEnumLayer As IEnumLayer = pMap.Layers(Nothing, True)
                    Dim pLayer As ILayer
                    pEnumLayer.Reset()
                    pLayer = pEnumLayer.Next
                    While Not IsNothing(pLayer)
                        If TypeOf pLayer Is IFeatureLayer Then
                            If pLayer.Visible Then
                                ' Only visible feature layers contribute, and a layer whose
                                ' feature class is Nothing is skipped.
                                pDataset = CType(pLayer, IFeatureLayer).FeatureClass
                                If Not IsNothing(pDataset) Then
                                    pWorkspace = pDataset.Workspace
                                    ' Layers can share one workspace; keying by path and checking
                                    ' for an existing entry keeps each workspace once in the list.
                                    ApConfigWork.s = pProgMgr.pUtils.GetWorkspacePath(pWorkspace, Nothing, "")
                                    If (dWorkspaces(ApConfigWork.s) Is Nothing) Then
                                        dWorkspaces.Add(pWorkspace, pProgMgr.pUtils.GetWorkspacePath(pWorkspace, Nothing, ""))
                                    End If

                                End If
                            End If
                        End If
                        pLayer = pEnumLayer.Next
                    End While
                End If
            End If

            For Each sWsName As String In dWorkspaces.ReturnKeys()
                cboWorkspaces.Items.Add(sWsName)
            Next
            ' With at least one workspace the combo is set to the target location and Apply is
            ' enabled; with none, Apply stays disabled.
            If cboWorkspaces.Items.Count > 0 Then
                ApConfigG.CboSetText(cboWorkspaces, sTargetLocation, False, False)
                cmdApply.Enabled = True
            Else
                cmdApply.Enabled = False
            End If

            ' bLoading is cleared before the call because ProcessCboWorkspacesChanged does nothing
            ' while it is set; this one call loads the tables for the workspace left in the combo.
            bLoading = False
            ProcessCboWorkspacesChanged()
            sCurrentTableName = "APUNIQUEID"
            lvHydroIDTable.FullRowSelect = True
            lvHydroIDTable.LabelEdit = False
            lvLayerKeyTable.FullRowSelect = True
            lvLayerKeyTable.LabelEdit = False

        Catch ex As Exception
            ' Clearing the flag here keeps later combo and text-box events working even though the
            ' controls may be only partly filled.
            bLoading = False
            MsgBox("UniqueID Tables Manager init: " & ex.ToString, MsgBoxStyle.OkOnly, Me.Text)
        Finally
            pApp = Nothing
            pDoc = Nothing
        End Try

    End Sub

    Private Sub cboWorkspaces_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboWorkspaces.SelectedIndexChanged
		If Not bLoading Then
			ProcessCboWorkspacesChanged()
		End If

    End Sub
    ''' <summary>
    ''' Resolves the combo text to a workspace in dWorkspaces, creates any missing unique-ID table
    ''' there, then reloads both list views; a blank selection changes nothing, not even the
    ''' tooltip.
    ''' </summary>
    Private Sub ProcessCboWorkspacesChanged()

		Dim pTargetFtrWS As IFeatureWorkspace
		Dim pIDTable As ITable

        If Trim(cboWorkspaces.Text) <> "" Then
            If Not bLoading Then
                pCurrentWorkspace = CType(dWorkspaces.GetValue(cboWorkspaces.Text), IWorkspace)
                CreateHydroIDTables(pCurrentWorkspace)
                pTargetFtrWS = CType(pCurrentWorkspace, IFeatureWorkspace)
                pIDTable = CheckTableInWorkspace(pCurrentWorkspace, "APUNIQUEID")
                ShowHydroIDTable(pIDTable)
                ' When LAYERKEYTABLE is not found, lvLayerKeyTable is reset to its empty columns.
                pIDTable = CheckTableInWorkspace(pCurrentWorkspace, "LAYERKEYTABLE")
                ShowLayerKeyTable(pIDTable)
            End If
            ToolTip1.SetToolTip(cboWorkspaces, cboWorkspaces.Text)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds lvHydroIDTable with IDNAME and LASTID columns from a full table search; given
    ''' Nothing it only resets the columns. The OID field name goes to the fill helper, and
    ''' HandleCtxMenu later reads each item's Tag as that ID. Errors are swallowed, and the cursor
    ''' is released in Finally.
    ''' </summary>
    Public Sub ShowHydroIDTable(ByRef pTable As ITable)

        Dim pFCursor As ICursor = Nothing
        Dim htFields As dCollection = New dCollection()

        htFields.Add("IDNAME", "IDNAME")
        htFields.Add("LASTID", "LASTID")

        Try
            If Not (pTable Is Nothing) Then
                pFCursor = pTable.Search(Nothing, False)
                ApConfigUtils.ListViewResetWithICursor(lvHydroIDTable, pFCursor, htFields)
                ApConfigUtils.ListViewFillWithICursor(lvHydroIDTable, pFCursor, htFields, pTable.OIDFieldName)
                ' The Tag marks which table the list currently shows.
                lvHydroIDTable.Tag = "APUNIQUEID"
            Else
                ApConfigUtils.ListViewResetWithICursor(lvHydroIDTable, Nothing, htFields)
            End If

        Catch ex As Exception
        Finally
            If Not (pFCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        htFields = Nothing

    End Sub

    ''' <summary>
    ''' Works like ShowHydroIDTable for lvLayerKeyTable, but the third column depends on the table:
    ''' LAYERKEY if that field exists, otherwise IDNAME if that exists, otherwise only LAYERNAME and
    ''' IDFLDNAME are shown.
    ''' </summary>
    Private Sub ShowLayerKeyTable(ByRef pTable As ITable)
        Dim pFCursor As ICursor = Nothing
        Dim htFields As dCollection = New dCollection()

        'add ListView columns
        htFields.Add("LAYERNAME", "LAYERNAME")
        htFields.Add("IDFLDNAME", "IDFLDNAME")

        Try
            If Not (pTable Is Nothing) Then
                If CShort(pTable.Fields.FindField("LAYERKEY")) >= 0 Then
                    htFields.Add("LAYERKEY", "LAYERKEY")
                ElseIf CShort(pTable.Fields.FindField("IDNAME")) >= 0 Then
                    htFields.Add("IDNAME", "IDNAME")
                End If
                pFCursor = pTable.Search(Nothing, False)
                ApConfigUtils.ListViewResetWithICursor(lvLayerKeyTable, pFCursor, htFields)
                ApConfigUtils.ListViewFillWithICursor(lvLayerKeyTable, pFCursor, htFields, pTable.OIDFieldName)
            Else
                ApConfigUtils.ListViewResetWithICursor(lvLayerKeyTable, Nothing, htFields)
            End If

        Catch ex As Exception
        Finally
            If Not (pFCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

        htFields = Nothing

    End Sub
    Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click

    End Sub

    ''' <summary>
    ''' Replaces the leading part of every non-null LASTID in APUNIQUEID with the regional ID,
    ''' keeping the remainder after ThousandUnit. Example with RID 5: LASTID 30000123 gives
    ''' Fix(3.0000123)=3, remainder 30000123-30000000=123, stored value 5*10000000+123=50000123.
    ''' Invalid input only shows a message; on an exception, edits are discarded if the workspace is
    ''' being edited but was not reported as editing beforehand.
    ''' </summary>
    Private Sub SetRegionalID(ByRef pWorkspace As IWorkspace, ByRef sRID As String)

        Dim pIDTable As ITable
        Dim pFCursor As ICursor = Nothing
        Dim IDFld As Integer
        Dim pIDWorkspaceEdit As IWorkspaceEdit
        Dim bIsEditing As Boolean
        Dim ThousandUnit As Double
        Dim pRow As IRow
        Dim dOldID As Double
        Dim bValidInput As Boolean

        ThousandUnit = 10000000 '10000*1000
        ' Nothing is written when this range check fails; Text1_TextChanged applies the same check
        ' while typing.
        bValidInput = ApConfigUtils.ChkInputRange(sRID, 0, 210)
        Try
            If bValidInput Then
                Dim dTargetRID As Short
                dTargetRID = CShort(sRID)

                pIDTable = CheckTableInWorkspace(pWorkspace, "APUNIQUEID")
                If Not (pIDTable Is Nothing) Then
                    pIDWorkspaceEdit = pWorkspace
                    ' The edit status before any change decides below whether this method itself
                    ' saves with StopEditing(True).
                    bIsEditing = pProgMgr.pUtils.GetWorkspaceEditStatus(pIDWorkspaceEdit)
                    pFCursor = pIDTable.Search(Nothing, False)
                    IDFld = pFCursor.Fields.FindField("LASTID")
                    ' Without a LASTID field no row is changed, but the list is still refreshed
                    ' below.
                    If IDFld >= 0 Then
                        pRow = pFCursor.NextRow
                        While Not (pRow Is Nothing)
                            If Not (IsDBNull(pRow.Value(IDFld))) Then
                                ' Rows are updated through the search cursor one at a time, each
                                ' written with Store.
                                dOldID = 0 + CDbl(pRow.Value(IDFld))
                                dOldID = dOldID - (Fix(dOldID / ThousandUnit)) * ThousandUnit 'Take the last seven digits only
                                dOldID = (dTargetRID * ThousandUnit) + dOldID
                                pRow.Value(IDFld) = dOldID
                                pRow.Store()
                            End If
                            pRow = pFCursor.NextRow
                        End While
                    End If
                    ' When the workspace was not reported as editing, StopEditing(True) saves the
                    ' stored changes.
                    If Not bIsEditing Then
                        pIDWorkspaceEdit.StopEditing(True)
                    End If
                End If

                ' Refreshes the list even when APUNIQUEID was not found, in which case only the
                ' columns are reset.
                ShowHydroIDTable(pIDTable)
            Else
                MsgBox(sRID & " is not a valid RID." & vbCrLf & "Regional ID should be > 0 and < 210")
            End If

        Catch ex As Exception
            If Not (pIDWorkspaceEdit Is Nothing) AndAlso Not bIsEditing AndAlso pIDWorkspaceEdit.IsBeingEdited() Then
                pIDWorkspaceEdit.StopEditing(False)
            End If
            MsgBox("Set RegionalID: " & ex.ToString, MsgBoxStyle.OkOnly, Me.Text)
        Finally
            If Not (pFCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Right-click shows configuration info instead of applying; any other button applies the RID
    ''' in Text1 to the current workspace.
    ''' </summary>
    Private Sub cmdApply_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles cmdApply.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y

        Try
            If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
                ApConfigUtils.ShowConfigInfo()
                Exit Sub
            End If

            SetRegionalID(pCurrentWorkspace, Text1.Text)
        Catch ex As Exception
            MsgBox("Apply RegionalID: " & ex.ToString, MsgBoxStyle.OkOnly, "UniqueID Tables Manager")
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Called on each workspace selection; if either APUNIQUEID or LAYERKEYTABLE cannot be found,
    ''' CreateUniqueIdTables is called with the same arguments. A Nothing workspace is ignored.
    ''' </summary>
    Private Sub CreateHydroIDTables(ByRef pWorkspace As IWorkspace)

        If Not (pWorkspace Is Nothing) Then
            If (CheckTableInWorkspace(pWorkspace, "APUNIQUEID") Is Nothing) Then
                pProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME", "HydroConfig")
            End If
            If (CheckTableInWorkspace(pWorkspace, "LAYERKEYTABLE") Is Nothing) Then
                pProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME", "HydroConfig")
            End If
        End If

    End Sub

    Private Sub cmdOK_Click()

        SetRegionalID(pCurrentWorkspace, Text1.Text)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens help for the HydroConfig name and the topic read from dParams in init.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click

		Dim sHelpFile As String
		Dim sHelpName As String

		'//Open the form's help file
		sHelpName = "HydroConfig"
		sHelpFile = pProgMgr.GetHelpFileName(sHelpName)

        ApConfigUtils.OpenHelpFile(ApConfigWork.apProgMgr, sHelpName, sHelpTopic, 0)

    End Sub

    ''' <summary>
    ''' Starts the RID box at 0 and builds the Add/Edit/Delete context menu.
    ''' </summary>
    Private Sub frmHydroID_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sUnits(2) As String

        Me.Text = "UniqueID Tables Manager"
        Text1.Text = CStr(0)

        SetupPopupMenu()

    End Sub

    ''' <summary>
    ''' Drops the references to the map, program manager and feature class when the dialog closes.
    ''' </summary>
    Private Sub frmHydroID_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        pMap = Nothing
        pProgMgr = Nothing
        pCurrentFeatureClass = Nothing

    End Sub

	''' <summary>
	''' Records the item under the pointer, Nothing on empty space, so the menu command acts on it;
	''' a right-click then enables or disables the menu entries.
	''' </summary>
	Private Sub lvHydroIDTable_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lvHydroIDTable.MouseDown
        Dim oItem As ListViewItem
        oItem = lvHydroIDTable.GetItemAt(eventArgs.X, eventArgs.Y)

        oCurrentItem = oItem
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            PreparePopupMenu(eventArgs.Button, System.Windows.Forms.Control.ModifierKeys, lvHydroIDTable)
        End If

    End Sub


    Private Sub lvLayerKeyTable_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lvLayerKeyTable.MouseDown
		Dim oItem As ListViewItem
		oItem = lvLayerKeyTable.GetItemAt(eventArgs.X, eventArgs.Y)
		oCurrentItem = oItem

        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            PreparePopupMenu(eventArgs.Button, System.Windows.Forms.Control.ModifierKeys, lvLayerKeyTable)
        End If

    End Sub
    ''' <summary>
    ''' Edit and Delete are enabled only when the mouse-down hit an item; Add is left as it is,
    ''' since it needs no existing row.
    ''' </summary>
    Private Sub PreparePopupMenu(ByRef Button As Integer, ByRef Shift As Integer, ByRef oListView As ListView)

        Dim bIsEnabled As Boolean
        Dim ctxMenuItem As System.Windows.Forms.ToolStripMenuItem

        If Button = System.Windows.Forms.MouseButtons.Right Then
            bIsEnabled = (Not oCurrentItem Is Nothing)

            ctxMenuItem = ApConfigUtils.GetActiveMenuByCaption(ctxMenuList, "Delete")
            ctxMenuItem.Enabled = bIsEnabled
            ctxMenuItem = ApConfigUtils.GetActiveMenuByCaption(ctxMenuList, "Edit")
            ctxMenuItem.Enabled = bIsEnabled
        End If

    End Sub

    ''' <summary>
    ''' Raised by the edit window. If an edit session was active when the menu command ran, it is
    ''' stopped, saving only when bOK is True. After a confirmed Add or Edit the current table is
    ''' reopened and the matching list refreshed; on cancel nothing is reloaded.
    ''' </summary>
    Private Sub oHydroIdEditForm_EditCompleted(ByRef bOK As Boolean) Handles oHydroIdEditForm.EditCompleted

        Dim pNewTable As ITable

        If bIsEditing Then
            pWorkSpaceEdit.StopEditing(bOK)
        End If

        If bOK Then

            pNewTable = CheckTableInWorkspace(pWorkSpaceEdit, sCurrentTableName)

            If TypeOf pNewTable Is ITable Then
                If (sName = "Edit") Or (sName = "Add") Then
                    If sCurrentTableName = "APUNIQUEID" Then
                        ShowHydroIDTable(pNewTable)
                    Else
                        ShowLayerKeyTable(pNewTable)
                    End If
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Validates each change of the RID box once loading is over; an invalid value is reported and
    ''' replaced by 0, which raises this event again and is checked the same way. On Error Resume
    ''' Next lets the handler continue past any error.
    ''' </summary>
    Private Sub Text1_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text1.TextChanged
        On Error Resume Next

        If bLoading Then Exit Sub

        Dim sInput As String
        Dim bValidInput As Boolean

        sInput = Text1.Text
        bValidInput = ApConfigUtils.ChkInputRange(sInput, 0, 210)

        If Not bValidInput Then
            MsgBox(sInput & " is not a valid RID." & vbCrLf & "Regional ID should be > 0 and < 210")
            Text1.Text = CStr(0)
            Text1.SelectionLength = 1
        End If

    End Sub

    Private Sub Text1_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text1.Enter
        ' Selects the whole value on entry so typing replaces it.
        Text1.SelectionLength = Len(Text1.Text)
    End Sub
	''' <summary>
	''' VerifyTextboxEntry may change the key code; a result of 0 marks the keystroke handled so it
	''' is not entered.
	''' </summary>
	Private Sub txtTargetLocation_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtTargetLocation.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        ApConfigUtils.VerifyTextboxEntry(KeyAscii)
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
	End Sub

	Private Sub txtTargetLocation_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles txtTargetLocation.MouseDown
		Dim lSelLength As Integer

        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            lSelLength = txtTargetLocation.SelectionLength
        End If

    End Sub
	''' <summary>
	''' Copies only the selected part of the target location; with no selection the clipboard is
	''' left unchanged.
	''' </summary>
	Public Sub mnuPopupCopy_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        If txtTargetLocation.SelectedText <> "" Then
            My.Computer.Clipboard.Clear()
            My.Computer.Clipboard.SetText(txtTargetLocation.SelectedText)
        End If

    End Sub

    ''' <summary>
    ''' Returns the named table, or Nothing when it cannot be found or any step fails. OpenTable is
    ''' tried first; for a remote database workspace a failed open falls back to scanning every
    ''' table and comparing, without regard to case, the base name that GetDatasetBaseName extracts
    ''' with "." as separator.
    ''' </summary>
    Public Function CheckTableInWorkspace(ByRef pWorkspace As IWorkspace, ByRef sName As String) As ITable

        Dim pDataset As IDataset
        Dim pFtrWS As IFeatureWorkspace
        Dim pDatasetEnumerator As IEnumDataset
        Dim pDatasetNext As IDataset

        ' The workspace is used through IFeatureWorkspace; with Option Strict Off this conversion
        ' happens at run time.
        pFtrWS = pWorkspace
        Try
            Try
                pDataset = pFtrWS.OpenTable(sName)
            Catch ex As Exception
                pDataset = Nothing
            End Try
            If pDataset Is Nothing Then
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pDatasetEnumerator = pWorkspace.Datasets(esriDatasetType.esriDTTable)
                    pDatasetNext = pDatasetEnumerator.Next
                    While Not pDatasetNext Is Nothing
                        If UCase(pProgMgr.pUtils.GetDatasetBaseName(pDatasetNext.Name, ".", "")) = UCase(sName) Then
                            pDataset = pDatasetNext
                            Exit While
                        End If
                        pDatasetNext = pDatasetEnumerator.Next
                    End While
                End If
            End If
        Catch ex As Exception
            pDataset = Nothing
        End Try
        Return CType(pDataset, ITable)

    End Function

    ''' <summary>
    ''' Switching tabs shows one list view and sets sCurrentTableName, which decides the table used
    ''' by the context menu and the EditCompleted refresh.
    ''' </summary>
    Private Sub TabControl1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.Click
        Dim tc As TabControl
        Dim tp As TabPage
        Dim I As Integer

        If TypeOf sender Is TabControl Then
            tc = sender
            I = tc.SelectedIndex
            tp = tc.TabPages(I)
            Select Case I
                Case 0
                    lvHydroIDTable.Visible = True
                    lvLayerKeyTable.Visible = False
                    sCurrentTableName = "APUNIQUEID"
                Case 1
                    lvHydroIDTable.Visible = False
                    lvLayerKeyTable.Visible = True
                    sCurrentTableName = "LAYERKEYTABLE"
            End Select
        End If

    End Sub
    ''' <summary>
    ''' The handler is attached to the whole strip, not to each item; HandleCtxMenu finds the
    ''' clicked entry by its Selected state.
    ''' </summary>
    Private Sub SetupPopupMenu()

        ctxMenuList.Items.Clear()
        AddHandler ctxMenuList.Click, New System.EventHandler(AddressOf HandleCtxMenu)
        ctxMenuList.Items.Add("Add")
        ctxMenuList.Items.Add("Edit")
        ctxMenuList.Items.Add("Delete")

    End Sub

    ''' <summary>
    ''' Runs the chosen context-menu command on the current table; without a clicked item only Add
    ''' proceeds. Edit and Delete fetch the row by a where clause on the object ID in the item Tag,
    ''' e.g. the OID field name followed by =12 for a Tag of 12, while Add creates a new row. Add
    ''' and Edit open a fresh frmHydroIDEdit, closing any earlier one, and finish in its
    ''' EditCompleted handler; Delete asks for confirmation first.
    ''' </summary>
    Sub HandleCtxMenu(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim pTable As ITable
        Dim oMenuItem As ToolStripItem = Nothing
        Dim oMenu As ContextMenuStrip
        Dim sCaption As String
        Dim oMenuEx As ToolStripItem
        Dim pRow As IRow = Nothing
        Dim pQueryFilter As IQueryFilter
        Dim lItemID As Long
        Dim pCursor As ICursor = Nothing

        Try
            If TypeOf sender Is ContextMenuStrip Then
                oMenu = sender
                For Each oMenuEx In oMenu.Items
                    If oMenuEx.Selected Then
                        oMenuItem = oMenuEx
                        Exit For
                    End If
                Next
                sCaption = oMenuItem.Text
                ctxMenuList.Visible = False

                ' GoTo jumps to the exit label; the Finally block still runs and releases any
                ' cursor.
                If oCurrentItem Is Nothing AndAlso (sCaption <> "Add") Then GoTo FuncExit
                If Not oCurrentItem Is Nothing Then
                    lItemID = oCurrentItem.Tag
                End If

                pTable = CheckTableInWorkspace(pCurrentWorkspace, sCurrentTableName)
                If Not (pTable Is Nothing) Then
                    pWorkSpaceEdit = pCurrentWorkspace
                    If Not (oCurrentItem Is Nothing) Then
                        pQueryFilter = New QueryFilterClass
                        ApConfigWork.s = pTable.OIDFieldName & "=" & lItemID
                        pQueryFilter.WhereClause = ApConfigWork.s
                        pCursor = pTable.Search(pQueryFilter, False)
                    End If
                    ' The edit status and caption are kept in fields because the EditCompleted
                    ' handler needs them after this method has returned.
                    bIsEditing = pProgMgr.pUtils.GetWorkspaceEditStatus(pWorkSpaceEdit)
                    sName = sCaption
                    Select Case sCaption
                        Case "Add"
                            pRow = pTable.CreateRow
                        Case "Edit"
                            If Not pCursor Is Nothing Then
                                pRow = pCursor.NextRow
                            End If
                        Case "Delete"
                            If Not pCursor Is Nothing Then
                                pRow = pCursor.NextRow
                            End If
                    End Select
                    If sCaption = "Edit" OrElse sCaption = "Add" Then
                        If Not oHydroIdEditForm Is Nothing Then
                            oHydroIdEditForm.Close()
                        End If
                        oHydroIdEditForm = New frmHydroIDEdit
                        oHydroIdEditForm.Show(Me)
                        If Not pRow Is Nothing Then
                            If sCaption = "Add" Then
                                oHydroIdEditForm.init(pRow, sCurrentTableName, pTable.OIDFieldName, True)
                            Else
                                oHydroIdEditForm.init(pRow, sCurrentTableName, pTable.OIDFieldName, False)
                            End If
                            oHydroIdEditForm.Left = Me.Left + 40
                            oHydroIdEditForm.Top = Me.Top + 50
                        Else
                            ' ApConfigWork.s still holds the where clause built above, so the
                            ' message names the filter that found no row.
                            MsgBox("No record returned when applying " & ApConfigWork.s & " on " & sCurrentTableName)
                        End If
                    Else
                        Dim row2delete As String
                        Dim ansInput As MsgBoxResult
                        row2delete = ApConfigUtils.pRow2String(pRow)
                        ansInput = MsgBox("Delete the row:" & vbCrLf & row2delete, MsgBoxStyle.YesNo, "Deleting a record.")
                        ' The row is removed only when the user confirms; the save and list
                        ' refresh below follow only when an edit session was active.
                        If ansInput = vbYes Then
                            pRow.Delete()
                        End If
                        If bIsEditing Then
                            pWorkSpaceEdit.StopEditing(True)
                            If sCurrentTableName = "APUNIQUEID" Then
                                ShowHydroIDTable(pTable)
                            Else
                                ShowLayerKeyTable(pTable)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are reported with the form type and message only, without the stack trace.
            MsgBox(Me.GetType.ToString & ", " & ex.Message)
        Finally
            If Not (pCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

FuncExit:
        Exit Sub

    End Sub

End Class
