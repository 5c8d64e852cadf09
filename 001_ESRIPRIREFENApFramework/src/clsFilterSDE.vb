' Supplies a catalog browse filter for ".sde" connection files, built on a GxFilterWorkspaces
' object made in the constructor. Choosing needs both the extension test here and the workspace
' filter's own consent. Listing and saving go straight to the workspace filter. Name returns the
' class name as text.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.PRIREFEN.ApFramework
Friend Class clsFilterSDE
    Implements ESRI.ArcGIS.Catalog.IGxObjectFilter
    '   File - clsiFilterSDE.cls
    '   Demo for use with the ArcObjects Developer Help for Visual Basic (<dev_ch3.htm>).
    '   Object representing catalog filter for SDE objects.
    '******************************************************************************

    Private m_pSDEFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter

    Private Sub Class_Initialize_Renamed()
        m_pSDEFilter = New GxFilterWorkspaces

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

#Region "IGxObjectFilter implementation"
    Function IGxObjectFilter_CanChooseObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject
        Dim sExt As String

        sExt = Object_Renamed.Name
        ' "Prod.sde" gives ".sde", uppercased to ".SDE", so the delegate decides and fills result;
        ' any other extension, or no dot, returns False without asking it and leaves result
        ' unchanged.
        If UCase(GetExtension(sExt)) = ".SDE" Then
            IGxObjectFilter_CanChooseObject = m_pSDEFilter.CanChooseObject(Object_Renamed, result)
        Else
            IGxObjectFilter_CanChooseObject = False
        End If
    End Function

    Function IGxObjectFilter_CanDisplayObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject
        ' There is no error handler here, so an error from the delegate reaches the caller.
        IGxObjectFilter_CanDisplayObject = m_pSDEFilter.CanDisplayObject(Object_Renamed)
    End Function

    Function IGxObjectFilter_CanSaveObject(ByVal Location As ESRI.ArcGIS.Catalog.IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanSaveObject
        ' objectAlreadyExists is passed by reference, so whatever the delegate writes reaches the
        ' caller.
        IGxObjectFilter_CanSaveObject = m_pSDEFilter.CanSaveObject(Location, newObjectName, objectAlreadyExists)
    End Function

    ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            IGxObjectFilter_Description = "SDEDatabase"
        End Get
    End Property

    ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            IGxObjectFilter_Name = "clsFilterSDE"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns the text from the last dot onward: "prod.sde" gives ".sde".
    ''' </summary>
    Private Function GetExtension(ByRef sFileName As String) As String


        Dim idx As Integer


        idx = InStrRev(sFileName, ".")
        If idx > 0 Then
            GetExtension = Mid(sFileName, idx)
        Else
            GetExtension = ""
        End If

    End Function
End Class
End Namespace
