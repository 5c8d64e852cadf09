Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

''' <summary>
''' Written for the build (the project's own part of ApLineProfileWinAH was missing; from its callers in
''' ApLineProfileWinAH.vb): wires the document, focus map and page layout events that OnNewOpenDoc and OnMapsChanged
''' re-wire when these change.
''' </summary>
Partial Public Class ApLineProfileWinAH
    Private Sub SetupEvents()
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
        AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
    End Sub

    Private Sub DNewDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DOpenDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DMapsChangedE()
        OnMapsChanged()
    End Sub

    Private Sub DSelChangedE()
        OnSelectionChanged()
    End Sub

    Private Sub DFocusMapChangedE()
        OnMapsChanged()
    End Sub
End Class
