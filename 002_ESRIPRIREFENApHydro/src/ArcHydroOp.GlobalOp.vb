' Runs watershed delineation over a batch of BatchPoint features in two modes: a global mode that
' calls doGlobalDelineationWork for each point not yet processed, and a DEM-based interactive mode
' that calls DelineateAndStoreWatershed for each row of a supplied recordset or layer cursor. Both
' modes read the optional Name, Description and SnapOn attributes of each point, apply a snap
' distance only when SnapOn equals 1, step an optional progressor, and return a summary of
' successes and failures. The global mode records each point's outcome in its BATCHDONE field, so
' a later run picks up only points still at 0 or null. Both modes release their COM cursors in
' Finally blocks.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices


Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Delineate global watersheds for a batch of batchpoint features.
    ''' </summary>
    ''' <param name="apLayers">apLayers object class</param>
    ''' <param name="clearfeatures">Clear all previous features in the global watershed and global watershed point layers when true.</param>
    ''' <param name="debug">Level of messaging</param>
    ''' <param name="trackcancel">Return cancel object</param>
    ''' <param name="messages">Return GeoProcessor message object</param>
    ''' <param name="exMessage">Return message to display on completion</param>
    ''' <returns>Return result message</returns>
    Public Shared Function DelineateGlobalWatershedBatch(ByVal apLayers As ApLayers, ByVal m_configNodeName As String, ByVal clearfeatures As Boolean, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                   ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal pMap As IMap = Nothing, Optional ByRef htReturn As Hashtable = Nothing, Optional ByRef iFailed As Integer = 0, Optional ByRef WarningMsg As String = "") As String
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pGeoProc As IGPUtilities2 = Nothing
        Dim pStepProg As IStepProgressor = Nothing
        Dim pQFilter As IQueryFilter = Nothing
        Dim returnmsg As String = Nothing
        Dim pFeatClassGW As IFeatureClass = Nothing
        Dim pFeatClassBatchPoint As IFeatureClass = Nothing
        Dim tagname As String = Nothing
        Dim pFeatBatchPoint As IFeature = Nothing
        Dim totalpoints As Integer = 0
        Dim nameindex As Integer = Nothing
        Dim descriptindex As Integer = Nothing
        Dim snapindex As Integer = Nothing
        Dim bDoneIndex As Integer = Nothing
        Dim iCountGW As Integer
        Dim newHashtable As Hashtable = Nothing
        Dim strName As String = Nothing
        Dim strDescr As String = Nothing
        Dim StCode As String = Nothing
        Dim strSnapOn As String = Nothing
        Dim strMsg As String = Nothing
        Dim strReturnMsg As String = ""
        Dim dt As Long = DateTime.Now.Ticks
        Dim tstart As Long = DateTime.Now.Ticks

        Try
            iCountGW = 0
            iFailed = 0

            pGeoProc = New GPUtilities

            WarningMsg = ""
            If clearfeatures Then
                'remove previous results
                Dim obatchWatershedLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
                ' If the layer object is missing or reading its FeatureClass throws, the feature
                ' class is opened from the stored data path instead.
                Dim batchWatershedLayer As IFeatureLayer = obatchWatershedLayer.pLayer
                Try
                    If Not batchWatershedLayer Is Nothing Then
                        pFeatClassGW = batchWatershedLayer.FeatureClass
                    End If
                Catch ex As Exception
                    pFeatClassGW = Nothing
                End Try
                If pFeatClassGW Is Nothing Then pFeatClassGW = pGeoProc.OpenFeatureClassFromString(obatchWatershedLayer.FullDataPathFC)
                Dim barrayTable As ITable = pFeatClassGW
                ' Deleting every row of the output class needs an open edit session, so the
                ' session is opened just before the delete and closed right after it, without
                ' keeping the class in edit for the rest of the run.
                pGeoProc.SetupEditSession(pFeatClassGW)
                barrayTable.DeleteSearchedRows(Nothing)
                pGeoProc.CleanupEditSession(False)

                Dim obatchWatershedPointLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershedPoint")
                Dim batchWatershedPointLayer As IFeatureLayer = obatchWatershedPointLayer.pLayer
                Try
                    If Not batchWatershedPointLayer Is Nothing Then
                        pFeatClassBatchPoint = batchWatershedPointLayer.FeatureClass
                    End If
                Catch ex As Exception
                    pFeatClassBatchPoint = Nothing
                End Try
                ' The GlobalWatershedPoint class is found and cleared the same way; the variable
                ' is reused and is reassigned to the BatchPoint class just below.
                If pFeatClassBatchPoint Is Nothing Then pFeatClassBatchPoint = pGeoProc.OpenFeatureClassFromString(obatchWatershedPointLayer.FullDataPathFC)
                Dim barrayTable1 As ITable = pFeatClassBatchPoint
                pGeoProc.SetupEditSession(pFeatClassBatchPoint)
                barrayTable1.DeleteSearchedRows(Nothing)
                pGeoProc.CleanupEditSession(False)
            End If

            'open up the BatchPoint layer
            Dim oBatchPointLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            pFeatClassBatchPoint = CType(oBatchPointLayer.pLayer, IFeatureLayer).FeatureClass
            Dim oBatchPointLayerGDS As IGeoDataset = pFeatClassBatchPoint
            ' Field indexes are refreshed against the actual feature class before they are read,
            ' so the indexes used in the loop match the current schema; an index of -1 makes the
            ' loop skip that attribute.
            oBatchPointLayer.Fields.UpdateFieldsIndex(pFeatClassBatchPoint)
            Dim oBatchDoneField As ApField = oBatchPointLayer.Fields.GetApFieldByTagName("BATCHDONE")
            Dim oNameField As ApField = oBatchPointLayer.Fields.GetApFieldByTagName("NAME")
            Dim oDescriptionField As ApField = oBatchPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim oSnapOnField As ApField = oBatchPointLayer.Fields.GetApFieldByTagName("SNAPON")
            bDoneIndex = oBatchDoneField.index
            nameindex = oNameField.index
            descriptindex = oDescriptionField.index
            snapindex = oSnapOnField.index


            ' The snap tolerance comes from configuration as a string and is passed on unchanged
            ' for every point whose SnapOn value is 1.
            StCode = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, _
                                                                "GlobalPointDelineation", "SnapToleranceNumCells", _
                                                                "", "")

            'define htReturn
            If (Not htReturn Is Nothing) Then
                ' A caller-supplied hashtable is reused as the shared parameter and result table,
                ' so values that doGlobalDelineationWork writes into it stay visible to the caller
                ' after return.
                newHashtable = htReturn
                tagname = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG")
            Else
                newHashtable = New Hashtable
            End If

            ' When no hashtable was passed, tagname stays Nothing, and VB treats a Nothing string
            ' as equal to "", so configuration is only re-initialised when an XMLCONFIG value is
            ' present.
            If (tagname <> "") Then
                ApConfig.initConfig(tagname, False)
            End If

            ' An existing configuration node name is kept, and the parameter only fills it in when
            ' the current name is empty.
            If ApConfig.ConfigNodeName <> "" Then
            Else
                ApConfig.ConfigNodeName = m_configNodeName
            End If
            Dim globallayers As ApLayers = New ApLayers()
            Dim targetlayers As ApLayers = New ApLayers()
            ' Layers are split by tag: the two output layers go into TARGETLAYERS and every other
            ' layer goes into GLOBALLAYERS, and both sets travel to the delineation routine
            ' through the hashtable.
            For Each player As ApLayer In apLayers.Values()
                If player.TagName = "GlobalWatershed" Or player.TagName = "GlobalWatershedPoint" Then
                    targetlayers.Add(player, player.TagName)
                Else
                    globallayers.Add(player, player.TagName)
                End If
            Next

            ApConfigBasic.HashtableAddValue(newHashtable, "GLOBALLAYERS", globallayers)
            ApConfigBasic.HashtableAddValue(newHashtable, "TARGETLAYERS", targetlayers)
            ApConfigBasic.HashtableAddValue(newHashtable, "STOREWATERSHED", "1")
            ' Bit 1 of the program debug level turns on timing messages; tstart is reset after
            ' each message so every interval is measured from the previous checkpoint.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                strMsg = "Done collecting inputs:  ddt=" & ApConfigBasic.GetDSMsg(tstart)
                ApHydroConfig.WriteMsg(strMsg, dt)
                tstart = DateTime.Now.Ticks
            End If

            Dim iCountBatchPoint As Integer = 0

            'determine if there are any records to process
            pQFilter = New QueryFilter
            ' Selects only unprocessed points. With a field named BATCHDONE the clause reads
            ' "BATCHDONE=0 OR BATCHDONE IS NULL", so points already marked 1, -1 or -2 by an
            ' earlier run are skipped.
            pQFilter.WhereClause = oBatchDoneField.Name & "=" & 0 & " OR " & oBatchDoneField.Name & " IS NULL"
            totalpoints = pFeatClassBatchPoint.FeatureCount(pQFilter)
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                strMsg = "Points to process: " & CStr(totalpoints) & " ddt=" & ApConfigBasic.GetDSMsg(tstart)
                ApHydroConfig.WriteMsg(strMsg, dt)
                tstart = DateTime.Now.Ticks
            End If
            Try
                ' The cancel tracker is used as a step progressor only if it supports that
                ' interface; if the cast throws, the error is swallowed and no progress bar is
                ' shown.
                If Not trackcancel Is Nothing Then pStepProg = trackcancel
            Catch ex As Exception
            End Try
            ' The progress bar is only set up when there are at least two points to process.
            If totalpoints > 1 Then
                If Not pStepProg Is Nothing Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = totalpoints
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Generating global watershed..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
            End If
            ' The same filter is reused, so the cursor returns exactly the points that were
            ' counted for the progress messages.
            pFeatureCursor = pFeatClassBatchPoint.Search(pQFilter, False)
            pFeatBatchPoint = pFeatureCursor.NextFeature

            iCountBatchPoint = 1
            While Not pFeatBatchPoint Is Nothing

                If Not messages Is Nothing Then
                    messages.AddMessage("Delineating global watershed for batchpoint " & CStr(iCountBatchPoint) & " of " & CStr(totalpoints) & ".  dt=" & ApConfigBasic.GetDSMsg(dt))
                End If

                If (Not pStepProg Is Nothing) Then
                    pStepProg.Message = "Delineating global watershed for batchpoint " & CStr(iCountBatchPoint) & " of " & CStr(totalpoints) & ". dt=" & ApConfigBasic.GetDSMsg(dt)
                End If

                strName = ""
                strDescr = ""
                strReturnMsg = ""
                ' Each point starts with snapping off ("0") and empty name and description, so
                ' values from the previous point never carry over.
                strSnapOn = "0"
                ' ShapeCopy gives the delineation routine its own geometry instead of the
                ' feature's live shape.
                Dim pIPOutlet As ESRI.ArcGIS.Geometry.IPoint = pFeatBatchPoint.ShapeCopy

                If nameindex > -1 Then
                    If Not IsDBNull(pFeatBatchPoint.Value(nameindex)) Then
                        strName = pFeatBatchPoint.Value(nameindex)
                    End If
                End If
                If descriptindex > -1 Then
                    If Not IsDBNull(pFeatBatchPoint.Value(descriptindex)) Then
                        strDescr = pFeatBatchPoint.Value(descriptindex)
                    End If
                End If
                If snapindex > -1 Then
                    If Not IsDBNull(pFeatBatchPoint.Value(snapindex)) Then
                        If IsNumeric(pFeatBatchPoint.Value(snapindex)) Then
                            ' Snapping is turned on only for a numeric SnapOn value equal to 1;
                            ' null, text and any other number leave it at "0".
                            If CDbl(pFeatBatchPoint.Value(snapindex)) = 1 Then
                                strSnapOn = StCode
                            End If
                        End If
                    End If
                End If

                ' doGlobalDelineationWork reports its outcome through the RETURNMSG and RETURNCODE
                ' entries of the shared hashtable, which are read back straight after the call.
                doGlobalDelineationWork(pIPOutlet, pMap, newHashtable, strSnapOn, strName, strDescr, messages)
                If Not newHashtable Is Nothing Then
                    strReturnMsg = ApConfigBasic.HashtableGetString(newHashtable, "RETURNMSG")
                    returnmsg = ApConfigBasic.HashtableGetString(newHashtable, "RETURNCODE")
                End If

                Dim stopProcessing As Boolean = False
                ' Str puts a leading space before a non-negative number, for example Str(2) gives
                ' " 2", so both sides are trimmed before the code strings are compared.
                If Trim(returnmsg) = Trim(Str((ApHydroConfig.EnumReturns.Warning))) Or Trim(returnmsg) = Trim(Str((ApHydroConfig.EnumReturns.StopProcessing))) Then
                    stopProcessing = True
                End If

                ' Each point's status is written in its own short edit session, so outcomes
                ' already stored remain even if a later point throws.
                pGeoProc.SetupEditSession(pFeatClassBatchPoint)
                ' Status codes: 1 when there is no message or the code is Warning or Success, -2
                ' when the code is StopProcessing (still counted as delineated), and -1 for any
                ' other code, which counts as a failure.
                If strReturnMsg = "" Then
                    iCountGW = iCountGW + 1
                    pFeatBatchPoint.Value(bDoneIndex) = 1
                ElseIf Trim(returnmsg) = Trim(Str((ApHydroConfig.EnumReturns.Warning))) Or Trim(returnmsg) = Trim(Str((ApHydroConfig.EnumReturns.Success))) Then
                    iCountGW = iCountGW + 1
                    pFeatBatchPoint.Value(bDoneIndex) = 1
                ElseIf Trim(returnmsg) = Trim(Str((ApHydroConfig.EnumReturns.StopProcessing))) Then
                    iCountGW = iCountGW + 1
                    pFeatBatchPoint.Value(bDoneIndex) = -2
                Else 'failed
                    iFailed = iFailed + 1
                    pFeatBatchPoint.Value(bDoneIndex) = -1
                End If
                pFeatBatchPoint.Store()
                pGeoProc.CleanupEditSession(False)
                iCountBatchPoint = iCountBatchPoint + 1
                If (Not pStepProg Is Nothing) Then
                    pStepProg.Step()
                End If

                'setup messaging
                If strReturnMsg <> "" Then
                    If Not stopProcessing Then
                        If exMessage = "" Then
                            exMessage = "BatchPoint OID = " & CStr(pFeatBatchPoint.OID) & ": " & strReturnMsg
                        Else
                            exMessage = exMessage & vbCrLf & "BatchPoint OID = " & CStr(pFeatBatchPoint.OID) & ": " & strReturnMsg
                        End If

                        If Not messages Is Nothing Then
                            messages.AddMessage("BatchPoint OID = " & CStr(pFeatBatchPoint.OID) & ": " & strReturnMsg)
                        End If
                    Else
                        If WarningMsg = "" Then
                            WarningMsg = "BatchPoint OID = " & CStr(pFeatBatchPoint.OID) & ": " & strReturnMsg
                        Else
                            WarningMsg = WarningMsg & vbCrLf & "BatchPoint OID = " & CStr(pFeatBatchPoint.OID) & ": " & strReturnMsg
                        End If
                    End If

                End If
                ' Resets the message so the check after the loop sees only results from this call;
                ' tstart is reset so the next point's timing starts fresh.
                strReturnMsg = ""
                pFeatBatchPoint = pFeatureCursor.NextFeature
                tstart = DateTime.Now.Ticks
            End While

            If (Not pStepProg Is Nothing) Then
                pStepProg.Hide()
            End If

            strReturnMsg = ""

            ' The summary says "with warning(s)" whenever any point added text to WarningMsg, and
            ' a failure line is added only when iFailed is above zero.
            If WarningMsg = "" Then
                strMsg = CStr(iCountGW) & " global watershed(s) successfully delineated."
            Else
                strMsg = CStr(iCountGW) & " global watershed(s) successfully delineated with warning(s)."
            End If
            If iFailed > 0 Then
                strMsg = strMsg & vbCrLf & CStr(iFailed) & " delineation(s) failed."
            End If

            Return strMsg
        Catch ex As Exception
            ' If an exception is raised, the summary is not built. The caller gets the exMessage
            ' text gathered so far followed by the exception text, and iFailed holds only the
            ' points handled before the error.
            If Not pGeoProc Is Nothing Then pGeoProc.CleanupEditSession(True)
            If exMessage = "" Then
                exMessage = ex.Message
            Else
                exMessage = exMessage & vbCrLf & ex.Message
            End If
            Return exMessage
        Finally
            ' The cursor and query filter are COM objects, so they are released explicitly on
            ' every exit path, including after an exception.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pQFilter Is Nothing Then
                Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Delineate watersheds for a batch of batchpoint features; post results to Feature Watershed layer.
    ''' </summary>
    ''' <param name="apLayers">apLayers object class</param>
    ''' <param name="pointRecordset">Input BatchPoint features</param>
    ''' <param name="dSnapDist">Snap distance used for points whose SnapOn value is 1</param>
    ''' <param name="debug">Level of messaging</param>
    ''' <param name="trackcancel">Return cancel object</param>
    ''' <param name="messages">Return GeoProcessor message object</param>
    ''' <param name="exMessage">Return message to display on completion</param>
    ''' <returns>Return result message</returns>
    Public Shared Function DelineateWatershedBatchInteractive(ByVal apLayers As ApLayers, ByVal pointRecordset As ESRI.ArcGIS.Geodatabase.IRecordSet2, _
                              ByVal dSnapDist As Double, ByVal debug As Integer, _
                              ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        'This routine performs DEM-based delineation
        Dim dirSnap As Integer = Nothing
        ' These index variables are left at 0 until a first row exists and are then set by
        ' FindField.
        Dim iNameIndex As Integer = Nothing
        Dim iDescIndex As Integer = Nothing
        Dim iSnapIndex As Integer = Nothing
        Dim pStepProg As IStepProgressor = Nothing
        Dim m_numConnections As Integer = Nothing
        Dim pFeatCursBatchPoint As ICursor = Nothing
        Try


            Dim iCountGW As Integer = 0
            Dim iFailed As Integer = 0
            Dim pGeoProc As IGPUtilities2 = New GPUtilities

            Dim sName As String
            Dim sDesc As String

            'open up the BatchPoint layer

            If pointRecordset Is Nothing = True Then
                ' With no recordset given, the BatchPoint layer's table is used, and
                ' GDBHelper.GetCursorSelNoSel provides both the cursor and the row count used for
                ' progress.
                Dim oBatchPointLayer As IFeatureLayer = apLayers.GetApLayerByTagName("BatchPoint").pLayer
                Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = oBatchPointLayer
                Dim bReturn As Boolean = False
                GDBHelper.GetCursorSelNoSel(pTable, pFeatCursBatchPoint, m_numConnections, bReturn)
            Else
                ' With a recordset, its cursor is opened with recycling on and the progress total
                ' is the row count of its whole table.
                pFeatCursBatchPoint = pointRecordset.Cursor(True)
                m_numConnections = pointRecordset.Table.RowCount(Nothing)
            End If
            Try
                If Not trackcancel Is Nothing Then pStepProg = trackcancel
            Catch ex As Exception
            End Try
            ' As in the global routine, the progress bar appears only when there are at least two
            ' rows.
            If m_numConnections > 1 Then
                If (Not pStepProg Is Nothing) Then
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = m_numConnections
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Generating watershed..."
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
            End If

            Dim pFeatBatchPoint As ESRI.ArcGIS.Geodatabase.IRow = pFeatCursBatchPoint.NextRow
            Dim iCountBatchPoint As Integer = 1


            If Not pFeatBatchPoint Is Nothing Then
                ' Field indexes are looked up once from the first row and reused for the rest;
                ' FindField returns -1 for a missing field, which makes that attribute optional.
                iNameIndex = pFeatBatchPoint.Fields.FindField("Name")
                iDescIndex = pFeatBatchPoint.Fields.FindField("Descript")
                iSnapIndex = pFeatBatchPoint.Fields.FindField("SnapOn")
            End If
            While Not pFeatBatchPoint Is Nothing
                If Not messages Is Nothing Then
                    messages.AddMessage("Delineating watershed for point " & CStr(iCountBatchPoint) & " of " & CStr(m_numConnections) & ".")
                End If
                If (Not pStepProg Is Nothing) Then
                    pStepProg.Message = "Delineating watershed for point " & CStr(iCountBatchPoint) & " of " & CStr(m_numConnections) & "."
                End If

                sName = ""
                sDesc = ""
                Dim dsnapdist0 As Double = 0
                ' The geometry is read through the SHAPE field name on every row, not a cached
                ' index, so the shape field is expected under that name.
                Dim pointSHP As ESRI.ArcGIS.Geometry.IPoint = pFeatBatchPoint.Value(pFeatBatchPoint.Fields.FindField("SHAPE"))
                If iNameIndex > -1 Then sName = "" & pFeatBatchPoint.Value(iNameIndex)
                If iDescIndex > -1 Then sDesc = "" & pFeatBatchPoint.Value(iDescIndex)

                If iSnapIndex > -1 Then
                    If Not IsDBNull(pFeatBatchPoint.Value(iSnapIndex)) Then
                        If IsNumeric(pFeatBatchPoint.Value(iSnapIndex)) Then
                            ' Only a numeric SnapOn equal to 1 takes the caller's snap distance;
                            ' every other row is delineated with a snap distance of 0.
                            If CDbl(pFeatBatchPoint.Value(iSnapIndex)) = 1 Then
                                dsnapdist0 = dSnapDist
                            End If
                        End If
                    End If
                End If

                ' exMessage is cleared before each call because success is judged only by whether
                ' DelineateAndStoreWatershed left it empty.
                exMessage = ""

                ' dirSnap is never assigned, so it is always passed as 0; the resulting watershed
                ' is stored by DelineateAndStoreWatershed itself, not by this loop.
                DelineateAndStoreWatershed(pointSHP, apLayers, sName, sDesc, dsnapdist0, dirSnap, 0, trackcancel, messages, exMessage, "")

                If exMessage = "" Then
                    iCountGW = iCountGW + 1
                Else
                    ' Per-point error text is not kept; only the failure count reaches the
                    ' summary, and exMessage is cleared again after the loop.
                    iFailed = iFailed + 1
                End If
                iCountBatchPoint = iCountBatchPoint + 1
                If (Not pStepProg Is Nothing) Then
                    pStepProg.Step()
                End If
                pFeatBatchPoint = pFeatCursBatchPoint.NextRow
            End While
            If (Not pStepProg Is Nothing) Then
                pStepProg.Hide()
            End If

            exMessage = ""
            Dim strMsg As String = CStr(iCountGW) & " watershed(s) successfully delineated."
            If iFailed > 0 Then
                strMsg = strMsg & vbCrLf & CStr(iFailed) & " delineation(s) failed."
            End If

            ' Returns only the counts, for example "3 watershed(s) successfully delineated."
            ' followed by "1 delineation(s) failed." when one of four rows reported an error.
            DelineateWatershedBatchInteractive = strMsg
        Catch ex As Exception
            ' On an exception, the exception text replaces exMessage and is also the return value,
            ' so rows finished before the error are not reported in the counts.
            exMessage = ex.Message
            DelineateWatershedBatchInteractive = exMessage
        Finally
            If Not pFeatCursBatchPoint Is Nothing Then
                ' The cursor is released in Finally whichever branch opened it, including the
                ' table cursor from the no-recordset path.
                Marshal.ReleaseComObject(pFeatCursBatchPoint)
                pFeatCursBatchPoint = Nothing
            End If
        End Try
    End Function


End Class
