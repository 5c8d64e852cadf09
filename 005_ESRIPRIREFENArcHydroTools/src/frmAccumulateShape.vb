''' <summary>
''' Dialog for choosing the trace layer and the source polygon layer. The caller sets pApp, and
''' optionally pGN and the help fields, before showing it. bCancelled tells whether OK was accepted.
''' </summary>
Friend Class frmAccumulateShape
	Inherits System.Windows.Forms.Form
	Public pApp As ESRI.ArcGIS.Framework.IApplication
	Public pGN As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
	Public sHelpFileName As String
	Public sHelpTopic As String
	
	Public bHasNetwork As Boolean

    Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim pMap As ESRI.ArcGIS.Carto.IMap
    Dim pselset As ESRI.ArcGIS.Geodatabase.ISelectionSet
    Dim strMsg As String
    Dim lErrNumber As Integer

	Public bCancelled As Boolean
	
	''' <summary>
	''' Any failure, such as no layer with the chosen name, ends the handler with the source list
	''' unchanged.
	''' </summary>
	Private Sub cboNetworkFC_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboNetworkFC.SelectedIndexChanged
		Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
		Dim pFlayer As ESRI.ArcGIS.Carto.IFeatureLayer
		Dim pFSel As ESRI.ArcGIS.Carto.IFeatureSelection
		Dim iCheck As Integer
		
		On Error GoTo ErrHandler
		pFlayer = ApConfigAHT.ReturnLayer(pMap,cboNetworkFC.Text)
		'UPGRADE_NOTE: Object pFC may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
		pFC = pFlayer.FeatureClass
		'UPGRADE_NOTE: Object pFSel may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
		pFSel = pFlayer
		'UPGRADE_NOTE: Object pSelSet may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
		pselset = pFSel.SelectionSet
		
		CBOAddRelatedFCNames(cboSourceFC,pFC)
		
		Exit Sub
ErrHandler: 
		
		Exit Sub
	End Sub
	
	Private Sub cboNextDownFC_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboNextDownFC.SelectedIndexChanged
		Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
		Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
		Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
		Dim pField As ESRI.ArcGIS.Geodatabase.IField
		Dim k As Short
		
		On Error GoTo ErrHandler
		pFLayer = ApConfigAHT.ReturnLayer(pMap,cboNextDownFC.Text)
		If pFLayer Is Nothing Then Exit Sub
		'UPGRADE_NOTE: Object pFC may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
		pFC = pFLayer.FeatureClass
		'UPGRADE_NOTE: Object pFields may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
		pFields = pFC.Fields
		
		' Cleared first so fields of the previously chosen layer do not remain.
		cboNextDownField.Items.Clear()
		For k = 0 To pFields.FieldCount - 1
			'UPGRADE_NOTE: Object pField may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
			pField = pFields.Field(k)
			' Lists every field except the geometry field. String fields already pass the first
			' test.
			If (pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry) Or pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
				cboNextDownField.Items.Add(pField.Name)
			End If
		Next 
		If cboNextDownField.Items.Count > 0 Then
			ESRI.PRIREFEN.ApFramework.ApConfigG.CboSetText(cboNextDownField, "NEXTDOWNID", False, False)
		End If

        CBOAddRelatedFCNames(cboSourceFC, pFC)
		
		Exit Sub
