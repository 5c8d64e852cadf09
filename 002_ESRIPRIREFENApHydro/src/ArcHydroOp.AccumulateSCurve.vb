' Builds a running-total time series for each subwatershed by adding up the incremental values of
' a source time-series variable and writing the totals as a second variable to a target table. The
' subwatershed, source, variable-definition and target tables are found by tag through apLayers,
' then the source variable's data type and the subwatershed HydroIDs are checked. A first pass
' over the selected subwatersheds reads each one's source rows within the date range into two
' hashtables: one holds the row times, the other the arrays of totals. A second pass, inside an
' edit session, deletes each subwatershed's earlier target rows in that range and inserts the
' stored totals. Progress goes to messages and the status bar, and trackcancel is checked in every
' loop.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Returns a status string: the success text, or the same text placed in exMessage when it
    ''' stops early, is cancelled or catches an exception. messages, trackcancel and statusBar are
    ''' each checked for Nothing before use, so callers may leave them out.
    ''' </summary>
    Public Shared Function AccumulateSCurve(ByVal apLayers As ApLayers, ByVal startDate As String, ByVal endDate As String, ByVal sourceTSTypeID As Integer, ByVal targetTSTypeID As Integer, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal statusBar As IStatusBar = Nothing) As String
        Dim pUnitGP As IGPUtilities2 = Nothing
        Dim pCursor As ICursor = Nothing, pSourceTSCusor As ICursor = Nothing, pSourceTS2Cusor As ICursor = Nothing, pTargetTS2Cursor As ICursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pTargetTSBuffer As IRowBuffer = Nothing
        Dim counter As Long = Nothing

        Dim cntTargetTSRow As Long, cntIDs As Long

        Try
            pUnitGP = New GPUtilities
            Dim pUtility As New ApUtilsGen


            ' Both bounds are needed because they drive the source range filter and the range of
            ' target rows deleted before writing. An empty string returns here before any table is
            ' touched.
            If startDate = "" Or endDate = "" Then
                exMessage = "StartDate and EndDate needed for non-design events!"
                Return exMessage
            End If
            ' Each table's UpdateFieldsIndex is called before its ApFields are read, so each
            ' field's index matches the column position in that table.
            Dim SubWSLayer As ApLayer = apLayers.GetApLayerByTagName("Subwatershed")
            Dim tsLSubWS As ILayer = SubWSLayer.pLayer
            Dim pSubWS As IFeatureClass = CType(tsLSubWS, IFeatureLayer).FeatureClass
            SubWSLayer.Fields.UpdateFieldsIndex(pSubWS)

            Dim subwsHydroIDfield As ApField = SubWSLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim tstLayer As ApLayer = apLayers.GetApLayerByTagName("TSTABLE")
            Dim tstTable As ITable = tstLayer.pTable
            tstLayer.Fields.UpdateFieldsIndex(tstTable)
            Dim featureField As ApField = tstLayer.Fields.GetApFieldByTagName("FEATUREID")
            Dim varidField As ApField = tstLayer.Fields.GetApFieldByTagName("VARID")
            Dim tstimeField As ApField = tstLayer.Fields.GetApFieldByTagName("TSTIME")
            Dim tsValueField As ApField = tstLayer.Fields.GetApFieldByTagName("TSVALUE")
            Dim tstimeDProw As ApField = tstLayer.Fields.GetApFieldByTagName("TSTIME_DBL")

            Dim varTable As ApLayer = apLayers.GetApLayerByTagName("VariableDefinition")
            Dim vdTable As ITable = varTable.pTable
            varTable.Fields.UpdateFieldsIndex(vdTable)
            Dim hydroidvariableDef As ApField = varTable.Fields.GetApFieldByTagName("HYDROID")
            Dim timestepVD As ApField = varTable.Fields.GetApFieldByTagName("TIMESTEP")
            Dim unitsVD As ApField = varTable.Fields.GetApFieldByTagName("TIMEUNITS")
            Dim datatypeField As ApField = varTable.Fields.GetApFieldByTagName("DATATYPE")

            Dim tsTargetLayer As ApLayer = apLayers.GetApLayerByTagName("TSTARGET")
            Dim targettsTbl As ITable = tsTargetLayer.pTable
            tsTargetLayer.Fields.UpdateFieldsIndex(targettsTbl)
            Dim featureTSTField As ApField = tsTargetLayer.Fields.GetApFieldByTagName("FEATUREID")
            Dim varidTSTField As ApField = tsTargetLayer.Fields.GetApFieldByTagName("VARID")
            Dim tstimeTSTField As ApField = tsTargetLayer.Fields.GetApFieldByTagName("TSTIME")
            Dim tsValueTSTField As ApField = tsTargetLayer.Fields.GetApFieldByTagName("TSVALUE")

            'Check indices of source table
            GDBHelper.AddFieldIndex(tstTable, featureField.Name, exMessage)
            GDBHelper.AddFieldIndex(tstTable, varidField.Name, exMessage)
            GDBHelper.AddFieldIndex(tstTable, tstimeField.Name, exMessage)
            GDBHelper.AddFieldIndex(tstTable, tstimeDProw.Name, exMessage)
            Dim pQFilterTSTdp As IQueryFilter = New QueryFilter
            ' The source range filter compares the TSTIME_DBL column, so a row with a null there
            ' would never match. If even one null exists, the whole column is recalculated from
            ' TSTIME through geoprocessing before reading.
            pQFilterTSTdp.WhereClause = tstimeDProw.Name & " Is Null"
            If tstTable.RowCount(pQFilterTSTdp) > 0 Then
                GDBHelper.CalculateFieldGP(tstLayer, "TSTIME_DBL", "TSTIME", exMessage)
            End If
            'Check indices of target table
            GDBHelper.AddFieldIndex(targettsTbl, featureTSTField.Name, exMessage)
            GDBHelper.AddFieldIndex(targettsTbl, varidTSTField.Name, exMessage)
            GDBHelper.AddFieldIndex(targettsTbl, tstimeTSTField.Name, exMessage)

            'retreive datatype from source time series definition
            Dim pQFilterVD2 As IQueryFilter = New QueryFilter
            ' Only the first definition row with this HydroID is read. If none exists, NextRow
            ' returns Nothing, reading its value throws, and the Catch block returns the exception
            ' text.
            pQFilterVD2.WhereClause = hydroidvariableDef.Name & " = " & sourceTSTypeID
            pSourceTS2Cusor = vdTable.Search(pQFilterVD2, False)
            Dim datatypeCheck As Object = pSourceTS2Cusor.NextRow.Value(datatypeField.index)
            If IsDBNull(datatypeCheck) Then
                exMessage = "Null value found for data type in VariableDefinition table"
                If Not messages Is Nothing Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            ElseIf CStr(datatypeCheck) <> "3" And Trim(UCase(CStr(datatypeCheck))) <> "INCREMENTAL" Then
                exMessage = "The source time series type " & CStr(sourceTSTypeID) & " must be incremental (current datatype " & datatypeCheck & ")."
                If Not messages Is Nothing Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End If
            ' This cursor is released here only when the check passes; on the early returns above,
            ' the Finally block releases it.
            If Not pSourceTS2Cusor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceTS2Cusor)
                pSourceTS2Cusor = Nothing
            End If

            'Get a list of all the unique hydroids in the subwatershed layer
            Dim pQFilterSWS As IQueryFilter = New QueryFilter
            ' A null HydroID cannot serve as a hashtable key below, so the whole feature class is
            ' checked up front, not just the selection.
            pQFilterSWS.WhereClause = subwsHydroIDfield.Name & " Is Null"
            If pSubWS.FeatureCount(pQFilterSWS) > 0 Then
                exMessage = "Null value found for HydroID in Subwatershed polygon"
                Return exMessage
            End If

            Dim sourcewkspace As IWorkspace = CType(tstTable, IDataset).Workspace
            Dim targetwkspace As IWorkspace = CType(targettsTbl, IDataset).Workspace

            Dim MyoutputTime As Object, MyoutputAccumulatedTimeSeriesValue As Object

            Dim paramQueryFilterStrSource As String, paramQueryFilterStrTarget As String
            ' CDate parses the inputs with the current culture. The source filter uses their OLE
            ' Automation form: a day count with the time of day as the fraction, so noon adds .5
            ' to the whole day.
            Dim startDateOA As Date = CDate(startDate)
            Dim startDateInOADouble As Double
            Dim endDateOa As Date = CDate(endDate)
            startDateInOADouble = startDateOA.ToOADate
            Dim endDateinOADouble As Double = endDateOa.ToOADate
            ' InvariantCulture keeps the decimal point a dot. In a locale that uses comma
            ' decimals, the number would otherwise break the SQL where clause.
            paramQueryFilterStrSource = varidField.Name & " = " & sourceTSTypeID & " AND " & tstimeDProw.Name & " >= " & startDateInOADouble.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND " & tstimeDProw.Name & " <= " & endDateinOADouble.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The target filter compares TSTIME as a date, so the literal syntax follows the
            ' workspace: a path ending in .gdb takes date '...', .mdb takes #...#, and anything
            ' else takes a plain quoted string. The caller's date text goes in unchanged.
            If targetwkspace.PathName.ToLower.EndsWith(".gdb") Then
                ' The filter uses the target table's own VARID and TSTIME column names.
                paramQueryFilterStrTarget = varidTSTField.Name & " = " & targetTSTypeID & " AND " & tstimeTSTField.Name & " >= date '" & startDate & "' AND " & tstimeTSTField.Name & " <= date '" & endDate & "'"
            ElseIf targetwkspace.PathName.ToLower.EndsWith(".mdb") Then
                paramQueryFilterStrTarget = varidTSTField.Name & " = " & targetTSTypeID & " AND " & tstimeTSTField.Name & " >= #" & startDate & "# AND " & tstimeTSTField.Name & " <= #" & endDate & "#"
            Else
                paramQueryFilterStrTarget = varidTSTField.Name & " = " & targetTSTypeID & " AND " & tstimeTSTField.Name & " >= '" & startDate & "' AND " & tstimeTSTField.Name & " <= '" & endDate & "'"
            End If

            ' The layer's current selection limits the run; an empty selection falls back to a
            ' snapshot selection of every feature in the class.
            Dim selSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(tsLSubWS, ESRI.ArcGIS.Carto.IDisplayTable).DisplaySelectionSet
            If selSet.Count = 0 Then 'Use the whole layer if no selection.
                selSet = pSubWS.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeSnapshot, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            ' Keyed by HydroID as Long. Add throws on a repeated key, so two selected
            ' subwatersheds sharing a HydroID end the run through the Catch block.
            Dim hydroidList As New Hashtable()
            Dim pEnumIDs As IEnumIDs = selSet.IDs
            pEnumIDs.Reset()
            Dim member As Long = pEnumIDs.Next
            Dim pFeature As IFeature
            Dim pCurrentFeature As Object

            ' TSHash maps "HydroID,position" text to a row's TSTIME, and TSHash2 maps the HydroID
            ' value to its array of totals. These two tables are the only data passed from the
            ' reading pass to the writing pass.
            Dim TSHash As New Hashtable()
            Dim TSHash2 As New Hashtable()
            Dim pValuesArray(1000) As Double

            Dim AccumulatedVal As Double = 0
            Dim cntTSTime As Long = 0


            If Not messages Is Nothing Then
                messages.AddMessage("Reading input time series for subwatersheds..." & Now.ToString)
            End If
            ' First pass: walk the selected object IDs until the enumerator returns -1.
            While Not member = -1
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' The HydroID is kept as the raw Object, so the same boxed value type keys TSHash2
                ' and matches the value read from the same field in the second pass.
                pFeature = pSubWS.GetFeature(member)
                pCurrentFeature = pFeature.Value(subwsHydroIDfield.index)
                hydroidList.Add(CLng(pCurrentFeature), pCurrentFeature) 'StoreHydroID


                If Not statusBar Is Nothing Then
                    statusBar.Message(0) = "Reading input time series for Subwatershed with HydroID = " & pCurrentFeature & "..."
                End If

                pQFilterTSTdp = New QueryFilter
                ' Variable, date range and this subwatershed's FEATUREID together, so each cursor
                ' holds one feature's series.
                pQFilterTSTdp.WhereClause = paramQueryFilterStrSource & " AND " & featureField.Name & " = " & pCurrentFeature
                pSourceTSCusor = tstTable.Search(pQFilterTSTdp, False)
                Dim pTSTrow As IRow = pSourceTSCusor.NextRow

                'CM We can also have just one row too
                AccumulatedVal = 0
                cntTSTime = 0
                ' Starts with 1001 slots (upper bound 1000). The bound doubles whenever the row
                ' count passes it: the 1001st row makes cntTSTime 1001, which is over 1000, so the
                ' bound becomes 2000.
                Dim pValuesArray2(1000) As Double

                While Not pTSTrow Is Nothing
                    If Not trackcancel Is Nothing Then
                        If trackcancel.Continue = False Then
                            exMessage = "Operation cancelled by the user!"
                            Return exMessage
                        End If
                    End If


                    MyoutputTime = pTSTrow.Value(tstimeField.index)
                    MyoutputAccumulatedTimeSeriesValue = pTSTrow.Value(tsValueField.index)

                    ' Each subwatershed's output times are kept under its HydroID and position, so
                    ' every value is written at the time it was read with.
                    If cntIDs = 0 Then
                        If startDate = "" Then
                            startDate = MyoutputTime
                        End If
                        counter = counter + 1
                    End If
                    ' For HydroID 42, the third row's time is stored under "42,2", the same key
                    ' the write loop builds from cnt.
                    TSHash.Add(pCurrentFeature & "," & cntTSTime, MyoutputTime) 'Store list of output times for reuse
                    ' Each slot holds the sum so far, not the row's own value: incremental values
                    ' 2, 0 and 5 are stored as 2, 2 and 7.
                    AccumulatedVal = AccumulatedVal + MyoutputAccumulatedTimeSeriesValue

                    pValuesArray2(cntTSTime) = AccumulatedVal

                    pTSTrow = pSourceTSCusor.NextRow
                    cntTSTime = cntTSTime + 1
                    'Re-dimension the array
                    If cntTSTime > pValuesArray2.GetUpperBound(0) Then
                        ReDim Preserve pValuesArray2(pValuesArray2.GetUpperBound(0) * 2)
                    End If
                    If cntTSTime > pValuesArray.GetUpperBound(0) Then
                        ReDim Preserve pValuesArray(pValuesArray.GetUpperBound(0) * 2)
                    End If

                End While
                ' A subwatershed with no rows in the range ends the whole run before anything is
                ' written, and the message includes the where clause that found nothing.
                If cntTSTime = 0 Then
                    exMessage = "No Time series record found for the query " & pQFilterTSTdp.WhereClause & "!"
                    Return exMessage
                End If 'If cntTSTime = 0 Then
                If Not pQFilterTSTdp Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilterTSTdp)
                    pQFilterTSTdp = Nothing
                End If

                'Redimension the array and assign the array to the hashtable array
                ReDim Preserve pValuesArray2(cntTSTime)
                ReDim Preserve pValuesArray(cntTSTime)
                If Not pSourceTSCusor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceTSCusor)
                    pSourceTSCusor = Nothing
                End If

                If cntIDs = 0 Then
                    pValuesArray = pValuesArray2
                End If

                ' After the trim above, the array's upper bound equals the row count, one past the
                ' last total. It is stored under the HydroID value for the second pass.
                TSHash2.Add(pCurrentFeature, pValuesArray2)
                member = pEnumIDs.Next
                cntIDs = cntIDs + 1
            End While 'While Not member = -1
            If Not messages Is Nothing Then
                messages.AddMessage("Reading input time series for subwatersheds completed..." & Now.ToString)
            End If

            ' Second pass: the same selection set is read again as features, so it visits the
            ' subwatersheds the first pass stored.
            selSet.Search(Nothing, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature

            ' All target deletes and inserts happen inside this edit session. It is closed with
            ' True on cancel or on an exception, and with False after the loop finishes.
            pUnitGP.SetupEditSession(targettsTbl)
            cntTargetTSRow = 0
            cntIDs = 0
            If Not messages Is Nothing Then
                messages.AddMessage("Storing SCurve for subwatersheds...." & Now.ToString)
            End If
            ' One buffered insert cursor serves every subwatershed and is flushed again after the
            ' loop.
            pTargetTS2Cursor = targettsTbl.Insert(True)
            pTargetTSBuffer = targettsTbl.CreateRowBuffer
            'create query filter based on hydroid
            While Not pFeature Is Nothing
                If Not trackcancel Is Nothing Then 'Use trackcancel to allow escape
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        pUnitGP.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If
                pCurrentFeature = pFeature.Value(subwsHydroIDfield.index)
                If Not statusBar Is Nothing Then
                    statusBar.Message(0) = "Processing Subwatershed with HydroID = " & pCurrentFeature
                End If

                Dim pQFilterDeleteTarget As IQueryFilter = New QueryFilter
                ' This deletes the subwatershed's existing rows for the target variable within the
                ' date range before inserting. Running again over the same range therefore
                ' replaces the earlier totals rather than adding a second copy.
                pQFilterDeleteTarget.WhereClause = paramQueryFilterStrTarget & " AND " & featureTSTField.Name & " = " & pCurrentFeature
                Try
                    targettsTbl.DeleteSearchedRows(pQFilterDeleteTarget)
                Catch
                    Throw
                End Try
                If Not pQFilterDeleteTarget Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilterDeleteTarget)
                    pQFilterDeleteTarget = Nothing
                End If

                ' A feature with no stored array goes straight to the next feature, after its
                ' target rows have already been deleted above.
                Dim HydroIDTSTH() As Double = TSHash2.Item(pCurrentFeature)
                If HydroIDTSTH Is Nothing Then
                    GoTo NextFeatureinLoop
                End If
                ' Length - 2 skips the unused trailing slot left by the trim. With 3 source rows
                ' the array has 4 elements, so cnt runs from 0 to 2 and writes 3 rows.
                For cnt As Long = 0 To HydroIDTSTH.Length - 2

                    pTargetTSBuffer = targettsTbl.CreateRowBuffer

                    pTargetTSBuffer.Value(featureTSTField.index) = pCurrentFeature
                    pTargetTSBuffer.Value(varidTSTField.index) = targetTSTypeID
                    ' The value at position cnt gets the time of this subwatershed's cnt-th row.
                    pTargetTSBuffer.Value(tstimeTSTField.index) = TSHash.Item(pCurrentFeature & "," & cnt)


                    pTargetTSBuffer.Value(tsValueTSTField.index) = HydroIDTSTH(cnt)
                    pTargetTS2Cursor.InsertRow(pTargetTSBuffer)
                    ' Each row is flushed as soon as it is inserted, in addition to the flush
                    ' every 100 subwatersheds below.
                    pTargetTS2Cursor.Flush()
                Next
                cntTargetTSRow = cntTargetTSRow + 1

                ' cntTargetTSRow counts subwatersheds, not rows. Every 100th one triggers a flush
                ' and a progress message, where cntIDs + 1 includes the current subwatershed.
                If cntTargetTSRow = 100 Then
                    pTargetTS2Cursor.Flush()
                    cntTargetTSRow = 0
                    If Not messages Is Nothing Then
                        messages.AddMessage(cntIDs + 1 & " subwatershed features processed...." & Now.ToString)
                    End If
                End If
                ' Skipped features jump past this increment, so the final count leaves them out.
                cntIDs = cntIDs + 1

NextFeatureinLoop:
                pFeature = pFeatureCursor.NextFeature
            End While 'pFeature Is Nothing
            If Not pTargetTS2Cursor Is Nothing Then
                pTargetTS2Cursor.Flush()
            End If
            ' Reached only after every feature has been visited, so the edits are kept rather than
            ' abandoned.
            pUnitGP.CleanupEditSession(False)
            If Not messages Is Nothing Then
                messages.AddMessage(cntIDs & " subwatershed features processed...." & Now.ToString)
            End If


            ' DoEvents lets the host window process pending messages. The forced collection and
            ' finalizer wait then clear COM wrappers that were not released explicitly.
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Return "Accumulate SCurve completed successfully!"
        Catch ex As Exception
            If Not pUnitGP Is Nothing Then
                pUnitGP.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit, including the early Returns: it releases whichever COM cursors
            ' and buffers are still held and clears the status bar text.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pSourceTSCusor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceTSCusor)
                pSourceTSCusor = Nothing
            End If

            If Not pSourceTS2Cusor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceTS2Cusor)
                pSourceTS2Cusor = Nothing
            End If

            If Not pTargetTS2Cursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTargetTS2Cursor)
                pTargetTS2Cursor = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pTargetTSBuffer Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTargetTSBuffer)
                pTargetTSBuffer = Nothing
            End If
            If Not statusBar Is Nothing Then
                statusBar.Message(0) = ""
            End If

        End Try
    End Function

End Class
