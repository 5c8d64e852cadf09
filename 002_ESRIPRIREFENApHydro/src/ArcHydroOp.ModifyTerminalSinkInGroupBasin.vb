' Moves terminal sinks in group basins from each original terminal catchment to the catchment
' flagged IsNewTerminal, driving every step through geoprocessing tools on named in-memory feature
' layers. It first stops with a warning if any group basin still has more than one terminal sink,
' then narrows the group basins, catchments and preferential links to the basins that contain a
' new terminal. A spatial join plus a repeated attribute join then gathers the chain of
' preferential links to reverse, which is passed to the flip tool. Finally it clears IsTerminal on
' the old sink points and catchments and sets it on the new ones. Layer names are reused between
' steps, so the steps must run in this order.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO

Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing

Imports SDF2XML

Partial Class ArcHydroOp

	'3.2.11
	Public Shared Function ModifyTerminalSinkinGroupBasin(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

		Dim pGPUtilities As IGPUtilities2 = Nothing
		Dim pGP As IGeoProcessor = Nothing
		' The geoprocessor's current AddOutputsToMap and OverwriteOutput settings are kept here so
		' the Finally block can put them back, even after an error.
		Dim oldOutputState As Boolean
		Dim oldOverwriteState As Boolean
		Dim PTempWorkspace As IWorkspace = Nothing
		Dim bTemporaryExists As Boolean

		Try

			If messages IsNot Nothing Then
				messages.AddMessage("Modifying Terminal Sinks in Group Basins...")
			End If

			pGPUtilities = New GPUtilitiesClass

			'add the GroupBasin feature class as a layer
			Dim pGroupBasinLayer As ApLayer = apLayers.GetApLayerByTagName("GroupBasin")
			' The feature layer's class is indexed first so that fields on the group basin layer
			' can be looked up by tag.
			Dim pGroupBasinFc As IFeatureClass = DirectCast(pGroupBasinLayer.pLayer, IFeatureLayer).FeatureClass
			pGroupBasinLayer.Fields.UpdateFieldsIndex(pGroupBasinFc)

			pGP = New GeoProcessorClass

			oldOutputState = pGP.AddOutputsToMap
			oldOverwriteState = pGP.OverwriteOutput
			pGP.AddOutputsToMap = False
			pGP.OverwriteOutput = True

			Dim vlayers As IVariantArray

			' The duplicate check only runs when the group basin class has an NbTerminalSinks
			' field; without that field, processing goes straight on.
			If pGroupBasinFc.Fields.FindField("NbTerminalSinks") > -1 Then

				vlayers = New VarArrayClass
				vlayers.Add(pGroupBasinLayer.FullDataPathFC)
				vlayers.Add(pGroupBasinLayer.Name & "_duplicate")
				vlayers.Add("NbTerminalSinks > 1")
				pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

				vlayers = New VarArrayClass
				vlayers.Add(pGroupBasinLayer.Name & "_duplicate")
				s = pGP.Execute("GetCount_management", vlayers, trackcancel).GetOutput(0).GetAsText
				' GetCount returns its result as text, so it is checked with IsNumeric before
				' being compared as a number.
				If IsNumeric(s) AndAlso CDbl(s) > 0 Then
					If messages IsNot Nothing Then
						messages.AddWarning(s & " group basin(s) with duplicate terminal catchments found (NbTerminalSinks > 1)." & vbNewLine & _
											"You need to run Update Preferred Edges and rerun Generate Group Basin.")
					End If
					' Leaving here never sets the function's return value, so the caller receives
					' Nothing rather than the completion text.
					Exit Function
				End If

			End If

			'get catchments
			Dim pCatchmentLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
			Dim pCatchmentFc As IFeatureClass = DirectCast(pCatchmentLayer.pLayer, IFeatureLayer).FeatureClass

			pCatchmentLayer.Fields.UpdateFieldsIndex(pCatchmentFc)

			Dim pCatchHydroIDField As ApField = pCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")
			Dim pCatchmentIsTerminalField As ApField = pCatchmentLayer.Fields.GetApFieldByTagName("ISTERMINAL")
			Dim pCatchmentIsNewTerminalField As ApField = pCatchmentLayer.Fields.GetApFieldByTagName("ISNEWTERMINAL")

			'get other feature classes
			Dim pEdgeLayer As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
			Dim pEdgeFc As IFeatureClass = DirectCast(pEdgeLayer.pLayer, IFeatureLayer).FeatureClass

			pEdgeLayer.Fields.UpdateFieldsIndex(pEdgeFc)

			Dim pEdgeDrainIDField As ApField = pEdgeLayer.Fields.GetApFieldByTagName("DRAINID")
			Dim pEdgeIsPreferredField As ApField = pEdgeLayer.Fields.GetApFieldByTagName("ISPREFERRED")
			Dim pEdgeFTypeField As ApField = pEdgeLayer.Fields.GetApFieldByTagName("FTYPE")
			Dim pEdgeFlowDirField As ApField = pEdgeLayer.Fields.GetApFieldByTagName("FLOWDIR")

			Dim pSinkPointLayer As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
			Dim pSinkPointFc As IFeatureClass = DirectCast(pSinkPointLayer.pLayer, IFeatureLayer).FeatureClass
			pSinkPointLayer.Fields.UpdateFieldsIndex(pSinkPointFc)

			Dim pSinkPointHydroIDField As ApField = pSinkPointLayer.Fields.GetApFieldByTagName("HYDROID")
			Dim pSinkPointIsTerminalField As ApField = pSinkPointLayer.Fields.GetApFieldByTagName("ISTERMINAL")

			Dim pPrefLinkLayer As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")

			Dim pUtils As New ApUtilsGen

			'create a temporary geodatabase
			Dim sTemporaryPath As String = RasterHelper.GetTempRasterWorkspace("")
			' The scratch file geodatabase holds the frozen copies and join outputs used below;
			' later paths are built from its PathName.
			PTempWorkspace = pUtils.Try2OpenOrCreateFileGDB(sTemporaryPath, "AHTempPath", 0, bTemporaryExists, Nothing, True)
			Dim sTemporaryPathName As String = PTempWorkspace.PathName
			' The trailing backslash is added only to this copy; other paths append their own "\"
			' to PathName.
			If Not sTemporaryPathName.EndsWith("\") Then sTemporaryPathName += "\"

			'for "NewTerminal" reset "IsTerminal" in Catchment
			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.FullDataPathFC)
			vlayers.Add(pCatchmentLayer.Name & "_newterminal")
			' A catchment counts only if it is flagged new terminal and is not already terminal. A
			' null IsTerminal is included, because a plain <> 1 test would leave null rows out.
			vlayers.Add(pCatchmentIsNewTerminalField.Name & " = 1 AND (" & pCatchmentIsTerminalField.Name & " <> 1 or " & pCatchmentIsTerminalField.Name & " is null)")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_newterminal")
			s = pGP.Execute("GetCount_management", vlayers, trackcancel).GetOutput(0).GetAsText
			If IsNumeric(s) AndAlso CDbl(s) > 0 Then
				If messages IsNot Nothing Then
					messages.AddMessage(s & " group basin(s) with terminal sink to modify found.")
				End If
			Else
				If messages IsNot Nothing Then
					messages.AddMessage("There are no group basins containing a terminal sink to modify. No updates are required.")
				End If
				' When no catchment matches, nothing is changed and, as with the duplicate check,
				' the return value stays Nothing.
				Exit Function 'no process here
			End If

			'get the preferred flow path layer connected to the terminal sink in group basin & get Flowdirection right
			vlayers = New VarArrayClass
			vlayers.Add(pGroupBasinLayer.FullDataPathFC)
			vlayers.Add(pGroupBasinLayer.Name & "_view")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pGroupBasinLayer.Name & "_view")
			vlayers.Add("CONTAINS")
			vlayers.Add(pCatchmentLayer.Name & "_newterminal")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' This selection keeps only the group basins that spatially contain at least one new
			' terminal catchment.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pGroupBasinLayer.Name & "_view")
			vlayers.Add(pGroupBasinLayer.Name & "_toprocess")
			vlayers.Add("")
			' Making a layer from a layer with a selection produces a layer of only the selected
			' features. _toprocess is therefore fixed to the basins found above.
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			'get catchments for orignal terminal sink selection in view
			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.FullDataPathFC)
			vlayers.Add(pCatchmentLayer.Name & "_origterminal0")
			vlayers.Add(pCatchmentIsTerminalField.Name & " = 1")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_origterminal0")
			vlayers.Add("WITHIN")
			vlayers.Add(pGroupBasinLayer.Name & "_toprocess")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' Original terminal catchments are narrowed to those lying within the basins being
			' processed.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			'also get all orig terminal in view for later updates to prevent spatial join
			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_origterminal0")
			vlayers.Add(pCatchmentLayer.Name & "_origterminal")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_origterminal")
			vlayers.Add(PTempWorkspace.PathName & "\" & pCatchmentLayer.Name & "_origterminal")
			' Both catchment sets are copied to the scratch geodatabase before any flags change.
			' The _newterminal layer's query depends on IsTerminal, so later location selections
			' must use these frozen copies rather than the live layers.
			pGP.Execute("CopyFeatures_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_newterminal")
			vlayers.Add(PTempWorkspace.PathName & "\" & pCatchmentLayer.Name & "_newterminal")
			pGP.Execute("CopyFeatures_management", vlayers, trackcancel)

			'get preferentiallink selected for the selected group basins in view

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.FullDataPathFC)
			vlayers.Add(pPrefLinkLayer.Name & "_view")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_view")
			vlayers.Add("WITHIN")
			vlayers.Add(pGroupBasinLayer.Name & "_toprocess")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' Only preferential links lying within the processed basins become candidates for
			' flipping.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_view")
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			'we need to ensure that the flow direction of each edge is from higher to lower elevation

			'detect connected edges to the terminal sink
			'detect if flowdirection needs to be flipped
			'flip if necessary

			'Another issue is that changing terminal sinks can change the base preferentiallink; because of this, many must be flipped. Possible to end up in a feedback loop.

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add(PTempWorkspace.PathName & "\" & pCatchmentLayer.Name & "_newterminal")
			vlayers.Add(sTemporaryPathName & pPrefLinkLayer.Name & "cand_spj")
			vlayers.Add("JOIN_ONE_TO_MANY")
			vlayers.Add("KEEP_COMMON")
			vlayers.Add("")
			vlayers.Add("INTERSECT")
			vlayers.Add("")
			' One-to-many and KEEP_COMMON give one output row for each link and new-terminal
			' catchment that intersect. Links touching no new terminal are dropped.
			pGP.Execute("SpatialJoin_analysis", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(sTemporaryPathName & pPrefLinkLayer.Name & "cand_spj")
			vlayers.Add(pPrefLinkLayer.Name & "_connnewterm")
			' HYDROID_1 is the catchment's HydroID, renamed by the join because the link already
			' has that field name. Keeping rows where FEATUREID1 equals it leaves only links whose
			' FEATUREID1 names the new terminal catchment itself.
			vlayers.Add("FEATUREID1=HYDROID_1")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add("ARE_IDENTICAL_TO")
			vlayers.Add(pPrefLinkLayer.Name & "_connnewterm")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' The join output is a separate class, so the matching links are found again in the
			' candidate layer by identical geometry before they are copied.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add(PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip")
			' The _toflip table starts as the links leaving the new terminals. The loop below
			' grows it.
			pGP.Execute("CopyFeatures_management", vlayers, trackcancel)

			Dim pTempPreflinkTable As String = PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip"
			Dim pTempPreflinkNameFld As String = "Used"
			Dim pTempPreflinkDataType As String = "Short"
			Dim bFieldResult As Boolean = False

			' Used marks _toflip rows that have already been expanded. New rows get a null Used,
			' which is how the loop tells unexpanded links apart.
			Call GDBHelper.AddFieldToObjectClass(pTempPreflinkTable, pTempPreflinkNameFld, pTempPreflinkDataType, exMessage, bFieldResult)

			Dim cnt As Integer = 0
			Dim cont1 As Boolean = True
			' Each pass adds the candidates whose FEATUREID1 equals the FEATUREID2 of a
			' not-yet-used _toflip row. Example: if link A in _toflip has FEATUREID2 = 7 and Used
			' null, candidate B with FEATUREID1 = 7 is selected. A is marked Used = 1, B is
			' appended with Used null, and the next pass looks for links following B. The loop
			' ends on the first pass that selects nothing.
			Do While cont1 = True
				cnt += 1
				If messages IsNot Nothing Then
					messages.AddMessage("Processing step " & cnt & "...")
				End If

				' Clearing the selection first means that the selection made in the previous pass
				' plays no part in the attribute selection of this pass.
				vlayers = New VarArrayClass
				vlayers.Add(pPrefLinkLayer.Name & "_candidates")
				vlayers.Add("CLEAR_SELECTION")
				vlayers.Add("")
				pGP.Execute("SelectLayerByAttribute_management", vlayers, trackcancel)

				vlayers = New VarArrayClass
				vlayers.Add(pPrefLinkLayer.Name & "_candidates")
				vlayers.Add("FEATUREID1")
				vlayers.Add(PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip")
				vlayers.Add("FEATUREID2")
				vlayers.Add("KEEP_ALL")
				' KEEP_ALL keeps unmatched candidates in the joined view. The query below then
				' keeps only the rows that have a matching _toflip row.
				pGP.Execute("AddJoin_Management", vlayers, trackcancel)

				vlayers = New VarArrayClass
				vlayers.Add(pPrefLinkLayer.Name & "_candidates")
				vlayers.Add("NEW_SELECTION")
				' The qualified names, such as _toflip.HydroID, refer to fields of the joined
				' table, so this query is valid only while the join is in place.
				vlayers.Add(pPrefLinkLayer.Name & "_toflip.HydroID is not null and " & pPrefLinkLayer.Name & "_toflip.Used is null")
				pGP.Execute("SelectLayerByAttribute_management", vlayers, trackcancel)

				vlayers = New VarArrayClass
				vlayers.Add(pPrefLinkLayer.Name & "_candidates")
				vlayers.Add(pPrefLinkLayer.Name & "_toflip")
				' The join is removed right after selecting, so that Append and later steps see
				' the plain candidate schema. The selection made through the join remains on the
				' layer.
				pGP.Execute("RemoveJoin_management", vlayers, Nothing)

				vlayers = New VarArrayClass
				vlayers.Add(pPrefLinkLayer.Name & "_candidates")
				s = pGP.Execute("GetCount_management", vlayers, trackcancel).GetOutput(0).GetAsText
				' GetCount on a layer with a selection returns the number of selected rows, so
				' zero here means that no new link was reached.
				If IsNumeric(s) AndAlso CDbl(s) > 0 Then

					vlayers = New VarArrayClass
					vlayers.Add(PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip")
					vlayers.Add("Used")
					vlayers.Add("1")
					vlayers.Add("PYTHON")
					' Every existing _toflip row is marked Used before the append, so only the
					' rows added next remain null and are expanded in the next pass.
					pGP.Execute("CalculateField_management", vlayers, trackcancel)

					vlayers = New VarArrayClass
					vlayers.Add(pPrefLinkLayer.Name & "_candidates")
					vlayers.Add(PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip")
					vlayers.Add("NO_TEST")
					' NO_TEST appends the selected candidates even though the schemas differ, as
					' _toflip has the extra Used field.
					pGP.Execute("Append_management", vlayers, Nothing)


				Else
					' Only this branch clears the flag, so the loop stops only when a pass selects
					' no new candidate.
					cont1 = False
				End If
			Loop

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add("ARE_IDENTICAL_TO")
			vlayers.Add(PTempWorkspace.PathName & "\" & pPrefLinkLayer.Name & "_toflip")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' The final set of links is selected in the candidate layer by identical geometry, so
			' that the flip tool receives those links as the current selection.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pPrefLinkLayer.Name & "_candidates")
			vlayers.Add(pEdgeLayer.FullDataPathFC)
			' The flip tool receives the candidate layer together with the HydroEdge feature class
			' path.
			pGP.Execute("FlipPreferentialPath_archydro", vlayers, trackcancel)

			'switch used layers and/or fields
			'set flags in catchment for isterminal and isnewterminal
			vlayers = New VarArrayClass
			vlayers.Add(pSinkPointLayer.FullDataPathFC)
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.FullDataPathFC)
			vlayers.Add(pCatchmentLayer.Name & "_view")
			vlayers.Add("")
			pGP.Execute("MakeFeatureLayer_management", vlayers, trackcancel)

			'select old terminal sinks and set to 0
			vlayers = New VarArrayClass
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add("WITHIN")
			vlayers.Add(PTempWorkspace.PathName & "\" & pCatchmentLayer.Name & "_origterminal")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' The frozen copy of the original terminal catchments is used here, so this selection
			' does not depend on flags changed in the steps below.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add(pSinkPointIsTerminalField.Name)
			vlayers.Add("0")
			vlayers.Add("PYTHON")
			pGP.Execute("CalculateField_management", vlayers, trackcancel)

			'get catchments containing the terminal sink and set to 0
			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_view")
			vlayers.Add("CONTAINS")
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' Only the currently selected sink points, those in original terminal catchments, take
			' part as the location layer. Only catchments holding one of them are cleared.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_view")
			vlayers.Add(pCatchmentIsTerminalField.Name)
			vlayers.Add("0")
			vlayers.Add("PYTHON")
			pGP.Execute("CalculateField_management", vlayers, trackcancel)

			'get new sink points, set to 1
			vlayers = New VarArrayClass
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add("WITHIN")
			vlayers.Add(PTempWorkspace.PathName & "\" & pCatchmentLayer.Name & "_newterminal")
			vlayers.Add("")
			vlayers.Add("NEW_SELECTION")
			' This replaces the previous sink point selection. Only sink points inside the frozen
			' new-terminal copy are set to 1.
			pGP.Execute("SelectLayerByLocation_management", vlayers, trackcancel)

			vlayers = New VarArrayClass
			vlayers.Add(pSinkPointLayer.Name & "_view")
			vlayers.Add(pSinkPointIsTerminalField.Name)
			vlayers.Add("1")
			vlayers.Add("PYTHON")
			pGP.Execute("CalculateField_management", vlayers, trackcancel)

			'set new terminal in catchment to 1
			vlayers = New VarArrayClass
			vlayers.Add(pCatchmentLayer.Name & "_newterminal")
			vlayers.Add(pCatchmentIsTerminalField.Name)
			vlayers.Add("1")
			vlayers.Add("PYTHON")
			' This step comes last. Catchments reached through the new-terminal sink points are
			' never set to 0 above, so this 1 is not overwritten by a later step.
			pGP.Execute("CalculateField_management", vlayers, trackcancel)

			' The success text is returned only when every step completed without an exception.
			ModifyTerminalSinkinGroupBasin = "Modify Terminal Sink in Group Basin completed successfully!"

		Catch ex As Exception
			If pGPUtilities IsNot Nothing Then
				' Any edit session left open by the tools is cleaned up before the exception text
				' is returned both as the result and through exMessage.
				pGPUtilities.CleanupEditSession(True)
			End If

			exMessage = ex.ToString
			Return ex.ToString
		Finally
			If pGP IsNot Nothing Then
				' The geoprocessor settings are restored only if the geoprocessor was created;
				' otherwise the saved values were never read.
				pGP.AddOutputsToMap = oldOutputState
				pGP.OverwriteOutput = oldOverwriteState
			End If

			If PTempWorkspace IsNot Nothing Then
				' The scratch workspace COM object is released so that the file geodatabase is not
				' left open after the call.
				System.Runtime.InteropServices.Marshal.ReleaseComObject(PTempWorkspace)
				PTempWorkspace = Nothing
			End If

			' Pending window messages are processed, and a full collection is run, so that
			' remaining COM wrappers are finalized before control returns.
			System.Windows.Forms.Application.DoEvents()
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try

	End Function


End Class
