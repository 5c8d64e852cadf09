Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Written for the build (the project's own panel form was missing; its members from the callers GLMain,
''' GLCreateRoad and MainWin): the GRAIP Lite panel shown in the dockable window. init lists the alternatives of the
''' work geodatabase's GLAlternatives table; Open Analysis shows the alternative of the focus map (a map is named
''' after its alternative, as GLCreateRoad looks it up) with the number of roads in its target layer.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lstAlternatives As New ListBox With {.Name = "lstAlternatives", .Dock = DockStyle.Fill}
    Friend WithEvents lblAnalysis As New Label With {.Name = "lblAnalysis", .Dock = DockStyle.Bottom, .Height = 40}
    Friend WithEvents btnOpenAnalysis As New Button With {.Name = "btnOpenAnalysis", .Dock = DockStyle.Bottom, .Text = "Open Analysis"}

    Private m_pDockWin As IDockableWindow
    Private m_progMgr As ApProgworkMgr
    Private m_doc As IMxDocument
    Private m_wsAdmin As IWorkspace
    Private m_wsWork As IWorkspace
    Private m_alternatives As New GLAlternatives

    Public Sub New()
        Me.Text = "GRAIP Lite"
        Me.Controls.Add(lstAlternatives)
        Me.Controls.Add(lblAnalysis)
        Me.Controls.Add(btnOpenAnalysis)
    End Sub

    ''' <summary>
    ''' Keeps the panel's window, framework, document and workspaces and lists the work geodatabase's alternatives
    ''' (none when it has no GLAlternatives table). sError stays empty when the panel can be shown.
    ''' </summary>
    Public Function init(ByVal pDockWin As IDockableWindow, ByVal pApProgMgr As ApProgworkMgr, ByVal pDoc As IMxDocument,
                         ByVal wsAdmin As IWorkspace, ByVal wsWork As IWorkspace, ByRef sError As String) As Boolean
        sError = ""
        m_pDockWin = pDockWin
        m_progMgr = pApProgMgr
        m_doc = pDoc
        m_wsAdmin = wsAdmin
        m_wsWork = wsWork
        m_alternatives = New GLAlternatives
        lstAlternatives.Items.Clear()
        Dim pTable As ITable = Nothing
        If wsWork IsNot Nothing Then pTable = m_progMgr.pUtils.OpenTable(wsWork, "GLAlternatives")
        If pTable IsNot Nothing Then
            Dim pCursor As ICursor = pTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow
            While pRow IsNot Nothing
                Dim oAlt As New GLAlternative(pRow)
                m_alternatives.Analyses.Add(oAlt)
                lstAlternatives.Items.Add(oAlt.AnalysisName)
                pRow = pCursor.NextRow
            End While
        End If
        Return True
    End Function

    Private Sub btnOpenAnalysis_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenAnalysis.Click
        Dim pMap As IMap = m_doc.FocusMap
        Dim lAlts As List(Of GLAlternative) = m_alternatives.GetAnalysisByName(pMap.Name)
        If lAlts.Count = 0 Then
            lblAnalysis.Text = "No alternative named " & pMap.Name & "."
            Exit Sub
        End If
        Dim oAlt As GLAlternative = lAlts(0)
        lstAlternatives.SelectedItem = oAlt.AnalysisName
        Dim pLayer As IFeatureLayer = TryCast(m_progMgr.pUtils.GetpLayerByDatasetName(pMap, oAlt.TargetLayer, m_wsWork.PathName), IFeatureLayer)
        If pLayer Is Nothing Then
            lblAnalysis.Text = oAlt.AnalysisName & ": target layer " & oAlt.TargetLayer & " is not in the map."
        Else
            lblAnalysis.Text = oAlt.AnalysisName & ": " & pLayer.FeatureClass.FeatureCount(Nothing) & " roads in " & oAlt.TargetLayer & "."
        End If
    End Sub
End Class
