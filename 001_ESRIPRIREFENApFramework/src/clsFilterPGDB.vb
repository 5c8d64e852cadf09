' Supplies a catalog browse filter that lets the user choose items whose name ends in ".mdb" or
' ".gdb", in any letter case. Listing of entries is handed to a GxFilterWorkspaces object built in
' the constructor, while choosing is judged here by the name's extension only. Saving is accepted
' for any location and name. The Name property reads as personal-only, but both extensions pass
' CanChooseObject.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.PRIREFEN.ApFramework
Friend Class clsFilterPGDB
    Implements ESRI.ArcGIS.Catalog.IGxObjectFilter
    '   File - clsFilterPGDB.cls
    '   Demo for use with the ArcObjects Developer Help for Visual Basic (<dev_ch3.htm>).
    '   Object representing catalog filter for only Personal and File GDBs.
    '   Derived from the Visual Basic 6 Developer Kit
    '*****************************************************************

    Private m_pBasicFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter

    Private Sub Class_Initialize_Renamed()
        m_pBasicFilter = New GxFilterWorkspaces

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        m_pBasicFilter = Nothing

    End Sub


#Region "IGxObjectFilter implementation"
    Function IGxObjectFilter_CanChooseObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject
        Dim sTmp As String
        Dim sTmp1 As String

        IGxObjectFilter_CanChooseObject = False

        sTmp = Object_Renamed.Name
        ' The extension is the text from the last dot: "parcels.MDB" gives ".MDB", and "parcels"
        ' gives "".
        sTmp1 = GetExtension(sTmp)
        ' Lowercasing makes the test case-blind: ".MDB" becomes ".mdb" and is accepted, while
        ' ".shp" or "" exits with False.
        If Not (LCase(sTmp1) = ".mdb" Or LCase(sTmp1) = ".gdb") Then
            Exit Function
        End If

        IGxObjectFilter_CanChooseObject = True
        ' Set only when the item is accepted, so a double-click picks it and closes the dialog; a
        ' refused item leaves result as the caller passed it.
        result = ESRI.ArcGIS.Catalog.esriDoubleClickResult.esriDCRChooseAndDismiss
    End Function

    Function IGxObjectFilter_CanSaveObject(ByVal Location As ESRI.ArcGIS.Catalog.IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanSaveObject
        ' Always True, with objectAlreadyExists never written.
        IGxObjectFilter_CanSaveObject = True
    End Function

    ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            IGxObjectFilter_Name = "Personal Geodatabase Filter"
        End Get
    End Property

    ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            IGxObjectFilter_Description = "Personal/File Geodatabases (*.mdb,*.gdb)"
        End Get
    End Property

    Function IGxObjectFilter_CanDisplayObject(ByVal Object_Renamed As ESRI.ArcGIS.Catalog.IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject
        ' False is stored first, so if the delegate raises an error the message box is shown and
        ' the entry is not listed.
        On Error GoTo Err_CanDisplayObject
        IGxObjectFilter_CanDisplayObject = False
        If m_pBasicFilter.CanDisplayObject(Object_Renamed) Then
            IGxObjectFilter_CanDisplayObject = True
        End If
        Exit Function

Err_CanDisplayObject:
        MsgBox("IGxObjectFilter_CanDisplayObject - " & Err.Description)
    End Function

#End Region

    ''' <summary>
    ''' Returns the text from the last dot onward: "parcels.mdb" gives ".mdb".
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
