' Implements a Windows Forms tool that searches one registry root for keys matching user-chosen
' search terms, lists the hits, and can delete, save or reload them. The List button builds a list
' of terms and passes it to DoRegSearch, which picks the root, match type and extent from the
' combos and runs the search once per term through ApConfigRegWork. Hits reach lstRegItems as
' RegItem objects, either added directly by the shared search routine or through the Add2ListEvent
' handler. The context menu then acts on those items: deleting writes a log and drops deleted
' entries from the list, while saving writes RegEntries.log, which cmdLoad can read back.
' Cancellation works through the shared ApConfigRegWork.bCancel flag, which the search loop reads
' after each term and DoRegSearch resets when it finishes.
Imports System.IO
Imports Microsoft.Win32
Imports System.Collections.Generic

Public Class frmRegWork

    ''' <summary>
    ''' Menu captions double as the dispatch keys in HandleCtxMenu, so changing a caption here
    ''' changes both places at once.
    ''' </summary>
    Private Const MItem_Delete As String = "Delete Selected"
    Private Const MItem_DeleteAll As String = "Delete All"
    Private Const MItem_SaveAll As String = "Save"

    ''' <summary>
    ''' Special search terms: typed exactly (case-sensitive) they expand to every other term in
    ''' cboSearch instead of searching for the word itself.
    ''' </summary>
    Private Const K_ALL As String = "ALL"
    Private Const K_CUSTOMIZE As String = "CUSTOMIZE"


    ''' <summary>
    ''' Updated on every list selection change; holds the last clicked RegItem.
    ''' </summary>
    Dim CurrentRegItem As RegItem
    Private WithEvents pApConfigRegWork As ApConfigRegWork

    Private Sub frmRegWork_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Dropping the WithEvents reference also detaches its Add2ListEvent and ProgressEvent
        ' handlers.
        pApConfigRegWork = Nothing
    End Sub
    Private Sub frmRegWork_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Cancel stays hidden until SetGUIStatus(True) shows it for a running search.
            Me.cmdCancel.Visible = False
            pApConfigRegWork = New ApConfigRegWork

            ' Click on the strip itself is handled, so HandleCtxMenu must work out which item was
            ' chosen.
            AddHandler ctxMenuRegList.Click, AddressOf HandleCtxMenu

            Me.ctxMenuRegList.Items.Clear()

            Me.ctxMenuRegList.Items.Add(MItem_Delete)
            Me.ctxMenuRegList.Items.Add(MItem_DeleteAll)

            Me.ctxMenuRegList.Items.Add(MItem_SaveAll)

            Me.cboSearch.Items.Clear()

            Dim sSearchFor As String
            Dim sItems() As String

            Dim appSetting As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
            sSearchFor = My.Settings("Strings2Search")
            Try
                ' A missing setting leaves sSearchFor Nothing, so Split throws and the catch below
                ' loads the built-in default terms instead.
                sItems = sSearchFor.Split(",".ToCharArray)

                For i As Integer = 0 To sItems.Length - 1
                    Me.cboSearch.Items.Add(sItems(i))
                Next
            Catch ex As Exception
                Me.cboSearch.Items.Add("BRINODOR")
                Me.cboSearch.Items.Add("HECGEORAS")
                Me.cboSearch.Items.Add("ArcHydroTools")
            End Try
            Dim idx As Integer
            idx = ApConfigG.CboSetText(Me.cboSearch, "BRINODOR", False, False)
            ' CboSetText returns a negative index when the preferred term is absent; falling back
            ' to index 0 keeps a term selected for the first search.
            If idx < 0 Then Me.cboSearch.SelectedIndex = 0

            ToolStripStatusLabel1.Text = Date.Now

            ApConfigG.LoadEnumToCombo(cboRegBase, GetType(ApConfigBasic.E_REGROOT), 0, True)
            cboRegBase.SelectedIndex = 0

            ApConfigG.LoadEnumToCombo(cboSearchType, GetType(ApConfigRegWork.MatchType), 0, True)
            ApConfigG.LoadEnumToCombo(Me.cboSearchExt, GetType(ApConfigRegWork.SearchExtent), 3, True)

            Me.cboSearch.BackColor = Color.LightGreen
            Dim sMachine As String
            sMachine = System.Environment.MachineName

            Me.Text = ApConfigBasic.GetAppName & " on " & sMachine


        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub
    Private Sub cmdList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdList.Click

        Dim pKeys As New List(Of String)

        ' A fixed keyword shows an information message and skips the search.
        If Me.cboSearch.Text.Trim.ToUpper = "AHMAIN" Then
            MsgBox("ApRegwork-Updated in 2023 at devpc1 Machine")
            Exit Sub
        End If

        ' Ctrl+click on List only toggles the hidden Load button and searches nothing.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Me.cmdLoad.Visible = Not Me.cmdLoad.Visible
            Exit Sub
        End If
        Dim sKey As String
        sKey = Me.cboSearch.Text.Trim
        If sKey.Length = 0 Then
            MsgBox("Please enter a key value")
            Me.cboSearch.Focus()
            Exit Sub
        End If
        Dim i As Integer
        ' Items are upper-cased before comparison, so list entries written in any case are still
        ' excluded from the expansion.
        If sKey = K_ALL OrElse sKey = K_CUSTOMIZE Then
            Dim sTmp As String
            For i = 0 To cboSearch.Items.Count - 1
                sTmp = cboSearch.Items(i).ToString.ToUpper
                If sTmp <> K_ALL AndAlso sTmp <> K_CUSTOMIZE Then
                    pKeys.Add(sTmp)
                End If
            Next
            If sKey = K_CUSTOMIZE Then
                Dim pfrm As New frmKeys
                pfrm.init(pKeys)
                pfrm.ShowDialog(Me)

                If pfrm.bCancel Then
                    pfrm.Dispose()
                    Exit Sub
                End If
                ' The dialog text is split on commas without trimming or upper-casing, so "a, b"
                ' yields "a" and " b" as keys, unlike the single-term path below.
                Dim sKeys() As String = pfrm.txtKeys.Text.Split(",".ToCharArray)

                pKeys = New List(Of String)
                For i = 0 To sKeys.Length - 1
                    pKeys.Add(sKeys(i))
                Next
                pfrm.Close()
                pfrm.Dispose()
            End If
        Else
            ' A single typed term is upper-cased before searching.
            pKeys.Add(sKey.ToUpper)
        End If


        sKey = DoRegSearch(pKeys)
        Exit Sub

    End Sub
    ''' <summary>
    ''' Runs the search for each term in order and reports the total; returns the timing and
    ''' cancellation text shown in the final message.
    ''' </summary>
    Private Function DoRegSearch(ByVal lKeys As List(Of String)) As String
        Dim sTmp As String
        Dim iSearch As Integer
        Dim iMatch As Integer

        Dim lStartTicks As Long = Date.Now.Ticks
        Dim iFound As Integer = 0
        Dim iCount As Integer = 0
        Dim sKeys As String = ""
        Dim sMsg As String = ""
        Dim sEnded As String = ""

        Try
            SetGUIStatus(True)
            ' Lets the form repaint with the busy state before the long search starts.
            Application.DoEvents()

            Me.lstRegItems.Items.Clear()
            Dim iExt As Integer
            ' EnumGetValue maps the combo's displayed text back to the enum value.
            iExt = EnumGetValue(GetType(ApConfigRegWork.SearchExtent), Me.cboSearchExt.SelectedItem.ToString)

            iMatch = EnumGetValue(GetType(ApConfigRegWork.MatchType), Me.cboSearchType.SelectedItem.ToString)

            iSearch = EnumGetValue(GetType(ApConfigBasic.E_REGROOT), Me.cboRegBase.Items(Me.cboRegBase.SelectedIndex))
            iFound = 0
            Dim rKey As Microsoft.Win32.RegistryKey = Nothing
            ' Roots not listed here leave rKey as Nothing.
            Select Case iSearch
                Case ApConfigBasic.E_REGROOT.Classes
                    rKey = Registry.ClassesRoot
                Case ApConfigBasic.E_REGROOT.LocalMachine
                    rKey = Registry.LocalMachine
                Case ApConfigBasic.E_REGROOT.CurrentUser
                    rKey = Registry.CurrentUser
                Case ApConfigBasic.E_REGROOT.Users
                    rKey = Registry.Users
                Case ApConfigBasic.E_REGROOT.CurrentConfig
                    rKey = Registry.CurrentConfig
            End Select
            sMsg = "Under " & Me.cboRegBase.Text & ", searching "
            iFound = 0

            Dim iSearchCur As Integer
            ' Holding Shift while clicking List uses the shared routine that fills lstRegItems
            ' directly and updates the status label itself; otherwise the instance search reports
            ' hits through Add2ListEvent.
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                Me.Text = Me.Text & " ..."
                For Each sTmp In lKeys
                    If sKeys = "" Then
                        sKeys = sTmp
                    Else
                        sKeys = sKeys & "," & sTmp
                    End If
                    Me.txtStatus.Text = sMsg & sKeys

                    ' Remembers the running total so the per-term count can be shown; e.g. iFound
                    ' going from 3 to 8 shows "[5]".
                    iSearchCur = iFound
                    ' iCount is not reset in this branch, so it accumulates over all terms.
                    ApConfigRegWork.GetRegEntries2List(Me.lstRegItems, rKey, sTmp, iCount, iFound, iMatch, iExt, ToolStripStatusLabel1)

                    Me.txtStatus.Text = sMsg & sKeys & "[" & iFound - iSearchCur & "]"
                    If ApConfigRegWork.bCancel Then
                        sEnded = sEnded & " - Operation is cancelled by user."
                        Exit For
                    End If
                Next
            Else
                For Each sTmp In lKeys
                    If sKeys = "" Then
                        sKeys = sTmp
                    Else
                        sKeys = sKeys & "," & sTmp
                    End If
                    Me.txtStatus.Text = sMsg & sKeys
                    iSearchCur = iFound
                    ' Reset per term here, so the final "out of" count covers only the last term
                    ' searched.
                    iCount = 0
                    pApConfigRegWork.GetRegEntries(rKey, sTmp, iCount, iFound, iMatch, iExt)
                    ' In this branch the per-term count stays in sKeys and so appears in the final
                    ' message, e.g. "A[2],B[0]".
                    sKeys = sKeys & "[" & iFound - iSearchCur & "]"
                    Me.txtStatus.Text = sMsg & sKeys
                    If ApConfigRegWork.bCancel Then
                        sEnded = sEnded & " - Operation is cancelled by user."
                        Exit For
                    End If
                Next
            End If

            Dim dsTime As Double
            ' Ticks are 100 ns units, so dividing by 10^7 gives seconds; 25,000,000 ticks becomes
            ' 2.5 and formats as "ds=2.50s".
            dsTime = (Date.Now.Ticks - lStartTicks) / (10 ^ 7)
            ' Replaces any cancel note added inside the loop; the check below adds it back while
            ' bCancel is still set.
            sEnded = "ds=" & Format(dsTime, "0.00") & "s"

            If ApConfigRegWork.bCancel Then
                sEnded = sEnded & " - Operation is cancelled by user."
            End If
            Dim sName As String
            sName = System.Environment.MachineName

            ' The found count is taken from the list itself, so in Shift mode it matches what the
            ' shared routine added.
            sTmp = lstRegItems.Items.Count & " item(s) found containing " & sKeys & " out of " & iCount & " items under " & Me.cboRegBase.Items(Me.cboRegBase.SelectedIndex) & " on " & sName & ". " & sEnded
            Me.Text = sTmp
            Me.txtStatus.Text = sTmp


            MsgBox(lstRegItems.Items.Count & " item(s) found containing " & sKeys & vbCrLf & "out of " & iCount & " items under " & Me.cboRegBase.Items(Me.cboRegBase.SelectedIndex) & ". " & vbCrLf & sEnded, , "ApRegWork on " & sName)

        Catch ex As Exception
            ' Errors are only logged; the Finally block still restores the GUI.
            write2Log("DoRegSearch,-139 " & ex.Message, False)
        Finally
            SetGUIStatus(False)
            ' Clearing the shared flag here means the next search starts uncancelled.
            ApConfigRegWork.bCancel = False
            Application.DoEvents()
            Me.cboSearch.BackColor = Color.LightGreen
        End Try
        Return sEnded
    End Function
    ''' <summary>
    ''' Switches the form between busy and idle: title, wait cursor, search box colour, List enabled
    ''' and Cancel visible all follow bStart.
    ''' </summary>
    Private Sub SetGUIStatus(ByVal bStart As Boolean)
        Dim sName As String
        sName = System.Environment.MachineName
        If bStart Then
            Me.Text = "Perform '" & Me.cboSearch.Text & "' search under " & Me.cboRegBase.Text & " on " & sName & _
                        ", Starts at " & Date.Now

            Me.lstRegItems.Cursor = Cursors.WaitCursor
            Me.cboSearch.BackColor = Color.Pink

        Else
            Me.lstRegItems.Cursor = Cursors.Default
            Me.cboSearch.BackColor = Color.LightGreen
        End If
        Me.cmdList.Enabled = Not bStart
        Me.cmdCancel.Visible = bStart
    End Sub

    Public Sub AppendMsg(ByVal sMsg As String)
        Me.lstRegItems.Items.Add(sMsg)
    End Sub
    ''' <summary>
    ''' Finds the highlighted strip item at click time and dispatches on its caption; captions not
    ''' listed among the constants do nothing.
    ''' </summary>
    Public Sub HandleCtxMenu(sender As Object, e As EventArgs)
        Dim oMenu As System.Windows.Forms.ContextMenuStrip
        Dim oItem As System.Windows.Forms.ToolStripItem
        Dim oSelected As System.Windows.Forms.ToolStripItem
        oSelected = Nothing
        Try
            If TypeOf sender Is System.Windows.Forms.ContextMenuStrip Then
                oMenu = DirectCast(sender, System.Windows.Forms.ContextMenuStrip)
                For Each oItem In oMenu.Items
                    If oItem.Selected Then
                        oSelected = oItem
                        Exit For
                    End If
                Next

                If Not oSelected Is Nothing Then
                    Dim lItems As New List(Of RegItem)
                    Dim sText As String
                    sText = oSelected.Text
                    Select Case sText
                        Case MItem_Delete
                            DeleteRegItemsR(True)
                        Case MItem_DeleteAll
                            DeleteRegItemsR(False)
                        Case MItem_SaveAll
                            SaveEntries()
                    End Select
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Walks backwards so removing an item does not shift the indices still to be visited; returns
    ''' how many were removed.
    ''' </summary>
    Private Function RemoveDeletedItems() As Integer
        Dim iFound As Integer = 0
        Dim i As Integer
        Dim pItem As RegItem
        For i = Me.lstRegItems.Items.Count - 1 To 0 Step -1
            pItem = lstRegItems.Items.Item(i)
            If pItem.Deleted Then
                lstRegItems.Items.Remove(pItem)
                iFound = iFound + 1
            End If


        Next
        Return iFound

    End Function
    ''' <summary>
    ''' Collects either the selected items or every listed item, asks for confirmation, deletes,
    ''' logs the result and then prunes the list; returns False when nothing was selected or an
    ''' error occurred.
    ''' </summary>
    Private Function DeleteRegItemsR(ByVal bSelected As Boolean) As Boolean
        Dim lALL As New List(Of RegItem)

        Dim lTobeRemoved As New List(Of RegItem)
        Dim iSelected As Integer
        Dim bGood As Boolean = True
        Try


            If bSelected Then
                If lstRegItems.SelectedIndices.Count = 0 Then
                    MsgBox("No reg items are selected")
                    bGood = False

                Else
                    For Each iSelected In lstRegItems.SelectedIndices
                        lALL.Add(lstRegItems.Items.Item(iSelected))
                    Next
                End If
            Else
                For iSelected = 0 To lstRegItems.Items.Count - 1
                    lALL.Add(lstRegItems.Items.Item(iSelected))
                Next
            End If

            If lALL.Count > 0 Then
                Dim rts As DialogResult
                ' Confirmation happens once for the whole batch, not per item.
                rts = ApConfigG.ShowMessage("Please confirm to delete " & lALL.Count & " item(s).", lALL.Count & " reg entries selected.", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)

                If rts = DialogResult.Yes Then
                    Dim lMsg As New List(Of String)
                    ' The form title goes first in the log so it records the search that produced
                    ' these items.
                    lMsg.Add(Me.Text)
                    Dim sfn As String
                    sfn = GetLogFileName("", "RegWork")

                    DeleteRegItems(lALL, lMsg)
                    ' The log is written after deletion, so a write failure throws after the
                    ' registry has already changed; the catch below still prunes deleted items.
                    If Not WriteList2File(sfn, lMsg) Then Throw New IOException("Cannot write " & sfn)
                    Dim sResult As String
                    sResult = lALL.Count & " items deleted."

                    rts = MsgBox("Would to see the logfile " & sfn, MsgBoxStyle.YesNo, sResult)
                    If rts = MsgBoxResult.Yes Then Shell("notepad """ & sfn & """", AppWinStyle.NormalFocus, False, -1)

                End If

                ' Runs whether or not the user confirmed; after a No nothing is flagged Deleted,
                ' so nothing is removed.
                RemoveDeletedItems()
            End If

        Catch ex As Exception
            bGood = False
            RemoveDeletedItems()
            MsgBox(ex.Message)
        End Try

        Return bGood
    End Function
    ''' <summary>
    ''' Deletes each item under the root selected in cboRegBase at call time, not the root recorded
    ''' on the item, marks each item's Deleted flag, and appends one numbered line per successful
    ''' deletion to lstMsg.
    ''' </summary>
    Private Function DeleteRegItems(ByVal lstItems As List(Of RegItem), ByRef lstMsg As List(Of String)) As List(Of RegItem)

        Dim pItem As RegItem

        Dim bSubKey As Boolean
        Dim rKey As Microsoft.Win32.RegistryKey = Nothing
        Dim lTobeRemoved As List(Of RegItem)
        Dim iBase As Integer
        Dim iDeleted As Integer = 0

        lTobeRemoved = New List(Of RegItem)

        For Each pItem In lstItems
            rKey = Nothing
            iBase = EnumGetValue(GetType(ApConfigBasic.E_REGROOT), Me.cboRegBase.Items(Me.cboRegBase.SelectedIndex))

            Select Case iBase
                Case ApConfigBasic.E_REGROOT.Classes
                    rKey = Registry.ClassesRoot
                Case ApConfigBasic.E_REGROOT.LocalMachine
                    rKey = Registry.LocalMachine
                Case ApConfigBasic.E_REGROOT.CurrentUser
                    rKey = Registry.CurrentUser
                Case ApConfigBasic.E_REGROOT.Users
                    rKey = Registry.Users
                Case ApConfigBasic.E_REGROOT.CurrentConfig
                    rKey = Registry.CurrentConfig
            End Select

            If Not rKey Is Nothing Then
                'try the delete subkey tree
                Try
                    ' Opened read-only only to count subkeys; if the key no longer exists this is
                    ' Nothing, the next line throws, and the catch marks the item not deleted.
                    Dim sSubKey As Microsoft.Win32.RegistryKey = rKey.OpenSubKey(pItem.Name)

                    If sSubKey.SubKeyCount > 0 Then
                        bSubKey = True
                    Else
                        bSubKey = False
                    End If
                    sSubKey.Close()

                    If bSubKey Then
                        ' Keys with children need DeleteSubKeyTree; DeleteSubKey throws on a key
                        ' that still has subkeys.
                        rKey.DeleteSubKeyTree(pItem.Name)
                    Else
                        ' throwOnMissingSubKey True turns a missing key into an exception, so such
                        ' an item counts as not deleted.
                        rKey.DeleteSubKey(pItem.Name, True)
                    End If

                    iDeleted = iDeleted + 1
                    lstMsg.Add(iDeleted & ". " & pItem.ToMsg & " deleted.")

                    pItem.Deleted = True
                Catch ex As Exception
                    pItem.Deleted = False
                End Try
                ' Every attempted item is returned whatever the outcome; callers read the Deleted
                ' flag to tell them apart.
                lTobeRemoved.Add(pItem)

            End If


        Next


        Return lTobeRemoved

    End Function


    ''' <summary>
    ''' Writes one ToString line per listed item to RegEntries.log, the file cmdLoad reads back; an
    ''' empty list writes nothing.
    ''' </summary>
    Private Sub SaveEntries()
        Dim pEntry As RegItem
        If lstRegItems.Items.Count > 0 Then
            Dim sFilename As String = GetDllPath() & "RegEntries.log"
            Dim lEntries As New List(Of String)

            For Each pEntry In lstRegItems.Items
                lEntries.Add(pEntry.ToString)
            Next
            If Not WriteList2File(sFilename, lEntries) Then Throw New IOException("Cannot write " & sFilename)
            If ShowMsg("Show the reg entries?", vbYesNo, "Show Results", False, -1L) = vbYes Then
                Shell("notepad """ & sFilename & """", AppWinStyle.NormalFocus, False, -1)
            End If
        End If

    End Sub
    Private Sub ContextMenu1_Popup(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub StatusStrip1_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked

    End Sub

    ''' <summary>
    ''' Rebuilds RegItems from RegEntries.log, expecting comma-separated fields in the order
    ''' FullName, BaseClass, Name, NameAlias.
    ''' </summary>
    Private Sub cmdLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLoad.Click
        Dim sFilename As String = GetDllPath() & "RegEntries.log"

        Dim lEntries As New List(Of String)
        lEntries = ReadFile2List(sFilename)
        Dim sItems() As String
        Dim oItem As RegItem
        Try
            Dim iResult As Integer
            ' Yes appends, No clears first, Cancel leaves the list untouched.
            iResult = MsgBox("Append loaded entries from " & sFilename & " to the existing list?" & vbCrLf & "(No=clear the list before adding).", MsgBoxStyle.YesNoCancel)
            If iResult = vbCancel Then
                Exit Sub
            ElseIf iResult = vbNo Then
                Me.lstRegItems.Items.Clear()
            End If

            For Each sTmp As String In lEntries
                ' A name containing a comma shifts the fields; a line with fewer than four fields
                ' throws, and the empty catch stops loading with earlier lines kept.
                sItems = sTmp.Split(",".ToCharArray)
                oItem = New RegItem
                oItem.BaseClass = sItems(1)
                oItem.Name = sItems(2)
                oItem.FullName = sItems(0)
                oItem.NameAlias = sItems(3)
                Me.lstRegItems.Items.Add(oItem)
            Next
        Catch ex As Exception

        End Try


    End Sub

    Private Sub listKeys_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstRegItems.SelectedIndexChanged
        Try
            ' With no selection SelectedIndex is -1, the lookup throws and the empty catch leaves
            ' CurrentRegItem unchanged.
            CurrentRegItem = CType(Me.lstRegItems.Items.Item(Me.lstRegItems.SelectedIndex), RegItem)
            ToolStripStatusLabel1.Text = CurrentRegItem.Name & ", Deleted=" & CurrentRegItem.Deleted
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Toggling means a second click clears the request again before the search loop checks it
        ' after the current term.
        ApConfigRegWork.bCancel = Not ApConfigRegWork.bCancel
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Results from the instance search in DoRegSearch arrive here one RegItem at a time.
    ''' </summary>
    Private Sub pApConfigRegWork_Add2ListEvent(oItem As RegItem) Handles pApConfigRegWork.Add2ListEvent
        lstRegItems.Items.Add(oItem)
    End Sub

    ''' <summary>
    ''' Progress text from the instance search goes to the status bar, the same label the Shift-mode
    ''' search updates directly.
    ''' </summary>
    Private Sub pApConfigRegWork_ProgressEvent(sMsg As String) Handles pApConfigRegWork.ProgressEvent
        Me.ToolStripStatusLabel1.Text = sMsg
    End Sub


    Private Sub cboSearch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSearch.SelectedIndexChanged

    End Sub

End Class
