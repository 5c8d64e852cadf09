' Imports hydrologic time series from a DSS file into a geodatabase time series table, and
' converts an SDF file to XML through an external converter. The DSS import first checks the time
' series feature layer. It then loads the variable definition and time series tables through
' ApLayers tags, opens the DSS file, builds its catalog and reads the catalogued path names. For
' each path, the B part is matched to a selected feature's name and the C part to the DSS code
' mapped from the requested variable. The path's values are read, values of -901 and -902 are
' dropped, older rows for the same feature, variable and date span are deleted, and new rows are
' inserted. Both functions report errors as returned strings instead of throwing.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.geoanalyst
Imports ESRI.ArcGIS.spatialanalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro.StreamNrwk
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApHydro.LayerStackProcessing
Imports SDF2XML
Imports ESRI.PRIREFEN.ApHydro.Table
Imports ESRI.PRIREFEN.ApHydro.TimeSeries
Imports ESRI.PRIREFEN.ApHydro.TimeSeriesClass
Imports ESRI.PRIREFEN.ApHydro.LayerStackIO


Partial Public Class ArcHydroOp

#Region "Import from DSS"
    ''' <summary>
    ''' Returns a summary string on success or an error text otherwise, and the early validation
    ''' exits also leave that text in exMessage. tsTypeID is the HydroID of a row in the variable
    ''' definition table. cPartHash maps upper-cased variable names to DSS C parts.
    ''' </summary>
    Public Shared Overloads Function ImportFromDSS(ByVal apLayers As ApLayers, ByVal dssFileFullName As String, ByVal tsTypeID As Long, ByVal cPartHash As Hashtable, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim gpUtils As IGPUtilities2
        Dim pFeCursor As IFeatureCursor = Nothing
        Dim pCursor As ICursor = Nothing

        Dim pStepProg As IStepProgressor
        Dim varCursor As ICursor = Nothing
        Dim dssFileIsOpen As Boolean
        Dim totalFeature As Long
        Dim pSS As ISelectionSet = Nothing
        Dim hasSelection As Boolean
        Dim numTimeSeries As Long
        Dim pathNames() As String
        Dim ind As Integer
        Dim j As Long
        Dim pathName, bPartStr, dPartStr, ePartStr, cPartStr, unit, varName, varCPart, dataType As String
        Dim gType, tStep, numValues As Long
        Dim featureCount As Long

        Dim flowArray() As Single
        Dim type105 As Boolean

        'DSS Declarations
        Dim numObservations, obsCount As Long
        ' Handed to OpenDSSFile, after which element 1 is passed to every later DSS call (ZDTYPE,
        ' ZRRTS, ZCLOSE).
        Dim idUser(600) As Integer 'DSS: user array
        Dim numPathNames As Long = 10
        Dim iStatus As Integer = 0


        Dim inputLayer As ApLayer
        Dim tsLayer As IFeatureLayer
        Dim tsFClass As IFeatureClass
        Dim nameField As ApField
        Dim hydroIDField As ApField
        Dim nameFieldIndStr As String
        Dim hydroIDFieldInd As Integer
        Dim qFilter As IQueryFilter
        Dim varTable As ITable
        Dim varFIDField As ApField
        Dim varCodeField As ApField
        Dim tsDefLayer As ApLayer
        Dim tsTable As ITable
        Dim sFIDField As ApField
        Dim varField As ApField
        Dim dateField As ApField
        Dim dateNumField As ApField
        Dim valueField As ApField
        Dim varRow As IRow
        Dim varCode As Object
        Dim sFeature As IFeature
        Dim sFID As Long
        Dim flowBuffer As Single

        Dim startDate, startTimeStr, tempStr, timeStr As String
        Dim dateString As String

        Dim startTime As Date
        Dim endTime As Date
        Dim startNum As Double
        Dim endNum As Double

        Dim count As Long
        Dim cnt As Long
        Dim jDay2 As Long
        Dim qFilter1 As IQueryFilter

        Try
            gpUtils = New GPUtilities()
            dssFileIsOpen = False

            'Load the Layers
            inputLayer = apLayers.GetApLayerByTagName("TSLAYER")
            tsLayer = CType(inputLayer.pLayer, IFeatureLayer)
            tsFClass = tsLayer.FeatureClass
            ' Refreshes the ApField indexes against the feature class so the .index values read
            ' below match current field positions.
            inputLayer.Fields.UpdateFieldsIndex(tsFClass)

            nameField = inputLayer.Fields.GetApFieldByTagName("NAME")
            ' Held as text and converted back before the comparison below, where a value above -1
            ' means the NAME field was found.
            nameFieldIndStr = CType(nameField.index, String)
            hydroIDField = inputLayer.Fields.GetApFieldByTagName("HYDROID")
            hydroIDFieldInd = hydroIDField.index

            'Check HydroID Null
            qFilter = New QueryFilterClass
            ' Any null HydroID stops the import, because HydroID becomes the FEATUREID of each
            ' inserted row.
            qFilter.WhereClause = hydroIDField.Name & " Is Null"
            If tsFClass.FeatureCount(qFilter) > 0 Then
                exMessage = "Null value found for HydroID in " & inputLayer.Name
                Return exMessage
            End If
            'Check Name Null
            If CType(nameFieldIndStr, Double) > -1 Then
                qFilter = New QueryFilterClass
                qFilter.WhereClause = nameField.Name & " Is Null"
                If tsFClass.FeatureCount(qFilter) > 0 Then
                    exMessage = "Null value found for Name in " & inputLayer.Name
                    Return exMessage
                End If
            Else
                'if name field does not exist use HydroID in Name Field Index Str
                nameField = hydroIDField
                ' Without a NAME field, DSS B parts are matched against HydroID values instead.
                nameFieldIndStr = CType(hydroIDFieldInd, String)
            End If

            'Load VariableDefinition and TsTable
            Dim tsTypeLayer As ApLayer = apLayers.GetApLayerByTagName("VariableDefinition")
            varTable = tsTypeLayer.pTable
            tsTypeLayer.Fields.UpdateFieldsIndex(varTable)
            varFIDField = tsTypeLayer.Fields.GetApFieldByTagName("HYDROID")
            varCodeField = tsTypeLayer.Fields.GetApFieldByTagName("VARNAME")

            tsDefLayer = apLayers.GetApLayerByTagName("TSTABLE")
            tsTable = tsDefLayer.pTable
            tsDefLayer.Fields.UpdateFieldsIndex(tsTable)
            sFIDField = tsDefLayer.Fields.GetApFieldByTagName("FEATUREID")
            varField = tsDefLayer.Fields.GetApFieldByTagName("VARID")
            dateField = tsDefLayer.Fields.GetApFieldByTagName("TSTIME")
            dateNumField = tsDefLayer.Fields.GetApFieldByTagName("TSTIME_DBL")
            valueField = tsDefLayer.Fields.GetApFieldByTagName("TSVALUE")

            ' Indexes the fields that the per-path delete filter and inserts work on.
            GDBHelper.AddFieldIndex(tsTable, sFIDField.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTable, varField.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTable, dateField.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTable, dateNumField.Name, exMessage)

            'Compute Date
            qFilter = New QueryFilterClass
            ' Rows lacking the numeric date would escape the TSTIME_DBL range delete below, so
            ' they are filled from TSTIME first.
            qFilter.WhereClause = dateNumField.Name & " Is Null"
            If tsTable.RowCount(qFilter) > 0 Then
                GDBHelper.CalculateFieldGP(tsDefLayer, "TSTIME_DBL", "TSTIME", exMessage)
            End If


            'set up stepProgressor:
            Try
                ' The progressor is optional, so a failed cast leaves pStepProg Nothing and each
                ' later use checks for that.
                If Not (trackcancel Is Nothing) Then
                    pStepProg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try


            'Get the selected features
            If GDBHelper.GetLayerSelection(tsLayer, pFeCursor, totalFeature, exMessage, pSS, hasSelection) <> "" Then
                exMessage = "Could not get the selection set for " & inputLayer.Name & ",Operation cancelled!"
                Return exMessage
            End If


            If Not (messages Is Nothing) Then
                messages.AddMessage("Opening DSS")
            End If

            'Open DSS File
            dssFileIsOpen = OpenDSSFile(dssFileFullName, idUser, exMessage, iStatus, numPathNames)
            If exMessage <> "" Then
                Return exMessage
            End If

            'Create or Open Catalog File 
            GenerateDSSCatalog(dssFileFullName, idUser, exMessage)
            If exMessage <> "" Then
                Return exMessage
            End If
            'Load path names from DSS catalog
            PathNamesInDSSCatalog(Microsoft.VisualBasic.Left(dssFileFullName, Len(dssFileFullName) - 3) & "dsc", numTimeSeries, pathNames, exMessage)
            If exMessage <> "" Then
                Return exMessage
            End If

            'Get the DSS C-Part for the TSTypeID
            qFilter = New QueryFilterClass()
            qFilter.WhereClause = varFIDField.Name & " = " & tsTypeID
            varCursor = varTable.Search(qFilter, False)
            varRow = varCursor.NextRow
            If varRow Is Nothing Then
                exMessage = "The variable " & tsTypeID & " is not defined in the Variable Definition table."
                Return exMessage
            End If

            ' Upper-cases the variable name to match the hash keys. For example, a VARNAME of flow
            ' looks up FLOW to find its DSS C part.
            If Not (varRow Is Nothing) Then
                varCode = varRow.Value(varCodeField.index)
                If Not (varCode Is Nothing) Then
                    varName = varCode.ToString().ToUpper
                    If cPartHash.ContainsKey(varName) Then
                        varCPart = cPartHash(varName)
                    End If
                End If
            End If

            ' A missing or empty mapping stops the import before any edit session starts.
            If varCPart = "" Then
                exMessage = "The variable " & varName & " does not have a mapping for DSS C-Part in the configuration XML!"
                Return exMessage
            End If

            If Not (messages Is Nothing) Then
                messages.AddMessage("Importing time series from DSS....")
            End If
            ' Edits to the time series table run inside this session, which is closed with False
            ' on success and with True in the Catch block.
            gpUtils.SetupEditSession(CType(tsTable, IClass))

            For ind = 0 To numTimeSeries - 1
                Dim timeArray As ArrayList = New ArrayList
                Dim flowArrayPr As ArrayList = New ArrayList
                type105 = False

                pathName = pathNames(ind)
                ' ExtractPathPart returning True is treated as failure, which aborts the whole
                ' import instead of skipping the path.
                If ExtractPathPart(pathName, "B", bPartStr) Then
                    exMessage = "Could not extract DSS B Part"
                    Return exMessage
                End If
                bPartStr = Trim(bPartStr)

                qFilter = New QueryFilterClass
                Dim fld As IField = tsFClass.Fields.Field(tsFClass.FindField(nameField.Name))
                Dim txt As String = ""
                If fld.Type = esriFieldType.esriFieldTypeString Then txt = "'"
                ' Text fields are quoted with apostrophes doubled, so a B part of O'NEIL gives
                ' NAME = 'O''NEIL'. Numeric fields are compared unquoted.
                qFilter.WhereClause = nameField.Name & " = " & txt & bPartStr.Replace("'", "''") & txt


                ' Searches only within the layer selection, and only the first match is used, so
                ' duplicate names tie a path to one feature.
                pSS.Search(qFilter, False, pFeCursor)
                sFeature = pFeCursor.NextFeature

                If Not (sFeature Is Nothing) Then
                    featureCount += 1
                    sFID = sFeature.Value(hydroIDFieldInd)
                    ' The buffered insert cursor is created once, on the first matched feature,
                    ' and reused for all later paths.
                    If pCursor Is Nothing Then pCursor = tsTable.Insert(True)

                    ' part C (Variable Code)
                    If ExtractPathPart(pathName, "C", cPartStr) Then
                        exMessage = "Could not extract DSS C Part"
                        Return exMessage
                    End If
                    cPartStr = Trim(cPartStr)
                    ' Paths for other variables are skipped, and the comparison ignores case.
                    If StrComp(cPartStr, varCPart, vbTextCompare) = 0 Then

                        ' part D (date)
                        If ExtractPathPart(pathName, "D", dPartStr) Then
                            exMessage = "Could not extract DSS D Part"
                            Return exMessage
                        End If
                        dPartStr = Trim(dPartStr)

                        ' part E (timeStep)
                        If ExtractPathPart(pathName, "E", ePartStr) Then
                            exMessage = "Could not extract DSS E Part"
                            Return exMessage
                        End If
                        ePartStr = Trim(ePartStr)

                        'GetPathHeaderInfo
                        startDate = Trim(dPartStr)
                        tempStr = startDate
                        ' Reading starts at time 0000 of the D part date.
                        startTimeStr = "0000"
                        timeStr = startTimeStr

                        dateString = DSStoDateTime(Trim(tempStr), Trim(timeStr))
                        ' ZDTYPE reports the value count and a type code. Only records with codes
                        ' 100 or 105 are read, and all others are skipped.
                        Call ZDTYPE(idUser(1), pathName, Len(pathName), numValues, tStep, dataType, Len(dataType), gType)
                        numObservations = numValues
                        ' ReDim gives indices 0 to numObservations, and ZRRTS is handed
                        ' flowArray(1), so values fill from index 1. For example, 24 values use
                        ' slots 1 to 24 and slot 0 stays unused.
                        ReDim flowArray(numObservations)

                        Select Case gType
                            Case 100
                                type105 = True
                            Case 105
                                type105 = True
                        End Select

                        If type105 = True Then
                            Dim jDay1 As Long

                            ' Reads numObservations values for this path, starting at startDate
                            ' and startTimeStr, into flowArray.
                            Call ZRRTS(idUser(1), pathName, Len(pathName), startDate, Len(startDate), startTimeStr, Len(startTimeStr), numObservations, flowArray(1), unit, Len(unit), dataType, Len(dataType), jDay1, iStatus)

                            Dim tsCount As Long = 0
                            tempStr = startDate
                            timeStr = startTimeStr
                            jDay2 = 0
                            'Compute Start and End Date

                            For obsCount = 1 To numObservations
                                flowBuffer = flowArray(obsCount)
                                dateString = DSStoDateTime(tempStr, timeStr)

                                ' jDay2 counts only kept values. The first kept date sets
                                ' startNum, and each later kept date moves endNum, so the pair
                                ' spans the values actually written.
                                If flowBuffer <> -901 And flowBuffer <> -902 Then
                                    jDay2 = jDay2 + 1
                                    timeArray.Add(CDate(dateString))
                                    flowArrayPr.Add(flowBuffer)

                                    If jDay2 = 1 Then
                                        startTime = CDate(dateString)
                                        startNum = startTime.ToOADate
                                        endNum = startNum
                                    Else
                                        endTime = CDate(dateString)
                                        endNum = endTime.ToOADate
                                    End If
                                End If

                                AddDSSTime(tempStr, timeStr, 1, ePartStr)
                            Next

                            ' Rounded to ten places like the TSTIME_DBL values written below, so
                            ' existing rows at the range ends compare equal.
                            startNum = Math.Round(startNum, 10)
                            endNum = Math.Round(endNum, 10)

                            qFilter1 = New QueryFilterClass
                            qFilter1.WhereClause = sFIDField.Name & " = " & sFID & " AND " & varField.Name & " = " & tsTypeID & " AND " & dateNumField.Name & " >= " & startNum.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND " & dateNumField.Name & " <= " & endNum.ToString(System.Globalization.CultureInfo.InvariantCulture)

                            ' Existing rows for this feature, variable and date span are removed
                            ' first, so re-importing a path replaces values instead of duplicating
                            ' them. Nothing is deleted when every value was skipped.
                            If jDay2 > 0 Then tsTable.DeleteSearchedRows(qFilter1)


                            If numObservations > 1 Then
                                ' The progressor is reset per path and hidden at the end of each
                                ' path iteration.
                                If Not (pStepProg Is Nothing) Then
                                    pStepProg.MinRange = 0
                                    pStepProg.MaxRange = numObservations * 2
                                    pStepProg.StepValue = 1
                                    pStepProg.Message = "Importing time series for path..." & pathName
                                    pStepProg.Position = 0
                                    pStepProg.Show()
                                End If


                            End If

                            ' Each kept value becomes one row keyed by the feature's HydroID, the
                            ' variable ID and the date, with the date written both as a date and
                            ' as a rounded OLE number.
                            For j = 0 To timeArray.Count - 1
                                Dim tDate As Date = timeArray(j)
                                flowBuffer = flowArrayPr(j)

                                count = count + 1
                                tsCount = tsCount + 1

                                Dim pRowBuf As IRowBuffer = tsTable.CreateRowBuffer()

                                pRowBuf.Value(sFIDField.index) = sFID
                                pRowBuf.Value(varField.index) = tsTypeID
                                pRowBuf.Value(dateField.index) = tDate
                                pRowBuf.Value(dateNumField.index) = Math.Round(tDate.ToOADate, 10)
                                pRowBuf.Value(valueField.index) = flowBuffer

                                pCursor.InsertRow(pRowBuf)
                                pCursor.Flush()

                                cnt = cnt + 1
                                If cnt = 1000 Then
                                    pCursor.Flush()
                                    cnt = 0
                                End If

                                If Not (pStepProg Is Nothing) Then pStepProg.Step()
                            Next
                        End If
                    End If
                End If

                ' Released each pass because pSS.Search hands a new cursor back into the same
                ' variable for the next path.
                If Not (pFeCursor Is Nothing) Then
                    Marshal.ReleaseComObject(pFeCursor)
                    pFeCursor = Nothing
                End If

                If Not (pStepProg Is Nothing) Then
                    pStepProg.Hide()
                End If
            Next


            ' Any rows still buffered in the insert cursor are written before the edit session is
            ' closed.
            If Not (pCursor Is Nothing) Then
                pCursor.Flush()
            End If
            gpUtils.CleanupEditSession(False)

            'Close Dss File
            Call ZCLOSE(idUser(1))
            iStatus = FORTRANCLOSEFILE(numPathNames)
            dssFileIsOpen = False
            ' count totals the rows inserted across all paths. featureCount counts paths whose B
            ' part matched a feature, whatever their C part, so a feature matched by several paths
            ' is counted more than once.
            Return count & " records imported to " & featureCount & " features from DSS File " & dssFileFullName & "!"

        Catch ex As Exception
            ' Any exception ends the edit session with True and returns the full exception text
            ' instead of throwing.
            gpUtils.CleanupEditSession(True)
            Return ex.ToString
        Finally
            ' Runs on every exit, including the early Returns. It closes the DSS file if it is
            ' still open and releases the COM cursors.
            If dssFileIsOpen Then
                Call ZCLOSE(idUser(1))
                iStatus = FORTRANCLOSEFILE(numPathNames)
            End If
            If Not pStepProg Is Nothing Then pStepProg.Hide()
            If Not (pFeCursor Is Nothing) Then
                Marshal.ReleaseComObject(pFeCursor)
                pFeCursor = Nothing
            End If

            If Not (varCursor Is Nothing) Then
                Marshal.ReleaseComObject(varCursor)
                varCursor = Nothing
            End If

            If Not (pCursor Is Nothing) Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function
#End Region

#Region "SDF to XML"
    ''' <summary>
    ''' Converts sdfFileName into xmlFileName with clsSDF2XML. Success and failure both return text,
    ''' and on failure exMessage also holds the exception message.
    ''' </summary>
    Public Shared Overloads Function RunSDFToXML(ByVal sdfFileName As String, ByVal xmlFileName As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim sdfConverter As clsSDF2XML

        Try
            sdfConverter = New clsSDF2XML 'instantiate it
            sdfConverter.SetSDF = sdfFileName
            sdfConverter.SetXML = xmlFileName

            ' Progress and error lines go to messages only when a message sink is supplied.
            If Not (messages Is Nothing) Then messages.AddMessage("Converting SDF to XML...")

            sdfConverter.ConvertSDF2XML(2)

            If Not (messages Is Nothing) Then messages.AddMessage("SDF successfully converted " & xmlFileName)
            Return "SDF is successfully converted to XML file " & xmlFileName

        Catch ex As Exception
            ' Only the message text is kept here, unlike the DSS import, which returns the full
            ' exception text.
            exMessage = ex.Message
            If Not (messages Is Nothing) Then
                messages.AddMessage("Error occured during SDF to XML conversion")
                messages.AddMessage(exMessage)
            End If
            Return exMessage
        Finally
            If Not (sdfConverter Is Nothing) Then
                sdfConverter = Nothing
            End If
        End Try
    End Function
#End Region

End Class
