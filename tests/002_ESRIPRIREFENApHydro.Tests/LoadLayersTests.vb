Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApHydro

' ApConfig.loadLayers as a caller without a configuration node calls it: there is no layer list to load.
Public Class LoadLayersTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub WithoutAConfigNode_AsksForNoFolder_AndLoadsNothing()
        Dim sMsg As String = "unchanged"
        Using w As New Host.DialogWatcher
            Assert.True(ApConfig.loadLayers(CType(ApHydroTests.App.Document, IMxDocument).FocusMap, Nothing, "", "LoadLayers", "BaseHUC", sMsg, False))
            Assert.Empty(w.Seen)
        End Using
        Assert.Equal("unchanged", sMsg)
    End Sub
End Class
