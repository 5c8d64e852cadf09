Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Written for the build: the piece of the seed point list init calls that no piece of the form declared.
''' </summary>
Partial Public Class frmICPRSeedPointList
    ''' <summary>
    ''' Routes the document's OpenDocument and ActiveViewChanged events (the two handler fields the form
    ''' declares) to handleEvents, unhooking the earlier routing first so a second init hooks them once.
    ''' </summary>
    Private Sub RerouteEvents()
        If m_doc Is Nothing Then Exit Sub
        Dim docEvents As IDocumentEvents_Event = CType(m_doc, IDocumentEvents_Event)
        If Not mxDoc_OpenDocumentEvt Is Nothing Then RemoveHandler docEvents.OpenDocument, mxDoc_OpenDocumentEvt
        If Not mxDoc_ActiveViewChanged Is Nothing Then RemoveHandler docEvents.ActiveViewChanged, mxDoc_ActiveViewChanged
        mxDoc_OpenDocumentEvt = New IDocumentEvents_OpenDocumentEventHandler(AddressOf handleEvents)
        mxDoc_ActiveViewChanged = New IDocumentEvents_ActiveViewChangedEventHandler(AddressOf handleEvents)
        AddHandler docEvents.OpenDocument, mxDoc_OpenDocumentEvt
        AddHandler docEvents.ActiveViewChanged, mxDoc_ActiveViewChanged
    End Sub
End Class
