' Runs the registry search form and ApConfigRegWork against throwaway keys under
' HKEY_CURRENT_USER. MakeKeys creates one key that matches by its name and one that matches only
' through its default value. OpenForm shows the form, set to CurrentUser and the term, and the
' tests then click its controls while Host.DialogWatcher records the message boxes or answers
' them. Each test deletes the Root tree in its Finally block, so the next run starts without
' leftover keys.
Imports Microsoft.Win32
Imports ESRI.PRIREFEN.ApRegWork

Public Class RegWorkTests
    ''' <summary>
    ''' Every key the tests create sits below this path under HKEY_CURRENT_USER, so deleting this
    ''' one tree cleans up all of them.
    ''' </summary>
    Private Const Root As String = "Software\ApRegWorkTests"

    ''' <summary>
    ''' Find searches nested containers too (True) and the first hit is taken; a missing name throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(frm As Form, name As String) As T
        Return DirectCast(frm.Controls.Find(name, True)(0), T)
    End Function

    ' Makes Root\<term>_hit (matched by name) and Root\other whose default value holds the term.
    Private Shared Function MakeKeys() As String
        ' The term is "RWT" plus ten upper-case hex digits of a new GUID, so keys left over from
        ' other runs cannot match it.
        Dim term = "RWT" & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()
        Registry.CurrentUser.CreateSubKey(Root & "\" & term & "_hit").Close()
        ' The name drops the "RWT" prefix and so does not contain the term; only the lower-case
        ' default value "x_rwt…" does, which makes this key a value match found without regard to
        ' case.
        Dim k = Registry.CurrentUser.CreateSubKey(Root & "\other" & term.Substring(3))
        k.SetValue("", "x_" & term.ToLower())
        k.Close()
        Return term
    End Function

    Private Shared Function OpenForm(term As String) As frmRegWork
        Dim frm As New frmRegWork
        frm.Show()
        ' Points the search at HKEY_CURRENT_USER, where MakeKeys wrote the keys.
        Ctl(Of ComboBox)(frm, "cboRegBase").SelectedItem = "CurrentUser"
        Ctl(Of ComboBox)(frm, "cboSearch").Text = term
        Return frm
    End Function

    <Fact>
    Public Sub Search_FindsKeysByNameAndValue_AndDeleteAllRemovesThem()
        Dim term = MakeKeys()
        Dim frm = OpenForm(term)
        Try
            Using w As New Host.DialogWatcher()
                Ctl(Of Button)(frm, "cmdList").PerformClick()
                Assert.StartsWith("2 item(s) found containing " & term, w.Seen.Single().Text)
            End Using
            Dim lst = Ctl(Of ListBox)(frm, "lstRegItems")
            ' Sorting by NameAlias puts "other…" before "RWT…_hit", so items(0) is the value match
            ' and items(1) is the name match.
            Dim items = lst.Items.Cast(Of RegItem)().OrderBy(Function(i) i.NameAlias).ToList()
            Assert.Equal(term & "_HIT", items(1).NameAlias.ToUpper())
            Assert.Equal("HKEY_CURRENT_USER", items(0).BaseClass)
            Assert.Equal(Root & "\other" & term.Substring(3), items(0).Name, ignoreCase:=True)
            ' A value match shows as "<key name>-><default value>".
            Assert.EndsWith("->x_" & term.ToLower(), items(0).NameAlias)

            ' One key vanishes before the delete: it stays listed, not deleted; the other goes.
            Registry.CurrentUser.DeleteSubKey(items(1).Name)
            Using w As New Host.DialogWatcher()
                ' The message boxes answered Yes, then No: the button of that name becomes the one the watcher presses.
                Dim answers As New Queue(Of String)({"Yes", "No"})
                ' Each dialog takes the next queued answer, and the button with that text becomes
                ' the last visible modal form's AcceptButton; a third dialog would find the queue
                ' empty and Dequeue would throw.
                AddHandler w.DialogSeen, Sub(d)
                                             Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso x.Modal)
                                             Dim answer As String = answers.Dequeue()
                                             f.AcceptButton = f.Controls.OfType(Of Button)().First(Function(b) b.Text = answer)
                                         End Sub
                ' The menu is shown and its second entry selected before HandleCtxMenu is called
                ' with the menu as sender, as a user's choice would leave it.
                Dim menu = Ctl(Of ListBox)(frm, "lstRegItems").ContextMenuStrip
                menu.Show(frm, 0, 0)
                menu.Items(1).Select()
                frm.HandleCtxMenu(menu, EventArgs.Empty)
                Assert.Equal("Please confirm to delete 2 item(s).", w.Seen(0).Text)
            End Using
            ' The value-matched key, which still existed, has been removed from the registry.
            Assert.Null(Registry.CurrentUser.OpenSubKey(items(0).Name))
            ' Only the entry whose key was deleted beforehand stays in the list, and it is not
            ' marked Deleted.
            Assert.Equal(1, lst.Items.Count)
            Assert.False(DirectCast(lst.Items(0), RegItem).Deleted)
        Finally
            frm.Close()
            Registry.CurrentUser.DeleteSubKeyTree(Root, False)
        End Try
    End Sub

    <Fact>
    Public Sub Search_WithEmptyTerm_AsksForAKey()
        Dim frm = OpenForm("  ")
        Try
            Using w As New Host.DialogWatcher()
                Ctl(Of Button)(frm, "cmdList").PerformClick()
                Assert.Equal({"Please enter a key value"}, w.Seen.Select(Function(d) d.Text))
            End Using
            ' The terms offered come from the setting Strings2Search.
            Assert.Equal({"BRINODOR", "HECGEORAS", "ArcHydroTools", "ALL", "CUSTOMIZE"}, Ctl(Of ComboBox)(frm, "cboSearch").Items.Cast(Of String)())
            Assert.Equal(0, Ctl(Of ListBox)(frm, "lstRegItems").Items.Count)
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub GetRegEntries_MatchTypesAndKeyOnlyExtent()
        Dim term = MakeKeys()
        Dim found As New List(Of RegItem)
        ' Add2ListEvent is shared, so the handler is removed in Finally to keep later tests from
        ' adding to this list.
        Dim h As ApConfigRegWork.Add2ListEventEventHandler = Sub(i) found.Add(i)
        AddHandler ApConfigRegWork.Add2ListEvent, h
        Try
            Dim w As New ApConfigRegWork
            Dim pKey = Registry.CurrentUser.OpenSubKey(Root)
            Dim total, added As Integer
            ' StartWith: only the key named <term>_hit; value test (2) and recursion (4) are off.
            Assert.Equal(1, w.GetRegEntries(pKey, term.ToLower(), total, added, ApConfigRegWork.MatchType.StartWith, ApConfigRegWork.SearchExtent.KeyOnly))
            ' EndWith on the name fails for both; the default value "x_<term>" ends with it.
            Assert.Equal(2, w.GetRegEntries(pKey, term, total, added, ApConfigRegWork.MatchType.EndWith, ApConfigRegWork.SearchExtent.KeyAndValue))
            ' A combined match type (3) tests nothing.
            Assert.Equal(2, w.GetRegEntries(pKey, term, total, added, 3, ApConfigRegWork.SearchExtent.All))
            ' Across the three calls only two items reach the handler, in the order they were
            ' first found: the name match from the StartWith call, then the value match from the
            ' EndWith call.
            Assert.Equal({term & "_HIT", "OTHER" & term.Substring(3) & "->X_" & term}, found.Select(Function(i) i.NameAlias.ToUpper()).ToArray())
        Finally
            RemoveHandler ApConfigRegWork.Add2ListEvent, h
            Registry.CurrentUser.DeleteSubKeyTree(Root, False)
        End Try
    End Sub
End Class
