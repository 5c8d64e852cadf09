Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.FendeTo

' Create HMS Project run twice, the HMS menus and toolbar as the host builds them, and Add Coordinates on a node off the DEM's data:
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

    ' The GeoHMS toolbar as the host builds it: every position from 0 to Itemcount - 1 names a command or menu.
    <Fact>
    Public Sub Toolbar_EveryPositionNamesAnItem()
        Dim bar As IToolBarDef = New ToolbarGeoHMS
        For i As Integer = 0 To bar.Itemcount - 1
            Dim item As New Host.ItemDef
            bar.GetItemInfo(i, item)
            Assert.False(String.IsNullOrEmpty(item.ID), "toolbar position " & i & " has no item")
        Next
    End Sub

    ' Add Coordinates (layers in a geodatabase, for the links' long field names): a node over a cell of the DEM gets
    ' that cell's elevation; a node over a no-data cell gets none, not the node's before it.
    <Fact>
    Public Sub AddCoordinates_NodeOverNoData_GetsNoElevation()
        Dim gdb As String = IO.Path.Combine(FendeToTests.NewFolder(), "hms.gdb", "Layers")
        IO.Directory.CreateDirectory(gdb)
        Dim nodes = FendeToTests.Shapes("HMSNode", esriGeometryType.esriGeometryPoint, "HYDROID:I CANVASX:D CANVASY:D ELEVATION:D",
                                        {New Object() {New Double() {250, 250}, 701}, New Object() {New Double() {750, 250}, 702}}, gdb)
        Dim links = FendeToTests.Shapes("HMSLink", esriGeometryType.esriGeometryPolyline, "HYDROID:I CANVASX:D CANVASY:D FROMCANVAX:D FROMCANVAY:D",
                                        {New Object() {New Double() {250, 250, 750, 250}, 801}}, gdb)
        IO.File.WriteAllText(IO.Path.Combine(gdb, "HMSLink.names"), "FROMCANVAX" & vbTab & "FROMCANVASX" & vbLf & "FROMCANVAY" & vbTab & "FROMCANVASY" & vbLf)
        Dim demFolder As String = FendeToTests.NewFolder()
        Dim dem As String = IO.Path.Combine(demFolder, "RawDEM.asc")
        IO.File.WriteAllText(dem, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 500" & vbLf & "NODATA_value -9999" & vbLf & "100 90" & vbLf & "100 -9999" & vbLf)
        For Each p As String In {nodes, links, dem}
            IO.File.WriteAllText(IO.Path.ChangeExtension(p, ".prj"), Utm)
        Next
        Dim seen = FendeToTests.Run("AddCoordinates", AddressOf HmsConfigJoinsTests.OK, {dem, nodes, links})
        FendeToTests.AssertSeen(seen, "Add Coordinates successfully completed.")
        Dim elevations = FendeToTests.Values(nodes, "ELEVATION")
        Assert.Equal(100.0, CDbl(elevations(0)))
        Assert.True(IsDBNull(elevations(1)), "node 702 over no data: " & elevations(1).ToString())
        Assert.Equal(750.0, CDbl(FendeToTests.Values(nodes, "CANVASX")(1)))
    End Sub

    Private Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_14N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-99.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
