' Finds group basins that hold more than one terminal catchment and works out, through a chain of
' ArcGIS geoprocessing tools, which of those catchments should stop being terminal.
' RemoveDuplicateTerminalSinksfromGroupBasin copies the affected catchments into a scratch
' geodatabase and marks the ones touching the lowest boundary node of each group. It then runs
' SelectUpstreamCatchmentsUsingPrefNodeLink on that copy and compares each copied catchment's
' GroupID with a snapshot taken before the call. Catchments still flagged terminal get ISTERMINAL
' = -1 in the source class, and non-preferred HydroEdges matching the connecting boundary drainage
' lines are set preferred. Steps find each other's layers and datasets only by name strings, so
' they must run in the order written.
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' Removes the Duplicate Terminal Sinks in a Group Basin.
    ''' </summary>
    ''' <param name="apLayers"></param>
    ''' <param name="updatedEdgeCount"></param>
    ''' <param name="debug"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="messages"></param>
    ''' <returns></returns>
    Public Shared Function RemoveDuplicateTerminalSinksfromGroupBasin(ByVal apLayers As ApFramework.ApLayers, ByRef updatedEdgeCount As Integer, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        ' Holds the return value: the success text, the exception text, or still Nothing when an
        ' early Exit Try finds nothing to update.
        Dim strMsg As String = Nothing
        Dim pGeoprocessor As IGeoProcessor = Nothing
        Dim pGPUtil2 As IGPUtilities2 = Nothing
        ' Keep the geoprocessor's own settings so the Finally block can put them back after they
        ' are overridden below.
        Dim bAddOutputsToMap As Boolean = False
        Dim bOverwriteOutput As Boolean = False
        ' Scratch workspace that receives every intermediate dataset; the Finally block releases
        ' it.
        Dim pWS As IWorkspace = Nothing
        Dim bWSExist As Boolean = False



        '-------------------------------------------------------------------
        ' Define Units (we have 1 for now )
        '-------------------------------------------------------------------
        Dim strDistanceUnit As String = "Feet"
        '-------------------------------------------------------------------
        ' Check that the input layers exist (were passed on)
        '-------------------------------------------------------------------
        Dim apGroupBasin As ApLayer
        ' The variables ending in Index hold ApField objects, not integers; the code reads only
        ' their Name to build where clauses and field arguments.
        Dim pGroupBasinFLayer As IFeatureLayer
        Dim pGroupBasinFClass As IFeatureClass
        Dim intGroupBasinNbTerminalSinksField As ApField

        Dim apCatchment As ApLayer
        Dim pCatchmentFLayer As IFeatureLayer
        Dim pCatchmentFClass As IFeatureClass
        Dim intCatchmentHIDIndex As ApField
        Dim intCatchmentIsTerminalIndex As ApField

        Dim apBoundaryDrainageLine As ApLayer
        Dim pBoundaryDrainageLineFLayer As IFeatureLayer
        Dim pBoundaryDrainageLineFClass As IFeatureClass

        Dim apDrainConn As ApLayer
        Dim pDrainConnTable As ITable

        Dim apHydroEdge As ApLayer
        Dim pHydroEdgeFLayer As IFeatureLayer
        Dim pHydroEdgeFClass As IFeatureClass
        Dim intHydroEdgeDrainIDIndex As ApField
        Dim intHydroEdgeIsPreferredIndex As ApField
        Dim intHydroftypeIndex As ApField
        Dim intHydroFlowDirIndex As ApField

        Dim apHydroJunction As ApLayer
        Dim pHydroJunctionFLayer As IFeatureLayer
        Dim pHydroJunctionFClass As IFeatureClass
        Dim intHydroJunctionIsftypeIndex As ApField
        Dim intHydroJunctionElevationIndex As ApField

        Dim apTerminalSink As ApLayer
        Dim pTerminalSinkPointFLayer As IFeatureLayer
        Dim pTerminalSinkPointFClass As IFeatureClass

        Dim apPrefLink As ApLayer

        '---------------------------------------------------
        '   local parameeters
        '---------------------------------------------------
        Dim dSnap As Double

        ' Every way out of this block, including the two early Exit Try branches, passes through
        ' Finally, which restores the geoprocessor settings and releases the workspace.
        Try

            '--------------------------------
            ' debug messages
            '--------------------------------

            If Not messages Is Nothing Then
                ' messages may be Nothing, so every message in this method is guarded the same
                ' way.
                messages.AddMessage("Removing Duplicate Terminal Sinks from Group Basin...")
            End If

            '--------------------------------
            ' Initialize Environment
            '--------------------------------

            pGPUtil2 = New GPUtilities

            '---------------------------------------
            ' get the feature layers
            '---------------------------------------
            apGroupBasin = apLayers.GetApLayerByTagName("GroupBasin")
            ' For each input, the layer is found by tag, cast to a feature layer, and its field
            ' indexes are refreshed against the feature class before any field is looked up by
            ' tag.
            pGroupBasinFLayer = CType(apGroupBasin.pLayer, IFeatureLayer)
            pGroupBasinFClass = pGroupBasinFLayer.FeatureClass
            apGroupBasin.Fields.UpdateFieldsIndex(pGroupBasinFClass)
            ' The name of this field builds the "> 1" filter that picks out group basins holding
            ' duplicate terminal sinks.
            intGroupBasinNbTerminalSinksField = apGroupBasin.Fields.GetApFieldByTagName("nbTerminalSinks")

            apCatchment = apLayers.GetApLayerByTagName("Catchment")
            pCatchmentFLayer = CType(apCatchment.pLayer, IFeatureLayer)
            pCatchmentFClass = pCatchmentFLayer.FeatureClass
            apCatchment.Fields.UpdateFieldsIndex(pCatchmentFClass)
            intCatchmentHIDIndex = apCatchment.Fields.GetApFieldByTagName("HYDROID")
            intCatchmentIsTerminalIndex = apCatchment.Fields.GetApFieldByTagName("ISTERMINAL")

            apBoundaryDrainageLine = apLayers.GetApLayerByTagName("BoundaryDrainageLine")
            pBoundaryDrainageLineFLayer = CType(apBoundaryDrainageLine.pLayer, IFeatureLayer)
            pBoundaryDrainageLineFClass = pBoundaryDrainageLineFLayer.FeatureClass
            apBoundaryDrainageLine.Fields.UpdateFieldsIndex(pBoundaryDrainageLineFClass)

            apDrainConn = apLayers.GetApLayerByTagName("DrainConn")
            ' DrainConn is a table, not a feature layer, so its ITable is read directly instead of
            ' going through a layer cast.
            pDrainConnTable = apDrainConn.pTable
            apDrainConn.Fields.UpdateFieldsIndex(pDrainConnTable)

            apHydroEdge = apLayers.GetApLayerByTagName("HydroEdge")
            pHydroEdgeFLayer = CType(apHydroEdge.pLayer, IFeatureLayer)
            pHydroEdgeFClass = pHydroEdgeFLayer.FeatureClass
            apHydroEdge.Fields.UpdateFieldsIndex(pHydroEdgeFClass)
            intHydroEdgeDrainIDIndex = apHydroEdge.Fields.GetApFieldByTagName("DRAINID")
            intHydroEdgeIsPreferredIndex = apHydroEdge.Fields.GetApFieldByTagName("ISPREFERRED")
            intHydroftypeIndex = apHydroEdge.Fields.GetApFieldByTagName("FTYPE")
            intHydroFlowDirIndex = apHydroEdge.Fields.GetApFieldByTagName("FLOWDIR")

            apHydroJunction = apLayers.GetApLayerByTagName("HydroJunction")
            pHydroJunctionFLayer = CType(apHydroJunction.pLayer, IFeatureLayer)
            pHydroJunctionFClass = pHydroJunctionFLayer.FeatureClass
            apHydroJunction.Fields.UpdateFieldsIndex(pHydroJunctionFClass)
            ' FTYPE builds the 'Boundary Node' filter, and ELEV drives the minimum-elevation
            ' statistics and the equality selections further down.
            intHydroJunctionIsftypeIndex = apHydroJunction.Fields.GetApFieldByTagName("FTYPE")
            intHydroJunctionElevationIndex = apHydroJunction.Fields.GetApFieldByTagName("ELEV")

            apTerminalSink = apLayers.GetApLayerByTagName("SinkPoint")
            pTerminalSinkPointFLayer = CType(apTerminalSink.pLayer, IFeatureLayer)
            pTerminalSinkPointFClass = pTerminalSinkPointFLayer.FeatureClass
            apTerminalSink.Fields.UpdateFieldsIndex(pTerminalSinkPointFClass)
            apTerminalSink.Fields.GetApFieldByTagName("HYDROID")
            apTerminalSink.Fields.GetApFieldByTagName("ISTERMINAL")

            apPrefLink = apLayers.GetApLayerByTagName("PreferentialLink")

            '-----------------------------------------
            ' GET MEAN CELL SIZE
            '-----------------------------------------
            Dim pRaster As IRaster
            Dim pDemLayer As IRasterLayer
            ' The DEM raster is read only for its cell size.
            pDemLayer = CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer)

            pRaster = pDemLayer.Raster
            ' Search distance for the spatial joins and location selections: mean cell size
            ' divided by 100. For example, a mean cell size of 30 gives 0.3, passed as "0.3 Feet";
            ' the unit text is always Feet.
            dSnap = RasterHelper.GetMeanCellSize(pRaster, exMessage) / 100

            pGeoprocessor = New GeoProcessor
            bAddOutputsToMap = pGeoprocessor.AddOutputsToMap
            bOverwriteOutput = pGeoprocessor.OverwriteOutput
            ' Intermediate layers stay off the map. Overwrite is on because every scratch output
            ' uses a fixed name, so outputs from an earlier run would otherwise block this one.
            pGeoprocessor.AddOutputsToMap = False
            pGeoprocessor.OverwriteOutput = True

            Dim pApUtils As ApUtilsGen = New ApUtilsGen
            Dim scratchworkspace As String = RasterHelper.GetTempRasterWorkspace("")
            Dim scratchfolder As String = "AHTempPath"
            ' The returned workspace is the geodatabase whose path prefixes all scratch datasets
            ' below.
            pWS = pApUtils.Try2OpenOrCreateFileGDB(scratchworkspace, scratchfolder, 0, bWSExist, Nothing, True)

            Dim toolpath As String
            toolpath = pWS.PathName
            ' toolpath is the workspace path with exactly one trailing backslash; later steps use
            ' either toolpath or pWS.PathName & "\" for the same geodatabase.
            If Not toolpath.EndsWith("\") Then toolpath = toolpath & "\"
            '-----------------------------------------------------
            '   MAKE FEATURE LAYER FOR DUPLICATE GROUP BASINS 
            '-----------------------------------------------------

            Dim pParams As IVariantArray = New VarArray
            ' MakeFeatureLayer takes input data, output layer name and where clause; the layer
            ' name is the handle later tools use to reach it.
            pParams.Add(apGroupBasin.FullDataPathFC)
            pParams.Add(apGroupBasin.Name & "_duplicate")
            ' For example, a basin with nbTerminalSinks = 2 is kept, and one with 1 is left out.
            pParams.Add(intGroupBasinNbTerminalSinksField.Name & " > 1")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apGroupBasin.Name & "_duplicate")
            Dim result As IGeoProcessorResult
            result = pGeoprocessor.Execute("GetCount_management", pParams, trackcancel)
            ' GetCount returns its count as text. IsNumeric guards the late-bound numeric
            ' comparison below, so "0" or non-numeric text falls into the Else branch.
            s = result.GetOutput(0).GetAsText

            If IsNumeric(s) AndAlso s > 0 Then
                If Not messages Is Nothing Then
                    messages.AddMessage(s & " group basin(s) with duplicate terminal catchments found.")
                End If

            Else

                ' When no group basin qualifies, the method ends with nothing written,
                ' updatedEdgeCount unchanged and a return value of Nothing.
                If Not messages Is Nothing Then
                    messages.AddMessage("There are no duplicate terminal catchments in any of the group basins. No updates are required.")

                End If
                ' Leaves through Finally without reaching any step that writes data.
                Exit Try

            End If

            '-----------------------------------------------------
            '   Create view of catchments for duplicate group basin
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.FullDataPathFC)
            pParams.Add(apCatchment.Name & "_view")
            ' The empty where clause keeps all catchments. This layer sits on the source class,
            ' and step 8 writes ISTERMINAL through it.
            pParams.Add("")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            '-----------------------------------------------------
            '   Create view of catchments for duplicate group basin
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_view")
            pParams.Add("WITHIN")
            pParams.Add(apGroupBasin.Name & "_duplicate")
            pParams.Add("")
            ' WITHIN keeps only catchments lying inside a duplicate group basin; NEW_SELECTION
            ' replaces any earlier selection on the layer.
            pParams.Add("NEW_SELECTION")

            pGeoprocessor.Execute("SelectLayerByLocation_management", pParams, trackcancel)

            '-----------------------------------------------------
            ' 1.1: copy features for duplicate group basin into a gdb
            '-----------------------------------------------------

            'to catchment_copy
            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_view")
            pParams.Add(pWS.PathName & "\" & apCatchment.Name & "_copy")

            ' CopyFeatures copies only the selected features of a layer, so the copy holds just
            ' catchments in duplicate basins. Every edit until step 8 touches this copy, not the
            ' source.
            pGeoprocessor.Execute("CopyFeatures_management", pParams, trackcancel)

            '-----------------------------------------------------
            '   1. create initial group ID field on new layer 
            '-----------------------------------------------------
            Call GDBHelper.AddFieldToObjectClass(pWS.PathName & "\" & apCatchment.Name & "_copy", "GroupIDInit", "Long", exMessage, False)

            '-----------------------------------------------------
            '   create terminal sub catchment feature layer
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(pWS.PathName & "\" & apCatchment.Name & "_copy")
            pParams.Add(apCatchment.Name & "_duplterminal")
            ' Layer of the copy's terminal catchments; it is both counted next and edited in step
            ' 5.3.
            pParams.Add(intCatchmentIsTerminalIndex.Name & " = 1")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_duplterminal")
            Dim result2 As IGeoProcessorResult
            result2 = pGeoprocessor.Execute("GetCount_management", pParams, trackcancel)

            ' Reuses s for the second count; the same numeric guard applies.
            s = result2.GetOutput(0).GetAsText

            If IsNumeric(s) AndAlso s > 0 Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Duplicate terminal catchments found.")
                End If

            Else
                If Not messages Is Nothing Then
                    messages.AddMessage("There are no duplicate terminal catchments. No updates are required.")

                End If
                ' Second early exit, again leaving through Finally with no edits made.
                Exit Try

            End If

            '---------------------------------------------------------------
            '   Update GroupID of new duplicate group basin that you made 
            '---------------------------------------------------------------

            '-----------------------------------------------------
            '   calculate Initial group ID 
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(pWS.PathName & "\" & apCatchment.Name & "_copy")
            pParams.Add("GroupIDInit")
            ' No layer or selection is involved, so every copied row gets GroupIDInit = GroupID.
            ' This snapshot is later compared with GroupID after the upstream selection call.
            pParams.Add("!GroupID!")
            pParams.Add("PYTHON")

            pGeoprocessor.Execute("CalculateField_management", pParams, trackcancel)

            '-----------------------------------------------------
            '   Create view boundary node
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(apHydroJunction.FullDataPathFC)
            pParams.Add(apHydroJunction.Name & "_bnd")
            ' Only junctions whose FTYPE is 'Boundary Node' take part in the elevation search.
            pParams.Add(intHydroJunctionIsftypeIndex.Name & "='Boundary Node'")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            '-----------------------------------------------------
            '   2. create boundary node for-group-basin duplicate view
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(apHydroJunction.Name & "_bnd")
            pParams.Add(apCatchment.Name & "_duplterminal")
            pParams.Add(toolpath & "jnduptermcat_spj")
            pParams.Add("JOIN_ONE_TO_MANY")
            pParams.Add("KEEP_COMMON")
            pParams.Add("")
            pParams.Add("INTERSECT")
            ' One output row for each pair of boundary node and terminal catchment within dSnap;
            ' KEEP_COMMON drops nodes touching none. Catchment fields whose names clash get a
            ' numeric suffix, which the later HydroID_1 and HYDROID_12 references rely on.
            pParams.Add(dSnap & " " & strDistanceUnit)

            pGeoprocessor.Execute("SpatialJoin_analysis", pParams, trackcancel)

            '-----------------------------------------------------
            '   3. Calculate the statistics layer (mininmum elevation boundary node)
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(toolpath & "jnduptermcat_spj")
            pParams.Add(toolpath & "jnduptermcat_Stats")
            pParams.Add(intHydroJunctionElevationIndex.Name & " " & "MIN")
            ' Minimum ELEV per GroupID of the joined rows; the output field is MIN_ followed by
            ' the elevation field name. For example, a group with nodes at 102.4, 98.1 and 98.1
            ' gets 98.1.
            pParams.Add("GroupID")

            pGeoprocessor.Execute("Statistics_analysis", pParams, trackcancel)

            '-----------------------------------------------------
            '   Join statistics and boundary node
            '-------------------------

            pParams = New VarArray
            pParams.Add(toolpath & "jnduptermcat_spj")
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("GROUPID")
            pParams.Add(toolpath & "jnduptermcat_Stats")
            pParams.Add("GROUPID")
            pParams.Add("KEEP_ALL")

            ' Joins each node row to its group's minimum. KEEP_ALL keeps unmatched rows, and
            ' joined fields must then be qualified by table name, as in the next where clause.
            pGeoprocessor.Execute("AddJoin_Management", pParams, trackcancel)

            '-----------------------------------------------------
            '4.1.  Calculate minimum elevation on joined edges
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("NEW_SELECTION")
            ' Selects the nodes lying at their group's minimum elevation. Ties keep every tied
            ' row, so in the example above both 98.1 nodes stay.
            pParams.Add("jnduptermcat_spj." & intHydroJunctionElevationIndex.Name & "= jnduptermcat_Stats.MIN_" & intHydroJunctionElevationIndex.Name)

            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)

            '-------------------------------------------------------------------
            ' 4.2  remove join
            '-------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("jnduptermcat_Stats")

            ' The join is removed before copying so the output has only the spatial-join schema;
            ' this call passes no cancel tracker.
            pGeoprocessor.Execute("RemoveJoin_management", pParams, Nothing)

            '-------------------------------------------------------------------
            ' copy feature - jnduptermcat_minelev
            '-------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add(pWS.PathName & "\jnduptermcat_minelev")

            ' Copies the selection only: the lowest boundary node or nodes of each group, each
            ' carrying its terminal catchment's HydroID_1.
            pGeoprocessor.Execute("CopyFeatures_management", pParams, trackcancel)

            '-------------------------------------------------------------------
            '5. Join bnd view with duplicates catchment view
            '-------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_duplterminal")
            pParams.Add("HydroID")
            pParams.Add(pWS.PathName & "\jnduptermcat_minelev")
            pParams.Add("HydroID_1")
            pParams.Add("KEEP_ALL")

            ' Links each terminal catchment to any lowest node it owns, matching catchment HydroID
            ' to the joined HydroID_1.
            pGeoprocessor.Execute("AddJoin_Management", pParams, trackcancel)

            '------------------------------------------------------------------------------------------
            ', 5.1.  Then select those catchments in the new catchment_duplterminal layer that are adjacent to the jnduptermcat_minelev
            '------------------------------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_duplterminal")
            pParams.Add("NEW_SELECTION")
            ' The catchment side is qualified by the copy's dataset name, for example
            ' Catchment_copy.HydroID. Catchments with no lowest node get null join values and are
            ' not selected.
            pParams.Add("jnduptermcat_minelev.HydroID_1 = " & apCatchment.Name & "_copy.HydroID")
            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)
            '------------------------------------------------------------------------------------------
            ' 5.2.  Remove duplicate and join 
            '------------------------------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_duplterminal")
            pParams.Add("jnduptermcat_minelev")

            ' The join must be gone before the calculation so ISTERMINAL resolves to the catchment
            ' field alone.
            pGeoprocessor.Execute("RemoveJoin_management", pParams, Nothing)

            '------------------------------------------------------------------------------------------
            '5.3.  then change those terminal subcatchment attributes to act as intermediate
            '-----------------------------------------------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_duplterminal")
            pParams.Add(intCatchmentIsTerminalIndex.Name) 'ISTERMINAL
            pParams.Add("2")
            pParams.Add("PYTHON")

            ' CalculateField on a layer with a selection changes only the selected rows. Terminal
            ' catchments that own their group's lowest boundary node become 2, and the others keep
            ' 1.
            pGeoprocessor.Execute("CalculateField_management", pParams, trackcancel)

            '---------------------------------------------------
            '   6. Get all terminal catchment
            '---------------------------------------------------

            pParams = New VarArray
            pParams.Add(pWS.PathName & "\" & apCatchment.Name & "_copy")
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add("")

            ' Fresh layer on the whole copy with no definition query, so the selections below can
            ' range over all copied catchments.
            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add("NEW_SELECTION")
            ' Selects the catchments still flagged terminal after step 5.3.
            pParams.Add(intCatchmentIsTerminalIndex.Name & "=1") 'ISTERMINAL

            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)

            '---------------------------------------------------
            ' 7. Loop through terminalsink
            '---------------------------------------------------

            Dim desiredCatchmentAllLayers As ApLayers = New ApLayers
            ' Builds a layer collection equal to apLayers except for the Catchment entry, which is
            ' replaced by a layer on the scratch copy so the upstream routine reads the copy and
            ' not the source.
            For Each lyr As ApLayer In apLayers.Values

                If lyr.TagName = "Catchment" Then
                    Dim desiredCatchmentLayer As ApLayer = apLayers.Create("Catchment", True)
                    ' Name, alias and location point the new entry at the scratch copy.
                    desiredCatchmentLayer.Name = apCatchment.Name & "_copy"
                    desiredCatchmentLayer.AliasName = apCatchment.Name & "_copy"
                    desiredCatchmentLayer.TargetLocation = pWS.PathName
                    Dim testFClass As IFeatureClass
                    testFClass = pGPUtil2.OpenFeatureClassFromString(pWS.PathName & "\" & apCatchment.Name & "_copy")
                    Dim testFLayer As IFeatureLayer
                    testFLayer = New FeatureLayer
                    testFLayer.FeatureClass = testFClass
                    Dim selQFilter As IQueryFilter = New QueryFilter
                    selQFilter.WhereClause = intCatchmentIsTerminalIndex.Name & "=1"
                    Dim selSet As ISelectionSet
                    ' ID-set selection of ISTERMINAL = 1 on the copy, matching the selection just
                    ' made on the _copy_selview layer.
                    selSet = testFClass.Select(selQFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                    Dim pFeatureSelection As IFeatureSelection = CType(testFLayer, IFeatureSelection)
                    pFeatureSelection.SelectionSet = selSet
                    ' Notifies the layer that its selection set was replaced.
                    pFeatureSelection.SelectionChanged()
                    desiredCatchmentLayer.pLayer = testFLayer
                    ' Reuses the original catchment field definitions; the copy has the same
                    ' fields plus GroupIDInit.
                    desiredCatchmentLayer.Fields = lyr.Fields
                    ' Entries are keyed by tag name, so the replacement takes the place that the
                    ' source Catchment layer would have had.
                    desiredCatchmentAllLayers.Add(desiredCatchmentLayer, desiredCatchmentLayer.TagName)

                Else
                    ' Every other layer passes through unchanged.
                    desiredCatchmentAllLayers.Add(lyr, lyr.TagName)
                End If

            Next

            ' Gets the substituted collection and the name of the selection layer on the copy; its
            ' return value is not used. After this call GroupID is compared with the GroupIDInit
            ' snapshot.
            SelectUpstreamCatchmentsUsingPrefNodeLink(desiredCatchmentAllLayers, apCatchment.Name & "_copy_selview", 0, Nothing, messages, exMessage, True)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add("NEW_SELECTION")
            pParams.Add(intCatchmentIsTerminalIndex.Name & "=1") 'ISTERMINAL

            ' Re-selects the copied catchments still flagged terminal after the upstream call.
            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add(apCatchment.Name & "_wrongdupl")
            pParams.Add("")

            ' MakeFeatureLayer on a layer with a selection keeps only the selected features, so
            ' _wrongdupl holds the copied catchments that are still terminal at this point.
            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add("NEW_SELECTION")
            ' Catchments whose GroupID still equals the value copied into GroupIDInit before the
            ' upstream call.
            pParams.Add("GroupID=GroupIDInit")

            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_copy_selview")
            pParams.Add(apCatchment.Name & "_termgroup")
            pParams.Add("")

            ' _termgroup holds those unchanged-group catchments, built from the selection just
            ' made.
            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("INTERSECT")
            pParams.Add(apCatchment.Name & "_wrongdupl")
            pParams.Add(dSnap & " " & strDistanceUnit)
            pParams.Add("NEW_SELECTION")

            ' Selects first-join boundary nodes lying within dSnap of a catchment in _wrongdupl.
            pGeoprocessor.Execute("SelectLayerByLocation_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add("INTERSECT")
            pParams.Add(apCatchment.Name & "_termgroup")
            pParams.Add(dSnap & " " & strDistanceUnit)
            pParams.Add("SUBSET_SELECTION")

            ' SUBSET_SELECTION narrows this to the nodes that also touch a _termgroup catchment,
            ' which are the nodes on the border between the two sets.
            pGeoprocessor.Execute("SelectLayerByLocation_management", pParams, trackcancel)

            ' Copy Features

            pParams = New VarArray
            pParams.Add("jnduptermcat_spj_view")
            pParams.Add(pWS.PathName & "\jndupfinal")

            ' Copies only these border nodes for a second minimum-elevation pass.
            pGeoprocessor.Execute("CopyFeatures_management", pParams, trackcancel)

            '7.1
            pParams = New VarArray
            pParams.Add(pWS.PathName & "\jndupfinal")
            pParams.Add(toolpath & "jndupfinal_Stats")
            pParams.Add(intHydroJunctionElevationIndex.Name & " " & "MIN")
            pParams.Add("GroupID")

            ' Repeats the per-GroupID minimum of steps 3 and 4 on the reduced node set.
            pGeoprocessor.Execute("Statistics_analysis", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(pWS.PathName & "\jndupfinal")
            pParams.Add("jndupfinal_view")
            pParams.Add("")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add("jndupfinal_view")
            pParams.Add("GROUPID")
            pParams.Add(toolpath & "jndupfinal_Stats")
            pParams.Add("GROUPID")
            pParams.Add("KEEP_ALL")

            pGeoprocessor.Execute("AddJoin_Management", pParams, trackcancel)
            '------------
            pParams = New VarArray
            pParams.Add("jndupfinal_view")
            pParams.Add("NEW_SELECTION")
            ' Keeps the border nodes at their group's minimum; ties again keep every tied row.
            pParams.Add("jndupfinal." & intHydroJunctionElevationIndex.Name & "= jndupfinal_Stats.MIN_" & intHydroJunctionElevationIndex.Name)

            pGeoprocessor.Execute("SelectLayerByAttribute_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add("jndupfinal_view")
            pParams.Add("jndupfinal_Stats")

            ' The join is removed before copying so only the node fields are written out.
            pGeoprocessor.Execute("RemoveJoin_management", pParams, Nothing)

            pParams = New VarArray
            pParams.Add("jndupfinal_view")
            pParams.Add(pWS.PathName & "\jndupfinal_minelev")

            pGeoprocessor.Execute("CopyFeatures_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(pWS.PathName & "\jndupfinal_minelev")
            pParams.Add(apCatchment.Name & "_termgroup")
            pParams.Add(toolpath & "jndupfincat_spj")
            pParams.Add("JOIN_ONE_TO_MANY")
            pParams.Add("KEEP_COMMON")
            pParams.Add("")
            pParams.Add("INTERSECT")
            pParams.Add(dSnap & " " & strDistanceUnit)

            ' Pairs each lowest border node with the _termgroup catchments it touches. Each row
            ' then carries the first-join catchment as HYDROID_1 and the _termgroup catchment as
            ' HYDROID_12.
            pGeoprocessor.Execute("SpatialJoin_analysis", pParams, trackcancel)

            '-----------------------------------------------------
            '8. Finally select all this catchment and change it back to catchments
            '-----------------------------------------------------

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_view")
            pParams.Add("ARE_IDENTICAL_TO")
            pParams.Add(apCatchment.Name & "_wrongdupl")
            pParams.Add("")
            pParams.Add("NEW_SELECTION")

            ' The _view layer sits on the source catchment class. ARE_IDENTICAL_TO matches source
            ' catchments to the copied ones in _wrongdupl by geometry, and NEW_SELECTION drops the
            ' earlier WITHIN selection.
            pGeoprocessor.Execute("SelectLayerByLocation_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apCatchment.Name & "_view")
            pParams.Add(intCatchmentIsTerminalIndex.Name) 'ISTERMINAL
            pParams.Add("-1")
            pParams.Add("PYTHON")

            ' Writes ISTERMINAL = -1 to the selected source catchments; this is the first edit to
            ' source data.
            pGeoprocessor.Execute("CalculateField_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apDrainConn.FullDataPathFC)
            pParams.Add(apDrainConn.Name & "_intbnd_view")
            ' Keeps boundary connections whose two sides are both real features, so no feature ID
            ' is -1.
            pParams.Add("FEATUREID1 <> -1" & " AND " & "FEATUREID2 <> -1" & " AND " & "CONNECTTYPE='Boundary'")

            pGeoprocessor.Execute("MakeTableView_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apDrainConn.Name & "_intbnd_view")
            pParams.Add(toolpath & apDrainConn.Name & "_intbnd")

            ' Copies the rows into the scratch geodatabase so the query table below can combine
            ' them with jndupfincat_spj from the same workspace.
            pGeoprocessor.Execute("CopyRows_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(toolpath & "jndupfincat_spj" & ";" & toolpath & apDrainConn.Name & "_intbnd")
            pParams.Add(apDrainConn.Name & "_querytable")
            pParams.Add("USE_KEY_FIELDS")
            pParams.Add("")
            pParams.Add("")
            ' Matches a connection whichever way round its two IDs are stored. For example,
            ' FEATUREID1 = 12 and FEATUREID2 = 40 match a row with HYDROID_1 = 40 and HYDROID_12 =
            ' 12.
            pParams.Add("(" & apDrainConn.Name & "_intbnd.FEATUREID1 = jndupfincat_spj.HYDROID_1" & " AND " & apDrainConn.Name & "_intbnd.FEATUREID2 = jndupfincat_spj.HYDROID_12" & ")" & " OR " & "(" & apDrainConn.Name & "_intbnd.FEATUREID1 = jndupfincat_spj.HYDROID_12" & " AND " & apDrainConn.Name & "_intbnd.FEATUREID2 = jndupfincat_spj.HYDROID_1" & ")")

            ' This query table call passes no cancel tracker.
            pGeoprocessor.Execute("MakeQueryTable_management", pParams, Nothing)

            pParams = New VarArray
            pParams.Add(apBoundaryDrainageLine.FullDataPathFC)
            pParams.Add(apBoundaryDrainageLine.Name & "_view")
            pParams.Add("")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apBoundaryDrainageLine.Name & "_view")
            pParams.Add("LINKID")
            pParams.Add(apDrainConn.Name & "_querytable")
            pParams.Add("FEATUREID")
            pParams.Add("KEEP_COMMON")

            ' KEEP_COMMON limits the boundary drainage line layer to lines whose LINKID appears as
            ' FEATUREID in the query table.
            pGeoprocessor.Execute("AddJoin_Management", pParams, trackcancel)

            '-----------------------------------------
            ' IMPORTANT: Change edge back as preferred
            '-------------------------------------------------

            pParams = New VarArray
            pParams.Add(apHydroEdge.FullDataPathFC)
            pParams.Add(apHydroEdge.Name & "_view")
            ' Only edges not yet preferred are considered, so already-preferred edges are neither
            ' counted nor recalculated.
            pParams.Add("ISPREFERRED = 0 OR ISPREFERRED IS NULL")

            pGeoprocessor.Execute("MakeFeatureLayer_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apHydroEdge.Name & "_view")
            pParams.Add("ARE_IDENTICAL_TO")
            pParams.Add(apBoundaryDrainageLine.Name & "_view")
            pParams.Add("")
            pParams.Add("NEW_SELECTION")

            ' Selects the non-preferred edges whose geometry is identical to one of the joined
            ' boundary drainage lines.
            pGeoprocessor.Execute("SelectLayerByLocation_management", pParams, trackcancel)

            pParams = New VarArray
            pParams.Add(apHydroEdge.Name & "_view")

            Dim result3 As IGeoProcessorResult
            result3 = pGeoprocessor.Execute("GetCount_management", pParams, trackcancel)

            s = result3.GetOutput(0).GetAsText

            '-----------------------------------------------------

            If IsNumeric(s) AndAlso s > 0 Then

                ' When nothing matches, this line is skipped, so updatedEdgeCount keeps whatever
                ' the caller passed in, and the message below reports that value.
                updatedEdgeCount = CInt(s)

                pParams = New VarArray
                pParams.Add(apHydroEdge.Name & "_view")
                pParams.Add(intHydroEdgeIsPreferredIndex.Name)
                pParams.Add("1")
                pParams.Add("PYTHON")

                ' Only the selected edges are set preferred, because the calculation runs on a
                ' layer with a selection.
                pGeoprocessor.Execute("CalculateField_management", pParams, trackcancel)

            End If

            If Not messages Is Nothing Then
                messages.AddMessage(updatedEdgeCount & " edge(s) updated and set as preferred.")
            End If

            ' Reached only when every step ran without an exception.
            strMsg = "Remove Duplicate Terminal Sinks from Group Basin completed successfully!"

        Catch ex As System.Exception
            If Not pGPUtil2 Is Nothing Then
                ' On any error, the edit session held by the GP utilities is cleaned up before the
                ' error is reported.
                pGPUtil2.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            ' The full exception text goes both to exMessage and to the return value.
            strMsg = ex.ToString
        Finally
            If Not pGeoprocessor Is Nothing Then
                ' Puts back the caller's add-to-map and overwrite settings, whether the method
                ' succeeded, failed or exited early.
                pGeoprocessor.AddOutputsToMap = bAddOutputsToMap
                pGeoprocessor.OverwriteOutput = bOverwriteOutput
            End If
            If Not pWS Is Nothing Then
                ' Releases the COM workspace so the scratch geodatabase is not held open after the
                ' call.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If


            Application.DoEvents()

            ' Forces collection and finalization so leftover COM wrappers from the geoprocessing
            ' calls are released before returning.
            GC.Collect()
            GC.WaitForPendingFinalizers()


        End Try

        ' Returns the success text, the exception text, or Nothing after an early exit.
        RemoveDuplicateTerminalSinksfromGroupBasin = strMsg

    End Function
End Class
