' Lets the user pick the vector and raster target locations for one configuration node, stored
' either at application level or against one map of the current ArcMap document. init must run
' first: it takes the ApProgworkMgr, reads starting values from a dCollection, fills the map list
' and checks a radio button. Checking a radio button calls HandleOptionChange, which loads the
' stored pair through UpdateLocations. OK opens the vector workspace, or creates it when the path
' is a .mdb or .gdb. It then opens the raster workspace and writes both paths back through the
' manager. The form hides only on success, and bOK tells the caller the outcome.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigXml

Namespace ESRI.PRIREFEN.ApFramework
Public Class frmBrowseLocation
    ''' <summary>
    ''' Load resets this to False. cmdOK_Click sets it True at entry and back to False on any failed
    ''' check or exception, so after the form hides it means both workspaces opened and were stored.
    ''' </summary>
    Public bOK As Boolean
    Public sHelpTopic As String
    Public sTitle As String
    Private sDefaultLocation As String
    Private sRasterlocation As String
    Private sVectorlocation As String
    Private sConfigNodeName As String
    Private sLocationPath As String
    ''' <summary>
    ''' Set while a browse dialog is showing, so a second click on either browse button returns at
    ''' once instead of opening another dialog.
    ''' </summary>
    Private bDialogOpen As Boolean
    ''' <summary>
    ''' Makes UpdateLocations return at once while init fills the controls. init clears it just
    ''' before checking a radio button, so that check's handler does load the stored locations.
    ''' </summary>
    Private bLoading As Boolean
    Public dParams As dCollection
    ''' <summary>
    ''' Assigned only in init; every other method calls through it, so the form must not be used
    ''' before init.
    ''' </summary>
    Private pProgworkMgr As ApProgworkMgr
    ''' <summary>
    ''' An empty MapName asks the manager for the application-level pair; a name asks for that map's
    ''' pair. The fields always take the stored values, but a text box is overwritten only when its
    ''' stored value is non-blank and differs from K_DefaultLocation. Otherwise the box keeps the
    ''' text it already holds, such as the value init copied from the parameters.
    ''' </summary>
    Private Sub UpdateLocations(Optional ByVal MapName As String = "")
        If bLoading = True Then
            Return
        End If
        'get the locations
        If MapName = "" Then
            sVectorlocation = pProgworkMgr.GetVectorLocation(sConfigNodeName, "")
            sRasterlocation = pProgworkMgr.GetRasterLocation(sConfigNodeName, "")
        Else
            sVectorlocation = pProgworkMgr.GetVectorLocation(sConfigNodeName, MapName)
            sRasterlocation = pProgworkMgr.GetRasterLocation(sConfigNodeName, MapName)
        End If
        If Trim(sVectorlocation) <> "" And sVectorlocation <> K_DefaultLocation Then
            txtVectorLocation.Text = sVectorlocation
        End If

        If Trim(sRasterlocation) <> "" And sRasterlocation <> K_DefaultLocation Then
            txtRasterLocation.Text = sRasterlocation
        End If
    End Sub

    Public Property RasterLocation() As String
        Get
            Return sRasterlocation
        End Get
        Set(ByVal sRasterlocationIn As String)
            sRasterlocation = sRasterlocationIn
        End Set
    End Property

    Public Property VectorLocation() As String
        Get
            Return sVectorlocation
        End Get
        Set(ByVal sVectorlocationIn As String)
            sVectorlocation = sVectorlocationIn
        End Set
    End Property

    Public Property DefaultLocation() As String
        Get
            Return sDefaultLocation
        End Get
        Set(ByVal sDefaultLocationIn As String)
            sDefaultLocation = sDefaultLocationIn
        End Set
    End Property

    Private Sub frmBrowseLocation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        bOK = False
        bDialogOpen = False
    End Sub

    ''' <summary>
    ''' With On Error Resume Next, a failing call, such as a missing key or an empty document, skips
    ''' to the next statement silently. The dParams argument shadows the public field, which this
    ''' method leaves unchanged.
    ''' </summary>
    Public Sub init(ByVal dParams As dCollection, ByVal oHydroMgrIn As ApProgworkMgr)
        On Error Resume Next

        Dim pMxDoc As IMxDocument
        Dim pMaps As IMaps
        Dim lCount As Integer
        Dim i As Integer
        Dim pMap As IMap
        Dim sMapName As String
        bLoading = True
        pProgworkMgr = oHydroMgrIn
        ' Used as the storage key only when an existing vector workspace is saved in cmdOK_Click;
        ' every other store keys on sConfigNodeName.
        sLocationPath = dParams.GetValue("LocationPath")
        sConfigNodeName = dParams.GetValue(K_ConfigNodeName)

        VectorLocation = dParams.GetValueString(K_VectorLocation, "")
        RasterLocation = dParams.GetValueString(K_RasterLocation, "")
        txtVectorLocation.Text = VectorLocation
        txtRasterLocation.Text = RasterLocation
        sHelpTopic = dParams.GetValue(K_HelpTopic)
        sTitle = dParams.GetValue(K_Title)
        sMapName = dParams.GetValueString(K_MapName, "")
        ' With no supplied title, node "HydroConfig" gives the caption "Set target locations for
        ' HydroConfig".
        If sTitle = "" Then
            sTitle = "Set target locations for " & sConfigNodeName
        End If
        Me.Text = sTitle
        pMxDoc = pProgworkMgr.pMxDoc
        pMaps = pMxDoc.Maps
        lCount = pMaps.Count
        cboMaps.Items.Clear()
        ' The combo lists maps in document order, so index 0 is the first map in IMxDocument.Maps.
        For i = 0 To lCount - 1

            pMap = pMaps.Item(i)
            cboMaps.Items.Add(pMap.Name)
        Next
        ' With no map name given, the first map is preselected but the application-level option is
        ' checked, so the combo stays disabled.
        If sMapName = "" Then
            If cboMaps.Items.Count > 0 Then
                cboMaps.SelectedIndex = 0
            End If
            bLoading = False
            optApplication.Checked = True

        Else


            ' bLoading is cleared before the map is selected, so checking optMapLevel loads that
            ' map's stored locations into the text boxes.
            bLoading = False
            CboSetText(cboMaps, sMapName, False, False)
            optMapLevel.Checked = True

        End If

    End Sub

    Private Sub optApplication_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optApplication.CheckedChanged
        HandleOptionChange()
    End Sub

    ''' <summary>
    ''' Both radio handlers call this, so one switch may run it twice; each call reads the current
    ''' Checked state. Only the application branch restores the caption, and the map branch looks up
    ''' by the combo's visible text.
    ''' </summary>
    Private Sub HandleOptionChange()
        If optApplication.Checked Then
            cboMaps.Enabled = False
            UpdateLocations("")
            Me.Text = sTitle
        Else
            cboMaps.Enabled = True
            UpdateLocations(cboMaps.Text)
        End If
    End Sub

    Private Sub optMapLevel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optMapLevel.CheckedChanged
        HandleOptionChange()
    End Sub

    ''' <summary>
    ''' Vector first, then raster. A blank or unopenable vector path stops the run before the raster
    ''' is checked. A raster failure still leaves the vector path already stored, and any exception
    ''' is logged and keeps the dialog open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        bOK = True
        Dim pWorkspace As IWorkspace = Nothing
        Dim sName As String = ""
        Dim pMxDoc As IMxDocument

        Dim WorkspaceName As String
        Dim DirectoryName As String
        Dim pRWorkspace As IRasterWorkspace = Nothing
        Dim pRWorkspaceEx As IRasterWorkspaceEx = Nothing

        sVectorlocation = txtVectorLocation.Text

        sRasterlocation = txtRasterLocation.Text

        Try


            ' At map level the store key is the element name the manager's utilities derive from
            ' the combo text, not the raw text that the browse buttons use.
            If IsAppLevel = False Then
                pMxDoc = pProgworkMgr.pMxDoc
                sName = pProgworkMgr.pUtils.GetMapElementName(pMxDoc, cboMaps.Text, Nothing)


            End If
            If sVectorlocation <> "" Then


                ' An existing workspace is tried first; only if this returns Nothing does the
                ' create path below run.
                pWorkspace = pProgworkMgr.pUtils.OpenVectorWorkSpace(sVectorlocation, pProgworkMgr.pApp.hWnd)
                If Not pWorkspace Is Nothing Then


                    If IsAppLevel = True Then

                        pProgworkMgr.SetVectorLocation(sLocationPath, txtVectorLocation.Text, "")
                    Else

                        pProgworkMgr.SetVectorLocation(sLocationPath, txtVectorLocation.Text, sName)
                    End If
                Else
                    ' Creation is attempted only for .mdb and .gdb extensions, compared
                    ' case-insensitively. Any other unopenable path leaves pWorkspace Nothing and
                    ' ends with bOK False.
                    Dim sExt As String
                    sExt = pProgworkMgr.pUtils.GetFileExtension(sVectorlocation, True)
                    If UCase(sExt) = ".MDB" Then

                        ' For "C:\data\hydro.mdb", FileInfo gives Name "hydro.mdb" and
                        ' DirectoryName "C:\data", the two pieces the create call takes.
                        Dim oFileInfo As New System.IO.FileInfo(sVectorlocation)
                        WorkspaceName = oFileInfo.Name
                        DirectoryName = oFileInfo.DirectoryName
                        pWorkspace = pProgworkMgr.pUtils.CreateMDBWorkSpace(WorkspaceName, Nothing, DirectoryName)
                        If Not pWorkspace Is Nothing Then
                            pProgworkMgr.CreateUniqueIdTables(pWorkspace, C_HYDROIDTABLENAME, C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME", "")
                            If IsAppLevel = True Then
                                pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, "")
                            Else
                                pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, sName)
                                ' When a map-level path is stored and the application-level value
                                ' is blank or equals K_DefaultLocation, case-insensitively, the
                                ' same path also becomes the application-level value.
                                If pProgworkMgr.GetVectorLocation(sConfigNodeName, "") = "" Or UCase(pProgworkMgr.GetVectorLocation(sConfigNodeName, "")) = UCase(K_DefaultLocation) Then
                                    pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, "")
                                End If
                            End If
                            bOK = True

                        End If
                    ElseIf UCase(sExt) = ".GDB" Then
                        Dim oFileInfo As New System.IO.FileInfo(sVectorlocation)
                        WorkspaceName = oFileInfo.Name
                        DirectoryName = oFileInfo.DirectoryName
                        ' Same split as the .mdb case, handed to the open-or-create helper for a
                        ' file geodatabase.
                        pWorkspace = pProgworkMgr.pUtils.Try2OpenOrCreateFileGDB(DirectoryName, WorkspaceName, Nothing, Nothing, Nothing, True)
                        If Not pWorkspace Is Nothing Then
                            pProgworkMgr.CreateUniqueIdTables(pWorkspace, C_HYDROIDTABLENAME, C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME", "")
                            If IsAppLevel = True Then
                                pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, "")
                            Else
                                pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, sName)
                                If pProgworkMgr.GetVectorLocation(sConfigNodeName, "") = "" Or UCase(pProgworkMgr.GetVectorLocation(sConfigNodeName, "")) = UCase(K_DefaultLocation) Then
                                    pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, "")
                                End If
                            End If
                            bOK = True

                        End If
                    End If
                    If pWorkspace Is Nothing Then
                        bOK = False
                        Exit Try
                    End If
                End If
                ' Runs for both opened and newly created workspaces, so a created one gets
                ' CreateUniqueIdTables twice: once with "LAYERKEY" and no node, then here with
                ' K_LayerKey and the node name.
                If Not pWorkspace Is Nothing Then


                    pProgworkMgr.CreateUniqueIdTables(pWorkspace, C_HYDROIDTABLENAME, C_LAYERKEYTABLENAME, K_LayerKey, "HYDROID", "LAYERNAME", sConfigNodeName)

                End If
            Else
                MsgBox("Vectorlocation cannot be blank.")
                bOK = False
                Exit Try
            End If
            ' Paths ending in .gdb, .mdb or .sde are opened as IRasterWorkspaceEx using the
            ' trimmed, lowercased text. Any other path is treated as a folder: it is normalized
            ' back into the text box, passed to MakeSureDirectoryPathExists, then opened as
            ' IRasterWorkspace.
            If sRasterlocation <> "" Then
                Dim sPathName As String = Me.txtRasterLocation.Text.Trim.ToLower
                If sPathName.EndsWith(".gdb") OrElse sPathName.EndsWith(".mdb") OrElse sPathName.EndsWith(".sde") Then
                    pRWorkspaceEx = pProgworkMgr.pUtils.OpenRasterWorkspace(sPathName)
                Else
                    txtRasterLocation.Text = pProgworkMgr.pUtils.pUtilsSup.GetPathNameWithBackSlash(txtRasterLocation.Text)
                    sPathName = txtRasterLocation.Text
                    MakeSureDirectoryPathExists(txtRasterLocation.Text)
                    pRWorkspace = pProgworkMgr.pUtils.OpenRasterWorkspace(sPathName)
                End If
                ' Either workspace type is enough; the text box value, not the lowercased
                ' sPathName, is what gets stored.
                If Not pRWorkspace Is Nothing Or Not pRWorkspaceEx Is Nothing Then
                    If IsAppLevel = True Then
                        pProgworkMgr.SetRasterLocation(sConfigNodeName, txtRasterLocation.Text, "")
                    Else
                        pProgworkMgr.SetRasterLocation(sConfigNodeName, txtRasterLocation.Text, sName)
                        ' Mirrors the vector rule: a blank or default application-level raster
                        ' path is filled with the map-level one.
                        If pProgworkMgr.GetRasterLocation(sConfigNodeName, "") = "" Or UCase(pProgworkMgr.GetRasterLocation(sConfigNodeName, "")) = UCase(K_DefaultLocation) Then
                            pProgworkMgr.SetRasterLocation(sConfigNodeName, txtRasterLocation.Text, "")
                        End If
                    End If
                    bOK = True
                Else
                    MsgBox(txtRasterLocation.Text & " is not a rasterworkspace.")
                    bOK = False
                End If
            Else
                MsgBox("Rasterlocation cannot be blank.")

                bOK = False

            End If

        Catch ex As Exception
            ' The message carries a fixed tag so the entry can be found in the log; bOK False
            ' keeps the dialog visible.
            write2Log("cmdOK_Click,-316 " & ex.ToString, False)

            bOK = False

        Finally
            ' All three COM references are released even when an error occurred.
            If Not pRWorkspaceEx Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRWorkspaceEx)
                pRWorkspaceEx = Nothing
            End If
            If Not pRWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRWorkspace)
                pRWorkspace = Nothing
            End If
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try
        ' Hide rather than Close keeps the form undisposed, so bOK and the location properties can
        ' still be read after the dialog returns.
        If bOK = True Then
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Declared without a type, so it returns the Boolean boxed as Object.
    ''' </summary>
    Public ReadOnly Property IsAppLevel()
        Get
            Return optApplication.Checked
        End Get
    End Property

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()


    End Sub

    ''' <summary>
    ''' Passing True asks BrowseForWorkSpace for a raster workspace. Finally clears bDialogOpen even
    ''' if the browse throws. A chosen path is stored immediately, before OK, keyed on the combo
    ''' text at map level.
    ''' </summary>
    Private Sub cmdBrowseRaster_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseRaster.Click
        Dim pWorkspace As IWorkspace
        Dim sPath As String = ""
        Dim sInDirectory As String
        sInDirectory = Me.txtRasterLocation.Text
        If bDialogOpen = True Then Exit Sub
        Try
            bDialogOpen = True
            pWorkspace = pProgworkMgr.pUtils.BrowseForWorkSpace(pProgworkMgr.pApp.hWnd, sInDirectory, sPath, True, "")
        Finally
            bDialogOpen = False
        End Try
        If sPath <> "" Then
            If Not pWorkspace Is Nothing Then
                sRasterlocation = sPath
                txtRasterLocation.Text = sPath
                If IsAppLevel = True Then
                    pProgworkMgr.SetRasterLocation(sConfigNodeName, txtRasterLocation.Text, "")
                Else
                    pProgworkMgr.SetRasterLocation(sConfigNodeName, txtRasterLocation.Text, cboMaps.Text)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the raster browse with False for a vector workspace. The path is stored at
    ''' once, so Cancel afterwards does not undo it.
    ''' </summary>
    Private Sub cmdBrowseVector_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseVector.Click
        Dim pWorkspace As IWorkspace
        Dim sPath As String = ""
        Dim sInDirectory As String
        sInDirectory = Me.txtVectorLocation.Text
        If bDialogOpen = True Then Exit Sub
        Try
            bDialogOpen = True
            pWorkspace = pProgworkMgr.pUtils.BrowseForWorkSpace(pProgworkMgr.pApp.hWnd, sInDirectory, sPath, False, "")
        Finally
            bDialogOpen = False
        End Try
        If sPath <> "" Then
            If Not pWorkspace Is Nothing Then
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then


                    sVectorlocation = sPath
                    txtVectorLocation.Text = sPath
                Else

                    sVectorlocation = sPath
                    txtVectorLocation.Text = sPath
                End If
                If IsAppLevel = True Then
                    pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, "")
                Else
                    pProgworkMgr.SetVectorLocation(sConfigNodeName, txtVectorLocation.Text, cboMaps.Text)

                End If
            End If
        End If
        pWorkspace = Nothing

    End Sub


    ''' <summary>
    ''' Closes without changing bOK or any stored location, though a browse button may already have
    ''' written one.
    ''' </summary>
    Private Sub cmdCancel_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Right-click with Shift and Ctrl held shows a diagnostic dump; a right-click without both
    ''' keys does nothing, and any other button opens the fixed topic. The sHelpTopic field is not
    ''' consulted here.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        Dim oKeyboard As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Dim sHelp As String
        Dim sTopic As String
        Dim sConfigKey As String
        Dim sHelpFileName As String
        Dim sProgramPath As String
        Dim sAllSettings As String
        sTopic = "::/ARCHYDRO_rtf/Set_Target_Location.htm"
        sConfigKey = "HydroConfig"
        sHelpFileName = pProgworkMgr.GetHelpFileName(sConfigKey)
        Try

            If sHelpFileName = "" Then
                sHelpFileName = "ARCHYDRO.CHM"
            End If
            If sHelpFileName <> "" Then
                sProgramPath = pProgworkMgr.GetProgramParam(sConfigKey, pProgworkMgr.GetResString(ApKeyConstants.E_DllPath), "")
                sProgramPath = GetPathNameWithBackSlash(sProgramPath)
                ' A relative name gets the program path prepended: "ARCHYDRO.CHM" with program
                ' path "C:\App\" becomes "C:\App\ARCHYDRO.CHM". Rooted paths, or names already
                ' starting with that path, are left alone.
                If sHelpFileName.ToUpper.StartsWith(sProgramPath.ToUpper) = False AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
                    sHelpFileName = sProgramPath & sHelpFileName
                End If
            End If

            If e.Button = MouseButtons.Right Then
                oKeyboard = New Microsoft.VisualBasic.Devices.Keyboard
                If oKeyboard.ShiftKeyDown And oKeyboard.CtrlKeyDown Then
                    sHelp = "ConfigurationNode=" & pProgworkMgr.ConfigNodeName
                    sHelp = sHelp & vbCrLf & "HelpFilename=" & sHelpFileName
                    sHelp = sHelp & vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
                    sAllSettings = pProgworkMgr.ListConfigSettings()
                    sHelp = sHelp & vbCrLf & sAllSettings
                    sHelp = sHelp & vbCrLf & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height
                    pProgworkMgr.pUtils.ShowMsgBox(sHelp, Me.Text, Me, 1)
                End If
                oKeyboard = Nothing
            Else
                GetTopicHelp(sHelpFileName, sTopic)
            End If


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not oKeyboard Is Nothing Then
                oKeyboard = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Bit 2 of ProgDebugLevel logs the chosen file and topic first.
    ''' </summary>
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)

        If (ProgDebugLevel And 2) = 2 Then
            pProgworkMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)

        End If
        If sHelpTopic <> "" Then

            ' File and topic are concatenated into one HTML Help URL, e.g.
            ' "C:\App\ARCHYDRO.CHM::/ARCHYDRO_rtf/Set_Target_Location.htm".
            HtmlHelp(0, sHelpFileName & sHelpTopic, 0, 0)

        Else

            ' With no topic, the help file opens at its default page.
            Help.ShowHelp(Me, sHelpFileName)

        End If

    End Sub

    ''' <summary>
    ''' Empty because all help handling happens in cmdHelp_MouseUp, which can see which mouse button
    ''' was used.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

    End Sub
End Class
End Namespace
