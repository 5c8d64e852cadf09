' Describes how display features link to a time series table: field names, the table names and a
' series index. The numeric field positions start at -1, the value FindField uses for a missing
' field.
Imports System.Runtime.InteropServices 'for COM class interface
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApFramework

Namespace ESRI.PRIREFEN.TimeSeriesMgr
<ProgId("TSLinkField_NET.TSLinkField")> _
Public Class TSLinkField
    Public FromField As String
    Public ToField As String
    Public lFromField As Integer
    Public lToField As Integer
    Public FromTable As String
    Public ToTable As String
    Public TSTableName As String
    Public TSIndex As Short
    Private Sub Class_Initialize_Renamed()
        lFromField = -1
        lToField = -1
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
End Namespace
