' Plain data holder with two public string fields that callers read and write directly, with no
' methods, validation or defaults.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile

Public Class ApFlowModelName
    ''' <summary>
    ''' Both fields stay Nothing until a caller assigns them, since nothing here initializes them.
    ''' </summary>
    Public Name As String
    Public ShortName As String


End Class
