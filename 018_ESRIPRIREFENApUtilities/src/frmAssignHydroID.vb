' Lets the user pick a map and then one of that map's data workspaces. It lists the valid feature
' layers and standalone tables stored in that workspace and confirms a selection of them, together
' with an ID field name. Choosing a map fills the workspace combo and the layer list. A later
' change of workspace refills only the list, through HandleCboChange, which does nothing until the
' form has been shown. OK and Cancel only set bCancelled and hide the form, so the selections stay
' on the hidden form. The help button opens a compiled help topic or, on a Shift+Ctrl right-click,
' a configuration summary.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApXMLCtrl
Public Class frmAssignHydroID
    Inherits ApFramework.ApForm
    Private sIDFieldName As String
    ''' <summary>
    ''' True from construction until the Shown event. While it is set, HandleCboChange returns at
    ''' once, so the workspace selection made during load by cboMap_SelectedIndexChanged does not
    ''' rebuild the layer list a second time.
    ''' </summary>
    Private bIsLoading As Boolean = True
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Allows the form to be displayed whatever parameters it is given; dFormParams is not read.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        BeforeDisplay = True
        Return BeforeDisplay
    End Function
    Private Sub cboWorkspace_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboWorkspace.SelectedIndexChanged
        HandleCboChange()
    End Sub
    ''' <summary>
    ''' Name of the field to assign. Reading it turns an empty or Nothing value into HYDROID, so
    ''' captions and messages never show a blank name. Writing it retitles the form and the
    ''' overwrite group box and echoes the value into txtIDField.
    ''' </summary>
    Public Property IDFieldName() As String
        Get
            If sIDFieldName = "" Then sIDFieldName = "HYDROID"
            Return sIDFieldName
        End Get
        Set(ByVal Value As String)
            sIDFieldName = Value
            ApplyUniqueIDName(sIDFieldName)
            txtIDField.Text = sIDFieldName
        End Set
    End Property
    Private Sub ApplyUniqueIDName(ByVal sUIDName As String)
        Text = "Assign " & sUIDName
        GroupBox3.Text = "Overwrite Existing " & sUIDName

    End Sub
    ''' <summary>
    ''' Rebuilds lstLayers for the workspace now in cboWorkspace, using the map named in cboMap. It
    ''' repeats the matching passes of cboMap_SelectedIndexChanged, so the workspace key built here
    ''' must stay identical to the one built there or no layer will match.
    ''' </summary>
    Private Sub HandleCboChange()
        Dim pEnumLayers As ESRI.ArcGIS.Carto.IEnumLayer
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace

        Dim pStandaloneTables As ESRI.ArcGIS.Carto.IStandaloneTableCollection
        Dim pStandaloneTable As ESRI.ArcGIS.Carto.IStandaloneTable


        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pOVersioned As IVersionedObject2
        Dim sWorkspace As String
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim iloop As Integer

        Try
            ' Ignores the SelectedIndex change that cboMap_SelectedIndexChanged makes while the
            ' form loads; that handler fills the list itself.
            If bIsLoading Then Exit Sub
            lstLayers.Items.Clear()

            Dim pMaps As IMaps
            pMaps = CType(m_app.Document, IMxDocument).Maps
            ' If no map name matches, pMap is left at the last map. With no maps at all it stays
            ' Nothing, and the Layers call below throws into the message box.
            For iloop = 0 To pMaps.Count - 1
                pMap = pMaps.Item(iloop)
                If pMap.Name = cboMap.Text Then Exit For
            Next

            ' Nothing as the UID with recursive True walks every layer, including layers nested
            ' inside group layers.
            pEnumLayers = pMap.Layers(Nothing, True)
            pEnumLayers.Reset()
            pLayer = pEnumLayers.Next

            Do Until pLayer Is Nothing
                If pLayer.Valid Then
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        pDataset = CType(CType(pLayer, IFeatureLayer).FeatureClass, IDataset)
                        pWorkspace = CType(pDataset.Workspace, IWorkspace)
                        sWorkspace = pWorkspace.PathName
                        ' A workspace with a blank path name is keyed as the default version's
                        ' path name, a colon and the dataset's version name; a path C:\conn.sde
                        ' and version V1 give the key C:\conn.sde:V1.
                        If Trim(sWorkspace) = "" Then
                            pOVersioned = CType(pDataset, IVersionedObject2)
                            sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                        End If
                        If cboWorkspace.Text = sWorkspace Then
                            lstLayers.Items.Add(pLayer.Name)
                        End If
                    End If
                End If
                pLayer = pEnumLayers.Next
            Loop


            ' Relies on late binding: the map is assigned directly to its standalone-table
            ' collection interface.
            pStandaloneTables = pMap
            For iloop = 0 To pStandaloneTables.StandaloneTableCount - 1
                pStandaloneTable = pStandaloneTables.StandaloneTable(iloop)
                If pStandaloneTable.Valid Then
                    pDataset = CType(pStandaloneTable, IDataset)
                    pWorkspace = CType(pDataset.Workspace, IWorkspace)
                    sWorkspace = pWorkspace.PathName
                    If Trim(sWorkspace) = "" Then
                        pOVersioned = CType(pDataset, IVersionedObject2)
                        sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                    End If
                    If cboWorkspace.Text = sWorkspace Then
                        lstLayers.Items.Add(pStandaloneTable.Name)
                    End If
                End If
            Next

            ' Tooltips repeat the full map and workspace text, since a long workspace key may not
            ' fit in the combo.
            pToolTip.SetToolTip(cboMap, cboMap.Text)
            pToolTip.SetToolTip(cboWorkspace, cboWorkspace.Text)

        Catch ex As Exception
            MsgBox(ex.Message, , "Assign " & IDFieldName)

        End Try

    End Sub

    ''' <summary>
    ''' Runs when the user or the Load handler picks a map. It rebuilds the workspace combo from
    ''' every valid feature layer and standalone table, then selects the first workspace. It then
    ''' lists that workspace's items itself, because HandleCboChange is inert before the form is
    ''' shown. After the form is shown, selecting the first workspace also fires HandleCboChange,
    ''' and the list is cleared and rebuilt here with the same result.
    ''' </summary>
    Private Sub cboMap_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboMap.SelectedIndexChanged
        Dim pMxDocument As IMxDocument
        Dim pMaps As IMaps
        Dim pEnumLayers As IEnumLayer
        Dim pWorkspace As IWorkspace
        Dim pDataset As IDataset
        Dim pColl As ApFramework.dCollection
        Dim pLayer As ILayer
        Dim pOVersioned As IVersionedObject2
        Dim sWorkspace As String
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim iloop As Integer

        Dim pStandaloneTables As IStandaloneTableCollection
        Dim pStandaloneTable As IStandaloneTable



        Try

            pMxDocument = CType(m_app.Document, IMxDocument)
            pMaps = pMxDocument.Maps

            cboWorkspace.Items.Clear()
            lstLayers.Items.Clear()

            For iloop = 0 To pMaps.Count - 1
                pMap = pMaps.Item(iloop)
                If pMap.Name = cboMap.Text Then Exit For
            Next

            ' A map without layers disables the overwrite and scope options. It then stops before
            ' looking at any workspace or standalone table, leaving both lists empty.
            If pMap.LayerCount = 0 Then
                radOverwriteYes.Enabled = False
                radOverwriteNo.Enabled = False
                radAllFeatures.Enabled = False
                radSelected.Enabled = False
                cboWorkspace.Text = ""
                Exit Sub

            Else
                radOverwriteYes.Enabled = True
                radOverwriteNo.Enabled = True
                radAllFeatures.Enabled = True
                radSelected.Enabled = True

            End If

            ' Each workspace is added under its key string, and ReturnKeys supplies the combo
            ' entries. Whether a repeated key yields a second entry is decided by dCollection.
            pColl = New ApFramework.dCollection

            pEnumLayers = pMap.Layers(Nothing, True)
            pLayer = pEnumLayers.Next

            Do Until pLayer Is Nothing
                If pLayer.Valid Then
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        pDataset = CType(CType(pLayer, IFeatureLayer).FeatureClass, IDataset)
                        pWorkspace = CType(pDataset.Workspace, IWorkspace)
                        sWorkspace = pWorkspace.PathName
                        If Trim(sWorkspace) = "" Then
                            pOVersioned = CType(pDataset, IVersionedObject2)
                            sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                        End If
                        pColl.Add(pWorkspace, sWorkspace)
                    End If
                End If
                pLayer = pEnumLayers.Next
            Loop

            pStandaloneTables = pMap
            For iloop = 0 To pStandaloneTables.StandaloneTableCount - 1
                pStandaloneTable = pStandaloneTables.StandaloneTable(iloop)
                If pStandaloneTable.Valid Then
                    pDataset = CType(pStandaloneTable, IDataset)
                    pWorkspace = CType(pDataset.Workspace, IWorkspace)
                    sWorkspace = pWorkspace.PathName
                    If Trim(sWorkspace) = "" Then
                        pOVersioned = CType(pDataset, IVersionedObject2)
                        sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                    End If
                    pColl.Add(pWorkspace, sWorkspace)
                End If
            Next

            Dim key As Object
            For Each key In pColl.ReturnKeys
                cboWorkspace.Items.Add(CStr(key))
            Next

            ' With no workspaces found, nothing is selected and the list below stays empty.
            If pColl.Count > 0 Then
                cboWorkspace.SelectedIndex = 0
            End If

            lstLayers.Items.Clear()

            ' Reset rewinds the enumerator used above so the same layers are walked again, this
            ' time matched against the selected workspace.
            pEnumLayers.Reset()
            pLayer = pEnumLayers.Next

            Do Until pLayer Is Nothing
                If pLayer.Valid Then
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        pDataset = CType(CType(pLayer, IFeatureLayer).FeatureClass, IDataset)
                        pWorkspace = CType(pDataset.Workspace, IWorkspace)
                        sWorkspace = pWorkspace.PathName
                        If Trim(sWorkspace) = "" Then
                            pOVersioned = CType(pDataset, IVersionedObject2)
                            sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                        End If
                        If cboWorkspace.Text = sWorkspace Then
                            lstLayers.Items.Add(pLayer.Name)
                        End If
                    End If
                End If
                pLayer = pEnumLayers.Next
            Loop

            ' pStandaloneTables still refers to the map's table collection assigned above.
            For iloop = 0 To pStandaloneTables.StandaloneTableCount - 1
                pStandaloneTable = pStandaloneTables.StandaloneTable(iloop)
                If pStandaloneTable.Valid Then
                    pDataset = CType(pStandaloneTable, IDataset)
                    pWorkspace = CType(pDataset.Workspace, IWorkspace)
                    sWorkspace = pWorkspace.PathName
                    If Trim(sWorkspace) = "" Then
                        pOVersioned = CType(pDataset, IVersionedObject2)
                        sWorkspace = CType(CType(pWorkspace, IVersionedWorkspace).DefaultVersion, IWorkspace).PathName & ":" & pOVersioned.Version.VersionName
                    End If
                    If cboWorkspace.Text = sWorkspace Then
                        lstLayers.Items.Add(pStandaloneTable.Name)
                    End If
                End If
            Next


            pToolTip.SetToolTip(cboMap, cboMap.Text)
            pToolTip.SetToolTip(cboWorkspace, cboWorkspace.Text)


        Catch ex As Exception
            MsgBox(ex.Message, , "Assign " & IDFieldName)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the dialog cancelled and hides it rather than closing it, so the form and its controls
    ''' stay alive.
    ''' </summary>
    Private Sub cmdCancel_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            bCancelled = True
            Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)

        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim dtStart As Long

        dtStart = Date.Now.Ticks

        Try

            ' OK needs at least one selected list item. Otherwise the form stays open and
            ' bCancelled keeps its previous value.
            If lstLayers.SelectedItems.Count = 0 Then
                MsgBox("You need to select at least one layer.", MsgBoxStyle.OkOnly, "Assign " & IDFieldName)
                Exit Sub
            End If

            bCancelled = False
            Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString)

        End Try

    End Sub
    
    Public Sub New(ByRef app As ESRI.ArcGIS.Framework.IApplication)
        MyBase.New()
        InitializeComponent()
        m_app = app
    End Sub
    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            ' Forwards keyboard activation to the mouse handler with no button, which falls
            ' through to the normal help branch.
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' A mouse release opens help here; a keyboard press comes through cmdHelp_Click.
    ''' A right-click with Shift and Ctrl shows configuration details; a right-click without them
    ''' does nothing; any other button opens the help topic.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        Dim sHelpFile, sHelpFileName, sMsg, sTopicNodeName As String
        Dim sHelpTopic As String
        Dim objKBInput As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Dim sHelpPath As String

        sHelpTopic = "Assign_HydroID.htm"
        sTopicNodeName = "HydroConfig"
        sHelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(sTopicNodeName)
        Try
            ' Falls back to ARCHYDRO.CHM when the configuration gives no file name.
            If sHelpFileName = "" Then sHelpFileName = "ARCHYDRO.CHM"
            If sHelpFileName <> "" Then
                sHelpPath = ApConfigWork.pApProgMgr.GetProgramParam(sTopicNodeName, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_DllPath), "")
                sHelpPath = ApConfigBasic.GetPathNameWithBackSlash(sHelpPath)
                ' Prefixes the configured DLL folder unless the name already starts with it,
                ' ignoring case, or is rooted. If the folder comes back as C:\Prog\, ARCHYDRO.CHM
                ' becomes C:\Prog\ARCHYDRO.CHM, while D:\Help\x.chm is kept as is.
                If (Not sHelpFileName.ToUpper.StartsWith(sHelpPath.ToUpper)) AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
                    sHelpFileName = sHelpPath & sHelpFileName
                End If
            End If
            If e.Button = MouseButtons.Right Then
                objKBInput = New Microsoft.VisualBasic.Devices.Keyboard
                ' Keyboard reads the modifier keys as they are at the moment the button is
                ' released.
                If objKBInput.ShiftKeyDown And objKBInput.CtrlKeyDown Then
                    sHelpFile = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sHelpFile = sHelpFile & vbCrLf & "HelpFilename=" & sHelpFileName
                    sHelpFile = sHelpFile & vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
                    sMsg = ApConfigWork.pApProgMgr.ListConfigSettings()
                    sHelpFile = sHelpFile & vbCrLf & sMsg
                    ' The form's current size is appended after the configuration settings list.
                    sHelpFile = sHelpFile & vbCrLf & "Form.Width=" & Width & ", Form.Height=" & Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sHelpFile, Text, Me, 1)
                End If
                objKBInput = Nothing
            Else
                GetTopicHelp(sHelpFileName, sHelpTopic)
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ' Drops the keyboard helper reference on every exit path, including after an
            ' exception.
            If objKBInput Is Nothing = False Then
                objKBInput = Nothing
            End If

        End Try


    End Sub
    ''' <summary>
    ''' Debug level bit 2 logs the file and topic first. A non-empty topic is passed through
    ''' ConstructHelpTopic and appended to the file name for HtmlHelp, with a null owner window. An
    ''' empty topic opens the file itself through Help.ShowHelp.
    ''' </summary>
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)

        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If
        If sHelpTopic <> "" Then
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ApConfigG.HtmlHelp(New IntPtr(0), sHelpFileName & sHelpTopic, 0, 0)

        Else
            Help.ShowHelp(Me, sHelpFileName)
        End If

    End Sub

    ''' <summary>
    ''' Fills cboMap with every map name, then selects the focus map. That selection fires
    ''' cboMap_SelectedIndexChanged, which loads the workspaces and layers. Any failure here is
    ''' swallowed silently, leaving the combos filled only as far as they got.
    ''' </summary>
    Private Sub FormAssignHydroID_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Starts as cancelled, so only a successful OK sets it to False.
            bCancelled = True

            Dim pMxDocument As IMxDocument
            Dim pMaps As IMaps
            Dim iLoop As Integer
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            pMxDocument = CType(m_app.Document, IMxDocument)
            pMaps = pMxDocument.Maps


            cboWorkspace.Items.Clear()
            lstLayers.Items.Clear()

            For iLoop = 0 To pMaps.Count - 1
                pMap = pMaps.Item(iLoop)
                cboMap.Items.Add(pMap.Name)

            Next

            ' Selecting by name picks the first entry with that name if two maps share it.
            cboMap.SelectedItem = pMxDocument.FocusMap.Name

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds every index to the selection; any error is swallowed without a message.
    ''' </summary>
    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Dim iLoop As Integer
        Try
            For iLoop = 0 To lstLayers.Items.Count - 1
                lstLayers.SelectedIndices.Add(iLoop)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Enables HandleCboChange only after the load-time selections have run.
    ''' </summary>
    Private Sub FormAssignHydroID_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        bIsLoading = False
    End Sub

    Private Sub GroupBox2_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox2.Enter
    End Sub

    ''' <summary>
    ''' Enter validates whatever has been typed, including short names, which are rejected with a
    ''' message.
    ''' </summary>
    Private Sub txtIDField_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtIDField.KeyUp
        If e.KeyCode = Keys.Enter Then SetIDField(txtIDField.Text)
    End Sub
    Private Sub txtIDField_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIDField.LostFocus
        ' Leaving the box applies only names longer than one character. Shorter text stays in the
        ' box without a message, and IDFieldName keeps its previous value.
        If txtIDField.Text.Trim.Length > 1 Then SetIDField(txtIDField.Text)
    End Sub
    Private Sub SetIDField(ByVal sIDFldName As String)
        ' A valid name is longer than one character after trimming and passes IsAlphaNumeric. The
        ' length is taken from the text box, which both callers pass as sIDFldName. A rejected
        ' name is replaced by the current IDFieldName, which is HYDROID if none was set.
        If txtIDField.Text.Trim.Length > 1 AndAlso ApConfig.IsAlphaNumeric(sIDFldName) Then
            IDFieldName = sIDFldName
        Else
            MessageBox.Show(sIDFldName & " is not a valid field name.", Text)
            txtIDField.Text = IDFieldName
        End If
    End Sub
End Class
