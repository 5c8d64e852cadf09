' Assigns GroupIDs to catchments by walking the preferential link table upstream from terminal
' catchments, one level at a time. Each link row ties an upstream catchment (FEATUREID1) to the
' catchment it drains to (FEATUREID2), matched against catchment HYDROID. Level 0 gives the most
' downstream catchments new unique GroupIDs and sets IsTerminal to 1. Each later level builds a
' small statistics table in a temporary file geodatabase that carries the GroupID one step
' upstream. Geoprocessing layers and tables are named by convention ("_view", "_down",
' "_candidate", "_StatsN"), so later steps depend on earlier ones having created them under those
' exact names.
Imports System.Math

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

Imports SDF
Imports System.Windows.Forms

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp
#Region " Operations "

#Region "Schema Functions"
#End Region

#Region "3D Analyst Functions"
#End Region

#Region "Spatial Analyst Functions"
#End Region

#Region "Network Analyst Functions"
#End Region

#Region "Hydrology Functions"
#End Region

#Region "Data Management Functions"
#End Region

#Region "Watershed/Catchment Processing Functions"

    ''' <summary>
    ''' Returns exMessage, which holds the exception text if a step throws. The early Exit Function
    ''' paths skip the final Return, so they return Nothing while the Finally block still runs. With
    ''' no selection on the catchment layer (selectAll) every qualifying catchment is processed.
    ''' With a selection, only the selected catchments seed the walk, and each upstream catchment
    ''' that is reached is added to the selection of the layer named by catchmentGPValue. Without
    ''' overwrite, only catchments whose GroupID is Null are touched.
    ''' </summary>
    Public Shared Function SelectUpstreamCatchmentsUsingPrefNodeLink(ByVal apLayers As ApLayers, ByVal catchmentGPValue As String, _
                                                                    ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                                    ByRef messages As IGPMessages, ByRef exMessage As String, _
                                                                    Optional ByVal overwrite As Boolean = False) As String
        ' The geoprocessor's AddOutputsToMap, OverwriteOutput and qualifiedFieldNames values are
        ' saved before they are changed, and the Finally block puts them back, so the caller's
        ' settings survive success, failure and early exits.
        Dim gp As IGeoProcessor
        Dim addOutputsToMap As Boolean
        Dim overwriteOutput As Boolean
        ' qf (GroupID IS NULL) serves two purposes: it filters the starting selection, and it is
        ' later used to count the catchments still waiting for a GroupID. It is released in
        ' Finally.
        Dim qf As IQueryFilter
        ' Holds the current level's statistics table between the row-count test and the end of the
        ' loop body. Finally releases it if a failure leaves it open.
        Dim pTable2 As ITable
        Dim oldVal As String

        Try
            Dim gponly As IGPUtilities2 = New GPUtilities
            Dim inputCatchment As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim inputCatchmentPFC As IFeatureLayer = inputCatchment.pLayer
            Dim inputCatchmentFC As IFeatureClass = inputCatchmentPFC.FeatureClass
            ' Field indexes are refreshed against the feature class before any GetApFieldByTagName
            ' call, so the tag lookups resolve to the real field names.
            inputCatchment.Fields.UpdateFieldsIndex(inputCatchmentFC)
            Dim hydroID As ApField = inputCatchment.Fields.GetApFieldByTagName("HYDROID")
            Dim groupID As ApField = inputCatchment.Fields.GetApFieldByTagName("GROUPID")
            Dim isTerminal As ApField = inputCatchment.Fields.GetApFieldByTagName("ISTERMINAL")

            ' The "PreferentialLink" layer is the link table. FEATUREID1 is the upstream
            ' catchment's HydroID and FEATUREID2 is the HydroID it drains to, where -1 marks a
            ' terminal outlet in the level-0 query.
            Dim inputPrefNode As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            Dim inputPrefNodeFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(inputPrefNode.pLayer, IFeatureLayer).FeatureClass
            inputPrefNode.Fields.UpdateFieldsIndex(inputPrefNodeFC)

            Dim featureid1 As ApField = inputPrefNode.Fields.GetApFieldByTagName("FEATUREID1")
            Dim featureid2 As ApField = inputPrefNode.Fields.GetApFieldByTagName("FEATUREID2")

            gp = New GeoProcessor
            addOutputsToMap = gp.AddOutputsToMap
            overwriteOutput = gp.OverwriteOutput
            gp.AddOutputsToMap = False
            gp.OverwriteOutput = True

            ' Qualified field names make joined fields carry a table prefix. The statistics
            ' outputs below depend on this: their fields come out as names like
            ' "<link>_FEATUREID1" and "MIN_<table>_GROUPID", and the CalculateField expressions
            ' are written for those exact names.
            oldVal = gp.GetEnvironmentValue("qualifiedFieldNames")
            gp.SetEnvironmentValue("qualifiedFieldNames", "True")
            Dim pVariantArray As ESRI.ArcGIS.esriSystem.IVariantArray

            Dim generalOps As New ApUtilsGen

            ' Each index is added only if neither the field nor the "<field>_Index" name already
            ' has one. Each attempt has its own Try so that a failed index (for example, a locked
            ' dataset) does not stop the run. The indexes speed up the many joins on HydroID,
            ' FEATUREID1 and FEATUREID2.
            Try
                If Not generalOps.FieldIndexExists(inputCatchmentFC, hydroID.Name) And Not generalOps.FieldIndexExists(inputCatchmentFC, hydroID.Name & "_Index") Then
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputCatchment.FullDataPathFC)
                    pVariantArray.Add(hydroID.Name)
                    pVariantArray.Add(hydroID.Name & "_Index")
                    pVariantArray.Add("NON_UNIQUE")
                    pVariantArray.Add("ASCENDING")
                    gp.Execute("AddIndex_management", pVariantArray, trackcancel)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not generalOps.FieldIndexExists(inputPrefNodeFC, featureid1.Name) And Not generalOps.FieldIndexExists(inputPrefNodeFC, featureid1.Name & "_Index") Then
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputPrefNode.FullDataPathFC)
                    pVariantArray.Add(featureid1.Name)
                    pVariantArray.Add(featureid1.Name & "_Index")
                    pVariantArray.Add("NON_UNIQUE")
                    pVariantArray.Add("ASCENDING")
                    gp.Execute("AddIndex_management", pVariantArray, trackcancel)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not generalOps.FieldIndexExists(inputPrefNodeFC, featureid2.Name) And Not generalOps.FieldIndexExists(inputPrefNodeFC, featureid2.Name & "_Index") Then
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputPrefNode.FullDataPathFC)
                    pVariantArray.Add(featureid2.Name)
                    pVariantArray.Add(featureid2.Name & "_Index")
                    pVariantArray.Add("NON_UNIQUE")
                    pVariantArray.Add("ASCENDING")
                    gp.Execute("AddIndex_management", pVariantArray, trackcancel)
                End If
            Catch ex As Exception
            End Try

            ' This selection set only decides whether there is anything to process and reports the
            ' count. The geoprocessing steps below work on layers and views, not on this set.
            Dim inputFeatureSel As IFeatureSelection = inputCatchmentPFC
            Dim selectionSet As ISelectionSet = inputFeatureSel.SelectionSet
            Dim selectAll As Boolean = False
            qf = New QueryFilter
            qf.WhereClause = groupID.Name & " IS NULL"
            ' No selection means whole-layer mode. With overwrite, every catchment counts. Without
            ' it, only catchments with a Null GroupID count.
            If selectionSet.Count = 0 Then
                selectAll = True
                If overwrite Then
                    selectionSet = inputCatchmentFC.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, _
                                                            ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
                Else
                    selectionSet = inputCatchmentFC.Select(qf, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, _
                                                    ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
                End If
            Else
                ' With an existing selection and no overwrite, the selection is narrowed to
                ' Null-GroupID catchments. With overwrite, the selection is used unchanged.
                If Not overwrite Then
                    selectionSet = selectionSet.Select(qf, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, _
                                                        ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
                End If
            End If

            If selectionSet.Count = 0 Then
                If Not messages Is Nothing Then
                    messages.AddWarning("There are no catchments to process (e.g. with Null GroupID if overwrite is not selected).")
                End If
                ' Nothing has been created yet, so there is nothing to delete. Finally still
                ' restores the geoprocessor settings.
                Exit Function
            Else
                If Not messages Is Nothing Then
                    messages.AddMessage("Processing " & selectionSet.Count & " " & inputCatchment.Name & " feature(s)...")
                End If
            End If

            Dim dbwksp As String
            Dim dbwkspName As String = "AHTempLink"
            Dim tmpWorkspace As String
            ' The scratch file geodatabase is created under the temporary raster workspace. It
            ' gets a unique name based on "AHTempLink" (up to 10000 tries), so parallel or
            ' leftover runs do not collide. The trailing backslash lets table names be appended
            ' directly.
            dbwksp = RasterHelper.GetTempRasterWorkspace("")
            dbwkspName = ApConfig.GetUniqueDirName(dbwksp, dbwkspName, tmpWorkspace, ".gdb", False, 10000)
            Dim runinFlag As Boolean
            tmpWorkspace = CType(generalOps.Try2OpenOrCreateFileGDB(dbwksp, dbwkspName, 0, runinFlag, Nothing, True), IWorkspace).PathName
            If Not tmpWorkspace.EndsWith("\") Then tmpWorkspace = tmpWorkspace & "\"

            ' "_view" is the catchment layer used for joins and selections. Without overwrite, its
            ' definition query hides catchments that already have a GroupID, so those are never
            ' candidates.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.FullDataPathFC)
            pVariantArray.Add(inputCatchment.Name & "_view")
            If overwrite Then
                pVariantArray.Add("")
            Else
                pVariantArray.Add(groupID.Name & " IS NULL")
            End If
            gp.Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)

            ' The link view has no filter. Each level joins it to the previous level's table to
            ' find links whose downstream end was just assigned.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputPrefNode.FullDataPathFC)
            pVariantArray.Add(inputPrefNode.Name & "_view")
            pVariantArray.Add("")
            gp.Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)

            ' Only in whole-layer overwrite mode are all GroupIDs cleared and all IsTerminal
            ' values set to 0 first. This makes every catchment count as unprocessed for the qf
            ' counts below.
            If overwrite And selectAll Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Resetting GroupIDs to Null...")
                End If
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add(groupID.Name)
                pVariantArray.Add("None")
                pVariantArray.Add("PYTHON")
                gp.Execute("CalculateField_management", pVariantArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Resetting IsTerminal to 0...")
                End If
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add(isTerminal.Name)
                pVariantArray.Add("0")
                pVariantArray.Add("PYTHON")
                gp.Execute("CalculateField_management", pVariantArray, trackcancel)
            End If


            ' Whole-layer mode finds the outlets itself. Example: if a catchment with HydroID 10
            ' has only the link row (FEATUREID1 10, FEATUREID2 -1), its MAX_FEATUREID2 is -1, so
            ' it is selected as an outlet. A catchment with no link row at all gets a Null join
            ' and is selected too.
            If selectAll Then
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputPrefNode.FullDataPathFC)
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats")
                pVariantArray.Add(featureid2.Name & " MAX")
                pVariantArray.Add(featureid1.Name)
                gp.Execute("Statistics_analysis", pVariantArray, trackcancel)

                ' KEEP_ALL keeps catchments that have no link row, so the "FEATUREID1 IS NULL"
                ' test in the next query can pick them up.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add(hydroID.Name)
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats")
                pVariantArray.Add(featureid1.Name)
                pVariantArray.Add("KEEP_ALL")
                gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add("NEW_SELECTION")
                pVariantArray.Add(inputPrefNode.Name & "_Stats." & featureid1.Name & " IS NULL OR " & inputPrefNode.Name & "_Stats.MAX_" & featureid2.Name & "=-1")
                gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)
                ' Removing the join keeps the outlet selection on "_view". The join is taken off
                ' so the next MakeFeatureLayer builds "_down" from the selected features only,
                ' without joined fields.
                Try
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputCatchment.Name & "_view")
                    pVariantArray.Add(inputPrefNode.Name & "_Stats")
                    gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
                Catch ex As Exception
                End Try

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add(inputCatchment.Name & "_down")
                If overwrite Then
                    pVariantArray.Add("")
                Else
                    pVariantArray.Add(groupID.Name & " IS NULL")
                End If
                gp.Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)

            Else
                ' In selection mode, the user's selected catchments in catchmentGPValue become the
                ' level-0 set, because MakeFeatureLayer keeps only the selected features of a
                ' layer.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(catchmentGPValue)
                pVariantArray.Add(inputCatchment.Name & "_down")
                If overwrite Then
                    pVariantArray.Add("")
                Else
                    pVariantArray.Add(groupID.Name & " IS NULL")
                End If
                gp.Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Processing level: 0 (Most downstream catchment(s))...")
            End If
            ' Each level-0 catchment gets a new GroupID. Every upstream catchment later inherits
            ' one of these values rather than getting a new one.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add(groupID.Name)
            pVariantArray.Add("OVERWRITE_YES")
            gp.Execute("AssignUniqueID_archydro", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add(isTerminal.Name)
            pVariantArray.Add("1")
            pVariantArray.Add("PYTHON")
            gp.Execute("CalculateField_management", pVariantArray, trackcancel)

            ' Counts Null-GroupID catchments over the whole feature class. In whole-layer
            ' overwrite mode this is how many are left after level 0, and 0 means every catchment
            ' was an outlet.
            Dim noCatchmentsToProcess As Integer = inputCatchmentFC.FeatureCount(qf)
            If selectAll And overwrite Then
                If noCatchmentsToProcess = 0 Then
                    If Not messages Is Nothing Then
                        messages.AddMessage("Selecting upstream catchments using preferential node link completed successfully.")
                    End If
                    DeleteGPItems(gp, inputPrefNode.Name & "_view", inputCatchment.Name & "_down", inputCatchment.Name & "_view")
                    Exit Function
                Else
                    If Not messages Is Nothing Then
                        messages.AddMessage("Processing level: 1 - Catchments remaining to process: " & noCatchmentsToProcess)
                    End If
                End If
            Else
                If Not messages Is Nothing Then
                    messages.AddMessage("Processing level: 1")
                End If
            End If

            ' Joins each level-0 catchment to a link whose FEATUREID2 points at it. A catchment
            ' with no incoming link keeps a Null joined field, so the next selection isolates
            ' those catchments.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add(hydroID.Name)
            pVariantArray.Add(inputPrefNode.FullDataPathFC)
            pVariantArray.Add(featureid2.Name)
            pVariantArray.Add("KEEP_ALL")
            gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add("NEW_SELECTION")
            pVariantArray.Add(inputPrefNode.Name & "." & featureid2.Name & " IS NULL")
            gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)
            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_down")
                pVariantArray.Add(inputPrefNode.Name)
                gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            ' Switching the selection keeps only the level-0 catchments that some other catchment
            ' drains into. Only these can pass a GroupID upstream.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add("SWITCH_SELECTION")
            pVariantArray.Add("")
            gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)

            ' Copying to a real table lets the link view join against it by HydroID. The join to
            ' "_down" is already removed, so the copy has the plain catchment schema.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_down")
            pVariantArray.Add(tmpWorkspace & inputCatchment.Name & "_downnonisolated")
            gp.Execute("CopyFeatures_management", pVariantArray, trackcancel)

            ' Clearing the selection on "_view" matters in whole-layer mode: "_candidate" is built
            ' from "_view" later, and a leftover outlet selection would limit the candidates to
            ' the outlets.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_view")
            pVariantArray.Add("CLEAR_SELECTION")
            pVariantArray.Add("")
            gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)

            ' KEEP_COMMON leaves only links that drain into a level-0 catchment. Grouping by
            ' FEATUREID1 then gives each directly upstream catchment the smallest GroupID among
            ' the catchments it drains to.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputPrefNode.Name & "_view")
            pVariantArray.Add(featureid2.Name)
            pVariantArray.Add(tmpWorkspace & inputCatchment.Name & "_downnonisolated")
            pVariantArray.Add(hydroID.Name)
            pVariantArray.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputPrefNode.Name & "_view")
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add(inputCatchment.Name & "_downnonisolated." & groupID.Name & " MIN")
            pVariantArray.Add(inputPrefNode.Name & "." & featureid1.Name)
            gp.Execute("Statistics_analysis", pVariantArray, trackcancel)

            ' An empty Stats0 means no link drains into any level-0 catchment, so no catchment is
            ' upstream and the run ends here.
            If gponly.OpenTableFromString(tmpWorkspace & inputPrefNode.Name & "_Stats0").RowCount(Nothing) = 0 Then
                'All upstream catchments have been selected
                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting upstream catchments using preferential node link completed successfully.")
                End If
                Try
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputPrefNode.Name & "_view")
                    pVariantArray.Add(inputCatchment.Name & "_downnonisolated")
                    gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
                Catch ex As Exception
                End Try
                DeleteGPItems(gp, tmpWorkspace & inputPrefNode.Name & "_stats0", inputPrefNode.Name & "_view", inputCatchment.Name & "_down", inputCatchment.Name & "_view")
                Exit Function
            End If

            ' Statistics output names are prefixed because of qualifiedFieldNames. The next four
            ' steps copy them into plain FEATUREID1 and GROUPID fields and drop the prefixed ones,
            ' so every level's table has the same schema that the loop's expressions expect.
            GDBHelper.AddFieldToObjectClass(tmpWorkspace & inputPrefNode.Name & "_Stats0", featureid1.Name, "LONG", exMessage, False)
            GDBHelper.AddFieldToObjectClass(tmpWorkspace & inputPrefNode.Name & "_Stats0", groupID.Name, "LONG", exMessage, False)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add(featureid1.Name)
            pVariantArray.Add("!" & inputPrefNode.Name & "_" & featureid1.Name & "!")
            pVariantArray.Add("PYTHON")
            gp.Execute("CalculateField_management", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add(groupID.Name)
            pVariantArray.Add("!MIN_" & inputCatchment.Name & "_downnonisolated_" & groupID.Name & "!")
            pVariantArray.Add("PYTHON")
            gp.Execute("CalculateField_management", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add(inputPrefNode.Name & "_" & featureid1.Name)
            gp.Execute("DeleteField_management", pVariantArray, trackcancel)

            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add("MIN_" & inputCatchment.Name & "_downnonisolated_" & groupID.Name)
            gp.Execute("DeleteField_management", pVariantArray, trackcancel)

            ' Removed with a Nothing track-cancel and errors ignored, so a join that is already
            ' gone does not abort the run.
            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputPrefNode.Name & "_view")
                pVariantArray.Add(inputCatchment.Name & "_downnonisolated")
                gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            ' In selection mode, the level-0 catchments already in "_view" are excluded, so
            ' "_candidate" holds only other catchments.
            If Not selectAll Then
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add("ARE_IDENTICAL_TO")
                pVariantArray.Add(tmpWorkspace & inputCatchment.Name & "_downnonisolated")
                pVariantArray.Add("")
                pVariantArray.Add("NEW_SELECTION")
                gp.Execute("SelectLayerByLocation_management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                pVariantArray.Add("SWITCH_SELECTION")
                pVariantArray.Add("")
                gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)
            End If

            ' "_candidate" takes on "_view"'s current selection and definition query. Without
            ' overwrite, catchments that already have a GroupID stay out of it at every level.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_view")
            pVariantArray.Add(inputCatchment.Name & "_candidate")
            pVariantArray.Add("")
            gp.Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)

            ' KEEP_COMMON limits the GroupID calculation to candidates listed in Stats0, so only
            ' catchments directly upstream of level 0 are written.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_candidate")
            pVariantArray.Add(hydroID.Name)
            pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats0")
            pVariantArray.Add(featureid1.Name)
            pVariantArray.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

            ' Example: if Stats0 holds FEATUREID1 11 with GROUPID 500, the catchment with HydroID
            ' 11 gets GroupID 500. That is the GroupID of the outlet it drains to.
            pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            pVariantArray.Add(inputCatchment.Name & "_candidate")
            pVariantArray.Add(inputCatchment.Name & "." & groupID.Name)
            pVariantArray.Add("!" & inputPrefNode.Name & "_stats0." & groupID.Name & "!")
            pVariantArray.Add("PYTHON")
            gp.Execute("CalculateField_management", pVariantArray, trackcancel)

            If Not selectAll Then

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add("NEW_SELECTION")
                pVariantArray.Add(inputPrefNode.Name & "_stats0." & featureid1.Name & " IS NOT NULL")
                gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)

                ' The catchments updated at this level are added to the user's selection in
                ' catchmentGPValue, matched by identical geometry. The candidate selection is then
                ' cleared so the next level's join works on all candidates.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(catchmentGPValue)
                pVariantArray.Add("ARE_IDENTICAL_TO")
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add("")
                pVariantArray.Add("ADD_TO_SELECTION")
                gp.Execute("SelectLayerByLocation_management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add("CLEAR_SELECTION")
                pVariantArray.Add("")
                gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)
            End If

            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add(inputPrefNode.Name & "_stats0")
                gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            ' Levels 0 and 1 are done by this point. level now indexes the "_Stats<level>" table
            ' that seeds the next step, so messages show level + 2. The counters start at -1 and
            ' -2 so the loop is entered at least once.
            Dim level As Integer = 0
            Dim noCatchmentsToProcess_Old As Integer = -2
            noCatchmentsToProcess = -1

            ' Only whole-layer overwrite mode tracks a remaining count. If nothing is left, the
            ' level-1 table and layers are deleted and the run ends.
            If selectAll And overwrite Then
                noCatchmentsToProcess = inputCatchmentFC.FeatureCount(qf)
                If noCatchmentsToProcess = 0 Then
                    If Not messages Is Nothing Then
                        messages.AddMessage("Selecting upstream catchments using preferential node link completed successfully.")
                    End If
                    DeleteGPItems(gp, tmpWorkspace & inputPrefNode.Name & "_stats0", inputPrefNode.Name & "_view", inputCatchment.Name & "_down", inputCatchment.Name & "_candidate", inputCatchment.Name & "_view")
                    Exit Function
                End If
            End If

            ' In whole-layer overwrite mode the loop also stops when the Null-GroupID count stops
            ' changing. That happens when catchments cannot be reached from any outlet. In every
            ' other mode the counts stay at -1 and -2, and only an empty statistics table ends the
            ' loop.
            While noCatchmentsToProcess <> 0 And noCatchmentsToProcess <> noCatchmentsToProcess_Old

                If selectAll And overwrite Then
                    If Not messages Is Nothing Then
                        messages.AddMessage("Processing level: " & level + 2 & " - Catchments remaining to process: " & noCatchmentsToProcess)
                    End If
                Else
                    If Not messages Is Nothing Then
                        messages.AddMessage("Processing level: " & level + 2)
                    End If
                End If

                ' Links whose FEATUREID2 is a catchment assigned at the previous level are kept.
                ' Their FEATUREID1 values are the next catchments upstream.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputPrefNode.Name & "_view")
                pVariantArray.Add(featureid2.Name)
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_stats" & level)
                pVariantArray.Add(featureid1.Name)
                pVariantArray.Add("KEEP_COMMON")
                gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

                ' Example: if _Stats0 holds HydroID 11 with GroupID 500, and a link row
                ' (FEATUREID1 12, FEATUREID2 11) exists, then _Stats1 gets the row FEATUREID1 12
                ' with MIN GroupID 500.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputPrefNode.Name & "_view")
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add(inputPrefNode.Name & "_stats" & level & "." & groupID.Name & " MIN")
                pVariantArray.Add(inputPrefNode.Name & "." & featureid1.Name)
                gp.Execute("Statistics_analysis", pVariantArray, trackcancel)

                Try
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputPrefNode.Name & "_view")
                    pVariantArray.Add(inputPrefNode.Name & "_stats" & level)
                    gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
                Catch ex As Exception
                End Try

                ' An empty next table means the walk has reached the top of every branch. The
                ' previous table is deleted, and level is advanced so the cleanup after the loop
                ' deletes the empty one.
                pTable2 = gponly.OpenTableFromString(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                If pTable2.RowCount(Nothing) = 0 Then
                    If Not pTable2 Is Nothing Then
                        Marshal.ReleaseComObject(pTable2)
                        pTable2 = Nothing
                    End If

                    Try
                        pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_stats" & level)
                        gp.Execute("Delete_management", pVariantArray, Nothing)
                    Catch ex As Exception
                    End Try
                    level = level + 1
                    Exit While
                End If

                ' The same renaming as for Stats0, so the next pass can join on FEATUREID1 and
                ' read GROUPID without level-specific names.
                GDBHelper.AddFieldToObjectClass(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1, featureid1.Name, "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1, groupID.Name, "LONG", exMessage, False)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add(featureid1.Name)
                pVariantArray.Add("!" & inputPrefNode.Name & "_" & featureid1.Name & "!")
                pVariantArray.Add("PYTHON")
                gp.Execute("CalculateField_management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add(groupID.Name)
                pVariantArray.Add("!MIN_" & inputPrefNode.Name & "_stats" & level & "_" & groupID.Name & "!")
                pVariantArray.Add("PYTHON")
                gp.Execute("CalculateField_management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add(inputPrefNode.Name & "_" & featureid1.Name)
                gp.Execute("DeleteField_management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add("MIN_" & inputPrefNode.Name & "_stats" & level & "_" & groupID.Name)
                gp.Execute("DeleteField_management", pVariantArray, trackcancel)

                ' Candidates listed in this level's table inherit its GroupID, one step further
                ' upstream than the previous level.
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add(hydroID.Name)
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_Stats" & level + 1)
                pVariantArray.Add(featureid1.Name)
                pVariantArray.Add("KEEP_COMMON")
                gp.Execute("AddJoin_Management", pVariantArray, trackcancel)

                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                pVariantArray.Add(inputCatchment.Name & "." & groupID.Name)
                pVariantArray.Add("!" & inputPrefNode.Name & "_stats" & level + 1 & "." & groupID.Name & "!")
                pVariantArray.Add("PYTHON")
                gp.Execute("CalculateField_management", pVariantArray, trackcancel)

                ' The user's selection grows with each level, so it ends up holding every upstream
                ' catchment that was reached.
                If Not selectAll Then
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputCatchment.Name & "_candidate")
                    pVariantArray.Add("NEW_SELECTION")
                    pVariantArray.Add(inputPrefNode.Name & "_stats" & level + 1 & "." & featureid1.Name & " IS NOT NULL")
                    gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)

                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(catchmentGPValue)
                    pVariantArray.Add("ARE_IDENTICAL_TO")
                    pVariantArray.Add(inputCatchment.Name & "_candidate")
                    pVariantArray.Add("")
                    pVariantArray.Add("ADD_TO_SELECTION")
                    gp.Execute("SelectLayerByLocation_management", pVariantArray, trackcancel)

                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputCatchment.Name & "_candidate")
                    pVariantArray.Add("CLEAR_SELECTION")
                    pVariantArray.Add("")
                    gp.Execute("SelectLayerByAttribute_management", pVariantArray, trackcancel)
                End If

                Try
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(inputCatchment.Name & "_candidate")
                    pVariantArray.Add(inputPrefNode.Name & "_stats" & level + 1)
                    gp.Execute("RemoveJoin_management", pVariantArray, Nothing)
                Catch ex As Exception
                End Try

                ' The previous level's table is no longer needed once the next one exists. Only
                ' the current "_Stats<level + 1>" is kept.
                Try
                    pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_stats" & level)
                    gp.Execute("Delete_management", pVariantArray, Nothing)
                Catch ex As Exception
                End Try
                ' The remaining count is taken again only in whole-layer overwrite mode. Its
                ' previous value is kept for the no-progress test in the While condition.
                level = level + 1
                If selectAll And overwrite Then
                    noCatchmentsToProcess_Old = noCatchmentsToProcess
                    noCatchmentsToProcess = inputCatchmentFC.FeatureCount(qf)
                End If
                If Not pTable2 Is Nothing Then
                    Marshal.ReleaseComObject(pTable2)
                    pTable2 = Nothing
                End If
            End While

            ' This deletes the last statistics table. When the loop ends because of the
            ' empty-table test, that is the empty table created in the final pass.
            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(tmpWorkspace & inputPrefNode.Name & "_stats" & level)
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputPrefNode.Name & "_view")
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_down")
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_candidate")
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(inputCatchment.Name & "_view")
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try

            ' Reached when the walk finishes normally. The temporary "_downnonisolated" copy and
            ' the scratch geodatabase are left in place.
            If Not messages Is Nothing Then
                messages.AddMessage("Selecting upstream catchments using preferential node link completed successfully.")
            End If

        Catch ex As Exception
            ' Any geoprocessing or COM failure ends the run here, and the text is returned. Layers
            ' and tables created so far are not deleted on this path.
            exMessage = ex.ToString
        Finally
            ' gp is Nothing only if the failure happened before the geoprocessor was created. In
            ' that case there are no settings to restore.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = addOutputsToMap
                gp.OverwriteOutput = overwriteOutput
                gp.SetEnvironmentValue("qualifiedFieldNames", oldVal)
            End If
            If Not qf Is Nothing Then
                Marshal.ReleaseComObject(qf)
                qf = Nothing
            End If
            If Not pTable2 Is Nothing Then
                Marshal.ReleaseComObject(pTable2)
                pTable2 = Nothing
            End If

            ' Forcing collection after the COM references are released helps free schema and file
            ' locks that the geoprocessing layers and tables may still hold.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
        Return exMessage
    End Function

    ''' <summary>
    ''' Deletes each named layer or table on its own. A missing or locked item is skipped, so the
    ''' remaining items are still removed.
    ''' </summary>
    Private Shared Sub DeleteGPItems(ByVal gp As IGeoProcessor, ByVal ParamArray items() As String)
        For Each item As String In items
            Try
                Dim pVariantArray As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                pVariantArray.Add(item)
                gp.Execute("Delete_management", pVariantArray, Nothing)
            Catch ex As Exception
            End Try
        Next
    End Sub

#End Region

#Region "Terrain Preprocessing Functions"
#End Region

#Region "Network Generation and Processing Functions"
#End Region

#Region "Attribution Functions"
#End Region

#Region "Map Representation Functions"
#End Region

#Region "Properties Functions"
#End Region

#End Region

End Class
