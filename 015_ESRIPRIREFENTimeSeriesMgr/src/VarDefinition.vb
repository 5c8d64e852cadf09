' Plain data holders for variable definitions and IDs, each giving its own display text.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class VarDefinition
    Public VarName As String
    Public VarDesc As String
    Public varKey As String
    Public VarID As Integer
    ''' <summary>
    ''' Overrides Object.ToString, so a call through an Object
    ''' reference returns VarDesc.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return VarDesc
    End Function
    Public Function AsString() As String
        ' Joins name, key and description with commas, with no quoting, so commas inside a field
        ' are not escaped.
        Return Me.VarName & "," & Me.varKey & "," & Me.VarDesc
    End Function

End Class
Public Class VarID
    Public value As Integer
    Public text As String
    Public Overrides Function ToString() As String
        ' An empty text is filled from value on first call, so later calls return that number's
        ' text even if value changes.
        If text = "" Then text = value
        Return text
    End Function

End Class
End Namespace
