' Shows a dialog for calculating downstream length at junctions: the user picks junction layers of
' a geometric network and a length field shared by its edge classes. The constructor stores the
' network, and Load uses it to fill both lists and to set bCancelled to True. Only OK with at
' least one layer clears bCancelled; OK and Cancel both hide the form rather than closing it, so
' its controls can still be read afterwards. Help opens a topic in a compiled help file, and
' Ctrl+Shift+right-click on the Help button shows configuration details instead.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Public Class FormCalcLengthDSJunctions
    ''' <summary>
    ''' Network passed to the constructor; Load reads it, so it must be set before the form is
    ''' shown.
    ''' </summary>
    Dim m_pGN As IGeometricNetwork

    Public Sub New(ByVal pGN As IGeometricNetwork)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_pGN = pGN
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try

            If Me.lstJunctionLayers.SelectedItems.Count = 0 Then
                MsgBox("You need to select at least one layer.", , "Calculate Length Downstream for Junctions")
            Else
                ' Only this path marks the dialog as accepted; Cancel leaves the True value set in
                ' Load.
                bCancelled = False
                Me.Hide()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub FormSetFlowDirection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Dim i As Integer
            Dim n As Integer
            Dim pFeatureClass As IFeatureClass
            Dim sFieldName As String
            ' Starts as cancelled so that hiding the form any way other than a valid OK reads as a
            ' cancel.
            bCancelled = True
            'we add junctions
            ApConfigAHT.AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTSimpleJunction, Me.lstJunctionLayers)
            Dim pFldDic, pFeatDic As ApFramework.dCollection
            pFldDic = New ApFramework.dCollection
            pFeatDic = New ApFramework.dCollection


            Dim pFCCon As IFeatureClassContainer
            pFCCon = CType(m_pGN, IFeatureClassContainer)
            ' Junction layers are listed above, but length fields come only from the network's
            ' edge classes.
            For i = 0 To pFCCon.ClassCount - 1

                pFeatureClass = pFCCon.Class(i)
                ' Only simple and complex edge classes contribute fields.
                If pFeatureClass.FeatureType = esriFeatureType.esriFTSimpleEdge Or pFeatureClass.FeatureType = esriFeatureType.esriFTComplexEdge Then
                    'get the fields for this layer
                    ApConfigAHT.ReturnNumericFields(pFeatureClass, pFldDic)
                    ' n starts at 0, so with three edge classes the keys are "1", "2" and "3" and
                    ' never repeat.
                    n = n + 1
                    pFeatDic.Add(pFeatureClass, CStr(n))

                End If

            Next

            ' The combo is filled from whatever pFldDic holds after this call, which is given both
            ' the edge classes and their collected fields.
            ApConfigAHT.ReturnCommonFields(pFeatDic, pFldDic)

            i = 0
            For Each sFieldName In pFldDic

                Me.cboLengthField.Items.Add(sFieldName)

            Next
            ' If no field was found, the combo keeps no selection.
            If cboLengthField.Items.Count > 0 Then cboLengthField.SelectedIndex = 0

        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Try
            Dim i As Integer
            ' Adding each index selects every item when the list allows multiple selection.
            For i = 0 To Me.lstJunctionLayers.Items.Count - 1
                Me.lstJunctionLayers.SelectedIndices.Add(i)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
        If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
            ' The fake event has Button None, so MouseUp takes the normal help path, never the
            ' diagnostics path.
            cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        End If
    End Sub

    Private Sub cmdHelp_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp

        Dim uKey As Microsoft.VisualBasic.Devices.Keyboard = Nothing
        Dim sHelpTopic As String = "Calculate_Length_Downstream_for_Junctions.htm"
        Dim sHelpFileName As String
        Dim sProgId As String = "HydroConfig"
        sHelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(sProgId)
        Try
            If sHelpFileName = "" Then
                sHelpFileName = "ARCHYDRO.CHM"
            End If

            If sHelpFileName <> "" Then
                Dim sPath As String
                sPath = ApConfigWork.pApProgMgr.GetProgramParam(sProgId, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.kAhKeyFolderHelp), "")
                sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)
                ' A relative name such as "ARCHYDRO.CHM" gets the help folder in front. A name
                ' that is already rooted, or that already starts with that folder, is left as it
                ' is. The comparison ignores case.
                If Not sHelpFileName.ToUpper.StartsWith(sPath.ToUpper) AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
                    sHelpFileName = sPath & sHelpFileName
                End If
            End If

            ' A right-click opens no help. It shows diagnostics only while both Ctrl and Shift are
            ' held.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                uKey = New Microsoft.VisualBasic.Devices.Keyboard
                Dim s As String
                'display a message box if Control + Shift + Right click
                If uKey.ShiftKeyDown And uKey.CtrlKeyDown Then
                    s = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
                    s &= vbCrLf & "HelpFilename=" & sHelpFileName
                    s &= vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
                    Dim sCfgs As String
                    sCfgs = ApConfigWork.pApProgMgr.ListConfigSettings()
                    s &= vbCrLf & sCfgs
                    s &= vbCrLf & "Form.Width=" & Me.Width & ", Form.Height=" & Me.Height
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(s, Me.Text, Me, MsgBoxStyle.OkCancel)
                End If
                uKey = Nothing
            Else
                GetTopicHelp(sHelpFileName, sHelpTopic)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not uKey Is Nothing Then uKey = Nothing
        End Try
    End Sub
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        ' Bit 2 of the debug level turns on logging. A level of 3 logs (3 And 2 = 2), and a level
        ' of 1 does not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfigWork.pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If

        If sHelpTopic <> "" Then
            ' The topic is appended directly to the file name, so the constructed topic must carry
            ' any separator it needs.
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ApConfigG.HtmlHelp(0, sHelpFileName & sHelpTopic, 0, 0)
        Else
            System.Windows.Forms.Help.ShowHelp(Me, sHelpFileName)
        End If

    End Sub


End Class
