' A dialog that lets the user pick one project from a project-area feature layer, filter that
' layer down to the project and change the map extent. The constructor records the map's current
' extent, takes the layer and caption from htParams, and fills the extent choices. Load fills the
' project combo and the name-to-OID table that the zoom and tooltip code looks features up in.
' Changing the project, the show-all box or the extent choice rewrites the layer's definition
' expression, the map extent, or both. OK clears the filter and only hides the form, while Cancel
' clears the shared form reference and closes it.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.Collections

Public Class frmSelectProject
  '
  Private m_app As IApplication
  Private m_apLayerProjectArea As ApLayer
  Private m_hmsConfig As New HMSConfig
  Private m_utilsGen As New ApUtilsGen
  ''' <summary>
  ''' While True, zoom2Ext returns at once, so filling cboExtents does not move the map.
  ''' </summary>
  Private bLoading As Boolean
  ''' <summary>
  ''' Map extent at construction time, restored by the "Original Extent" choice.
  ''' </summary>
  Private pCurrentExt As IEnvelope
  Private m_doc As IMxDocument
  Private m_map As IMap
  Private m_activeView As IActiveView
  Private pToolTip As New ToolTip
  ''' <summary>
  ''' Maps each NAME shown in cboProjectName to its feature OID. It is filled in Load and read by
  ''' zoom2Ext and cboProjectName_SelectedIndexChanged.
  ''' </summary>
  Private htName2OID As Hashtable
  Private m_callingFunction As String
  Public bOk As Boolean = False
  '
  Public Enum BrowseType
    remove
    browseonly
  End Enum
  'BrowseType=browseonly ' browse keeping selection for other selections
  'BrowseType=remove   ' remove selection
  '
  Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Start_New_Project"
  '
  Public Sub New(ByVal App As IApplication, ByVal htParams As Hashtable, Optional ByVal callingFunction As String = "")
    MyBase.New()
    '
    Dim sCaption As String = "Browse Projects"
    '
    m_app = App
    m_doc = m_app.Document
    m_map = m_doc.FocusMap
    ' The focus map used as its active view, so extents are set on the data view.
    m_activeView = m_map
    '
    m_callingFunction = callingFunction
    '
    pCurrentExt = m_activeView.Extent
    '
    m_apLayerProjectArea = htParams("ProjectArea")
    '
    Dim sCaption1 As String = CType(htParams("Caption"), String)
    ' A missing Caption key yields Nothing, which VB compares equal to "", so the default "Browse
    ' Projects" is kept.
    If sCaption1 <> "" Then
      sCaption = sCaption1
    End If
    '
    'This call is required by the Windows Form Designer.
    InitializeComponent()
    chkShowAll.Checked = False
    '
    bLoading = True
    cboExtents.Items.Clear()
    Text = sCaption
    ' The order in which these items are added gives indices 0–3, which must match the Case values
    ' in zoom2Ext.
    cboExtents.Items.Add("Original Extent")
    cboExtents.Items.Add("Project")
    cboExtents.Items.Add("All Projects")
    cboExtents.Items.Add("Full Extent")
    bLoading = False
    ' bLoading is already False here, so this fires zoom2Ext(0) and re-applies the extent captured
    ' above.
    cboExtents.SelectedIndex = 0
  End Sub
  '
  Private Sub SelectProject_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    m_app = Nothing
  End Sub
  '
  Private Sub SelectProject_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If e.CloseReason = CloseReason.UserClosing Then
      ' Only a user close clears the shared reference here. OK hides the form and leaves the
      ' reference set.
      HMSSelectProjectForms.hmsSelectProjectForm = Nothing
    End If
  End Sub

  Private Sub SelectProject_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim t5 As Long = DateTime.Now.Ticks
    '
    htName2OID = New Hashtable
    '
    Dim pFeatCls As IFeatureClass
    Dim pFeatLyr As IFeatureLayer
    Try
      If Not m_apLayerProjectArea Is Nothing Then
        pFeatLyr = m_apLayerProjectArea.pLayer
        pFeatCls = pFeatLyr.FeatureClass
        bLoading = False
        ApFunctions.populateCombo(cboProjectName, pFeatCls, "NAME", Nothing, "", False, True, htName2OID)
        bLoading = False
        ' This fires cboProjectName_SelectedIndexChanged, which filters the layer to the first
        ' project because chkShowAll is unchecked. If the combo is empty, the exception is caught
        ' and logged.
        cboProjectName.SelectedIndex = 0
      End If
    Catch ex As Exception
      ApConfig.Write2Log(Me.GetType().ToString() + ", " + ex.ToString(), True, -1, True, "")
    Finally
      pFeatLyr = Nothing
      pFeatCls = Nothing
      If ApConfigBasic.ProgDebugLevel <> 0 Then
        ApConfig.Write2Log(Me.GetType().ToString() + " finished.", True, t5, True, "")
      End If
    End Try
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    '
    HMSSelectProjectForms.hmsSelectProjectForm = Nothing
    Me.Close()
    '
  End Sub

  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    If Not m_apLayerProjectArea Is Nothing Then
      ' Passing True for bShowall ignores the expression and clears the filter, so all projects
      ' show after OK.
      applyLayerFilter(m_apLayerProjectArea.pLayer, "", True, True)
    End If
    '
    Me.Hide()
  End Sub

  Private Sub cboExtents_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboExtents.SelectedIndexChanged
    zoom2Ext(cboExtents.SelectedIndex)
  End Sub

  Private Sub zoom2Ext(Optional ByVal lIndex As Integer = 0)
    '
    If lIndex < 0 Or lIndex > 4 Then lIndex = 0

    Try
      If bLoading = True Then Exit Sub

      Dim lFeatureOID As Integer
      Dim pDoc As IDocument = m_doc
      '
      Select Case lIndex
        Case 0 ' original extent
          m_activeView.Extent = pCurrentExt
          m_activeView.Refresh()
        Case 1 ' project extent
          ' If no project is selected, index -1 throws, and the Catch below logs it.
          Dim sName As String = CStr(cboProjectName.Items.Item(cboProjectName.SelectedIndex))
          If sName <> "" Then
            Dim pFeatLyr As IFeatureLayer = m_apLayerProjectArea.pLayer
            Dim pFeatCls As IFeatureClass = pFeatLyr.FeatureClass

            lFeatureOID = htName2OID(sName)
            Dim pFeature As IFeature = pFeatCls.GetFeature(lFeatureOID)
            If Not pFeature Is Nothing Then
              Dim pGeom As ESRI.ArcGIS.Geometry.IGeometry = pFeature.Shape
              Dim pPoly As IPolygon4 = pGeom
              ' An empty project polygon leaves the current extent unchanged.
              If Not pPoly.IsEmpty Then
                Dim aExtent As ESRI.ArcGIS.Geometry.IEnvelope = pPoly.Envelope
                m_activeView.Extent = aExtent
                m_activeView.Refresh()
              End If
            End If
          End If
        Case 2 ' all projects extent
          Dim pFeatLyr As IFeatureLayer = m_apLayerProjectArea.pLayer
          Dim pFeatCls As IFeatureClass = pFeatLyr.FeatureClass
          '
          Dim pGeodataset As IGeoDataset = pFeatLyr
          Dim pExt As ESRI.ArcGIS.Geometry.IEnvelope = pGeodataset.Extent
          '
          m_activeView.Extent = pExt
          m_activeView.Refresh()
        Case 3 ' full extent
          Dim pUid As UID = New UID
          ' Finds the command in the document's command bars and runs it. If the command is not
          ' found, Execute on Nothing throws and is logged.
          pUid.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}" 'Zoom to Full Extent
          Dim pCommandItem As ICommandItem
          pCommandItem = pDoc.CommandBars.Find(pUid, False, False)
          pCommandItem.Execute()
      End Select
    Catch ex As Exception
      ApConfig.Write2Log(Me.GetType().ToString() + ", " + ex.ToString(), True, -1, True, "")
    End Try
  End Sub

  Private Sub cboProjectName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProjectName.SelectedIndexChanged
    Try
      Dim pFeatLyr As IFeatureLayer = m_apLayerProjectArea.pLayer
      Dim pFeatCls As IFeatureClass = pFeatLyr.FeatureClass
      '
      If chkShowAll.Checked = False Then
        ' Single quotes are doubled so the SQL literal stays valid, e.g. St. John's becomes
        ' NAME='St. John''s'.
        Dim sExpression As String = "NAME='" & Replace(cboProjectName.Text, "'", "''") & "'"
        ' When the extent choice is Project, the refresh is skipped here because zoom2Ext below
        ' refreshes the view after zooming.
        applyLayerFilter(pFeatLyr, sExpression, chkShowAll.Checked, IIf(cboExtents.SelectedIndex = 1, False, True))
      End If

      '
      Dim lFeatureOID As Integer = htName2OID(cboProjectName.Items.Item(cboProjectName.SelectedIndex))
      Dim pFeature As IFeature = pFeatCls.GetFeature(lFeatureOID)
      If cboExtents.SelectedIndex = 1 Then
        zoom2Ext(cboExtents.SelectedIndex)
      End If
      '
      Dim lDescr As Integer = pFeature.Fields.FindField("DESCRIPTION")
      ' FindField returns -1 when the field is missing. The > 0 test also skips a field at index
      ' 0.
      If lDescr > 0 Then
        pToolTip.SetToolTip(cboProjectName, "" & pFeature.Value(lDescr))
      End If
      '
      pFeatLyr = Nothing
      pFeatCls = Nothing
    Catch ex As Exception
      ApConfig.Write2Log(Me.GetType().ToString() + ", " + ex.ToString(), True, -1, True, "")
    End Try
  End Sub

  Private Sub chkShowAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAll.CheckedChanged
    If m_apLayerProjectArea Is Nothing Then Exit Sub
    Dim pFeatLyr As IFeatureLayer = m_apLayerProjectArea.pLayer
    Dim sExpression As String
    If chkShowAll.Checked Then
      sExpression = ""
    Else
      sExpression = "NAME='" & Replace(cboProjectName.Text, "'", "''") & "'"
    End If
    ' A checked box passes an empty expression, and bShowall True clears the filter either way.
    applyLayerFilter(pFeatLyr, sExpression, chkShowAll.Checked, True)
  End Sub

  ''' <summary>
  ''' Sets the definition expression on pFL, or clears it when bShowall is True. It refreshes the
  ''' table of contents and view only when bUpdateToc is set. Errors are logged rather than raised.
  ''' </summary>
  Public Sub applyLayerFilter(ByVal pFL As IFeatureLayer, ByVal sExpression As String, ByVal bShowall As Boolean, Optional ByVal bUpdateToc As Boolean = False)
    Try
      Dim pFeatLayDef As IFeatureLayerDefinition = pFL
      If Not bShowall Then
        pFeatLayDef.DefinitionExpression = sExpression
      Else
        pFeatLayDef.DefinitionExpression = ""
      End If
      If bUpdateToc Then
        m_doc.UpdateContents()
        m_activeView.Refresh()
      End If
    Catch ex As Exception
      ApConfig.Write2Log(Me.GetType().ToString() + ", " + ex.ToString(), True, -1, True, "")
    End Try
    '
  End Sub

  Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
    ' Builds the help path from the application path, the help file name and the topic anchor in
    ' m_helptopic.
    ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() + ApConfig.helpFileName + m_helptopic, "", "")
  End Sub
End Class
