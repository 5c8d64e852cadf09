Imports ESRI.ArcGIS.Geometry

Public Class MFeature
    Public UpStreamIDs As List(Of Integer)
    Public NextDownIDs As List(Of Integer)
    Public HYDROID As Integer
    Public GRIDID As Integer
    Public NEXTDOWNID As Integer
    Public TRACEHYDROID As Integer ' For testing purpose.
    Public Polygon As IPolygon   'Small edited slightly for river
    Public IsDone As Boolean 'Upstream line done
    Public Order As Integer
    Public OID As Integer
    Public IsHead As Integer 'River head features
    Public Area As Double
    ''' <summary>
    ''' Each instance gets its own empty split list.
    ''' </summary>
    Public SplitIDs As New List(Of SplitP)
    Public OmitUp As Integer = 0

    'SplitP for tracing river segments
    Public Class SplitP
        Public HYDROID As Integer
        Public Count As Integer
        Public RiverOrder As Integer

    End Class

    ''' <summary>
    ''' Both id lists start empty here, so callers can add without a null check; Polygon stays
    ''' Nothing until assigned.
    ''' </summary>
    Sub New()
        UpStreamIDs = New List(Of Integer)
        NextDownIDs = New List(Of Integer)
    End Sub
End Class
