Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The state DeleteHEPWin keeps and the event wiring its OnCreate calls: the window's form, the
''' application, its document, focus map and page layout, and the handlers of their events.
''' </summary>
Partial Public Class DeleteHEPWin
    Private m_dockWinForm As frmDeleteHEPs
    Private m_app As IApplication
    Private m_mxDoc As IMxDocument
    Private m_mxDocument As IMxDocument
    Private m_map As IMap
    Private m_pageLayout As IPageLayout

    Private DNewDocE As IDocumentEvents_NewDocumentEventHandler
    Private DOpenDocE As IDocumentEvents_OpenDocumentEventHandler
    Private DMapsChangedE As IDocumentEvents_MapsChangedEventHandler
    Private DSelChangedE As IActiveViewEvents_SelectionChangedEventHandler
    Private DFocusMapChangedE As IActiveViewEvents_FocusMapChangedEventHandler

    ''' <summary>
    ''' A new or opened document rewires everything (OnNewOpenDoc), a change of the maps or of the
    ''' focus map rewires the map (OnMapsChanged), a selection refreshes the window.
    ''' </summary>
    Private Sub SetupEvents()
        DNewDocE = New IDocumentEvents_NewDocumentEventHandler(AddressOf OnNewOpenDoc)
        DOpenDocE = New IDocumentEvents_OpenDocumentEventHandler(AddressOf OnNewOpenDoc)
        DMapsChangedE = New IDocumentEvents_MapsChangedEventHandler(AddressOf OnMapsChanged)
        DSelChangedE = New IActiveViewEvents_SelectionChangedEventHandler(AddressOf OnSelectionChanged)
        DFocusMapChangedE = New IActiveViewEvents_FocusMapChangedEventHandler(AddressOf OnMapsChanged)
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE
        AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
    End Sub
End Class
