' Finds, for each catchment (or each group when bForGroup is set), the boundary junctions with the
' lowest elevation, by chaining geoprocessing tools on one GeoProcessor. Junctions of the given
' type are spatially joined to copied catchments, then summarized, joined back and filtered.
' Intermediate tables and feature classes are written into tempDBPath under fixed names, ending in
' bndNodeLowestSingle: one point per junction HydroID, with catchment-area and count statistics.
' Layer views are created by name in the geoprocessor session and later steps refer to them by
' those names, so every view is deleted in Finally so a later call can recreate it. The result is
' True on success, or False with exMessage set.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Math

Partial Public Class GDBHelper

#Region "Identify and Update lowest junctions (IdentifyJunctionsMinElevation, UpdateLowestJunctionInGDB) "
    Public Shared Function IdentifyLowestJunctionOnBoundary(ByVal bForGroup As Boolean, ByVal catchmentGPValue As String, ByVal junctionAplayer As ApLayer, _
                                            ByVal catchmentapLayer As ApLayer, ByVal catchmentForGroupApLayer As ApLayer, ByVal junctionTypeApField As ApField, _
                                            ByVal junctionTypeValue As String, ByVal tempDBPath As String, ByVal messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                            ByRef exMessage As String, ByRef TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel) As Boolean

        ' Declared outside the Try so the Finally block can reuse the same geoprocessor for
        ' cleanup. It is still Nothing there if construction failed.
        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim pParams As IVariantArray
        Dim junctionApField As ApField
        Dim isPittedApField As ApField
        ' Joined with the unit into the search distance "0.05 Feet", used by the location
        ' selection and by the boundary-node spatial join. Junctions that far off a polygon edge
        ' still count as touching it.
        Dim JunctionElevMinThreshold As Double = 0.05
        Dim JunctionElevMinThresholdUnit As String = "Feet"

        Try
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The ELEV-tagged junction field supplies the elevation that is minimized. The
            ' ISPITTED-tagged catchment field is used in the lowest-junction filter further down.
            junctionApField = junctionAplayer.Fields.GetApFieldByTagName("ELEV")
            isPittedApField = catchmentapLayer.Fields.GetApFieldByTagName("ISPITTED")

            If messages IsNot Nothing Then messages.AddMessage("Create boundary nodes view ...")

            ' Every tool call builds a fresh VarArray because the parameter order is positional
            ' per tool. A reused array would carry stale arguments.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(junctionAplayer.FullDataPathFC)
            pParams.Add("bndNodeAll_View")
            ' Embedded single quotes are doubled, so a value such as A'B becomes the literal
            ' 'A''B' in the where clause instead of ending the string early.
            pParams.Add(junctionTypeApField.Name & "='" & Replace(junctionTypeValue, "'", "''") & "'")
            gp.Execute("MakeFeatureLayer_management", pParams, TrackCancel)

            'Create catchment view
            If messages IsNot Nothing Then messages.AddMessage("Create " & catchmentapLayer.Name & " view...")
            ' The empty where clause makes a view over every catchment. The selection tool below
            ' needs it as a layer, not as a feature-class path.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(catchmentapLayer.FullDataPathFC)
            pParams.Add(catchmentapLayer.Name & "_Layer")
            pParams.Add("")
            gp.Execute("MakeFeatureLayer_management", pParams, TrackCancel)

            'Get count of all catchments
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(catchmentapLayer.FullDataPathFC)
            ' The count comes back as text. It is parsed only if numeric; otherwise the count
            ' stays 0.
            ApConfigWork.s = gp.Execute("GetCount_management", pParams, TrackCancel).GetOutput(0).GetAsText
            Dim allCatCounts As Integer = 0
            Dim selCatCounts As Integer = 0
            If IsNumeric(ApConfigWork.s) Then allCatCounts = CType(ApConfigWork.s, Integer)

            'Get count of cach feature layers to process
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            ' catchmentGPValue is the input set actually to be processed, which may be a subset of
            ' the full catchment feature class counted above.
            pParams.Add(catchmentGPValue)
            ApConfigWork.s = gp.Execute("GetCount_management", pParams, TrackCancel).GetOutput(0).GetAsText
            If IsNumeric(ApConfigWork.s) Then selCatCounts = CType(ApConfigWork.s, Integer)
            Dim bndNodeCatchmentView As String = "bndNodeAll_View"
            ' Example: 120 catchments in total and 40 selected gives 40 < 120, so only the
            ' selected set and its touching neighbours are copied. If 120 of 120 are selected, or
            ' neither count parses (0 and 0), all catchments are copied instead.
            If selCatCounts < allCatCounts Then

                ' if this not the first enterprise basin in its group
                ' more time comsuming control is started- we will select catchments that are going to be processeed and catchments that intersects them because we need information for bondary ajdacent catcments form other groups
                If messages IsNot Nothing Then messages.AddMessage("Selecting basins to process and their neighbors...")
                ' The INTERSECT selection returns the input catchments themselves plus every
                ' catchment touching them. This lets junctions on the outer edge of the set see
                ' their neighbours on the far side.
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(catchmentapLayer.Name & "_Layer")
                pParams.Add("INTERSECT")
                pParams.Add(catchmentGPValue)
                pParams.Add("")
                pParams.Add("NEW_SELECTION")
                gp.Execute("SelectLayerByLocation_management", pParams, TrackCancel)

                'Copy basins that intersect with current basins and basins that need to be processed
                If messages IsNot Nothing Then messages.AddMessage("Copying basins features...")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(catchmentapLayer.Name & "_Layer")
                ' CopyFeatures honours the layer selection, so the copy holds only the selected
                ' and adjacent catchments.
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                gp.Execute("CopyFeatures_management", pParams, TrackCancel)

                'Select boundary junction nodes that intersect catchments
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                ' Boundary nodes are narrowed to those within the search distance of the copied
                ' catchments. This keeps the later spatial join small.
                pParams.Add("bndNodeAll_View")
                pParams.Add("INTERSECT")
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                pParams.Add(JunctionElevMinThreshold & " " & JunctionElevMinThresholdUnit)
                pParams.Add("NEW_SELECTION")
                gp.Execute("SelectLayerByLocation_management", pParams, TrackCancel)

                'Make a view of the selected boundary junction nodes that intersect catchments
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add("bndNodeAll_View")
                pParams.Add("bndNodeAllIntCat_View")
                pParams.Add("")
                gp.Execute("MakeFeatureLayer_management", pParams, TrackCancel)
                ' The downstream spatial join now reads from this narrowed view. In the other
                ' branch it keeps using every boundary node of the requested type.
                bndNodeCatchmentView = "bndNodeAllIntCat_View"
            Else
                ' if this is the first enterprise basin in its group, copy all catchments
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                ' All catchments are copied, with no neighbour search needed because nothing lies
                ' outside the set.
                pParams.Add(catchmentapLayer.FullDataPathFC)
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                gp.Execute("CopyFeatures_management", pParams, TrackCancel)
            End If

            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in " & catchmentapLayer.Name & "copy")
                ' Index failures are swallowed in this and every similar block, so the run
                ' continues without that index. Indexes only speed the joins and statistics that
                ' follow.
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                pParams.Add("HydroID")
                pParams.Add("HydroID_CIndex")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try


            'Add CATAREA field
            If messages IsNot Nothing Then messages.AddMessage("Adding field CATAREA to " & catchmentapLayer.Name & "copy...")
            ' CATAREA stores each polygon's area in an ordinary attribute, so the value travels
            ' with catchment attributes through the spatial joins and statistics.
            AddFieldToObjectClass(tempDBPath & catchmentapLayer.Name & "copy", "CATAREA", "DOUBLE", exMessage, False)

            'Populate CATAREA field with !Shape_Area!
            If messages IsNot Nothing Then messages.AddMessage("Populating field CATAREA in " & catchmentapLayer.Name & "copy...")
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
            pParams.Add("CATAREA")
            ' The Python expression reads the Shape_Area field, which the copy in tempDBPath
            ' provides as a geodatabase feature class.
            pParams.Add("!Shape_Area!")
            pParams.Add("PYTHON")
            gp.Execute("CalculateField_management", pParams, TrackCancel)

            'Add index on CATAREA
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on CATAREA field in CatchmentCopy")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                pParams.Add("CATAREA")
                pParams.Add("CATAREA_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Spatial Join catchments to catchments of all groups to get catchment that it contains if this is not first enterprise basin in group 
            If bForGroup Then
                ' In the WITHIN match, each group catchment is kept only if it lies within a
                ' copied catchment, and it takes that catchment's attributes, including CATAREA.
                ' KEEP_COMMON drops group catchments matching none.
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(catchmentForGroupApLayer.FullDataPathFC)
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
                pParams.Add(tempDBPath & catchmentForGroupApLayer.Name & "copy")
                pParams.Add("JOIN_ONE_TO_ONE")
                pParams.Add("KEEP_COMMON")
                pParams.Add("")
                pParams.Add("WITHIN")
                gp.Execute("SpatialJoin_analysis", pParams, TrackCancel)
            End If


            'Spatial Join for Boundary nodes to catchments 
            ' if this is not first enterprise basin in group the destination catchment is catchments of all groups 
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            ' JOIN_ONE_TO_MANY writes one row per junction–catchment pair. A junction touching
            ' three catchments yields three rows with the same junction HydroID, each holding the
            ' catchment's HydroID in the conflict-renamed field HydroID_1 and the junction row id
            ' in TARGET_FID. KEEP_COMMON drops junctions touching no catchment.
            pParams.Add(bndNodeCatchmentView)
            If bForGroup Then
                pParams.Add(tempDBPath & catchmentForGroupApLayer.Name & "copy")
            Else
                pParams.Add(tempDBPath & catchmentapLayer.Name & "copy")
            End If

            pParams.Add(tempDBPath & "bndNodeAllCat_spj")
            pParams.Add("JOIN_ONE_TO_MANY")
            pParams.Add("KEEP_COMMON")
            pParams.Add("")
            pParams.Add("INTERSECT")
            pParams.Add(JunctionElevMinThreshold & " " & JunctionElevMinThresholdUnit)
            gp.Execute("SpatialJoin_analysis", pParams, TrackCancel)


            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_spj")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeAllCat_spj")
                pParams.Add("HydroID")
                pParams.Add("HydroID_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Add index on HydroID_1
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID_1 field in bndNodeAllCat_spj")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeAllCat_spj")
                pParams.Add("HydroID_1")
                pParams.Add("HydroID1_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try


            'Perform Summary Statistics to get catchment of large and small to each hydroid
            If messages IsNot Nothing Then messages.AddMessage("Performing summary statistics to identify minimum and maximum area of " & catchmentapLayer.Name & " associated to each junction...")
            ' Per junction HydroID, this counts how many catchments it touches and takes the
            ' smallest and largest CATAREA among them. The output fields COUNT_HydroID,
            ' MIN_CATAREA and MAX_CATAREA are read again in the final dissolve.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(tempDBPath & "bndNodeAllCat_spj")
            pParams.Add(tempDBPath & "bndNodeAllCatArea_Stats")
            pParams.Add("HydroID COUNT;CATAREA MIN;CATAREA MAX")
            pParams.Add("HydroID")
            gp.Execute("Statistics_analysis", pParams, TrackCancel)

            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in bndNodeAllCatArea_Stats")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeAllCatArea_Stats")
                pParams.Add("HydroID")
                pParams.Add("HydroID0_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Add JIDDRAINID
            AddFieldToObjectClass(tempDBPath & "bndNodeAllCat_spj", "JIDDRAINID", "TEXT", exMessage, False)

            'Create View for junction points
            If messages IsNot Nothing Then messages.AddMessage("Creating view associated to bndNodeAllCat_spj...")
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(tempDBPath & "bndNodeAllCat_spj")
            pParams.Add("bndNodeAllCat_spj_view")
            gp.Execute("MakeFeatureLayer_management", pParams, TrackCancel)

            'Add join
            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_spj and bndNodeAllCatArea_Stats...")
            ' KEEP_ALL keeps every junction row, even without a stats match. After this join,
            ' field names in the view must be qualified with the table name, as the next steps do.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_spj_view")
            pParams.Add("HydroID")
            pParams.Add(tempDBPath & "bndNodeAllCatArea_Stats")
            pParams.Add("HydroID")
            pParams.Add("KEEP_ALL")

            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Perform Summary Statistics to get junction elevation to bndNodeAllCat_spj_view
            If messages IsNot Nothing Then messages.AddMessage("Performing summary statistics to identify minimum elevation for each catchment...")
            ' Per catchment (HydroID_1) or per group (GroupID), this takes the minimum junction
            ' elevation among the touching junctions.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_spj_view")
            pParams.Add(tempDBPath & "bndNodeAllCat_Stats")
            ' The qualified input field is written to the output with its dot replaced by an
            ' underscore. This gives MIN_bndNodeAllCat_spj_<ELEV> and case fields such as
            ' bndNodeAllCat_spj_HydroID_1, the names used in the index, join and selection below.
            pParams.Add("bndNodeAllCat_spj." & junctionApField.Name & " MIN")
            If bForGroup Then
                pParams.Add("bndNodeAllCat_spj.GroupID")
            Else
                pParams.Add("bndNodeAllCat_spj.HydroID_1")
            End If

            gp.Execute("Statistics_analysis", pParams, TrackCancel)

            'Add index on the case field
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeAllCat_Stats")
                If bForGroup Then
                    pParams.Add("bndNodeAllCat_spj_GroupID")
                Else
                    pParams.Add("bndNodeAllCat_spj_HydroID_1")
                End If
                pParams.Add("HydroID12_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            If bForGroup Then
                'Add index on GroupID
                Try
                    pParams = New ESRI.ArcGIS.esriSystem.VarArray
                    pParams.Add(tempDBPath & "bndNodeAllCat_spj")
                    pParams.Add("GroupID")
                    pParams.Add("GroupID_Index")
                    pParams.Add("NON_UNIQUE")
                    pParams.Add("ASCENDING")
                    gp.Execute("AddIndex_management", pParams, TrackCancel)
                Catch ex As Exception

                End Try

            End If


            'Add join to bndNodeAllCat_spj_view to get minimum junction elevation
            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_spj and bndNodeAllCat_Stats...")
            ' This attaches each row's per-catchment (or per-group) minimum elevation, so a row
            ' can be compared with the minimum of its own catchment.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_spj_view")
            If bForGroup Then
                pParams.Add("bndNodeAllCat_spj.GroupID")
            Else
                pParams.Add("bndNodeAllCat_spj.HydroID_1")
            End If

            pParams.Add(tempDBPath & "bndNodeAllCat_Stats")
            If bForGroup Then
                pParams.Add("bndNodeAllCat_spj_GroupID")
            Else
                pParams.Add("bndNodeAllCat_spj_HydroID_1")
            End If
            pParams.Add("KEEP_ALL")
            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Select the lowest junction
            If messages IsNot Nothing Then messages.AddMessage("Select junctions with minimum elevation for " & catchmentapLayer.Name & "...")
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_spj_view")
            pParams.Add("NEW_SELECTION")
            ' Example: catchment 37 touches junctions at 101.2, 100.4 and 100.4. Its minimum is
            ' 100.4, so both 100.4 rows are selected if the catchment's ISPITTED is 1; ties are
            ' kept and counted as duplicates later. Rows of catchments whose ISPITTED is not 1 are
            ' not selected.
            pParams.Add("bndNodeAllCat_spj." & junctionApField.Name & "=bndNodeAllCat_Stats.MIN_bndNodeAllCat_spj_" & junctionApField.Name & " AND bndNodeAllCat_spj." & isPittedApField.Name & "= 1")
            gp.Execute("SelectLayerByAttribute_management", pParams, TrackCancel)

            'Remove join
            Try
                ' This drops the area-statistics join from the view. Failure is ignored because
                ' the next step only needs the selection.
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add("bndNodeAllCat_spj_view")
                pParams.Add("bndNodeAllCatArea_Stats")
                gp.Execute("RemoveJoin_Management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Make feature layer from selected junctions
            If messages IsNot Nothing Then messages.AddMessage("Create feature layer for junctions with minimum elevation for " & catchmentapLayer.Name & "...")
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_spj_view")
            ' A layer made from a layer with a selection holds only the selected rows.
            ' bndNodeAllCat_view therefore contains just the lowest-junction rows.
            pParams.Add("bndNodeAllCat_view")
            pParams.Add("")
            gp.Execute("MakeFeatureLayer_management", pParams, TrackCancel)

            'Perform Summary Statistics to get number of catchments assigned to the remaining junctions
            If messages IsNot Nothing Then messages.AddMessage("Performing summary statistics to identify number of catchments associated to each lower junction...")
            ' For each junction HydroID, this counts how many catchments it is a lowest junction
            ' of. The result becomes COUNT_HydroID in bndNodeMinAllCat_Stats.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add(tempDBPath & "bndNodeMinAllCat_Stats")
            pParams.Add("HydroID COUNT")
            pParams.Add("HydroID")
            gp.Execute("Statistics_analysis", pParams, TrackCancel)

            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeMinAllCat_Stats")
                pParams.Add("HydroID")
                pParams.Add("HydroID123_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            ' Join the resulting table with number of catchment to each junction to bndNodeAllCat_view

            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_view and bndNodeMinAllCat_Stats...")
            ' KEEP_ALL keeps all lowest-junction rows while adding that per-junction count.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add("HydroID")
            pParams.Add(tempDBPath & "bndNodeMinAllCat_Stats")
            pParams.Add("HydroID")
            pParams.Add("KEEP_ALL")
            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Copy initially selected catchments
            If messages IsNot Nothing Then messages.AddMessage("Copying initially selected " & catchmentapLayer.Name & "...")
            ' The copy is taken from the caller's input set, so catchment_init holds only the
            ' catchments actually being processed, not the neighbours copied earlier.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add(catchmentGPValue)
            pParams.Add(tempDBPath & "catchment_init")
            pParams.Add("")
            gp.Execute("CopyFeatures_management", pParams, TrackCancel)

            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in catchment_init")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "catchment_init")
                pParams.Add("HydroID")
                pParams.Add("HydroID8_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Join catchment_init to bndNodeAllCat_view to see polygon that has boundary nodes that meet the min elevation criteria
            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_view and catchment_init...")
            ' KEEP_COMMON matches the case field against catchment_init.HydroID and limits the
            ' view to rows whose catchment or group value is among the processed catchments.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            If bForGroup Then
                pParams.Add("bndNodeAllCat_spj.GroupID")
            Else
                pParams.Add("bndNodeAllCat_spj.HydroID_1")
            End If

            pParams.Add(tempDBPath & "catchment_init")
            pParams.Add("HydroID")
            pParams.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Perform Summary Statistics to get junctions that have duplicates
            If messages IsNot Nothing Then messages.AddMessage("Performing summary statistics to identify duplicate lowest junctions...")
            ' Counting TARGET_FID per junction HydroID gives, for each remaining junction, how
            ' many processed-catchment rows it still has. A count above 1 marks a junction shared
            ' by several catchments.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add(tempDBPath & "bndNodeSelCat_Stats")
            pParams.Add("bndNodeAllCat_spj.TARGET_FID COUNT")
            pParams.Add("bndNodeAllCat_spj.HydroID")
            gp.Execute("Statistics_analysis", pParams, TrackCancel)

            'Add index on HydroID
            Try
                If messages IsNot Nothing Then messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeSelCat_Stats")
                pParams.Add("bndNodeAllCat_spj_HydroID")
                pParams.Add("HydroID1234_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Remove Join from bndNodeAllCat_view
            Try
                ' The catchment_init join is dropped before the next join. Its filtering effect is
                ' carried forward by the KEEP_COMMON join on the statistics below.
                If messages IsNot Nothing Then messages.AddMessage("Deleting join for bndNodeAllCat_view")
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add("bndNodeAllCat_view")
                pParams.Add("catchment_init")
                gp.Execute("RemoveJoin_Management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Join bndNodeSelCat_Stats to bndNodeAllCat_view
            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_view_view and bndNodeSelCat_Stats...")
            ' KEEP_COMMON keeps only lowest-junction rows whose junction appears in
            ' bndNodeSelCat_Stats, that is, junctions tied to processed catchments.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add("bndNodeAllCat_spj.HydroID")
            pParams.Add(tempDBPath & "bndNodeSelCat_Stats")
            pParams.Add("bndNodeAllCat_spj_HydroID")
            pParams.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Calculate JIDDRAINID
            If messages IsNot Nothing Then messages.AddMessage("Populating JIDDRAINID field...")
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add("bndNodeAllCat_spj.JIDDRAINID")
            ' This builds the junction/catchment pair key. Example: junction HydroID 512 with
            ' catchment HydroID_1 37 gives "512_37".
            pParams.Add("str(!bndNodeAllCat_spj.HydroID!) + ""_"" + str(!bndNodeAllCat_spj.HydroID_1!)")
            pParams.Add("PYTHON")
            gp.Execute("CalculateField_management", pParams, TrackCancel)

            'Add join
            If messages IsNot Nothing Then messages.AddMessage("Creating join between bndNodeAllCat_spj and bndNodeAllCatArea_Stats...")
            ' Re-attaches per-junction min/max area and touch count, because the layer made from
            ' the selection does not carry the earlier area join.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add("bndNodeAllCat_spj.HydroID")
            pParams.Add(tempDBPath & "bndNodeAllCatArea_Stats")
            pParams.Add("HydroID")
            pParams.Add("KEEP_ALL")
            gp.Execute("AddJoin_Management", pParams, TrackCancel)

            'Dissolve layer (get single junction for each polygon)
            If messages IsNot Nothing Then messages.AddMessage("Dissolving lowest junctions to keep unique junctions...")
            ' Dissolving on the junction HydroID collapses the one-to-many rows into one point per
            ' junction. Each point carries the min and max catchment area, the max lowest-for
            ' count and the max touch count. Dots in the dissolve field become underscores, giving
            ' bndNodeAllCat_spj_HydroID.
            pParams = New ESRI.ArcGIS.esriSystem.VarArray
            pParams.Add("bndNodeAllCat_view")
            pParams.Add(tempDBPath & "bndNodeLowestSingle")
            pParams.Add("bndNodeAllCat_spj.HydroID")
            pParams.Add("bndNodeAllCatArea_Stats.MIN_CATAREA MIN;bndNodeAllCatArea_Stats.MAX_CATAREA MAX;bndNodeMinAllCat_Stats.COUNT_HydroID MAX;bndNodeAllCatArea_Stats.COUNT_HydroID MAX")
            pParams.Add("SINGLE_PART")
            gp.Execute("Dissolve_management", pParams, TrackCancel)

            'Add index on bndNodeAllCat_spj_HydroID
            Try
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add(tempDBPath & "bndNodeLowestSingle")
                pParams.Add("bndNodeAllCat_spj_HydroID")
                pParams.Add("bndspjHydroID_Index")
                pParams.Add("NON_UNIQUE")
                pParams.Add("ASCENDING")
                gp.Execute("AddIndex_management", pParams, TrackCancel)
            Catch ex As Exception

            End Try

            'Delete boundary junction nodes view
            Try
                ' Early view deletion, each in its own Try. The Finally block deletes them again,
                ' and a view that no longer exists there only raises an ignored error.
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add("bndNodeAll_View")
                gp.Execute("Delete_management", pParams, Nothing)
            Catch ex As Exception

            End Try

            'Delete boundary junction nodes intersecting catchment view
            Try
                pParams = New ESRI.ArcGIS.esriSystem.VarArray
                pParams.Add("bndNodeAllCat_spj_view")
                gp.Execute("Delete_management", pParams, Nothing)
            Catch ex As Exception

            End Try

            ' Finally still runs after this return and deletes the remaining views.
            Return True
        Catch ex As Exception
            ' Any tool failure surfaces as an exception, whose full text goes to the caller
            ' through exMessage. Intermediate outputs already written to tempDBPath remain there.
            exMessage = ex.ToString
            Return False
        Finally
            ' Delete the views made above, so later calls can make them again.
            If gp IsNot Nothing AndAlso catchmentapLayer IsNot Nothing Then
                ' The list covers every view name created above, including the neighbour-branch
                ' view, which may not exist. Each delete has its own Try so one missing view does
                ' not stop the rest.
                For Each viewName As String In New String() {"bndNodeAllCat_view", "bndNodeAllCat_spj_view", "bndNodeAllIntCat_View", "bndNodeAll_View", catchmentapLayer.Name & "_Layer"}
                    Try
                        pParams = New ESRI.ArcGIS.esriSystem.VarArray
                        pParams.Add(viewName)
                        gp.Execute("Delete_management", pParams, Nothing)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End Try

    End Function
#End Region

End Class
