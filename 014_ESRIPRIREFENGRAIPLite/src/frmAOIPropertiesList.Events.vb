Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Written for the build (the project's own part of frmAOIPropertiesList was missing; from init, its caller): routes the open
''' document's OpenDocument and ActiveViewChanged events to handleEvents, once, while a document is set.
''' </summary>
Partial Public Class frmAOIPropertiesList
    Private Sub RerouteEvents()
        If m_doc Is Nothing OrElse mxDoc_OpenDocumentEvt IsNot Nothing Then Exit Sub
        mxDoc_OpenDocumentEvt = New IDocumentEvents_OpenDocumentEventHandler(AddressOf handleEvents)
        mxDoc_ActiveViewChanged = New IDocumentEvents_ActiveViewChangedEventHandler(AddressOf handleEvents)
        AddHandler CType(m_doc, IDocumentEvents_Event).OpenDocument, mxDoc_OpenDocumentEvt
        AddHandler CType(m_doc, IDocumentEvents_Event).ActiveViewChanged, mxDoc_ActiveViewChanged
    End Sub
End Class
