' ArcMap command that deletes a project chosen from the main view: its data frame, its entry under
' the map-views configuration node, its folder and stored data, and its features in the project
' area and project point layers. OnClick checks that the document is saved and the configuration
' loads, and settles which map is the main view. RemoveProjectWp then binds the two layer
' definitions to real layers through the program manager and passes them to RemoveProjectWk, which
' does the removal. Outcome text travels back through a ByRef string that OnClick shows unless it
' is empty or equals "20000". When deletion from disk does not fully succeed, the features are
' kept and the area feature is flagged through ISREMOVED.
Imports System.Xml
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB

<ComClass("C6B192FD-7189-4D01-A4EB-13102472F238", "2DC9653E-F0E5-401E-977B-E23CB557FC9E", "697FF6FA-C2A6-4633-BAC4-CBE22D0CD3EA")> _
Public Class RemoveProject
  Inherits BaseCommand

#Region "COM GUIDs"
  Public Const ClassId As String = "C6B192FD-7189-4D01-A4EB-13102472F238"
  Public Const InterfaceId As String = "2DC9653E-F0E5-401E-977B-E23CB557FC9E"
  Public Const EventsId As String = "697FF6FA-C2A6-4633-BAC4-CBE22D0CD3EA"
#End Region

  ''' <summary>
  ''' Hook from OnCreate; OnClick reads the document, focus map and active view from it into the
  ''' next fields on each click.
  ''' </summary>
  Private m_app As IApplication
  Private m_doc As IMxDocument
  Private m_map As IMap
  Private m_activeview As IActiveView
  Private m_mousecursor As IMouseCursor
  ''' <summary>
  ''' Used only to open the project's feature dataset when storage is 1.
  ''' </summary>
  Private m_hmsFunctions As New HMSFunctions
  ''' <summary>
  ''' Topic text that RemoveProjectWp turns into the help anchor and help page entries.
  ''' </summary>
  Private m_helpTopic As String
  ''' <summary>
  ''' Used to try a versioned registration of the project area class before editing.
  ''' </summary>
  Private m_utilsGen As New ApUtilsGen

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Sets caption, category and name, and loads the configuration once so the help file name can be
  ''' read here.
  ''' </summary>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    m_app = hook
    m_bitmap = Nothing
    m_category = HMSConfig.ToolsCategory
    m_caption = "Remove Project"
    m_message = "Remove Project"
    m_name = m_category & "_" & m_caption
    m_toolTip = m_caption
    ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
    m_helpFile = ApConfig.helpFileName
    m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "RemoveProject", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMSgCodeAppFunctionHelpPage), "", "")
    ' Falls back to the caption when no help page is configured.
    m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    ' This replaces whatever the two lines above produced, so the help anchor always comes from
    ' this text.
    m_helpTopic = "Start New Project"
  End Sub

  ''' <summary>
  ''' Entry point of the command; each early exit shows a message and leaves the map and data
  ''' untouched.
  ''' </summary>
  Public Overrides Sub OnClick()
    Dim vbMessage As String
    Dim intAnswer As Long
    Try
      m_doc = m_app.Document
      m_map = m_doc.FocusMap
      ' RemoveProjectWk refreshes this view after removing the project's data frame.
      m_activeview = m_map
      vbMessage = ""
      'Check to see if MXD has been saved and set debug environments
      If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) = False Then
        vbMessage = "Please add data with appropriate projection to the map, save and try again!"
        MsgBox(vbMessage, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If
      ' The configuration is reloaded on every click, and the command stops if the load returns
      ' False.
      If ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") = False Then
        vbMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
        MsgBox(vbMessage, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If

      Dim strMapName As String
      strMapName = ApConfigWork.apProgMgr.GetElementName(m_map)
      ' An empty main view name means none is recorded, so the active map is adopted and also
      ' persisted under the GenerateProject parameters.
      If HMSConfig.MainProjectViewName = "" Then
        Dim intnew As Integer
        intnew = ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "MainViewName", strMapName, "")
        HMSConfig.MainProjectViewName = strMapName
      ElseIf Not HMSConfig.MainProjectViewName = strMapName Then
        ' When a different map is recorded as main view, the user may switch to the active map;
        ' declining ends the command.
        intAnswer = MsgBox("You can only remove projects from Main View." & Chr(13) & Chr(10) & _
                           "Would you like to use active map '" & strMapName & "' as Main View and proceed?", MsgBoxStyle.YesNo, m_caption)
        If intAnswer = vbYes Then
          Dim intnew As Integer
          intnew = ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "MainViewName", strMapName, "")
          HMSConfig.MainProjectViewName = strMapName
        Else
          Exit Sub
        End If
      End If

      m_mousecursor = New MouseCursor
      m_mousecursor.SetCursor(2)
      RemoveProjectWp(vbMessage)
      ' Empty means nothing to report and "20000" marks a cancelled dialog, so only other texts,
      ' including the success text, are shown.
      If Not vbMessage = "" Then
        If Not vbMessage = CStr(20000) Then
          MsgBox(vbMessage, MsgBoxStyle.Information, m_caption)
        End If
      End If
    Catch ex As Exception
      ' Unexpected failures only produce a message box; nothing is undone here.
      MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
    Finally
    End Try
  End Sub

  ''' <summary>
  ''' Builds the layer definitions the removal needs, has the program manager resolve them against
  ''' the map, and hands the result to RemoveProjectWk; failures are reported by writing exMessage,
  ''' not by throwing.
  ''' </summary>
  Private Sub RemoveProjectWp(ByRef exMessage As String)
    Try
      Dim apLayers As New ApLayers
      Dim apLayer As ApLayer
      Dim apFields As ApFields
      Dim apField As ApField

      'Create ApLayers for the command
      apLayer = apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.FeatureLayer)
      apFields = apLayer.Fields
      apField = apFields.Create("PROJECTID", ApField.ApFieldMustExist.tNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
      apFields.Add(apField, apField.TagName)
      apLayer.Fields = apFields
      apLayers.Add(apLayer, apLayer.TagName)

      ' ProjectArea carries HYDROID for linking points, NAME for finding the project, and
      ' ISREMOVED, which is set when deletion from disk fails.
      apLayer = apLayers.Create("ProjectArea", True, ApLayer.ApLayerType.FeatureLayer)
      apFields = apLayer.Fields
      apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.tNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
      apFields.Add(apField, apField.TagName)
      apField = apFields.Create("NAME", ApField.ApFieldMustExist.tNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
      apFields.Add(apField, apField.TagName)
      apField = apFields.Create("ISREMOVED", ApField.ApFieldMustExist.NotApplicable, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
      apFields.Add(apField, apField.TagName)
      apLayer.Fields = apFields
      apLayers.Add(apLayer, apLayer.TagName)

      'Get BrinoDor input/output definitions
      Dim apTmp As dCollection
      Dim params As New dCollection
      params.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMsgCodeAppFunctionName))
      ' The help entry joins app path, help file name and an anchor with spaces turned into
      ' underscores, so "Start New Project" becomes "#Start_New_Project".
      params.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMsgCodeAppFunctionHelpFile))
      params.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMSgCodeAppFunctionHelpPage))
      params.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMsgCodeProgDebugLevel))
      params.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMsgCodeActiveMapName))
      params.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMsgCodeTaskName))

      ' Nothing means the definitions could not be resolved at all; a result without layers may
      ' carry an ApError whose message is returned instead.
      apTmp = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, params)
      If apTmp Is Nothing Then
        exMessage = "Could not get input/output definition. Operation cancelled!"
        Exit Sub
      End If
      apLayers = apTmp.GetValue(ApConfigWork.ApFunctionsResults.apFunctionsResultsApLayers)
      If apLayers Is Nothing Then
        Dim apErrTmp As ApError = apTmp.GetValue(ApConfigWork.ApFunctionsResults.apFunctionsResultsApError)
        If Not apErrTmp Is Nothing Then
          exMessage = apErrTmp.Message
        End If
        Exit Sub
      End If

      ' Only exMessage is passed back to OnClick from this call.
      RemoveProjectWk(apLayers, exMessage)

    Catch ex As Exception
      ' ToString keeps the exception type and stack trace in the message shown to the user.
      exMessage = ex.ToString
    End Try
  End Sub

  ''' <summary>
  ''' Removes one project picked in a dialog: its data frame and configuration entry, its raster
  ''' folder and, by storage mode, a feature dataset or vector file, then in one edit operation
  ''' deletes or flags the area feature and deletes linked points. Returns "20000" on cancel, the
  ''' exception text on failure, otherwise "".
  ''' </summary>
  Private Function RemoveProjectWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
    ' Declared outside the inner Try so the Finally can release the cursor and filter on every
    ' path.
    Dim pFCursor As IFeatureCursor = Nothing
    Dim pQueryFilter As IQueryFilter = Nothing
    Dim functionReturnValue As String = ""
    Try
      Dim apField As ApField
      Dim pFeature As IFeature
      Dim apLayerProjectArea As ApLayer
      Dim lProjectIDArea As Object
      Dim pFeatureLayerProjectArea As IFeatureLayer
      Dim pFeatureClassProjectArea As IFeatureClass
      Dim apLayerProjectPoint As ApLayer
      Dim pFeatureLayerProjectPoint As IFeatureLayer
      Dim pFeatureClassProjectPoint As IFeatureClass
      Dim intKeyProjectID As Integer
      Dim intKeyRaster As Integer
      Dim pMap As IMap
      Dim projName, vbMessage As String
      Dim pDs As IDataset
      Dim pWS As IWorkspace
      Dim frmHMSProject As frmSelectProject
      ' Stays False unless a storage-specific delete runs and succeeds; with a storage value other
      ' than 0 or 1 the area feature is flagged, never deleted.
      Dim dataDeleted As Boolean

      Try

        apLayerProjectArea = apLayers.GetApLayerByTagName("ProjectArea")
        pFeatureLayerProjectArea = apLayerProjectArea.pLayer
        pFeatureClassProjectArea = pFeatureLayerProjectArea.FeatureClass
        apLayerProjectPoint = apLayers.GetApLayerByTagName("ProjectPoint")
        pFeatureLayerProjectPoint = apLayerProjectPoint.pLayer
        pFeatureClassProjectPoint = pFeatureLayerProjectPoint.FeatureClass

        ' The dialog receives the project area layer, a caption and the remove browse mode through
        ' this table.
        Dim coll As Hashtable = New Hashtable
        coll.Add("ProjectArea", apLayerProjectArea)
        coll.Add("Caption", "Browse for projects to remove")
        coll.Add("BrowseType", frmSelectProject.BrowseType.remove)
        ' A single selection form is held in the shared slot; an open one is closed before the new
        ' one takes its place.
        If Not HMSSelectProjectForms.hmsSelectProjectForm Is Nothing Then HMSSelectProjectForms.hmsSelectProjectForm.Close()
        frmHMSProject = New frmSelectProject(m_app, coll, m_caption)
        HMSSelectProjectForms.hmsSelectProjectForm = frmHMSProject
        HMSSelectProjectForms.hmsSelectProjectForm.ShowDialog()
        ' A cleared shared form reference after the modal dialog returns is taken as cancellation
        ' and marked with "20000".
        If HMSSelectProjectForms.hmsSelectProjectForm Is Nothing Then
          functionReturnValue = CStr(20000)
          Exit Try
        End If
        projName = HMSSelectProjectForms.hmsSelectProjectForm.cboProjectName.Text
        ' Without a data frame of that name nothing is deleted; the user is told to clean up by
        ' hand and exMessage keeps its incoming value.
        If Not ApConfigWork.apProgMgr.pUtils.ElementNameExist(m_doc, projName) Then
          vbMessage = "There is no dataframe defined for project " & projName & " in the Table of Contents."
          vbMessage = vbMessage & vbCrLf & "Project files need to be in the map to be automatically deleted!"
          vbMessage = vbMessage & vbCrLf & "You need to manually delete the project files, project point(s) and project area for project " & projName & "."
          ApConfigG.ShowMessage(vbMessage, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
          Exit Try
        End If

        ' This element name, not projName, keys the configuration node, the raster folder and the
        ' feature dataset.
        Dim name As String = ApConfigWork.apProgMgr.pUtils.GetMapElementName(m_doc, projName, Nothing)
        pMap = ApConfigWork.apProgMgr.pUtils.GetMapByName(m_doc, projName)
        ' Locations and the workspace are captured before the data frame is removed from the
        ' document.
        Dim rasterLocation As String = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, projName)
        Dim vectorLocation As String = ApConfigWork.apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, projName)
        pWS = ApConfigWork.apProgMgr.pUtils.GetWorkSpace(pMap)
        m_doc.Maps.Remove(pMap)
        m_doc.UpdateContents()
        m_activeview.Refresh()

        Dim storage As Integer = -1
        ' InsideMain selects the storage mode: 1 deletes a feature dataset from the map's
        ' workspace, 0 deletes the vector file; a missing or non-numeric value leaves -1 so
        ' neither delete runs.
        Dim tmp As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "InsideMain", projName, "")
        If IsNumeric(tmp) Then
          storage = CInt(tmp)
        End If

        ' Drops this project's child from the map-views configuration node, matched by element
        ' name.
        Dim ProjectsNode As XmlNode = ApConfigWork.apProgMgr.GetMapViewsNode(HMSConfig.HMSConfigNodeName)
        If Not ProjectsNode Is Nothing Then
          Dim child As XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetChildNodeByName(ProjectsNode, name, True)
          If Not child Is Nothing Then
            ProjectsNode.RemoveChild(child)
          End If
        End If

        'Delete project folder, files or geodatabase depending on project storage
        Dim status As Boolean = ApFunctions.DeleteFolder(rasterLocation & name)
        If storage = 1 Then

          Dim pFeatureDataset As IFeatureDataset 'to store feature datasets
          pFeatureDataset = m_hmsFunctions.OpenFeatureDataset(pWS, name)
          dataDeleted = ApFunctions.DeleteDataset(pFeatureDataset)
        End If

        If storage = 0 Then
          dataDeleted = ApFunctions.DeleteFile(vectorLocation)
        End If

        'Remove project features from project area layer
        pQueryFilter = New QueryFilter

        apField = apLayerProjectArea.Fields.GetApFieldByTagName("NAME")
        pQueryFilter = New QueryFilter
        ' Single quotes are doubled so a name like A'B becomes A''B inside the SQL literal.
        pQueryFilter.WhereClause = apField.Name & " = '" & Replace(HMSSelectProjectForms.hmsSelectProjectForm.cboProjectName.Text, "'", "''") & "'"
        apField = apLayerProjectArea.Fields.GetApFieldByTagName("HYDROID")
        ' HYDROID's index reads the project id; ISREMOVED's index is written when deletion is
        ' incomplete.
        intKeyProjectID = apField.index
        apField = apLayerProjectArea.Fields.GetApFieldByTagName("ISREMOVED")
        intKeyRaster = apField.index

        ' Only the first feature the cursor returns for this name is handled.
        pFCursor = pFeatureClassProjectArea.Search(pQueryFilter, False)
        pFeature = pFCursor.NextFeature

        pDs = pFeatureClassProjectArea
        pWS = pDs.Workspace
        ' The edit session opens on the area layer's workspace and wraps both the area and point
        ' changes in one operation.
        m_utilsGen.Try2RegisterAsVersioned(pDs, True)
        ApConfigWork.Editor.StartEditing(pWS)
        ApConfigWork.Editor.StartOperation()
        If Not pFeature Is Nothing Then
          lProjectIDArea = pFeature.Value(intKeyProjectID)
          ' The area feature is deleted only when both the folder and data deletions succeeded;
          ' otherwise ISREMOVED is set to 1 and stored.
          If status And dataDeleted Then
            pFeature.Delete()
          Else
            pFeature.Value(intKeyRaster) = 1
            pFeature.Store()
          End If
        End If

        ' The first cursor is released before the variable is reused for the point search.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing

        'Remove project features from project vector layer
        apField = apLayerProjectPoint.Fields.GetApFieldByTagName("PROJECTID")
        pQueryFilter = New QueryFilter
        ' Points are searched only when an area feature gave a non-null id; for example HYDROID 12
        ' gives the filter PROJECTID = 12.
        If lProjectIDArea IsNot Nothing AndAlso Not IsDBNull(lProjectIDArea) Then
          pQueryFilter.WhereClause = apField.Name & " = " & CLng(lProjectIDArea)
          pFCursor = pFeatureClassProjectPoint.Search(pQueryFilter, False)
          pFeature = pFCursor.NextFeature
          Do Until pFeature Is Nothing
            ' On partial failure the points are left in place and the loop only walks the cursor.
            If status And dataDeleted Then pFeature.Delete()
            pFeature = pFCursor.NextFeature
          Loop
        End If

        ' Edits are saved even on partial failure, which keeps the ISREMOVED flag.
        ApConfigWork.Editor.StopOperation("")
        ApConfigWork.Editor.StopEditing(True)

        ' On partial failure the user is told what remains to delete by hand, and exMessage keeps
        ' its incoming value so no success text follows.
        If Not status Or Not dataDeleted Then
          vbMessage = "The function removed the project references from ArcMap for the project '" & projName & "'."
          vbMessage = vbMessage & vbCrLf & "However, it could not successfully delete project files from disk due to lock conflicts with ArcMap."
          vbMessage = vbMessage & vbCrLf & "The field 'ISREMOVED' has been set to 1 in layer '" & pFeatureClassProjectArea.AliasName & "."
          vbMessage = vbMessage & vbCrLf & "You need to manually delete the project files as well as project point(s) and project area features for project from Main View."
          ApConfigG.ShowMessage(vbMessage, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
          Exit Try
        End If
        exMessage = m_caption & " successfully completed."
      Catch e As Exception
        ' An open edit session is closed without saving, discarding this operation's feature
        ' changes.
        If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
          ApConfigWork.Editor.StopOperation("")
          ApConfigWork.Editor.StopEditing(False)
        End If
        exMessage = e.ToString()
        functionReturnValue = exMessage
        Exit Try
      End Try
    Finally
      ' Runs on every exit, including the Exit Try branches, so the COM cursor and filter are
      ' released once.
      If (pFCursor IsNot Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      If (pQueryFilter IsNot Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
        pQueryFilter = Nothing
      End If
    End Try
    Return functionReturnValue
  End Function

End Class
