' Assigns and clears a group identifier on catchment features through the GROUPID field, which is
' looked up by tag on the layer found by the "Catchment" tag. GroupSelectedCatchments gives every
' selected catchment one new unique ID. It then sets GROUPID to null on all catchments that still
' carry any group ID those features held before. UngroupSelectedCatchments sets GROUPID to null on
' the selected catchments, committing in batches of 5000 per edit session. In both methods an
' empty layer selection means every catchment in the feature class. Both report progress when the
' track-cancel object can be cast to a step progressor, and they return a status string that is
' also copied to exMessage on cancel or error.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Math
Imports System.Windows.Forms

Partial Public Class ArcHydroOp

#Region "Process Groups"
    Public Shared Function GroupSelectedCatchments(ByVal apLayers As ApLayers, _
                                               ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                              ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal overwrite As Boolean = False) As String


        Dim pUtility As IGPUtilities2
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pQfilter As IQueryFilter
        Dim pStepProgressor As IStepProgressor

        Dim aryIDs As Double()
        Dim catList As Hashtable 'a list of old group IDs of the selected catchments, so these groups are dissolved
        Dim uIDGen As ApUIDGen

        Try


            pUtility = New GPUtilities


            Dim catchmentLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pFeatureLayerCatchment As IFeatureLayer = CType(catchmentLayer.pLayer, IFeatureLayer)
            Dim pFeatureClassCatchment As IFeatureClass = pFeatureLayerCatchment.FeatureClass
            Dim pDataset As IDataset

            ' Field indexes are refreshed against the feature class before use, so pField.index
            ' matches the table's current schema when reading and writing GROUPID.
            catchmentLayer.Fields.UpdateFieldsIndex(CType(pFeatureClassCatchment, ITable))
            Dim pField As ApField = catchmentLayer.Fields.GetApFieldByTagName("GROUPID")


            Dim pFeatureSelection As IFeatureSelection
            Dim pSelectionSet As ISelectionSet2
            Dim nGrouped As Long
            pFeatureSelection = CType(pFeatureLayerCatchment, IFeatureSelection)
            pSelectionSet = CType(pFeatureSelection.SelectionSet, ISelectionSet2)
            If pSelectionSet.Count = 0 Then
                ' With nothing selected, an ID-set selection of the whole feature class is built,
                ' so the operation applies to every catchment.
                pSelectionSet = CType(pFeatureClassCatchment.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing), ISelectionSet2)
            End If

            pDataset = CType(pFeatureClassCatchment, IDataset)

            Dim pGroupValue As Object
            Dim groupID As Long
            If overwrite Then
                ' use all the selected catchments
                pSelectionSet.Update(Nothing, False, pFeatureCursor)
                nGrouped = pSelectionSet.Count
            Else
                ' use only the selected catchments that has Null GroupID
                pQfilter = New QueryFilterClass
                ' Without overwrite, only catchments whose GROUPID is null are processed, so
                ' existing groups are never taken over silently.
                pQfilter.WhereClause = pField.Name & " Is Null"
                pSelectionSet.Update(pQfilter, False, pFeatureCursor)
                ''both selected and Null GroupID
                nGrouped = pSelectionSet.Select(pQfilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, pDataset.Workspace).Count
                If nGrouped <> pSelectionSet.Count Then
                    exMessage = "Some of the selected catchments already have a GroupID. Try again with the overwrite option or select catchments with Null GroupID!"
                    GroupSelectedCatchments = exMessage
                    Exit Function
                End If
            End If

            ''add status bar
            Try
                If Not trackcancel Is Nothing Then
                    ' The cast fails, and is swallowed, when the track-cancel object is not a step
                    ' progressor; progress reporting is then skipped.
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try
            'Change the Minimum and Maximum to control range of the progress bar. 
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = nGrouped * 2
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Grouping selected catchments.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Grouping selected catchments...")
            End If


            'update groupid selected catchments
            ApConfigWork.apProgMgr.CreateUniqueIdTables(pDataset.Workspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, _
                                       "LAYERKEY", "HYDROID", "LAYERNAME", "")

            ' The ID generator is created by ProgID through COM rather than with New.
            If uIDGen Is Nothing Then
                uIDGen = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen"), ApUIDGen)
            End If
            If Not uIDGen Is Nothing Then
                ' Requests a single ID, so aryIDs(0) is the one value written to every processed
                ' catchment, making them one group.
                uIDGen.GetUniqueIDs(pDataset.Name, CType(pFeatureClassCatchment, ITable), _
                                    1, aryIDs, "HYDROID", "", "")   'to make groupID unique
            End If

            ' The edit session is set up first, and the update cursor is opened again inside it.
            pUtility.SetupEditSession(CType(pFeatureClassCatchment, ESRI.ArcGIS.Geodatabase.IClass))
            ' The cursor opened before the edit session is released here and a new one is opened
            ' after SetupEditSession, so the updates happen inside the session.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' In overwrite mode pQfilter is still Nothing, so the cursor covers the whole
            ' selection; otherwise it carries the "Is Null" filter used in the earlier check.
            pSelectionSet.Update(pQfilter, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature
            catList = New Hashtable
            While Not pFeature Is Nothing

                'Check for cancellation of operation
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                    ' Ends the edit session with True, the same argument the error handler uses,
                    ' instead of the False used after a completed pass.
                    pUtility.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    GroupSelectedCatchments = exMessage
                    Exit Function
                End If
                pGroupValue = pFeature.Value(pField.index)
                ' Collects each distinct non-null old group ID. For example, features with groups
                ' 4, 4, 9 and null give catList keys {4, 9}. Without overwrite all values are
                ' null, so the list stays empty and the second pass does nothing.
                If Not IsDBNull(pGroupValue) AndAlso Not catList.ContainsKey(CLng(pGroupValue)) Then
                    catList.Add(CLng(pGroupValue), CLng(pGroupValue))
                End If
                'assign the new unique ID to all catchments in the group
                pFeature.Value(pField.index) = aryIDs(0)
                pFeatureCursor.UpdateFeature(pFeature)
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If

                pFeature = pFeatureCursor.NextFeature
            End While
            ''flush and cleanup
            If Not pFeatureCursor Is Nothing Then
                ' Buffered cursor updates are flushed before the edit session is closed with
                ' False.
                pFeatureCursor.Flush()
            End If
            pUtility.CleanupEditSession(False)
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pQfilter Is Nothing Then
                Marshal.ReleaseComObject(pQfilter)
                pQfilter = Nothing
            End If

            ' A second edit session is opened for dissolving the old groups that the regrouped
            ' catchments left behind.
            pUtility.SetupEditSession(CType(pFeatureClassCatchment, ESRI.ArcGIS.Geodatabase.IClass))

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            ' Each old group is searched across the whole feature class, not just the selection.
            ' For example, if group 4 had 5 catchments and 2 were regrouped, the other 3 get a
            ' null GROUPID. The regrouped 2 are untouched because they now hold aryIDs(0).
            For Each groupID In catList.Keys
                pQfilter = New QueryFilterClass
                ' groupID is a Long, so it is written into the where clause unquoted.
                pQfilter.WhereClause = pField.Name & " = " & groupID
                pFeatureCursor = pFeatureClassCatchment.Update(pQfilter, False)
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    pFeature.Value(pField.index) = DBNull.Value
                    pFeatureCursor.UpdateFeature(pFeature)
                    pFeature = pFeatureCursor.NextFeature
                End While
                ''flush and cleanup
                If Not pFeatureCursor Is Nothing Then
                    pFeatureCursor.Flush()
                End If
                ' Each per-group cursor is released before the next group's cursor is opened.
                If Not pFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
            Next
            pUtility.CleanupEditSession(False)

            GroupSelectedCatchments = "Grouping selected catchments completed successfully!"

        Catch ex As Exception
            ' pUtility is Nothing only if creating GPUtilities failed, in which case no edit
            ' session exists to end.
            If Not pUtility Is Nothing Then
                pUtility.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            GroupSelectedCatchments = ex.ToString

        Finally
            ' The feature and cursor are released in Finally so that early exits (validation
            ' failure, cancel, exception) also free the COM objects.
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pQfilter Is Nothing Then
                Marshal.ReleaseComObject(pQfilter)
                pQfilter = Nothing
            End If
            If Not catList Is Nothing Then
                catList.Clear()
                catList = Nothing
            End If

            ' Pending messages are processed and a collection is forced so that released COM
            ' wrappers are finalized before control returns.
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function


    ''' <summary>
    ''' Sets GROUPID to null on the selected catchments (all catchments when none are selected),
    ''' committing every 5000 updates, and returns a status message.
    ''' </summary>
    Public Shared Function UngroupSelectedCatchments(ByVal apLayers As ApLayers, _
                                              ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                             ByRef messages As IGPMessages, ByRef exMessage As String) As String


        Dim pUtility As IGPUtilities2
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pStepProgressor As IStepProgressor
        Dim cnt As Long
        Dim pQfilter As IQueryFilter

        Try

            pUtility = New GPUtilities

            Dim pApLayer As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pFeatureLayerCatchment As IFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            Dim pFeatureClassCatchment As IFeatureClass = pFeatureLayerCatchment.FeatureClass

            pApLayer.Fields.UpdateFieldsIndex(CType(pFeatureClassCatchment, ITable))
            Dim pField As ApField = pApLayer.Fields.GetApFieldByTagName("GROUPID")


            Dim pFeatureSelection As IFeatureSelection
            Dim pSelectionSet As ISelectionSet2
            Dim nSelected As Long
            pFeatureSelection = CType(pFeatureLayerCatchment, IFeatureSelection)
            pSelectionSet = CType(pFeatureSelection.SelectionSet, ISelectionSet2)
            ' As in grouping, an empty selection is replaced by an ID-set selection of the entire
            ' feature class.
            If pSelectionSet.Count = 0 Then
                pSelectionSet = CType(pFeatureClassCatchment.Select(Nothing, _
                                                 esriSelectionType.esriSelectionTypeIDSet, _
                                                 esriSelectionOption.esriSelectionOptionNormal, _
                                                Nothing), ISelectionSet2)
            End If

            ' The selection size taken here sets the progress bar range.
            nSelected = pSelectionSet.Count
            ''add status bar
            Try
                If Not trackcancel Is Nothing Then
                    ' If the track-cancel object is not a step progressor, the failed cast is
                    ' ignored and no progress is shown.
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            'Change the Minimum and Maximum to control range of the progress bar. 
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = nSelected * 2
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Ungrouping selected catchments..."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Ungrouping selected catchments...")
            End If
            ''set cursor
            pUtility.SetupEditSession(CType(pFeatureClassCatchment, ESRI.ArcGIS.Geodatabase.IClass))
            ''update groupid selected catchments
            pSelectionSet.Update(Nothing, False, pFeatureCursor)
            ' The first cursor covers the whole selection with no filter, including catchments
            ' whose GROUPID is already null.
            pFeature = pFeatureCursor.NextFeature

            While Not pFeature Is Nothing

                'Check for cancellation of operation
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                    ' On cancel the session is ended with True, as in the error handler, and the
                    ' method returns at once.
                    pUtility.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    UngroupSelectedCatchments = exMessage
                    Exit Function
                End If
                'clear the group ID of the catchment
                pFeature.Value(pField.index) = DBNull.Value
                pFeatureCursor.UpdateFeature(pFeature)
                cnt += 1

                ' After 5000 updates the edits are flushed, the session is closed and a new one is
                ' started, which limits how many edits one session holds.
                If cnt = 5000 Then
                    ''flush and cleanup
                    pFeatureCursor.Flush()
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                    pUtility.CleanupEditSession(False)
                    ' start new edit cycle
                    pUtility.SetupEditSession(CType(pFeatureClassCatchment, ESRI.ArcGIS.Geodatabase.IClass))
                    ' reopen the cursor on the selected catchments that still have a GroupID
                    If pQfilter Is Nothing Then
                        pQfilter = New QueryFilterClass
                        ' The reopened cursor is restricted to selected catchments whose GROUPID
                        ' is still not null, so rows already cleared are not visited again. For
                        ' example, with 12000 selected, the first batch clears 5000 and the
                        ' reopened cursor yields the remaining 7000.
                        pQfilter.WhereClause = pField.Name & " Is Not Null"
                    End If
                    pSelectionSet.Update(pQfilter, False, pFeatureCursor)
                    ' The counter restarts so the next batch boundary falls another 5000 updates
                    ' later.
                    cnt = 0
                End If

                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If

                ' After a batch boundary this reads the first row of the newly opened cursor
                ' rather than continuing the old one.
                pFeature = pFeatureCursor.NextFeature
            End While
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            ''flush and cleanup
            pUtility.CleanupEditSession(False)


            UngroupSelectedCatchments = "Ungrouping selected catchments completed successfully!"

        Catch ex As Exception
            ' Edits of the current batch are ended with True; batches already closed with False
            ' before the error are not part of this session.
            pUtility.CleanupEditSession(True)
            exMessage = ex.ToString
            UngroupSelectedCatchments = ex.ToString

        Finally
            ' Finally releases whatever cursor and feature are still held, whichever path the
            ' method took to get here.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

#End Region

End Class
