' Hosts a form with an area-of-interest combo box whose selection changes signal completion
' through pComplete. init selects the first entry, which raises SelectedIndexChanged whenever the
' index actually changes.
Option Strict Off
Option Explicit On


Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class frmAOIList
    Dim bIsLoading As Boolean
    Dim iStart As Integer

    Dim m_doc As IMxDocument

    Dim mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Dim mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    Public pComplete As ICompletionNotify

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' Returns True after setup. Any exception is swallowed, so the function then returns its
    ''' default False, and bIsLoading is reset in either case.
    ''' </summary>
    Public Function init() As Boolean
        Try
            iStart = 0


            bIsLoading = True

            RerouteEvents()

            Me.cboAOI.SelectedIndex = 0
            Return True
        Catch
        Finally
            bIsLoading = False
        End Try

    End Function
    Private Function validateChange() As Boolean
        Try

        Catch
        End Try
    End Function
    Private Sub handleEvents()

    End Sub
    Private Sub cboHEP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAOI.SelectedIndexChanged
        Try
            ' Each selection change calls SetComplete, but only when a caller has assigned
            ' pComplete.
            If Not pComplete Is Nothing Then pComplete.SetComplete()
            Exit Sub
        Catch

        End Try

    End Sub


End Class
