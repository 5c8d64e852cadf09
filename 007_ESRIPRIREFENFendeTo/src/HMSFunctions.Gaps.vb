' Members of HMSFunctions that its callers use and that stand nowhere else: the Create HMS Project
' dialog the command keeps on its HMSFunctions (CreateHMSProject.vb) and the status bar message of
' the identify tool (IdentifyContributingArea.vb).
Imports ESRI.ArcGIS.Framework

Partial Public Class HMSFunctions

    ''' <summary>The Create HMS Project dialog last opened through this HMSFunctions (Nothing before).</summary>
    Public Property CreateHMSProject As frmCreateHMSProject

    ''' <summary>Shows sMsg in the first pane of the application's status bar.</summary>
    Public Shared Sub setStatusBar(ByVal pApp As IApplication, ByVal sMsg As String)
        pApp.StatusBar.Message(0) = sMsg
    End Sub

End Class
