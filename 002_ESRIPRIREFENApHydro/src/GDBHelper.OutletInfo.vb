' Nests a value type in GDBHelper that groups one record's identifier value, an edge count and two
' lengths, with no logic of its own.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesGDB
Imports SDF2XML

Partial Public Class GDBHelper


    ''' <summary>
    ''' As a Structure, each assignment or pass by value copies all four fields, so changing a copy
    ''' leaves the source untouched.
    ''' </summary>
    Public Structure OutletInfo
        ''' <summary>
        ''' Dim inside a Structure makes these fields Public, and Long here is 64-bit.
        ''' </summary>
        Dim OIDValue As Long
        Dim NumEdges As Long
        Dim UpLength As Double
        Dim DownLength As Double
    End Structure

End Class
