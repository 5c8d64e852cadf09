''' <summary>
''' Supplies the default item and key/value separators that MapExporter's string ExportMap falls
''' back to when given empty ones. It also provides a shared ArcObjects licence initialization that
''' MapExporter's constructor runs before any other ArcObjects work.
''' </summary>
Public Class ApConfigMapExp
    Inherits ApConfigBasic

#Region "Commonly used readonly constants"

    Public Const K_ItemSep = "|"
    Public Const K_KVSep = ";"

#End Region

    Private Shared pAO As ESRI.ArcGIS.esriSystem.IAoInitialize
    Public Shared AOInitialized As Boolean = False

    Public Shared Function InitializeAO() As Boolean
        Dim lb As Boolean = True
        Try
            ' A failed attempt clears the flag, so the next call tries again.
            If (AOInitialized = False OrElse pAO Is Nothing) Then
                pAO = New ESRI.ArcGIS.esriSystem.AoInitializeClass
                pAO.Initialize(ESRI.ArcGIS.esriSystem.esriLicenseProductCode.esriLicenseProductCodeBasic)
                AOInitialized = True
            End If
            lb = True
        Catch lEx As Exception
            lb = False
            AOInitialized = lb
        End Try
        Return lb
    End Function

End Class
