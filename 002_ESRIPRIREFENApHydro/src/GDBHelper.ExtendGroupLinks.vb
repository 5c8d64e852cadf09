' Extends group link lines that end without touching a group node by attaching the preferred link
' lines that meet those open ends. It works level by level, toward either the upstream or the
' downstream end. Each pass does the following: it spatially joins group links to group nodes and
' copies the still-unconnected links under tempDBPath. It then finds the preferred links that
' touch them and pass the catchment tests, flags those preferred links (flipping them when
' upstream) and appends them to the copy under the group link's HydroID. The copy is dissolved per
' HydroID, any HydroID left in several parts is rebuilt by hand, and the result replaces the
' unconnected links in the live group link class. Passes repeat until no open ends remain or the
' count and longest length stop changing, and the geoprocessor settings changed for the run are
' put back in Finally.
Imports System.Linq
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class GDBHelper

    ''' <summary>
    ''' Returns True when the passes finish or stall and False on any exception, with the exception
    ''' text in exMessage. connType must be exactly "upstream" to work on from-node ends; any other
    ''' value works on to-node ends. connType is also placed into messages and output names.
    ''' tempDBPath is joined straight onto output names, so it must already end with a path
    ''' separator. messages may be Nothing, which only silences progress and warning text.
    ''' </summary>
    Public Shared Function ExtendGroupLinkToGroupJunctions(ByVal connType As String, ByRef groupLinkApLayer As ApFramework.ApLayer, ByRef groupNodeApLayer As ApFramework.ApLayer, _
                                                           ByRef prefLinkApLayer As ApFramework.ApLayer, ByRef catchmentApLayer As ApFramework.ApLayer, tempDBPath As String, _
                                                           ByVal messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, ByRef TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel) As Boolean

        Dim vArgs As IVariantArray
        Dim bUpConn As Boolean
        Dim utils As ApFramework.ApUtilsGen
        Dim nReach As Integer
        Dim iLevel As Integer
        Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim bPrevOverwrite As Boolean
        Dim bPrevAddToDisplay As Boolean
        Dim strQualifyNames As String
        Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim iFC As Integer
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pTable As ITable
        Dim pApps As ESRI.ArcGIS.Geodatabase.ITable
        Dim fFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim fFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim queryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim appCursor As ICursor
        Dim segmentCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim idx As Integer
        Dim lCount As Double
        ' Set only when the stall test ends the loop, so the closing success message is skipped.
        Dim bStalled As Boolean = False
        ' Search radius for both spatial joins, passed to the tools as "0.05 Feet".
        Dim XTolerance As Double = 0.05
        Dim XToleranceUnits As String = "Feet"

        Try
            ' Exact, case-sensitive comparison; "Upstream" or "downstream" both take the
            ' downstream branches throughout.
            If connType = "upstream" Then
                bUpConn = True
            Else
                bUpConn = False
            End If

            utils = New ApFramework.ApUtilsGen

            gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The previous values are kept so Finally can put them back whether the run succeeds
            ' or fails.
            bPrevOverwrite = gp.OverwriteOutput()
            bPrevAddToDisplay = gp.AddOutputsToMap
            ' Overwrite is needed because diss_Stats and diss_Statsfreq reuse the same names on
            ' every level, and per-level names may already exist.
            gp.OverwriteOutput = True
            gp.AddOutputsToMap = False
            ' The joined selection on preferred links refers to fields as table.field, which
            ' relies on qualified field names being on.
            strQualifyNames = gp.GetEnvironmentValue("qualifiedFieldNames")
            gp.SetEnvironmentValue("qualifiedFieldNames", "True")

            ' Starting at -1 makes the loop run at least once, and since a feature count is never
            ' -1, the first level never enters the stall test.
            nReach = -1
            iFC = nReach
            iLevel = 0
            lCount = 0
            ' One layer over the whole preferred link class serves every level; its selection
            ' marks the preferred links used at each level, and it is deleted after the loop.
            vArgs = New VarArray
            vArgs.Add(prefLinkApLayer.FullDataPathFC)
            vArgs.Add(prefLinkApLayer.Name & "_view")
            vArgs.Add("")
            gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

            ' Each pass is one level; iLevel is appended to every layer and output name so the
            ' levels do not collide.
            Do While nReach <> 0
                If messages IsNot Nothing Then
                    messages.AddMessage("Level " & iLevel + 1 & "...")
                End If

                vArgs = New VarArray
                vArgs.Add(groupLinkApLayer.FullDataPathFC)
                vArgs.Add(groupNodeApLayer.FullDataPathFC)
                ' Writes one row per group link and intersecting group node within tolerance.
                ' KEEP_ALL keeps links that touch no node, and those rows get a null node HydroID
                ' in HYDROID_1.
                vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_spj" & iLevel)
                vArgs.Add("JOIN_ONE_TO_MANY")
                vArgs.Add("KEEP_ALL")
                vArgs.Add("")
                vArgs.Add("INTERSECT")
                vArgs.Add(XTolerance & " " & XToleranceUnits)
                gp.Execute("SpatialJoin_analysis", vArgs, TrackCancel)

                vArgs = New VarArray
                vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_spj" & iLevel)
                vArgs.Add(groupLinkApLayer.Name & "_spjview" & iLevel)
                vArgs.Add("")
                gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

                ' pull out the subset of Group Link catchments with no ToNode connection.
                ' use SWITCH_SELECTION to avoid Catchments with NULL ToDrainID

                vArgs = New VarArray
                ' Selects joined rows where the link's working-end node ID (TNID downstream, FNID
                ' upstream) equals a node it touches, i.e. links already connected on that end.
                ' Rows with a null HYDROID_1 fail the comparison and stay unselected.
                vArgs.Add(groupLinkApLayer.Name & "_spjview" & iLevel)
                vArgs.Add("NEW_SELECTION")
                If Not bUpConn Then
                    vArgs.Add("TNID=HYDROID_1")
                Else
                    vArgs.Add("FNID=HYDROID_1")
                End If
                gp.Execute("SelectLayerByAttribute_management", vArgs, TrackCancel)

                ' select stream links that are disconnected (TURNED ON for upstream)

                vArgs = New VarArray
                vArgs.Add(groupLinkApLayer.FullDataPathFC)
                vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                vArgs.Add("")
                gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)


                ' Maps the connected rows back onto the live group link features by identical
                ' geometry, so the switch below leaves every group link whose working end touches
                ' no matching node.
                vArgs = New VarArray
                vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                vArgs.Add("ARE_IDENTICAL_TO")
                vArgs.Add(groupLinkApLayer.Name & "_spjview" & iLevel)
                vArgs.Add("")
                vArgs.Add("NEW_SELECTION")
                gp.Execute("SelectLayerByLocation_management", vArgs, TrackCancel)

                vArgs = New VarArray
                vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                vArgs.Add("SWITCH_SELECTION")
                vArgs.Add("")
                gp.Execute("SelectLayerByAttribute_management", vArgs, TrackCancel)


                ' export selected features

                vArgs = New VarArray
                ' Built while view holds the unconnected selection. This layer over the live class
                ' is later used to delete those links, while the copy under tempDBPath is the one
                ' that gets edited.
                vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                vArgs.Add(groupLinkApLayer.Name & "_notconn" & iLevel)
                vArgs.Add("")
                gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

                vArgs = New VarArray
                vArgs.Add(groupLinkApLayer.Name & "_notconn" & iLevel)
                vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                gp.Execute("CopyFeatures_management", vArgs, TrackCancel)

                ' nReach is the number of open ends left at this level; zero ends the loop.
                nReach = gpUtilities.OpenFeatureClassFromString(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel).FeatureCount(Nothing)

                If nReach = 0 Then
                    If (messages IsNot Nothing) Then
                        messages.AddMessage("All " & connType & " ends are connected.")
                    End If
                    Exit Do
                Else
                    ' The stall test runs only when the count equals the previous level's. It
                    ' compares the longest unconnected length with lCount, which only an earlier
                    ' equal-count level sets. Example: counts 5, 5, 5 with a longest length of
                    ' 120.3 each time. Level 0 skips the test, level 1 stores 120.3 since lCount
                    ' was 0, and level 2 finds 120.3 again and stops.
                    If iFC = nReach Then
                        vArgs = New VarArray
                        vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                        vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn_stats" & iLevel)
                        vArgs.Add("Shape_Length MAX")
                        gp.Execute("Statistics_analysis", vArgs, TrackCancel)

                        ' The statistics output holds a single row with the maximum length.
                        pTable = gpUtilities.OpenTableFromString(tempDBPath & groupLinkApLayer.Name & "_notconn_stats" & iLevel)

                        If pTable IsNot Nothing Then
                            pCursor = pTable.Search(Nothing, False)
                            pRow = pCursor.NextRow

                            idx = pTable.Fields.FindField("MAX_Shape_Length")
                            ' Read from the first row of the statistics table, using the
                            ' MAX_Shape_Length field the tool writes.
                            Dim maxLength As Double = CDbl(pRow.Value(idx))

                            If (maxLength = lCount) Then
                                If (messages IsNot Nothing) Then
                                    If bUpConn Then
                                        messages.AddWarning(nReach & " " & connType & " connection(s) could not be completed. " & "Review the Group Link features in " & _
                                                            groupLinkApLayer.Name & " having Null CatchmentID1.")
                                    Else
                                        messages.AddWarning(nReach & " " & connType & " connection(s) could not be completed. " & "Review the Group Link features in " & _
                                                            groupLinkApLayer.Name & " having Null CatchmentID2.")
                                    End If
                                End If
                                ' Returns True even though some ends stay open; the only signal is
                                ' the warning. Leaving the loop lets the per-level layer deletions
                                ' after it run as well.
                                ExtendGroupLinkToGroupJunctions = True
                                bStalled = True
                                Exit Do
                            Else
                                ' A different longest length means links are still growing, so the
                                ' loop goes on with this value as the new reference.
                                lCount = maxLength
                                If (messages IsNot Nothing) Then
                                    messages.AddMessage(nReach & " " & connType & " feature(s) to connect.")
                                End If
                                If (pCursor IsNot Nothing) Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                    pCursor = Nothing
                                End If
                                If (pRow IsNot Nothing) Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                                    pRow = Nothing
                                End If
                            End If

                        End If

                    Else
                        If (messages IsNot Nothing) Then
                            messages.AddMessage(nReach & " " & connType & " feature(s) to connect.")
                        End If
                    End If
                End If

                ' perform a spatial join

                If nReach > 0 Then
                    ' The preferred links are the target, so their fields keep their names while
                    ' the clashing group link fields get a _1 suffix (HydroID_1, FEATUREID1_1,
                    ' FEATUREID2_1). KEEP_COMMON keeps only preferred links that touch an open
                    ' group link.
                    vArgs = New VarArray
                    vArgs.Add(prefLinkApLayer.FullDataPathFC)
                    vArgs.Add(groupLinkApLayer.Name & "_notconn" & iLevel)
                    vArgs.Add(tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel)
                    vArgs.Add("JOIN_ONE_TO_MANY")
                    vArgs.Add("KEEP_COMMON")
                    vArgs.Add("")
                    vArgs.Add("INTERSECT")
                    vArgs.Add(XTolerance & " " & XToleranceUnits)
                    gp.Execute("SpatialJoin_analysis", vArgs, TrackCancel)

                    'Flag Group Links only
                    AddFieldToObjectClass(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel, "SOURCE", "SHORT", exMessage, False)
                    ' SOURCE=1 marks the group link rows of the copy. Preferred link rows appended
                    ' later leave SOURCE null, which is how the repair loop tells the two apart.
                    vArgs = New VarArray
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                    vArgs.Add("SOURCE")
                    vArgs.Add("1")
                    vArgs.Add("PYTHON")
                    gp.Execute("CalculateField_management", vArgs, TrackCancel)

                    vArgs = New VarArray
                    vArgs.Add(tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel)
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & iLevel)

                    ' Downstream keeps preferred links whose FEATUREID1 matches the group link's
                    ' CATCHMENTID2 and whose FEATUREID2 differs from its CATCHMENTID1. Upstream
                    ' swaps the two catchment IDs.
                    If Not bUpConn Then
                        vArgs.Add("FEATUREID1=CATCHMENTID2 AND FEATUREID2<>CATCHMENTID1")
                    Else
                        vArgs.Add("FEATUREID1=CATCHMENTID1 AND FEATUREID2<>CATCHMENTID2")
                    End If
                    gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

                    ' Join Streams to Catchment on FeatureID2 = HydroID to access the catchments GroupID field
                    ' allows only a single field to be joined (HydroID)
                    vArgs = New VarArray
                    ' The join is needed only for the GroupID test in the next selection and is
                    ' removed straight after it.
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & iLevel)
                    vArgs.Add("FeatureID2")
                    vArgs.Add(catchmentApLayer.FullDataPathFC)
                    vArgs.Add("HydroID")
                    vArgs.Add("KEEP_ALL")
                    gp.Execute("AddJoin_Management", vArgs, TrackCancel)


                    vArgs = New VarArray
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & iLevel)
                    vArgs.Add("NEW_SELECTION") ' select to flag links that connect to the downstream end of the reach

                    ' Keeps rows where the group link's FeatureID on the working side
                    ' (FEATUREID1_1 upstream, FEATUREID2_1 downstream) is -1 or equals the GroupID
                    ' of the catchment named by the preferred link's FeatureID2.
                    If bUpConn Then
                        vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & iLevel & ".FEATUREID1_1 = -1 OR " & prefLinkApLayer.Name & "_spj" & connType & iLevel & ".FEATUREID1_1=" & catchmentApLayer.Name & ".GroupID")
                    Else
                        vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & iLevel & ".FEATUREID2_1 = -1 OR " & prefLinkApLayer.Name & "_spj" & connType & iLevel & ".FEATUREID2_1=" & catchmentApLayer.Name & ".GroupID")
                    End If
                    gp.Execute("SelectLayerByAttribute_management", vArgs, TrackCancel)

                    ' A failure to remove the join is ignored, so the run goes on with the layer
                    ' as it stands.
                    Try
                        vArgs = New VarArray
                        vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & iLevel)
                        vArgs.Add(catchmentApLayer.Name)
                        gp.Execute("RemoveJoin_Management", vArgs, TrackCancel)
                    Catch ex As Exception
                    End Try

                    ' select streams that match the flagged links

                    vArgs = New VarArray
                    ' Made from the selection, so it holds just the preferred links accepted at
                    ' this level; it feeds the flip and the append below.
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & iLevel)
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "view" & iLevel)
                    gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

                    ' Finds the same preferred links in the live class by geometry, so the field
                    ' updates below reach the real features.
                    vArgs = New VarArray
                    vArgs.Add(prefLinkApLayer.Name & "_view")
                    vArgs.Add("ARE_IDENTICAL_TO")
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "view" & iLevel)
                    vArgs.Add("")
                    vArgs.Add("NEW_SELECTION")
                    gp.Execute("SelectLayerByLocation_management", vArgs, TrackCancel)

                    ' vArgs is cleared and reused here. The calculation touches only the preferred
                    ' links selected in _view.
                    vArgs.Clear()
                    vArgs.Add(prefLinkApLayer.Name & "_view")
                    vArgs.Add("GROUPLINK")
                    vArgs.Add("1")
                    vArgs.Add("PYTHON")
                    gp.Execute("CalculateField_management", vArgs, TrackCancel)

                    ' flip selected reaches if necessary
                    ' set flow direction to "against DigitizeD direction"
                    If bUpConn Then
                        ' flip selected lines using the subset layer
                        vArgs = New VarArray
                        ' The subset layer reads from the join output under tempDBPath, so only
                        ' those copies are flipped and later appended into the group link copy;
                        ' the live preferred links only get GROUPFDR=2.
                        vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "view" & iLevel)
                        gp.Execute("FlipLine_edit", vArgs, TrackCancel)

                        vArgs = New VarArray
                        vArgs.Add(prefLinkApLayer.Name & "_view")
                        vArgs.Add("GROUPFDR")
                        vArgs.Add("2")
                        vArgs.Add("PYTHON")
                        gp.Execute("CalculateField_management", vArgs, TrackCancel)
                    Else ' with digitized direction
                        vArgs = New VarArray
                        vArgs.Add(prefLinkApLayer.Name & "_view")
                        vArgs.Add("GROUPFDR")
                        vArgs.Add("1")
                        vArgs.Add("PYTHON")
                        gp.Execute("CalculateField_management", vArgs, TrackCancel)
                    End If

                    ' Reset Catchment ID1 or 2 of notconn for appending to Pref Link
                    vArgs = New VarArray
                    ' Blanks the working-end catchment ID on the group link rows. The dissolve's
                    ' MAX of that field can then take only the value carried by the appended
                    ' preferred link pieces.
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                    If Not bUpConn Then
                        vArgs.Add("CATCHMENTID2")
                    Else
                        vArgs.Add("CATCHMENTID1")
                    End If
                    vArgs.Add("None")
                    vArgs.Add("PYTHON")
                    gp.Execute("CalculateField_management", vArgs, TrackCancel)

                    ' Clear original selection from notconnected 
                    vArgs = New VarArray
                    ' view is the append target at the end of this level, and its unconnected
                    ' selection has already been captured in the _notconn layer.
                    vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                    vArgs.Add("CLEAR_SELECTION")
                    vArgs.Add("")
                    gp.Execute("SelectLayerByAttribute_management", vArgs, TrackCancel)

                    ' add catchmentID1, and FeatureID fields to the schema, to the notconnected table copy
                    ' Selected previously connected

                    vArgs = New VarArray
                    ' Appends the accepted preferred links into the copy under the HydroID of the
                    ' group link they touch (HydroID_1). Their own FEATUREID2 becomes the
                    ' working-end catchment ID. NO_TEST lets the differing schemas append through
                    ' the field map.
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "view" & iLevel)
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                    vArgs.Add("NO_TEST")
                    If Not bUpConn Then
                        vArgs.Add("HydroID HydroID true true false 4 Long 0 0 ,First,#," & tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel & ",HydroID_1,-1,-1;CatchmentID2 CatchmentID2 true true false 4 Long 0 0 ,First,#," & tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel & ",FEATUREID2,-1,-1")
                    Else
                        vArgs.Add("HydroID HydroID true true false 4 Long 0 0 ,First,#," & tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel & ",HydroID_1,-1,-1;CatchmentID1 CatchmentID1 true true false 4 Long 0 0 ,First,#," & tempDBPath & prefLinkApLayer.Name & "_spj" & connType & iLevel & ",FEATUREID2,-1,-1")
                    End If

                    gp.Execute("Append_management", vArgs, TrackCancel)

                    ' Now, General Dissolve the notconn to remove segments from GPM
                    vArgs = New VarArray
                    ' Merges each group link with the pieces that now share its HydroID.
                    ' SINGLE_PART writes a separate row for each part, so a HydroID whose pieces
                    ' do not merge into one part ends up with several rows.
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel)
                    vArgs.Add("HydroID")
                    vArgs.Add("DRAINID MAX;FNID MAX;TNID MAX;FEATUREID1 MAX;FEATUREID2 MAX;ISFLIPPED MAX;CatchmentID1 MAX;CatchmentID2 MAX")
                    vArgs.Add("SINGLE_PART")
                    gp.Execute("Dissolve_management", vArgs, Nothing)

                    ' Count the Dissolved Segments (FREQUENCY TOOL)
                    vArgs = New VarArray
                    ' Counts rows per HydroID. The output names carry no level suffix and are
                    ' overwritten on each level.
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel)
                    vArgs.Add(tempDBPath & "diss_Stats")
                    vArgs.Add("HydroID")
                    vArgs.Add("")
                    gp.Execute("Frequency_analysis", vArgs, TrackCancel)

                    ' Select All Segments within a GroupLink that need repairs, where FREQUENCY > 1

                    vArgs = New VarArray
                    vArgs.Add(tempDBPath & "diss_Stats")
                    vArgs.Add(tempDBPath & "diss_Statsfreq")
                    vArgs.Add("Frequency > 1")
                    gp.Execute("TableSelect_analysis", vArgs, TrackCancel)

                    ' Holds one row per HydroID that came out of the dissolve in more than one
                    ' part.
                    pApps = gpUtilities.OpenTableFromString(tempDBPath & "diss_Statsfreq")
                    Dim appnum As Integer

                    appnum = pApps.RowCount(Nothing)

                    ' Only HydroIDs with several parts are rebuilt; the others go back to the
                    ' group link class as dissolved.
                    If appnum > 0 Then

                        ' dissjoin join layer select HydroID in diss_stats and DELETE SELECTED
                        vArgs = New VarArray
                        vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel)
                        vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & iLevel)
                        vArgs.Add("")
                        gp.Execute("MakeFeatureLayer_management", vArgs, TrackCancel)

                        vArgs = New VarArray
                        vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & iLevel)
                        vArgs.Add("HydroID")
                        vArgs.Add(tempDBPath & "diss_Statsfreq")
                        vArgs.Add("HydroID")
                        vArgs.Add("KEEP_ALL")
                        gp.Execute("AddJoin_Management", vArgs, TrackCancel)

                        ' The join exists only to select the multi-part HydroIDs. Their dissolved
                        ' rows are then deleted and replaced by the features built below, and
                        ' errors from removing the join or deleting are ignored.
                        vArgs = New VarArray
                        vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & iLevel)
                        vArgs.Add("NEW_SELECTION")
                        vArgs.Add("diss_Statsfreq.Frequency > 1")
                        gp.Execute("SelectLayerByAttribute_management", vArgs, TrackCancel)

                        Try
                            vArgs = New VarArray
                            vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & iLevel)
                            vArgs.Add("diss_Statsfreq")
                            gp.Execute("RemoveJoin_Management", vArgs, TrackCancel)
                        Catch ex As Exception
                        End Try

                        Try
                            vArgs = New VarArray
                            vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & iLevel)
                            gp.Execute("DeleteFeatures_Management", vArgs, TrackCancel)
                        Catch ex As Exception
                        End Try

                        ' Edit Cursor to repair Groups

                        Dim fClass As IFeatureClass
                        ' The pieces are read from the tempDBPath copy, where SOURCE separates
                        ' group link rows from preferred link rows.
                        fClass = gpUtilities.OpenFeatureClassFromString(tempDBPath & groupLinkApLayer.Name & "_notconn" & iLevel)
                        appCursor = pApps.Search(Nothing, False)
                        Dim appRow As IRow
                        Dim appVal As Object
                        appRow = appCursor.NextRow

                        Dim idtoRepair As Object

                        Dim fVal As Object
                        Dim tVal As Object
                        Dim f1 As Object
                        Dim f2 As Object
                        Dim cFID1 As Object
                        Dim cFID2 As Object
                        Dim pPolyline As ICurve
                        Dim nPolyline As IPointCollection
                        Dim prel As IRelationalOperator

                        Dim repairFC As IFeatureClass
                        ' Rebuilt features are written into the dissolve output, which is later
                        ' appended to the live group link class.
                        repairFC = gpUtilities.OpenFeatureClassFromString(tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel)

                        Dim repairf As IFeature

                        Do Until appRow Is Nothing

                            ' The HydroID of a multi-part group; rows with a null HydroID are
                            ' passed over.
                            appVal = appRow.Value(pApps.FindField("HydroID"))
                            idtoRepair = appRow.Value(pApps.FindField("Frequency"))

                            If Not IsDBNull(appVal) Then

                                ' pick source ID (including catchment group link from the notconn table
                                queryFilter = New QueryFilter
                                ' The group link of this HydroID, whose geometry and IDs are
                                ' reused for every feature rebuilt from its pieces.
                                queryFilter.WhereClause = "SOURCE=1 AND HydroID=" & appVal
                                fFeatureCursor = fClass.Search(queryFilter, False)
                                fFeature = fFeatureCursor.NextFeature

                                If Not fFeature Is Nothing Then

                                    ' A copy of the shape, so the later point-collection joins do
                                    ' not alter the stored feature.
                                    pPolyline = fFeature.ShapeCopy

                                    fVal = fFeature.Value(fClass.FindField("FNID"))
                                    tVal = fFeature.Value(fClass.FindField("TNID"))

                                    f1 = fFeature.Value(fClass.FindField("FeatureID1"))
                                    f2 = fFeature.Value(fClass.FindField("FeatureID2"))

                                    cFID1 = fFeature.Value(fClass.FindField("CatchmentID1"))
                                    cFID2 = fFeature.Value(fClass.FindField("CatchmentID2"))


                                End If

                                ' release cursor
                                If Not fFeatureCursor Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(fFeatureCursor)
                                    fFeatureCursor = Nothing
                                End If

                                If Not fFeature Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(fFeature)
                                    fFeature = Nothing
                                End If
                                If Not queryFilter Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(queryFilter)
                                    queryFilter = Nothing
                                End If

                                Dim segmentFilter As IQueryFilter
                                Dim segmentFeature As IFeature
                                segmentFilter = New QueryFilter
                                ' The preferred link pieces of this HydroID, which were appended
                                ' with SOURCE null; the test also admits any value other than 1.
                                segmentFilter.WhereClause = "(SOURCE IS NULL OR SOURCE <> 1) AND HydroID=" & appVal
                                segmentCursor = fClass.Search(segmentFilter, False)
                                segmentFeature = segmentCursor.NextFeature

                                ' First Time Insertion
                                Dim FirstInsert As Boolean = True
                                Dim pcurve As ICurve
                                ' The group link geometry is used as a relational operator to test
                                ' each piece against it.
                                prel = pPolyline
                                ' One edit session per HydroID, opened before its inserts and
                                ' closed after its piece loop.
                                gpUtilities.SetupEditSession(repairFC)
                                Do Until segmentFeature Is Nothing

                                    nPolyline = New Polyline
                                    pcurve = segmentFeature.ShapeCopy

                                    ' A piece already contained in the group link adds nothing and
                                    ' is skipped. Otherwise the points are joined in flow order:
                                    ' upstream puts the piece before the group link and downstream
                                    ' puts it after.
                                    If Not prel.Contains(pcurve) Then
                                        If bUpConn Then
                                            nPolyline.AddPointCollection(pcurve)
                                            nPolyline.AddPointCollection(pPolyline)
                                        Else
                                            nPolyline.AddPointCollection(pPolyline)
                                            nPolyline.AddPointCollection(pcurve)
                                        End If
                                        pcurve = nPolyline

                                        ' One new feature per remaining piece, each carrying the
                                        ' group link's FNID, TNID and FeatureIDs, with IsFlipped
                                        ' set to 0.
                                        repairf = repairFC.CreateFeature
                                        repairf.Shape = pcurve
                                        ' Only the first rebuilt feature of a HydroID gets that
                                        ' HydroID; the others are left for the AssignHydroID step
                                        ' that runs after the append.
                                        If FirstInsert Then
                                            repairf.Value(repairFC.FindField("HydroID")) = appVal
                                            FirstInsert = False
                                        End If
                                        repairf.Value(repairFC.FindField("MAX_FNID")) = fVal
                                        repairf.Value(repairFC.FindField("MAX_TNID")) = tVal
                                        repairf.Value(repairFC.FindField("MAX_FeatureID1")) = f1
                                        repairf.Value(repairFC.FindField("MAX_FeatureID2")) = f2
                                        repairf.Value(repairFC.FindField("MAX_ISFLIPPED")) = 0
                                        ' The working-end catchment ID comes from the piece, and
                                        ' the other end's from the group link.
                                        If bUpConn Then
                                            repairf.Value(repairFC.FindField("MAX_CatchmentID1")) = segmentFeature.Value(fClass.FindField("CatchmentID1"))
                                            repairf.Value(repairFC.FindField("MAX_CatchmentID2")) = cFID2
                                        Else
                                            repairf.Value(repairFC.FindField("MAX_CatchmentID1")) = cFID1
                                            repairf.Value(repairFC.FindField("MAX_CatchmentID2")) = segmentFeature.Value(fClass.FindField("CatchmentID2"))
                                        End If
                                        repairf.Store()

                                    End If

                                    If Not nPolyline Is Nothing Then
                                        Runtime.InteropServices.Marshal.ReleaseComObject(nPolyline)
                                        nPolyline = Nothing
                                    End If
                                    segmentFeature = segmentCursor.NextFeature
                                Loop

                                ' Closes this HydroID's edit session before the next row is read.
                                gpUtilities.CleanupEditSession(False)

                                If Not segmentCursor Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(segmentCursor)
                                    segmentCursor = Nothing
                                End If
                                If Not segmentFilter Is Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(segmentFilter)
                                    segmentFilter = Nothing
                                End If

                            End If
                            ' Released once per frequency row, whether or not that row had a
                            ' HydroID.
                            If Not prel Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(prel)
                                prel = Nothing
                            End If
                            ' Moves to the next multi-part HydroID; the loop ends when the cursor
                            ' returns Nothing.
                            appRow = appCursor.NextRow
                        Loop

                        If Not appCursor Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(appCursor)
                            appCursor = Nothing
                        End If

                    End If

                    ' Delete extra stream
                    vArgs = New VarArray
                    vArgs.Add(groupLinkApLayer.Name & "_notconn" & iLevel)
                    ' Deletes the still-unconnected group links from the live class through the
                    ' layer made from their selection. The dissolved and rebuilt versions appended
                    ' next take their place.
                    gp.Execute("DeleteFeatures_management", vArgs, Nothing)

                    ' Now Append the Dissolved Segments to the LINK FEATURES Layer
                    vArgs = New VarArray
                    ' The field map sends each MAX_ field of the dissolve back to its original
                    ' name in the group link class.
                    vArgs.Add(tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel)
                    vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                    vArgs.Add("NO_TEST")
                    vArgs.Add("HydroID HydroID true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",HydroID,-1,-1;DrainID DrainID true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_DRAINID,-1,-1;FNID FNID true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_FNID,-1,-1;TNID TNID true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_TNID,-1,-1;FeatureID1 FeatureID1 true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_FEATUREID1,-1,-1;FeatureID2 FeatureID2 true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_FEATUREID2,-1,-1;IsFlipped IsFlipped true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_ISFLIPPED,-1,-1;CatchmentID1 CatchmentID1 true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_CATCHMENTID1,-1,-1;CatchmentID2 CatchmentID2 true true false 4 Long 0 0 ,First,#," & tempDBPath & groupLinkApLayer.Name & "_diss" & iLevel & ",MAX_CATCHMENTID2,-1,-1")

                    gp.Execute("Append_management", vArgs, TrackCancel)

                    ' Assign HydroIDs Downstream to Updip

                    If appnum > 0 Then

                        ' Assign HydroID tool
                        vArgs = New VarArray
                        ' Runs only when features were rebuilt at this level, since only those can
                        ' be missing a HydroID.
                        vArgs.Add(groupLinkApLayer.Name & "view" & iLevel)
                        vArgs.Add("OVERWRITE_NO")

                        gp.Execute("AssignHydroID_archydro", vArgs, TrackCancel)

                    End If
                End If

                ' iFC keeps this level's count for the next level's stall test.
                iLevel = iLevel + 1
                iFC = nReach
            Loop

            ' The shared preferred link layer is removed, and any failure is ignored.
            Try
                vArgs = New VarArray
                vArgs.Add(prefLinkApLayer.Name & "_view")
                gp.Execute("Delete_management", vArgs, Nothing)
            Catch ex As Exception

            End Try


            ' Removes the layers made on each level, including the last. Delete failures are
            ' ignored, since a layer may not exist for a level that stopped early.
            For ApFramework.ApConfigWork.j = 0 To iLevel
                ' The loop counter is ApFramework.ApConfigWork.j. Each Try removes one per-level
                ' layer name, and the bound iLevel covers the level that ended the loop.
                Try
                    vArgs = New VarArray
                    vArgs.Add(groupLinkApLayer.Name & "_spjview" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try
                Try
                    vArgs = New VarArray
                    vArgs.Add(groupLinkApLayer.Name & "view" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try
                Try
                    vArgs = New VarArray
                    vArgs.Add(groupLinkApLayer.Name & "_notconn" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try


                Try
                    vArgs = New VarArray
                    vArgs.Add(groupLinkApLayer.Name & "_dissjoin" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try


                Try
                    vArgs = New VarArray
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "viewa" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try

                Try
                    vArgs = New VarArray
                    vArgs.Add(prefLinkApLayer.Name & "_spj" & connType & "view" & ApFramework.ApConfigWork.j)
                    gp.Execute("Delete_management", vArgs, Nothing)
                Catch ex As Exception

                End Try

            Next


            ' Only a run that ended with no open ends reports success; a stalled run has already
            ' written its warning.
            If messages IsNot Nothing AndAlso Not bStalled Then
                messages.AddMessage(connType & " connections successfully completed.")
            End If

            ' Also reached after a stall, so the result is True in both cases.
            ExtendGroupLinkToGroupJunctions = True

        Catch ex As Exception
            ' Any error from a tool or the edit steps lands here. The edit session is cleaned up
            ' before the text goes back in exMessage.
            If (gpUtilities IsNot Nothing) Then
                gpUtilities.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            ExtendGroupLinkToGroupJunctions = False
        Finally
            ' Releases the COM cursors and rows left open by a stall or an exception. The body
            ' sets each to Nothing after releasing it, so none is released twice.
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pRow Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
            If Not segmentCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(segmentCursor)
                segmentCursor = Nothing
            End If
            If Not fFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fFeatureCursor)
                fFeatureCursor = Nothing
            End If
            If Not appCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(appCursor)
                appCursor = Nothing
            End If


            ' Puts back the overwrite, add-to-map and qualified-name settings saved at the start.
            If Not gp Is Nothing Then
                ' reset gp environments
                gp.OverwriteOutput = bPrevOverwrite
                gp.AddOutputsToMap = bPrevAddToDisplay
                gp.SetEnvironmentValue("qualifiedFieldNames", strQualifyNames)
            End If

            ' Pumps pending window messages and forces a collection, so COM wrappers no longer
            ' referenced are finalized before returning.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Function

   
End Class
