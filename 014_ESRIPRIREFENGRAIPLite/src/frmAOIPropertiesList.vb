' Partial form class with an area-of-interest combo box whose selection changes notify an optional
' completion callback. Callers may set pComplete and then call init. init resets iStart, reroutes
' events and selects the first combo item while bIsLoading is set.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class frmAOIPropertiesList

    Dim bIsLoading As Boolean
    Dim iStart As Integer

    Dim m_doc As IMxDocument
    Private mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Private mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    Public pComplete As ESRI.ArcGIS.SystemUI.ICompletionNotify

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Function init() As Boolean
        Try
            iStart = 0
            bIsLoading = True
            Call RerouteEvents()
            ' Setting the index raises SelectedIndexChanged, so a pComplete already assigned is
            ' notified during init. If the combo box has no items this throws, and init returns
            ' False.
            Me.cboAOI.SelectedIndex = 0
            Return True
        Catch ex As Exception
            ' Report the failure to the caller.
            Return False
        Finally
            ' Cleared in Finally so the flag resets even when RerouteEvents or the selection
            ' throws, since those errors are caught here.
            bIsLoading = False
        End Try
    End Function

    Private Function validateChange() As Boolean

    End Function

    Private Sub handleEvents()

    End Sub


    Private Sub cboHEP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAOI.SelectedIndexChanged
        Try
            ' pComplete is optional; when it is unset a selection change does nothing, and any
            ' error from SetComplete is swallowed.
            If pComplete IsNot Nothing Then
                pComplete.SetComplete()
            End If

        Catch ex As Exception
            'Do nothing...

        End Try
    End Sub
End Class
