' Dialog that collects a source layer and field and a target layer and field from the ArcMap focus
' map, hands the form to an input processor on OK, and offers help. Choosing a layer in either
' combo box reloads the matching field list: the first input lists all fields, the second lists
' only editable ones, and each then selects its first entry. The host application given to the
' constructor supplies the map for those lookups, so it must be set before any selection changes.
' Init stores the parameters, processor and manager and sets the title; OK hides the form only
' when the processor returns zero.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools


Public Class FormAssignRelatedIdentifier

    ''' <summary>
    ''' Host application; its Document is cast to IMxDocument to reach the focus map, so a document
    ''' of another type makes the cast throw inside the handlers' Try blocks.
    ''' </summary>
    Dim m_app As IApplication

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try

            'perform some essential checking first, in case derived class does not perform any checking.
            Try


                ' The processor checks the form's inputs and zero means accepted; on any other
                ' result the form stays open with bOk False so the user can correct the entries.
                If pProcessor.InputProcessor(Me) = 0 Then
                    bOk = True
                    bCancelled = False
                    Me.Hide()
                Else
                    bOk = False
                    Exit Sub

                End If
            Catch ex As Exception
                ' The form's type name is prefixed so the message shows which dialog failed.
                ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString)
            End Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub
    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            ' Keyboard activation builds MouseEventArgs with button None, so MouseUp takes the
            ' topic-help branch rather than the right-click diagnostics branch.
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    Private Sub cmdHelp_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp

        Dim sHelpFileName, sHelpTopic As String

        sHelpTopic = "Assign_Related_Identifier.htm"
        Dim sProgName As String = "HydroConfig"

        ' The help file comes from the "HydroConfig" program settings; an empty result falls back
        ' to ARCHYDRO.CHM.
        sHelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(sProgName)

        Try
            Dim sHelpRootDir As String
            If sHelpFileName = "" Then sHelpFileName = "ARCHYDRO.CHM"
            If sHelpFileName <> "" Then
                sHelpRootDir = ApConfigWork.pApProgMgr.GetProgramParam(sProgName, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_HelpPath), "")
                sHelpRootDir = ApConfigBasic.GetPathNameWithBackSlash(sHelpRootDir)
                ' A relative name is prefixed with the configured help root unless it is rooted or
                ' already begins with that root; for example "ARCHYDRO.CHM" with root "Help\"
                ' becomes "Help\ARCHYDRO.CHM".
                If Not (sHelpFileName.ToUpper.StartsWith(sHelpRootDir.ToUpper)) AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
                    sHelpFileName = sHelpRootDir & sHelpFileName
                End If
            End If

            ' Right-click shows diagnostics only while Shift and Ctrl are both held; a plain
            ' right-click does nothing.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim keyBoard As New Microsoft.VisualBasic.Devices.Keyboard
                If keyBoard.ShiftKeyDown And keyBoard.CtrlKeyDown Then
                    Dim sMsg As String
                    sMsg = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sMsg = sMsg & vbNewLine & "HelpFilename=" & sHelpFileName

                    sMsg = sMsg & vbNewLine & "ApFramework Configurations (ArcMap.exe.config):"
                    Dim sAppCfgValues As String = ApConfigWork.pApProgMgr.ListConfigSettings
                    sMsg = sMsg & vbNewLine & sAppCfgValues
                    sMsg = sMsg & vbNewLine & "Form.Width=" & Width & ", Form.Height=" & Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, Text, Me, MsgBoxStyle.OkCancel)
                End If
                keyBoard = Nothing
            Else


                GetTopicHelp(sHelpFileName, sHelpTopic)
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        Dim sTopicUrl As String
        ' Bit value 2 of the debug level logs the resolved file and topic.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If
        If sHelpTopic <> "" Then
            ' The converted topic is appended directly to the file name with no separator added
            ' here, and the result is passed to HtmlHelp.
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            Dim hParent As IntPtr = IntPtr.Zero
            sTopicUrl = sHelpFileName & sHelpTopic
            ApConfigG.HtmlHelp(hParent, sTopicUrl, 0, 0)
        Else
            ' With no topic, the help file opens at its default page.
            System.Windows.Forms.Help.ShowHelp(Me, sHelpFileName)
        End If
    End Sub


    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput2.SelectedIndexChanged
        Try
            Dim apUTIL As New ApUtilsGen
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            pMap = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            ' The layer is found by the name shown in the combo box; any failure in this lookup or
            ' in reading its feature class is caught below.
            pLayer = apUTIL.GetpLayerByName(pMap, (CStr(cboApInput2.SelectedItem)))
            pFC = pLayer.FeatureClass
            cboTargetField.Items.Clear()

            Dim dFieldNames As dCollection = New dCollection
            ' Only fields that ApConfigAHT reports as editable are offered for the target.
            ApConfigAHT.ReturnEditableFields(pFC, dFieldNames)

            Dim sFieldName As String
            For Each sFieldName In dFieldNames.ReturnValues
                cboTargetField.Items.Add(sFieldName)
            Next

            ' The first field is preselected; an empty list leaves no selection.
            If cboTargetField.Items.Count > 0 Then cboTargetField.SelectedIndex = 0

        Catch ex As Exception
            cboTargetField.Items.Clear()
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString)
        End Try
    End Sub

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Try
            ' Uses the manager's shared utilities instance, whereas the target handler creates its
            ' own ApUtilsGen.
            Dim apUTIL As ApUtilsGen = ApConfigWork.apProgMgr.pUtils
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            pMap = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            pLayer = apUTIL.GetpLayerByName(pMap, (CStr(cboApInput1.SelectedItem)))
            pFC = pLayer.FeatureClass
            cboSourceField.Items.Clear()

            Dim dFieldNames As dCollection = New dCollection
            ' The source list takes every field that ApConfigAHT returns, editable or not.
            ApConfigAHT.ReturnFields(pFC, dFieldNames)

            Dim sFieldName As String
            For Each sFieldName In dFieldNames.ReturnValues
                cboSourceField.Items.Add(sFieldName)
            Next

            If cboSourceField.Items.Count > 0 Then cboSourceField.SelectedIndex = 0

        Catch ex As Exception
            ' Clearing on failure keeps fields of the previously chosen layer from staying in the
            ' list.
            cboSourceField.Items.Clear()
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString)
        End Try
    End Sub

    Public Sub New(ByRef app As IApplication)
        InitializeComponent()
        ' Stored so that the combo box handlers can reach the focus map.
        m_app = app
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, ByVal pApProgMgrIn As ApFramework.ApProgworkMgr, ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not (pApProgMgr Is Nothing) Then
            ' Bit value 4 of the debug level logs entry into Init.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        'Set help pars
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic)
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName)

        'Set the title
        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title)
        ' An empty configured title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
    End Function

End Class
