' Shows a combo box of ICPR seed point names read from the SeedPoints node of the
' ArcHydroTools.xml configuration. Selecting a name activates the CreateICPRSeedPoint tool on a
' GeoICPR toolbar. init must be called after construction: it fetches the shared progress manager
' and map document, fills the list, and selects the first entry, which fires the selection handler
' and so activates the tool. The handler reports the choice through the progress manager and
' signals pComplete, if set, whether or not activation succeeds.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SystemUI
Imports System.Xml
Imports System.Math

Partial Public Class frmICPRSeedPointList
    Inherits System.Windows.Forms.Form
    Private progMgr As ApProgworkMgr
    ''' <summary>
    ''' True only while init fills the combo box; the Finally block clears it on every exit path.
    ''' </summary>
    Private bIsLoading As Boolean
    Private apFields As ApFields, apField As ApField, iStart As Integer
    Private m_doc As IMxDocument

    Private mxDoc_OpenDocumentEvt As IDocumentEvents_OpenDocumentEventHandler
    Private mxDoc_ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler


    ''' <summary>
    ''' Optional callback supplied by the caller; it is signalled after each selection attempt, on
    ''' success or failure.
    ''' </summary>
    Public pComplete As ESRI.ArcGIS.SystemUI.ICompletionNotify
    ''' <summary>
    ''' Cached so the form creates at most one GeoICPR toolbar, and later selections reuse it.
    ''' </summary>
    Private m_pGeoICPRBar As ICommandBar

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub LayerRolesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
 

    Public Function init() As Boolean
        Try
            iStart = 0
            bIsLoading = True
            progMgr = ApConfigWork.apProgMgr
            m_doc = progMgr.pMxDoc
            RerouteEvents()
            'init the combo box
            cboICPRSeedPoint.Items.Clear()
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            'read the seed point configuraiton 
            Dim nodSeedPoints As XmlNode = progMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "SeedPoints", "", "")
            If nodSeedPoints Is Nothing Then
                MsgBox("Node: SeedPoints does not exist in the ICPR function configuration under " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
                ' In a Boolean function Return Nothing yields False, and the combo box stays
                ' empty.
                Return Nothing
            End If
            Dim i, iNodeCount As Integer
            Dim nodSeedPoint As XmlNode
            ' The bound is the last child index, so with three children the loop visits indexes 0
            ' to 2; with none it does not run and the SelectedIndex assignment below throws, which
            ' the Catch reports.
            iNodeCount = nodSeedPoints.ChildNodes.Count - 1
            For i = 0 To iNodeCount
                nodSeedPoint = nodSeedPoints.ChildNodes.Item(i)
                ' Each child must carry a Name attribute; a missing one gives a null reference
                ' that is caught and shown.
                cboICPRSeedPoint.Items.Add(nodSeedPoint.Attributes.GetNamedItem("Name").Value)
            Next
            ' This assignment raises SelectedIndexChanged immediately, and that handler does not
            ' check bIsLoading, so the seed point tool is activated during init.
            cboICPRSeedPoint.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.ToString())
            Exit Function
        Finally
            bIsLoading = False
        End Try
    End Function
    Private Function validateChange() As Boolean
 
        validateChange = True
        If bIsLoading = False Then
            If Not (apFields Is Nothing) Then
            End If
        Else
            validateChange = True
        End If

    End Function


    Private Sub handleEvents()
    End Sub
    Private Sub cboICPRNode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboICPRSeedPoint.SelectedIndexChanged


        Try
            Dim pCmdBars As ESRI.ArcGIS.Framework.ICommandBars
            pCmdBars = ApConfigWork.pApp.Document.CommandBars
            Dim cmd() As ICommandItem
            ReDim cmd(1)
            'Create the toolbar and add the seed point tool
            Try
                Dim pCmdBar As ICommandBar
                ' The toolbar is created on the first selection only.
                If m_pGeoICPRBar Is Nothing Then
                    m_pGeoICPRBar = pCmdBars.Create("GeoICPR", esriCmdBarType.esriCmdBarTypeToolbar)
                End If
                pCmdBar = m_pGeoICPRBar
                Dim pVar As UID
                pVar = New UIDClass
                pVar.Value = "ESRI.PRIREFEN.GeoICPR.CreateICPRSeedPoint"
                ' Looking the command up first means repeated selections reuse the existing button
                ' instead of adding a duplicate.
                cmd(0) = pCmdBar.Find(pVar)
                If cmd(0) Is Nothing Then cmd(0) = (pCmdBar.Add(pVar))
                ' Making it the current tool means the next interaction with the map goes to the
                ' seed point tool.
                ApConfigWork.pApp.CurrentTool = cmd(0)
                ApConfigWork.apProgMgr.SetMsg("You selected: " & Me.cboICPRSeedPoint.Text)


                If Not pComplete Is Nothing Then
                    pComplete.SetComplete()
                End If

            Catch ex As Exception
                ' The caller is also notified on failure, then the error is rethrown to the outer
                ' handler, which shows the form's type name and the exception.
                If Not pComplete Is Nothing Then
                    pComplete.SetComplete()
                End If
                Throw
            End Try
        Catch ex As Exception
            MsgBox(MyClass.GetType().ToString & ", " & ex.ToString)
        End Try

    End Sub
End Class
