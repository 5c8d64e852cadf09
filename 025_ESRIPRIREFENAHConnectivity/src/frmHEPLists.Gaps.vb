Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The RerouteEvents the two HEP list forms call from init: the document's OpenDocument and
''' ActiveViewChanged events go to the form's handleEvents, once (an earlier subscription is dropped).
''' </summary>
Friend Module HEPListEvents
    Friend Sub Reroute(ByVal doc As IMxDocument, ByVal handler As System.Action,
                       ByRef openDoc As IDocumentEvents_OpenDocumentEventHandler,
                       ByRef activeViewChanged As IDocumentEvents_ActiveViewChangedEventHandler)
        Dim pEvents As IDocumentEvents_Event = TryCast(doc, IDocumentEvents_Event)
        If pEvents Is Nothing Then Return
        If openDoc IsNot Nothing Then RemoveHandler pEvents.OpenDocument, openDoc
        If activeViewChanged IsNot Nothing Then RemoveHandler pEvents.ActiveViewChanged, activeViewChanged
        openDoc = New IDocumentEvents_OpenDocumentEventHandler(AddressOf handler.Invoke)
        activeViewChanged = New IDocumentEvents_ActiveViewChangedEventHandler(AddressOf handler.Invoke)
        AddHandler pEvents.OpenDocument, openDoc
        AddHandler pEvents.ActiveViewChanged, activeViewChanged
    End Sub
End Module

Partial Class frmHEPList
    Private Sub RerouteEvents()
        HEPListEvents.Reroute(m_doc, AddressOf handleEvents, mxDoc_OpenDocumentEvt, mxDoc_ActiveViewChanged)
    End Sub
End Class

Partial Class frmHEPLayersList
    Private Sub RerouteEvents()
        HEPListEvents.Reroute(m_doc, AddressOf handleEvents, mxDoc_OpenDocumentEvt, mxDoc_ActiveViewChanged)
    End Sub
End Class
