' Defines an ArcMap dockable window that hosts an ApFormProfileWinAH form and keeps its event
' hookups pointed at the current document, focus map and page layout. OnCreate builds the form,
' caches the application objects from the hook and calls SetupEvents, while OnDestroy detaches
' each handler whose source field is set. OnNewOpenDoc and OnMapsChanged compare cached objects
' with live ones by reference, move handlers only for those that changed, then call
' OnSelectionChanged. ChildHWND and UserData return the form OnCreate creates, so they rely on
' OnCreate having run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

<ComClass("afd649eb-1c5d-46f9-acfa-6c6f11f27bf6", "689ef5a4-c05a-4fec-a6cc-51f8f51746d1", "8e4d53f8-a6ea-415a-8dd6-bc9bf9b926dd")> _
Partial Public Class ApLineProfileWinAH
    Implements IDockableWindowDef
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration; adding the class to the MxDockableWindows category is what
    ''' lets ArcMap find it as a dockable window.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        MxDockableWindows.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses OnRegister by removing the class from the same category.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region

#Region " Constructor, Properties, and Methods, etc. "
    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            ' Date.Now is read on every call, so the text carries the time of each read rather
            ' than a fixed title.
            Return "River Line Profile. " & Date.Now.ToString
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            Return m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            ' Returns the same text as Caption, timestamp included.
            Return Caption
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' The form is created outside the Try, so a failure here goes to the caller instead of the
        ' message box.
        m_dockWinForm = New ApFormProfileWinAH
        Try
            '
            'some one needs to provide the hook to the application
            'Could check if it is a valid application(a licensed one e.g. ArcMap or ArcCatalog)
            'could also get other objects e.g. the global display
            '
            If TypeOf (hook) Is IMxApplication Then
                ' A hook that is not an IMxApplication leaves every cached field Nothing and
                ' attaches no events.
                m_app = CType(hook, IApplication)

                m_mxDoc = CType(m_app.Document, IMxDocument)
                ' The document is kept both as IMxDocument for its properties and as the
                ' MxDocument class, which is what gets cast to IDocumentEvents_Event.
                m_mxDocument = CType(m_app.Document, MxDocument)
                m_map = CType(m_mxDoc.FocusMap, Map)
                m_pageLayout = CType(m_mxDoc.PageLayout, PageLayout)
                ' Set up the events with the document
                SetupEvents()
            End If
        Catch ex As Exception
            ' Errors are shown rather than rethrown, so the window can still exist with fields
            ' only partly set.
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        ' Each source is checked separately because OnCreate may have stopped partway and left
        ' later fields Nothing.
        If m_mxDocument IsNot Nothing Then
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
        End If
        If m_map IsNot Nothing Then
            RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        End If
        If m_pageLayout IsNot Nothing Then
            RemoveHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
        End If
    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Return m_dockWinForm
        End Get
    End Property

    'This function is used to attach the events to the document
    'and the current map.
    'It will attach the events again if the document has changed.
    ' This will need to be called when the docment or map change.
    Private Sub OnNewOpenDoc()
        'Check the document
        If m_mxDocument IsNot m_app.Document Then
            ' Reference comparison moves handlers only when a different document object appears,
            ' so repeated calls never attach twice; the old one is detached first because its
            ' field is about to be overwritten.
            If m_mxDocument IsNot Nothing Then
                RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
                RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
                RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
            End If
            m_mxDocument = CType(m_app.Document, MxDocument)
            m_mxDoc = CType(m_app.Document, IMxDocument)
            ' Set up the events
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
        End If
        'Check the map
        If m_map IsNot m_mxDoc.FocusMap Then
            If m_map IsNot Nothing Then
                RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
            End If
            ' Example: switching focus from map A to map B removes SelectionChanged from A and
            ' adds it to B.
            m_map = CType(m_mxDoc.FocusMap, Map)
            AddHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        End If
        'Check the layout
        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            If m_pageLayout IsNot Nothing Then
                RemoveHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
            End If
            m_pageLayout = CType(m_mxDoc.PageLayout, PageLayout)
            ' FocusMapChanged comes from the page layout, which is why the layout is tracked apart
            ' from the maps.
            AddHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
        End If
        ' Runs even when nothing changed; unlike OnMapsChanged this method has no Try, so
        ' exceptions leave it.
        OnSelectionChanged()
    End Sub

    Private Sub OnMapsChanged()
        ' Only the focus map is rechecked here, and any exception is caught and dropped, so a
        ' failed rebind passes silently.
        Try
            'Check the map
            If m_map IsNot m_mxDoc.FocusMap Then
                If m_map IsNot Nothing Then
                    RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
                End If
                m_map = CType(m_mxDoc.FocusMap, Map)
                AddHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
            End If
            OnSelectionChanged()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Called at the end of both rebinding methods; the body has no statements, so those calls do
    ''' nothing as written.
    ''' </summary>
    Private Sub OnSelectionChanged()

    End Sub
#End Region

End Class
