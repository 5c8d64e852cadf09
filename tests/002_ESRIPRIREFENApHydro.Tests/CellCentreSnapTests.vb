Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

' The centre of the grid cell a point lies in, which the drainage line structures snap their points to.
Public Class CellCentreSnapTests

    <Fact>
    Public Sub APointPastTheMiddleOfItsCell_SnapsToThatCellsCentre()
        Dim p As IPoint = New PointClass With {.X = 17, .Y = 38}
        Dim centre As IPoint = RasterHelper.SnapToCellCenterWithXYMin(p, 0, 0, 10, 10)
        Assert.Equal({15.0, 35.0}, {centre.X, centre.Y})
    End Sub

End Class
