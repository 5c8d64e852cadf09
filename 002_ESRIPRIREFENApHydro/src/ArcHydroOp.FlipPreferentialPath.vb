' Flips the direction of the currently selected preferential links, then brings the hydro edges
' lying within them into line, all through a chain of ArcGIS geoprocessing tools run on named
' layers. The shared function finds its layers and fields through the ApLayers framework and makes
' a scratch file geodatabase for intermediate tables. It then flips the link geometry, swaps the
' from/to attributes using a copy taken before the swap, and toggles the flipped flag. Next it
' spatially joins contained edges to their links, counts them per link HydroID and DrainID pair,
' and swaps edge flow direction, settling duplicates by the minimum edge HydroID. Each tool call
' refers to layer names made by earlier calls, so the order of calls must be kept; the Finally
' block restores the geoprocessor settings.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections

Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoanalyst
Imports System.Runtime.CompilerServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConstants
Imports ESRI.PRIREFEN.ApFramework.ApUtils
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Returns an empty string when no link is selected, a fixed success text when every step
    ''' finishes, or the exception text (also copied into exMessage) on failure. prefpathGPvalue is
    ''' the geoprocessing input for the link layer that the first MakeFeatureLayer reads. Every
    ''' progress message is guarded by a null check on messages, so callers may pass Nothing.
    ''' </summary>
    Public Shared Function FlipPreferentialPath(ByVal apLayers As ApLayers, ByVal prefpathGPvalue As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim p As IGPUtilities2
        Dim fcursor As IFeatureCursor = Nothing
        Dim geoproc As IGeoProcessor
        Dim pGPUtil As ApUtilsGen

        Dim pVarray As IVariantArray
        Dim myHashtable1 As New System.Collections.Hashtable
        Dim myHashtable2 As New System.Collections.Hashtable

        Dim oldAddToMap As Boolean
        Dim oldOverwrite As Boolean
        Dim pWks As IWorkspace
        Dim tempWks As String
        Dim bCreated As Boolean
        Dim outputLocation As String
        Dim outputFeatureClass As IFeatureClass

        Try
            ' p is used later to open the duplicates feature class and, on failure, to clean up an
            ' edit session; pGPUtil creates the scratch geodatabase.
            p = New GPUtilitiesClass
            pGPUtil = New ApUtilsGen

            geoproc = New GeoProcessor
            ' The caller's AddOutputsToMap and OverwriteOutput values are saved here so that the
            ' Finally block can put them back even if a tool fails.
            oldAddToMap = geoproc.AddOutputsToMap
            oldOverwrite = geoproc.OverwriteOutput

            '*********************************************************************************************
            'Define variables
            '*********************************************************************************************
            'Define variables from Framework
            Dim apl_edge As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            Dim pFClass As IFeatureClass = CType(apl_edge.pLayer, IFeatureLayer).FeatureClass
            ' Field names come from the framework by tag, so the real column names in where
            ' clauses and field calculations may differ from the tags; DRAINID, HydroID and the
            ' spatial-join field names further down are written literally instead.
            Dim fld_flow_dir As ApField = apl_edge.Fields.GetApFieldByTagName("FLOWDIR")
            Dim fld_ispref As ApField = apl_edge.Fields.GetApFieldByTagName("ISPREFERRED")

            Dim apl_preferpath As ApLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            Dim prefPathFC As IFeatureLayer = CType(apl_preferpath.pLayer, IFeatureLayer)
            Dim fld_isflipped As ApField = apl_preferpath.Fields.GetApFieldByTagName("ISFLIPPED")
            ' FEATUREID1/FEATUREID2 and FNID/TNID are the two pairs whose values are exchanged
            ' once the link geometry is reversed.
            Dim pref_featureid1 As ApField = apl_preferpath.Fields.GetApFieldByTagName("FEATUREID1")
            Dim pref_featureid2 As ApField = apl_preferpath.Fields.GetApFieldByTagName("FEATUREID2")
            Dim pref_fnid As ApField = apl_preferpath.Fields.GetApFieldByTagName("FNID")
            Dim pref_tnid As ApField = apl_preferpath.Fields.GetApFieldByTagName("TNID")

            'Specify layer selection
            Dim prefpath_sel As IFeatureSelection = CType(prefPathFC, IFeatureSelection)
            ' Later steps act only on the selected links, so an empty selection ends the run early
            ' with an empty string and changes nothing.
            Dim nRows As Long = prefpath_sel.SelectionSet.Count
            'If no preferential links are selected
            If nRows = 0 Then
                'Add message saying user needs to select at least one link
                If Not messages Is Nothing Then messages.AddMessage("You need to select at least one preferential link before using the tool.")
                Return ""
            End If
            If Not messages Is Nothing Then messages.AddMessage("Processing " & nRows & " preferential links...")
            '*********************************************************************************************

            '*********************************************************************************************
            'Perform analysis
            '*********************************************************************************************
            'Make layer from preferential path with features selected
            geoproc.AddOutputsToMap = False 'Temporarily turn off map addition
            ' Intermediate layer names such as "<link>_flip" and "linkedge_view" are fixed, so
            ' overwrite lets them be made again if a previous run left them behind; turning map
            ' addition off keeps these temporary outputs out of the map.
            geoproc.OverwriteOutput = True

            p = New GPUtilitiesClass
            pGPUtil = New ApUtilsGen

            '*********************************************************************************************
            'Create GDB in temp directory
            '*********************************************************************************************

            Dim tempRasterWks As String = RasterHelper.GetTempRasterWorkspace("")

            Dim uniqueName As String = "AHTempLink"
            'get unique name in the selected workspace
            uniqueName = ApConfig.GetUniqueDirName(tempRasterWks, uniqueName, outputLocation, ".gdb", False, 10000)
            ' Opens the geodatabase, creating it if needed; bCreated receives whether it was
            ' created. Its PathName becomes the prefix for every scratch dataset below.
            pWks = pGPUtil.Try2OpenOrCreateFileGDB(tempRasterWks, uniqueName, 0, bCreated, Nothing, True)
            outputLocation = pWks.PathName
            ' A trailing backslash lets dataset names be appended directly, e.g. outputLocation +
            ' "linkedge_spatialjoin".
            If Not outputLocation.EndsWith("\"c) Then outputLocation += "\"c
            '*********************************************************************************************

            'Make layer from selected preferential path then flip direction
            If Not messages Is Nothing Then messages.AddMessage("Creating feature layer of links to flip...")

            ' Each VarArray holds the tool's parameters in the tool's own order: input, output
            ' layer name, and an empty where clause.
            pVarray = New VarArray
            pVarray.Add(prefpathGPvalue)
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add("")

            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Flip direction of selected links...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")

            ' FlipLine reverses the vertex order of the features in the "_flip" layer and writes
            ' the change to the underlying link data.
            geoproc.Execute("FlipLine_edit", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Exporting link to temp table...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(outputLocation + apl_preferpath.Name + "_table")
            ' This copy is taken after the geometry flip but before any attribute change, so it
            ' still holds the old FEATUREID1/2 and FNID/TNID values. The swaps below read from it;
            ' without it, writing FEATUREID1 first would overwrite the value that FEATUREID2
            ' needs.
            geoproc.Execute("CopyRows_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Creating join links and temp table for links...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add("HydroID")
            pVarray.Add(outputLocation + apl_preferpath.Name + "_table")
            pVarray.Add("HydroID")
            pVarray.Add("KEEP_COMMON")
            ' The join on HydroID pairs each flipped link with its own copied row; KEEP_COMMON
            ' limits the layer to matching rows. While the join is active, field names must be
            ' qualified with the layer name or the table name.
            geoproc.Execute("AddJoin_Management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Updating FeatureID1...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(apl_preferpath.Name + "." + pref_featureid1.Name)
            ' The Python expression reads the old FEATUREID2 from the copy, e.g. a link with
            ' FEATUREID1=10 and FEATUREID2=20 ends with 20 and 10 once both calculations have run.
            pVarray.Add("!" + apl_preferpath.Name + "_table." + pref_featureid2.Name + "!")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Updating FeatureID2...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(apl_preferpath.Name + "." + pref_featureid2.Name)
            pVarray.Add("!" + apl_preferpath.Name + "_table." + pref_featureid1.Name + "!")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Updating FNID...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(apl_preferpath.Name + "." + pref_fnid.Name)
            ' FNID and TNID are exchanged the same way, each reading the other's old value from
            ' the copied table.
            pVarray.Add("!" + apl_preferpath.Name + "_table." + pref_tnid.Name + "!")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Updating TNID...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(apl_preferpath.Name + "." + pref_tnid.Name)
            pVarray.Add("!" + apl_preferpath.Name + "_table." + pref_fnid.Name + "!")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            ' The join has to be dropped before IsFlipped is selected by its unqualified name. Any
            ' failure is swallowed and no cancel tracker is passed, so this cleanup cannot stop
            ' the run.
            Try
                If Not messages Is Nothing Then messages.AddMessage("Removing Join between " + apl_preferpath.Name + "_flip and " + apl_preferpath.Name + "_table...")
                pVarray = New VarArray
                pVarray.Add(apl_preferpath.Name + "_flip")
                pVarray.Add(apl_preferpath.Name + "_table")
                geoproc.Execute("RemoveJoin_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Dim fieldvalue As String
            ' A string-typed IsFlipped field needs quoted literals, giving "ISFLIPPED = '1'"
            ' rather than "ISFLIPPED = 1".
            If fld_isflipped.FieldType = esriFieldType.esriFieldTypeString Then
                fieldvalue = "'"
            Else
                fieldvalue = ""
            End If

            'Change IsFlipped from 1 to 0 and from 0 to 1
            If Not messages Is Nothing Then messages.AddMessage("Select features having IsFlipped=1...")
            ' IsFlipped is toggled in two passes: rows equal to 1 are selected and set to 0, then
            ' the selection is switched and those rows are set to 1.
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add("NEW_SELECTION")
            pVarray.Add(fld_isflipped.Name + " = " + fieldvalue + "1" + fieldvalue)
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Updating IsFlipped from 1 to 0...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(fld_isflipped.Name)
            pVarray.Add("0")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Switching selection...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add("SWITCH_SELECTION")
            pVarray.Add("")
            ' The switch inverts the set of selected rows without testing values again, so rows
            ' just set to 0 stay out of it. With IsFlipped values 1, 0 and null, the first becomes
            ' 0 and the other two become 1, because null never matches "= 1".
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Updating IsFlipped from 0 to 1...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name + "_flip")
            pVarray.Add(fld_isflipped.Name)
            pVarray.Add("1")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            'Create ML of edge
            If Not messages Is Nothing Then messages.AddMessage("Make feature layer " + apl_edge.Name + "_ML1...")
            pVarray = New VarArray
            ' The layer is built from the edge dataset's full path, so it starts with every edge
            ' and does not depend on any selection in the map.
            pVarray.Add(apl_edge.FullDataPathFC)
            pVarray.Add(apl_edge.Name + "_ML1")
            pVarray.Add("")
            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)

            'Select edges contained by selected preferential path
            If Not messages Is Nothing Then messages.AddMessage("Selecting edges contained by selected preferential paths...")
            ' Picks edges lying wholly within the link layer, which is named here by its map layer
            ' name and not by the "_flip" layer.
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_ML1")
            pVarray.Add("WITHIN")
            pVarray.Add(apl_preferpath.Name)
            pVarray.Add("")
            pVarray.Add("NEW_SELECTION")

            geoproc.Execute("SelectLayerByLocation_management", pVarray, trackcancel)

            'make featurelayer from selected edges
            If Not messages Is Nothing Then messages.AddMessage("Make feature layer " + apl_edge.Name + "_ML2...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_ML1")
            pVarray.Add(apl_edge.Name + "_ML2")
            ' Made from the selected "_ML1" edges, further limited to FlowDir 1 or 2, preferred
            ' edges, and a non-null DRAINID. Because only 1 and 2 can be present, switching a
            ' selection later always moves between these two values.
            pVarray.Add("(" + fld_flow_dir.Name + "=1 OR " + fld_flow_dir.Name + "=2) AND " + fld_ispref.Name + "= 1 AND DRAINID IS NOT NULL")

            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)

            ' "_ML2" is the edge layer that receives the flow direction changes.
            Dim featurelayer As String = apl_edge.Name + "_ML2"

            If Not messages Is Nothing Then messages.AddMessage("Performing spatial join between " + featurelayer + " and " + apl_preferpath.Name + "...")
            pVarray = New VarArray
            pVarray.Add(apl_preferpath.Name)
            pVarray.Add(featurelayer)
            pVarray.Add(outputLocation + "linkedge_spatialjoin")
            pVarray.Add("JOIN_ONE_TO_MANY")
            pVarray.Add("KEEP_COMMON")
            pVarray.Add("")
            pVarray.Add("CONTAINS")
            pVarray.Add("")

            ' The spatial join writes one output row for each link and each edge it contains
            ' (one-to-many, matching pairs only). Edge fields whose names clash with link fields
            ' get a "_1" suffix, which is why the edge's HydroID appears below as HydroID_1.
            geoproc.Execute("SpatialJoin_analysis", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Adding field Frequency and EdgeOK to linkedge_spatialjoin...")
            ' The new fields are added before they are filled; any error text goes into exMessage
            ' rather than raising.
            GDBHelper.AddFieldToObjectClass(outputLocation + "linkedge_spatialjoin", "HIDDRAINID", "TEXT", exMessage, False)
            GDBHelper.AddFieldToObjectClass(outputLocation + "linkedge_spatialjoin", "Frequency", "Short", exMessage, False)
            GDBHelper.AddFieldToObjectClass(outputLocation + "linkedge_spatialjoin", "EdgeOK", "Short", exMessage, False)

            ' Each index is built in its own empty Try so that a failed index only slows the joins
            ' and selections below and does not stop them.
            If Not messages Is Nothing Then messages.AddMessage("Building indexes...")
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_spatialjoin")
                pVarray.Add("HydroID")
                pVarray.Add("HydroID_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_spatialjoin")
                pVarray.Add("DrainID")
                pVarray.Add("DrainID_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_spatialjoin")
                pVarray.Add("FeatureID1")
                pVarray.Add("FeatureID1_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_spatialjoin")
                pVarray.Add("FeatureID2")
                pVarray.Add("FeatureID2_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_spatialjoin")
                pVarray.Add("FlowDir")
                pVarray.Add("FlowDir_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try


            If Not messages Is Nothing Then messages.AddMessage("Populating field HIDDRAINID...")
            pVarray = New VarArray
            pVarray.Add(outputLocation + "linkedge_spatialjoin")
            pVarray.Add("HIDDRAINID")
            ' Builds a key from the link HydroID and the edge DrainID, e.g. link 5 with an edge in
            ' drain 100 gives "5_100", so rows can be counted per link and drain.
            pVarray.Add("str(!HydroID!) + ""_"" + str(!DrainID!)")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Find frequency of edge HydroID in linkedge_spatialjoin...")
            pVarray = New VarArray
            pVarray.Add(outputLocation + "linkedge_spatialjoin")

            pVarray.Add(outputLocation + "linkedge_freq")
            pVarray.Add("HIDDRAINID")
            pVarray.Add("")

            ' Frequency writes one row per distinct HIDDRAINID with a FREQUENCY count of the
            ' spatial-join rows that share that key.
            geoproc.Execute("Frequency_analysis", pVarray, trackcancel)

            'Add Index
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_freq")
                pVarray.Add("HIDDRAINID")
                pVarray.Add("HIDDRAINID_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                pVarray = New VarArray
                pVarray.Add(outputLocation + "linkedge_freq")
                pVarray.Add("Frequency")
                pVarray.Add("Frequency_Index")
                pVarray.Add("NON_UNIQUE")
                pVarray.Add("ASCENDING")
                geoproc.Execute("AddIndex_management", pVarray, trackcancel)
            Catch ex As Exception
            End Try

            'Make View
            If Not messages Is Nothing Then messages.AddMessage("Create view linkedge_view for join...")
            pVarray = New VarArray
            pVarray.Add(outputLocation + "linkedge_spatialjoin")
            pVarray.Add("linkedge_view")
            pVarray.Add("")
            ' AddJoin needs a layer or view, not a dataset path, so the spatial-join feature class
            ' is first wrapped as "linkedge_view".
            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)

            'Adding join to linkedge view
            If Not messages Is Nothing Then messages.AddMessage("Creating join between linkedge and linkedge_freq...")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            pVarray.Add("HIDDRAINID")
            pVarray.Add(outputLocation + "linkedge_freq")
            pVarray.Add("HIDDRAINID")
            ' KEEP_ALL keeps every spatial-join row; since every key comes from that same table,
            ' each row finds its count.
            pVarray.Add("KEEP_ALL")

            geoproc.Execute("AddJoin_Management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Populating Frequency in edgelink_spatialjoin...")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            ' While joined, the target field must be qualified with its table name, and the source
            ' is read as !linkedge_freq.Frequency!.
            pVarray.Add("linkedge_spatialjoin.Frequency")
            pVarray.Add("!linkedge_freq.Frequency!")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            Try
                If Not messages Is Nothing Then messages.AddMessage("Removing Join between linkedge_view and linkedge_freq")
                pVarray = New VarArray
                pVarray.Add("linkedge_view")
                pVarray.Add("linkedge_freq")
                geoproc.Execute("RemoveJoin_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            'Select Edges with frequency =1
            If Not messages Is Nothing Then messages.AddMessage("Select edge with frequency =1...")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            pVarray.Add("NEW_SELECTION")
            ' With the join removed, Frequency is again an unqualified field of the view. A count
            ' of 1 means the link holds only one edge in that drain.
            pVarray.Add("Frequency=1")

            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)


            'Make layer of Selected Edges with Frequency=1
            If Not messages Is Nothing Then messages.AddMessage("Creating table linkedge_unique...")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            pVarray.Add("linkedge_unique")
            pVarray.Add("")
            ' A layer made from a view that has a selection carries only the selected rows, so
            ' "linkedge_unique" holds just the frequency-1 pairs.
            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)


            'Clear selection
            If Not messages Is Nothing Then messages.AddMessage("Select edge with frequency =1...")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            pVarray.Add("CLEAR_SELECTION")
            pVarray.Add("")

            ' The selection is cleared so that the Select below tests every row of the view and
            ' not only the frequency-1 rows.
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)


            'Select Edges with frequency >1
            If Not messages Is Nothing Then messages.AddMessage("Select edge with frequency > 1 (potential duplicates)")
            pVarray = New VarArray
            pVarray.Add("linkedge_view")
            pVarray.Add(outputLocation + "edgeflipdupl")
            ' Duplicates are kept only where the edge's DrainID equals the link's FEATUREID2 with
            ' FlowDir 1, or FEATUREID1 with FlowDir 2; the feature IDs read here are the values
            ' already swapped above.
            pVarray.Add("Frequency>1 AND ((FLOWDIR=1 AND DRAINID=FEATUREID2) OR (FLOWDIR=2 AND DRAINID=FEATUREID1))")
            geoproc.Execute("Select_analysis", pVarray, trackcancel)

            'Adding join to linkedge layer
            If Not messages Is Nothing Then messages.AddMessage("Creating join between linkedge and linkedge_unique...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_ML2")
            pVarray.Add("HydroID")
            ' The edge HydroID is joined to HydroID_1 (the edge HydroID carried through the
            ' spatial join); KEEP_COMMON limits "_ML2" to edges found in the unique set.
            pVarray.Add("linkedge_unique")
            pVarray.Add("HydroID_1")
            pVarray.Add("KEEP_COMMON")

            geoproc.Execute("AddJoin_Management", pVarray, trackcancel)

            'Select edges with frequency=1
            If Not messages Is Nothing Then messages.AddMessage("Making view of unique edges...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_ML2")
            pVarray.Add("NEW_SELECTION")
            ' The joined field is qualified as linkedge_spatialjoin because that is the source
            ' table behind "linkedge_unique".
            pVarray.Add("linkedge_spatialjoin.Frequency=1")
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)


            'Make view of selection
            If Not messages Is Nothing Then messages.AddMessage("Making view of edges with frequency =1...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_ML2")
            pVarray.Add(apl_edge.Name + "_unique")
            pVarray.Add("")
            ' "_unique" is made from the selected rows only, so the FlowDir swap below can reach
            ' no other edge.
            geoproc.Execute("MakeFeatureLayer_management", pVarray, trackcancel)

            'Change flowdir from 1 to 2
            If Not messages Is Nothing Then messages.AddMessage("Switching FlowDir in associated edges...")
            ' FlowDir is swapped in two passes, as with IsFlipped: rows with 1 are set to 2, then
            ' the switched selection, holding the rows that had 2, is set to 1. Reversing this
            ' order would set every edge to 1.
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_unique")
            pVarray.Add("NEW_SELECTION")
            pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name + "=1")
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Updating FlowDir to 2...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_unique")
            pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name)
            pVarray.Add("2")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)


            'Change flowdir from 2 to 1
            If Not messages Is Nothing Then messages.AddMessage("Switching FlowDir in associated edges...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_unique")
            pVarray.Add("SWITCH_SELECTION")
            pVarray.Add("")
            geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Updating FlowDir to 1...")
            pVarray = New VarArray
            pVarray.Add(apl_edge.Name + "_unique")
            pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name)
            pVarray.Add("1")
            pVarray.Add("PYTHON")
            geoproc.Execute("CalculateField_management", pVarray, trackcancel)

            ' Dropping the join returns "_ML2" to the plain edge layer before it is joined again
            ' for duplicates; failures here are ignored.
            Try
                If Not messages Is Nothing Then messages.AddMessage("Removing Join between " + apl_edge.Name + "_ML2 AND linkedge_unique...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add("linkedge_spatialjoin")
                geoproc.Execute("RemoveJoin_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            ' Duplicates are processed only when the Select wrote at least one row; FeatureCount
            ' with Nothing counts every feature.
            If p.OpenFeatureClassFromString(outputLocation + "edgeflipdupl").FeatureCount(Nothing) > 0 Then
                If Not messages Is Nothing Then messages.AddMessage("Processing duplicates...")
                'Find the one ending from the duplicates and flip those links
                If Not messages Is Nothing Then messages.AddMessage("Finding duplicate with minimum HydroID...")
                pVarray = New VarArray
                pVarray.Add(outputLocation + "edgeflipdupl")
                pVarray.Add(outputLocation + "edgeflipdupl_Stats")
                pVarray.Add("HydroID_1 MIN")
                pVarray.Add("HIDDRAINID")
                ' For each link and drain key, Statistics keeps the smallest edge HydroID in field
                ' MIN_HydroID_1. For example, key "5_100" with edges 31 and 47 yields 31, so only
                ' edge 31 is flipped.
                geoproc.Execute("Statistics_analysis", pVarray, trackcancel)

                'Adding join to linkedge layer
                If Not messages Is Nothing Then messages.AddMessage("Creating join between linkedge and linkedge_unique...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add("HydroID")
                pVarray.Add(outputLocation + "edgeflipdupl_Stats")
                pVarray.Add("MIN_HydroID_1")
                pVarray.Add("KEEP_COMMON")

                ' KEEP_COMMON limits "_ML2" to the edges chosen by minimum HydroID, so the FlowDir
                ' swap below touches only those edges.
                geoproc.Execute("AddJoin_Management", pVarray, trackcancel)


                'Change flowdir from 1 to 2
                If Not messages Is Nothing Then messages.AddMessage("Switching FlowDir in associated edges...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add("NEW_SELECTION")
                pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name + "=1")
                ' The same two-pass swap runs directly on the joined "_ML2" layer: 1 becomes 2,
                ' then the switched rows, holding the former 2s, become 1.
                geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Updating FlowDir to 2...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name)
                pVarray.Add("2")
                pVarray.Add("PYTHON")
                geoproc.Execute("CalculateField_management", pVarray, trackcancel)

                'Change flowdir from 2 to 1
                If Not messages Is Nothing Then messages.AddMessage("Switching FlowDir in associated edges...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add("SWITCH_SELECTION")
                pVarray.Add("")
                geoproc.Execute("SelectLayerByAttribute_management", pVarray, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Updating FlowDir to 1...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                pVarray.Add(apl_edge.Name + "." + fld_flow_dir.Name)
                pVarray.Add("1")
                pVarray.Add("PYTHON")
                geoproc.Execute("CalculateField_management", pVarray, trackcancel)

                Try
                    If Not messages Is Nothing Then messages.AddMessage("Removing Join between " + apl_edge.Name + "_ML2 AND edgeflipdupl_Stats...")
                    pVarray = New VarArray
                    pVarray.Add(apl_edge.Name + "_ML2")
                    pVarray.Add("edgeflipdupl_Stats")
                    geoproc.Execute("RemoveJoin_management", pVarray, Nothing)
                Catch ex As Exception
                End Try

            End If

            ' Every intermediate layer is deleted in its own empty Try with no cancel tracker, so
            ' a missing layer does not turn a finished run into a failure.
            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting View " + apl_edge.Name + "_ML1...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML1")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting Table View " + apl_edge.Name + "_ML2...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_ML2")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting Table View " + apl_preferpath.Name + "_flip")
                pVarray = New VarArray
                pVarray.Add(apl_preferpath.Name + "_flip")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting Table View linkedge_view...")
                pVarray = New VarArray
                pVarray.Add("linkedge_view")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting Table View linkedge_unique...")
                pVarray = New VarArray
                pVarray.Add("linkedge_unique")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try

            Try
                If Not messages Is Nothing Then messages.AddMessage("Deleting Table View " + apl_edge.Name + "_unique...")
                pVarray = New VarArray
                pVarray.Add(apl_edge.Name + "_unique")
                geoproc.Execute("Delete_management", pVarray, Nothing)
            Catch ex As Exception
            End Try


            ' This text is returned only when all tool calls have completed; any tool error jumps
            ' to the Catch instead.
            Return "Flipping Preferential Path completed successfully!"

        Catch ex As Exception
            If Not p Is Nothing Then
                ' Passing True to CleanupEditSession is meant to end any edit session left open by
                ' the failed tool, before the error text is returned.
                p.CleanupEditSession(True)
            End If
            ' The full exception text goes both into exMessage and into the return value, so the
            ' caller gets it either way.
            exMessage = ex.ToString
            Return ex.ToString()

        Finally

            ' The geoprocessor settings saved at the start are restored on every path, including
            ' the early return for an empty selection.
            If Not geoproc Is Nothing Then
                'Reset back to original setting of AddOutputsToMap and Overwrite
                geoproc.AddOutputsToMap = oldAddToMap
                geoproc.OverwriteOutput = oldOverwrite
            End If

            ' DoEvents lets the UI handle pending messages after the long chain of tool calls.
            System.Windows.Forms.Application.DoEvents()

            ' Collecting and waiting for finalizers releases COM wrappers that are no longer
            ' referenced, which can free locks held on the scratch geodatabase.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not fcursor Is Nothing Then
                Marshal.ReleaseComObject(fcursor)
                fcursor = Nothing
            End If
            If Not outputFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(outputFeatureClass)
                outputFeatureClass = Nothing
            End If
            ' The workspace reference from opening the scratch geodatabase is released explicitly,
            ' since its COM object may otherwise stay alive until collected.
            If Not pWks Is Nothing Then
                Marshal.ReleaseComObject(pWks)
                pWks = Nothing
            End If
        End Try
    End Function


End Class
