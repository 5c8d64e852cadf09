' Lets the user pick edge layers of a geometric network and a flow direction method, with an
' optional integer attribute field taken from the network's edge classes. The constructor stores
' the network, and Load fills the layer list and the field combo from it. Load sets bCancelled to
' True, and cmdOK_Click clears it only when at least one layer is selected. OK and Cancel both
' hide the form rather than close it, so the caller reads the selections and bCancelled
' afterwards. Both help events end in cmdHelp_MouseUp, which resolves the help file path and then
' shows a topic or, on Ctrl+Shift right-click, a configuration summary.
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Public Class FormSetFlowDirection
    Inherits ApForm

    ''' <summary>
    ''' Set once by the constructor and read by Load, both for the layer list and as the container
    ''' whose edge classes supply field names.
    ''' </summary>
    Private m_pGN As IGeometricNetwork

#Region "Form Events"

    Public Sub New(ByVal pGN As IGeometricNetwork)
        InitializeComponent()
        m_pGN = pGN
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Returning here keeps the form visible with bCancelled still True, so OK never
            ' completes with an empty layer selection.
            If lstEdgeLayers.SelectedItems.Count = 0 Then
                MsgBox("You need to select at least one layer.", , "Set Flow Direction")
                Exit Sub
            End If
            bCancelled = False

            ' Hide keeps the controls alive, so the caller can still read the chosen layers,
            ' direction type and field.
            Me.Hide()

        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub FormSetFlowDirection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' set it to true until OK is clicked
            bCancelled = True
            ' Simple edge layers are added first and complex edge layers second, both into the
            ' same list.
            AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTSimpleEdge, lstEdgeLayers)
            AddLayersToListFromNetwork(m_pGN, ApConfigWork.pApProgMgr.pMap, esriFeatureType.esriFTComplexEdge, lstEdgeLayers)

            ' Add items to the Flow Attribute Field
            Dim pFeatClass As IFeatureClass
            Dim dBaseCollectionOld As New dCollection
            Dim dValCollection As dCollection
            dValCollection = New dCollection

            Dim pFeatContainer As IFeatureClassContainer
            pFeatContainer = CType(m_pGN, IFeatureClassContainer)

            ' Go through the classes
            Dim lCounter As Integer
            For lCounter = 0 To pFeatContainer.ClassCount - 1
                pFeatClass = pFeatContainer.Class(lCounter)
                ' Only edge classes are examined; any other feature type in the network is
                ' skipped.
                If pFeatClass.FeatureType = esriFeatureType.esriFTComplexEdge Or pFeatClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                    ' This searches for and returns the integer fields of the feature class
                    ReturnIntegerFields(pFeatClass, dBaseCollectionOld)
                    Dim iDimVal As Integer
                    ' A VB local declared without an initializer inside a loop keeps its value
                    ' between passes, so the keys count up: the first edge class gets "1", the
                    ' second "2", and so on.
                    iDimVal = iDimVal + 1
                    dValCollection.Add(pFeatClass, CStr(iDimVal))
                End If
            Next lCounter

            ' Select the first direction in the combo box
            cboFlowDirType.SelectedIndex = 0
            ' Add a list of feature fields that are common to all the stream segments
            Call ReturnCommonFields(dValCollection, dBaseCollectionOld)

            ' add the items to the combo box
            lCounter = 0
            Dim sName As Object
            For Each sName In dBaseCollectionOld
                cboFlowDirField.Items.Add(CStr(sName))
            Next sName

            ' Check if it is populated
            If cboFlowDirField.Items.Count > 0 Then
                ' Picks the first field by default. If no field is found, the combo is disabled;
                ' this runs after the type combo's handler, which fired when SelectedIndex was set
                ' above.
                cboFlowDirField.SelectedIndex = 0
            Else
                cboFlowDirField.Enabled = False
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub cboFlowDirType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFlowDirType.SelectedIndexChanged
        Try
            ' Only FLOWDIR_ATTRIBUTE uses the field, so any other type text disables the field
            ' combo.
            If cboFlowDirType.Text <> "FLOWDIR_ATTRIBUTE" Then
                cboFlowDirField.Enabled = False
            Else
                cboFlowDirField.Enabled = True
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

