' Shows a top-most dialog listing every map in an ArcMap document, pairing each map's name with
' the element name of the map frame that holds it on the page layout. A caller must run init
' before the form is shown, since init fills the list and sets the title and help topic from the
' parameter collection. The Help button opens the help file using the topic stored by init.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework.ApProgconst
Imports ESRI.PRIREFEN.ApFramework.ApConfig
Imports ESRI.PRIREFEN.ApFramework


Imports System.String

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Friend Class frmMapViews
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pMxDoc and pProgMgr are set in init and released in FormClosed; sHelpTopic keeps the topic
    ''' read in init for use by cmdHelp_Click.
    ''' </summary>
    Dim pMxDoc As IMxDocument
    Dim pProgMgr As ApProgworkMgr
    Dim sHelpTopic As String


    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        Call ApConfigUtils.OpenHelpFile(pProgMgr, "HydroConfig", sHelpTopic, Me.Handle.ToInt32)

    End Sub

    Private Sub frmMapViews_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.TopMost = True
    End Sub

    Public Sub init(ByRef pMxDocIn As IMxDocument, ByRef pProgMgrIn As ApProgworkMgr, ByRef dParams As dCollection)
        Dim iCnt As Short
        Dim pMap As IMap
        Dim pElemProps As IElementProperties
        Dim pMaps As ESRI.ArcGIS.Carto.IMaps
        Dim pGraphCont As IGraphicsContainer
        Dim pListItem As System.Windows.Forms.ListViewItem
        Dim sTitle As String
        Dim iColWidth As Integer

        pMxDoc = pMxDocIn
        pMaps = pMxDoc.Maps
        Dim iCount As Short = CShort(pMaps.Count)
        pProgMgr = pProgMgrIn

        ' The parameter key is the resource string with id 101; when no value is found the empty
        ' default makes the title fall back to "Map List".
        sTitle = CStr(dParams.GetValueString(pProgMgr.GetResString(CType(101, ESRI.PRIREFEN.ApFramework.ApConfigWork.ApKeyConstants)), ""))
        Me.Text = CStr(IIf(sTitle = "", "Map List", sTitle))

        sHelpTopic = CStr(dParams.GetValueString(pProgMgr.GetResString(CType(102, ESRI.PRIREFEN.ApFramework.ApConfigWork.ApKeyConstants)), ""))

        pGraphCont = CType(pMxDoc.PageLayout, ESRI.ArcGIS.Carto.IGraphicsContainer)

        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.ListView1.GridLines = True
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.MultiSelect = False
        Me.ListView1.Columns.Clear()
        Me.ListView1.Items.Clear()

        ' Both columns share the width, so a 600-pixel form gives (600 - 100) / 2 = 250 each; a
        ' form of 400 pixels or narrower gets 200 each.
        If Me.Width > 400 Then
            iColWidth = CInt((Me.Width - 100) / 2)
        Else
            iColWidth = 200
        End If
        Me.ListView1.Columns.Add("Name", iColWidth)
        Me.ListView1.Columns.Add("TagName", iColWidth)

        If iCount > 0 Then
            For iCnt = 0 To iCount - 1
                pMap = pMaps.Item(iCnt)
                ' FindFrame searches the page layout for the frame that displays this map, and its
                ' element properties supply the TagName column.
                pElemProps = CType(CType(CType(pGraphCont.FindFrame(pMap), ESRI.ArcGIS.Carto.IMapFrame), ESRI.ArcGIS.Carto.IElement), ESRI.ArcGIS.Carto.IElementProperties)
                pListItem = ListView1.Items.Add(pMap.Name)
                ' A ListViewItem created from text holds one subitem, so the insert branch usually
                ' runs; either branch leaves column 1 holding the frame name.
                If pListItem.SubItems.Count > 1 Then
                    pListItem.SubItems(1).Text = pElemProps.Name
                Else
                    Call pListItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, pElemProps.Name))
                End If

            Next iCnt
        End If

    End Sub

    ''' <summary>
    ''' Clears the stored references when the form closes.
    ''' </summary>
    Private Sub frmMapViews_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        pProgMgr = Nothing
        pMxDoc = Nothing
    End Sub
End Class
