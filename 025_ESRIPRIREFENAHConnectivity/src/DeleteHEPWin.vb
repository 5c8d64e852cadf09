' Hosts a frmDeleteHEPs form as an ArcMap dockable window titled "HEP Editor" and keeps its event
' handlers attached to whichever document, focus map and page layout are current. OnCreate caches
' the application, document, focus map and page layout, then calls SetupEvents. Later,
' OnNewOpenDoc and OnMapsChanged compare each cached object with the live one, move the matching
' handler delegates across, and finish with OnSelectionChanged. These handlers read m_app and
' m_mxDoc, so OnCreate must have run with an ArcMap hook first.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports System
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.ComTypes

<ComClass("24bb5409-a96a-4e94-98d8-5b30832a2f4e", "41e981ea-e335-416a-b971-df9726de3ac9", "52f3adee-38f1-4c33-bd1a-6592bf268473")> _
Partial Public Class DeleteHEPWin
    Implements IDockableWindowDef


    'The DeleteHEPWin class implements the IDockableWindowDef methods

    ' ESRI DockableWindow Registration Methods
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Shared Sub OnRegister(ByVal regKey As String)
        ' Register the docking window with the Desktop Document Window Collection
        MxDockableWindows.Register(regKey)
    End Sub

    ''' <summary>
    ''' Mirrors OnRegister, taking the class back out of the dockable window category when the
    ''' assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Shared Sub OnUnRegister(ByVal regKey As String)
        ' UnRegister the docking window with the Desktop Document Window Collection
        MxDockableWindows.Unregister(regKey)
    End Sub

    ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Caption = "HEP Editor"
        End Get
    End Property
    ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' ArcMap embeds the form by its window handle, so m_dockWinForm must already exist,
            ' which only happens once OnCreate has run.
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get
        End Get
    End Property

    ' IDockableWindowDef.OnCreate is called after the Desktop is         
    ' created. Hook is the top-level Application object.                 
    Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        ' Create the form to be displayed in this DockableWindow         
        m_dockWinForm = New frmDeleteHEPs
        Try
            ' Only an IMxApplication hook fills the cached references and calls SetupEvents; any
            ' other hook leaves them unset.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_mxDoc = m_app.Document
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout
                ' Called after all four references are cached, so it sees the current document,
                ' focus map and page layout.
                SetupEvents()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' IDockableWindowDef.OnDestroy is called before the Desktop is       
    ' destroyed.                                                         
    Sub OnDestroy() Implements IDockableWindowDef.OnDestroy

    End Sub

    ' IDockableWindowDef.UserData can be used to store
    ' arbitrary user-defined data.                                      
    ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            ' Hands back the form instance itself, so callers of UserData reach the same form that
            ' ChildHWND embeds.
            UserData = m_dockWinForm
        End Get
    End Property
    Private Sub OnNewOpenDoc()

        ' This is a reference comparison; when another document has replaced the cached one, the
        ' handlers move from the old object to the new one. Each RemoveHandler must receive the
        ' same delegate instance that AddHandler used, or the old subscription stays attached.
        If m_mxDocument IsNot m_app.Document Then
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
            m_mxDocument = m_app.Document
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
        End If

        ' The same swap for the focus map, so SelectionChanged is only heard from the map now in
        ' focus.
        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        End If
        ' A new document brings its own page layout, whose FocusMapChanged must be rewired the
        ' same way.
        If (m_pageLayout IsNot m_mxDoc.PageLayout) Then
            RemoveHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
        End If

        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Adding or removing maps can change the focus map, so only the map's SelectionChanged handler
    ''' is moved here.
    ''' </summary>
    Private Sub OnMapsChanged()
        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        End If
        OnSelectionChanged()
    End Sub

    Private Sub OnSelectionChanged()
    End Sub
End Class
