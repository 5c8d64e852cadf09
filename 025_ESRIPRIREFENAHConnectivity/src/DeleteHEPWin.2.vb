' Defines an ArcMap dockable window titled "HEP Editor" and registers it in ArcMap's dockable
' window category. OnCreate builds the frmDeleteHEPs form that ArcMap hosts, both through
' ChildHWND and through UserData. When the hook is an ArcMap application, OnCreate also stores its
' document, focus map and page layout. The event handlers compare those stored references with the
' live ones and move their subscriptions to any new object. Both handlers then call
' OnSelectionChanged, so OnCreate must run before ChildHWND or UserData is read.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

<Guid("24bb5409-a96a-4e94-98d8-5b30832a2f4e"), _
 ClassInterface(ClassInterfaceType.None), _
 ComClass("24bb5409-a96a-4e94-98d8-5b30832a2f4e", "41e981ea-e335-416a-b971-df9726de3ac9", "52f3adee-38f1-4c33-bd1a-6592bf268473")> _
Partial Public Class DeleteHEPWin
    Implements IDockableWindowDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds this class to ArcMap's dockable window
    ''' component category, which is how ArcMap finds it.
    ''' </summary>
    <ComRegisterFunction()> <ComVisible(False)> _
    Shared Sub OnRegister(ByVal regKey As String)
        'Register this dockable window with ArcMap's document-specific dockable window category
        MxDockableWindows.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and removes the class from the category added in OnRegister.
    ''' </summary>
    <ComVisible(False), ComUnregisterFunction()> _
    Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
    End Sub

#Region "IDockableWindowDef interface implementation"
    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Caption = "HEP Editor"
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' The form exists only after OnCreate has run, and reading Handle makes WinForms
            ' create the window handle if it does not exist yet.
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The form is created before the hook type check, so ChildHWND and UserData still have a form
    ''' when the hook is not an ArcMap application.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        m_dockWinForm = New frmDeleteHEPs()

        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook

                ' m_mxDoc and m_mxDocument hold the same document here; OnNewOpenDoc later
                ' compares m_mxDocument with the application's current document to detect a swap.
                m_mxDoc = m_app.Document()
                m_mxDocument = m_app.Document()
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout

                ' Runs only after the document, map and layout fields are assigned.
                SetupEvents()

            End If
        Catch ex As System.Exception
        End Try
    End Sub


    Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy
        Try

        Catch ex As System.Exception
        End Try
    End Sub

    Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            UserData = m_dockWinForm
        End Get
    End Property
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Each block compares by reference and acts only when ArcMap has replaced the object, so a
    ''' repeated event with the same objects attaches no duplicate handlers.
    ''' </summary>
    Private Sub OnNewOpenDoc()

        If m_mxDocument IsNot m_app.Document Then

            ' Handlers must be removed from the old document before the field is overwritten,
            ' because RemoveHandler needs the object they were added to.
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
            m_mxDocument = m_app.Document
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If

        ' this will cover when a new open document happens as well as focus 
        ' map changes and mapsadded deleted modifed ... etc
        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If

        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            RemoveHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If

        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Unlike OnNewOpenDoc, only the focus map's SelectionChanged subscription is moved here; page
    ''' layout and document handlers stay as they are.
    ''' </summary>
    Private Sub OnMapsChanged()

        If m_map IsNot m_mxDoc.FocusMap Then
            RemoveHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If


        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Called at the end of both handlers above, after subscriptions point at the current map.
    ''' </summary>
    Private Sub OnSelectionChanged()
    End Sub

#End Region

End Class
