' Defines an ArcMap dockable window that hosts a frmMain form, and a three-item toolbar; both
' register themselves with ArcGIS through COM registration functions. On creation the window
' stores the application, its document, the focus map and the page layout, then subscribes to
' events. OnNewOpenDoc rewires the document, selection and focus-map handlers whenever the
' document, focus map or page layout object changes. It removes handlers from the old object
' before adding them to the new one, so each object carries one subscription. OnMapsChanged does
' the same for the focus map alone.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

<ComClass("c1f1d4f2-3e18-4bed-b9d9-f06c9b5b27b4", "91e7ccd5-2161-46cd-be8a-edc1ed23ff0b", "8dc1a29f-b50f-44bd-8f39-ffe1d755e014")> _
Partial Public Class MainWin
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration passes the class's registry key here, and MxDockableWindows files the class
    ''' under ArcMap's dockable window category so ArcMap can list it.
    ''' </summary>
    <Runtime.InteropServices.ComRegisterFunction()> <ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        'Register and unregister the AddIn with ArcGIS
        MxDockableWindows.Register(regKey)
    End Sub

    <Runtime.InteropServices.ComUnregisterFunction()> <ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Created in OnCreate, then exposed both as the child window handle and as UserData, so both
    ''' properties need OnCreate to have run first.
    ''' </summary>
    Private m_dockWinForm As frmMain

    Private m_app As IApplication
    Private m_mxDoc As IMxDocument
    Private m_pageLayout As PageLayout
    Private m_map As Map
    ''' <summary>
    ''' Holds the same document as m_mxDoc but as the class type; document event handlers are
    ''' attached to it, and it is compared by reference to detect a document switch.
    ''' </summary>
    Private m_mxDocument As MxDocument


    '--Runtime Behavior
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Return "GRAIP Lite"
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' ArcMap places this window handle inside its dockable frame.
            Return m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Return "GRAIPLite"
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' The form is created before the Try, so ChildHWND and UserData return a form even when
        ' the hook is not ArcMap or setup throws.
        m_dockWinForm = New frmMain

        Try
            ' Fields and events are set only when hosted in ArcMap; otherwise they stay Nothing.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_mxDoc = m_app.Document
                m_mxDocument = m_app.Document
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout

                SetupEvents()

            End If
        Catch ex As Exception
            ' Any setup failure is shown to the user and swallowed, which can leave the fields
            ' only partly assigned.
            MsgBox("GRAIP Lite could not be set up: " & ex.ToString(), MsgBoxStyle.Exclamation, "GRAIP Lite")
        End Try
    End Sub


    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        Try
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Return m_dockWinForm
        End Get
    End Property

    ''' <summary>
    ''' Each check compares object references, so it reacts only when ArcMap hands back a different
    ''' document, map or layout object.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        If m_mxDocument IsNot m_app.Document Then
            If m_mxDocument IsNot Nothing Then
                ' The handlers are detached from the old document first; otherwise it would keep
                ' calling back into this window alongside the new one.
                RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
                RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
                RemoveHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
            End If
            m_mxDocument = m_app.Document 'Assign new mxdocument to variable
            'Connect to new document events
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler CType(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If

        ' Refreshed on every call because the focus map and page layout checks below read from it.
        m_mxDoc = m_app.Document

        'Check for new focus map.
        If m_map IsNot m_mxDoc.FocusMap Then
            ' For example, when the focus map moves from map A to map B, the handler leaves A and
            ' joins B; if the same object is returned, nothing changes and no second subscription
            ' is added.
            If m_map IsNot Nothing Then RemoveHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap
            AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If

        'Check for new focus PageLayout
        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            If m_pageLayout IsNot Nothing Then RemoveHandler DirectCast(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler DirectCast(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If

        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Uses m_mxDoc as last stored, so it assumes the document has not been swapped since
    ''' OnNewOpenDoc ran.
    ''' </summary>
    Private Sub OnMapsChanged()
        If m_map IsNot m_mxDoc.FocusMap Then
            ' Errors while rewiring the selection handler are ignored.
            Try
                If m_map IsNot Nothing Then RemoveHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
                m_map = m_mxDoc.FocusMap
                AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
            Catch ex As Exception
            End Try
        End If
    End Sub


    Private Sub OnSelectionChanged()
    End Sub

End Class

''' <summary>
''' Toolbar definition that ArcMap queries for the commands it shows.
''' </summary>
<ComClass("647929b5-8d03-4957-92d1-05ef00fcc21c", "bb8ae2d7-ad11-4d53-a4e8-2790a4cfb8a5", "da7cae1e-d1b9-4f86-8556-73fe6ca32d3a")> _
Public Class toolbar
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef


#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ' Registers the class under ArcMap's command bar category.
        MxCommandBars.Register(regKey)

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        MxCommandBars.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' Positions 0 to 2 map to command IDs; any other position leaves itemDef unchanged. Setting
    ''' Group to False means no separator appears before an item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLMain"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLCreateRoad"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLHelp"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must match the number of positions GetItemInfo handles.
            ItemCount = 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "GRAIPLite"
        End Get
    End Property

    '
    ' The caption of the Toolbar. (only used when the toolbar 
    ' is not docked)
    '
    Public ReadOnly Property Caption() As String Implements _
    ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "GRAIP Lite"
        End Get
    End Property

End Class
