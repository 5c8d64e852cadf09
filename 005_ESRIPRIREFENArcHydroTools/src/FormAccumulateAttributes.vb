' Collects the user's choices for accumulating attributes, either along a geometric network or by
' following a numeric NextDownID-style field, along with source and target layers and fields. Load
' fills the layer combos from the focus map. Setting a SelectedIndex there starts a chain of
' change handlers: trace layer, then UpdateSourceAndTargetCombo, then the source combo's fields
' and target layer list, then the target fields. The radio buttons switch which trace controls are
' enabled and rerun the matching handler. OK and Cancel only set bCancelled and hide the form, so
' the caller reads the combos afterwards. The constructor must supply the application and network
' before Load runs, because Load reads both.
Imports System.Windows.Forms
Imports System
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigG
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT

Public Class FormAccumulateAttributes
    Inherits ESRI.PRIREFEN.ApFramework.ApForm
    Dim bIsLoading As Boolean = True
    ''' <summary>
    ''' Host application. Every handler gets its focus map from here, and it is assigned only in the
    ''' constructor.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Geometric network given by the caller. When it is Nothing, Load disables the network option
    ''' and forces NextDownID tracing.
    ''' </summary>
    Private m_pGN As IGeometricNetwork
    Private pWorkspaceCurrent As IWorkspace
    ''' <summary>
    ''' Feature class of the layer chosen in cboNextDownFC. The NextDownID handler sets it and lists
    ''' its numeric fields.
    ''' </summary>
    Private pFCTrace As IFeatureClass
    ''' <summary>
    ''' Selection set of the layer last passed to UpdateSourceAndTargetCombo. Its count decides
    ''' whether chkUseSelected is offered.
    ''' </summary>
    Private pselset As ISelectionSet

    ''' <summary>
    ''' A plain left click opens the help topic. A right click does something only while Ctrl and
    ''' Shift are both held, and then shows a dump of configuration and form-size diagnostics
    ''' instead of help.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        'helpfile from ApConfig file
        Dim sHelpFileName, sParamDisp, sHelpTopic As String
        Dim sConfigNodeName As String
        Dim sAppHelpPath As String
        Dim sAllParams As String
        Dim keybd As Microsoft.VisualBasic.Devices.Keyboard

        sHelpTopic = "Accumulate_Attributes.htm"
        sConfigNodeName = "HydroConfig"

        sHelpFileName = pApProgMgr.GetHelpFileName(sConfigNodeName)
        Try
            ' With no help file configured for HydroConfig, the default ARCHYDRO.CHM name is used.
            If sHelpFileName = "" Then
                sHelpFileName = "ARCHYDRO.CHM"
            End If
            If sHelpFileName <> "" Then
                sAppHelpPath = pApProgMgr.GetProgramParam(sConfigNodeName, pApProgMgr.GetResString(ApKeyConstants.ParamsRootFolder), "")
                sAppHelpPath = GetPathNameWithBackSlash(sAppHelpPath)

                ' The root folder is prefixed unless the name already starts with it, compared
                ' without regard to case. For example, root "C:\AH\" and "ARCHYDRO.CHM" become
                ' "C:\AH\ARCHYDRO.CHM", while "c:\ah\ARCHYDRO.CHM" is left as it is.
                If Not (sHelpFileName.ToUpper.StartsWith(sAppHelpPath.ToUpper)) Then
                    sHelpFileName = sAppHelpPath + sHelpFileName
                End If
            End If
            If e.Button = MouseButtons.Right Then
                keybd = New Microsoft.VisualBasic.Devices.Keyboard
                If keybd.ShiftKeyDown And keybd.CtrlKeyDown Then
                    sParamDisp = "ConfigurationNode=" & pApProgMgr.ConfigNodeName
                    sParamDisp = sParamDisp & vbNewLine & "HelpFilename" & "=" & sHelpFileName
                    sParamDisp = sParamDisp & vbNewLine & "ApFramework Configurations (ArcMap.exe.config):"
                    sAllParams = pApProgMgr.ListConfigSettings()
                    sParamDisp = sParamDisp & vbNewLine & sAllParams
                    sParamDisp = sParamDisp & vbNewLine & "Form.Width=" & CStr(Me.Width) & _
                                 ", Form.Height=" & CStr(Me.Height)
                    pApProgMgr.pUtils.ShowMsgBox(sParamDisp, Me.Text, Me, MsgBoxStyle.OkCancel)
                End If
                keybd = Nothing
            Else
                GetTopicHelp(sHelpFileName, sHelpTopic)
            End If
        Catch er As Exception
            ' Any failure while building the path or showing help is reported in a message box
            ' rather than raised.
            MsgBox(er.ToString)
        Finally
            If Not keybd Is Nothing Then
                keybd = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Opens help for a topic. A non-empty topic is passed through ConstructHelpTopic, appended
    ''' directly to the file name and handed to HtmlHelp. An empty topic opens the file at its
    ''' default page through Help.ShowHelp.
    ''' </summary>
    Private Sub GetTopicHelp(ByVal sHelpFileName As String, ByVal sHelpTopic As String)
        'leaf page
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pApProgMgr.SetMsg("HelpFile=" & sHelpFileName & ", HelpTopic=" & sHelpTopic)
        End If
        If sHelpTopic <> "" Then
            sHelpTopic = PRIREFEN.ApFramework.ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            PRIREFEN.ApFramework.ApConfigG.HtmlHelp(0, sHelpFileName & sHelpTopic, 0&, 0&)
        Else
            Help.ShowHelp(Me, sHelpFileName)
        End If
    End Sub
    Private Sub FormAccumulateAttributes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Starts as cancelled, so any way of leaving the form other than OK reads as a cancel.
            bCancelled = True
            Dim intLayers As Integer
            Dim i As Integer
            Dim curLayer As ILayer
            Dim pFL As IFeatureLayer
            Dim pGR As ICompositeLayer
            Dim pMap As IMap
            pMap = CType(m_app.Document, IMxDocument).FocusMap
            Dim pFeatureClassContainer As IFeatureClassContainer
            Dim pFC As IFeatureClass
            intLayers = pMap.LayerCount
            i = 0
            ' Searches only one level of group layers. A group nested inside a group is skipped,
            ' because the inner loop adds only feature layers.
            Do While i <= intLayers - 1
                curLayer = pMap.Layer(i)
                If TypeOf (curLayer) Is IGroupLayer Then
                    pGR = curLayer
                    Dim J As Integer = 0
                    Do While J <= pGR.Count - 1
                        curLayer = pGR.Layer(J)
                        If TypeOf curLayer Is IFeatureLayer Then
                            cboNextDownFC.Items.Add(curLayer.Name)
                        End If
                        J = J + 1
                    Loop
                ElseIf TypeOf (curLayer) Is IFeatureLayer Then
                    cboNextDownFC.Items.Add(curLayer.Name)
                End If
                ' The first time this moves the index to 0, it fires
                ' cboNextDownIDFC_SelectedIndexChanged and fills the dependent combos. Later
                ' passes set the same index and raise no further change.
                If cboNextDownFC.Items.Count > 0 Then cboNextDownFC.SelectedIndex = 0

                i = i + 1
            Loop
            'Populate the networklayer combobox
            'for the accumulation target and source combobox 
            'trigger event will populate based on SelectedIndexChanged on cboNetwork
            If m_pGN Is Nothing Then
                cboNetworkFC.Enabled = False
                radNetwork.Enabled = False
                radNetwork.Checked = False
                radNextDownID.Checked = True
                radNextDownID.Enabled = True
            Else
                pFeatureClassContainer = m_pGN
                Dim j As Integer = 0
                Do While j <= pFeatureClassContainer.ClassCount - 1
                    pFC = pFeatureClassContainer.Class(j)
                    ' Network classes are matched to map layers by alias name. A class with no
                    ' such layer is left out of the combo.
                    pFL = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pFC.AliasName)
                    If Not pFL Is Nothing Then
                        cboNetworkFC.Items.Add(pFL.Name)
                    End If
                    j = j + 1
                Loop
                ' Selecting the first network layer fires cboNetworkLayer_SelectedIndexChanged,
                ' which refills the source combo for that layer. The NextDownID controls are then
                ' greyed out.
                If cboNetworkFC.Items.Count > 0 Then
                    cboNetworkFC.SelectedIndex = 0
                    cboNextDownFC.Enabled = False
                    cboNextDownField.Enabled = False
                Else
                    radNetwork.Enabled = False
                    radNetwork.Checked = False
                    cboNetworkFC.Enabled = False
                    radNextDownID.Enabled = True
                    radNextDownID.Checked = True
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores the application and network that Load and every handler rely on. It must run before
    ''' the form is shown.
    ''' </summary>
    Sub New(ByRef app As IApplication, ByRef GN As IGeometricNetwork)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_app = app
        m_pGN = GN

    End Sub

    ''' <summary>
    ''' When the source changes, both field combos and the list of candidate target layers are
    ''' rebuilt.
    ''' </summary>
    Private Sub cboSource_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSourceFC.SelectedIndexChanged
        Try
            cboSourceField.Items.Clear()
            cboWeightedAvgField.Items.Clear()

            Dim pApUtil As New ApUtilsGen
            Dim pLayer As IFeatureLayer
            Dim pFC As IFeatureClass
            Dim pFields As IFields
            Dim pField As IField
            Dim i As Integer
            Dim pRelClass As IRelationshipClass
            Dim pEnumRel As IEnumRelationshipClass
            Dim pClass2 As IObjectClass
            Dim pMap As IMap
            Dim lyr As IFeatureLayer
            pMap = CType(m_app.Document, IMxDocument).FocusMap
            'get the source fields collection 
            'setting source feature layer
            pLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, CStr(cboSourceFC.SelectedItem))
            pFC = pLayer.FeatureClass
            pFields = pFC.Fields
            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                ' Geometry and OID fields cannot be accumulated. Resetting SelectedIndex to 0
                ' after each add keeps the first eligible field selected.
                If Not (pField.Type = esriFieldType.esriFieldTypeGeometry Or pField.Type = esriFieldType.esriFieldTypeOID) Then
                    cboSourceField.Items.Add(pField.Name)
                    cboSourceField.SelectedIndex = 0
                    cboWeightedAvgField.Items.Add(pField.Name)
                    cboWeightedAvgField.SelectedIndex = 0
                End If
            Next i
            'update the possible target feature layers 
            'log the relationship class and include for all
            'one to many relationships the destination feature class
            'get the relationship classes
            'geometric network to include junctions and edges fcs of the geometric network
            pEnumRel = pFC.RelationshipClasses(esriRelRole.esriRelRoleOrigin)
            pRelClass = pEnumRel.Next
            cboTargetFC.Items.Clear()
            ' The source's own layer always heads the target list, so the target can be the source
            ' itself.
            cboTargetFC.Items.Add(pLayer.Name)
            Do While Not pRelClass Is Nothing
                pClass2 = pRelClass.OriginClass
                If Not pClass2.AliasName = pFC.AliasName Then
                    lyr = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pClass2.AliasName)
                    If Not lyr Is Nothing Then
                        cboTargetFC.Items.Add(lyr.Name)
                    End If
                End If
                pClass2 = pRelClass.DestinationClass
                If Not pClass2.AliasName = pFC.AliasName Then
                    lyr = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pClass2.AliasName)
                    If Not lyr Is Nothing Then
                        cboTargetFC.Items.Add(lyr.Name)
                    End If
                End If
                pRelClass = pEnumRel.Next
            Loop
            ' The list always holds at least the source layer. Clear reset the index to -1, so
            ' selecting 0 here always fires the target handler.
            If cboTargetFC.Items.Count > 0 Then
                cboTargetFC.SelectedIndex = 0
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists the target layer's fields that can receive results: editable ones other than geometry,
    ''' OID or blob.
    ''' </summary>
    Private Sub cboTargetLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTargetFC.SelectedIndexChanged
        Try
            Dim pApUtil As New ApUtilsGen
            Dim pLayer As IFeatureLayer
            Dim pFC As IFeatureClass
            Dim pFields As IFields
            Dim pField As IField
            Dim i As Integer
            Dim pMap As IMap
            pMap = CType(m_app.Document, IMxDocument).FocusMap
            'get the source fields collection 
            'setting source feature layer
            pLayer = pApUtil.GetpLayerByName(pMap, cboTargetFC.Text, False)
            pFC = pLayer.FeatureClass
            pFields = pFC.Fields
            cboTargetField.Items.Clear()
            For i = 0 To pFields.FieldCount - 1
                pField = pFields.Field(i)
                If Not (pField.Type = esriFieldType.esriFieldTypeGeometry Or pField.Type = esriFieldType.esriFieldTypeOID Or pField.Type = esriFieldType.esriFieldTypeBlob) Then
                    If pField.Editable Then
                        cboTargetField.Items.Add(pField.Name)
                    End If
                End If
            Next i
            If cboTargetField.Items.Count > 0 Then
                cboTargetField.SelectedIndex = 0
            End If
         Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' The form is hidden, not closed, so the caller can still read bCancelled and the
            ' selections.
            bCancelled = True
            Me.Hide()
        Catch ex As Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Marks the choices as accepted. The caller reads the combo values once the form is
            ' hidden.
            bCancelled = False
            Me.Hide()
        Catch ex As Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub cboNetworkLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboNetworkFC.SelectedIndexChanged
        Try
            'Update Target and Source combobox
            UpdateSourceAndTargetCombo(cboNetworkFC.SelectedItem)
         Catch ex As Exception

        End Try
    End Sub

    Private Sub cboNextDownIDFC_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboNextDownFC.SelectedIndexChanged
        Try
            Dim pApUtil As New ApUtilsGen
            Dim pLayer As IFeatureLayer
            Dim pMap As IMap
            pMap = CType(m_app.Document, IMxDocument).FocusMap
            pLayer = pApUtil.GetpLayerByName(pMap, cboNextDownFC.SelectedItem, False)
            ' Remembered in pFCTrace so the numeric-field listing below can use it.
            pFCTrace = pLayer.FeatureClass


            'this layer should be a shapefile containing a NEXTDOWNID
            'load the NEXTDOWNID in the cboNextDown
            cboNextDownField.Items.Clear()
            'get an enumerator
            Dim pDFields As dCollection
            pDFields = New dCollection
            ' ReturnNumericFields fills the collection with the numeric field names of pFCTrace.
            ' Only these are offered as the downstream-ID field.
            ReturnNumericFields(pFCTrace, pDFields)
            Dim itemnumber As Integer = 0
            Dim vitm As Object
            For Each vitm In pDFields.ReturnValues
                cboNextDownField.Items.Add(CStr(vitm))
                ' A field named NEXTDOWNID, in any case, is preselected, and the last match wins.
                ' If none matches, index 0 is used. For example, fields HydroID, NextDownID and
                ' Area give index 1.
                If UCase(CStr(vitm)) = "NEXTDOWNID" Then itemnumber = cboNextDownField.Items.Count - 1
            Next
            If cboNextDownField.Items.Count > 0 Then
                cboNextDownField.SelectedIndex = itemnumber
            End If
            'Update accumulation field comboboxes
            UpdateSourceAndTargetCombo(cboNextDownFC.SelectedItem)

         Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the source combo for the given layer. It puts that layer's own class alias first
    ''' and then aliases of related classes. It also records the layer's selection and enables
    ''' chkUseSelected only when features are selected.
    ''' </summary>
    Private Sub UpdateSourceAndTargetCombo(ByVal layername As String)
        Try
            Dim pApUtil As New ApUtilsGen
            Dim pLayer, lyr As IFeatureLayer
            Dim pMap As IMap
            Dim pFC As IFeatureClass
            Dim pRelClass As IRelationshipClass
            Dim pEnumRel As IEnumRelationshipClass
            Dim pClass2 As IObjectClass
            Dim pFSel As IFeatureSelection
            pMap = CType(m_app.Document, IMxDocument).FocusMap
            'get the selected layer that will be updated along the network
            pLayer = pApUtil.GetpLayerByName(pMap, layername, 0)
            pFC = pLayer.FeatureClass
            cboSourceFC.Items.Clear()
            cboSourceFC.Items.Add(pFC.AliasName)
            pFSel = pLayer
            pselset = pFSel.SelectionSet
            If pselset.Count > 0 Then
                chkUseSelected.Enabled = True
                ' Having a selection turns "use selected" on automatically.
                chkUseSelected.Checked = True
            Else
                chkUseSelected.Enabled = False
            End If
            'get all one to many relationships and add the destination feature layer 
            pEnumRel = pFC.RelationshipClasses(esriRelRole.esriRelRoleOrigin)
            pRelClass = pEnumRel.Next
            ' For each relationship, the origin class is added when it differs from the layer's
            ' class. Otherwise the destination class is added.
            Do While Not pRelClass Is Nothing
                pClass2 = pRelClass.OriginClass
                If Not pClass2.AliasName = pFC.AliasName Then
                    If Not pClass2.AliasName = pFC.AliasName Then
                        cboSourceFC.Items.Add(pClass2.AliasName)
                    End If
                Else
                    pClass2 = pRelClass.DestinationClass
                    cboSourceFC.Items.Add(pClass2.AliasName)
                End If
                pRelClass = pEnumRel.Next
            Loop
            ' Selecting the first entry fires cboSource_SelectedIndexChanged, which fills the
            ' field and target combos.
            If cboSourceFC.Items.Count > 0 Then
                cboSourceFC.SelectedIndex = 0
            End If
         Catch ex As Exception

        End Try
    End Sub

    Private Sub radNextDownID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radNextDownID.CheckedChanged
        Try
            'trace using NextDownIDs
            cboNextDownFC.Enabled = True
            cboNextDownField.Enabled = True
            cboNetworkFC.Enabled = False
            ' Reruns the NextDownID layer handler so the field, source and target combos match the
            ' current trace layer.
            cboNextDownIDFC_SelectedIndexChanged(sender, e)
         Catch ex As Exception

        End Try
    End Sub

    Private Sub radNetwork_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radNetwork.CheckedChanged
        Try
            cboNetworkFC.Enabled = True
            cboNextDownFC.Enabled = False
            cboNextDownField.Enabled = False
            ' Reruns the network handler so the source and target combos match the selected
            ' network layer.
            cboNetworkLayer_SelectedIndexChanged(sender, e)
         Catch ex As Exception

        End Try
    End Sub
End Class
