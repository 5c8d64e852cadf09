Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' The network operations as a caller without a map calls them, on the shipped configuration: its ArcHydro network
' has neither network polygons nor a NetworkGDBPath, so each warns and hands the caller's table back.
Public Class NetworkPathNotSetTests
    Public Sub New()
        Assert.NotNull(ApHydroTests.App)
    End Sub

    <Fact>
    Public Sub NHDTrace_WarnsAndReturnsTheCallersTable()
        Dim htParams As New Hashtable From {{"NetworkName", "ArcHydro"}}
        Dim messages As IGPMessages = New GPMessagesClass
        Dim result As Hashtable = ArcHydroOp.doNHDTrace(New PointClass With {.X = 10, .Y = 10}, Nothing, "", 1, htParams, "NHDTrace", Nothing, "", messages)
        Assert.Same(htParams, result)
        Assert.StartsWith("NetworkGDBPath node not set under node ApFunction(NHDTrace)", messages.GetMessage(0).Description)
    End Sub

    <Fact>
    Public Sub ZProfilePoints_WarnsAndReturnsTheCallersTable()
        Dim htParams As New Hashtable From {{"NetworkName", "ArcHydro"}}
        Dim messages As IGPMessages = New GPMessagesClass
        Dim result As Hashtable = ArcHydroOp.doZProfilePoints(New PointClass With {.X = 10, .Y = 10}, New PointClass With {.X = 90, .Y = 10},
                                                              ApConfig.ConfigNodeName(""), Nothing, True, htParams, Nothing, 0, Nothing, messages, "")
        Assert.Same(htParams, result)
        Assert.StartsWith("NetworkGDBPath node not set under node ApFunction(NHDTrace)", messages.GetMessage(0).Description)
    End Sub
End Class
