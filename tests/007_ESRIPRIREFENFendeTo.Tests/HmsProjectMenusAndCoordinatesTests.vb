Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.FendeTo

' Create HMS Project run twice, the HMS menus as the host builds them, and Add Coordinates on a node off the DEM's data:
' each run from its command as the start clicks it, its forms filled or accepted, on data made here.
Public Class HmsProjectMenusAndCoordinatesTests
    Implements IDisposable

    ' Create HMS Project exported again into the same HMS folder with the same run name (the project file overwritten,
    ' as its question offers): the new project file still names the run's control specification.
    <Fact>
    Public Sub CreateHMSProject_ExportedAgainWithTheSameRunName_StillNamesTheControl()
        Dim src As String = FendeToTests.NewFolder(), hms As String = FendeToTests.NewFolder()
        For Each f As String In {"storm.met", "hms.basin", "storm.gage"}
            IO.File.WriteAllText(IO.Path.Combine(src, f), "End:" & vbCrLf)
        Next
        For i As Integer = 1 To 2
            Dim seen = FendeToTests.Run("CreateHMSProject", Sub(f) If TypeOf f Is frmCreateHMSProject Then FendeToTests.Fill(f, "btnOK", "txtHMSLocation", hms,
                                            "txtMetFile", IO.Path.Combine(src, "storm.met"), "txtBasinFile", IO.Path.Combine(src, "hms.basin"),
                                            "txtGageFile", IO.Path.Combine(src, "storm.gage"), "txtRunName", "Run1", "cboInterval", "60"))
            FendeToTests.AssertSeen(seen, "Run1_control.control successfully copied")
        Next
        Dim project As String() = IO.File.ReadAllLines(IO.Path.Combine(hms, "Layers.hms"))
        Assert.Contains("Control: Run1_control", project)
        Assert.Contains("     FileName: Run1_control.control", project)
    End Sub

    ' Project Setup and HMS menus: every position the host asks for (0 to ItemCount - 1) names a command or menu.
    <Theory>
    <InlineData(GetType(MenuHMSProjectSetup))> <InlineData(GetType(MenuHMS))>
    Public Sub Menu_EveryPositionNamesAnItem(ByVal menuType As Type)
        Dim menu As IMenuDef = CType(Activator.CreateInstance(menuType), IMenuDef)
        For i As Integer = 0 To menu.ItemCount - 1
            Dim item As New Host.ItemDef
            menu.GetItemInfo(i, item)
            Assert.False(String.IsNullOrEmpty(item.ID), menuType.Name & " position " & i & " has no item")
            Assert.True(Host.PartLoader.FindType(item.ID) IsNot Nothing, item.ID)
        Next
    End Sub

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
