' Wraps a GxFilterBasicTypes object and passes every listing, choosing and saving decision
' straight to it. Only its own name and description strings are added. Because nothing is
' narrowed, the dialog shows and accepts exactly what GxFilterBasicTypes allows, whatever the Name
' and Description say.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.PRIREFEN.ApFramework
Friend Class clsFilterShpWs
    Implements ESRI.ArcGIS.Catalog.IGxObjectFilter
    '   File - clsFilterShpWs.cls
    '   Demo for use with the ArcObjects Developer Help for Visual Basic (<dev_ch3.htm>).
    '   Object representing catalog filter for shapefile workspaces and rasters.
    '******************************************************************************

    Private m_pBasicFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter

    Private Sub Class_Initialize_Renamed()
        m_pBasicFilter = New GxFilterBasicTypes

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        m_pBasicFilter = Nothing

    End Sub


#Region "IGxObjectFilter members"
    Function IGxObjectFilter_CanChooseObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject
        ' result is passed by reference, so the delegate's double-click outcome reaches the dialog
        ' unchanged.
        IGxObjectFilter_CanChooseObject = m_pBasicFilter.CanChooseObject(Object_Renamed, result)
    End Function

    Function IGxObjectFilter_CanSaveObject(ByVal Location As ESRI.ArcGIS.Catalog.IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanSaveObject
        ' The delegate's answer and any value it writes into objectAlreadyExists are returned as
        ' they are.
        IGxObjectFilter_CanSaveObject = m_pBasicFilter.CanSaveObject(Location, newObjectName, objectAlreadyExists)
    End Function

    ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            IGxObjectFilter_Name = "Shapefile/Raster Workspace Filter"
        End Get
    End Property

    ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            IGxObjectFilter_Description = "Shapefile/Raster Workspaces"
        End Get
    End Property

    Function IGxObjectFilter_CanDisplayObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject
        ' Listing is the delegate's decision alone; nothing is filtered by name here.
        IGxObjectFilter_CanDisplayObject = m_pBasicFilter.CanDisplayObject(Object_Renamed)
    End Function
#End Region

End Class
End Namespace