ErrHandler: 
		
		Exit Sub
	End Sub
	
	''' <summary>
	''' Fills cboBox with polygon layers: pFC's own layer if it is a polygon, plus map layers for
	''' the classes at the other end of each relationship. Layers are matched by feature class alias
	''' name. The list ends with its first entry selected. On Error Resume Next lets any failing
	''' step be skipped while the scan carries on.
	''' </summary>
	Private Sub CBOAddRelatedFCNames(ByRef cboBox As System.Windows.Forms.ComboBox, ByRef pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass)
		On Error Resume Next
		
		Dim pRelClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass
		Dim pRelClasses As ESRI.ArcGIS.Geodatabase.IEnumRelationshipClass
        Dim pFlayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim bExists As Boolean
		' esriRelRoleAny returns relationships where pFC is either the origin or the destination,
		' so both ends are checked below.
		pRelClasses = pFC.RelationshipClasses(ESRI.ArcGIS.Geodatabase.esriRelRole.esriRelRoleAny)
		
		'UPGRADE_WARNING: Couldn't resolve default property of object pRelClasses.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		pRelClass = pRelClasses.Next
		' Cleared so entries for the previously chosen layer do not remain.
		cboBox.Items.Clear()
		
		'UPGRADE_WARNING: Couldn't resolve default property of object ApConfigAHT.ReturnLayerByFeatureClassAliasName(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		pFlayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap,pFC.AliasName)
		If pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
			cboBox.Items.Add(pFlayer.Name)
		End If
		While Not pRelClass Is Nothing
			'UPGRADE_NOTE: Object pClass may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
			Dim pClass As ESRI.ArcGIS.Geodatabase.IObjectClass
            pClass = pRelClass.OriginClass
            ' The end that is pFC itself is skipped by alias comparison, so only the class on the
            ' other side is considered.
            If pClass.AliasName <> pFC.AliasName Then
                'UPGRADE_NOTE: Object pFlayer may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                pFlayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pClass.AliasName)
                If Not ((pFlayer Is Nothing)) Then
                    If (pFlayer.Valid) Then
                        Dim pFCFromLayer As ESRI.ArcGIS.Geodatabase.IFeatureClass
                        pFCFromLayer = pFlayer.FeatureClass
                        If (pFCFromLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object ItemExist(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            bExists = ItemExist(cboBox, pFlayer.Name)
                            ' Case-insensitive duplicate check. Several relationships can reach
                            ' the same layer, or it may already have been added as pFC's own
                            ' layer.
                            If Not bExists Then
                                cboBox.Items.Add(pFlayer.Name)
                            End If
                        End If
                    End If
                End If
            End If
            'UPGRADE_NOTE: Object pClass may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
            pClass = pRelClass.DestinationClass
            If pClass.AliasName <> pFC.AliasName Then
                'UPGRADE_NOTE: Object pFlayer may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                pFlayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pClass.AliasName)
                If Not ((pFlayer Is Nothing)) Then
                    If (pFlayer.Valid) Then
                        Dim pFCFromLayer As ESRI.ArcGIS.Geodatabase.IFeatureClass
                        pFCFromLayer = pFlayer.FeatureClass
                        If (pFCFromLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon) Then
                            'UPGRADE_WARNING: Couldn't resolve default property of object ItemExist(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            bExists = ItemExist(cboBox, pFlayer.Name)
                            If Not bExists Then
                                cboBox.Items.Add(pFlayer.Name)
                            End If
                        End If
                    End If
                End If
            End If
            'UPGRADE_WARNING: Couldn't resolve default property of object pRelClasses.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            pRelClass = pRelClasses.Next
        End While
        If cboBox.Items.Count > 0 Then
            cboBox.SelectedIndex = 0
        End If

    End Sub
	
	''' <summary>
	''' Comparison ignores case unless bCase is True. An empty list returns False.
	''' </summary>
	Private Function ItemExist(ByRef cboBox As System.Windows.Forms.ComboBox, ByVal sText As String, Optional ByRef bCase As Boolean = False) As Boolean
		Dim i As Short
		Dim bExist As Boolean
		Dim n As Short
		Dim sTmp As String
		
		n = cboBox.Items.Count
		
		bExist = False
		If n = 0 Then
			ItemExist = False
			Exit Function
		End If
		
		If bCase = False Then
			sText = UCase(sText)
		End If
		For i = 0 To n - 1
			sTmp = CStr(cboBox.Items.Item(i))
			If bCase = False Then
				sTmp = UCase(sTmp)
			End If
			If sTmp = sText Then
				bExist = True
				Exit For
			End If
		Next 
		
		ItemExist = bExist
	End Function
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		If Trim(cboSourceFC.Text = "") Then
			MsgBox("Please select a Source Feature Layer.", 0, "Accumulate Shapes")
			Exit Sub
		End If
		' Only reached once a source layer is chosen. Otherwise the dialog stays open and
		' bCancelled keeps its earlier value.
		bCancelled = False
		' Hidden rather than closed, so the caller can still read bCancelled, chkApplyRank and the
		' combo selections.
		Me.Hide()
	End Sub
	
	Private Sub frmAccumulateShape_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim i As Short
		Dim j As Short
		Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pComposite As ESRI.ArcGIS.Carto.ICompositeLayer
        Dim pEnumFCs As ESRI.ArcGIS.Geodatabase.IEnumFeatureClass
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

        pMxDoc = pApp.Document
        pMap = pMxDoc.FocusMap
        chkApplyRank.Checked = False
        ' Set before anything else, so closing from the title bar or an error during Load still
        ' reports a cancel.
        bCancelled = True

        ' Failures after this point end Load quietly with whatever was listed so far. The two
        ' lines above still raise to the caller if pApp has no document.
        On Error GoTo ErrHandler

        For i = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(i)

            If TypeOf pLayer Is ESRI.ArcGIS.Carto.IGroupLayer Then
                pComposite = pLayer
                For j = 0 To pComposite.Count - 1
                    pLayer = pComposite.Layer(j)
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        cboNextDownFC.Items.Add(pLayer.Name)


                    End If
                Next j
            ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                cboNextDownFC.Items.Add(pLayer.Name)

            End If
            ' This is inside the outer loop, but the event fires only when the index actually
            ' changes. The first feature layer found therefore fills the field and source lists
            ' once.
            If cboNextDownFC.Items.Count > 0 Then
                cboNextDownFC.SelectedIndex = 0
            End If
        Next i

        If pGN Is Nothing Then
            cboNetworkFC.Enabled = False
            optNetworkFC.Enabled = False
            optNetworkFC.Checked = False
            optNextDownID.Checked = True
            optNextDownID.Enabled = True
        Else

            ' Only simple junction and complex edge classes are listed. Classes without a map
            ' layer are skipped.
            pEnumFCs = pGN.ClassesByType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleJunction)
            'UPGRADE_WARNING: Couldn't resolve default property of object pEnumFCs.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            pFC = pEnumFCs.Next
            Do Until pFC Is Nothing
                'UPGRADE_WARNING: Couldn't resolve default property of object ApConfigAHT.ReturnLayerByFeatureClassAliasName(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                pFLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pFC.AliasName)
                If Not pFLayer Is Nothing Then
                    cboNetworkFC.Items.Add(pFLayer.Name)
                    ' Setting index 0 again raises SelectedIndexChanged only the first time, so
                    ' the first network layer found refills the source list. This runs after the
                    ' NextDownID pass, so when a network layer exists its related layers replace
                    ' the ones listed for the NextDownID layer.
                    cboNetworkFC.SelectedIndex = 0
                End If
                'UPGRADE_WARNING: Couldn't resolve default property of object pEnumFCs.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                pFC = pEnumFCs.Next
            Loop

            pEnumFCs = pGN.ClassesByType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge)
            'UPGRADE_WARNING: Couldn't resolve default property of object pEnumFCs.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            pFC = pEnumFCs.Next
            Do Until pFC Is Nothing
                'UPGRADE_WARNING: Couldn't resolve default property of object ApConfigAHT.ReturnLayerByFeatureClassAliasName(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                pFLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, pFC.AliasName)
                If Not pFLayer Is Nothing Then
                    cboNetworkFC.Items.Add(pFLayer.Name)
                    cboNetworkFC.SelectedIndex = 0
                End If
                'UPGRADE_WARNING: Couldn't resolve default property of object pEnumFCs.Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                pFC = pEnumFCs.Next
            Loop

            ' With network layers present, the NextDownID controls are disabled. Otherwise only
            ' NextDownID mode stays available.
            If cboNetworkFC.Items.Count > 0 Then


                cboNextDownFC.Enabled = False
                cboNextDownField.Enabled = False

            Else
                optNetworkFC.Enabled = False
                optNetworkFC.Checked = False
                cboNetworkFC.Enabled = False

                optNextDownID.Enabled = True
                optNextDownID.Checked = True
            End If
        End If

        Exit Sub
ErrHandler:

        Exit Sub

    End Sub
	
	Private Sub optNetworkFC_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optNetworkFC.CheckedChanged
		
		' CheckedChanged fires both for the option losing its check and the one gaining it. Only
		' the newly checked option acts.
		If eventSender.Checked Then
			cboNetworkFC.Enabled = True
			cboNextDownFC.Enabled = False
			cboNextDownField.Enabled = False
			' Switching modes does not change the combo index, so the handler is called directly
			' to rebuild the source list for this mode.
			cboNetworkFC_SelectedIndexChanged(cboNetworkFC, New System.EventArgs())
		End If
	End Sub
	
	Private Sub optNextDownID_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optNextDownID.CheckedChanged
		
		If eventSender.Checked Then
			
			cboNextDownFC.Enabled = True
			cboNextDownField.Enabled = True
			cboNetworkFC.Enabled = False
			
			cboNextDownFC_SelectedIndexChanged(cboNextDownFC, New System.EventArgs())
		End If
		
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		bCancelled = True
		Me.Hide()
	End Sub
	
	Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
		Dim lRet As Integer
		
		On Error GoTo ErrHandler
		' Only file names containing .CHM, in any case, open help, with the topic and ".htm"
		' appended. With no file name, the topic text is shown in a message box.
		If sHelpFileName <> "" Then
			If InStr(UCase(sHelpFileName), ".CHM") > 0 Then
				lRet = ESRI.PRIREFEN.ApFramework.ApConfigG.OpenHelp(0, sHelpFileName & sHelpTopic & ".htm", 0, 0)
			End If
		Else
			MsgBox(sHelpTopic)
		End If
		
		Exit Sub
ErrHandler: 
		
		Exit Sub
	End Sub
End Class
