''' <summary>
''' Written for the build (the project's own class was missing; members from its callers in ApFormProfileWinAH):
''' ties a chart series (its index on the chart) to a return period and the flow items its points show, in the
''' same order as the points.
''' </summary>
Public Class ApChartSeries
    Public SeriesIndex As Integer
    Public ReturnYear As Integer
    Public lApFlowItems As List(Of ApFlowItem)
End Class
