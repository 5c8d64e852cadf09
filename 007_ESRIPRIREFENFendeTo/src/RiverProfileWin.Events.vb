' The rest of RiverProfileWin (its members stand in CustomArcActions.vb): the profile form it
' shows and the document, map and layout events it follows (OnCreate calls SetupEvents).
Partial Public Class RiverProfileWin

    Private m_dockWinForm As frmProfileWin

    ''' <summary>Follows the document (new, open, maps changed), the focus map's selection and the layout's focus map.</summary>
    Private Sub SetupEvents()
        AddHandler m_mxDocument.NewDocument, AddressOf DNewDocE
        AddHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
        AddHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
        If m_map IsNot Nothing Then AddHandler m_map.SelectionChanged, AddressOf DSelChangedE
        If m_pageLayout IsNot Nothing Then AddHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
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
