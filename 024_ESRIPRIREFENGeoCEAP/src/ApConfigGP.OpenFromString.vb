' Resolves a path string to a dataset through the geoprocessing utilities and returns it as an
' ITable. If opening or casting throws, the exception text is logged and Nothing is returned.
' Callers may pass their own utilities object to reuse it.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst

Partial Public Class ApConfigGP
    Inherits ApConfig

    Public Shared Function TryToOpenTableFromString(sPathToTable As String, Optional gpUtilities As IGPUtilities2 = Nothing) As ITable
        Try
            If gpUtilities Is Nothing Then
                ' Without a supplied instance, a new GPUtilities is built on every call.
                gpUtilities = New GPUtilities
            End If
            Return CType(gpUtilities.OpenFromString(sPathToTable), ITable)
        Catch ex As Exception
            Write2Log("TryToOpenTableFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        Return Nothing
    End Function

    Public Shared Function TryToOpenFeatureClassFromString(sPathToFC As String, Optional gpUtilities As IGPUtilities2 = Nothing) As ITable
        Try
            If gpUtilities Is Nothing Then
                gpUtilities = New GPUtilities
            End If
            ' The intermediate IFeatureClass cast makes plain tables fail here, so they are logged
            ' and yield Nothing.
            Return CType(CType(gpUtilities.OpenFromString(sPathToFC), IFeatureClass), ITable)
        Catch ex As Exception
            Write2Log("TryToOpenfCFromString: " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
        Return Nothing
    End Function
End Class
