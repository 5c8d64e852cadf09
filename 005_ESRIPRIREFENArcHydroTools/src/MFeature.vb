' Holds one polygon feature's IDs, geometry, upstream ID list and processing flags, with the list
' starting empty.
Imports ESRI.ArcGIS.Geometry

Class MFeature
    Public UpStreamIDs As List(Of Integer)
    Public HYDROID As Integer
    Public TRACEHYDROID As Integer
    Public Polygon As IPolygon
    Public IsDone As Boolean
    Public Order As Integer
    Public OID As Integer

    Sub New()
        UpStreamIDs = New List(Of Integer)
    End Sub
End Class
