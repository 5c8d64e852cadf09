' Runs a dialog where the user picks a map, then a feature layer whose class has a NEXTDOWNID
' field, and sees the layers linked to that class by relationship classes. Load fills the map list
' and selects the focus map, which rebuilds the layer list, which selects its first entry, which
' sets pFCTrace and refreshes the related-layer list. OK and Cancel only set bCancelled and hide
' the form, so the caller reads the outcome from the still-live instance. The Help button opens a
' topic in the help file, or with right-click plus Shift and Ctrl shows configuration details.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

Public Class FormTraceByNextDownIDAttribute

    Private bIsLoading As Boolean = True

#Region "Class Member Variables"
    ''' <summary>
    ''' Set by the constructor and read by every handler that reaches the document's maps, so the
    ''' form must be built through New(app).
    ''' </summary>
    Private m_app As IApplication
    Private pWorkspaceCurrent As IWorkspace
    ''' <summary>
    ''' Feature class of the layer picked in cboNextDownFC. It keeps its previous value when a
    ''' lookup for a new pick fails.
    ''' </summary>
    Private pFCTrace As IFeatureClass
    Private pselset As ISelectionSet
#End Region

    ''' <summary>
    ''' A non-empty topic is expanded by ConstructHelpTopic, appended to the file name and sent to
    ''' HtmlHelp. An empty topic opens the file itself through Windows Forms Help. Bit 2 of
    ''' ProgDebugLevel also logs the file and topic.
    ''' </summary>
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        Dim sMsg As String
        sMsg = "HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfigWork.pApProgMgr.SetMsg(sMsg)
        If sHelpTopic <> "" Then
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ApConfigG.HtmlHelp(0, sHelpFileName & sHelpTopic, 0, 0)
            Exit Sub
        Else
            Windows.Forms.Help.ShowHelp(Me, sHelpFileName)
            Exit Sub
        End If
    End Sub

    Private Sub FormTraceByNextDownIDAttribute_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pMaps As IMaps
        Dim i As Integer

        Try
            ' Starts as cancelled, so closing the dialog any way other than OK counts as a cancel.
            bCancelled = True

            pMxDoc = CType(m_app.Document, IMxDocument)
            pMap = pMxDoc.FocusMap()
            pMaps = pMxDoc.Maps

            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                cboMap.Items.Add(pMap.Name)
            Next i
            pMap = pMxDoc.FocusMap()
            ' Changing the selection fires cboMap_SelectedIndexChanged, which builds the
            ' NEXTDOWNID layer list. If several maps share this name, the first matching item is
            ' selected.
            cboMap.SelectedItem = pMxDoc.FocusMap.Name
            pToolTip.SetToolTip(cboMap, cboMap.Text)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The application handle is stored for use during Load, so it must be valid before the form is
    ''' shown.
    ''' </summary>
    Public Sub New(ByRef app As IApplication)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.m_app = app

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try

            bCancelled = True
            ' Hiding rather than closing keeps the instance, with bCancelled and pFCTrace,
            ' readable after the dialog returns.
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, vbOKOnly, "", False, -1)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            bCancelled = False
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, vbOKOnly, "", False, -1)
        End Try
    End Sub

    Private Sub cboNextDownIDFC_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboNextDownFC.SelectedIndexChanged
        Try
            Dim pUtils As New ApFramework.ApUtilsGen
            Dim pLayer As IFeatureLayer
            Dim pMap As IMap = GetSelectedMap()
            ' If no feature layer matches, the next line throws and the catch leaves pFCTrace and
            ' the related list unchanged.
            pLayer = pUtils.GetpLayerByName(pMap, cboNextDownFC.SelectedItem, False)
            pFCTrace = pLayer.FeatureClass
            UpdateRelatedLayersList(cboNextDownFC.SelectedItem)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first map whose name equals the map combo text. If none matches, for example
    ''' before the combo is filled, it falls back to the focus map.
    ''' </summary>
    Private Function GetSelectedMap() As IMap
        Dim pMaps As IMaps = CType(m_app.Document, IMxDocument).Maps
        For k As Integer = 0 To pMaps.Count - 1
            If pMaps.Item(k).Name = cboMap.Text Then Return pMaps.Item(k)
        Next k
        Return CType(m_app.Document, IMxDocument).FocusMap
    End Function

    ''' <summary>
    ''' Returns False on any failure, such as a name that is not a feature layer or a failed lookup,
    ''' so a bad layer is skipped rather than stopping the scan.
    ''' </summary>
    Private Function HasNextDownIDField(ByVal pUtils As ApFramework.ApUtilsGen, ByVal pMap As IMap, ByVal sName As String) As Boolean
        Try
            Return CType(pUtils.GetpLayerByName(pMap, sName, False), IFeatureLayer).FeatureClass.FindField("NEXTDOWNID") > -1
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans top-level layers and one level inside group layers; layers nested deeper are not
    ''' checked.
    ''' </summary>
    Private Sub UpdateNextDownIDLayers()
        Dim pUtils As New ApFramework.ApUtilsGen
        Dim i As Integer, j As Integer
        Dim pLayerCur As ILayer
        Dim pGrpLayer As ICompositeLayer
        Dim pMaps As IMaps
        Dim pMap As IMap

        Try
            cboNextDownFC.Items.Clear()
            pMaps = CType(m_app.Document, IMxDocument).Maps
            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                ' If no name matches, pMap is left at the last map in the collection. With no maps
                ' it stays Nothing, the next loop throws, and the combo stays empty.
                If pMap.Name = cboMap.Text Then Exit For
            Next i
            For i = 0 To pMap.LayerCount - 1
                pLayerCur = pMap.Layer(i)
                If TypeOf pLayerCur Is IGroupLayer Then
                    pGrpLayer = CType(pLayerCur, IGroupLayer)
                    For j = 0 To pGrpLayer.Count - 1
                        pLayerCur = pGrpLayer.Layer(j)
                        If TypeOf pLayerCur Is IFeatureLayer Then
                            If HasNextDownIDField(pUtils, pMap, pLayerCur.Name) Then
                                cboNextDownFC.Items.Add(pLayerCur.Name)
                            End If
                        End If
                    Next j
                ElseIf TypeOf pLayerCur Is IFeatureLayer Then
                    If HasNextDownIDField(pUtils, pMap, pLayerCur.Name) Then cboNextDownFC.Items.Add(pLayerCur.Name)
                End If
                ' After Clear the index is -1, so the first assignment to 0 raises
                ' SelectedIndexChanged. Later assignments to 0 in this loop leave the index
                ' unchanged and raise nothing.
                If cboNextDownFC.Items.Count > 0 Then cboNextDownFC.SelectedIndex = 0
            Next i
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks every relationship class the traced class takes part in, in any role. For each one it
    ''' takes the class on the other side by comparing alias names. For example, if the traced alias
    ''' equals the origin's, the destination is used. That class is listed only when the selected
    ''' map has a layer with that alias name.
    ''' </summary>
    Private Sub UpdateRelatedLayersList(ByVal layername As String)
        Dim pLayer As IFeatureLayer
        Dim pUtils As New ApFramework.ApUtilsGen
        Dim pFClass As IFeatureClass
        Dim pRelClass As IRelationshipClass
        Dim pEnumRelClass As IEnumRelationshipClass
        Dim pOC As IObjectClass
        Dim pMap As IMap
        Try

            pMap = GetSelectedMap()
            pFClass = CType(pUtils.GetpLayerByName(pMap, layername, False), IFeatureLayer).FeatureClass
            lstRelatedLayers.Items.Clear()
            pEnumRelClass = pFClass.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pEnumRelClass.Next

            Do Until pRelClass Is Nothing
                pOC = pRelClass.OriginClass
                If pOC.AliasName = pFClass.AliasName Then pOC = pRelClass.DestinationClass
                ' The inner try lets one missing layer be skipped without ending the loop over
                ' relationship classes.
                Try
                    pLayer = pUtils.GetpLayerByName(pMap, pOC.AliasName, False)
                Catch oEx As Exception
                    pLayer = Nothing
                End Try

                If Not pLayer Is Nothing Then
                    lstRelatedLayers.Items.Add(pOC.AliasName)
                End If
                pRelClass = pEnumRelClass.Next
            Loop
            If lstRelatedLayers.Items.Count > 0 Then
                radRelated.Enabled = True
            Else : radRelated.Enabled = False
                radShowAll.Checked = True
            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub cboMap_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMap.SelectedIndexChanged
        Try

            ' Rebuilding the layer list cascades through the layer combo's own handler into
            ' pFCTrace and the related list.
            UpdateNextDownIDLayers()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            ' MouseButtons.None sends the call down the normal help branch, never the diagnostics
            ' branch.
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        Dim apKeyboard As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Dim sMsg As String
        Dim sConfigList As String
        Dim sPath As String
        Dim sDefaultChmPathfile As String = "Trace_by_NextDownID_Attribute.htm"
        Dim sPathfile As String
        Dim sDefaultChmFile As String = "ARCHYDRO.CHM"
        Dim sProgId As String
        sProgId = "HydroConfig"
        ' A relative help file name is joined to the program path. For example, ARCHYDRO.CHM with
        ' program path P\ becomes P\ARCHYDRO.CHM. A rooted name, or one already starting with that
        ' path, is kept as is.
        sPathfile = ApConfigWork.pApProgMgr.GetHelpFileName(sProgId)
        Try
            If (sPathfile = "") Then sPathfile = sDefaultChmFile
            If (sPathfile <> "") Then
                sPath = ApConfigWork.pApProgMgr.GetProgramParam(sProgId, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApProgramConfig_ProgramPath), "")
                sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)
                If Not sPathfile.ToUpper.StartsWith(sPath.ToUpper) AndAlso Not System.IO.Path.IsPathRooted(sPathfile) Then
                    sPathfile = sPath & sPathfile
                End If
            End If
            ' Right-click shows diagnostics only while both Shift and Ctrl are down; without them
            ' it does nothing. Any other button opens the topic.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                apKeyboard = New Microsoft.VisualBasic.Devices.Keyboard()
                If (apKeyboard.ShiftKeyDown And apKeyboard.CtrlKeyDown) Then
                    sMsg = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sMsg &= vbNewLine & "HelpFilename=" & sPathfile
                    sMsg &= vbNewLine & "ApFramework Configurations (ArcMap.exe.config):"
                    sConfigList = ApConfigWork.pApProgMgr.ListConfigSettings
                    sMsg &= vbNewLine & sConfigList
                    sMsg &= vbNewLine & "Form.Width=" & Width & ", Form.Height=" & Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, Me.Text, Me, 1)
                End If
                apKeyboard = Nothing
            Else
                GetTopicHelp(sPathfile, sDefaultChmPathfile)
            End If
        Catch ex As Exception
            ' Help errors are shown in full to the user rather than being swallowed as in the
            ' layer handlers.
            MsgBox(ex.ToString)
        Finally
            If Not apKeyboard Is Nothing Then
                apKeyboard = Nothing
            End If
        End Try
    End Sub

End Class
