' Supplies an ArcMap dockable window whose content is a frmProfileWin form, created in OnCreate
' and handed to the framework through ChildHWND and UserData. When hosted by ArcMap, OnCreate
' caches the application, its document, the focus map and the page layout, then calls SetupEvents.
' OnNewOpenDoc and OnMapsChanged compare the cached objects with the current ones and move event
' handlers to any object that changed. Those handlers cover the document's new, open and
' maps-changed events, the map's SelectionChanged and the layout's FocusMapChanged, and both
' methods then call OnSelectionChanged. OnDestroy detaches the handlers from whatever objects are
' still cached.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto


<System.Runtime.InteropServices.Guid("3AEF329C-46F1-4252-B480-98D68B151126")> _
<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", "3D379A2B-6D7E-40A7-A418-C9004731B08F", "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin

    Implements IDockableWindowDef

#Region "Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComVisible(False)> _
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        ' Adds the class to the ArcMap dockable windows category so the framework can find it;
        ' OnUnRegister below removes it again.
        MxDockableWindows.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComVisible(False)> _
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Dim captionText As String
            captionText = "River Profile."
            Return captionText
        End Get
    End Property

    Overloads Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' Hands over the handle of the form OnCreate builds, which makes that form the
            ' window's content.
            Return m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get

        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        ' The form is built before and outside the Try, so an exception from its constructor
        ' reaches the caller instead of being traced.
        m_dockWinForm = New frmProfileWin

        ' Cache the hook
        Try
            ' Only an ArcMap application is cached; any other hook leaves the application,
            ' document, map and layout fields as they were, and SetupEvents is not called.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_mxDoc = m_app.Document
                ' m_mxDoc and m_mxDocument refer to the same document object; every event cast on
                ' the document in this class goes through m_mxDocument.
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout
                SetupEvents()
            End If
        Catch e As Exception
            ' The exception is written to the trace listeners and swallowed, so OnCreate returns
            ' normally with the form already in place.
            System.Diagnostics.Trace.TraceError(e.ToString())
        End Try
    End Sub

    Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy
        ' Each removal is guarded because OnCreate sets these fields only when the hook was an
        ' ArcMap application.
        If m_mxDocument IsNot Nothing Then
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        If m_map IsNot Nothing Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        If m_pageLayout IsNot Nothing Then
            RemoveHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
    End Sub

    Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            Return m_dockWinForm
        End Get
    End Property

    Private Sub OnNewOpenDoc()
        ' Comparison operators share one precedence and group left to right, so this reads as
        ' (m_mxDocument Is m_app.Document) = False, which is true when the application now holds a
        ' different document object. The handlers are detached from the old document before the
        ' field is overwritten, otherwise they could no longer be removed from it.
        If m_mxDocument Is m_app.Document = False Then 'new mxDocument, release old properties
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
            m_mxDocument = CType(m_app.Document, MxDocument)
            m_mxDoc = m_app.Document
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        ' m_mxDoc was refreshed above, so the focus map and page layout are read from the current
        ' document; handlers move only when the object itself changed, so the same map never gets
        ' a second handler.
        If m_map Is m_mxDoc.FocusMap = False Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If

        If m_pageLayout Is m_mxDoc.PageLayout = False Then
            RemoveHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If

        ' Called whether or not any cached object changed.
        OnSelectionChanged()
    End Sub
    Private Sub OnMapsChanged()
        ' Checks only the focus map, leaving the document and page layout handlers as they are.
        If m_map Is m_mxDoc.FocusMap = False Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If

        OnSelectionChanged()
    End Sub
    Private Sub OnSelectionChanged()

    End Sub

End Class
