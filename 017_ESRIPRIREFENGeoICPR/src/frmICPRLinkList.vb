' A form fills a drop-down with link names read from the ICPRLinksManual node of the
' ArcHydroTools.xml configuration. Picking an entry activates a create-link command as ArcMap's
' current tool. The command lives on a shortcut-menu command bar that the form creates once and
' keeps. init must run first, because it loads the list and its final selection fires the
' selection handler. The handler reports the choice on the progress manager and signals any
' completion listener.
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework


Public Class frmICPRLinkList
    Private progMgr As ApProgworkMgr
    ''' <summary>
    ''' True only while init fills the combo box; the Finally block clears it even when loading
    ''' fails.
    ''' </summary>
    Private bIsLoading As Boolean
    Private apFields As ApFields
    Private apField As ApField
    Dim iStart As Integer
    Dim m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Dim mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    Public pComplete As ESRI.ArcGIS.SystemUI.ICompletionNotify
    ''' <summary>
    ''' Created on the first selection and reused afterwards, so a new bar is not made for each
    ''' selection.
    ''' </summary>
    Private m_pGeoICPRCmdBar As ICommandBar

#Region "Form Class Events"

    Private Sub LayerRolesForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

#End Region

    Public Function init() As Boolean
        Try

            Me.iStart = 0
            Me.bIsLoading = True
            progMgr = ApConfigWork.apProgMgr
            Me.cboICPRLink.Items.Clear()

            progMgr.LoadXml(ApConfig.AppPath & "ArcHydroTools.xml")
            Dim nodeParams As System.Xml.XmlNode = progMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "ICPRLinksManual", "", "")
            'check for nothing
            If (nodeParams Is Nothing) Then
                MsgBox("Node: " & "ICPRLinksManual" & " does not exist in the ICPR function configuration under " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
                Exit Function
            End If
            Dim nd As XmlNode
            Dim iCount As Integer = 0
            ' Each child node adds its Name attribute in document order, so combo index i matches
            ' child node i.
            For iCount = 0 To nodeParams.ChildNodes.Count - 1
                nd = nodeParams.ChildNodes.Item(iCount)
                cboICPRLink.Items.Add(nd.Attributes.GetNamedItem("Name").Value)
            Next
            ' Changing the selection from none to 0 raises SelectedIndexChanged, so init also
            ' activates the tool. If the node has no children, this throws and the Catch below
            ' shows the error.
            cboICPRLink.SelectedIndex = 0


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            bIsLoading = False
        End Try
    End Function


    ''' <summary>
    ''' Returns True on every path, whether or not loading is in progress.
    ''' </summary>
    Private Function validateChange() As Boolean
        Dim bCancel As Boolean = True

        If Not bIsLoading Then
            If (Not apFields Is Nothing) Then

            End If
        Else
            bCancel = True
        End If
        'Return the "cancel" flag
        Return bCancel
    End Function

    Private Sub cboICPRNode_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboICPRLink.SelectedIndexChanged
        Dim pCBar As ICommandBars
        Try
            pCBar = ApConfigWork.pApp.Document.CommandBars
            Dim pCmd(1) As ICommandItem

            Try
                Dim pCmdBar As ICommandBar

                ' Add the tool to a new command bar
                If m_pGeoICPRCmdBar Is Nothing Then
                    m_pGeoICPRCmdBar = pCBar.Create("GeoICPR", esriCmdBarType.esriCmdBarTypeShortcutMenu)
                End If
                pCmdBar = m_pGeoICPRCmdBar

                Dim pComID As New UID
                pComID.Value = "ESRI.PRIREFEN.GeoICPR.CreateICPRLink"
                ' Looking the command up before adding it keeps repeated selections from adding a
                ' second copy to the bar.
                pCmd(0) = pCmdBar.Find(pComID)
                If pCmd(0) Is Nothing Then
                    pCmd(0) = pCmdBar.Add(pComID)
                End If

                ' Set the new tool as the current tool
                ApConfigWork.pApp.CurrentTool = pCmd(0)

                ' Show the message on the process progress bar
                ApConfigWork.apProgMgr.SetMsg("You selected: " & cboICPRLink.Text)

                ' Completion is signalled on both the success and the error path, so a listener is
                ' notified either way.
                If Not pComplete Is Nothing Then
                    pComplete.SetComplete()
                End If

            Catch ex As Exception
                MsgBox(Me.GetType.ToString & ", " & ex.ToString)
                If Not pComplete Is Nothing Then
                    pComplete.SetComplete()
                End If
            End Try

        Catch ex As Exception
            ' Catches failures that happen before the inner block runs, such as reading
            ' CommandBars; pComplete is not signalled in that case.
            MsgBox(Me.GetType.ToString & ", " & ex.ToString)
        End Try
    End Sub


End Class
