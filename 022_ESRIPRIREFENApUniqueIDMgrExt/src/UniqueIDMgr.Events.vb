' Written for the build: the rest of UniqueIDMgr (UniqueIDMgr.cls.vb) that no file of the part
' holds. WireEvents attaches the editor's events to the handlers that RemoveEvents detaches, and
' mUniqueIDsLocal keeps the entries OnCurrentLayerChanged took from the current layer's workspace.
Imports ESRI.ArcGIS.Editor

Partial Public Class UniqueIDMgr
    Private Shared mUniqueIDsLocal As UniqueIDs

    Public Sub WireEvents()
        If m_editEvents Is Nothing Then Exit Sub
        dCreateFeature = New IEditEvents_OnCreateFeatureEventHandler(AddressOf OnCreateFeature)
        dCurrentLayerChanged = New IEditEvents_OnCurrentLayerChangedEventHandler(AddressOf OnCurrentLayerChanged)
        dSketchFinished = New IEditEvents_OnSketchFinishedEventHandler(AddressOf OnSratchFeatureFinish)
        AddHandler m_editEvents.OnCreateFeature, dCreateFeature
        AddHandler m_editEvents.OnCurrentLayerChanged, dCurrentLayerChanged
        AddHandler m_editEvents.OnSketchFinished, dSketchFinished
    End Sub
End Class
