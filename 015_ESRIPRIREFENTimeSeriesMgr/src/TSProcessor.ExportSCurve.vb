' Exports time series rows as one plain-text .RAI file per drainage-area feature, and also finds
' the earliest and latest dates and the smallest and largest values in time series tables. The
' export walks the selected features of the drainage-area layer, or all of them when nothing is
' selected. For each feature it reads the rows that match the feature's HydroID and the requested
' type, turns every time stamp into hours after a reference time, and writes them as offset/value
' lines. The date helpers either scan rows with a filter or read a TS_STEP table in the same
' workspace, and build that table when it is missing or has no rows for the type. The value
' helpers use table sorts or data statistics, and the statistics version also stores its results
' as TimeSeriesDisplay parameters in the configuration XML.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase

Imports System.Drawing.Size
Imports System.Runtime.InteropServices
Imports System.Data

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ApUtils

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Partial Public Class TSProcessor


    ''' <summary>
    ''' Returns iRowCount, the number of features walked, not the number of files written. Features
    ''' with no matching rows are still counted and still reported through ShowMsg. sMsg carries the
    ''' latest progress message and, at the end, a summary.
    ''' </summary>
    Function ExportSCurve(ByVal cApLayers As ApLayers, ByVal TargetLocation As String, ByVal TSTypeV As Integer, ByVal FD_Name As String, ByVal FD_HYDROID As String, ByRef sMsg As String, Optional ByVal iDecimalPlaces As Short = 3, Optional ByVal iHistorical As Short = 1, Optional ByVal bApplySorting As Boolean = True) As Short
        ' A failing statement is skipped and execution moves on, so a missing layer, field or
        ' unparsable date never raises to the caller. Later lines then use whatever values the
        ' variables still hold.
        On Error Resume Next

        Dim pSubcatchLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pSubcatchFC As ESRI.ArcGIS.Geodatabase.IFeatureClass 'IFeatureClass
        Dim pOutTable As ESRI.ArcGIS.Geodatabase.ITable

        Dim i As Short, iFN As Short
        Dim lngSUBID As Integer, iFLDSName As Short

        '-- for Catchment
        Dim iFNTM As Short, iFNHeq As Short, iFNTSVARID As Short
        Dim iFNVal As Short

        Dim pRowTarget As IRow, pFCursor As IFeatureCursor, pCursor As ICursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.Feature
        Dim pSS As ISelectionSet    'Selected subcatch in TOC
        Dim pFSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim iCnt As Integer
        Dim pApLayer As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim pQF As IQueryFilter, pDS As IDataset
        Dim iRowCount As Integer, pMCursor As IMouseCursor
        '--- recout.dat
        Dim FNO As Short
        Dim sVal As String
        Dim sName As String
        Dim TSHis As Object
        ' Sets the number format used for values and hour offsets, e.g. the default of 3 decimals
        ' gives "###0.000".
        Dim sFmt As String = getFmt(iDecimalPlaces)

        ' Start time in ticks, so the summary can divide the elapsed ticks by 10,000,000 to report
        ' seconds.
        Dim lngT As Long = Date.Now.Ticks
        '------------------- set selection --------------------------
        '///////////////////////////////////////////////////////////
        pApLayer = cApLayers.GetApLayerByTagName(LN_DRAINAGEAREA)
        pSubcatchLayer = pApLayer.pLayer
        pSubcatchFC = pSubcatchLayer.FeatureClass

        ' FindField returns -1 for an absent field. Of these two positions, only the HydroID index
        ' is checked before use.
        iFN = pSubcatchFC.Fields.FindField(HYDROIDFIELDNAME)
        iFLDSName = pSubcatchFC.Fields.FindField(FD_Name)

        '-- link recout.dat
        pApLayer = cApLayers.GetApLayerByTagName(LN_TSSCurveExport)
        pOutTable = pApLayer.pTable

        ' Field positions in the time series table: feature id, time stamp, type id and value.
        ' Only the feature id index is checked below.
        iFNTM = pOutTable.Fields.FindField(FD_FEATUREID)  'HydroID
        iFNHeq = pOutTable.Fields.FindField(FD_TSTIME) '"Heq(m)"
        iFNTSVARID = pOutTable.Fields.FindField(FD_TSVARID)
        iFNVal = pOutTable.Fields.FindField(FD_TSValue)

        ' Without both id fields nothing is exported and the function returns 0, the default of
        ' iRowCount.
        If (iFN >= 0) And (iFNTM >= 0) Then
            pMCursor = New MouseCursor
            ' The cursor shape is set during processing and reset with SetCursor(0) both on the
            ' early exit and at the end.
            pMCursor.SetCursor(2)

            pFSelection = pSubcatchLayer
            pSS = pFSelection.SelectionSet

            iRowCount = pSS.Count
            ' A non-empty layer selection limits the export to the selected features; otherwise
            ' the whole feature class is read and counted.
            If iRowCount > 0 Then
                pSS.Search(Nothing, False, pFCursor)
            Else
                pFCursor = pSubcatchFC.Search(Nothing, False)
                iRowCount = pSubcatchFC.FeatureCount(Nothing)
            End If
            ' Adds a trailing backslash so the folder and file name join correctly, e.g. "C:\out"
            ' becomes "C:\out\".
            TargetLocation = IIf(Right(TargetLocation, 1) = "\", TargetLocation, TargetLocation & "\")

            pDS = pOutTable
            pQF = New QueryFilter
            ' This type-only filter is used just for the check that any rows of this type exist;
            ' each feature later replaces the where clause.
            pQF.WhereClause = TSVarIDField & "=" & TSTypeV
            '--- add subcatchment index
            Dim pFI As IIndex
            Dim iTSRowCount As Integer
            ' Attribute indexes on the feature id and type id are created when missing, since
            ' every feature runs a count and a search filtered on both fields.
            pFI = pProgworkMgr.pUtils.GetFieldIndexByName(pOutTable, FD_FEATUREID)
            If pFI Is Nothing Then
                pProgworkMgr.pUtils.AddFieldIndex(pOutTable, FD_FEATUREID, "")
            End If

            pFI = pProgworkMgr.pUtils.GetFieldIndexByName(pOutTable, FD_TSVARID)
            If pFI Is Nothing Then
                pProgworkMgr.pUtils.AddFieldIndex(pOutTable, FD_TSVARID, "")  'TSVarID
            End If
            ' With no rows of this type, the method reports the filter and table, releases the
            ' feature cursor and exits. It returns 0 because the function's value was never
            ' assigned.
            iTSRowCount = pOutTable.RowCount(pQF)
            If iTSRowCount = 0 Then
                sMsg = "Filter: " & pQF.WhereClause & " returns 0 record from " & pDS.Name
                RaiseEvent ShowMsg(sMsg)
                If (IsNothing(pFCursor) = False) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                If (pMCursor Is Nothing = False) Then
                    pMCursor.SetCursor(0)
                End If
                Exit Function  '-- continue
            End If
            pFeature = pFCursor.NextFeature
            Do Until pFeature Is Nothing
                If Not pMCursor Is Nothing Then pMCursor.SetCursor(2)

                lngSUBID = pFeature.Value(iFN)
                sName = pFeature.Value(iFLDSName)

                ' Restricts rows to this feature's HydroID and the requested type.
                pQF.WhereClause = "FEATUREID=" & lngSUBID & " AND " & TSVarIDField & "=" & TSTypeV

                Dim iHisCnt As Integer 'Counter for the number of stations actually read
                iHisCnt = 0
                iHisCnt = pOutTable.RowCount(pQF)
                If iHisCnt > 0 Then
                    ' TSHis has one column per row: slot 0 holds the time text, slot 1 the
                    ' formatted value and slot 2 the hour offset. laVal holds the column order
                    ' used when writing.
                    ReDim TSHis(2, iHisCnt - 1)
                    Dim i1 As Integer = 0
                    Dim dVal As Double
                    Dim dteV As Date, dteHI As Date, dteLO As Date
                    ' Sentinel dates: the earliest starts in the far future and the latest in the
                    ' far past, so the first real date replaces them.
                    dteLO = DateValue("2200/1/1") : dteHI = DateValue("1900/1/1")
                    pCursor = pOutTable.Search(pQF, False)
                    pRowTarget = pCursor.NextRow
                    Dim laVal(iHisCnt - 1) As Integer
                    While Not pRowTarget Is Nothing
                        sVal = pRowTarget.Value(iFNHeq)
                        dVal = pRowTarget.Value(iFNVal)
                        TSHis(0, i1) = sVal
                        TSHis(1, i1) = Format(dVal, sFmt)
                        ' The time text is converted implicitly; if it cannot be parsed, the error
                        ' is skipped and dteV keeps its previous value.
                        dteV = sVal
                        ' Unsorted mode uses the first row read as the reference and keeps read
                        ' order. Example: a difference of 216,000,000,000 divided by 10^7 gives
                        ' 21,600 seconds, which is 6 hours, written as "6.000".
                        If (Not bApplySorting) Then
                            If i1 = 0 Then
                                dteLO = dteV
                            End If
                            dVal = ApConfigBasic.DateCompare(dteV, dteLO)
                            dVal = dVal / 10 ^ 7   '-- to make in seconds
                            TSHis(2, i1) = Format(dVal / 3600, sFmt)
                            laVal(i1) = i1
                        Else

                            ' Sorted mode only tracks the earliest time here; offsets are computed
                            ' after the loop, once the earliest time is known.
                            If ApConfigBasic.DateCompare(dteLO, dteV) > 0 Then dteLO = dteV
                            If ApConfigBasic.DateCompare(dteHI, dteV) < 0 Then dteHI = dteV
                        End If
                        pRowTarget = pCursor.NextRow
                        i1 = i1 + 1
                    End While
                    If (IsNothing(pCursor) = False) Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                    ' Second pass: offsets are computed from the earliest time, and daVal holds
                    ' the numeric hours passed to SortByValue together with laVal. The write loop
                    ' then reads columns through laVal.
                    If bApplySorting Then
                        Dim daVal(iHisCnt - 1) As Double
                        For i1 = 0 To iHisCnt - 1
                            dteV = CDate(TSHis(0, i1))
                            dVal = ApConfigBasic.DateCompare(dteV, dteLO)
                            dVal = dVal / 10 ^ 7   '-- to make in seconds
                            TSHis(2, i1) = Format(dVal / 3600, sFmt)
                            daVal(i1) = dVal / 3600
                        Next i1
                        ApConfigBasic.SortByValue(daVal, laVal, iHisCnt, 1)
                    End If
                    Dim iOutN As Short
                    ' Output layout: line one holds the row count and the historical flag; line
                    ' two holds the reference time as year month day hour minute; then one "hours
                    ' value" line per row. OpenMode.Output overwrites an existing file, so two
                    ' features with the same name leave only the later file.
                    iOutN = FreeFile()
                    FileOpen(iOutN, TargetLocation & sName & ".RAI", OpenMode.Output)
                    PrintLine(iOutN, iHisCnt & " " & iHistorical)
                    PrintLine(iOutN, Year(dteLO) & " " & Month(dteLO) & " " & Microsoft.VisualBasic.DateAndTime.Day(dteLO) & " " _
                              & Hour(dteLO) & " " & Microsoft.VisualBasic.DateAndTime.Minute(dteLO))
                    For i1 = 0 To iHisCnt - 1
                        PrintLine(iOutN, TSHis(2, laVal(i1)) & " " & TSHis(1, laVal(i1)))
                    Next

                    FileClose(iOutN)

                End If


                ' Runs for each feature, including those without rows, which report TSCNT=0.
                iCnt = iCnt + 1
                sMsg = "Process " & iCnt & " of " & iRowCount & ". " & "Feature: " & "HydroID=" & lngSUBID & " Name=" & sName & " TSCNT=" & iHisCnt
                RaiseEvent ShowMsg(sMsg)

                pFeature = pFCursor.NextFeature
            Loop
            If (IsNothing(pFCursor) = False) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            ' "Number of exported files" reports iRowCount, which also counts features that
            ' produced no file.
            sMsg = "Export SCurve to RAI successfully completed." & vbCrLf
            sMsg = sMsg & vbCrLf & "Target Location: " & TargetLocation
            sMsg = sMsg & vbCrLf & "Number of exported files: " & iRowCount
            sMsg = sMsg & vbCrLf & "Processing Time: " & ApConfigBasic.GetDSMsg(lngT, -1, 10000000, "0.0", "s")
        End If
        If (pMCursor Is Nothing = False) Then
            pMCursor.SetCursor(0)
        End If
        Return iRowCount
    End Function

    ''' <summary>
    ''' Maps 1 to 12 decimals to "###0." followed by that many zeros, e.g. 2 gives "###0.00", which
    ''' formats 3.14159 as "3.14". Any other value, including 0 or a negative number, falls back to
    ''' three decimals.
    ''' </summary>
    Function getFmt(ByVal intDec As Short) As String
        If intDec > 0 Then
            Select Case intDec
                Case 1
                    Return "###0.0"
                Case 2
                    Return "###0.00"
                Case 3
                    Return "###0.000"
                Case 4
                    Return "###0.0000"
                Case 5
                    Return "###0.00000"
                Case 6
                    Return "###0.000000"
                Case 7
                    Return "###0.0000000"
                Case 8
                    Return "###0.00000000"
                Case 9
                    Return "###0.000000000"
                Case 10
                    Return "###0.0000000000"
                Case 11
                    Return "###0.00000000000"
                Case 12
                    Return "###0.000000000000"
            End Select
        End If
        Return "###0.000"
    End Function


    ''' <summary>
    ''' Scans the rows that match pQF and writes the date range to the ByRef outputs. It returns -1
    ''' in each path. When no rows match or the field is not found, the outputs are left unchanged.
    ''' </summary>
    Function GetMaxMinDates(ByVal pTable As ITable, ByVal pQF As IQueryFilter, _
            ByRef oMaxDate As Date, _
             ByRef oMinDate As Date, Optional ByVal CompareDates As Boolean = True) As Short
        Dim iRCnt As Double
        Dim iSkip As Double
        iRCnt = pTable.RowCount(pQF)
        ' Used only when CompareDates is False. Rows whose index is above count-5 overwrite the
        ' maximum, so the last row read wins, e.g. with 10 rows, rows 6 to 9 assign and row 9
        ' remains.
        iSkip = iRCnt - 5
        Dim pCursor As ICursor
        Dim pRowTarget As IRow

        Dim dMaxValue As Double
        Dim dMinValue As Double
        If iRCnt > 0 Then

            Dim iFNTM As Short
            iFNTM = pTable.Fields.FindField(FD_TSTIME)

            If iFNTM > 0 Then
                Dim iR As Integer
                oMinDate = DateValue("2200/1/1")
                oMaxDate = DateValue("1900/1/1")
                pCursor = pTable.Search(pQF, False)

                pRowTarget = pCursor.NextRow
                Dim dteV As Date
                While Not pRowTarget Is Nothing
                    ' The field value goes through CStr and is then converted implicitly to Date.
                    dteV = CStr(pRowTarget.Value(iFNTM))

                    ' With CompareDates, the true extremes are found by comparison; otherwise,
                    ' cursor order is trusted, taking the first row as the minimum and the last as
                    ' the maximum.
                    If CompareDates Then
                        If ApConfigBasic.DateCompare(oMinDate, dteV) > 0 Then
                            oMinDate = dteV
                        End If
                        If ApConfigBasic.DateCompare(oMaxDate, dteV) < 0 Then
                            oMaxDate = dteV
                        End If
                    Else
                        If iR = 0 Then
                            oMinDate = dteV
                        End If
                        If iR > iSkip Then
                            oMaxDate = dteV
                        End If
                    End If

                    iR = iR + 1
                    pRowTarget = pCursor.NextRow()
                End While
                If (IsNothing(pCursor) = False) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Sorts the filtered rows ascending and takes the first row as MinValue, then sorts descending
    ''' and takes the first row as MaxValue. Both sorts use the same filter, and the field index
    ''' from the first sort is reused in the second.
    ''' </summary>
    Function GetMaxMinValues(ByVal pTable As ITable, ByVal FieldName As String, _
        ByRef MaxValue As String, _
               ByRef MinValue As String, Optional ByVal sWhere As String = "") As Short

        Dim pTableSort As ITableSort
        pTableSort = New TableSort
        Dim pQF As IQueryFilter 'IQueryFilterDefinition
        Dim pCursor As ICursor
        Dim pRowPrev As IRow
        Dim FieldIndex As Short
        Try
            If sWhere <> "" Then
                pQF = New QueryFilter
                pQF.WhereClause = sWhere
            Else
                ' A Nothing filter makes the sort cover the whole table.
                pQF = Nothing
            End If

            pTableSort.Fields = FieldName
            pTableSort.Ascending(FieldName) = True
            pTableSort.QueryFilter = pQF
            pTableSort.Table = pTable
            pTableSort.Sort(Nothing)

            pCursor = pTableSort.Rows

            'Next row to get values of the first row
            pRowPrev = pCursor.NextRow
            ' No matching rows: both outputs become empty strings, and the Finally block still
            ' releases the cursor.
            If pRowPrev Is Nothing Then
                MinValue = "" : MaxValue = ""
                Exit Function
            End If
            FieldIndex = pRowPrev.Fields.FindField(FieldName)

            'Set the return value
            If Not pRowPrev Is Nothing Then MinValue = pRowPrev.Value(FieldIndex)

            ' Released and cleared before the second sort, so the Finally block only releases the
            ' second cursor.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing

            pTableSort = New TableSort
            pTableSort.Fields = FieldName
            pTableSort.Ascending(FieldName) = False
            pTableSort.QueryFilter = pQF
            pTableSort.Table = pTable
            pTableSort.Sort(Nothing)

            pCursor = pTableSort.Rows

            'Next row to get values of the first row
            pRowPrev = pCursor.NextRow

            'Set the return value
            If Not pRowPrev Is Nothing Then MaxValue = pRowPrev.Value(FieldIndex)


            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing

            Return True
        Catch e As Exception
            ' Any exception makes the result False and is written to the log instead of
            ' propagating.
            GetMaxMinValues = False
            'write error message to log
            ApConfigBasic.write2Log("GetMaxMinValues,-4572 " + e.ToString, False)
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reads the date range for one type from the TS_STEP table in pTable's workspace rather than
    ''' from pTable itself. If that table is absent, or has no rows for the type,
    ''' CreateTSTimeStepTBL builds it from pTable first. Returns False when no step table is
    ''' available or it still has no rows for the type.
    ''' </summary>
    Function GetMaxMinDatesQ(ByVal pTable As ITable, ByVal FieldName As String, _
                            ByRef DateMax As Date, ByRef DateMin As Date, _
                             ByVal iTSTypeID As Integer, Optional ByVal sWhere As String = "") As Boolean
        Dim pQF As IQueryFilter 'IQueryFilterDefinition
        pQF = New QueryFilter
        pQF.WhereClause = FD_TSVARID & "=" & iTSTypeID
        Dim bRet As Boolean
        Dim iFNTM As Short
        bRet = True

        Dim pDS As IDataset = pTable
        Dim pMStepTable As ITable
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace

        If Not pDS Is Nothing Then
            pWorkspace = pDS.Workspace
            '-- if not exist, create one
            pMStepTable = pProgworkMgr.pUtils.OpenTable(pWorkspace, "TS_STEP", "")
            If pMStepTable Is Nothing Then
                pMStepTable = Me.CreateTSTimeStepTBL(pWorkspace, pTable, Me.pProgworkMgr, iTSTypeID, "TS_STEP", True)
            Else
                If pMStepTable.RowCount(pQF) = 0 Then
                    pMStepTable = Me.CreateTSTimeStepTBL(pWorkspace, pTable, Me.pProgworkMgr, iTSTypeID, "TS_STEP", True)
                End If
            End If
        End If

        Dim pCursor As ICursor
        Dim pRowTarget As IRow
        If Not pMStepTable Is Nothing Then
            '-- use unique time step table
            If pMStepTable.RowCount(pQF) <= 0 Then Return False

            Dim iR As Integer
            Dim dteV As Date
            iR = 0
            iFNTM = pMStepTable.Fields.FindField(FD_TSTIME)
            pCursor = pMStepTable.Search(pQF, False)

            pRowTarget = pCursor.NextRow
            Dim sVal As Object, sVal1 As String
            Dim sMinDate As String = ""

            Dim sMaxDate As String
            While Not pRowTarget Is Nothing
                ' Rows whose text does not parse as a date are skipped, and iR still advances.
                sVal = "" & pRowTarget.Value(iFNTM)
                sVal1 = sVal
                If (Date.TryParse(sVal1, dteV)) Then
                    ' The first parsable row seeds both extremes. The empty-string checks cover
                    ' the case where earlier rows failed to parse and iR is already above 0.
                    If (iR = 0) Or (sMinDate = "") Then
                        sMinDate = sVal1
                        DateMin = dteV
                    Else
                        If ApConfigBasic.DateCompare(DateMin, dteV) > 0 Then
                            DateMin = dteV
                        End If
                    End If
                    If (iR = 0) Or (sMaxDate = "") Then
                        sMaxDate = sVal1
                        Date.TryParse(sMaxDate, DateMax)
                    Else
                        If ApConfigBasic.DateCompare(DateMax, dteV) < 0 Then
                            DateMax = dteV
                        End If
                    End If
                End If
                iR = iR + 1
                pRowTarget = pCursor.NextRow()
            End While
            If (IsNothing(pCursor) = False) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        Else
            bRet = False
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Computes the maximum and minimum of the value field over rows of one type with
    ''' IDataStatistics, and stores them as MaxValue&lt;id&gt; and MinValue&lt;id&gt; under
    ''' TimeSeriesDisplay. Returns True also when no rows match, leaving dMax and dMin unchanged; on
    ''' an exception it shows a message box and returns False.
    ''' </summary>
    Function getMaxMinValuesGDB(ByVal pWorkspace As IWorkspace, _
    ByVal pTable As ITable, ByVal pProgMgr As ApProgworkMgr, _
        ByVal TSTypeID As Integer, ByRef dMax As Double, ByRef dMin As Double) As Boolean
        Dim pQF As IQueryFilter 'IQueryFilterDefinition
        Dim pCursor As ICursor
        Try
            pQF = New QueryFilter
            pQF.WhereClause = FD_TSVARID & "=" & TSTypeID
            '-- use unique time step table
            If pTable.RowCount(pQF) > 0 Then


                '/////////////////////////////////////////////////////////////////////////
                pCursor = pTable.Search(pQF, False)

                Dim pDStats As IDataStatistics = New DataStatisticsClass

                pDStats.Field = FD_TSValue
                pDStats.Cursor = pCursor
                ShowMsg_Renamed("Getting Unique Max/Min TSValue, TSTYPEID=" & TSTypeID)
                ' Lets the UI show the message before the statistics run.
                System.Windows.Forms.Application.DoEvents()
                dMax = pDStats.Statistics.Maximum
                dMin = pDStats.Statistics.Minimum

                If dMax > -3.40282346638529E+30 Then
                    ' When SetFunctionParam returns False, a new element such as MaxValue5,
                    ' holding dMax as text, is appended under the TimeSeriesDisplay node, provided
                    ' that node is found.
                    If Not pProgMgr.SetFunctionParam(ApConfig.ConfigNodeName(""), "TimeSeriesDisplay", "MaxValue" & TSTypeID, dMax, "") Then
                        Dim pFunctionNode As Xml.XmlNode = pProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "TimeSeriesDisplay", "")
                        If Not pFunctionNode Is Nothing Then
                            Dim pEle As Xml.XmlElement = pProgMgr.XMLMgr.XMLDoc.CreateElement("MaxValue" & TSTypeID)
                            If Not pEle Is Nothing Then
                                Dim pNode As Xml.XmlNode
                                pNode = pEle
                                pNode.InnerText = dMax
                                pFunctionNode.AppendChild(pNode)
                            End If
                        End If
                    End If

                End If
                If dMin < 3.40282346638529E+30 Then
                    ' Same fallback for the minimum, creating an element such as MinValue5.
                    If Not pProgMgr.SetFunctionParam(ApConfig.ConfigNodeName(""), "TimeSeriesDisplay", "MinValue" & TSTypeID, dMin, "") Then
                        Dim pFunctionNode As Xml.XmlNode = pProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "TimeSeriesDisplay", "")
                        If Not pFunctionNode Is Nothing Then
                            Dim pEle As Xml.XmlElement = pProgMgr.XMLMgr.XMLDoc.CreateElement("MinValue" & TSTypeID)
                            If Not pEle Is Nothing Then
                                Dim pNode As Xml.XmlNode
                                pNode = pEle
                                pNode.InnerText = dMin
                                pFunctionNode.AppendChild(pNode)
                            End If
                        End If
                    End If
                End If
                ShowMsg_Renamed("Getting Unique Time Steps... " & "TS MaxValue=" & dMax & ", MinValue=" & dMin)


                '/////////////////////////////////////////////////////////////////////////
            End If
            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            getMaxMinValuesGDB = False
        Finally
            ' Releases the filter and cursor whether or not an exception occurred.
            If (IsNothing(pQF) = False) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQF)
                pQF = Nothing
            End If
            If (IsNothing(pCursor) = False) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function


End Class
End Namespace
