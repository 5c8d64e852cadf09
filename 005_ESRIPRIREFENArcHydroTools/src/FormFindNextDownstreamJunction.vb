Imports System.Collections.Generic

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry


Public Class FormFindNextDownstreamJunction
    Private m_pGN As IGeometricNetwork

    Public Sub New(ByVal pGN As IGeometricNetwork)
        InitializeComponent()
        m_pGN = pGN
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Check if more than 0 layers have been selected
            If lstJunctionLayers.SelectedItems.Count = 0 Then
                ' The dialog stays open and bCancelled keeps its value.
                MsgBox("You need to select at least one layer.", , "Find Next Downstream Junction")
            Else
                bCancelled = False
                ' Hidden rather than closed, so the caller can still read the chosen layers, field
                ' and coincidence option.
                Me.Hide()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub FormSetFlowDirection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Set on load so that Cancel or closing the window leaves the dialog cancelled; only a
            ' valid OK clears it.
            bCancelled = True

            ' Load list of layers from network
            ApConfigAHT.AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTSimpleJunction, lstJunctionLayers)

            ' To determine fields are common to all layers, need a dCollection with all fields in all layers
            Dim dcall As New dCollection

            ' Create a second dcollection with feature classes only
            Dim dcClasses As New dCollection
            Dim pFtCls As IFeatureClass
            Dim iFldCt As Integer

            ' Loop through list of feature classes in the geometric network and add all junction feature classes to the dCollection
            ' Also determine fields that are common to all layers
            Dim pFtClsCont As IFeatureClassContainer
            Dim iClsCt As Integer
            pFtClsCont = CType(m_pGN, IFeatureClassContainer)
            For iClsCt = 0 To pFtClsCont.ClassCount - 1
                pFtCls = pFtClsCont.Class(iClsCt)

                ' Look just at junctions
                If pFtCls.FeatureType = esriFeatureType.esriFTSimpleJunction Then
                    ' Find fields in layers
                    ApConfigAHT.ReturnIntegerFields(pFtCls, dcall)

                    ' Keys run "1", "2", "3" over junction classes only, so skipped non-junction
                    ' classes leave no gaps.
                    iFldCt += 1
                    dcClasses.Add(pFtCls, CStr(iFldCt))

                End If
            Next iClsCt

            ' Find common fields among all layers
            ApConfigAHT.ReturnCommonFields(dcClasses, dcall)

            ' Populate combo box with common fields
            Dim oFld As Object
            iClsCt = 0
            For Each oFld In dcall
                ' Add common field to combo box
                cboHydroIDField.Items.Add(CStr(oFld))
            Next

            ' With no field common to every junction class the combo stays empty and nothing is
            ' selected.
            If cboHydroIDField.Items.Count > 0 Then
                cboHydroIDField.SelectedIndex = 0
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Try
            Dim iCt As Integer
            For iCt = 0 To lstJunctionLayers.Items.Count() - 1
                lstJunctionLayers.SelectedIndices.Add(iCt)
            Next

        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' Handled on MouseUp rather than Click so the right button can be told apart; a keyboard
    ''' press of the button comes through cmdHelp_Click.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        Dim sHelpTopic As String = "Find_Next_Downstream_Junction.htm"

        Dim sHelpFile As String
        Dim sConfigNodeName As String
        sConfigNodeName = "HydroConfig"
        sHelpFile = ApConfigWork.pApProgMgr.GetHelpFileName(sConfigNodeName)

        Dim kbd As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Try

            If sHelpFile = "" Then 'use the default
                sHelpFile = "ARCHYDRO.CHM"
            End If

            If sHelpFile <> "" Then
                Dim sHelpDir As String
                sHelpDir = ApConfigWork.pApProgMgr.GetProgramParam(sConfigNodeName, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_HELPDIR), "")
                sHelpDir = ApConfigBasic.GetPathNameWithBackSlash(sHelpDir)
                ' Case-insensitive, so a name that already holds the help directory is not
                ' prefixed twice; "ARCHYDRO.CHM" becomes the directory plus "ARCHYDRO.CHM".
                If Not sHelpFile.ToUpper.StartsWith(sHelpDir.ToUpper) AndAlso Not System.IO.Path.IsPathRooted(sHelpFile) Then
                    sHelpFile = sHelpDir & sHelpFile
                End If
            End If

            ' A right click with Shift and Ctrl held shows configuration details instead of help.
            ' A right click without both keys does nothing.
            If e.Button = MouseButtons.Right Then  'This right button call is just for test/debug purpose
                kbd = New Microsoft.VisualBasic.Devices.Keyboard()
                If (kbd.ShiftKeyDown = True) And (kbd.CtrlKeyDown = True) Then
                    Dim sMsg, sCfgKeys As String
                    sMsg = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    sMsg &= vbCrLf & "HelpFilename=" & sHelpFile
                    sMsg &= vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
                    sCfgKeys = ApConfigWork.pApProgMgr.ListConfigSettings()
                    sMsg &= vbCrLf & sCfgKeys
                    sMsg &= vbCrLf & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, Me.Text, Me, 1)
                End If
                kbd = Nothing
            Else
                GetTopicHelp(sHelpFile, sHelpTopic)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If kbd IsNot Nothing Then kbd = Nothing
        End Try
    End Sub

    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)

        ' Bit test: logs only when the DBG_MSG flag is set in the debug level.
        If (ApConfigBasic.ProgDebugLevel And ApConfigBasic.ApDebugLevel.DBG_MSG) = ApConfigBasic.ApDebugLevel.DBG_MSG Then
            Call ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If

        ' An empty topic opens the help file at its default page.
        If sHelpTopic <> "" Then
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ApConfigG.HtmlHelp(IntPtr.Zero, sHelpFileName & sHelpTopic, 0, 0)
        Else
            Help.ShowHelp(Me, sHelpFileName)
        End If
    End Sub

End Class
