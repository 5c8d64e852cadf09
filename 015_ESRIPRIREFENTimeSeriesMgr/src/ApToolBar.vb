Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Namespace ESRI.PRIREFEN.TimeSeriesMgr
<ComClass(ApToolBar.ClassId, ApToolBar.InterfaceId, ApToolBar.EventsId), _
         ProgId("ESRI.PRIREFEN.TimeSeriesMgr.ApToolBar")> _
        Public NotInheritable Class ApToolBar
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the COM identity used at registration; changing it leaves an installed
    ''' registration pointing at the old id.
    ''' </summary>
    Public Const ClassId As String = "d3e63e30-d26f-41c0-9306-d34e45a14c2d"
    Public Const InterfaceId As String = "964f774d-e713-4fd1-914b-8baf1b0d1100"
    Public Const EventsId As String = "3d246c24-d248-4987-a9d6-f67291b50f43"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

    ' These routines perform the actual work for the above two methods.
    ' You can reuse them in other custom components.
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Get the guid, using the type
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' The doubled braces emit literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{<type
        ' GUID>}; the toolbar is filed under the map application's command bar category by this
        ' key.
        MxCommandBars.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' This key must be built exactly as in registration, or the unregistration will not find
        ' the entry it removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region
 
    Public Sub New()
        ' The menu is added by its ProgID, so this string must match the ProgId of the menu class.
        AddItem("ESRI.PRIREFEN.TimeSeriesMgr.MenuTS")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Time Series Manager"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Time Series Manager"
        End Get
    End Property

End Class
End Namespace
