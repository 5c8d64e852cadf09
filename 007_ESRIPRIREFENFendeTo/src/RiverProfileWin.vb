' Defines an ArcMap dockable window that hosts a frmProfileWin form and keeps its event
' subscriptions on whichever document, focus map and page layout are current. OnCreate builds the
' form and, when hosted by ArcMap, captures the application, document, focus map and page layout
' before SetupEvents runs. OnNewOpenDoc and OnMapsChanged later move subscriptions from stale
' objects to the current ones, and OnDestroy detaches them. The fields m_app, m_mxDoc,
' m_mxDocument, m_map and m_pageLayout are shared by all of these.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", "3D379A2B-6D7E-40A7-A418-C9004731B08F", "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        ' Adds the class to ArcMap's dockable window category; regKey comes from the COM
        ' registration process.
        MxDockableWindows.Register(regKey)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Caption = "River Profile."
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' Reads the form's window handle, so the form must already exist; OnCreate builds it
            ' before anything that can fail.
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate

        ' Created outside the Try so that ChildHWND and UserData still have a form when the hook
        ' is not an ArcMap application or setup throws.
        m_dockWinForm = New frmProfileWin

        Try
            ' Only an ArcMap host gets document tracking. Any other hook leaves the fields
            ' Nothing, which OnDestroy checks for.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_mxDoc = m_app.Document
                ' The same document goes into both fields. m_mxDocument is the one compared and
                ' subscribed for document events, while m_mxDoc supplies FocusMap and PageLayout.
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout
                Call SetupEvents() 'Set up event handlers
            End If

        Catch ex As Exception
            ' Setup errors are only traced, so the window still opens, possibly without its event
            ' handlers attached.
            System.Diagnostics.Trace.TraceError(ex.ToString())
        End Try

    End Sub

    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        ' Each detach is guarded because the fields stay Nothing when OnCreate skipped the ArcMap
        ' branch.
        If m_mxDocument IsNot Nothing Then
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        If m_map IsNot Nothing Then
            RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        If m_pageLayout IsNot Nothing Then
            RemoveHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            ' Hands out the hosted form so callers can reach it through the dockable window.
            UserData = m_dockWinForm
        End Get
    End Property

    ''' <summary>
    ''' Brings subscriptions up to date after a document is created or opened. Each tracked object
    ''' is compared by reference with the current one, and only objects that changed are rebound.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        m_mxDoc = m_app.Document
        If m_mxDocument IsNot m_app.Document Then
            ' Handlers are removed while the field still holds the old document. Reassigning first
            ' would leave the old document subscribed and the remove would do nothing.
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
            m_mxDocument = m_app.Document
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler DirectCast(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        ' FocusMap and PageLayout come from m_mxDoc, refreshed at the top, so they belong to the
        ' new document.
        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            RemoveHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler DirectCast(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
        ' Called only after all rebinding, so it runs against the current map.
        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Reacts to a change in the document's maps. Only the focus map subscription can go stale
    ''' here, so the document and page layout handlers stay untouched.
    ''' </summary>
    Private Sub OnMapsChanged()
        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler DirectCast(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        OnSelectionChanged()
    End Sub

    Private Sub OnSelectionChanged()
    End Sub

End Class
