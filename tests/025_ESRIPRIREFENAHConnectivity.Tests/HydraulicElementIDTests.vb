Imports System.Windows.Forms
Imports ESRI.PRIREFEN.AHConnectivity

' The Connectivity menu's HydraulicElementID command: its form lists the sub element tables and the HEP layer of the
' configuration's HEPDataEntry.
Public Class HydraulicElementIDTests

    <Fact>
    Public Sub HydraulicElementID_OpensItsFormOnTheConfiguredHepLayerAndSubElementTables()
        Host.Session.Start()
        Dim tables As New List(Of String)
        Using w As New Host.DialogWatcher
            AddHandler w.DialogSeen, Sub(d)
                                         Dim f As frmHydraulicElementID = Application.OpenForms.OfType(Of frmHydraulicElementID)().LastOrDefault()
                                         If f IsNot Nothing Then tables.AddRange(CType(f.Controls.Find("lstSubElements", True).Single(), ListBox).SelectedItems.Cast(Of String))
                                     End Sub
            Host.Session.Commands.FindItem("ESRI.PRIREFEN.AHConnectivity.HydraulicElementID").Click()
            Assert.Equal("Assign SubElementID", w.Seen.Single().Title)
            Assert.Contains("HYDRAULIC_ELEMENT_POINT", w.Seen.Single().Text.Split("|"c).Select(Function(t) t.Trim()))
        End Using
        Assert.Equal({"CULVERT"}, tables)
    End Sub

End Class