#End Region

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        Dim i As Integer
        Try
            For i = 0 To lstEdgeLayers.Items.Count - 1
                ' Adding every index to SelectedIndices selects every layer in the list.
                lstEdgeLayers.SelectedIndices.Add(i)
            Next
        Catch ex As Exception
            Exit Sub

        End Try
    End Sub

#Region "Helps"

	Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
		' A mouse click passes MouseEventArgs and is served by MouseUp; Enter or Space does not.
		If Not TypeOf e Is System.Windows.Forms.MouseEventArgs Then
			' The empty arguments use MouseButtons.None, so MouseUp takes the help branch, not the
			' diagnostics branch.
			cmdHelp_MouseUp(sender, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
		End If
	End Sub

	Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
		Dim kb As Microsoft.VisualBasic.Devices.Keyboard
		kb = Nothing
		Dim sHelpTopic As String = "Set_Flow_Direction.htm"

		Dim sHelpFileName As String
		Dim sKey As String = "HydroConfig"

		sHelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(sKey)
		Dim sMsg As String

		Try
			' An empty configured name falls back to ARCHYDRO.CHM, so the test below is always
			' true once this has run.
			If sHelpFileName = "" Then
				sHelpFileName = "ARCHYDRO.CHM"
			End If

			If sHelpFileName <> "" Then
				Dim sDocumentPath As String
				sDocumentPath = ApConfigWork.pApProgMgr.GetProgramParam(sKey, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApToolboxDocPath), "")
				sDocumentPath = GetPathNameWithBackSlash(sDocumentPath)

				Dim sHelpFileNameWithPath As String

				' For example, a document path of C:\Docs\ and the name ARCHYDRO.CHM give
				' C:\Docs\ARCHYDRO.CHM. A rooted name, or one that already starts with the path
				' (ignoring case), is left unchanged.
				If sHelpFileName.ToUpper.StartsWith(sDocumentPath.ToUpper) = False AndAlso Not System.IO.Path.IsPathRooted(sHelpFileName) Then
					' tack on help file path name to help file
					sHelpFileNameWithPath = sDocumentPath & sHelpFileName
					sHelpFileName = sHelpFileNameWithPath
				End If
			End If


			' A right-click shows the configuration summary only while Ctrl and Shift are held and
			' otherwise does nothing; any other button opens help.
			If e.Button = System.Windows.Forms.MouseButtons.Right Then
				kb = New Microsoft.VisualBasic.Devices.Keyboard()
				If kb.ShiftKeyDown And kb.CtrlKeyDown Then
					sMsg = "ConfigurationNode=" & ApConfigWork.pApProgMgr.ConfigNodeName
					sMsg = sMsg & vbCrLf & "HelpFilename=" & sHelpFileName
					sMsg = sMsg & vbCrLf & "ApFramework Configurations (ArcMap.exe.config):"
					Dim sProgramSettings As String
					sProgramSettings = ApConfigWork.pApProgMgr.ListConfigSettings
					sMsg = sMsg & vbCrLf & (sProgramSettings)
					sMsg = sMsg & vbCrLf & ("Form.Width=") & Me.Width & ("" & ", Form.Height=") & Me.Height
					ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, (Me.Text), Me, 1)
				End If
				kb = Nothing
			Else
				' Display help if the MouseUp is not the right mouse button.
				Call GetTopicHelp(sHelpFileName, sHelpTopic)
			End If
		Catch ex As Exception
			' This handler reports the full exception text, unlike the form's other handlers,
			' which exit silently.
			MsgBox(ex.ToString)
		Finally
			If Not kb Is Nothing Then
				kb = Nothing
			End If
		End Try


	End Sub

	Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)

		' Bit 2 of the debug level logs the resolved file and topic before help opens.
		If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
			ApConfigWork.pApProgMgr.SetMsg("HelpFile=" + sHelpFileName + ", HelpTopic=" + sHelpTopic)
		End If

		' With no topic, the whole help file is opened through the WinForms Help class.
		If sHelpTopic = "" Then
			Help.ShowHelp(Me, sHelpFileName)
			Exit Sub
		End If

		'Find the help topic to display
		sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)

		Dim hWnd As System.IntPtr = Nothing
		hWnd = CType(0&, IntPtr)  ' Intialize to NULL

		' The converted topic is appended directly to the file name and passed to HtmlHelp with a
		' zero window handle and zero command and data arguments.
		ApConfigG.HtmlHelp(hWnd, sHelpFileName & sHelpTopic, 0, 0)

	End Sub

#End Region

End Class
