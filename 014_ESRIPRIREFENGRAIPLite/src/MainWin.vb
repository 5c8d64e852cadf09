' Defines the GRAIP Lite dockable window for ArcMap and registers it in the ArcMap dockable window
' category. OnCreate builds the form whose handle and object are handed to the framework. When the
' hook is the ArcMap application, OnCreate also caches the application, document, focus map and
' page layout before wiring events. OnNewOpenDoc and OnMapsChanged keep those cached references in
' step with the current document. They detach handlers from the old object before attaching them
' to the new one, so the old object's events stop reaching this window and no handler is attached
' twice.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices

<ComClass("c1f1d4f2-3e18-4bed-b9d9-f06c9b5b27b4", "91e7ccd5-2161-46cd-be8a-edc1ed23ff0b", "8dc1a29f-b50f-44bd-8f39-ffe1d755e014")> _
Partial Public Class MainWin
    Implements IDockableWindowDef

#Region "COM Registration Function(s)"

    ''' <summary>
    ''' Runs during COM registration to add this class to the ArcMap dockable window category;
    ''' OnUnRegister removes it again.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        'Register 

        MxDockableWindows.Register(regKey) 'register to MxDockableWindows

    End Sub


    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        'Unregister 
        MxDockableWindows.Unregister(regKey) 'unregister from MxDockableWindows

    End Sub
#End Region


    Public Sub New()
    End Sub


    ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Return "GRAIP Lite"
        End Get
    End Property

    ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' The framework hosts the form through this handle, so the form must already exist;
            ' OnCreate creates it.
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property


    ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get
            Return "GRAIPLite"
        End Get
    End Property


    Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        ' The form is created before the hook check, so ChildHWND and UserData still work when the
        ' hook is not an ArcMap application.
        m_dockWinForm = New frmMain()
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                ' The document is cached in two fields: m_mxDocument is the one whose NewDocument,
                ' OpenDocument and MapsChanged events are hooked, while m_mxDoc is used to reach
                ' the focus map and page layout.
                m_mxDoc = m_app.Document
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout

                SetupEvents()

            End If

        Catch ex As Exception
            ' Any setup failure is shown to the user instead of being passed on to the host
            ' application.
            MsgBox("GRAIP Lite could not be set up: " & ex.ToString(), MsgBoxStyle.Exclamation, "GRAIP Lite")
        End Try

    End Sub


    Sub OnDestroy() Implements IDockableWindowDef.OnDestroy

    End Sub


    ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            ' Hands the form object to the framework, so code that looks up this window can reach
            ' the form through its user data.
            UserData = m_dockWinForm
        End Get
    End Property

#Region "New and Open map document "
    Private Sub OnNewOpenDoc()
        ' Document handlers are moved only when the application now holds a different document
        ' object; if it is the same object, the existing single set of handlers stays in place.
        If m_mxDocument Is m_app.Document = False Then
            If Not m_mxDocument Is Nothing Then
                RemoveHandler m_mxDocument.NewDocument, AddressOf DNewDocE
                RemoveHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
                RemoveHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
            End If
            m_mxDocument = m_app.Document
            AddHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            AddHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            AddHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
        End If

        m_mxDoc = m_app.Document

        ' SelectionChanged is hooked on the focus map's active view and is moved only when the
        ' focus map object has changed.
        If m_map Is m_mxDoc.FocusMap = False Then
            If Not m_map Is Nothing Then RemoveHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf Me.DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf Me.DSelChangedE
        End If

        ' FocusMapChanged on the page layout is rehooked in the same way, only when the layout
        ' object has changed.
        If m_pageLayout Is m_mxDoc.PageLayout = False Then
            If Not m_pageLayout Is Nothing Then RemoveHandler CType(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf Me.DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler CType(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf Me.DFocusMapChangedE
        End If
        OnSelectionChanged()
    End Sub

#End Region

    Private Sub OnMapsChanged()
        ' This uses the same focus-map rehook as OnNewOpenDoc, but any exception is swallowed, so
        ' a failed rehook never reaches ArcMap.
        If m_map Is m_mxDoc.FocusMap = False Then
            Try
                If Not m_map Is Nothing Then RemoveHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf Me.DSelChangedE
                m_map = m_mxDoc.FocusMap
                AddHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf Me.DSelChangedE
            Catch ex As Exception
                'throws error when running from another project..
            End Try
        End If
    End Sub

    Private Sub OnSelectionChanged()

    End Sub


End Class
