' Rebuilds the group link and group node feature classes from scratch. It empties both, copies the
' synthetic-channel edges that touch stream-confluence or drainage-outlet group junctions into
' group links, copies the junctions those edges touch into group nodes, and assigns HydroIDs to
' both. It then creates a temporary file geodatabase whose path is handed to a chain of GDBHelper
' steps. These steps find the lowest junction along group basin boundaries, merge edges at those
' junctions, at point structures and via linear structures, and extend links upstream and then
' downstream. One GeoProcessor carries the temporary layer views between tool calls, and its
' settings are restored in the Finally block on every exit. The result is a status string: the
' success text, a helper's exMessage, "True" when no lowest junction exists, or the exception
' text.
Option Strict Off
Option Explicit On
Imports System.IO

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.DataSourcesFile


Partial Public Class ArcHydroOp


    ''' <summary>
    ''' groupBasinGPValue goes only to IdentifyLowestJunctionOnBoundary, connectionHash only to
    ''' MergeEdgesConnectedatPointStructure, and debug only to
    ''' SetFlowDirectionUsingPreferentialLink. messages may be Nothing, and every progress line is
    ''' guarded for that. exMessage is filled either by the helpers or by the outer Catch.
    ''' </summary>
    Public Shared Function GenerateGroupLink(ByVal apLayers As ApLayers, ByVal groupBasinGPValue As String,
                                             ByRef connectionHash As Hashtable, ByVal debug As Integer,
                                             ByRef trackcancel As ITrackCancel,
                                             ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGPUtilities As IGPUtilities2
        Dim ipFeatureClass As IFeatureClass

        Dim ptempWorkspace As IWorkspace

        Dim qf As IQueryFilter

        Dim gpProcessor As GeoProcessor
        Dim OverwriteOutput As Boolean
        Dim AddOutputsToMap As Boolean
        Dim preQualifiedFieldNames As String

        Dim pGroupBasinLayer As ApLayer
        Dim gpbasinFeatClass As IFeatureClass
        Dim catchIDField As ApField

        Dim pGroupJunctionLayer As ApLayer
        Dim gpJunctionFeatClass As IFeatureClass
        Dim gpJunctiontypeField As ApField
        Dim gpJunctionElevField As ApField

        Dim pHydroEdgeLayer As ApLayer
        Dim pHydroEdgeFC As IFeatureClass
        Dim edgeFTypeField As ApField

        Dim pCatchmentLayer As ApLayer
        Dim pPreferentialLinkLayer As ApLayer

        Dim pGroupNodeLayer As ApLayer

        Dim pGroupLinkLayer As ApLayer
        Dim groupLinkFC As IFeatureClass

        Dim groupDrainIDField As ApField

        Dim cursor As IFeatureCursor
        Dim pInsertCursor As IFeatureCursor
        Dim pEdgeCursor As IFeatureCursor
        Dim pLinkCursor As IFeatureCursor
        Dim pNodeCursor As IFeatureCursor
        Dim pJunctionCursor As IFeatureCursor
        Dim groupbasinCursor As IFeatureCursor

        Dim parameters As IVariantArray
        Dim nFcount As Long

        Dim groupBasinHID As Hashtable
        groupBasinHID = New Hashtable

        Try
            Dim aprops As New ApFramework.ApUtilsGen

            pGPUtilities = New GPUtilitiesClass
            Dim feature As IFeature

            gpProcessor = New GeoProcessor
            ' The caller's OverwriteOutput and AddOutputsToMap values are saved here so the
            ' Finally block can put them back. Overwrite is forced on so the "_streams" and
            ' "_dendritic" views can be recreated under the same names on a later run, and
            ' add-to-map is forced off so those views stay out of the map.
            OverwriteOutput = gpProcessor.OverwriteOutput
            AddOutputsToMap = gpProcessor.AddOutputsToMap
            gpProcessor.OverwriteOutput = True
            gpProcessor.AddOutputsToMap = False

            ' The previous qualifiedFieldNames environment value is kept for the Finally block,
            ' which restores it after the tools below have run with qualified names switched on.
            preQualifiedFieldNames = gpProcessor.GetEnvironmentValue("qualifiedFieldNames")
            gpProcessor.SetEnvironmentValue("qualifiedFieldNames", "True")

            '//Get Group Basin Layer
            pGroupBasinLayer = apLayers.GetApLayerByTagName("GroupBasin")
            gpbasinFeatClass = CType(pGroupBasinLayer.pLayer, IFeatureLayer).FeatureClass
            ' Each layer's fields are set up against its feature class before any
            ' GetApFieldByTagName lookup on that layer, and the same order is kept for the
            ' junction, edge and link layers below.
            pGroupBasinLayer.Fields.UpdateFieldsIndex(gpbasinFeatClass)

            catchIDField = pGroupBasinLayer.Fields.GetApFieldByTagName("HYDROID")
            ' The name of the field tagged ISPITTED becomes the where clause of the basin query
            ' further down.
            Dim isPittedField As ApField = pGroupBasinLayer.Fields.GetApFieldByTagName("ISPITTED")


            '//Get Group Junction Layer
            pGroupJunctionLayer = apLayers.GetApLayerByTagName("GroupJunction")
            gpJunctionFeatClass = CType(pGroupJunctionLayer.pLayer, IFeatureLayer).FeatureClass
            pGroupJunctionLayer.Fields.UpdateFieldsIndex(gpJunctionFeatClass)

            ' FTYPE drives the dendritic junction filter and is also passed to
            ' IdentifyLowestJunctionOnBoundary.
            gpJunctiontypeField = pGroupJunctionLayer.Fields.GetApFieldByTagName("FTYPE")
            gpJunctionElevField = pGroupJunctionLayer.Fields.GetApFieldByTagName("ELEV")

            '//Get HydroEdge Layer
            pHydroEdgeLayer = apLayers.GetApLayerByTagName("HydroEdge")
            pHydroEdgeFC = CType(pHydroEdgeLayer.pLayer, IFeatureLayer).FeatureClass
            pHydroEdgeLayer.Fields.UpdateFieldsIndex(pHydroEdgeFC)
            ' The actual field name behind the FTYPE tag is used in the Synthetic Channel filter,
            ' so the tag may map to any column name.
            edgeFTypeField = pHydroEdgeLayer.Fields.GetApFieldByTagName("FTYPE")

            '//Get Catchment Layer 
            pCatchmentLayer = apLayers.GetApLayerByTagName("Catchment")

            '//Get Preferential Link Layer 
            pPreferentialLinkLayer = apLayers.GetApLayerByTagName("PreferentialLink")

            '//Get Group Node Layer
            pGroupNodeLayer = apLayers.GetApLayerByTagName("GroupNode")

            '//Get Group Link Layer
            pGroupLinkLayer = apLayers.GetApLayerByTagName("GroupLink")
            groupLinkFC = CType(pGroupLinkLayer.pLayer, IFeatureLayer).FeatureClass
            pGroupLinkLayer.Fields.UpdateFieldsIndex(groupLinkFC)
            groupDrainIDField = pGroupLinkLayer.Fields.GetApFieldByTagName("DRAINID")

            '//Delete existing group link and group node
            Try
                ' Both targets are emptied before anything is appended, so each run starts from
                ' zero rows instead of stacking duplicates on old output. The rethrow sends a
                ' failed delete to the outer Catch before any append runs.
                parameters = New VarArray
                parameters.Add(pGroupLinkLayer.FullDataPathFC)
                gpProcessor.Execute("DeleteRows", parameters, trackcancel)
            Catch ex As Exception
                Throw
            End Try

            Try
                parameters = New VarArray
                parameters.Add(pGroupNodeLayer.FullDataPathFC)
                gpProcessor.Execute("DeleteRows", parameters, trackcancel)
            Catch ex As Exception
                Throw
            End Try

            '/******* Retrieve Selected Group Basin *******/

            qf = New QueryFilterClass

            ' The clause is built from the tagged field's real name. For example, a field named
            ' IsPitted gives "IsPitted = 1".
            qf.WhereClause = isPittedField.Name & " = 1"
            ' Search with recycling False hands out a separate feature object on each NextFeature
            ' call.
            cursor = gpbasinFeatClass.Search(qf, False)

            'check features count
            feature = cursor.NextFeature()
            groupBasinHID = New Hashtable  'basin watershed delinied by hydroId

            Do While Not feature Is Nothing
                ' The key is the OID boxed as Long and the value is the same OID boxed as Integer.
                ' Because OIDs are unique within one class, Add never meets a duplicate key here.
                groupBasinHID.Add(CType(feature.OID, Long), feature.OID)
                feature = cursor.NextFeature()

            Loop
            ' The cursor is released as soon as the loop ends, and setting it to Nothing keeps the
            ' Finally block from releasing it a second time.
            If (Not cursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If


            nFcount = CType(groupBasinHID.Count, Integer)

            Try
                ' The Option Strict Off conversion to IStepProgressor throws if trackcancel does
                ' not implement it, and the empty Catch absorbs that failure.
                If Not trackcancel Is Nothing Then
                    Dim pStepProgressor As IStepProgressor
                    pStepProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try


            '/******* Retrieve Selected Group Basin *******/	

            'Ennumerate selected features and delineate one link per outlet
            If Not (messages Is Nothing) Then messages.AddMessage("Generating group links...")


            If Not (messages Is Nothing) Then messages.AddMessage("Identifying Group Junctions of type Stream Confluence, Drainage Inlet and Drainage Outlet...")

            If Not (messages Is Nothing) Then messages.AddMessage("Selecting edges of FType Synthetic Channel...")


            ' MakeFeatureLayer builds an in-session view named after the layer plus "_streams"
            ' (HydroEdge gives HydroEdge_streams). Later tool calls refer to the view only by that
            ' name.
            parameters = New VarArray
            parameters.Add(pHydroEdgeLayer.FullDataPathFC)
            parameters.Add(pHydroEdgeLayer.Name & "_streams")
            parameters.Add(edgeFTypeField.Name & "='Synthetic Channel'")
            gpProcessor.Execute("MakeFeatureLayer_management", parameters, trackcancel)


            If Not (messages Is Nothing) Then messages.AddMessage("Selecting dendritic group junctions...")

            parameters = New VarArray
            parameters.Add(pGroupJunctionLayer.FullDataPathFC)
            parameters.Add(pGroupJunctionLayer.Name & "_dendritic")
            ' Only junctions whose FTYPE is Stream Confluence or Drainage Outlet enter the
            ' dendritic view.
            parameters.Add(gpJunctiontypeField.Name & " IN ('Stream Confluence','Drainage Outlet')")

            gpProcessor.Execute("MakeFeatureLayer_management", parameters, trackcancel)


            If Not (messages Is Nothing) Then messages.AddMessage("Selecting synthetic channel intersecting group junctions...")


            ' NEW_SELECTION replaces any selection on the streams view with the edges that
            ' intersect a dendritic junction. The empty string leaves the search distance at the
            ' tool default.
            parameters = New VarArray
            parameters.Add(pHydroEdgeLayer.Name & "_streams")
            parameters.Add("INTERSECT")
            parameters.Add(pGroupJunctionLayer.Name & "_dendritic")
            parameters.Add("")
            parameters.Add("NEW_SELECTION")

            gpProcessor.Execute("SelectLayerByLocation_management", parameters, trackcancel)

            If Not (messages Is Nothing) Then messages.AddMessage("Copying synthetic channels...")

            ' Append honours the selection made just above, so only intersecting synthetic
            ' channels become group links. NO_TEST skips the schema match between the edge and
            ' link classes. Passing Nothing for trackcancel means this copy cannot be cancelled.
            parameters = New VarArray
            parameters.Add(pHydroEdgeLayer.Name & "_streams")
            parameters.Add(pGroupLinkLayer.FullDataPathFC)
            parameters.Add("NO_TEST")
            gpProcessor.Execute("Append_management", parameters, Nothing)


            If Not (messages Is Nothing) Then messages.AddMessage("Selecting dendritic junction intersecting dendritic links...")


            ' The streams view still holds its selection, so this SUBSET_SELECTION narrows the
            ' dendritic junctions to those touching the edges just copied into group links.
            parameters = New VarArray
            parameters.Add(pGroupJunctionLayer.Name & "_dendritic")
            parameters.Add("INTERSECT")
            parameters.Add(pHydroEdgeLayer.Name & "_streams")
            parameters.Add("")
            parameters.Add("SUBSET_SELECTION")
            gpProcessor.Execute("SelectLayerByLocation_management", parameters, trackcancel)


            If Not (messages Is Nothing) Then messages.AddMessage("Copying dendritic group junctions...")

            ' The narrowed junction selection is appended into group nodes, giving one node per
            ' junction that lies on a copied link.
            parameters = New VarArray
            parameters.Add(pGroupJunctionLayer.Name & "_dendritic")
            parameters.Add(pGroupNodeLayer.FullDataPathFC)
            parameters.Add("NO_TEST")
            gpProcessor.Execute("Append_management", parameters, Nothing)

            If Not (messages Is Nothing) Then messages.AddMessage("Assigning HydroID to group link features...")

            'Call to populate HydroID field for path link features
            parameters = New VarArray
            ' OVERWRITE_YES gives every group link a HydroID, including rows that came in through
            ' Append carrying the edge's value. The same call follows for group nodes.
            parameters.Add(pGroupLinkLayer.FullDataPathFC)
            parameters.Add("OVERWRITE_YES")
            gpProcessor.Execute("AssignHydroID_archydro", parameters, trackcancel)


            If Not (messages Is Nothing) Then messages.AddMessage("Assigning HydroID to group node features...")

            parameters = New VarArray
            parameters.Add(pGroupNodeLayer.FullDataPathFC)
            parameters.Add("OVERWRITE_YES")
            gpProcessor.Execute("AssignHydroID_archydro", parameters, trackcancel)

            pGPUtilities = New GPUtilitiesClass

            Dim tempWorkspace As String
            Dim auxStr As String
            Dim dateTimeStr As String
            Dim isTempGDBExist As Boolean
            '/****  Create Temporary Workspace
            aprops = New ApFramework.ApUtilsGen


            ' The temporary file geodatabase is named from the base "AHTempPath" with a ".gdb"
            ' suffix under the temp raster workspace. It is opened if it already exists and
            ' created otherwise.
            tempWorkspace = RasterHelper.GetTempRasterWorkspace("")
            dateTimeStr = "AHTempPath"
            dateTimeStr = ApConfig.GetUniqueDirName(tempWorkspace, dateTimeStr, auxStr, ".gdb", False)
            ptempWorkspace = aprops.Try2OpenOrCreateFileGDB(tempWorkspace, dateTimeStr, 0, isTempGDBExist)

            auxStr = ptempWorkspace.PathName
            ' A trailing backslash lets helpers and the open call below join class names directly
            ' onto the path, so "...\X.gdb" plus bndNodeLowestSingle gives
            ' "...\X.gdb\bndNodeLowestSingle".
            If Not auxStr.EndsWith("\") Then auxStr = auxStr + "\"

            '/******** Identify Lowest Junction on Boundary ********/	

            If Not (messages Is Nothing) Then messages.AddMessage("Identifying lowest Group Junction along Group Basin boundaries...")
            'get the elapsed time

            Dim success As Boolean
            Dim ticksval As Long
            ' Elapsed time for each helper is measured from DateTime ticks taken just before the
            ' call and formatted by GetDSMsg.
            ticksval = DateTime.Now.Ticks
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.IdentifyLowestJunctionOnBoundary(True, groupBasinGPValue, pGroupJunctionLayer, pGroupBasinLayer, pCatchmentLayer, gpJunctiontypeField, "NO", auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("IdentifyLowestJunctionOnBoundary Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If

            ' A failed helper stops the run only when constGP_LogToolMessages is set and messages
            ' exists, and it then returns exMessage. Otherwise processing goes on to the next
            ' step. The same pattern follows every helper below.
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If (Not messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            Dim nLowestJunc As Integer
            Try
                nLowestJunc = 0
                ' bndNodeLowestSingle is read from the temporary geodatabase. If the class cannot
                ' be opened or counted, the Catch sets the count to 0, and that case is treated
                ' like a boundary with no lowest junction.
                ipFeatureClass = pGPUtilities.OpenFeatureClassFromString(auxStr & "bndNodeLowestSingle")
                nLowestJunc = ipFeatureClass.FeatureCount(Nothing)
            Catch ex As Exception
                nLowestJunc = 0
            End Try

            If Not ipFeatureClass Is Nothing Then
                ' The class is released right after counting, and setting it to Nothing stops the
                ' Finally block from releasing it again.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ipFeatureClass)
                ipFeatureClass = Nothing
            End If

            If Not (messages Is Nothing) Then messages.AddMessage(nLowestJunc & " lowest junction(s) identified along the boundaries...")

            ' With no lowest junction, all the merge and extend steps are skipped. Under Option
            ' Strict Off the Boolean True becomes the string "True", and the Finally block still
            ' restores the GeoProcessor settings and releases the workspace.
            If nLowestJunc = 0 Then
                GenerateGroupLink = True
                Exit Function
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Looking for edges connected to lowest junctions...")

            '/******** Assign group link beginning coordinate *********/

            'Selects edges connected to lowest junctions and populates group links with lowest junction coordinate and assign lowest junction hydroID into group link
            'Creates edge selection sets by using the catchment polygons
            'Retrieves and adds catchment hydroID into group links

            'For both fields, retrieved from similar catchments, need to perform the following but there is a concern.
            '1. MPH_GP_Ratio: The catchments that store the lowest junction may not be included as part of the group. 
            'Group basin can extend further upstream of the lowest junction. As a result group link may carry this value from the wrong catchment. 
            '..a: Use the preferential link or a field in the DEM derived links to associate to the same catchment
            '.. b: A number of attributes including MPH_GP_Ratio may be based on downstream catchment fields that carry the values for the group.
            '2. HydroID_Tc may not contain value if it comes from the upstream catchment

            ticksval = DateTime.Now.Ticks
            ' Passes the edge and link feature classes along with every related layer and the
            ' temporary path. Its output starts the group links at the lowest junctions found in
            ' the previous step.
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.MergeEdgesConnectedAtLowestJunction(True, pHydroEdgeFC, groupLinkFC, pHydroEdgeLayer, pGroupJunctionLayer, pGroupNodeLayer, pGroupLinkLayer, pGroupBasinLayer, Nothing, pCatchmentLayer, auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("MergeEdgesConnectedAtLowestJunction Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If Not (messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Processing Group Junctions point structures...")
            End If
            ticksval = DateTime.Now.Ticks
            ' connectionHash is handed on ByRef, so the caller sees any change that
            ' point-structure processing makes to it.
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.MergeEdgesConnectedatPointStructure(True, connectionHash, pHydroEdgeFC, groupLinkFC, pHydroEdgeLayer, pGroupJunctionLayer, pGroupNodeLayer, pGroupLinkLayer, pGroupBasinLayer, Nothing, pCatchmentLayer, auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("MergeEdgesConnectedatPointStructure Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If (Not messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Processing Linear structures...")
            End If
            ticksval = DateTime.Now.Ticks
            ' Linear-structure merging runs after point-structure merging and receives the same
            ' layers and temporary path as the two steps before it.
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.MergeEdgesConnectedviaLinearStructure(True, True, pHydroEdgeFC, groupLinkFC, pHydroEdgeLayer, pGroupJunctionLayer, pGroupNodeLayer, pGroupLinkLayer, pGroupBasinLayer, Nothing, pCatchmentLayer, auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("MergeEdgesConnectedviaLinearStructure Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If (Not messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Extend Group Link to upstream Group Junctions...")
            ticksval = DateTime.Now.Ticks

            ' The extension runs upstream first and then downstream, each with its own timing and
            ' the same failure rule. Both use preferential links and catchments to reach group
            ' nodes.
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.ExtendGroupLinkToGroupJunctions("upstream", pGroupLinkLayer, pGroupNodeLayer, pPreferentialLinkLayer, pCatchmentLayer, auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("ExtendGroupLinkToGroupJunctions Upstream Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If (Not messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Extend Group Link to downstream Group Junctions...")

            ticksval = DateTime.Now.Ticks
            success = ESRI.PRIREFEN.ApHydro.GDBHelper.ExtendGroupLinkToGroupJunctions("downstream", pGroupLinkLayer, pGroupNodeLayer, pPreferentialLinkLayer, pCatchmentLayer, auxStr, messages, exMessage, trackcancel)
            If Not (messages Is Nothing) Then
                messages.AddMessage("ExtendGroupLinkToGroupJunctions Downstream Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If
            If success = False Then
                If ApFramework.ApConstants.constGP_LogToolMessages Then
                    If (Not messages Is Nothing) Then
                        GenerateGroupLink = exMessage
                        Exit Function
                    End If
                End If
            End If

            'sets group flow direction for edges that are associated to prefirential links, this is for case when SetDelineationFlowDir_ArcHydro_MultiLine is called 
            If Not (messages Is Nothing) Then messages.AddMessage("Populating fields GroupFDR and GroupLink for edges associated to preferential links used by the group links...")
            ticksval = DateTime.Now.Ticks

            ' Runs only after the links are fully extended, and works directly from apLayers
            ' rather than from the layer variables resolved above.
            SetFlowDirectionUsingPreferentialLink(apLayers, True, debug, trackcancel, messages, exMessage)

            If Not (messages Is Nothing) Then
                messages.AddMessage(".SetFlowDirectionUsingPreferentialLink Elapsed Time: " + ApConfigBasic.GetDSMsg(ticksval))
            End If

            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting Views...")
                End If
                ' Each view is deleted in its own Try, so a failure on the streams view does not
                ' stop the dendritic view from being deleted. Errors in either delete are ignored.
                parameters = New VarArray
                parameters.Add(pHydroEdgeLayer.Name & "_streams")
                gpProcessor.Execute("Delete_management", parameters, Nothing)
            Catch ex As Exception

            End Try

            Try
                parameters = New VarArray
                parameters.Add(pGroupJunctionLayer.Name & "_dendritic")


                gpProcessor.Execute("Delete_management", parameters, Nothing)
            Catch ex As Exception

            End Try


            ' The success text is returned only when every step has run and the views have been
            ' deleted.
            GenerateGroupLink = "Generating group links completed successfully!"


        Catch ex As Exception
            If Not (pGPUtilities Is Nothing) Then
                ' CleanupEditSession(True) is called only when the utilities object was created
                ' before the failure.
                pGPUtilities.CleanupEditSession(True)
            End If
            ' ex.ToString includes the stack trace, and it is written both to exMessage and to the
            ' return value.
            exMessage = ex.ToString
            GenerateGroupLink = ex.ToString()
        Finally
            If Not (gpProcessor Is Nothing) Then
                ' Restores the three GeoProcessor settings saved at the start, so the shared
                ' environment is unchanged after success, early exit or exception.
                gpProcessor.OverwriteOutput = OverwriteOutput
                gpProcessor.AddOutputsToMap = AddOutputsToMap
                gpProcessor.SetEnvironmentValue("qualifiedFieldNames", preQualifiedFieldNames)
            End If
            If Not (ipFeatureClass Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ipFeatureClass)
                ipFeatureClass = Nothing
            End If
            If Not (qf Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(qf)
                qf = Nothing
            End If
            If Not (cursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If Not (pInsertCursor Is Nothing) Then
                ' The insert cursor is flushed before release so that any buffered rows are
                ' written rather than dropped.
                pInsertCursor.Flush()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertCursor)
                pInsertCursor = Nothing
            End If
            If Not (pEdgeCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEdgeCursor)
                pEdgeCursor = Nothing
            End If
            If Not (pLinkCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLinkCursor)
                pLinkCursor = Nothing
            End If
            If Not (pNodeCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNodeCursor)
                pNodeCursor = Nothing
            End If
            ' Releasing the workspace drops this method's COM reference to the temporary file
            ' geodatabase.
            If Not (ptempWorkspace Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ptempWorkspace)
                ptempWorkspace = Nothing
            End If
            If Not (pJunctionCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If
            If Not (groupbasinCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(groupbasinCursor)
                groupbasinCursor = Nothing
            End If

            ' DoEvents pumps pending messages, then GC.Collect and WaitForPendingFinalizers
            ' finalize the COM wrappers that were not released explicitly, such as the
            ' GeoProcessor and the query feature objects.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
