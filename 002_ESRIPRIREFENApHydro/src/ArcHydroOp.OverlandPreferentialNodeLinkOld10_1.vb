' Marks as preferred the HydroEdge edges that meet the lowest boundary junction of pitted
' catchments. It does this by chaining geoprocessing tools over named layer views and intermediate
' tables in a scratch file geodatabase. Data moves from boundary nodes joined to catchments,
' through statistics that find each catchment's minimum node elevation, to a copy of those lowest
' junctions, and then to a spatial join of edges against that copy. Where a drainage area has
' several edges at the same junction and their lengths differ, a point-on-curve test in code
' checks each edge, and edge-junction pairs that fail are deleted. The surviving edges are then
' joined back to HydroEdge and updated. One geoprocessor instance carries every step, so its
' qualifiedFieldNames setting and the views it creates are shared state, and each join, selection
' and copy relies on the ones made before it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp


    ''' <summary>
    ''' For the chosen catchments, finds each pitted catchment's lowest boundary junction and keeps
    ''' the edges that end at it. It then sets IsPreferred = 1 and FlowDir = 1 on those edges in
    ''' HydroEdge. Intermediate data goes into a new file geodatabase under the raster temp
    ''' workspace. Returns Nothing on success, the exception text on failure, or the cancel message;
    ''' exMessage receives the same text on failure or cancel.
    ''' </summary>
    Public Shared Function DefineOverlandPreferentialNodeLinkOld10_1( _
      ByVal apLayers As ApLayers, _
      ByVal catchmentGPValue As String, _
      ByVal debug As Integer, _
      ByRef trackcancel As ITrackCancel, _
      ByRef messages As IGPMessages, _
      ByRef exMessage As String) As String

        ' Holds the text returned at the end. Only the Catch block assigns it, so it stays Nothing
        ' when the run completes.
        Dim exeMessage As String
        Dim gpUtilities2 As IGPUtilities2
        'variables to get closest point
        Dim z1 As Double, z2 As Double
        ' Receives the right-side flag from QueryPointAndDistance. The end-point test reads only
        ' the distance along the edge.
        Dim split As Boolean
        Dim gpTemp As IGeoProcessor
        ' Stays False if the Try ends before gpTemp is created. Finally then skips the restore
        ' because gpTemp is Nothing.
        Dim overwriteOutput As Boolean
        Dim addOutputsToMap As Boolean
        ' Opened on lowestjunccopy only in the branch that checks edges of differing lengths.
        ' Finally releases it if it was set.
        Dim lowestJncFeatureClass As IFeatureClass
        Dim lowestJncCursor As IFeatureCursor
        Dim Qfilter As IQueryFilter
        Dim pWS As IWorkspace
        Dim overwrite As Boolean
        Dim tempWSName As String
        ' Current row of edgemultiplecopy during the end-point loop. It is Nothing when that table
        ' was never built or its rows are used up.
        Dim edgeLowestJncMultipleFeat As IFeature
        Dim lowestJncFC As IFeatureClass
        Dim edgeLowestJncMultipleFeatCursor As IFeatureCursor
        ' Column positions in edgemultiplecopy of the junction HydroID and the edge HydroID.
        ' FindField gives -1 when a name is absent.
        Dim lowerJctJDIndex As Integer
        Dim CatchSinkPointIndex As Integer
        ' Accumulates an OR of (edge HydroID, junction HydroID) pairs that fail the end-point
        ' test. An empty clause means no rows are deleted.
        Dim whereClause As String
        ' The qualifiedFieldNames environment value found on entry, written back in Finally.
        Dim qualifiedNamesFields As String
        ' Progress bar taken from trackcancel when that object also implements IStepProgressor.
        ' Otherwise it stays Nothing and every progress call is skipped.
        Dim applicaProgressor As IStepProgressor
        ' Unit word appended to the spatial join search radius. The number itself comes from the
        ' DEM cell size.
        Dim lunits As String = "Feet"
        ' Set to True once some drainage area has more than one edge at the same lowest junction.
        ' It gates the duplicate-table block near the end.
        Dim bndFlag As Boolean = False

        Try
            ' Used later to open intermediate feature classes by path string for the cursor loop.
            gpUtilities2 = New GPUtilitiesClass
            Dim azUtils As ApUtilsGen = New ApUtilsGen

            Dim tempPath As String
            Dim wsName As String
            ' Scratch location under which the per-run file geodatabase is created.
            tempPath = RasterHelper.GetTempRasterWorkspace("")
            wsName = "AHTempPath"
            ' Starts from "AHTempPath" with a ".gdb" extension. The returned name is what gets
            ' opened or created under tempPath on the next line.
            wsName = ApConfig.GetUniqueDirName(tempPath, wsName, tempWSName, ".gdb", False, 10000)
            ' CType throws if the helper returns something that is not an IWorkspace. A Nothing
            ' result fails at the PathName read below. Both cases end in the outer Catch.
            pWS = CType(azUtils.Try2OpenOrCreateFileGDB(tempPath, wsName, 0, overwrite, Nothing, True), IWorkspace)
            ' Paths below are built by plain concatenation (tempWSName & name), so the trailing
            ' backslash is required.
            tempWSName = pWS.PathName
            If Not tempWSName.EndsWith("\") Then
                tempWSName &= "\"
            End If

            Dim pointonCurve As IPoint
            Dim bAtEdgeEnd As Boolean
            Dim vArray As IVariantArray
            Dim lowestJncObject As Object
            Dim lowestJncFeature As IFeature
            Dim exCSingleLine As ICurve
            Dim bndView As Integer
            Dim m24HR As Double
            Dim join As Object

            Dim sinkPointLayer As ApLayer
            Dim sinkPointHydroIDField As ApField
            Dim CatchJunctionLayer As ApLayer
            Dim CatchJunctionLayerHydroID As ApField
            Dim IsPittedCatchField As ApField
            Dim catchJunctionIDField As ApField
            Dim hydroJunctionLayer As ApLayer
            Dim fcHydroJunction As IFeatureClass 'hydroJunction
            Dim LowerJctFCode As ApField
            Dim lowerJctHydroIDField As ApField
            Dim edgeLayer As ApLayer
            Dim fcHydroEdge As IFeatureClass 'hydroedge
            Dim edgeFcodeField As ApField
            Dim edgeIsPreferredField As ApField
            Dim edgeFlowDirField As ApField
            Dim prefLinkLayer As ApLayer
            Dim prefLinkFcodeField As ApField
            Dim prefLinkNode1IDField As ApField
            Dim prefLinkNode2IDField As ApField
            Dim prefLinkToNodeIDField As ApField

            ' Layers and fields are found by tag name in apLayers. The Name of each ApField is
            ' what goes into where clauses and field expressions, so queries follow the actual
            ' field names of the data.
            sinkPointLayer = apLayers.GetApLayerByTagName("SinkPoint")
            sinkPointHydroIDField = sinkPointLayer.Fields.GetApFieldByTagName("HYDROID")

            CatchJunctionLayer = apLayers.GetApLayerByTagName("Catchment")
            CatchJunctionLayerHydroID = CatchJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
            IsPittedCatchField = CatchJunctionLayer.Fields.GetApFieldByTagName("ISPITTED")
            catchJunctionIDField = CatchJunctionLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            'Get Junction layer ID
            hydroJunctionLayer = apLayers.GetApLayerByTagName("HydroJunction")

            ' CType requires the HydroJunction layer to be a feature layer. Any other layer type
            ' throws into the outer Catch.
            fcHydroJunction = CType(hydroJunctionLayer.pLayer, IFeatureLayer).FeatureClass

            Dim isLayerANetwork As Boolean = False
            ' Simple or complex junction types mean the class belongs to a geometric network. Such
            ' features are copied to a plain class before the node-catchment spatial join.
            If fcHydroJunction.FeatureType = esriFeatureType.esriFTSimpleJunction Or fcHydroJunction.FeatureType = esriFeatureType.esriFTComplexJunction Then
                isLayerANetwork = True
            End If

            ' FTYPE is the field compared with the text 'Boundary Node' when the boundary node
            ' view is built.
            LowerJctFCode = hydroJunctionLayer.Fields.GetApFieldByTagName("FTYPE")
            ' Elevation field of the junctions. The per-catchment minimum is taken over it, and
            ' the lowest-node selection compares against that minimum.
            Dim lowerJctElev As ApField = hydroJunctionLayer.Fields.GetApFieldByTagName("ELEV")
            ' Its field name also forms the index name put on lowestjunccopy before the end-point
            ' loop.
            lowerJctHydroIDField = hydroJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
            edgeLayer = apLayers.GetApLayerByTagName("HydroEdge")

            fcHydroEdge = CType(edgeLayer.pLayer, IFeatureLayer).FeatureClass
            Dim isHydroEdgeLayeranETwork As Boolean = False

            ' Edge counterpart of the junction network check. It decides whether edges are copied
            ' out before their spatial join with the lowest junctions.
            If fcHydroEdge.FeatureType = esriFeatureType.esriFTSimpleEdge Or fcHydroEdge.FeatureType = esriFeatureType.esriFTComplexEdge Then
                isHydroEdgeLayeranETwork = True
            End If

            ' Despite its variable name this is the edge DRAINID field. Its value forms the first
            ' part of ConcatHID.
            edgeFcodeField = edgeLayer.Fields.GetApFieldByTagName("DRAINID")
            ' The IsPreferred and FlowDir fields found here are the two HydroEdge fields written
            ' for every edge kept at the end.
            edgeIsPreferredField = edgeLayer.Fields.GetApFieldByTagName("ISPREFERRED")
            edgeFlowDirField = edgeLayer.Fields.GetApFieldByTagName("FLOWDIR")

            prefLinkLayer = apLayers.GetApLayerByTagName("PreferentialNode")
            Dim prefLinkLayerFID As ApField = prefLinkLayer.Fields.GetApFieldByTagName("SINKID")
            Dim prefLinkLayerDrainID As ApField = prefLinkLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim prefLinkLayerHydroID As ApField = prefLinkLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim prefLink As ApLayer
            prefLink = apLayers.GetApLayerByTagName("PreferentialLink")

            Dim prefLinkFClass As IFeatureClass
            prefLinkFClass = CType(prefLink.pLayer, IFeatureLayer).FeatureClass

            'UpdateFieldIndexes
            prefLink.Fields.UpdateFieldsIndex(prefLinkFClass)

            prefLinkFcodeField = prefLink.Fields.GetApFieldByTagName("FNID")
            prefLinkToNodeIDField = prefLink.Fields.GetApFieldByTagName("TNID")
            Dim prefNodeLinkField As ApField
            prefNodeLinkField = prefLink.Fields.GetApFieldByTagName("ISFLIPPED")
            prefLinkNode1IDField = prefLink.Fields.GetApFieldByTagName("FEATUREID1")
            prefLinkNode2IDField = prefLink.Fields.GetApFieldByTagName("FEATUREID2")

            ' One hundredth of the DEM mean cell size, e.g. a mean cell size of 30 gives 0.3. It
            ' becomes the search radius of the boundary node to catchment spatial join and is
            ' always tagged with lunits ("Feet").
            m24HR = RasterHelper.GetMeanCellSize(CType(CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer).Raster, IGeoDataset), exMessage) / 100



            ' A new geoprocessor serves this call only. Every later tool runs through it, so all
            ' views named below live in its session and can be referred to by name.
            gpTemp = New GeoProcessorClass
            ' The current settings are saved before they are changed; Finally writes them back.
            overwriteOutput = gpTemp.OverwriteOutput
            addOutputsToMap = gpTemp.AddOutputsToMap

            'set the next to true to overwrite output
            gpTemp.OverwriteOutput = True
            gpTemp.AddOutputsToMap = False

            ' The value is kept exactly as returned so Finally can put back what was there before.
            qualifiedNamesFields = gpTemp.GetEnvironmentValue("qualifiedFieldNames")
            ' Every later where clause, join field and statistics field depends on qualified
            ' names. Joined fields read as "table.field" in a view and become "table_field" once
            ' written to an output table. For example, "bndNodeAllCat_spj.HydroID_1" in a view
            ' turns into "bndNodeAllCat_spj_HydroID_1" in bndNodeAllCat_Stats. The previous value
            ' is restored in Finally.
            gpTemp.SetEnvironmentValue("qualifiedFieldNames", "True")


            If Not messages Is Nothing Then
                messages.AddMessage("Create Boundary Node view...")
            End If
            vArray = New VarArrayClass
            vArray.Add(hydroJunctionLayer.FullDataPathFC)
            vArray.Add("bndNodeAll_View")
            ' Only junctions whose FTYPE text equals 'Boundary Node' exactly enter this view.
            ' Other junction types never reach the node-catchment join.
            vArray.Add(LowerJctFCode.Name & "='Boundary Node'")
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Create Catchment view...")
            End If
            vArray = New VarArrayClass
            vArray.Add(CatchJunctionLayer.FullDataPathFC)
            ' View over all catchments, named after the catchment layer plus "_Layer". The same
            ' name is used to select it, copy it and delete it.
            vArray.Add(CatchJunctionLayer.Name & "_Layer")
            vArray.Add("")

            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting catchments to process and their neighbors...")
            End If
            vArray = New VarArrayClass
            vArray.Add(CatchJunctionLayer.Name & "_Layer")
            vArray.Add("INTERSECT")
            ' catchmentGPValue names the layer or dataset holding the user's chosen catchments. If
            ' it is a layer with a selection, the tool uses only the selected features.
            vArray.Add(catchmentGPValue)
            vArray.Add("")
            vArray.Add("NEW_SELECTION")
            ' INTERSECT picks the chosen catchments plus every catchment that touches or overlaps
            ' them.
            gpTemp.Execute("SelectLayerByLocation_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Copying catchment features...")
            End If
            vArray = New VarArrayClass
            vArray.Add(CatchJunctionLayer.Name & "_Layer")
            ' CopyFeatures on a view with a selection writes only the selected features. The copy
            ' therefore holds the chosen catchments and their neighbours.
            vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
            gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

            ' A failed index creation is ignored here and in every similar block below. Indexes do
            ' not change results, so processing goes on without them.
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in CatchmentCopy")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
                vArray.Add("HydroID")
                vArray.Add("HydroID_CIndex")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Adding field CATAREA to " & CatchJunctionLayer.Name & "copy...")
            End If

            ' The DOUBLE field is added first because CalculateField only fills a field that
            ' already exists.
            GDBHelper.AddFieldToObjectClass(tempWSName & CatchJunctionLayer.Name & "copy", "CATAREA", "DOUBLE", exMessage)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating field CATAREA in " & CatchJunctionLayer.Name & "copy...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
            vArray.Add("CATAREA")
            ' CATAREA keeps the catchment area as an ordinary attribute so it reaches the
            ' node-catchment join output, whose geometry is the nodes'.
            vArray.Add("!" & "Shape_Area" & "!")
            ' With the PYTHON expression type, "!Shape_Area!" reads each row's area in the units
            ' of the copy's coordinate system.
            vArray.Add("PYTHON")
            gpTemp.Execute("CalculateField_management", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on CATAREA field in CatchmentCopy")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
                vArray.Add("CATAREA")
                vArray.Add("CATAREA_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                vArray = New VarArrayClass
                vArray.Add(CatchJunctionLayer.Name & "_Layer")
                ' The catchment view is dropped once its copy exists. Nothing is passed for
                ' trackcancel.
                gpTemp.Execute("Delete_management", vArray, Nothing)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting boundary nodes located on selected catchments and their neighbors...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAll_View")
            vArray.Add("INTERSECT")
            ' Nodes are tested against the copy, so nodes on neighbour catchments are included
            ' too. Neighbours are filtered out only later, through the join with catchment_init.
            vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
            vArray.Add("")
            vArray.Add("NEW_SELECTION")
            gpTemp.Execute("SelectLayerByLocation_management", vArray, trackcancel)
            Dim tempBndLayer As String = "bndNodeAll_View"


            ' When the junctions are network features, the selected boundary nodes are copied to a
            ' plain feature class and that copy feeds the spatial join. Otherwise the selected
            ' view is used directly. tempBndLayer carries whichever name applies.
            If isLayerANetwork = True Then


                If Not messages Is Nothing Then
                    messages.AddMessage("Copying bndNodeAll_View...")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempBndLayer)
                ' tempBndLayer changes only after the view name has gone in as input, so the call
                ' copies the view into bndNodeAll_nonetwork and the join then reads that copy.
                tempBndLayer = tempWSName & "bndNodeAll_nonetwork"
                vArray.Add(tempWSName & "bndNodeAll_nonetwork")
                vArray.Add("")
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Creating Spatial Join between bndnodeAll_View and catchment_copy...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempBndLayer)
            vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
            vArray.Add(tempWSName & "bndNodeAllCat_spj")
            ' One row per node-catchment pair, so a node on the shared boundary of three
            ' catchments yields three rows. HydroID holds the node HydroID and HydroID_1 the
            ' catchment HydroID; the suffix comes from the name clash between the two inputs.
            vArray.Add("JOIN_ONE_TO_MANY")
            vArray.Add("KEEP_COMMON")
            vArray.Add("")
            vArray.Add("INTERSECT")
            ' Example: an m24HR of 0.3 gives "0.3 Feet", so a node within 0.3 feet of a catchment
            ' counts as intersecting it.
            vArray.Add(m24HR & " " & lunits)
            gpTemp.Execute("SpatialJoin_analysis", vArray, trackcancel)
            GDBHelper.AddFieldToObjectClass(tempWSName & "bndNodeAllCat_spj", "JIDDRAINID", "TEXT", exMessage)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeAllCat_spj")
                vArray.Add("HydroID")
                vArray.Add("HydroID_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID_1 field in bndNodeAllCat_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeAllCat_spj")
                vArray.Add("HydroID_1")
                vArray.Add("HydroID1_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try



            If Not messages Is Nothing Then
                messages.AddMessage("Performing summary statistics to identify minimum and maximum area of catchment associated to each junction...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempWSName & "bndNodeAllCat_spj")
            vArray.Add(tempWSName & "bndNodeAllCatArea_Stats")
            ' For each node: the number of catchments it touches and the smallest and largest of
            ' their areas.
            vArray.Add("HydroID COUNT;CATAREA MIN;CATAREA MAX")
            ' Case field HydroID groups the rows by node. The output field names follow the tool's
            ' pattern, such as COUNT_HydroID, MIN_CATAREA and MAX_CATAREA.
            vArray.Add("HydroID")
            gpTemp.Execute("Statistics_analysis", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in bndNodeAllCatArea_Stats")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeAllCatArea_Stats")
                vArray.Add("HydroID")
                vArray.Add("HydroID0_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Creating view associated to bndNodeAllCat_spj...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempWSName & "bndNodeAllCat_spj")
            vArray.Add("bndNodeAllCat_spj_view")
            ' AddJoin needs a layer or view, so the spatial join output is wrapped in a view
            ' before any join is added.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between bndNodeAllCat_spj and bndNodeAllCatArea_Stats...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_spj_view")
            vArray.Add("HydroID")
            vArray.Add(tempWSName & "bndNodeAllCatArea_Stats")
            vArray.Add("HydroID")
            vArray.Add("KEEP_ALL")
            ' After this join the view's fields read as "bndNodeAllCat_spj.X" and
            ' "bndNodeAllCatArea_Stats.X". That is why the statistics that follow use qualified
            ' names.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Performing summary statistics to identify minimum elevation for each catchment...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_spj_view")
            vArray.Add(tempWSName & "bndNodeAllCat_Stats")
            ' Grouped by the catchment HydroID_1, this gives each catchment's lowest boundary-node
            ' elevation. Example: nodes at 105.2, 103.9 and 104.0 on catchment 77 give a MIN of
            ' 103.9 for catchment 77.
            vArray.Add("bndNodeAllCat_spj." + lowerJctElev.Name + " MIN")
            vArray.Add("bndNodeAllCat_spj.HydroID_1")
            gpTemp.Execute("Statistics_analysis", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeAllCat_Stats")
                vArray.Add("bndNodeAllCat_spj_HydroID_1")
                vArray.Add("HydroID12_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between bndNodeAllCat_spj and bndNodeAllCat_Stats...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_spj_view")
            vArray.Add("bndNodeAllCat_spj.HydroID_1")
            vArray.Add(tempWSName & "bndNodeAllCat_Stats")
            vArray.Add("bndNodeAllCat_spj_HydroID_1")
            vArray.Add("KEEP_ALL")
            ' This is the second join on the same view. Each node-catchment row now carries its
            ' catchment's minimum elevation next to the node's own elevation.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Select junctions with minimum elevation for catchments...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_spj_view")
            vArray.Add("NEW_SELECTION")
            ' Keeps rows where the boundary node elevation equals its catchment's minimum and the
            ' catchment is pitted (ISPITTED = 1). The MIN field name is "MIN_" plus the flattened
            ' qualified source name, e.g. "MIN_bndNodeAllCat_spj_Elev" for an Elev field. Equality
            ' is exact, so two nodes sharing the lowest elevation of a catchment are both
            ' selected.
            vArray.Add("bndNodeAllCat_spj." + lowerJctElev.Name + "=" + "bndNodeAllCat_Stats." + "MIN" + "_" + "bndNodeAllCat_spj_" + lowerJctElev.Name + " AND bndNodeAllCat_spj." + IsPittedCatchField.Name + "= 1")
            gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

            Try
                vArray = New VarArrayClass
                vArray.Add("bndNodeAllCat_spj_view")
                vArray.Add("bndNodeAllCatArea_Stats")
                ' Only the area-statistics join is removed. The minimum-elevation join stays on
                ' the view.
                gpTemp.Execute("RemoveJoin_Management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Create feature layer for junctions with minimum elevation for catchments...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_spj_view")
            ' Built from a view that has a selection, so the new layer holds only the selected
            ' lowest-node rows.
            vArray.Add("bndNodeAllCat_view")
            vArray.Add("")
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Performing summary statistics to identify number of catchments associated to each lower junction...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_view")
            vArray.Add(tempWSName & "bndNodeMinAllCat_Stats")
            ' For each node, the number of catchments in which it is the lowest boundary node.
            vArray.Add("HydroID COUNT")
            vArray.Add("HydroID")
            ' Example: a node that is the lowest boundary node of two pitted catchments gets a
            ' COUNT_HydroID of 2.
            gpTemp.Execute("Statistics_analysis", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeMinAllCat_Stats")
                vArray.Add("HydroID")
                vArray.Add("HydroID123_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between bndNodeAllCat_view and bndNodeMinAllCat_Stats...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_view")
            vArray.Add("HydroID")
            vArray.Add(tempWSName & "bndNodeMinAllCat_Stats")
            vArray.Add("HydroID")
            vArray.Add("KEEP_ALL")
            ' Adds that per-node count to each row of bndNodeAllCat_view.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Copying initially selected catchments...")
            End If
            vArray = New VarArrayClass
            vArray.Add(catchmentGPValue)
            vArray.Add(tempWSName & "catchment_init")
            vArray.Add("")
            ' Copies only the user's chosen catchments, without the neighbours added by the
            ' earlier INTERSECT selection.
            gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in catchment_init")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "catchment_init")
                vArray.Add("HydroID")
                vArray.Add("HydroID8_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between bndNodeAllCat_view and catchment_init...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_view")
            ' The key is the catchment HydroID of each node-catchment row, matched against the
            ' HydroID in catchment_init.
            vArray.Add("bndNodeAllCat_spj.HydroID_1")
            vArray.Add(tempWSName & "catchment_init")
            vArray.Add("HydroID")
            vArray.Add("KEEP_COMMON")
            ' KEEP_COMMON drops rows whose catchment is not among the initially chosen catchments.
            ' The neighbours selected at the start therefore take no part in the statistics built
            ' next.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Performing summary statistics to identify duplicate lowest junctions...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_view")
            vArray.Add(tempWSName & "bndNodeSelCat_Stats")
            ' One row per lowest boundary node of the chosen catchments. This table later decides
            ' which junctions go into lowestjunccopy.
            vArray.Add("bndNodeAllCat_spj.TARGET_FID COUNT")
            vArray.Add("bndNodeAllCat_spj.HydroID")
            ' Grouped by node HydroID, so a node that is lowest in two chosen catchments gives one
            ' row with a count of 2.
            gpTemp.Execute("Statistics_analysis", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in bndNodeAllCat_Stats")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "bndNodeSelCat_Stats")
                vArray.Add("bndNodeAllCat_spj_HydroID")
                vArray.Add("HydroID1234_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Deleting join for bndNodeAllCat_view")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add("bndNodeAllCat_view")
                    vArray.Add("catchment_init")
                    ' The join is removed by naming the joined table catchment_init. Failures are
                    ' ignored at both nesting levels.
                    gpTemp.Execute("RemoveJoin_Management", vArray, trackcancel)
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try


            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between bndNodeAllCat_view_view and bndNodeSelCat_Stats...")
            End If
            vArray = New VarArrayClass
            vArray.Add("bndNodeAllCat_view")
            vArray.Add("bndNodeAllCat_spj.HydroID")
            vArray.Add(tempWSName & "bndNodeSelCat_Stats")
            vArray.Add("bndNodeAllCat_spj_HydroID")
            vArray.Add("KEEP_COMMON")
            ' KEEP_COMMON ties the view to the nodes listed in bndNodeSelCat_Stats.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Create HydroJunction view...")
            End If
            vArray = New VarArrayClass
            vArray.Add(hydroJunctionLayer.FullDataPathFC)
            vArray.Add(hydroJunctionLayer.Name & "viewnew")
            vArray.Add("")
            ' View over every HydroJunction feature, with no FTYPE filter. The KEEP_COMMON join
            ' further down narrows it.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting junctions located on selected catchments and their neighbors...")
            End If
            vArray = New VarArrayClass
            vArray.Add(hydroJunctionLayer.Name & "viewnew")
            vArray.Add("INTERSECT")
            vArray.Add(tempWSName & CatchJunctionLayer.Name & "copy")
            vArray.Add("")
            vArray.Add("NEW_SELECTION")
            ' Junctions are selected against the catchment copy, which holds the chosen catchments
            ' and their neighbours.
            gpTemp.Execute("SelectLayerByLocation_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Create HydroJunction view...")
            End If
            vArray = New VarArrayClass
            vArray.Add(hydroJunctionLayer.Name & "viewnew")
            vArray.Add(hydroJunctionLayer.Name & "view")
            vArray.Add("")
            ' A second layer is made from the selected view, so it holds only the selected
            ' junctions and can take the join below.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between HydroJunction and unique lowest junctions...")
            End If
            vArray = New VarArrayClass
            vArray.Add(hydroJunctionLayer.Name & "view")
            vArray.Add("HydroID")
            vArray.Add(tempWSName & "bndNodeSelCat_Stats")
            vArray.Add("bndNodeAllCat_spj_HydroID")
            vArray.Add("KEEP_COMMON")
            ' KEEP_COMMON keeps only junctions listed in bndNodeSelCat_Stats, so lowestjunccopy
            ' holds just the lowest boundary junctions of the chosen catchments. Qualified names
            ' prefix its fields with the junction layer name, which gives the "<junction
            ' layer>_HydroID" column used further down.
            join = gpTemp.Execute("AddJoin_Management", vArray, trackcancel).ReturnValue

            If Not messages Is Nothing Then
                ' Reports the value that the join tool returned.
                messages.AddMessage("junction view path " & join)
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Copying lowest junction features...")
            End If
            vArray = New VarArrayClass

            vArray.Add(hydroJunctionLayer.Name & "view")
            vArray.Add(tempWSName & "\" & "lowestjunccopy")
            ' Writes the joined junctions to lowestjunccopy. That table is the target of the edge
            ' spatial join and of the per-row junction lookup in the end-point loop.
            gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

            Try
                ' The index is added only when neither check finds an existing one.
                If Not azUtils.FieldIndexExists(fcHydroEdge, "HydroID") And Not azUtils.FieldIndexExists(fcHydroEdge, "HydroID" & "_Index") Then
                    If Not messages Is Nothing Then
                        messages.AddMessage("Adding index on HydroID field in HydroEdge")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add(edgeLayer.FullDataPathFC)
                    vArray.Add("HydroID")
                    vArray.Add("HydroID" & "_Index")
                    vArray.Add("NON_UNIQUE")
                    vArray.Add("ASCENDING")
                    gpTemp.Execute("AddIndex_management", vArray, trackcancel)
                End If
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Create view of HydroEdges intesecting the selected catchment(s)...")
            End If
            vArray = New VarArrayClass
            vArray.Add(edgeLayer.FullDataPathFC)
            vArray.Add(edgeLayer.Name & "_in_view")
            vArray.Add("")
            ' View over the whole HydroEdge class. The next step narrows it by location.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting edges intersecting the selected catchments and their neighbors...")
            End If
            vArray = New VarArrayClass
            vArray.Add(edgeLayer.Name & "_in_view")
            vArray.Add("INTERSECT")
            ' Edges are selected against catchment_init, which holds only the initially chosen
            ' catchments.
            vArray.Add(tempWSName & "catchment_init")
            vArray.Add("")
            vArray.Add("NEW_SELECTION")

            gpTemp.Execute("SelectLayerByLocation_management", vArray, trackcancel)
            ' Starts as the view name and is replaced by the copy path when edges are network
            ' features.
            Dim tempLayer As String = edgeLayer.Name & "_in_view"

            ' Same rule as for the boundary nodes: network edges are copied out first and
            ' tempLayer names whichever input the spatial join reads.
            If isHydroEdgeLayeranETwork = True Then

                If Not messages Is Nothing Then
                    messages.AddMessage("Copying edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempLayer)
                ' Reassigned after the view has gone in as input, so the view is copied into
                ' "<edge layer>_net".
                tempLayer = tempWSName & edgeLayer.Name & "_net"
                vArray.Add(tempLayer)
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Performing spatial join between HydroEdges and lowest junctions candidates...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempLayer)
            vArray.Add(tempWSName & "\" & "lowestjunccopy")
            vArray.Add(tempWSName & "edgelowjct_spj")
            ' One-to-many: an edge touching two lowest junctions gives two rows, and KEEP_COMMON
            ' drops edges touching none. No search radius is passed here.
            vArray.Add("JOIN_ONE_TO_MANY")
            vArray.Add("KEEP_COMMON")
            vArray.Add("")
            vArray.Add("INTERSECT")
            gpTemp.Execute("SpatialJoin_analysis", vArray, trackcancel)

            Try
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Deleting join for " & hydroJunctionLayer.Name & "view")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add(hydroJunctionLayer.Name & "view")
                    vArray.Add("bndNodeSelCat_Stats")
                    ' The join on the junction view is removed before the view itself is deleted.
                    gpTemp.Execute("RemoveJoin_Management", vArray, trackcancel)
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting " & hydroJunctionLayer.Name & "view")
                End If
                vArray = New VarArrayClass
                vArray.Add(hydroJunctionLayer.Name & "view")
                ' lowestjunccopy already holds the joined junctions, so the view is no longer
                ' needed. Nothing is passed for trackcancel.
                gpTemp.Execute("Delete_management", vArray, Nothing)
            Catch ex As Exception

            End Try

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroID field in edgelowjct_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgelowjct_spj")
                vArray.Add("HydroID")
                vArray.Add("HydroID_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on HydroJunction_HydroID field in edgelowjct_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgelowjct_spj")
                ' Index on the junction HydroID column carried over from lowestjunccopy. The
                ' ConcatHID expression and later frequencies use this column.
                vArray.Add(hydroJunctionLayer.Name & "_" & "HydroID")
                vArray.Add("HydroID_1_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on DrainID field in edgelowjct_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgelowjct_spj")
                vArray.Add("DrainID")
                vArray.Add("DrainID_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try
            If Not messages Is Nothing Then
                messages.AddMessage("Adding ConcatHID field to edgelowjct_spj...")
            End If
            ' Both helper fields are TEXT because they hold concatenated strings, not numbers.
            GDBHelper.AddFieldToObjectClass(tempWSName & "edgelowjct_spj", "ConcatHID", "TEXT", exMessage)
            If Not messages Is Nothing Then
                messages.AddMessage("Adding ConcatLength field...")
            End If
            ' ConcatLength is filled only in the branch that handles duplicate groups.
            GDBHelper.AddFieldToObjectClass(tempWSName & "edgelowjct_spj", "ConcatLength", "TEXT", exMessage)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating ConcatHID field with Edge Drainid - Junction HydroID...")
            End If

            vArray = New VarArrayClass
            vArray.Add(tempWSName & "edgelowjct_spj")
            vArray.Add("ConcatHID")
            ' ConcatHID is the edge DrainID, an underscore and the junction HydroID, e.g. DrainID
            ' 12 and junction 345 give "12_345". The junction column is named with the catchment
            ' layer's HydroID field name, so the junction and catchment layers must use the same
            ' HydroID field name.
            vArray.Add("str" & "(" & "!" & edgeFcodeField.Name & "!" & ")" & " + " & """_""" & " + " & "str" & "(" & "!" & hydroJunctionLayer.Name & "_" & CatchJunctionLayerHydroID.Name & "!" & ")")
            vArray.Add("PYTHON")
            gpTemp.Execute("CalculateField_management", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on ConCatHID field in edgelowjct_spj")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgelowjct_spj")
                vArray.Add("ConcatHID")
                vArray.Add("ConcatHID_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            GDBHelper.AddFieldToObjectClass(tempWSName & "edgelowjct_spj", "JIDDRAINID", "TEXT", exMessage)

            If Not messages Is Nothing Then
                messages.AddMessage("Find frequency of ConcatHID...")
            End If

            vArray = New VarArrayClass
            vArray.Add(tempWSName & "edgelowjct_spj")
            vArray.Add(tempWSName & "edgejcat_Stats")
            vArray.Add("ConcatHID")
            vArray.Add("")
            ' FREQUENCY counts the edges of one drainage area that touch the same lowest junction.
            ' A value above 1 marks the groups handled in the block under the count check below.
            gpTemp.Execute("Frequency_analysis", vArray, trackcancel)

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Adding index on ConCatHID field in edgejcat_Stats")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgejcat_Stats")
                vArray.Add("ConcatHID")
                vArray.Add("ConcatHID1_Index")
                vArray.Add("NON_UNIQUE")
                vArray.Add("ASCENDING")
                gpTemp.Execute("AddIndex_management", vArray, trackcancel)
            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                messages.AddMessage("Create edgelowestjunct_view...")
            End If
            vArray = New VarArrayClass
            vArray.Add(tempWSName & "edgelowjct_spj")
            vArray.Add("edgelowestjunct_view")
            vArray.Add("")
            ' View over edgelowjct_spj so that joins and selections can be applied to it.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between edgelowestjunct_view and mainviewstats based on ConcatHID...")
            End If

            vArray = New VarArrayClass
            vArray.Add("edgelowestjunct_view")
            vArray.Add("ConcatHID")
            vArray.Add(tempWSName & "edgejcat_Stats")
            vArray.Add("ConcatHID")
            vArray.Add("KEEP_COMMON")
            ' Every ConcatHID in edgelowjct_spj appears in edgejcat_Stats, so KEEP_COMMON keeps
            ' all rows. The join stays for the rest of the run, which is why later clauses on this
            ' view qualify fields as "edgejcat_Stats." and "edgelowjct_spj.".
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Select edges having Frequency > 1...")
            End If

            vArray = New VarArrayClass
            vArray.Add("edgelowestjunct_view")
            vArray.Add("NEW_SELECTION")
            vArray.Add("edgejcat_Stats.FREQUENCY > 1")
            ' Example: DrainID 12 with two edges touching junction 345 gives "12_345" a FREQUENCY
            ' of 2, and both rows are selected.
            gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

            vArray = New VarArrayClass
            vArray.Add("edgelowestjunct_view")
            ' GetOutput(0) is the number of selected rows, returned as text.
            Dim varResult As String = gpTemp.Execute("GetCount_management", vArray, trackcancel).GetOutput(0).GetAsText()

            ' GetCount returns text; the IsNumeric test keeps a non-numeric result from reaching
            ' CDbl. bndFlag records that duplicate groups exist, which later decides whether the
            ' duplicate tables are built.
            If IsNumeric(varResult) AndAlso CDbl(varResult) > 0 Then

                bndFlag = True
                If Not messages Is Nothing Then
                    messages.AddMessage("Identify edges having Frequency > 1 (more than one edge intersecting lower junction within a catchment)...")
                End If

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_view")
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add("")
                ' Made from the selected view, so this layer holds only rows of groups with more
                ' than one edge, still joined with edgejcat_Stats.
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Populating ConcatLength field...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                ' The field is qualified because the source view is joined.
                vArray.Add("edgelowjct_spj.ConcatLength")
                ' ConcatLength appends the edge length rounded to 4 decimals to ConcatHID, e.g.
                ' "12_345" and 87.12341 give "12_345_87.1234". Lengths that differ only past the
                ' fourth decimal therefore fall into the same group.
                vArray.Add("str" & "(" & "!" & "edgelowjct_spj.ConcatHID" & "!" & ")" & " + " & """_""" & " + " & _
                    "str" & "(" & "round(" & "!" & "edgelowjct_spj.Shape_Length" & "!" & ", 4)" & ")")
                vArray.Add("PYTHON")
                gpTemp.Execute("CalculateField_management", vArray, trackcancel)

                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Adding index on ConCatHID field in edgelowestjunct_multiple")
                    End If
                    vArray = New VarArrayClass
                    ' The index goes on the base table edgelowjct_spj, whose ConcatLength column
                    ' the layer shows.
                    vArray.Add(tempWSName & "edgelowjct_spj")
                    vArray.Add("ConcatLength")
                    vArray.Add("ConcatLength_Index")
                    vArray.Add("NON_UNIQUE")
                    vArray.Add("ASCENDING")
                    gpTemp.Execute("AddIndex_management", vArray, trackcancel)
                Catch ex As Exception

                End Try

                If Not messages Is Nothing Then
                    messages.AddMessage("Comparing length of multiple edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add(tempWSName & "edgejcatmultiple_Stats")
                vArray.Add("edgelowjct_spj.ConcatLength")
                vArray.Add("edgelowjct_spj." + hydroJunctionLayer.Name + "_HydroID")
                ' Counts rows per ConcatLength, that is per drainage area, junction and rounded
                ' length, into edgejcatmultiple_Stats. The key column there becomes
                ' "edgelowjct_spj_ConcatLength".
                gpTemp.Execute("Frequency_analysis", vArray, trackcancel)


                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Adding index on ConCatLength field in edgejcatmultiple_Stats")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add(tempWSName & "edgejcatmultiple_Stats")
                    vArray.Add("edgelowjct_spj_ConcatLength")
                    vArray.Add("ConcatLength1_Index")
                    vArray.Add("NON_UNIQUE")
                    vArray.Add("ASCENDING")
                    gpTemp.Execute("AddIndex_management", vArray, trackcancel)
                Catch ex As Exception

                End Try

                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between edgelowestjunct_multiple and edgejcatmultiple_Stats...")
                End If

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add("edgelowjct_spj.ConcatLength")
                vArray.Add(tempWSName & "edgejcatmultiple_Stats")
                vArray.Add("edgelowjct_spj_ConcatLength")
                ' No join type is passed, so the tool's default applies. The layer now shows both
                ' FREQUENCY counts side by side for the comparison below.
                gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edges having different lengths...")
                End If

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add("NEW_SELECTION")
                ' A ConcatHID group whose count differs from the count of its
                ' ConcatHID-plus-length subgroup holds edges of different lengths. Example: three
                ' rows for "12_345", two of length 87.1234 and one of 40.5, compare 3 against 2
                ' and 3 against 1, so all three are selected. Two rows both of length 87.1234
                ' compare 2 against 2 and are left out.
                vArray.Add("edgejcat_Stats.FREQUENCY <> edgejcatmultiple_Stats.FREQUENCY")
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                ' Count of rows in groups with differing lengths. Only a positive count builds
                ' edgemultiplecopy and starts the end-point loop.
                varResult = gpTemp.Execute("GetCount_management", vArray, trackcancel).GetOutput(0).GetAsText()

                If IsNumeric(varResult) AndAlso CDbl(varResult) > 0 Then

                    If Not messages Is Nothing Then
                        messages.AddMessage("Identify edges having different lengths...")
                    End If

                    vArray = New VarArrayClass
                    vArray.Add("edgelowestjunct_multiple")
                    vArray.Add("edgelowestjunct_multiplecheck")
                    vArray.Add("")
                    ' Layer holding only the selected rows with differing lengths.
                    gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


                    If Not messages Is Nothing Then
                        messages.AddMessage("Copying edgemultiplecopy features...")
                    End If

                    vArray = New VarArrayClass
                    vArray.Add("edgelowestjunct_multiplecheck")
                    vArray.Add(tempWSName & "edgemultiplecopy")
                    ' edgemultiplecopy is the table that the cursor loop reads row by row.
                    gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

                    ' Reached only when edges of differing lengths exist. Otherwise
                    ' edgeLowestJncMultipleFeat keeps its initial Nothing and the loop below is
                    ' skipped.
                    lowestJncFC = gpUtilities2.OpenFeatureClassFromString(tempWSName & "edgemultiplecopy")

                    ' Search with no filter and a non-recycling cursor returns every row as its
                    ' own feature object.
                    edgeLowestJncMultipleFeatCursor = lowestJncFC.Search(Nothing, False)
                    ' Copying the joined view flattens "edgelowjct_spj.X" into "edgelowjct_spj_X",
                    ' so the field lookups use the underscore form.
                    lowerJctJDIndex = lowestJncFC.Fields.FindField("edgelowjct_spj_" & hydroJunctionLayer.Name & "_HydroID")
                    ' The edge HydroID column. It supplies the first value of each pair added to
                    ' whereClause.
                    CatchSinkPointIndex = lowestJncFC.Fields.FindField("edgelowjct_spj_HydroID")
                    edgeLowestJncMultipleFeat = edgeLowestJncMultipleFeatCursor.NextFeature

                End If

                ' Nothing here means no rows with differing lengths were found. The lowestjunccopy
                ' index, the progress bar and the loop are then all skipped.
                If Not edgeLowestJncMultipleFeat Is Nothing Then

                    Try
                        If Not messages Is Nothing Then
                            messages.AddMessage("Adding index on HydroID field in lowestjunccopy...")
                        End If
                        vArray = New VarArrayClass
                        vArray.Add(tempWSName & "lowestjunccopy")
                        vArray.Add(hydroJunctionLayer.Name & "_" & lowerJctHydroIDField.Name)
                        ' The index name is the HydroID field name plus "_Index".
                        vArray.Add(lowerJctHydroIDField.Name & "_Index")
                        vArray.Add("NON_UNIQUE")
                        vArray.Add("ASCENDING")
                        gpTemp.Execute("AddIndex_management", vArray, trackcancel)
                    Catch ex As Exception

                    End Try

                    ' Cleared before the loop so the clause holds only pairs found in this run.
                    whereClause = ""

                    ' Opened by path so each edge row can look up its junction's geometry.
                    lowestJncFeatureClass = gpUtilities2.OpenFeatureClassFromString(tempWSName & "lowestjunccopy")
                    Dim LowerjctHydroIDIndex As Integer = lowestJncFeatureClass.Fields.FindField(hydroJunctionLayer.Name & "_HydroID")

                    Try
                        If Not trackcancel Is Nothing Then
                            ' If trackcancel is not an IStepProgressor the cast throws, the error
                            ' is ignored, and the loop runs without a progress bar.
                            applicaProgressor = CType(trackcancel, IStepProgressor)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Row count of edgemultiplecopy, used in the message and the progress range.
                    bndView = lowestJncFC.FeatureCount(Nothing)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Looping though " & bndView & " potential multiple edges...")
                    End If

                    If Not (applicaProgressor Is Nothing) Then
                        applicaProgressor.MinRange = 0
                        ' Each row advances the bar by one step when trackcancel is present.
                        applicaProgressor.MaxRange = bndView * 2
                        applicaProgressor.StepValue = 1
                        applicaProgressor.Message = "Verifying that potential multiple edges are connected to junction through end point..."
                        applicaProgressor.Position = 0
                        applicaProgressor.Show()
                    End If

                    ' One pass per row of edgemultiplecopy. Each pass decides whether that
                    ' edge-junction pair stays.
                    While Not edgeLowestJncMultipleFeat Is Nothing
                        If Not (trackcancel Is Nothing) Then
                            ' On cancel the message becomes the function result. The Finally block
                            ' still runs, so the geoprocessor settings are restored and the COM
                            ' objects released.
                            If trackcancel.Continue = False Then
                                exMessage = "Operation cancelled by the user!"
                                DefineOverlandPreferentialNodeLinkOld10_1 = exMessage
                                Exit Function
                            End If
                            If Not (applicaProgressor Is Nothing) Then
                                ' The bar steps only when cancellation tracking is available,
                                ' because the step sits inside that check.
                                applicaProgressor.Step()
                            End If
                        End If
                        ' ShapeCopy gives the edge geometry as a copy, and the distance query
                        ' reads that copy.
                        exCSingleLine = CType(edgeLowestJncMultipleFeat.ShapeCopy, ICurve)
                        ' The row's junction HydroID. It is used both in the lookup below and in
                        ' any pair added to whereClause.
                        lowestJncObject = edgeLowestJncMultipleFeat.Value(lowerJctJDIndex)

                        Qfilter = New QueryFilterClass
                        ' CInt requires the junction HydroID to fit in an Int32. A larger value
                        ' raises an OverflowException, which the outer Catch reports.
                        Qfilter.WhereClause = hydroJunctionLayer.Name & "_HydroID=" & CInt(lowestJncObject)
                        ' The filter reads, for example, "HydroJunction_HydroID=345" when the
                        ' junction layer is named HydroJunction.
                        lowestJncCursor = lowestJncFeatureClass.Search(Qfilter, False)
                        ' Only the first matching junction row is used.
                        lowestJncFeature = lowestJncCursor.NextFeature
                        ' New point that receives the location on the edge nearest the junction.
                        pointonCurve = New PointClass
                        ' With asRatio False, z1 receives the distance along the edge from its
                        ' start to the point nearest the junction. A junction at the start gives 0
                        ' and one at the end gives the edge length. Any value in between means the
                        ' edge meets the junction away from its ends. If no row in lowestjunccopy
                        ' matched, lowestJncFeature is Nothing and this call throws, ending the
                        ' run through the outer Catch.
                        exCSingleLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, lowestJncFeature.ShapeCopy, False, pointonCurve, z1, z2, split)

                        ' the junction must lie at one end of the edge
                        bAtEdgeEnd = False
                        ' A distance of 0.0 means the junction lies nearest the edge's start
                        ' point.
                        If z1 = 0.0 Then
                            bAtEdgeEnd = True
                        Else
                            ' Both sides are rounded to 6 decimals so a junction sitting on the
                            ' end still matches despite floating error. For example, length
                            ' 87.1234567 and z1 87.12345671 both become 87.123457. The start is
                            ' tested by exact equality only.
                            If System.Math.Round(z1, 6) = System.Math.Round(exCSingleLine.Length, 6) Then
                                bAtEdgeEnd = True
                            End If
                        End If

                        ' Each edge that fails the end-point test adds one (edge HydroID, junction
                        ' HydroID) pair to the OR clause. Only that edge's row for that junction
                        ' is deleted, so the same edge is kept where it ends at another lowest
                        ' junction. Field names carry the "edgelowjct_spj." prefix because the
                        ' clause is applied to the joined view edgelowestjunct_view.
                        If bAtEdgeEnd = False Then
                            If whereClause = "" Then
                                ' Example: edge 501 at junction 345, with the junction layer named
                                ' HydroJunction, gives "(edgelowjct_spj.HydroID = 501 AND
                                ' edgelowjct_spj.HydroJunction_HydroID = 345)".
                                whereClause = "(edgelowjct_spj.HydroID = " & edgeLowestJncMultipleFeat.Value(CatchSinkPointIndex) & " AND edgelowjct_spj." & hydroJunctionLayer.Name & "_HydroID = " & lowestJncObject & ")"
                            Else
                                whereClause = whereClause & " OR (edgelowjct_spj.HydroID = " & edgeLowestJncMultipleFeat.Value(CatchSinkPointIndex) & " AND edgelowjct_spj." & hydroJunctionLayer.Name & "_HydroID =  " & lowestJncObject & ")"
                            End If

                        End If
                        ' Releasing per iteration keeps one cursor, feature, point and filter per
                        ' edge from accumulating. Setting each to Nothing stops Finally from
                        ' releasing them a second time.
                        If Not lowestJncCursor Is Nothing Then
                            Marshal.ReleaseComObject(lowestJncCursor)
                            lowestJncCursor = Nothing
                        End If
                        If Not lowestJncFeature Is Nothing Then
                            Marshal.ReleaseComObject(lowestJncFeature)
                            lowestJncFeature = Nothing
                        End If

                        If Not pointonCurve Is Nothing Then
                            Marshal.ReleaseComObject(pointonCurve)
                            pointonCurve = Nothing
                        End If

                        If Not Qfilter Is Nothing Then
                            Marshal.ReleaseComObject(Qfilter)
                            Qfilter = Nothing
                        End If
                        ' Advances the cursor. A Nothing result ends the loop.
                        edgeLowestJncMultipleFeat = edgeLowestJncMultipleFeatCursor.NextFeature


                    End While

                End If

                If Not applicaProgressor Is Nothing Then
                    ' Hide runs whether or not the loop ran, as long as a progressor was found.
                    applicaProgressor.Hide()
                End If

                If Not edgeLowestJncMultipleFeatCursor Is Nothing Then
                    ' Released and set to Nothing here so Finally does not release it again.
                    Marshal.ReleaseComObject(edgeLowestJncMultipleFeatCursor)
                    edgeLowestJncMultipleFeatCursor = Nothing
                End If


                If Not messages Is Nothing Then
                    messages.AddMessage("Creating selection of valid edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_view")
                ' Clears the FREQUENCY > 1 selection so the deletion below acts only on rows
                ' picked by whereClause.
                vArray.Add("CLEAR_SELECTION")
                vArray.Add("")

                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                If whereClause <> "" Then

                    If Not messages Is Nothing Then
                        messages.AddMessage("Select invalid duplicates...")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add("edgelowestjunct_view")
                    vArray.Add("NEW_SELECTION")
                    vArray.Add(whereClause)
                    ' whereClause holds only pairs from groups with more than one edge, so rows of
                    ' single-edge groups cannot be chosen.
                    gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Delete invalid duplicates...")
                    End If
                    vArray = New VarArrayClass
                    vArray.Add("edgelowestjunct_view")
                    ' DeleteRows removes the selected rows from edgelowjct_spj itself, not only
                    ' from the view. The whereClause check above keeps this from running with
                    ' no selection, where every row of the view would be deleted.
                    gpTemp.Execute("DeleteRows", vArray, trackcancel)


                End If


            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Create view with valid connected edges...")
            End If
            vArray = New VarArrayClass
            vArray.Add("edgelowestjunct_view")
            vArray.Add("edgelowestjunct_valid")
            vArray.Add("")
            ' Layer over edgelowjct_spj made after any deletions, so removed pairs no longer reach
            ' HydroEdge.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Create view for edges...")
            End If
            vArray = New VarArrayClass
            vArray.Add(edgeLayer.FullDataPathFC)
            vArray.Add(edgeLayer.Name & "view")
            ' Second view of the whole HydroEdge class. The join below limits it.
            gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between HydroEdge and valid edges...")
            End If
            vArray = New VarArrayClass
            vArray.Add(edgeLayer.Name & "view")
            vArray.Add("HydroID")
            vArray.Add("edgelowestjunct_valid")
            ' The valid layer is matched on the edge HydroID that edgelowjct_spj carries.
            vArray.Add("edgelowjct_spj.HydroID")
            vArray.Add("KEEP_COMMON")
            ' The KEEP_COMMON join limits the HydroEdge view to edges whose HydroID appears in
            ' edgelowestjunct_valid. It must come before the two field calculations below. Those
            ' write into the source HydroEdge feature class and would otherwise reach every edge
            ' in it.
            gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating IsPreferred field...")
            End If

            vArray = New VarArrayClass
            vArray.Add(edgeLayer.Name & "view")
            vArray.Add(edgeIsPreferredField.Name)
            vArray.Add("1")
            vArray.Add("PYTHON")
            ' The PYTHON expression "1" writes the value 1 to IsPreferred on each joined edge.
            gpTemp.Execute("CalculateField_management", vArray, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Initialize FlowDir with 1 (with digitized) for all preferred edges...")
            End If
            vArray = New VarArrayClass
            vArray.Add(edgeLayer.Name & "view")
            vArray.Add(edgeFlowDirField.Name)
            vArray.Add("1")
            vArray.Add("PYTHON")
            ' Writes 1 to FlowDir on the same joined edges. It runs even when the duplicate branch
            ' was skipped.
            gpTemp.Execute("CalculateField_management", vArray, trackcancel)


            ' This block runs only when some ConcatHID had FREQUENCY > 1. It builds temporary
            ' tables and writes nothing back to HydroEdge in this function.
            If bndFlag = True Then
                'View valid duplicate edges

                If Not messages Is Nothing Then
                    messages.AddMessage("Select valid duplicate edges...")
                End If

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add("NEW_SELECTION")
                ' Selects rows whose drainage area, junction and rounded length all repeat, i.e.
                ' duplicates of equal length.
                vArray.Add("edgejcatmultiple_Stats.FREQUENCY >1")
                ' edgelowestjunct_multiple still carries its join with edgejcatmultiple_Stats from
                ' the length comparison.
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Create view with valid duplicate edges...")
                End If

                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_multiple")
                vArray.Add("edgedupl_valid")
                vArray.Add("")
                ' Made from the selection, so edgedupl_valid holds only duplicates of equal
                ' length.
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Performing summary statistics to identify minimum HydroID for duplicates...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupl_valid")
                vArray.Add("edgedupl_valid_MinHID")
                vArray.Add("edgelowjct_spj.HydroID MIN")
                vArray.Add("edgelowjct_spj.DrainID")
                ' Grouped by DrainID, this gives for each drainage area the smallest edge HydroID
                ' among its equal-length duplicates, in field MIN_edgelowjct_spj_HydroID.
                gpTemp.Execute("Statistics_analysis", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between edgedupl_valid and edgedupl_valid_MinHID...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupl_valid")
                vArray.Add("edgelowjct_spj.HydroID")
                vArray.Add("edgedupl_valid_MinHID")
                vArray.Add("MIN_edgelowjct_spj_HydroID")
                vArray.Add("KEEP_ALL")
                ' The KEEP_ALL join matches each edge HydroID against the minimum of its DrainID
                ' group. The MIN field is therefore non-null only on the edge with the smallest
                ' HydroID per DrainID. For example, HydroIDs 501 and 503 in DrainID 12 leave 501
                ' as the single representative.
                gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select unique duplicate...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupl_valid")
                vArray.Add("NEW_SELECTION")
                vArray.Add("edgedupl_valid_minHID.MIN_edgelowjct_spj_HydroID IS NOT NULL")
                ' Keeps one representative edge per drainage area.
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Create view with unique duplicate...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupl_valid")
                vArray.Add("edgeduplicate_single")
                vArray.Add("")
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Copying single duplicate edge features...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeduplicate_single")
                vArray.Add(tempWSName & "edgeduplicate_single_copy")
                ' The copy flattens names to edgelowjct_spj_HydroID and edgelowjct_spj_<junction
                ' layer>_HydroID, which the join and query table below use.
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Looking for duplicates connected to duplicates...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeduplicate_single")
                vArray.Add("edgedupToDupl_freq")
                vArray.Add("edgelowjct_spj." + hydroJunctionLayer.Name + "_HydroID")
                vArray.Add("")
                ' Counts representatives per lowest junction. A count above 1 means
                ' representatives from more than one drainage area end at the same junction.
                gpTemp.Execute("Frequency_analysis", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Create view single duplicate connected to single duplicates...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupToDupl_freq")
                vArray.Add("edgedupToDupl_freq_view")
                vArray.Add("Frequency>1")
                ' Table view limited to junctions that have more than one representative.
                gpTemp.Execute("MakeTableView_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between edgeduplicate_single and edgedupToDupl_freq_view...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeduplicate_single")
                vArray.Add("edgelowjct_spj." + hydroJunctionLayer.Name + "_HydroID")
                vArray.Add("edgedupToDupl_freq_view")
                vArray.Add("edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID")
                vArray.Add("KEEP_COMMON")
                ' KEEP_COMMON leaves only representatives whose junction appears in that limited
                ' view.
                gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting edges with Frequency>1...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeduplicate_single")
                vArray.Add("NEW_SELECTION")
                vArray.Add("edgedupToDupl_freq.FREQUENCY > 1")
                ' Selects those representatives for copying.
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Identify edges with non duplicate edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeduplicate_single")
                vArray.Add("edgedupToDupl_View")
                vArray.Add("")
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Copying edgedupToDupl features...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgedupToDupl_View")
                vArray.Add(tempWSName & "edgedupToDupl")
                ' edgedupToDupl keeps the representatives that share a junction with another
                ' representative.
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edges with non duplicate edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_view")
                vArray.Add("NEW_SELECTION")
                ' Edges whose ConcatHID occurs only once.
                vArray.Add("edgejcat_Stats.FREQUENCY < 2 OR edgejcat_Stats.FREQUENCY IS NULL")
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Identify edges with non duplicate edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgelowestjunct_view")
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("")
                ' Layer with only the non-duplicated edges, still joined with edgejcat_Stats.
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("joining connected edges and duplicate and connected edges through JunctionID...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("edgelowjct_spj." + hydroJunctionLayer.Name + "_HydroID")
                vArray.Add(tempWSName & "edgeduplicate_single_copy")
                vArray.Add("edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID")
                vArray.Add("KEEP_ALL")
                ' KEEP_ALL keeps every non-duplicated edge. The joined junction field is non-null
                ' only where that edge shares its lowest junction with a duplicate representative.
                gpTemp.Execute("AddJoin_Management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edges with non duplicate edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("NEW_SELECTION")
                ' Picks the non-duplicated edges that share a junction with a representative.
                vArray.Add("edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID IS NOT NULL")
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Identify edges with non duplicate edges...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("edgeconnToDuplicates_Only")
                vArray.Add("")
                ' edgeconnToDuplicates_Only holds that set.
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edges with non duplicate edges and non connected to duplicates...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("NEW_SELECTION")
                vArray.Add("edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID IS NULL")
                ' Picks the complement: non-duplicated edges with no representative at their
                ' junction.
                gpTemp.Execute("SelectLayerByAttribute_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Identify edges with non duplicate edges and non connected to duplicates...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_View")
                vArray.Add("edgeNonDuplNotconn_Only")
                vArray.Add("")
                ' That complement becomes edgeNonDuplNotconn_Only.
                gpTemp.Execute("MakeFeatureLayer_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Copying edgeconnToDuplicates_Only...")
                End If
                vArray = New VarArrayClass
                vArray.Add("edgeconnToDuplicates_Only")
                vArray.Add(tempWSName & "edgeconnToDuplicates_Only_Copy")
                ' Copied so the query table below reads it from the file geodatabase under
                ' flattened field names.
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Creating query table QueryTableDuplicateConn...")
                End If
                vArray = New VarArrayClass
                vArray.Add(tempWSName & "edgeduplicate_single_copy;" & tempWSName & "edgeconnToDuplicates_Only_Copy")
                vArray.Add("QueryTableDuplicateConn")
                ' Key fields are requested with an empty key list. The field list keeps the
                ' representative's Shape and three HydroIDs, and "#" fills the alias position of
                ' each entry.
                vArray.Add("USE_KEY_FIELDS")
                vArray.Add("")
                vArray.Add("edgeduplicate_single_copy.Shape #;edgeduplicate_single_copy.edgelowjct_spj_HydroID #;edgeconnToDuplicates_Only_Copy.edgelowjct_spj_HydroID #;edgeduplicate_single_copy.edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID #")
                ' Pairs each duplicate representative with every non-duplicated edge at the same
                ' lowest junction. One representative at a junction with two such edges gives two
                ' rows.
                vArray.Add("edgeconnToDuplicates_Only_Copy.edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID" + " = " + "edgeduplicate_single_copy.edgelowjct_spj_" + hydroJunctionLayer.Name + "_HydroID")
                gpTemp.Execute("MakeQueryTable_management", vArray, Nothing)


                If Not messages Is Nothing Then
                    messages.AddMessage("Copying QueryTableDuplicateConn...")
                End If
                vArray = New VarArrayClass
                vArray.Add("QueryTableDuplicateConn")
                vArray.Add(tempWSName & "QueryTableDuplicateConn_copy")
                ' CopyFeatures works here because the query table includes the representative's
                ' Shape. The flattened names that result, such as
                ' "edgeduplicate_single_copy_edgelowjct_spj_HydroID", are what the CONHIDS
                ' expression reads.
                gpTemp.Execute("CopyFeatures_management", vArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Adding CONHIDS field to QueryTableDuplicateConn...")
                End If
                ' CONHIDS is TEXT because it holds a joined string.
                GDBHelper.AddFieldToObjectClass(tempWSName & "QueryTableDuplicateConn_copy", "CONHIDS", "TEXT", exMessage)

                If Not messages Is Nothing Then
                    messages.AddMessage("Populating CONHIDS field with Sink Point HydroID...")
                End If

                vArray = New VarArrayClass
                vArray.Add(tempWSName & "QueryTableDuplicateConn_copy")
                vArray.Add("CONHIDS")
                ' CONHIDS is the representative edge HydroID, an underscore and the connected edge
                ' HydroID, e.g. "501_777".
                vArray.Add("str" & "(" & "!" & "edgeduplicate_single_copy_edgelowjct_spj_HydroID" & "!" & ")" & " + " & """_""" & " + " & "str" & "(" & "!" & "edgeconnToDuplicates_Only_Copy_edgelowjct_spj_HydroID" & "!" & ")")
                vArray.Add("PYTHON")
                gpTemp.Execute("CalculateField_management", vArray, trackcancel)

            End If


        Catch ex As Exception
            If Not gpUtilities2 Is Nothing Then
                ' Skipped only if creating gpUtilities2 itself failed. True is passed to the edit
                ' session cleanup.
                gpUtilities2.CleanupEditSession(True)
            End If
            ' exMessage gets the full exception text and the same text is returned. On success
            ' exeMessage is never assigned, so the function returns Nothing.
            exMessage = ex.ToString()
            exeMessage = ex.ToString()
        Finally

            ' gpTemp is Nothing when the failure came before it was created. In that case none of
            ' the saved settings are written back.
            If Not gpTemp Is Nothing Then
                gpTemp.OverwriteOutput = overwriteOutput
                gpTemp.AddOutputsToMap = addOutputsToMap
                ' Restores the qualifiedFieldNames value read at the start, also after a failure
                ' or a cancel.
                gpTemp.SetEnvironmentValue("qualifiedFieldNames", qualifiedNamesFields)

            End If
            ' GC.Collect and WaitForPendingFinalizers let finalizers release COM wrappers nothing
            ' references before the explicit releases below.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not lowestJncFeatureClass Is Nothing Then
                ' Each release is guarded by a null check and followed by setting the variable to
                ' Nothing, so no object is released twice.
                Marshal.ReleaseComObject(lowestJncFeatureClass)
                lowestJncFeatureClass = Nothing
            End If
            If Not lowestJncCursor Is Nothing Then
                Marshal.ReleaseComObject(lowestJncCursor)
                lowestJncCursor = Nothing
            End If
            If Not Qfilter Is Nothing Then
                Marshal.ReleaseComObject(Qfilter)
                Qfilter = Nothing
            End If

            If Not pWS Is Nothing Then
                ' Releasing the workspace object does not remove the scratch geodatabase or the
                ' tables written into it.
                Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If

            If Not edgeLowestJncMultipleFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(edgeLowestJncMultipleFeatCursor)
                edgeLowestJncMultipleFeatCursor = Nothing
            End If
            ' lowestJncFC was opened on edgemultiplecopy, and only in the branch with differing
            ' lengths.
            If Not lowestJncFC Is Nothing Then
                Marshal.ReleaseComObject(lowestJncFC)
                lowestJncFC = Nothing
            End If
            ' Non-null only when the loop was left early by cancellation or an exception.
            If Not edgeLowestJncMultipleFeat Is Nothing Then
                Marshal.ReleaseComObject(edgeLowestJncMultipleFeat)
                edgeLowestJncMultipleFeat = Nothing
            End If
        End Try

        ' On cancel, Exit Function has already set the result, so this line is not reached.
        DefineOverlandPreferentialNodeLinkOld10_1 = exeMessage

    End Function

End Class
