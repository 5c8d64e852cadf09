' Lets the user pick an application, then one of its function configurations, then one of that
' function's dataset configurations, and applies them at a chosen level through
' ApConfigUtils.CopyConfigNodes. Each list is read from the shared configuration XML under the
' root node and filled from the one above it: init fills cboApplications and cboLevels, the
' application selection fills cboFunctions, and the function selection fills cboConfigs. The
' bLoading flag stops the application handler from running while init is adding items. OK applies
' the selection and closes the form, and the help button opens either the configuration info or a
' help topic.
Imports System
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms

Public Class ApNFrmConfig

    ''' <summary>
    ''' One ToolTip serves the help button and later shows the XML path that each of cboFunctions
    ''' and cboConfigs was read from.
    ''' </summary>
    Private pToolTip As New ToolTip
    Private s As String
    ''' <summary>
    ''' True only while init adds application names, so cboApplications_SelectedIndexChanged returns
    ''' early; the Finally blocks reset it.
    ''' </summary>
    Private bLoading As Boolean = False
    ''' <summary>
    ''' Function name passed to init. It is the fallback when the ActiveNode attribute is empty, and
    ''' it decides whether a function is selected by name or the first item is taken.
    ''' </summary>
    Private sFunctionName As String

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ApNFrmConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pToolTip.SetToolTip(cmdHelp, "RightClick to display the configuration info.")

    End Sub

    ''' <summary>
    ''' ConfigLevel 1 to 3 maps to cboLevels index 0 to 2; for example 3 selects "Both Application
    ''' and Map", and any other value falls back to "Application".
    ''' </summary>
    Public Sub init(Optional ByVal NodeName As String = "", Optional ByVal FunctionName As String = "", Optional ByVal Title As String = "Function Configurations", Optional ByVal ConfigLevel As Int32 = 1)


        Dim alist As ArrayList
        Dim j As Int32

        Try
            bLoading = True

            sFunctionName = FunctionName

            If Title = "" Then
                Title = "Function Configurations."
            Else
            End If
            Me.Text = Title

            alist = ApConfig.GetApplicationNames()
            cboApplications.Items.Clear()

            For j = 0 To alist.Count - 1
                cboApplications.Items.Add(alist(j))
            Next

            ' Cleared before the selection below so that the selection fires
            ' cboApplications_SelectedIndexChanged, which fills cboFunctions. If no application
            ' names were found, SelectedIndex = 0 throws and the Catch shows the error.
            bLoading = False

            If NodeName <> "" Then
                ApConfigG.CboSetText(cboApplications, NodeName, False, False)
            Else
                cboApplications.SelectedIndex = 0
            End If

            ' Levels are filled after the application, so a failure while selecting the
            ' application leaves cboLevels empty.
            cboLevels.Items.Clear()
            cboLevels.Items.Add("Application")
            cboLevels.Items.Add("Map")
            cboLevels.Items.Add("Both Application and Map")
            If ConfigLevel >= 1 And ConfigLevel <= 3 Then
                cboLevels.SelectedIndex = ConfigLevel - 1
            Else
                cboLevels.SelectedIndex = 0
            End If

            Exit Sub
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            bLoading = False
        Finally
            ' Runs even after the Exit Sub above, so the flag can never stay set.
            bLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the path root, application, K_ProgParams, then "ApFunctionConfigs", with AddSlash
    ''' applied between segments. It lists each child's name in cboFunctions and selects one, which
    ''' cascades into cboConfigs.
    ''' </summary>
    Private Sub cboApplications_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplications.SelectedIndexChanged

        If bLoading Then
            Exit Sub
        Else
        End If

        Dim sFuncPath As String
        Dim apProgMgr As ApProgworkMgr
        Dim KeyString As String

        Try

            apProgMgr = ApConfigWork.apProgMgr
            sFuncPath = apProgMgr.GetResString(ApKeyConstants.E_RootNodeName)
            sFuncPath = ApConfigUtils.AddSlash(sFuncPath, "/")
            sFuncPath = sFuncPath & cboApplications.Text
            sFuncPath = ApConfigUtils.AddSlash(sFuncPath, "/")
            sFuncPath = sFuncPath & ApConfigWork.K_ProgParams & "/ApFunctionConfigs"

            ' When the node is not found and Nothing comes back, reading ChildNodes throws, and
            ' the Catch then shows both lower lists as empty and disabled.
            Dim xmlNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sFuncPath, Nothing)
            Dim xmlNodeCol As System.Xml.XmlNodeList = xmlNode.ChildNodes
            cboFunctions.Items.Clear()

            Dim sString As String
            ' ActiveNode names the function stored as active; when it is empty, the name given to
            ' init is used instead.
            sString = apProgMgr.XMLMgr.GetAttributeValue(xmlNode, "ActiveNode", Nothing)
            If sString = "" Then
                sString = sFunctionName
            End If

            If Not xmlNodeCol Is Nothing Then
                If xmlNodeCol.Count > 0 Then
                    Dim i As Int32
                    Dim tempxmlNode As System.Xml.XmlNode
                    Dim retString As String
                    For i = 0 To xmlNodeCol.Count - 1
                        tempxmlNode = xmlNodeCol.Item(i)
                        ' Each child's display name is the attribute whose name comes from the
                        ' E_TagName resource, so cboFunctions order matches the XML child order.
                        retString = apProgMgr.XMLMgr.GetAttributeValue(tempxmlNode, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.E_TagName), Nothing)
                        cboFunctions.Items.Add(retString)
                    Next i

                    If cboFunctions.Items.Count > 0 Then
                        bLoading = False
                        ' This tests sFunctionName, not sString, so when init got no function name
                        ' the first item is taken even if ActiveNode is set. Either path fires
                        ' cboFunctions_SelectedIndexChanged.
                        If sFunctionName <> "" Then
                            ApConfigG.CboSetText(cboFunctions, sString, False, False)
                        Else
                            cboFunctions.SelectedIndex = 0
                        End If
                    Else
                    End If
                    KeyString = sFuncPath
                    pToolTip.SetToolTip(cboFunctions, KeyString)

                    cboFunctions.Enabled = True
                Else
                    ' With no function children, cboConfigs is cleared too, because its contents
                    ' belong to the previously selected function.
                    cboFunctions.Text = "No function configurations exist."
                    cboFunctions.Enabled = False
                    cboConfigs.Items.Clear()
                    cboConfigs.Text = "No dataset configurations exist."
                    cboConfigs.Enabled = False
                End If
            Else
                cboFunctions.Items.Clear()
                cboFunctions.Text = "No function configurations exist."
                cboFunctions.Enabled = False
                cboConfigs.Items.Clear()
                cboConfigs.Text = "No dataset configurations exist."
                cboConfigs.Enabled = False
            End If
            Exit Sub
        Catch ex As Exception
            ' Any error is treated the same as having no configurations.
            cboFunctions.Items.Clear()
            cboFunctions.Text = "No function configurations exist."
            cboFunctions.Enabled = False
            cboConfigs.Items.Clear()
            cboConfigs.Text = "No dataset configurations exist."
            cboConfigs.Enabled = False
        Finally
            bLoading = False
        End Try
    End Sub

    Private Sub cboApplications_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplications.Click

    End Sub

    ''' <summary>
    ''' Not guarded by bLoading, so it runs on every function selection. It builds the path to that
    ''' function's ApFunctionDatasets node, picking the ApFunctionConfig whose tag attribute equals
    ''' cboFunctions.Text; for function F the predicate is K_AttrStart + tagName='F + K_AttrEnd.
    ''' </summary>
    Private Sub cboFunctions_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFunctions.SelectedIndexChanged


        Dim apProgMgr As ApProgworkMgr
        Dim sConfigPath As String

        Try


            apProgMgr = ApConfigWork.apProgMgr
            sConfigPath = apProgMgr.GetResString(ApKeyConstants.E_RootNodeName)
            sConfigPath = ApConfigUtils.AddSlash(sConfigPath, "/")
            sConfigPath = sConfigPath & cboApplications.Text
            sConfigPath = ApConfigUtils.AddSlash(sConfigPath, "/")
            sConfigPath = sConfigPath & ApConfigWork.K_ProgParams & "/ApFunctionConfigs/ApFunctionConfig" & ApConfigUtils.K_AttrStart & apProgMgr.GetResString(ApKeyConstants.E_TagName) & "='" & cboFunctions.Text & ApConfigUtils.K_AttrEnd & "/ApFunctionDatasets"

            Dim xmlNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sConfigPath, Nothing)
            Dim sString As String
            ' Here ActiveNode is used directly; when it is empty, the first dataset configuration
            ' is selected.
            sString = apProgMgr.XMLMgr.GetAttributeValue(xmlNode, "ActiveNode", Nothing)
            Dim xmlNodeCol As System.Xml.XmlNodeList = xmlNode.ChildNodes
            cboConfigs.Items.Clear()

            If Not xmlNodeCol Is Nothing Then
                ' When the function has no dataset children, cboConfigs stays cleared and keeps
                ' whatever enabled state it had.
                If xmlNodeCol.Count > 0 Then
                    Dim i As Int32
                    Dim tempxmlNode As System.Xml.XmlNode
                    Dim retString As String
                    For i = 0 To xmlNodeCol.Count - 1
                        tempxmlNode = xmlNodeCol.Item(i)
                        retString = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(tempxmlNode, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.E_TagName), Nothing)
                        cboConfigs.Items.Add(retString)
                    Next i

                    If cboConfigs.Items.Count > 0 Then
                        If sString <> "" Then
                            ApConfigG.CboSetText(cboConfigs, sString, False, False)
                        Else
                            cboConfigs.SelectedIndex = 0
                        End If
                    Else
                    End If
                    pToolTip.SetToolTip(cboConfigs, sConfigPath)

                    cboConfigs.Enabled = True
                Else

                End If
            Else
                cboConfigs.Items.Clear()
                cboConfigs.Text = "No dataset configurations exist."
                cboConfigs.Enabled = False
            End If
        Catch ex As Exception
            ' A missing ApFunctionDatasets node ends up here, because xmlNode.ChildNodes is read
            ' on Nothing.
            cboConfigs.Items.Clear()
            cboConfigs.Text = "No dataset configurations exist."
            cboConfigs.Enabled = False

        End Try
    End Sub

    ''' <summary>
    ''' Runs from the OK button's Click, whether it is pressed with the mouse or the keyboard.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' cmdOK_MouseUp has no Handles clause, so it runs only through this call, with a synthetic
        ' event that has no button.
        cmdOK_MouseUp(sender, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))
    End Sub

    Private Sub cmdOK_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)


        Dim apProgMgr As ApProgworkMgr
        Dim iLevel As Int32
        Dim AppPath As String = ""
        Dim tmpUID As New UID, AppUID As New UID

        Try
            apProgMgr = ApConfigWork.apProgMgr

            ' Both lists must be enabled, that is, populated; otherwise nothing is applied and the
            ' form simply closes.
            If cboFunctions.Enabled And cboConfigs.Enabled Then
                ' The level index becomes a flag value: Application 1, Map 2, both 1 + 2 = 3. With
                ' no selection, iLevel stays 0.
                Select Case cboLevels.SelectedIndex
                    Case 0
                        iLevel = 1
                    Case 1
                        iLevel = 2
                    Case 2
                        iLevel = 1 + 2
                End Select
                ' The selected application is passed as both the first and the fifth argument.
                ' AppPath starts empty and is checked afterwards to decide whether the completion
                ' message is set.
                ApConfigUtils.CopyConfigNodes(apProgMgr, cboApplications.Text, cboFunctions.Text, cboConfigs.Text, cboApplications.Text, iLevel, AppPath)
                If AppPath <> "" Then
                    'msg was showing up every time.
                    ApConfigWork.apProgMgr.SetMsg("Configuration update is completed.")
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
        ' Closes whether the update succeeded or raised an error.
        Me.Close()
    End Sub

    ''' <summary>
    ''' cmdHelp_Click does nothing, so all help behaviour lives here: a right click shows the
    ''' configuration info, as the tooltip set in Load says, and any other button opens the help
    ''' topic.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp

        Dim apProgMgr As ApProgworkMgr

        Try
            apProgMgr = ApConfigWork.apProgMgr
            If e.Button = MouseButtons.Right Then
                ApConfigUtils.ShowConfigInfo()
            Else
                'bring up help
                Dim key As String = "ArcHydro.chm"
                ' Topic path inside the compiled help file named by key.
                Dim topic As String = "::/ARCHYDRO_rtf/Configure_Function_Parameters"
                ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, key, topic, "")
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub
End Class
