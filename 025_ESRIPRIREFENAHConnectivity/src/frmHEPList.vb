Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework

<CLSCompliant(False)> Partial Public Class frmHEPList
    Inherits System.Windows.Forms.Form
    Private m_apConfigLANVANEX As ApConfigLANVANEX

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private bIsLoading As Boolean
    Private m_apFields As ApFields
    Private m_apField As ApField
    Private iStart As Integer
    Private m_progMgr As ApFramework.ApProgworkMgr
    Private Sub LayerRolesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    ''' <summary>
    ''' Fills cboHEP from the Name attribute of each child of the HEPTypes node in
    ''' ArcHydroTools.xml, in file order. bIsLoading stays True until the Finally block, and any
    ''' error is shown in a message box, and the list can be left partly filled.
    ''' </summary>
    Public Function init() As Boolean
        Try
            iStart = 0
            bIsLoading = True
            m_progMgr = ApFramework.ApConfigWork.apProgMgr
            m_doc = m_progMgr.pMxDoc()
            RerouteEvents()

            'Add the HEP types to comboxbox
            Dim hepNode As Xml.XmlNode
            Dim iIndex As Integer

            cboHEP.Items.Clear()

            ' The configuration file is loaded only when it is not already loaded, so a repeated
            ' init reuses the loaded copy.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(ApFramework.ApConfigWork.pApp, "ArcHydroTools.xml", True, "ApR", "")
            End If

            Dim hepTypesNode As Xml.XmlNode = ApFramework.ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "HEPDataEntry", "HEPTypes", "", "")

            With hepTypesNode
                For iIndex = 0 To .ChildNodes.Count - 1
                    hepNode = .ChildNodes.Item(iIndex)
                    ' Each HEPTypes child needs a Name attribute. A child without one throws here,
                    ' and no later types are added.
                    cboHEP.Items.Add(hepNode.Attributes.GetNamedItem("Name").Value)
                Next
            End With
            ' Selecting the first entry raises SelectedIndexChanged, so the tool for the first
            ' type becomes current as soon as the list loads. An empty list throws here, and the
            ' error is caught above.
            cboHEP.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(Me.GetType().ToString() & ", " & ex.ToString)
        Finally
            bIsLoading = False
        End Try
    End Function
    Private Function validateChange() As Boolean

        validateChange = True

        If Not bIsLoading Then
            If (m_apFields Is Nothing = False) Then

            End If
        Else
            validateChange = True
        End If
    End Function

    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Private mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    Public pComplete As ICompletionNotify
    Private Sub handleEvents()
    End Sub
    'When the selected index changes, change the command button to be the 
    'HEP (Create HEP Points button) with the appropriate point type

    Private Sub cboHEP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboHEP.SelectedIndexChanged
        Try
            Dim barsMenus As ICommandBars
            Dim bar As ICommandBar
            Dim item(1) As ICommandItem
            Dim pUID As New UIDClass
            barsMenus = ApConfigWork.pApp.Document.CommandBars
            ' The "HEP" shortcut bar only holds the command item so that it can be made the
            ' application's current tool.
            bar = barsMenus.Create("HEP", esriCmdBarType.esriCmdBarTypeShortcutMenu)
            ' The text is read through the shared FRM_HEPLIST reference, not Me. It works during
            ' init only because HEPList.OnCreate assigns this form before calling init. Names that
            ' start with "BRIDGE" (case-sensitive) get the bridge tool, and every other name gets
            ' CreateHEP.
            If (ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text.StartsWith("BRIDGE")) Then
                pUID.Value = "ESRI.PRIREFEN.AHConnectivity.CreateHEPBridge"
                item(0) = bar.Add(pUID, Type.Missing)
                ApConfigWork.pApp.CurrentTool = item(0)
            Else
                pUID.Value = "ESRI.PRIREFEN.AHConnectivity.CreateHEP"
                item(0) = bar.Add(pUID, Type.Missing)
                ApConfigWork.pApp.CurrentTool = item(0)
            End If
            ApConfigWork.apProgMgr.SetMsg("You selected: " & cboHEP.Text)
            ' pComplete is set only by HEPList.OnFocus, so it is Nothing when the selection
            ' changes before the control has had focus, such as during init.
            If (Not pComplete Is Nothing) Then
                pComplete.SetComplete()
            End If
        Catch ex As Exception
            MsgBox(Me.GetType().ToString() & ", " & ex.ToString)
        End Try
    End Sub

End Class
