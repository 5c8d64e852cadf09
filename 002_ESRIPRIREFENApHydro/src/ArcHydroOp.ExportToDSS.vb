' Exports the time series values of the selected features of a time series layer into a DSS file,
' writing one record per feature and optionally a companion ".gage" text file. First it reads the
' variable definition row whose HYDROID equals tsTypeID and turns its name, units, time step and
' time units into the DSS C part, data type, units and E part, using the configuration hashtables.
' It then opens the DSS file and walks the layer selection. For each feature it queries the time
' series table for that feature, variable and date range, sorts the rows by time, gathers the
' non-null values and stores them with ZSRTS. The result is a status string, and error text is
' also left in exMessage; the Finally block closes the DSS file and the streams and releases the
' cursors whichever way the function ends.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoanalyst

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Math
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO
Imports RAS41
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework.ApFramework
Partial Public Class ArcHydroOp
    '==========================================================================
    '---------------------------------------
    ' Export a set of time series to a DSS
    '---------------------------------------
    Public Shared Function ExportToDSS(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByVal dssFileFullName As String, ByVal startDate As String, ByVal endDate As String, ByVal tsTypeID As Long, ByVal cPartHash As Hashtable, ByVal dTypeHash As Hashtable, ByVal unitsHash As Hashtable, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, Optional ByVal generateGage As Boolean = False) As String
        ' These are declared outside the Try so the Finally block can close or release whichever
        ' of them were created before an early Return or an exception.
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim tsCursor As ICursor = Nothing
        Dim pProgressor As IStepProgressor = Nothing
        Dim strmfile As FileStream = Nothing
        Dim strm As StreamWriter = Nothing

        Dim varName As String
        Dim cPart As String
        Dim DPart As String
        Dim Epart As String
        Dim Fpart As String
        Dim DType As String
        Dim units As String
        Dim pSTime As String

        Dim pCursor As ICursor = Nothing

        Dim selectionCount As Long
        Dim featureSelection As ISelectionSet
        Dim hasFeatureSelection As Boolean
        ' isDSSOpen guards the ZCLOSE and FORTRANCLOSEFILE calls in Finally, so closing happens
        ' only once OpenDSSFile has reported the file open.
        Dim isDSSOpen As Boolean = False

        ' DSS Variables
        Dim ifltab(600) As Integer
        ' iunit goes to OpenDSSFile and later to FORTRANCLOSEFILE, and the ifltab array above is
        ' passed by its element 1 to ZSRTS and ZCLOSE; iostat receives status codes, and a nonzero
        ' value after ZSRTS aborts the export.
        Dim iunit As Long = 10
        Dim iostat As Integer = 0

        Dim fc As IFeatureClass
        Dim ts As IFeatureLayer
        Dim table As ITable
        Dim tsTable As ITable

        Dim cpFeature As IFeature
        Dim queryFilter As IQueryFilter
        Dim row As IRow
        Dim tsRow As IRow

        Try

            Dim pGeoProcessorUtilities As IGPUtilities2

            pGeoProcessorUtilities = New GPUtilitiesClass

            isDSSOpen = False
            Dim TimeSeriesLayer As ApLayer
            Dim nameField As Long
            Dim hydroIdField As Long

            ' The TSLAYER layer supplies the features whose series are exported; each feature's
            ' HYDROID is matched against FEATUREID in the time series table.
            TimeSeriesLayer = apLayers.GetApLayerByTagName("TSLAYER")
            ts = TimeSeriesLayer.pLayer

            fc = ts.FeatureClass


            ' Field indexes must be refreshed from the feature class before the index lookups
            ' below are trusted.
            TimeSeriesLayer.Fields.UpdateFieldsIndex(fc)

            ' The loop reads NAME only when this index is above -1, so a negative index is
            ' tolerated for NAME but not for HYDROID.
            nameField = TimeSeriesLayer.Fields.GetApFieldByTagName("NAME").index
            hydroIdField = TimeSeriesLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim tsTableLayer As ApLayer

            Dim featureidField As ApField
            Dim tstimeField As ApField
            Dim tsvalueField As ApField
            Dim varIdField As ApField

            ' TSTABLE holds one row per value: FEATUREID ties it to a feature's HYDROID, VARID to
            ' the variable type, and TSTIME and TSVALUE give the time and value.
            tsTableLayer = apLayers.GetApLayerByTagName("TSTABLE")
            tsTable = tsTableLayer.pTable

            tsTableLayer.Fields.UpdateFieldsIndex(tsTable)
            featureidField = tsTableLayer.Fields.GetApFieldByTagName("FEATUREID")
            tstimeField = tsTableLayer.Fields.GetApFieldByTagName("TSTIME")
            tsvalueField = tsTableLayer.Fields.GetApFieldByTagName("TSVALUE")
            varIdField = tsTableLayer.Fields.GetApFieldByTagName("VARID")


            Dim variableLayer As ApLayer
            Dim idFieldGridmet As ApField
            Dim varNameField As Long
            Dim timeStepField1 As Long
            Dim timeUnitsField1 As Long
            Dim isRegularField1 As Long
            Dim variableUnitsField As Long

            ' The VariableDefinition row whose HYDROID equals tsTypeID supplies every per-variable
            ' DSS setting used below.
            variableLayer = apLayers.GetApLayerByTagName("VariableDefinition")

            table = variableLayer.pTable
            variableLayer.Fields.UpdateFieldsIndex(table)

            idFieldGridmet = variableLayer.Fields.GetApFieldByTagName("HYDROID")
            varNameField = variableLayer.Fields.GetApFieldByTagName("VARNAME").index
            timeStepField1 = variableLayer.Fields.GetApFieldByTagName("TIMESTEP").index
            timeUnitsField1 = variableLayer.Fields.GetApFieldByTagName("TIMEUNITS").index
            isRegularField1 = variableLayer.Fields.GetApFieldByTagName("ISREGULAR").index
            variableUnitsField = variableLayer.Fields.GetApFieldByTagName("VARUNITS").index


            Dim timeUnitsDomain As ICodedValueDomain = table.Fields.Field(timeUnitsField1).Domain
            Dim isRegularDomain1 As ICodedValueDomain = table.Fields.Field(isRegularField1).Domain
            ' The workspace path of the time series table decides which date literal syntax the
            ' loop puts in its where clause.
            Dim ws As IWorkspace = CType(tsTable, IDataset).Workspace


            Dim varNameObj As Object
            Dim unitsObj As Object
            Dim unitsStr As String
            Dim isRegularVal As Long
            Dim timeUnits As String
            Dim aPart As String
            Dim gageName As String
            Dim isRegular As String

            Dim dssFileInfo As New FileInfo(dssFileFullName)
            ' The A part is the DSS file name without its extension, so "C:\data\basin.dss" gives
            ' "basin".
            aPart = dssFileInfo.Name.Replace(dssFileInfo.Extension, "")

            queryFilter = New QueryFilter
            ' tsTypeID is concatenated unquoted, so this is a numeric comparison.
            queryFilter.WhereClause = idFieldGridmet.Name & " = " & tsTypeID
            pCursor = table.Search(queryFilter, False)
            ' Only the first matching row is used, and the cursor is released straight after
            ' fetching it.
            row = pCursor.NextRow

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' When no definition row matches, this whole block is skipped and none of the part
            ' values is set here.
            If Not row Is Nothing Then
                varNameObj = row.Value(varNameField)
                If Not varNameObj Is Nothing Then
                    varName = varNameObj.ToString.ToUpper
                    ' Lookups use the upper-cased variable name, so VARNAME "precip" is looked up
                    ' as "PRECIP" in both cPartHash and dTypeHash.
                    If cPartHash.ContainsKey(varName) Then
                        cPart = cPartHash(varName)
                        DType = dTypeHash(varName)
                    End If
                End If

                unitsObj = row.Value(variableUnitsField)
                If Not IsDBNull(unitsObj) Then
                    unitsStr = unitsObj.ToString.ToUpper
                    If unitsHash.ContainsKey(unitsStr) Then
                        units = unitsHash(unitsStr)
                    End If
                End If

                ' A missing mapping ends the export before the DSS file is opened, and the message
                ' is both stored in exMessage and returned.
                If cPart = "" Or DType = "" Or units = "" Then
                    exMessage = "The variable " & varName & " does not have a mapping for DSS C-Part/DType/Units in the configuration XML!"
                    Return exMessage
                End If

                ' The E part is the time step followed by the upper-cased time units, so TIMESTEP
                ' 1 with TIMEUNITS "Hour" gives "1HOUR".
                If Not IsDBNull(row.Value(timeStepField1)) AndAlso IsNumeric(row.Value(timeStepField1)) Then
                    Epart = row.Value(timeStepField1)
                End If

                If Not IsDBNull(row.Value(timeUnitsField1)) Then
                    timeUnits = row.Value(timeUnitsField1)
                    Epart &= timeUnits.ToUpper
                End If

                Fpart = "RECORDED"

                If Not isRegularDomain1 Is Nothing AndAlso Not IsDBNull(row.Value(isRegularField1)) Then
                    isRegularVal = row.Value(isRegularField1)
                    ' The domain is indexed by the stored code minus one, so a stored 1 reads the
                    ' name of the first coded value; the names TRUE and FALSE become REGULAR and
                    ' IRREGULAR.
                    isRegular = isRegularDomain1.Name(isRegularVal - 1).ToUpper
                    If Trim(isRegular) = "TRUE" Then
                        isRegular = "REGULAR"
                    ElseIf Trim(isRegular) = "FALSE" Then
                        isRegular = "IRREGULAR"
                    End If
                End If
            End If

            ' These lines feed only the gage file's Start Time and End Time entries; hour and
            ' minute are not zero-padded, so hour 6 with minute 5 prints as "6:5".
            Dim startDatetime As Date = CDate(startDate)
            Dim startDatetimeLine As String = startDatetime.Day & " " & MonthName(startDatetime.Month, False) & " " & startDatetime.Year & ", " & startDatetime.Hour & ":" & startDatetime.Minute
            Dim endDateTime As Date = CDate(endDate)
            Dim endDateTimeLine As String = endDateTime.Day & " " & MonthName(endDateTime.Month, False) & " " & endDateTime.Year & ", " & endDateTime.Hour & ":" & endDateTime.Minute

            Dim dataNum() As Integer
            Dim data(,) As Single
            Dim tsBlockCount As Integer
            Dim j As Long
            Dim blockNum As Long
            Dim featureid As Object
            Dim pathName As String
            Dim exprString As String
            Dim tsCount As Long
            Dim tableSort As ITableSort

            ' If trackcancel is not a step progressor the cast throws, the empty Catch swallows it
            ' and pProgressor stays Nothing, so the export runs without a progress display.
            Try
                If Not trackcancel Is Nothing Then
                    pProgressor = trackcancel
                End If
            Catch ex As Exception
            End Try


            ' A non-empty return from GetLayerSelection is treated as failure; on success the
            ' cursor walks the selected features and selectionCount sizes the arrays below.
            If GDBHelper.GetLayerSelection(ts, pFeatureCursor, selectionCount, exMessage, featureSelection, hasFeatureSelection) <> "" Then
                exMessage = "Could not get the selection set for " & TimeSeriesLayer.Name & ",Operation cancelled!"
                Return exMessage
            End If

            If Not pProgressor Is Nothing Then
                pProgressor.MinRange = 0
                ' The loop steps once per feature, so progress moves selectionCount steps over a
                ' range of twice that.
                pProgressor.MaxRange = selectionCount * 2
                pProgressor.StepValue = 1
                pProgressor.Message = "Exporting Time Series data to DSS"
                pProgressor.Position = 0
                pProgressor.Show()
            End If
            If Not messages Is Nothing Then

                messages.AddMessage("Opening DSS file")
            End If

            ' OpenDSSFile reports failure through exMessage, which is tested right after the call.
            isDSSOpen = OpenDSSFile(dssFileFullName, ifltab, exMessage, iostat, iunit)
            If exMessage <> "" Then
                Return exMessage
            End If

            ' Row j of data holds the values of the j-th exported feature, counting from 1, and
            ' dataNum(j) its value count; the value columns start at 1000 and double whenever they
            ' fill.
            ReDim dataNum(selectionCount)
            ReDim data(selectionCount, 1000)

            tsBlockCount = 0


            cpFeature = pFeatureCursor.NextFeature()

            If Not messages Is Nothing Then

                messages.AddMessage("Exporting Time Series data to to DSS")
            End If

            ' These parts are joined into the DSS pathname, so stray spaces would change the
            ' record name.
            aPart = Trim(aPart)
            cPart = Trim(cPart)
            DPart = Trim(DPart)
            Epart = Trim(Epart)
            Fpart = Trim(Fpart)


            If generateGage Then

                ' The gage file takes its name from the A part and a relative path, so "basin"
                ' gives "basin.gage" in the current directory.
                strmfile = New FileStream(aPart & ".gage", FileMode.Create, FileAccess.Write)
                strm = New StreamWriter(strmfile)

            End If


            Do Until cpFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' A cancellation returns at once; Finally still closes the DSS file and any
                    ' open gage file.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If


                ' A feature with a null HYDROID is skipped without advancing j.
                If Not IsDBNull(cpFeature.Value(hydroIdField)) Then

                    gageName = ""

                    If nameField > -1 Then
                        If Not IsDBNull(cpFeature.Value(nameField)) Then
                            gageName = cpFeature.Value(nameField)
                        End If
                    End If


                    featureid = cpFeature.Value(hydroIdField)

                    ' Without a usable NAME the HYDROID value becomes the gage name, and so the
                    ' pathname B part.
                    If gageName = "" Then gageName = featureid

                    gageName = Trim(gageName)

                    blockNum = 1
                    j = 1

                    ' DSS pathnames take the form /A/B/C/D/E/F/, with the gage name as the B part,
                    ' for example "/basin/G1/PRECIP/<D part>/1HOUR/RECORDED/".
                    pathName = "/" & aPart & "/" & gageName & "/" & cPart & "/" & DPart & "/" & Epart & "/" & Fpart & "/"

                    ' Date literals are written in the syntax the workspace expects: date '...'
                    ' for a .gdb path, #...# for a .mdb path, and a plain quoted string otherwise;
                    ' startDate and endDate are inserted as given.
                    If ws.PathName.ToLower.EndsWith(".gdb") Then
                        exprString = varIdField.Name & " = " & tsTypeID & " AND " & tstimeField.Name & " >= date '" & startDate & "' AND " & tstimeField.Name & " <= date '" & endDate & "'"
                    ElseIf ws.PathName.ToLower.EndsWith(".mdb") Then
                        exprString = varIdField.Name & " = " & tsTypeID & " AND " & tstimeField.Name & " >= #" & startDate & "# AND " & tstimeField.Name & " <= #" & endDate & "#"
                    Else
                        exprString = varIdField.Name & " = " & tsTypeID & " AND " & tstimeField.Name & " >= '" & startDate & "' AND " & tstimeField.Name & " <= '" & endDate & "'"
                    End If

                    ' featureid is concatenated unquoted, so FEATUREID is compared as a number.
                    exprString = exprString & " AND " & featureidField.Name & " = " & featureid

                    queryFilter = New QueryFilter
                    queryFilter.WhereClause = exprString

                    'Regardless of the sort order, I need to sort by time to write out a block
                    tableSort = New TableSort
                    tableSort.Fields = featureidField.Name & "," & tstimeField.Name & "," & varIdField.Name & "," & tsvalueField.Name
                    ' Values are stored in cursor order, so the ascending time sort is what puts
                    ' the series in chronological order.
                    tableSort.Ascending(tstimeField.Name) = True
                    tableSort.QueryFilter = queryFilter
                    tableSort.Table = tsTable

                    tableSort.Sort(Nothing)

                    tsCursor = tableSort.Rows

                    tsRow = tsCursor.NextRow

                    tsCount = 0

                    Do While Not tsRow Is Nothing

                        ' ReDim Preserve can change only the last dimension, and that is the one
                        ' grown, so 1000 columns become 2000 with the earlier values kept.
                        If blockNum > data.GetUpperBound(1) Then
                            ReDim Preserve data(selectionCount, data.GetUpperBound(1) * 2)
                        End If

                        ' Null values are skipped, so blockNum counts only the stored values and
                        ' the written series closes up any gaps.
                        If Not IsDBNull(tsRow.Value(tsvalueField.index)) Then

                            data(j, blockNum) = tsRow.Value(tsvalueField.index)
                            blockNum = blockNum + 1
                        End If

                        ' The time of the first row, even one whose value is null, sets the D part
                        ' as ddMMMyyyy in upper case and the start time as HHmm, so 06:30 gives
                        ' "0630".
                        If tsCount = 0 Then
                            Dim tstime1 = tsRow.Value(tstimeField.index)
                            If Not IsDBNull(tstime1) Then
                                startDatetime = tstime1
                                DPart = startDatetime.ToString("ddMMMyyyy").ToUpper
                                If startDatetime.Hour = 0 And startDatetime.Minute = 0 Then
                                    pSTime = "0000"
                                Else
                                    pSTime = startDatetime.ToString("HHmm")
                                End If

                            End If

                        End If

                        tsCount = tsCount + 1

                        tsRow = tsCursor.NextRow

                    Loop

                    If Not tsCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(tsCursor)
                        tsCursor = Nothing
                    End If

                    ' A feature with no non-null values writes no DSS record and no gage entry.
                    If blockNum > 1 Then

                        dataNum(j) = blockNum - 1

                        Dim valueCount As Integer = 0
                        valueCount = dataNum(j)

                        ' The copy is 1-based with element 0 unused, and ZSRTS receives
                        ' dataAux1(1) by reference as the start of the value array.
                        Dim dataAux1(valueCount) As Single


                        For blockNum = 1 To valueCount
                            dataAux1(blockNum) = data(j, blockNum)
                        Next


                        'ZSRTS ( ifltab, cpath, cdate, ctime, inval, values, units,
                        '                        + lenc, lend, lent, lenu, nvals, itype, irtfnd, istat )

                        ZSRTS(ifltab(1), pathName, Len(pathName), DPart, Len(DPart), pSTime, Len(pSTime), valueCount, dataAux1(1), units, Len(units), DType, Len(DType), tsBlockCount, iostat)

                        ' A nonzero status stops the export; records already stored for earlier
                        ' features stay in the file, and Finally still closes it.
                        If iostat <> 0 Then
                            exMessage = "Could not store Time Series in DSS: " & pathName
                            Return exMessage
                        End If

                        If generateGage Then

                            ' The gage entry has latitude and longitude fixed at 0 and always
                            ' names the DSS file as the A part plus ".dss", whatever the real
                            ' extension is.
                            strm.WriteLine("Gage: " & gageName)
                            strm.WriteLine(" Description: Precipitation for " & gageName)
                            strm.WriteLine(" Latitude: 0")
                            strm.WriteLine(" Longitude: 0")
                            strm.WriteLine(" Gage Type: Precipitation")
                            strm.WriteLine(" Local to Project: NO")
                            strm.WriteLine(" Start Time: " & startDatetimeLine)
                            strm.WriteLine(" End Time: " & endDateTimeLine)
                            strm.WriteLine(" DSS File: " & aPart & ".dss")
                            strm.WriteLine(" Pathname: " & pathName)
                            strm.WriteLine("End: ")
                            strm.WriteLine("")

                        End If

                    End If


                    ' j advances only for features with a non-null HYDROID, so each exported
                    ' feature keeps its own row in data and dataNum.
                    j = j + 1

                End If

                cpFeature = pFeatureCursor.NextFeature

                If Not pProgressor Is Nothing Then
                    pProgressor.Step()
                End If

            Loop

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                ' The variable is set to Nothing after release so the Finally block does not
                ' release this cursor a second time.
                pFeatureCursor = Nothing
            End If

            If Not pProgressor Is Nothing Then
                pProgressor.Hide()
            End If

            ' On success exMessage is left as it was, and only the returned string reports the
            ' result.
            Return "Time series data successfully exported to DSS!"

        Catch ex As Exception
            ' The full exception text goes to both the ByRef message and the return value.
            exMessage = ex.ToString
            Return exMessage
        Finally

            ' The DSS file is closed first, then the writer is closed before the FileStream
            ' beneath it.
            If isDSSOpen Then
                ZCLOSE(ifltab(1))
                iostat = FORTRANCLOSEFILE(iunit)
            End If

            If Not strm Is Nothing Then
                strm.Close()
            End If

            If Not strmfile Is Nothing Then
                strmfile.Close()
            End If


            If Not pProgressor Is Nothing Then
                pProgressor.Hide()
            End If

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not tsCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tsCursor)
                tsCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

    End Function

End Class
