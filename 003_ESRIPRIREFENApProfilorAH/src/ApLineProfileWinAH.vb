' Hosts an ApFormProfileWinAH form in an ArcMap dockable window and keeps event handlers attached
' to whichever document, focus map and page layout ArcMap currently has. OnCreate builds the form,
' captures those objects and calls SetupEvents. OnNewOpenDoc and OnMapsChanged compare the stored
' objects with the live ones, move handlers from stale objects to current ones, then call
' OnSelectionChanged. OnDestroy detaches whatever handlers are still held.
Imports System.Runtime.InteropServices

<ComClass("afd649eb-1c5d-46f9-acfa-6c6f11f27bf6", "689ef5a4-c05a-4fec-a6cc-51f8f51746d1", "8e4d53f8-a6ea-415a-8dd6-bc9bf9b926dd")> _
Partial Public Class ApLineProfileWinAH
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration so ArcMap lists this class among its dockable windows.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)

        'Register the class with the Control category ID.
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Register(regKey)

    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)

        'Unregister the class with the Control category ID.
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Set in OnCreate, so ChildHWND must not be read before then.
    ''' </summary>
    Private m_dockWinForm As ApFormProfileWinAH
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Same document object as m_mxDoc, held as the coclass so it can be cast to
    ''' IDocumentEvents_Event when handlers are attached or removed.
    ''' </summary>
    Private m_mxDocument As ESRI.ArcGIS.ArcMapUI.MxDocument
    Private m_map As ESRI.ArcGIS.Carto.Map
    Private m_pageLayout As ESRI.ArcGIS.Carto.PageLayout

    Public Sub New()

    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            ' Date.Now is read on every call, so each read of Caption, and of Name, carries the
            ' current date and time.
            Caption = "River Line Profile. " & Date.Now.ToString

        End Get
    End Property


    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' Reading Handle creates the form's window handle if it does not exist yet, and
            ' ToInt32 narrows it to the Integer the interface expects.
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Name = Caption
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' Created before the Try so the form exists even when the hook is not an ArcMap
        ' application.
        m_dockWinForm = New ApFormProfileWinAH

        Try 'Catch exceptions
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

                m_app = hook
                m_mxDoc = m_app.Document
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout

                SetupEvents()

            End If
        Catch ex As Exception
            ' Errors while capturing the document or wiring events are shown to the user instead
            ' of reaching ArcMap.
            MsgBox(ex.ToString)
        End Try

    End Sub


    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        ' Each handler is removed only if its source was captured, so a window whose hook was not
        ' an ArcMap application can still be destroyed.
        If m_mxDocument IsNot Nothing Then
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        If m_map IsNot Nothing Then
            RemoveHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        If m_pageLayout IsNot Nothing Then
            RemoveHandler CType(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            UserData = m_dockWinForm
        End Get

    End Property

#Region "Arcmap Events Declaraions"

    ''' <summary>
    ''' Compares each stored object with the live one by reference, so an unchanged source keeps its
    ''' handlers. The document is checked first because the map and layout checks read from the
    ''' refreshed m_mxDoc.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        '>>>>>>>>>>>>>>>>>> Document Events <<<<<<<<<<<<<<<<<<<<<<
        If m_mxDocument IsNot m_app.Document Then
            'DETACH
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
            'ATTACH
            m_mxDocument = m_app.Document
            m_mxDoc = m_app.Document
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If

        '>>>>>>>>>>>>>>>>>> MapEvents <<<<<<<<<<<<<<<<<<<<<<
        If m_map IsNot m_mxDoc.FocusMap Then
            'DETACH
            RemoveHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            'ATTACH
            m_map = m_mxDoc.FocusMap
            AddHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        '>>>>>>>>>>>>>>>>>> Layout Events <<<<<<<<<<<<<<<<<<<<<<
        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            'DETACH
            RemoveHandler CType(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
            'ATTACH
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler CType(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If


        ' Runs selection handling once after rewiring, so the window follows the new map without
        ' waiting for a selection event.
        OnSelectionChanged()
    End Sub

    Private Sub OnMapsChanged()
        Try
            ' Only the focus map is rechecked here; document and page layout handlers stay as they
            ' are.
            If m_map IsNot m_mxDoc.FocusMap Then
                'DETACH
                RemoveHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
                'ATTACH
                m_map = m_mxDoc.FocusMap
                AddHandler CType(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            End If

            ' Any exception from the comparison, rewiring or this call is caught and discarded.
            OnSelectionChanged()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub OnSelectionChanged()
        Try


        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class
