' Two plain data holders with public fields and no behavior: ModelExt groups a clip polygon, point
' ID lists and extent and mask strings, and ModelRef ties a geoprocessing tool and its toolbox to
' a variable and model extent.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApFramework
Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class ModelExt

    Public ModelExtID As Integer
    Public ClipPolygon As ESRI.ArcGIS.Geometry.IPolygon
    Public lPointsOIDs As List(Of Integer)
    Public PointsHIDs As String
    Public lPointsHIDs As List(Of Integer)
    Public dPointsOIDs As dCollection
    Public ExtentString As String
    Public MaskString As String


End Class

Public Class ModelRef

    Public ModelExtID As Integer
    Public VarID As Integer
    Public ModelName As String
    Public ToolboxName As String
    Public ToolboxNameWithExt As String
    Public pGPTool As ESRI.ArcGIS.Geoprocessing.IGPTool
    Public TBXLocation As String


End Class
End Namespace
