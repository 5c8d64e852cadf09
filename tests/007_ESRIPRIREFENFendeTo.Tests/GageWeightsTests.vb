Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.FendeTo

' Gage Weights run from its command as the start clicks it, its forms filled or accepted, on data made here.
Public Class GageWeightsTests
    Implements IDisposable

    ' Gage Weights with the intersect of an earlier run in the subbasins' folder (reused, so the host's Intersect tool
    ' is not needed): the met file names each gage polygon and, under its subbasin, the gage with its weight; the gage
    ' file's header names the configured HMS version, as the met file's does.
    <Fact>
    Public Sub GageWeights_WritesEachGageByItsName_AndTheHmsVersion()
        Dim folder As String = FendeToTests.NewFolder()
        Dim layers = {FendeToTests.Shapes("Subbasin", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {Square(0, 0), "W1", 1}}, folder),
                      FendeToTests.Shapes("GagePoly", esriGeometryType.esriGeometryPolygon, "NAME:S HYDROID:I", {New Object() {Square(0, 0), "G1", 11}}, folder)}
        Dim oid As Integer = 0
        FendeToTests.Shapes("GagePoly_Subbasin", esriGeometryType.esriGeometryPolygon, "KEYFROM:I KEYTO:I PCTFROM:D PCTTO:D",
                            {New Object() {Square(0, 0), oid, oid, 100.0, 100.0}}, folder)
        Dim met As String = IO.Path.Combine(FendeToTests.NewFolder(), "weights.met")
        Dim seen = FendeToTests.Run("GageWeights", Sub(f)
                                                       HmsConfigJoinsTests.OK(f)
                                                       If TypeOf f Is frmMetFileSelection Then FendeToTests.Fill(f, "btnOK", "txtMetFile", met)
                                                   End Sub, layers)
        Dim metLines As String() = IO.File.ReadAllLines(met)
        Assert.True(Array.IndexOf(metLines, "Gage: G1") > 0, String.Join(" / ", seen.Select(Function(d) d.ToString())) & " // " & String.Join(" / ", metLines))
        Dim at As Integer = Array.IndexOf(metLines, "Subbasin: W1")
        Assert.Equal({"   Gage: G1", "   Volume Weight: 1"}, metLines.Skip(at + 1).Take(2).ToArray())
        Dim version As String = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "HMSModel", "HMSVersion", "", "")
        Assert.NotEqual("", version)
        Assert.Equal("     Version: " & version, IO.File.ReadAllLines(IO.Path.ChangeExtension(met, ".gage"))(1))
    End Sub

    ' A fresh session with the document open and an empty map after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Session.Start()
        Host.Session.OpenDocument(IO.Path.Combine(FendeToTests.Dir, "hms.mxd"))
    End Sub
End Class
