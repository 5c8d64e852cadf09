Imports ESRI.ArcGIS.ArcMapUI

Namespace ESRI.PRIREFEN.ApFramework
' Members of ApProgworkMgr that ApprogworkMgr.vb (and its C# repeat) use and no file defines:
' the document events, the name of the debug-level parameter and the cached locations.
Partial Public Class ApProgworkMgr

    ''' <summary>The document's events (the pApp setter fills it from the document).</summary>
    Private m_pDocEvents As IDocumentEvents_Event
    ''' <summary>Name of the debug-level node under ProgParams (the parameter other parts read as ApDebug).</summary>
    Private sDebugNodeName As String = "ApDebug"
    ''' <summary>"FrameworkConfig/DefaultConfig/ProgParams/", set by iniConstants.</summary>
    Private DefaultConfigPath As String = ""
    ''' <summary>The last schema database location set, for GetSchemaDatabaseLocation.</summary>
    Private sSchemaDatabaseLocation As String = ""
    ''' <summary>The message of the last output check (VerifyOutput).</summary>
    Private sMsg As String = ""

    ''' <summary>Attaches the m_pDocEvents_* handlers to the document's events.</summary>
    Private Sub WireDocumentEvents(ByVal pDoc As Object)
        Dim pEvents As IDocumentEvents_Event = TryCast(pDoc, IDocumentEvents_Event)
        If pEvents Is Nothing Then Return
        m_pDocEvents = pEvents
        AddHandler m_pDocEvents.OpenDocument, AddressOf m_pDocEvents_DocOpened
        AddHandler m_pDocEvents.NewDocument, AddressOf m_pDocEvents_DocNew
        AddHandler m_pDocEvents.ActiveViewChanged, AddressOf m_pDocEvents_ActiveViewChanged
    End Sub

    ''' <summary>Detaches the handlers that WireDocumentEvents attached.</summary>
    Private Sub RemoveDocumentEvents()
        If m_pDocEvents Is Nothing Then Return
        RemoveHandler m_pDocEvents.OpenDocument, AddressOf m_pDocEvents_DocOpened
        RemoveHandler m_pDocEvents.NewDocument, AddressOf m_pDocEvents_DocNew
        RemoveHandler m_pDocEvents.ActiveViewChanged, AddressOf m_pDocEvents_ActiveViewChanged
    End Sub

End Class

End Namespace
