' Lets the user pick a map, then one of the workspaces behind that map's layers and tables, then
' the feature layers and standalone tables stored in it, and reports OK or Cancel through
' bCancelled. Loading lists the document's maps and selects the focus map, which fires the map
' handler. That handler builds the workspace keys and the layer list itself, because the workspace
' handler does nothing until the form is first shown. Both handlers match a dataset to a workspace
' by the same key: the workspace path name or, when that path is empty, the default version's path
' name, a colon and the dataset's version name. The Help button opens a topic in a compiled help
' file or, on a Shift+Ctrl right-click, shows configuration details.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Public Class FormAssignHydroID
    Inherits ESRI.PRIREFEN.ApFramework.ApForm

    ''' <summary>
    ''' Stays True until the form is first shown, so selection changes made while Load and the map
    ''' handler fill the lists do not rebuild the layer list a second time.
    ''' </summary>
    Private bIsLoading As Boolean = True

    ''' <summary>
    ''' Application whose document supplies the maps; set by the constructor and read by Load and
    ''' both selection handlers.
    ''' </summary>
    Dim m_app As IApplication

    ''' <summary>
    ''' Accepts any parameters and always lets the form display.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.PRIREFEN.ApFramework.dCollection) As Boolean
        Return True
    End Function
    Private Sub cboWorkspace_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboWorkspace.SelectedIndexChanged
        HandleCboChange()
    End Sub
    ''' <summary>
    ''' Rebuilds the layer list for the workspace now in cboWorkspace by scanning the map named in
    ''' cboMap; any error is shown in a message box rather than propagated.
    ''' </summary>
    Private Sub HandleCboChange()
        Try
            If bIsLoading Then Exit Sub
            lstLayers.Items.Clear()

            Dim pMaps As IMaps = CType(m_app.Document, IMxDocument).Maps

            Dim pMap As IMap
            Dim nCount As Int32

            ' If no map name matches, the loop ends with pMap holding the last map; with no maps
            ' pMap stays Nothing and the following call lands in the Catch.
            For nCount = 0 To pMaps.Count - 1
                pMap = pMaps.Item(nCount)
                If pMap.Name = cboMap.Text Then Exit For
            Next


            ' Passing Nothing as the filter and True for recursion enumerates every layer,
            ' including layers nested in group layers.
            Dim pLayers As IEnumLayer = pMap.Layers(Nothing, True)
            pLayers.Reset()
            Dim m_pWS As IWorkspace
            Dim pFeatLayer As ILayer = pLayers.Next

            Dim pDS As IDataset
            Dim pVersION As IVersionedObject2
            Dim sVersION As String


            While Not pFeatLayer Is Nothing
                ' Layers whose data source is not valid are skipped, since their feature class
                ' cannot be read.
                If pFeatLayer.Valid Then
                    If TypeOf pFeatLayer Is IFeatureLayer Then

                        pDS = CType(CType(pFeatLayer, IFeatureLayer).FeatureClass, IDataset)
                        m_pWS = pDS.Workspace
                        sVersION = m_pWS.PathName
                        ' Example: a workspace with path "C:\data\hydro.gdb" keys as that path,
                        ' while one with an empty path keys as default-version path, colon,
                        ' version name, so datasets from different versions of one database get
                        ' different keys.
                        If Trim(sVersION) = "" Then
                            pVersION = pDS
                            sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                        End If

                        ' Only datasets whose key equals the combo text exactly are listed, so the
                        ' key must be built the same way here and in cboMap_SelectedIndexChanged.
                        If cboWorkspace.Text = sVersION Then
                            lstLayers.Items.Add(pFeatLayer.Name)
                        End If

                    End If
                End If
                pFeatLayer = pLayers.Next()
            End While


            ' The map is cast to its standalone table collection so tables in the selected
            ' workspace are listed alongside feature layers.
            Dim pStandaloneTabColl As IStandaloneTableCollection = pMap
            Dim pStandaloneTab As IStandaloneTable

            For nCount = 0 To pStandaloneTabColl.StandaloneTableCount - 1
                pStandaloneTab = pStandaloneTabColl.StandaloneTable(nCount)
                If pStandaloneTab.Valid Then
                    pDS = CType(pStandaloneTab, IDataset)
                    m_pWS = pDS.Workspace
                    sVersION = m_pWS.PathName
                    If Trim(sVersION) = "" Then
                        pVersION = pDS
                        sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                    End If
                    If cboWorkspace.Text = sVersION Then
                        lstLayers.Items.Add(pStandaloneTab.Name)
                    End If
                End If
            Next
            ' Tooltips show the full map and workspace text, which can be wider than the combos.
            pToolTip.SetToolTip(cboMap, cboMap.Text)

            pToolTip.SetToolTip(cboWorkspace, cboWorkspace.Text)

        Catch ex As Exception
            MsgBox(ex.Message, , "Assign HydroID")

        End Try

    End Sub
    ''' <summary>
    ''' Fires when Load selects the focus map or when the user picks another map; it is not gated by
    ''' bIsLoading, so it always repopulates both the workspace combo and the layer list.
    ''' </summary>
    Private Sub cboMap_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboMap.SelectedIndexChanged

        Try
            Dim pMxDoc As IMxDocument = m_app.Document

            Dim pMaps As IMaps = pMxDoc.Maps
            cboWorkspace.Items.Clear()
            lstLayers.Items.Clear()

            Dim pMap As IMap
            Dim nCount As Int32

            For nCount = 0 To pMaps.Count - 1
                pMap = pMaps.Item(nCount)
                If pMap.Name = cboMap.Text Then Exit For
            Next

            ' A map with no layers disables the option buttons and leaves the workspace and layer
            ' lists empty; LayerCount does not count standalone tables, so tables in such a map
            ' are not offered.
            If pMap.LayerCount = 0 Then
                Me.radOverwriteYes.Enabled = False
                Me.radOverwriteNo.Enabled = False
                Me.radAllFeatures.Enabled = False
                Me.radSelected.Enabled = False
                cboWorkspace.Text = ""
                Exit Sub
            Else
                Me.radOverwriteYes.Enabled = True
                Me.radOverwriteNo.Enabled = True
                Me.radAllFeatures.Enabled = True
                Me.radSelected.Enabled = True

            End If

            ' Collects each dataset's workspace under its key string; the keys become the
            ' workspace combo items.
            Dim dColl As New dCollection

            Dim pLayers As IEnumLayer = pMap.Layers(Nothing, True)


            Dim pFeatLayer As ILayer = pLayers.Next

            Dim pDS As IDataset
            Dim pVersION As IVersionedObject2
            Dim sVersION As String


            While Not pFeatLayer Is Nothing
                If pFeatLayer.Valid Then
                    If TypeOf pFeatLayer Is IFeatureLayer Then

                        pDS = CType(CType(pFeatLayer, IFeatureLayer).FeatureClass, IDataset)
                        Dim m_pWS As IWorkspace = pDS.Workspace
                        sVersION = m_pWS.PathName
                        If Trim(sVersION) = "" Then
                            pVersION = pDS
                            sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                        End If
                        dColl.Add(m_pWS, sVersION)


                    End If
                End If
                pFeatLayer = pLayers.Next()
            End While


            Dim pStandaloneTabColl As IStandaloneTableCollection = pMap
            Dim pStandaloneTab As IStandaloneTable

            For nCount = 0 To pStandaloneTabColl.StandaloneTableCount - 1
                pStandaloneTab = pStandaloneTabColl.StandaloneTable(nCount)

                If pStandaloneTab.Valid Then
                    pDS = CType(pStandaloneTab, IDataset)
                    Dim m_pWS As IWorkspace = pDS.Workspace
                    sVersION = m_pWS.PathName
                    If Trim(sVersION) = "" Then
                        pVersION = pDS
                        sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                    End If
                    dColl.Add(m_pWS, sVersION)


                End If
            Next


            For Each k As Object In dColl.ReturnKeys

                cboWorkspace.Items.Add(CType(k, String))
            Next

            If dColl.Count > 0 Then
                ' Selecting the first key fires the workspace handler, which returns at once while
                ' bIsLoading is True, so the layer list is rebuilt below for that workspace.
                cboWorkspace.SelectedIndex = 0
            End If


            lstLayers.Items.Clear()

            ' Reset rewinds the enumerator consumed above so the layers can be walked a second
            ' time.
            pLayers.Reset()
            pFeatLayer = pLayers.Next()

            While Not pFeatLayer Is Nothing
                If pFeatLayer.Valid Then
                    If TypeOf pFeatLayer Is IFeatureLayer Then
                        pDS = CType(CType(pFeatLayer, IFeatureLayer).FeatureClass, IDataset)
                        Dim m_pWS As IWorkspace = pDS.Workspace
                        sVersION = m_pWS.PathName
                        If Trim(sVersION) = "" Then
                            pVersION = pDS
                            sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                        End If

                        If cboWorkspace.Text = sVersION Then
                            lstLayers.Items.Add(pFeatLayer.Name)
                        End If

                    End If
                End If
                pFeatLayer = pLayers.Next()
            End While


            Dim pStandaloneTabColl1 As IStandaloneTableCollection = pMap
            For nCount = 0 To pStandaloneTabColl1.StandaloneTableCount - 1
                pStandaloneTab = pStandaloneTabColl1.StandaloneTable(nCount)

                If pStandaloneTab.Valid Then
                    pDS = CType(pStandaloneTab, IDataset)
                    Dim m_pWS As IWorkspace = pDS.Workspace
                    sVersION = m_pWS.PathName
                    If Trim(sVersION) = "" Then
                        pVersION = pDS
                        sVersION = CType(m_pWS, IVersionedWorkspace).DefaultVersion.PathName & ":" & pVersION.Version.VersionName
                    End If
                    If cboWorkspace.Text = sVersION Then
                        lstLayers.Items.Add(pStandaloneTab.Name)
                    End If

                End If
            Next

            pToolTip.SetToolTip(cboMap, cboMap.Text)

            pToolTip.SetToolTip(cboWorkspace, cboWorkspace.Text)

        Catch ex As Exception
            MsgBox(ex.Message, , "Assign HydroID")
        End Try

    End Sub
    ''' <summary>
    ''' Marks the dialog cancelled and hides it rather than closing it, so the form object is not
    ''' disposed.
    ''' </summary>
    Private Sub cmdCancel_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try

            ' OK is refused until at least one layer or table is selected; only then does
            ' bCancelled become False.
            If lstLayers.SelectedItems.Count = 0 Then
                MsgBox("You need to select at least one layer.", , "Assign HydroID")
                Exit Sub
            End If
            bCancelled = False
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the application whose document is read when the form loads and when a selection
    ''' changes.
    ''' </summary>
    Public Sub New(ByRef app As ESRI.ArcGIS.Framework.IApplication)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_app = app
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' Resolves the help file path, then either shows a diagnostic message (right button with Shift
    ''' and Ctrl held) or opens the form's help topic.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        Dim m_kbd As Microsoft.VisualBasic.Devices.Keyboard
        Dim sHelpFileName As String = "Assign_HydroID.htm"

        Dim sFormName As String = "HydroConfig"
        Dim sHelpFilePath As String = ApConfigWork.pApProgMgr.GetHelpFileName(sFormName)

        Try

            ' With no configured help file the default name is used; a relative name is then
            ' prefixed with the configured help directory unless it already starts with it, e.g.
            ' "ARCHYDRO.CHM" with directory "D:\Help\" becomes "D:\Help\ARCHYDRO.CHM".
            If sHelpFilePath = "" Then sHelpFilePath = "ARCHYDRO.CHM"
            If sHelpFilePath <> "" Then
                Dim sHelpFileIniDir As String = ApConfigWork.pApProgMgr.GetProgramParam(sFormName, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.C_APK_HELPFILEINIDIR), "")

                sHelpFileIniDir = ApConfigBasic.GetPathNameWithBackSlash(sHelpFileIniDir)
                If Not sHelpFilePath.ToUpper.StartsWith(sHelpFileIniDir.ToUpper) AndAlso Not System.IO.Path.IsPathRooted(sHelpFilePath) Then
                    sHelpFilePath = sHelpFileIniDir & sHelpFilePath
                End If
            End If

            ' A keyboard-triggered call arrives with MouseButtons.None, so it also falls through
            ' to opening the topic.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                m_kbd = New Microsoft.VisualBasic.Devices.Keyboard()
                If m_kbd.ShiftKeyDown And m_kbd.CtrlKeyDown Then
                    Dim sMsg As String = ""
                    sMsg = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sMsg = sMsg & vbCrLf & "HelpFilename=" & sHelpFilePath

                    sMsg = sMsg & vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
                    Dim sSettings As String = ApConfigWork.pApProgMgr.ListConfigSettings()
                    sMsg = sMsg & vbCrLf & sSettings

                    sMsg = sMsg & vbCrLf & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, Me.Text, Me, 1)
                End If
                m_kbd = Nothing
            Else

                GetTopicHelp(sHelpFilePath, sHelpFileName)
            End If
            Exit Sub
        Catch ex As Exception
            MsgBox(ex.ToString)
            Exit Sub
        Finally
            If Not m_kbd Is Nothing Then
                m_kbd = Nothing
            End If
        End Try

    End Sub

    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        ' Bit value 2 of the debug level turns on logging of the file and topic being opened.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)

        If sHelpTopic <> "" Then
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ' The constructed topic is appended directly to the file name and the combined string
            ' is passed to HtmlHelp.
            ApConfigG.HtmlHelp(0, sHelpFileName & sHelpTopic, 0, 0)
        Else
            Help.ShowHelp(Me, sHelpFileName)
        End If
    End Sub

    Private Sub FormAssignHydroID_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Starts as cancelled, so the dialog counts as cancelled unless OK succeeds.
            bCancelled = True

            Dim pMxDoc As IMxDocument = m_app.Document
            Dim pMaps As IMaps = pMxDoc.Maps

            cboWorkspace.Items.Clear()
            lstLayers.Items.Clear()
            Dim pMap As IMap
            Dim nCount As Int32
            For nCount = 0 To pMaps.Count - 1
                pMap = pMaps.Item(nCount)
                cboMap.Items.Add(pMap.Name)
            Next
            ' Selecting the focus map by name fires cboMap_SelectedIndexChanged, which fills the
            ' workspace and layer lists; errors during loading are silently ignored.
            cboMap.SelectedItem = pMxDoc.FocusMap.Name

        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Try
            Dim n As New Int32
            ' Adds each index to the selection so OK can proceed with every listed layer and
            ' table; errors here are ignored.
            For n = 0 To lstLayers.Items.Count - 1
                lstLayers.SelectedIndices.Add(n)
            Next n
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FormAssignHydroID_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' From here on, user changes to the workspace combo rebuild the layer list.
        bIsLoading = False
    End Sub
End Class
