Imports Microsoft.Win32
Imports ESRI.PRIREFEN.ApRegWork

' A key whose default value is binary data is searched below like any other key.
Partial Public Class RegWorkTests

    ' Root\binary (default value binary) holds Root\binary\<term>_hit: the search finds the subkey.
    <Fact>
    Public Sub Search_FindsAKeyBelowAKeyWithABinaryDefaultValue()
        Dim term = "RWB" & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()
        Dim k = Registry.CurrentUser.CreateSubKey(Root & "\binary")
        k.SetValue("", New Byte() {1, 2, 3}, RegistryValueKind.Binary)
        k.CreateSubKey(term & "_hit").Close()
        k.Close()
        Dim frm = OpenForm(term)
        Try
            Using w As New Host.DialogWatcher()
                Ctl(Of Button)(frm, "cmdList").PerformClick()
                Assert.StartsWith("1 item(s) found containing " & term, w.Seen.Single().Text)
            End Using
            Dim item = DirectCast(Ctl(Of ListBox)(frm, "lstRegItems").Items(0), RegItem)
            Assert.Equal(Root & "\binary\" & term & "_hit", item.Name, ignoreCase:=True)
        Finally
            frm.Close()
            Registry.CurrentUser.DeleteSubKeyTree(Root, False)
        End Try
    End Sub
End Class
