''' <summary>
''' Lets the user pick or type a project name, checks it against a ProjectArea feature layer, and
''' creates the project's row when none exists. On load it lists unfinished projects (ISDONE 0 or
''' null) in the name combo and caches each one's description and HydroID so choosing a name fills
''' the description box. OK validates the inputs, strips spaces from the name, and appends it to the
''' target paths. It then calls StartNewProjectWk and restores the old paths if that reports a
''' message. On success it sets m_ok and hides rather than closes, so the caller can still read the
''' public fields and Sub* properties. OK and StartNewProjectWk read controls through
''' HMSNewProjectForms.newProjectForm, so that shared reference must point to this instance while it
''' is open.
''' </summary>
Public Class frmStartNewProject

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Taken from the "ProjectArea" entry of the constructor's hashtable; when it is Nothing, Load
    ''' skips filling the project list but still sets up the other controls.
    ''' </summary>
    Private m_apLayerProject As ApFramework.ApLayer
    Private m_utilsGen As ApFramework.ApUtilsGen = New ApFramework.ApUtilsGen
    Private m_toolTip As New ToolTip()
    Public m_mainProjectWorkspaceName As String
    Public m_mainProjectTargetPath As String
    Public m_mainProjectMdbName As String
    ''' <summary>
    ''' Becomes True only after StartNewProjectWk returns with an empty message; Cancel resets it to
    ''' False.
    ''' </summary>
    Public m_ok As Boolean = False
    ''' <summary>
    ''' Empty values fall back to the matching main-project value in rdoOutside_Click and the Sub*
    ''' properties.
    ''' </summary>
    Private m_subProjectWorkspace, m_subProjectTargetPath, m_subProjectMdbName As String
    ''' <summary>
    ''' Cache keyed by project name: Desc holds the row's description and Value its HydroID, read
    ''' back by updateDesc.
    ''' </summary>
    Private m_apFieldsProject As New ESRI.PRIREFEN.ApFramework.ApFields
    ''' <summary>
    ''' Topic anchor appended to the help file path in btnHelp_Click.
    ''' </summary>
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Start_New_Project"

    Public Sub New(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
                   ByVal htParams As Hashtable)
        MyBase.New()

        m_app = app
        ' A Hashtable returns Nothing for a missing key, so a missing "ProjectArea" entry leaves
        ' the layer unset rather than failing here.
        m_apLayerProject = htParams.Item("ProjectArea")

        InitializeComponent()
        '  place tooltip on the show projects... button
        m_toolTip.SetToolTip(cmdShowProjects, "Show existing projects.")

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared form reference so the next request builds a fresh form.
        HMSNewProjectForms.newProjectForm = Nothing
        m_ok = False
        Me.Close()
    End Sub

    Private Sub DefineNewProject_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        m_app = Nothing
    End Sub

    Private Sub DefineNewProject_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user-initiated close clears the shared reference; the Hide after a successful OK
        ' keeps it, so the caller can still reach this instance.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSNewProjectForms.newProjectForm = Nothing
        End If
    End Sub

    Private Sub DefineNewProject_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pApFieldClip As ESRI.PRIREFEN.ApFramework.ApField
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        Try
            'Step 1. Check if the ProjectArea layer is loaded.
            If Not m_apLayerProject Is Nothing Then

                'Get PrjectArea featureClass
                Dim pFlayer As ESRI.ArcGIS.Carto.IFeatureLayer
                pFlayer = m_apLayerProject.pLayer
                pDs = pFlayer.FeatureClass
                ' The workspace path of the layer's feature class becomes the main project
                ' workspace and the source of the mdb name.
                m_mainProjectWorkspaceName = pDs.Workspace.PathName
                m_mainProjectMdbName = ApFramework.ApConfigBasic.GetFileName(m_mainProjectWorkspaceName, m_mainProjectTargetPath, "", "")

                'Open a cursor to process ProjectArea
                Dim pQf As ESRI.ArcGIS.Geodatabase.IQueryFilter
                pQf = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                pApFieldClip = m_apLayerProject.Fields.GetApFieldByTagName("ISDONE")
                ' Lists only unfinished projects: with a tagged field named ISDONE the clause
                ' reads "ISDONE=0 Or ISDONE is null".
                pQf.WhereClause = pApFieldClip.Name + "=0" + " Or " + pApFieldClip.Name + " is null"
                pFeatCursor = pFlayer.Search(pQf, False)
                pFeat = pFeatCursor.NextFeature
                Dim iNameIndex As Long
                ' FindField returns -1 when the field is absent; without NAME the combo is neither
                ' cleared nor filled.
                iNameIndex = pFeatCursor.Fields.FindField("NAME")
                Dim iDescriptionIdx As Long
                iDescriptionIdx = pFeatCursor.Fields.FindField("DESCRIPTION")
                Dim v As Object
                If iNameIndex >= 0 Then
                    cboProjectName.Items.Clear()
                    Dim pApFieldTemp As ESRI.PRIREFEN.ApFramework.ApField
                    Do While Not pFeat Is Nothing
                        v = pFeat.Value(iNameIndex)
                        ' Rows with a null name are skipped entirely, so they get neither a combo
                        ' entry nor a cache entry.
                        If Not IsDBNull(v) Then
                            cboProjectName.Items.Add(v)
                            pApFieldTemp = m_apFieldsProject.Create(v, ApFramework.ApField.ApFieldMustExist.Yes)
                            If iDescriptionIdx >= 0 Then
                                v = pFeat.Value(iDescriptionIdx)
                                If Not IsDBNull(v) Then
                                    ' Description is stored only when non-null; otherwise Desc
                                    ' keeps whatever Create gave it.
                                    pApFieldTemp.Desc = "" & pFeat.Value(iDescriptionIdx)
                                End If
                            End If
                            pApFieldTemp.Value = m_utilsGen.GetHydroID(CType(pFeat, ESRI.ArcGIS.Geodatabase.IRow), "HYDROID")
                            ' Keyed by the field's name so updateDesc can find it by the combo
                            ' text.
                            m_apFieldsProject.Add(pApFieldTemp, pApFieldTemp.Name)
                        End If
                        pFeat = pFeatCursor.NextFeature()
                    Loop
                End If
            End If
            Me.cboMethod.Items.Add("Original Stream Definition")
            Me.cboMethod.Items.Add("A New Threshold")
            Me.cboMethod.Items.Add("Maximum Area")
            ' The first method, "Original Stream Definition", is the default.
            Me.cboMethod.SelectedIndex = 0
            Me.txtTarget.Text = m_mainProjectTargetPath
            ' Lastly, place tool tip on browse button
            m_toolTip.SetToolTip(btnBrowse, "Browse for [or create] sub-project root directory.")
            ' Starts with the outside option selected.
            rdoOutside.Checked = True
        Catch ex As Exception
            Throw ex
        Finally
            ' The cursor is released even when an exception escapes; it stays Nothing when the
            ' layer was not loaded.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Name and description are both required before any path or database change happens.
        If cboProjectName.Text = "" Then
            MsgBox("Please enter a valid name for the project!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If

        If txtDescription.Text = "" Then
            MsgBox("Please enter a valid description for the project!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If

        ' Read through the shared form reference, which must be this instance for the text to
        ' match what the user typed.
        Dim sProjectName As String = HMSNewProjectForms.newProjectForm.cboProjectName.Text

        ' Spaces are removed, e.g. "My Basin" becomes "MyBasin", and the result is written back so
        ' the stored row uses the stripped name.
        sProjectName = sProjectName.Replace(" ", "")

        HMSNewProjectForms.newProjectForm.cboProjectName.Text = sProjectName

        ' The old paths are saved so a failed attempt can restore them; without this, each retry
        ' would append the name again.
        Dim mainTargetPath As String = m_mainProjectTargetPath
        Dim subTargetPath As String = m_subProjectTargetPath
        ' For example, "C:\Work" with "MyBasin" becomes "C:\Work\MyBasin"; the sub-project path is
        ' extended only when it is already set.
        m_mainProjectTargetPath = m_mainProjectTargetPath + "\" + sProjectName
        If m_subProjectTargetPath <> "" Then
            m_subProjectTargetPath = m_subProjectTargetPath + "\" + sProjectName
        End If
        Dim retMessage As String = ""

        ' Failure is reported through the ByRef retMessage; the function's return value is not
        ' used.
        StartNewProjectWk(m_apLayerProject, retMessage)
        If retMessage <> "" Then
            m_mainProjectTargetPath = mainTargetPath
            m_subProjectTargetPath = subTargetPath
            MsgBox(retMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Nothing)
            Exit Sub
        End If

        m_ok = True
        ' Hidden, not closed, so the caller can read m_ok, the paths and the Sub* properties
        ' afterwards.
        Me.Hide()
    End Sub

    Private Sub rdoOutside_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoOutside.Click
        ' Missing sub-project values default to the main project's, then the sub path is shown and
        ' browsing is allowed.
        If m_subProjectWorkspace = "" Then
            m_subProjectWorkspace = m_mainProjectWorkspaceName
        End If
        If m_subProjectMdbName = "" Then
            m_subProjectMdbName = m_mainProjectMdbName
        End If
        If m_subProjectTargetPath = "" Then
            m_subProjectTargetPath = m_mainProjectTargetPath
        End If
        txtTarget.Text = SubProjectTargetPath
        btnBrowse.Enabled = True
    End Sub

    ''' <summary>
    ''' Looks up the chosen name in ProjectArea and blocks it when that row is marked done. When no
    ''' row exists it prepares the project workspace and inserts the row inside an edit session.
    ''' Errors come back through exMessage.
    ''' </summary>
    Private Function StartNewProjectWk(ByVal apLayerProject As ApFramework.ApLayer, _
                                       ByRef exMessage As String) As String
        Dim pFWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Try
            Dim pApFieldTitle As ApFramework.ApField
            Dim pFLayerProject As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pFCProject As ESRI.ArcGIS.Geodatabase.IFeatureClass

            pFLayerProject = apLayerProject.pLayer
            pFCProject = pFLayerProject.FeatureClass
            Dim pQfProj As ESRI.ArcGIS.Geodatabase.IQueryFilter
            pQfProj = New ESRI.ArcGIS.Geodatabase.QueryFilter()
            Dim pApFieldName As ApFramework.ApField
            pApFieldName = apLayerProject.Fields.GetApFieldByTagName("NAME")
            pQfProj = New ESRI.ArcGIS.Geodatabase.QueryFilter()
            ' Single quotes are doubled, so O'Hare becomes 'O''Hare' and stays a valid SQL
            ' literal.
            pQfProj.WhereClause = pApFieldName.Name & " = '" & Me.cboProjectName.Text.Replace("'", "''") & "'"

            Dim iPrjIdxName As Integer, iPrjIdxIsDone As Integer, _
                iPrjIdxDesc As Integer, iPrjIdxMetadata As Integer

            ' Name, description and metadata indices come from tagged field names; ISDONE is
            ' looked up by its literal name.
            iPrjIdxName = pFCProject.FindField(pApFieldName.Name)
            iPrjIdxIsDone = pFCProject.FindField("ISDONE")
            pApFieldTitle = apLayerProject.Fields.GetApFieldByTagName("DESCRIPTION")
            iPrjIdxDesc = pFCProject.FindField(pApFieldTitle.Name)
            pApFieldTitle = apLayerProject.Fields.GetApFieldByTagName("METADATA")
            iPrjIdxMetadata = pFCProject.FindField(pApFieldTitle.Name)

            ' Only the first match is used; the cursor is released at once while the fetched
            ' feature is kept.
            Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = pFCProject.Search(pQfProj, False)
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature = pFeatCursor.NextFeature
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
            Dim v As Object
            Dim isNewRecord As Boolean
            ' An existing row with ISDONE 0 or null is not an error: nothing new is created and
            ' the project proceeds with that name.
            If Not pFeat Is Nothing Then
                isNewRecord = False

                'Get IsDone value
                If iPrjIdxIsDone >= 0 Then
                    v = pFeat.Value(iPrjIdxIsDone)
                    If Not IsDBNull(v) Then
                        ' ISDONE = 1 means a finished project already has this name; the function
                        ' exits before any workspace or edit changes.
                        If v = 1 Then
                            exMessage = "Project with the same name exists. Please enter a new name!"
                            Exit Function
                        End If
                    End If
                End If
            Else
                isNewRecord = True
            End If

            Dim pFendeToFunctions As New HMSFunctions()
            'Determine if this is enterning a new record in ProjectArea
            If isNewRecord = True Then

                '***Copy BasinHeader table domains to the workspace and add the BasinHeader table to the workspace
                Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
                pDs = pFCProject
                ' The project workspace is the one holding the ProjectArea feature class; domains
                ' and BasinHeader are copied into it.
                Dim pProjectWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = pDs.Workspace
                pWorkspace = pFendeToFunctions.GetHMSInstallWorkspace(m_app)
                pFWorkspace = pWorkspace
                Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
                Dim pFWorkspaceProject As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = pProjectWorkspace
                ' Domains are copied before BasinHeader so the copied table can find the domains
                ' its fields refer to.
                ApFunctions.CopyAllDomains(pFWorkspace, pFWorkspaceProject)
                pTable = pFendeToFunctions.OpenTable(pFWorkspaceProject, "BasinHeader")
                ' BasinHeader is copied from the install workspace only when the project lacks it
                ' and the install workspace has it.
                If pTable Is Nothing Then
                    pTable = pFendeToFunctions.OpenTable(pFWorkspace, "BasinHeader")
                    If Not pTable Is Nothing Then
                        pFendeToFunctions.CopyTableToWorkspace(pFWorkspaceProject, pTable, "BasinHeader", Nothing)
                    End If
                End If

                'Try to turn on version for appropraite feature classes, including the ProjectArea
                m_utilsGen.Try2RegisterAsVersioned(pDs, True)


                ' CreateFeature and Store run inside an editor session and operation;
                ' StopEditing(True) saves the new row.
                ApFramework.ApConfigWork.Editor.StartEditing(pProjectWorkspace)
                ApFramework.ApConfigWork.Editor.StartOperation()

                Dim pFeatureToCreate As ESRI.ArcGIS.Geodatabase.IFeature
                pFeatureToCreate = pFCProject.CreateFeature

                ' Values come from this form's controls through the shared reference.
                pFeatureToCreate.Value(iPrjIdxName) = HMSNewProjectForms.newProjectForm.cboProjectName.Text
                pFeatureToCreate.Value(iPrjIdxDesc) = HMSNewProjectForms.newProjectForm.txtDescription.Text
                pFeatureToCreate.Value(iPrjIdxMetadata) = HMSNewProjectForms.newProjectForm.txtMetadata.Text
                pFeatureToCreate.Store()

                ApFramework.ApConfigWork.Editor.StopOperation("")
                ApFramework.ApConfigWork.Editor.StopEditing(True)
            End If
        Catch ex As Exception
            ' On failure an open edit session is closed with StopEditing(False), discarding the
            ' partly created row.
            If ApFramework.ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApFramework.ApConfigWork.Editor.StopOperation("")
                ApFramework.ApConfigWork.Editor.StopEditing(False)
            End If
            ' Setting exMessage makes btnOK_Click restore the target paths and show the text.
            exMessage = ex.ToString
            StartNewProjectWk = ex.ToString
        Finally
            ' Both workspace variables are released in Finally, so the release also happens after
            ' an early exit or an exception.
            If Not pFWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFWorkspace)
                pFWorkspace = Nothing
            End If
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try
    End Function

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Try
            Dim configFolder As String
            configFolder = ApFramework.ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, "")
            ' A configured value of "DefaultLocation", in any letter case, means the folder of the
            ' current map document is used instead.
            If StrComp(configFolder, "DefaultLocation", CompareMethod.Text) = 0 Then
                configFolder = ApFramework.ApConfigWork.apProgMgr.pUtils.GetMxdPath(m_app)
            End If
            fldrDlg.Description = "Select Root Directory to Store Project"
            fldrDlg.SelectedPath = configFolder
            ' Cancelling the dialog leaves the target text and sub-project path unchanged.
            If Not fldrDlg.ShowDialog() = DialogResult.OK Then
                Exit Sub
            End If

            Dim pRootWorkspace As String = fldrDlg.SelectedPath
            ' An empty selection is ignored; otherwise the chosen folder becomes the sub-project
            ' root.
            If pRootWorkspace <> "" Then
                txtTarget.Text = pRootWorkspace
                m_subProjectTargetPath = pRootWorkspace
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub rdoInside_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoInside.Click
        ' Shows the main target path and disables browsing; the sub-project path already stored is
        ' left untouched.
        txtTarget.Text = m_mainProjectTargetPath

        btnBrowse.Enabled = False
    End Sub

    Private Sub cboProjectName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProjectName.Click
        ' SelectedIndex is -1 when the name was typed rather than picked, and then the description
        ' is left alone.
        If cboProjectName.SelectedIndex >= 0 Then
            Dim projectName As String = CType(cboProjectName.Items.Item(cboProjectName.SelectedIndex), System.String)
            updateDesc(projectName)
        End If
    End Sub

    Private Sub cboProjectName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProjectName.SelectedIndexChanged
        ' Handles selection changes made from the keyboard or in code, which the Click handler
        ' does not catch.
        If cboProjectName.SelectedIndex >= 0 Then
            Dim projectName As String = CType(cboProjectName.Items.Item(cboProjectName.SelectedIndex), System.String)
            updateDesc(projectName)
        End If
    End Sub

    Private Sub updateDesc(ByVal sName As String)
        Try
            Dim pApFieldProject As ApFramework.ApField
            ' Names not in the cache, such as typed new names, leave the description box
            ' unchanged.
            pApFieldProject = m_apFieldsProject.GetApFieldByName(sName)
            If Not pApFieldProject Is Nothing Then
                txtDescription.Text = pApFieldProject.Desc
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public ReadOnly Property SubProjectWorkspace() As String
        Get
            ' Each Sub* property writes the main-project fallback back into its field on first
            ' read, so later reads return the same value even if the main value changes.
            If m_subProjectWorkspace = "" Then
                m_subProjectWorkspace = m_mainProjectWorkspaceName
            End If
            SubProjectWorkspace = m_subProjectWorkspace
        End Get
    End Property

    Public ReadOnly Property SubProjectTargetPath() As String
        Get
            If m_subProjectTargetPath = "" Then
                m_subProjectTargetPath = m_mainProjectTargetPath
            End If
            SubProjectTargetPath = m_subProjectTargetPath
        End Get
    End Property

    Public ReadOnly Property SubProjectMdbName() As String
        Get
            If m_subProjectMdbName = "" Then
                m_subProjectMdbName = m_mainProjectMdbName
            End If
            SubProjectMdbName = m_subProjectMdbName
        End Get
    End Property

    Private Sub cmdViewProjects_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowProjects.Click
        Try
            Dim htParams As Hashtable = New Hashtable()
            htParams.Add("ProjectArea", m_apLayerProject)
            htParams.Add("Caption", "Browse Projects")
            htParams.Add("BrowseType", frmSelectProject.BrowseType.browseonly)
            ' Any open project-selection form is closed first, so only one exists through the
            ' shared reference.
            If Not HMSSelectProjectForms.hmsSelectProjectForm Is Nothing Then
                HMSSelectProjectForms.hmsSelectProjectForm.Close()
            End If
            ' Opened in browse-only mode on the same ProjectArea layer and kept on top so it stays
            ' visible over this form.
            Dim frm As New frmSelectProject(m_app, htParams, "Start New Project")

            HMSSelectProjectForms.hmsSelectProjectForm = frm

            HMSSelectProjectForms.hmsSelectProjectForm.TopMost = True
            HMSSelectProjectForms.hmsSelectProjectForm.Show()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Try
            ' Help path is the application path, the help file name and the topic anchor joined
            ' with no separator.
            ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName & m_helptopic, "", "")
        Catch ex As Exception
        End Try
    End Sub
End Class
