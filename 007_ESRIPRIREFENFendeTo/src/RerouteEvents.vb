' RerouteEvents of the classes that call it from OnCreate/init: each ties its document event
' handler fields to the current document (dropping the tie to the one before), so the handlers
' the classes declare run on the document's events.
Imports ESRI.ArcGIS.ArcMapUI

Partial Public Class SubbasinDivideTool
    Private m_eventsDoc As IDocumentEvents_Event

    Private Sub RerouteEvents()
        If m_eventsDoc IsNot Nothing Then
            RemoveHandler m_eventsDoc.ActiveViewChanged, mxDoc_ActiveViewChangedEvt
            RemoveHandler m_eventsDoc.MapsChanged, mxDoc_MapsChangeEvt
        End If
        m_eventsDoc = TryCast(m_doc, IDocumentEvents_Event)
        If m_eventsDoc Is Nothing Then Return
        mxDoc_ActiveViewChangedEvt = New IDocumentEvents_ActiveViewChangedEventHandler(AddressOf MxDoc_ActiveViewChanged)
        mxDoc_MapsChangeEvt = New IDocumentEvents_MapsChangedEventHandler(AddressOf MxDoc_MapsChanged)
        AddHandler m_eventsDoc.ActiveViewChanged, mxDoc_ActiveViewChangedEvt
        AddHandler m_eventsDoc.MapsChanged, mxDoc_MapsChangeEvt
    End Sub
End Class

Partial Public Class RiverMerge
    Private m_eventsDoc As IDocumentEvents_Event

    Private Sub RerouteEvents()
        If m_eventsDoc IsNot Nothing Then RemoveHandler m_eventsDoc.ActiveViewChanged, mxDoc_ActiveViewChangedEvt
        m_eventsDoc = TryCast(m_doc, IDocumentEvents_Event)
        If m_eventsDoc Is Nothing Then Return
        mxDoc_ActiveViewChangedEvt = New IDocumentEvents_ActiveViewChangedEventHandler(AddressOf MxDoc_ActiveViewChanged)
        AddHandler m_eventsDoc.ActiveViewChanged, mxDoc_ActiveViewChangedEvt
    End Sub
End Class

Partial Public Class frmHMSElementList
    Private m_eventsDoc As IDocumentEvents_Event

    ''' <summary>A document opened later fills the element list again from its configuration.</summary>
    Private Sub RerouteEvents()
        If m_eventsDoc IsNot Nothing Then RemoveHandler m_eventsDoc.OpenDocument, mxDoc_OpenDocumentEvt
        m_eventsDoc = TryCast(m_doc, IDocumentEvents_Event)
        If m_eventsDoc Is Nothing Then Return
        mxDoc_OpenDocumentEvt = New IDocumentEvents_OpenDocumentEventHandler(AddressOf MxDoc_OpenDocument)
        AddHandler m_eventsDoc.OpenDocument, mxDoc_OpenDocumentEvt
    End Sub

    Private Sub MxDoc_OpenDocument()
        init()
    End Sub
End Class
