' Fills a combo box with the descriptions of the HEP layers configured for the HEPDelete function,
' for use by the HEPLayersList tool control. init reads the program manager and map document,
' loads the ArcHydroTools.xml configuration if needed and rebuilds the list, reporting any error
' in a message box.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class frmHEPLayersList

    Private apConfigLANVANEX As ApConfigLANVANEX
    Private m_progMgr As ApProgworkMgr
    ''' <summary>
    ''' True only while init runs, and the Finally block clears it even when loading fails.
    ''' </summary>
    Private bIsLoading As Boolean
    Private apFields As ApFields
    Private apField As ApField
    Private iStart As Integer

    Private m_doc As IMxDocument

    Dim mxDoc_OpenDocumentEvt As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_OpenDocumentEventHandler
    Dim mxDoc_ActiveViewChanged As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler

    Public pComplete As ICompletionNotify

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub LayerRolesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Function init() As Boolean
        Try
            iStart = 0
            bIsLoading = True
            m_progMgr = ApConfigWork.apProgMgr
            m_doc = m_progMgr.pMxDoc
            RerouteEvents()

            ' Cleared first so a repeated init call does not add duplicate entries.
            cboHEPLayers.Items.Clear()

            ' Loads the configuration only once, and later calls reuse the file already loaded.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(ApConfigWork.pApp, "ArcHydroTools.xml", True, "ApR", "")
            End If

            Dim apLayersListNode As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), _
                    "HEPDelete", _
                    "ApLayers[@TagName='ApLayers']", "", "")
            Dim ApLayers As ApLayers = (ApConfigWork.apProgMgr.GetApLayers(apLayersListNode, "TagName"))
            ' Items appear in the order ApLayers.Values enumerates them, each shown by its Desc.
            For Each eachApLayer As ApLayer In ApLayers.Values
                cboHEPLayers.Items.Add(eachApLayer.Desc)
            Next
            ' With no configured layers, the list stays empty with no selection.
            If cboHEPLayers.Items.Count > 0 Then
                cboHEPLayers.SelectedIndex = 0
            End If

        Catch ex As Exception
            ' Entries added before the failure stay in the list.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            bIsLoading = False
        End Try
    End Function

    Private Function validateChange() As Boolean
        validateChange = True

        If Not bIsLoading Then
            If Not (apFields Is Nothing) Then

            End If

        Else : validateChange = True
        End If
    End Function

    Private Sub handleEvents()

    End Sub

End Class
