' Builds trace report tables from the features a trace selected and stores every table back into
' the caller's hashtable. The linear reference layer comes first: its selected features become
' pipe-delimited rows, and their reach codes are collected. That list then filters the related
' layers, read through OLE DB, and an optional uploaded dBASE or Access table, using reach-code
' and measure conditions. Last come the other map layers that have selected feature ids. The reach
' code list must be filled before the later phases. The phases share working variables (lFields,
' sb, htFieldIndex, sSubSet, lIndex) and reset them between passes.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices

Partial Public Class ExtractParams
#Region "Build Trace Report"
    ''' <summary>
    ''' Fills htParams in place and returns that same object. Inputs come from htParams: the linear
    ''' reference layer, a layer-name-to-feature-class map, per-layer arrays of selected object ids,
    ''' the start reach code and measure, and the network name. Each output table is a string array:
    ''' slot 0 holds the pipe-joined field names, and slots 1 to n hold pipe-joined row values.
    ''' sRelatedLayers is a comma-separated list of related layer names. sUploadedLayer has the form
    ''' "tables|filepath". intDir picks the measure comparison.
    ''' </summary>
    Public Shared Function BuildTraceReport(
                                    ByVal pMap As IMap,
                                    ByVal sLayers As String,
                                    ByVal intDir As Integer,
                                    ByVal htParams As Hashtable,
                                    Optional ByVal sRelatedLayers As String = "",
                                    Optional ByVal sUploadedLayer As String = "",
                                    Optional ByVal pFeatureWorkspace As IFeatureWorkspace = Nothing,
                                    Optional ByRef exmessage As String = "",
                                    Optional ByRef messages As IGPMessages = Nothing
                                    ) As Hashtable
        '*****************************************************************************
        'BuildTraceReport
        'Build report for trace downstream and upstream
        'htParams Keys: RETURNMSG - Returns the error message
        '                       Values: String
        '               RETURNCODE - Return code
        '                       Values: Success, Warning, Failure
        '*****************************************************************************
        Dim sRelatedNames() As String
        ' Maps a map layer name to its IFeatureClass. It comes from the "htLayerName2FC" entry of
        ' htParams and is used both for the reference layer and for the final pass over the other
        ' layers.
        Dim htMaplayerName2Layername As Hashtable
        Dim pFeatureCursor As IFeatureCursor
        ' Feature class of each non-reference layer in the final pass.
        Dim pFCLayer As IFeatureClass
        Dim sLayerName As String
        Dim pCursor As ICursor
        ' In the uploaded-table pass, this is reset to 0 for each table and raised after the first
        ' row, so the column checks run only once per table.
        Dim lChecker As Long
        ' Feature class of the linear reference layer, looked up by that layer's Name.
        Dim pFCDownStream As IFeatureClass
        ' Index of the reach code field in pFCDownStream, read after the layer's field indexes
        ' were refreshed against it.
        Dim lID As Long
        ' Start measure. The reach code rows on the start reach are compared against this value.
        Dim dblMeasure As Double
        Dim pOleConnection As System.Data.OleDb.OleDbConnection
        ' Sort direction from the last configured Sort parameter: True for ascending, False for
        ' descending.
        Dim blSort As Boolean
        ' Sort keys. Slot k pairs with row lFields(k), and slot 0 is never filled.
        Dim dblSort() As Double
        ' Reader ordinal of the sort field, held as text. "-1" means no field asked for sorting.
        Dim sOrder As String
        ' Maps a sort key to its row text in the uploaded-table pass.
        Dim htValues As Hashtable
        Dim sb As System.Text.StringBuilder
        Dim sbReachCodes As System.Text.StringBuilder
        ' WHERE clause text shared by the COUNT and SELECT queries of one layer or table.
        Dim sSubSet As String
        Dim pOleDataReader As System.Data.OleDb.OleDbDataReader
        Dim pOleADOCommand As System.Data.OleDb.OleDbCommand
        Dim intCount As Integer
        Dim sOperator As String
        ' Object ids of the related-layer rows, zero-based, in reading order.
        Dim lOIDs() As Integer
        Dim sProvider As String
        Dim AllowDBNullFieldValue As Boolean
        Dim sUploadOperator As String
        Dim intUploadCount As Integer
        Dim pApCurrentLayer As ApLayer
        ' Related layers whose Name, AliasName or TagName matched an entry of sRelatedLayers.
        Dim pApLayersSelected As ApLayers
        ' Maps a selected layer's Name to the entry of sRelatedLayers that matched it. That entry
        ' is the key the table is stored under.
        Dim htlayers As Hashtable
        Dim pLayers As ApLayers
        Dim pProgWork As ApProgworkMgr
        Dim pUtils As Object
        ' Selected object ids of a layer, stored in htParams under the layer's name.
        Dim htrf() As Integer
        Dim pFeature As IFeature
        ' Report table: header in slot 0, one row per feature or record in slots 1 and up.
        Dim lFields() As String
        Dim sfieldcurrentvalue As String
        Dim sFieldName As String
        ' Maps the output column position ("0", "1", ...) to the source field index, both held as
        ' text. The keys stay contiguous because only fields that are found get a key.
        Dim htFieldIndex As Hashtable
        Dim j As Integer
        ' Zero-based count of rows written so far. The current row goes to lFields(lIndex + 1).
        Dim lIndex As Integer
        Dim pApRefLayer As ApLayer
        ' Layers listed under the network's config node. The final pass uses them for field
        ' definitions.
        Dim pApLayersSearched As ApLayers
        Dim pConfigNode As System.Xml.XmlNode
        Dim pApReachCodeField As ApField
        Dim pApMeasureField As ApField
        ' Quoted, comma-separated list of matching reach codes, used inside an IN clause.
        Dim sCurrentLayer As String
        Dim sValue As String
        ' Start reach code of the trace. An empty value turns off the related-layer and
        ' uploaded-table passes.
        Dim sReachCode As String = ""
        ' Start reach code with each single quote doubled so it can sit inside a SQL literal. For
        ' example, A'1 becomes A''1.
        Dim sReachCodeSql As String
        Dim sNetworkName As String
        Dim pDC As dCollection
        Dim sFieldSort As String
        Dim sFieldAlias As String
        Dim additionalparasep As String
        Dim additionalvaluesep As String
        Dim inheritdatatypes As Boolean
        Dim sFieldValue As String
        Dim sName As String
        Dim sConnectString As String
        Dim sQuery As String
        Dim sCountQuery As String
        Dim lOrder As Integer
        ' Reach code column name in the uploaded table. It defaults to "ReachCode" and is replaced
        ' by the UPLOADEDLAYER layer's LinearRefCode field name when that layer is configured.
        Dim sReachCodeName As String
        ' Measure column name in the uploaded table. It defaults to "Measure" and is overridden
        ' the same way.
        Dim sMeasureName As String
        '*****************************************************************************
        Dim proctimer As DateTime = Date.Now
        ' Tick count passed to Write2Log with the count-query errors.
        Dim start As Long = proctimer.Ticks
        Try

            ' Program manager that supplies the config lookups and layer lists used below.
            pProgWork = ApConfigWork.apProgMgr
            pUtils = pProgWork.pUtils

            pLayers = New ApLayers
            pApLayersSelected = New ApLayers
            ' True only when a start reach code was supplied. It gates reach code collection and
            ' both query passes.
            Dim AllowReachCodeFieldValue As Boolean = False

            ' Reference layer definition placed in htParams under "LinearRefLayer".
            pApRefLayer = ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing)
            If Not pApRefLayer Is Nothing Then
                sLayerName = pApRefLayer.Name
                htMaplayerName2Layername = ApConfigBasic.HashtableGetValue(htParams, "htLayerName2FC", Nothing)
                If Not htMaplayerName2Layername Is Nothing Then
                    ' Finds the reference layer's feature class by the layer's Name in the
                    ' name-to-feature-class map.
                    pFCDownStream = ApConfigBasic.HashtableGetValue(htMaplayerName2Layername, sLayerName, Nothing)
                End If
                ' Without a feature class the method returns early with a warning and sets no
                ' RETURNCODE.
                If pFCDownStream Is Nothing Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("Find Similar Gages: fclinearref is nothing.")
                    End If
                    Return htParams
                Else
                    ' Field indexes must match this feature class before .index is read on the
                    ' next lines.
                    pApRefLayer.Fields.UpdateFieldsIndex(pFCDownStream)
                    pApReachCodeField = pApRefLayer.Fields.GetApFieldByTagName("LinearRefCode")
                    If Not pApReachCodeField Is Nothing Then
                        ' lID keeps its default 0 when the layer defines no LinearRefCode field.
                        lID = pApReachCodeField.index
                    End If
                End If
            End If
            htlayers = New Hashtable

            sReachCodeName = "ReachCode"
            sMeasureName = "Measure"

            ' The "LinearRefCode" key is read first; "REACHCODE" is the fallback.
            sReachCode = ApConfigBasic.HashtableGetString(htParams, "LinearRefCode", "")
            If sReachCode = "" Then
                sReachCode = ApConfigBasic.HashtableGetString(htParams, "REACHCODE", "")
            End If
            ' The measure is held as text and converted only when numeric. The default of 0 means
            ' an absent key gives a start measure of 0.
            Dim sMeasure As String = ApConfigBasic.HashtableGetDouble(htParams, "Measure", 0)
            If IsNumeric(sMeasure) Then
                dblMeasure = sMeasure
            End If
            If sReachCode <> "" Then
                AllowReachCodeFieldValue = True
            End If
            ' Doubling the quotes keeps the literal closed. A reach code of 12'3 becomes 12''3
            ' inside the SQL.
            sReachCodeSql = Replace(sReachCode, "'", "''")
            sNetworkName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            ' Looks up the layers node, under the GageFlows function parameters, whose TagName
            ' attribute equals the network name.
            pConfigNode = pProgWork.GetFunctionParamNode(ApConfig.ConfigNodeName, _
                            "GageFlows", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']")
            ' A missing network node sets RETURNCODE to SystemErr and RETURNMSG, then returns.
            If pConfigNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.")
                Return htParams
            End If
            ' The network's layers, keyed by TagName. The final pass looks them up by name.
            pApLayersSearched = ApConfigWork.apProgMgr.GetApLayers(pConfigNode, "TagName")
            If AllowReachCodeFieldValue Then
                ' Related layers are the child layers of the reference layer definition.
                If Not pApRefLayer.ApLayers Is Nothing Then
                    pLayers = pApRefLayer.ApLayers
                    If pLayers.Count > 0 Then
                        ' The list is split on commas, and each entry is trimmed at comparison
                        ' time. When the list is blank, sRelatedNames stays Nothing and no layer
                        ' is selected.
                        If Trim(sRelatedLayers) <> "" Then
                            sRelatedNames = sRelatedLayers.Split(",")
                        End If
                        For Each pApCurrentLayer In pLayers.Values
                            If Not sRelatedNames Is Nothing Then
                                For Each itm As String In sRelatedNames
                                    ' The match is case-insensitive against any of the three
                                    ' names. For example, " gages" selects a layer named GAGES.
                                    If Trim(UCase(pApCurrentLayer.Name)) = Trim(UCase(itm)) Or _
                                        Trim(UCase(pApCurrentLayer.AliasName)) = Trim(UCase(itm)) Or _
                                        Trim(UCase(pApCurrentLayer.TagName)) = Trim(UCase(itm)) Then
                                        ' The selected layer is keyed by its Name. The matching
                                        ' entry is kept in htlayers so that the output uses the
                                        ' caller's spelling.
                                        pApLayersSelected.Add(pApCurrentLayer, pApCurrentLayer.Name)
                                        ApConfigBasic.HashtableAddValue(htlayers, pApCurrentLayer.Name, itm, True)

                                    End If
                                Next
                            End If
                            ' A layer tagged UPLOADEDLAYER only supplies the reach code and
                            ' measure column names for the uploaded-table pass.
                            If Trim(UCase(pApCurrentLayer.TagName)) = "UPLOADEDLAYER" Then
                                Dim pApUploadedReachCodeField As ApField = pApCurrentLayer.Fields.GetApFieldByTagName("LinearRefCode")
                                If Not pApUploadedReachCodeField Is Nothing Then
                                    sReachCodeName = pApUploadedReachCodeField.Name
                                End If
                                Dim pApUploadedMeasureField As ApField = pApCurrentLayer.Fields.GetApFieldByTagName("Measure")
                                If Not pApUploadedMeasureField Is Nothing Then
                                    sMeasureName = pApUploadedMeasureField.Name
                                End If
                            End If

                        Next
                    End If
                End If
            End If

            sCurrentLayer = ""
            ' The object ids of the traced reference features. Without them, nothing more is
            ' built.
            htrf = ApConfigBasic.HashtableGetValue(htParams, pApRefLayer.Name, Nothing)
            If htrf Is Nothing Then
                Return htParams
            End If
            ' GetFeatures is called with recycling off, so each feature object stays distinct
            ' while its values are read.
            pFeatureCursor = pFCDownStream.GetFeatures(htrf, False)
            pFeature = pFeatureCursor.NextFeature
            sfieldcurrentvalue = ""
            'FIELDS ADDED using definition field list
            j = 0
            htFieldIndex = New Hashtable
            ' Builds the header from the configured fields that exist in the feature class. A
            ' configured field missing from the class is dropped from both the header and the
            ' rows.
            For Each apref As ApField In pApRefLayer.Fields.Values
                sFieldName = apref.Name
                If pFeature.Fields.FindField(sFieldName) > -1 Then
                    htFieldIndex.Add(CStr(j), CStr(pFeature.Fields.FindField(sFieldName)))
                    If sfieldcurrentvalue = "" Then
                        sfieldcurrentvalue = sFieldName
                    Else
                        sfieldcurrentvalue = sfieldcurrentvalue + "|" + sFieldName
                    End If
                    j = j + 1
                End If
            Next
            ' One slot per object id, plus slot 0 for the header.
            ReDim lFields(htrf.Length)
            lFields(0) = sfieldcurrentvalue
            lIndex = 0
            Dim ReachCodelist As New List(Of String)
            ' Walks the cursor once, collecting reach codes and building rows in the same pass.
            While Not pFeature Is Nothing
                'GETTING VALUES
                If Not htrf Is Nothing Then
                    If AllowReachCodeFieldValue Then
                        ' A feature with a null reach code is logged by object id and skipped for
                        ' the list, but its row is still built.
                        If Not IsDBNull(pFeature.Value(lID)) Then
                            sValue = pFeature.Value(lID)
                            ' The start reach is left out because it is queried separately with
                            ' the measure condition. For example, traced reaches A (the start), B
                            ' and C give the list {B, C}.
                            If Trim(sValue) <> sReachCode Then
                                ReachCodelist.Add(sValue)
                            End If
                        Else
                            ApConfig.Write2Log("No reachcode found for feature with OID: " & CStr(pFeature.OID))
                        End If
                    End If
                    For j = 0 To htFieldIndex.Count - 1
                        ' The stored indices are integer text from CStr, so this test passes for
                        ' each key.
                        If IsNumeric(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), "")) Then
                            If sb Is Nothing Then
                                sb = New System.Text.StringBuilder
                                ' The first value goes in without a separator and later ones
                                ' follow a "|". For example, the values Creek and 7 give
                                ' "Creek|7".
                                sb.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))))
                            Else

                                sb.Append("|")
                                sb.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))))

                            End If
                        End If
                    Next
                    ' A row is placed by the position of its object id in htrf, not by cursor
                    ' order. For example, with htrf = {12, 5, 9}, feature 5 lands in lFields(2).
                    Dim lOID As String = CStr(Array.IndexOf(htrf, pFeature.OID))
                    lFields(Int(lOID) + 1) = sb.ToString
                    sb = Nothing
                End If
                pFeature = pFeatureCursor.NextFeature
            End While
            If Not pFeatureCursor Is Nothing Then
                ' The COM cursor is released as soon as the rows are read.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The table is stored under the upper-cased layer name plus "Fields" only for up to
            ' 5000 features. Above that, a "Warning" entry carries the count instead.
            If htrf.Length <= 5000 Then
                ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApRefLayer.Name)) & "Fields", lFields, True)
            Else
                ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApRefLayer.Name)) & "Warning", CStr(htrf.Length & " features have been found, which exceeds the maximum number of features that may be displayed in the report (5000)."), True)
            End If

            If AllowReachCodeFieldValue Then
                If Not pApLayersSelected Is Nothing Then
                    If pApLayersSelected.Count() > 0 Then
                        ' The connection string for the related layers is read from the NHDTrace
                        ' function parameters.
                        sValue = pProgWork.GetFunctionParam(ApConfig.ConfigNodeName, "NHDTrace", ApConfigWork.K_VectorLocation)

                        sConnectString = sValue
                        pOleConnection = New System.Data.OleDb.OleDbConnection(sConnectString)
                        ' An open failure is only logged. Commands on the closed connection then
                        ' fail inside their own handlers.
                        Try
                            pOleConnection.Open()
                        Catch ex As Exception
                            ApConfig.Write2Log("Invalid connection string: " & ex.Message)

                        End Try

                        For Each pApCurrentLayer In pApLayersSelected.Values

                            pApReachCodeField = pApCurrentLayer.Fields.GetApFieldByTagName("LinearRefCode")
                            pApMeasureField = pApCurrentLayer.Fields.GetApFieldByTagName("Measure")

                            'Query the data
                            sQuery = "SELECT " & pApReachCodeField.Name & " FROM " & pApCurrentLayer.Name
                            ' The first query reads the whole reach code column of the related
                            ' table and keeps only the codes that the trace reached.
                            ApConfig.Write2Log("reachcodequerystring " & sQuery)
                            pOleADOCommand = New System.Data.OleDb.OleDbCommand(sQuery, pOleConnection)
                            pOleADOCommand.CommandTimeout = 0
                            Try
                                ' On failure the reader stays Nothing, because each earlier reader
                                ' was set to Nothing after closing, and the layer is skipped.
                                pOleDataReader = pOleADOCommand.ExecuteReader
                            Catch ex As Exception
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Build Trace Report: " & ex.Message)
                                End If
                            End Try
                            sbReachCodes = Nothing
                            If Not pOleDataReader Is Nothing Then
                                While pOleDataReader.Read()
                                    sValue = pOleDataReader.GetValue(pOleDataReader.GetOrdinal(pApReachCodeField.Name))
                                    ' Only reach codes in the traced list are kept. B then C
                                    ' builds "'B','C", and the closing quote is added below.
                                    If ReachCodelist.Contains(sValue) Then
                                        If sbReachCodes Is Nothing Then
                                            sbReachCodes = New System.Text.StringBuilder
                                            sbReachCodes.Append("'" & Replace(sValue, "'", "''"))
                                        Else

                                            sbReachCodes.Append("','")
                                            sbReachCodes.Append(Replace(sValue, "'", "''"))

                                        End If
                                    End If
                                End While
                                If Not sbReachCodes Is Nothing Then
                                    ' Closes the last quoted code, giving a list such as 'B','C'
                                    ' for the IN clause.
                                    sCurrentLayer = sbReachCodes.ToString & "'"
                                End If
                                If pOleDataReader IsNot Nothing Then
                                    If Not pOleDataReader.IsClosed Then
                                        pOleDataReader.Close()
                                    End If
                                    pOleDataReader = Nothing
                                End If
                                sbReachCodes = Nothing

                                ' The WHERE clause is built only when the layer defines a
                                ' LinearRefCode field. Without a Measure field the measure
                                ' condition is left out.
                                If Not pApReachCodeField Is Nothing Then
                                    If Not pApMeasureField Is Nothing Then
                                        ApConfig.Write2Log("intDir " & intDir)

                                        ' intDir 1 keeps start-reach rows with measure >= the
                                        ' start measure, 2 keeps those with measure <=, and 3
                                        ' applies no measure condition.
                                        Select Case intDir
                                            Case "1"
                                                sOperator = " >= "
                                            Case "2"
                                                sOperator = " <= "
                                            Case "3"
                                                sOperator = ""
                                        End Select
                                    Else
                                        sOperator = ""
                                    End If

                                        ' Example with list 'B','C', start A, measure 42.5 and
                                        ' intDir 1: REACHCODE in ('B','C') or (REACHCODE='A' and
                                        ' MEASURE >= 42.5). The invariant culture keeps the
                                        ' decimal point a dot.
                                        If sOperator <> "" Then
                                            If Trim(sCurrentLayer) <> "" Then
                                                sSubSet = pApReachCodeField.Name & " in (" & sCurrentLayer & ") or (" & pApReachCodeField.Name & "='" & sReachCodeSql & "' and " & _
                                                            pApMeasureField.Name & sOperator & _
                                                            dblMeasure.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")  "
                                            Else

                                                sSubSet = "(" & pApReachCodeField.Name & "='" & sReachCodeSql & "' and " & _
                                                pApMeasureField.Name & sOperator & _
                                                dblMeasure.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")  "
                                            End If
                                        Else
                                            ' Without a measure condition, the start reach joins
                                            ' the list, as in REACHCODE in ('B','C','A'), or the
                                            ' clause stands alone as REACHCODE='A' when no traced
                                            ' codes matched.
                                            If Trim(sCurrentLayer) <> "" Then
                                                sSubSet = pApReachCodeField.Name & " in (" & sCurrentLayer & ",'" & sReachCodeSql & "') "
                                            Else
                                                sSubSet = pApReachCodeField.Name & "='" & sReachCodeSql & "'"
                                            End If
                                        End If

                                End If
                                lIndex = 0
                                Try
                                    ' The count is read first so that the row, sort and id arrays
                                    ' can be sized before reading. A failed count is only logged.
                                    sCountQuery = "SELECT COUNT(*) " & _
                                    "FROM " & pApCurrentLayer.Name & " WHERE " & sSubSet
                                    pOleADOCommand = New System.Data.OleDb.OleDbCommand(sCountQuery, pOleConnection)
                                    pOleADOCommand.CommandTimeout = 0
                                    intCount = pOleADOCommand.ExecuteScalar
                                Catch ex As Exception
                                    ApConfig.Write2Log("Error count " & ex.Message, True, start)
                                End Try

                                ' Layers with no matching rows get no table.
                                If intCount > 0 Then
                                    Try
                                        sQuery = "SELECT * " & _
                                        "FROM " & pApCurrentLayer.Name & " WHERE " & sSubSet
                                        pOleADOCommand = New System.Data.OleDb.OleDbCommand(sQuery, pOleConnection)

                                        pOleADOCommand.CommandTimeout = 0
                                        pOleDataReader = pOleADOCommand.ExecuteReader

                                        Dim boolHasSelectedLayer As Boolean = True
                                        Dim hasOid As Boolean = False
                                        Dim OidIdx As Integer = -1
                                        While pOleDataReader.Read()
                                            ' On the first row only, the method finds the id
                                            ' column, sizes the arrays and maps the configured
                                            ' fields to reader ordinals.
                                            If boolHasSelectedLayer Then
                                                Try
                                                    ' GetOrdinal throws when the column is absent, so
                                                    ' OBJECTID is tried first and then OID. lChecker
                                                    ' still holds its initial 0 here, so hasOid becomes
                                                    ' True whenever a column is found.
                                                    OidIdx = pOleDataReader.GetOrdinal("OBJECTID")
                                                    If lChecker > -1 Then
                                                        hasOid = True
                                                    End If
                                                Catch

                                                End Try
                                                If Not hasOid Then
                                                    Try
                                                        OidIdx = pOleDataReader.GetOrdinal("OID")
                                                        If lChecker > -1 Then
                                                            hasOid = True
                                                        End If
                                                    Catch

                                                    End Try
                                                End If
                                                lFields = Nothing
                                                sOrder = "-1"
                                                ' For intCount rows, lFields and dblSort have
                                                ' intCount + 1 slots (header or spare slot 0 plus
                                                ' the rows), and lOIDs has intCount slots.
                                                ReDim lFields(intCount)
                                                ReDim dblSort(intCount)
                                                ReDim lOIDs(intCount - 1)
                                                j = 0

                                                htFieldIndex = New Hashtable
                                                sfieldcurrentvalue = ""
                                                For Each pApLayerField As ApField In pApCurrentLayer.Fields.Values

                                                    sFieldName = pApLayerField.Name
                                                    sFieldSort = ""
                                                    sFieldAlias = ""
                                                    additionalparasep = ";"
                                                    additionalvaluesep = "="
                                                    inheritdatatypes = False
                                                    ' Field settings are parsed as name=value pairs
                                                    ' separated by semicolons. A setting such as
                                                    ' Sort=ASC marks the sort field.
                                                    pDC = pApLayerField.GetAdditionalParams(sFieldAlias, additionalparasep, additionalvaluesep, inheritdatatypes)
                                                    If Not pDC Is Nothing Then
                                                        sFieldSort = pDC.GetValueString("Sort")
                                                    End If
                                                    ' A configured field missing from the table makes
                                                    ' GetOrdinal throw. That lands in the catch below
                                                    ' and leaves this layer out of htParams.
                                                    If pOleDataReader.GetOrdinal(sFieldName) > -1 Then
                                                        htFieldIndex.Add(CStr(j), CStr(pOleDataReader.GetOrdinal(sFieldName)))

                                                        ' When several fields carry a Sort setting, the last
                                                        ' one read sets both the ordinal and the direction.
                                                        If Trim(UCase(sFieldSort)) = "ASCENDING" Or Trim(UCase(sFieldSort)) = "ASC" Then
                                                            sOrder = pOleDataReader.GetOrdinal(sFieldName)
                                                            blSort = True
                                                        ElseIf Trim(UCase(sFieldSort)) = "DESCENDING" Or Trim(UCase(sFieldSort)) = "DESC" Then
                                                            sOrder = pOleDataReader.GetOrdinal(sFieldName)
                                                            blSort = False
                                                        End If

                                                        If sfieldcurrentvalue = "" Then
                                                            sfieldcurrentvalue = sFieldName
                                                        Else
                                                            sfieldcurrentvalue = sfieldcurrentvalue + "|" + sFieldName
                                                        End If
                                                        j = j + 1
                                                    End If
                                                Next
                                                boolHasSelectedLayer = False
                                            End If
                                            sb = Nothing

                                            ' Builds the row in header order. A DBNull value
                                            ' becomes an empty string, so the column count stays
                                            ' fixed.
                                            For j = 0 To htFieldIndex.Count - 1

                                                If IsNumeric(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), "")) Then


                                                    If Not IsDBNull(pOleDataReader.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))) Then
                                                        sFieldValue = pOleDataReader.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))
                                                    Else
                                                        sFieldValue = ""
                                                    End If

                                                    If sb Is Nothing Then
                                                        sb = New System.Text.StringBuilder
                                                        sb.Append(sFieldValue)
                                                    Else

                                                        sb.Append("|")
                                                        sb.Append(sFieldValue)

                                                    End If
                                                    ' The sort field's value goes to the slot that
                                                    ' matches the row slot. It is converted to Double,
                                                    ' so the sort field must hold numbers.
                                                    If IsNumeric(sOrder) AndAlso ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), "") = sOrder Then
                                                        dblSort(lIndex + 1) = pOleDataReader.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))
                                                    End If
                                                End If
                                            Next

                                            'adding field values to the array
                                            lFields(lIndex + 1) = sb.ToString
                                            If hasOid Then
                                                ' lOIDs(lIndex) pairs with lFields(lIndex + 1) as
                                                ' the rows are read.
                                                lOIDs(lIndex) = pOleDataReader.GetValue(OidIdx)
                                            End If
                                            lIndex += 1
                                            sb = Nothing
                                        End While

                                        If Not pOleDataReader Is Nothing Then
                                            If pOleDataReader.IsClosed = False Then
                                                pOleDataReader.Close()
                                            End If
                                            pOleDataReader = Nothing
                                        End If

                                        If sOrder <> "-1" Then

                                            ' dblSort has one more slot than there are rows, and
                                            ' slot 0 is never written, so it holds 0. Sorting
                                            ' starts at slot 1, so slot 0 stays in front and the
                                            ' row texts in sRows move with their keys. Example: keys 5, 2, 9 give {0,5,2,9},
                                            ' sorted {0,2,5,9}, and ascending then writes the rows
                                            ' for 2, 5, 9 into lFields(1..3).
                                            Dim sRows() As String = CType(lFields.Clone(), String())
                                            System.Array.Sort(dblSort, sRows, 1, dblSort.Length - 1)
                                            lOrder = 1

                                            If blSort = True Then
                                                While Not lOrder = dblSort.Length
                                                    lFields(lOrder) = sRows(lOrder)
                                                    lOrder += 1
                                                End While
                                            Else
                                                While Not lOrder = dblSort.Length
                                                    ' Descending reads the ascending result backwards.
                                                    ' With sorted keys {0,2,5,9} and Length 4, slots 1
                                                    ' to 3 receive sRows(3), sRows(2) and sRows(1), that
                                                    ' is, the rows for 9, 5 and 2.
                                                    lFields(lOrder) = sRows(dblSort.Length - lOrder)
                                                    lOrder += 1
                                                End While
                                            End If
                                        End If
                                        ' The header is written after sorting, so slot 0 always
                                        ' carries the field names.
                                        lFields(0) = sfieldcurrentvalue
                                        ' The output key is the related-layer name as the caller
                                        ' spelled it. The object ids go under that key plus
                                        ' "OIDs".
                                        sName = ApConfigBasic.HashtableGetString(htlayers, pApCurrentLayer.Name, "")
                                        ApConfigBasic.HashtableAddValue(htParams, sName, lFields, False)
                                        If hasOid Then
                                            ApConfigBasic.HashtableAddValue(htParams, sName & "OIDs", lOIDs, False)
                                        End If
                                    Catch ex As Exception
                                        ' An error in one layer is logged and its reader closed,
                                        ' and the loop moves on to the next layer.
                                        ApConfig.Write2Log("BuildTraceReport error " & ex.ToString)
                                        If pOleDataReader IsNot Nothing Then
                                            If Not pOleDataReader.IsClosed Then
                                                pOleDataReader.Close()
                                            End If
                                            pOleDataReader = Nothing
                                        End If
                                    End Try
                                End If
                            End If
                        Next
                        ' The shared connection is closed only after every selected layer has been
                        ' queried.
                        If pOleConnection IsNot Nothing Then
                            If pOleConnection.State = ConnectionState.Open OrElse pOleConnection.State = ConnectionState.Connecting Then
                                pOleConnection.Close()
                            End If
                            pOleConnection.Dispose()
                            pOleConnection = Nothing
                        End If
                    End If
                End If

                '''FOR UPLOADED LAYER NOT IN MAP
                If Not sUploadedLayer = "" Then
                    Dim sFile() As String
                    Dim sResults As String = ""
                    Dim sLayerPath As String
                    ' Part 0 names the table or tables, and part 1 is the file path. Without a
                    ' "|", the index access throws, the path stays empty and the upload is
                    ' skipped.
                    sFile = Split(sUploadedLayer, "|")
                    Try
                        sResults = sFile(1)
                    Catch ex As Exception

                    End Try
                    If Not sResults = "" Then
                        If ApConfigBasic.fileExist(sResults) Then
                            Dim sFileDir As String
                            sFileDir = ApConfigBasic.GetFilePath(sResults)
                            Dim sExtension As String
                            ' The extension is compared in lower case against ".dbf" and ".mdb".
                            ' Any other type leaves sLayerPath empty and nothing is read.
                            sExtension = ApConfigBasic.GetFileExtension(sResults, True)

                            Dim sFileName As String
                            sFileName = ApConfigBasic.GetFileName(sResults, "", "", "")
                            sExtension = sExtension.ToLower
                            sLayerPath = ""
                            ' For dBASE, the folder is the data source and the file name without
                            ' its extension is the table. For example, gages.dbf is read as table
                            ' gages.
                            If sExtension.Equals(".dbf") Then
                                Dim iIndex As Integer = sFileName.LastIndexOf(".")
                                sFileName = sFileName.Substring(0, iIndex)
                                sProvider = "Provider=Microsoft.ACE.OLEDB.12.0;" ' Microsoft.Jet.OLEDB.4.0 does not work on x64 systems
                                sLayerPath = sProvider & "Data Source=" & sFileDir & _
                                    ";Extended Properties=""DBASE IV;"";"
                            ElseIf sExtension.Equals(".mdb") Then
                                sProvider = "Provider=Microsoft.ACE.OLEDB.12.0;" ' Microsoft.Jet.OLEDB.4.0 does not work on x64 systems
                                sLayerPath = sProvider & "Data Source=" & sResults & ";"
                                ' For Access, the database file is the source and the table names
                                ' come from part 0 of sUploadedLayer.
                                sFileName = sFile(0)
                            End If

                            If sLayerPath <> "" Then
                                pOleConnection = New System.Data.OleDb.OleDbConnection(sLayerPath)
                                Try
                                    Try
                                        pOleConnection.Open()
                                    Catch ex As Exception
                                        ' When the ACE provider fails, the same source is retried
                                        ' with the Jet 4.0 provider. If both fail, only a warning
                                        ' is added and the connection stays closed.
                                        Try

                                            sProvider = "Provider=Microsoft.JET.OLEDB.4.0;"
                                            If sExtension.Equals(".dbf") Then
                                                sLayerPath = sProvider & "Data Source=" & sFileDir & _
                                                    ";Extended Properties=""DBASE IV;"";"
                                            ElseIf sExtension.Equals(".mdb") Then
                                                sLayerPath = sProvider & "Data Source=" & sResults & ";"
                                            End If
                                            pOleConnection.ConnectionString = sLayerPath
                                            pOleConnection.Open()
                                        Catch ex2 As Exception
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Invalid connection string: " & sLayerPath & ".")
                                            End If
                                        End Try
                                    End Try
                                    ' Each table runs only when one of the two providers opened
                                    ' the connection.
                                    If pOleConnection.State = ConnectionState.Open Then
                                        Dim pOleDataReader2 As System.Data.OleDb.OleDbDataReader
                                        Dim sFileDir2 As String
                                        Dim ftable() As String
                                        ' Part 0 may list several tables separated by commas. Each
                                        ' one is queried and reported on its own.
                                        ftable = sFileName.Split(",")
                                        For Each sFileDir2 In ftable
                                            Try
                                                sFileName = sFileDir2
                                                ' The table name is bracket-quoted with any ]
                                                ' doubled. For example, my]tbl becomes [my]]tbl].
                                                Dim sTableName As String = "[" & Replace(Trim(sFileName), "]", "]]") & "]"
                                                sQuery = "SELECT * FROM " & sTableName
                                                pOleADOCommand = New System.Data.OleDb.OleDbCommand(sQuery, pOleConnection)
                                                pOleADOCommand.CommandTimeout = 0
                                                pOleDataReader2 = pOleADOCommand.ExecuteReader
                                                'Compare the linear reference in uploaded layer to the one defining this report
                                                lChecker = 0
                                                sbReachCodes = Nothing
                                                sCurrentLayer = ""
                                                While pOleDataReader2.Read()

                                                    ' The column checks run on the first row only. A
                                                    ' missing reach code column stores a "Warning" entry
                                                    ' under the upper-cased table name.
                                                    If lChecker = 0 Then
                                                        'CHECK first line of features only
                                                        Try
                                                            pOleDataReader2.GetOrdinal(sReachCodeName)
                                                        Catch ex As Exception
                                                            ApConfig.Write2Log("Linear reference field " & sReachCodeName & " no found in uploaded layer " & sFileDir2 & ".")
                                                            ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(sFileDir2)) & "Warning", "Linear reference field " & sReachCodeName & " not found in uploaded layer " & sFileDir2 & ".", True)
                                                        End Try
                                                        Try
                                                            pOleDataReader2.GetOrdinal(sMeasureName)
                                                            ' A measure column that is found enables the
                                                            ' direction comparison below. Without it, only reach
                                                            ' codes filter the rows.
                                                            AllowDBNullFieldValue = True

                                                        Catch ex As Exception
                                                            AllowDBNullFieldValue = False

                                                            ApConfig.Write2Log("Linear reference measure field " & sMeasureName & " no found in uploaded layer " & sFileDir2 & ".")
                                                        End Try
                                                        lChecker += 1
                                                    End If
                                                    ' GetOrdinal throws here when the reach code column
                                                    ' is missing, so that table ends in the per-table
                                                    ' catch.
                                                    sValue = pOleDataReader2.GetValue(pOleDataReader2.GetOrdinal(sReachCodeName))
                                                    ' Matching codes are quoted one by one, so B and C
                                                    ' give 'B','C'.
                                                    If ReachCodelist.Contains(sValue) Then
                                                        If sbReachCodes Is Nothing Then
                                                            sbReachCodes = New System.Text.StringBuilder
                                                            sbReachCodes.Append("'")
                                                            sbReachCodes.Append(Replace(sValue, "'", "''"))
                                                            sbReachCodes.Append("'")
                                                        Else
                                                            sbReachCodes.Append(",")
                                                            sbReachCodes.Append("'")
                                                            sbReachCodes.Append(Replace(sValue, "'", "''"))
                                                            sbReachCodes.Append("'")
                                                        End If
                                                    End If
                                                End While
                                                If Not sbReachCodes Is Nothing Then
                                                    sCurrentLayer = sbReachCodes.ToString
                                                End If
                                                pOleDataReader2.Close()
                                                sbReachCodes = Nothing
                                                ' The same direction mapping as for related layers,
                                                ' applied to the uploaded table's column names.
                                                If AllowDBNullFieldValue Then
                                                    Select Case intDir
                                                        Case "1"
                                                            sUploadOperator = " >= "
                                                        Case "2"
                                                            sUploadOperator = " <= "
                                                        Case "3"
                                                            sUploadOperator = ""
                                                    End Select
                                                Else
                                                    sUploadOperator = ""
                                                End If

                                                ' The WHERE clause takes the same shape as for
                                                ' related layers, using sReachCodeName and
                                                ' sMeasureName.
                                                If sUploadOperator <> "" Then
                                                    If Trim(sCurrentLayer) <> "" Then
                                                        sSubSet = sReachCodeName & " in (" & sCurrentLayer & ") or (" & sReachCodeName & "='" & sReachCodeSql & "' and " & _
                                                                    sMeasureName & sUploadOperator & _
                                                                    dblMeasure.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")  "
                                                    Else
                                                        sSubSet = "(" & sReachCodeName & "='" & sReachCodeSql & "' and " & _
                                                        sMeasureName & sUploadOperator & _
                                                        dblMeasure.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")  "
                                                    End If
                                                Else
                                                    If Trim(sCurrentLayer) <> "" Then
                                                        sSubSet = sReachCodeName & " in (" & sCurrentLayer & ",'" & sReachCodeSql & "') "
                                                    Else
                                                        sSubSet = sReachCodeName & "='" & sReachCodeSql & "'"
                                                    End If
                                                End If

                                                ' The count sizes lFields before the rows are read.
                                                ' A failed count is only logged.
                                                lIndex = 0
                                                Try
                                                    sCountQuery = "SELECT COUNT(*) " & _
                                                    "FROM " & sTableName & " WHERE " & sSubSet

                                                    pOleADOCommand = New System.Data.OleDb.OleDbCommand(sCountQuery, pOleConnection)
                                                    pOleADOCommand.CommandTimeout = 0
                                                    intUploadCount = pOleADOCommand.ExecuteScalar
                                                Catch ex As Exception
                                                    ApConfig.Write2Log("Error count " & ex.Message, True, start)
                                                End Try

                                                ' Tables with no matching rows get no report.
                                                If intUploadCount > 0 Then


                                                    Try
                                                        sQuery = "SELECT * " & _
                                                        "FROM " & sTableName & " WHERE " & sSubSet

                                                        pOleADOCommand = New System.Data.OleDb.OleDbCommand(sQuery, pOleConnection)

                                                        pOleADOCommand.CommandTimeout = 0
                                                        pOleDataReader2 = pOleADOCommand.ExecuteReader

                                                        Dim boolHasSelectedLayer As Boolean = True

                                                        While pOleDataReader2.Read()

                                                            If boolHasSelectedLayer Then
                                                                lFields = Nothing
                                                                ' Arrays are sized from the count: the header or
                                                                ' spare slot 0 plus one slot per row.
                                                                sOrder = "-1"
                                                                ReDim lFields(intUploadCount)
                                                                ReDim dblSort(intUploadCount)

                                                                htValues = New Hashtable
                                                                j = 0
                                                                htFieldIndex = New Hashtable
                                                                sfieldcurrentvalue = ""
                                                                ' The header takes every column except those typed
                                                                ' System.Byte[], so binary columns never reach the
                                                                ' report. Keys are numbered by the map's own count,
                                                                ' which keeps them contiguous.
                                                                For j = 0 To pOleDataReader2.FieldCount - 1
                                                                    If Not pOleDataReader2.GetFieldType(j).ToString = "System.Byte[]" Then
                                                                        sFieldName = pOleDataReader2.GetName(j)
                                                                        htFieldIndex.Add(CStr(htFieldIndex.Count), CStr(pOleDataReader2.GetOrdinal(sFieldName)))
                                                                        If sfieldcurrentvalue = "" Then
                                                                            sfieldcurrentvalue = sFieldName
                                                                        Else
                                                                            sfieldcurrentvalue = sfieldcurrentvalue + "|" + sFieldName
                                                                        End If
                                                                    End If
                                                                Next
                                                                boolHasSelectedLayer = False
                                                            End If
                                                            sb = Nothing
                                                            For j = 0 To htFieldIndex.Count - 1

                                                                If IsNumeric(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), "")) Then


                                                                    ' A DBNull value becomes an empty string, so each
                                                                    ' row keeps one value per header column.
                                                                    If Not IsDBNull(pOleDataReader2.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))) Then
                                                                        sFieldValue = pOleDataReader2.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))
                                                                    Else
                                                                        sFieldValue = ""
                                                                    End If

                                                                    If sb Is Nothing Then
                                                                        sb = New System.Text.StringBuilder
                                                                        sb.Append(sFieldValue)
                                                                    Else

                                                                        sb.Append("|")
                                                                        sb.Append(sFieldValue)

                                                                    End If
                                                                    If IsNumeric(sOrder) AndAlso ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), "") = sOrder Then
                                                                        dblSort(lIndex + 1) = pOleDataReader2.GetValue(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))
                                                                    End If
                                                                End If
                                                            Next

                                                            'adding field values to the array
                                                            lFields(lIndex + 1) = sb.ToString
                                                            If sOrder <> "-1" Then
                                                                ApConfigBasic.HashtableAddValue(htValues, dblSort(lIndex + 1), sb.ToString, True)
                                                            End If

                                                            lIndex += 1
                                                            sb = Nothing
                                                        End While
                                                        pOleDataReader2.Close()
                                                        If sOrder <> "-1" Then

                                                            System.Array.Sort(dblSort)
                                                            lOrder = 1

                                                            If blSort = True Then
                                                                While Not lOrder = dblSort.Length
                                                                    lFields(lOrder) = ApConfigBasic.HashtableGetString(htValues, dblSort(lOrder), "")
                                                                    lOrder += 1
                                                                End While
                                                            Else
                                                                While Not lOrder = dblSort.Length
                                                                    lFields(lOrder) = ApConfigBasic.HashtableGetString(htValues, dblSort(dblSort.Length - lOrder), "")
                                                                    lOrder += 1
                                                                End While
                                                            End If
                                                        End If
                                                        lFields(0) = sfieldcurrentvalue
                                                        ' The table is stored under the table name exactly
                                                        ' as it appeared in part 0.
                                                        ApConfigBasic.HashtableAddValue(htParams, sFileName, lFields, False)

                                                    Catch ex As Exception
                                                        If Not messages Is Nothing Then
                                                            messages.AddWarning("BuildTraceReport error " & ex.ToString)
                                                        End If
                                                    End Try
                                                End If
                                            Catch ex As Exception
                                                If Not messages Is Nothing Then
                                                    messages.AddWarning("Build Trace Report: Error building report for uploaded layer " & sFileDir2 & ": " & ex.ToString)
                                                End If
                                            End Try
                                            ' The reader is closed after each table, whether or
                                            ' not that table raised an error.
                                            If pOleDataReader2 IsNot Nothing AndAlso Not pOleDataReader2.IsClosed Then pOleDataReader2.Close()

                                        Next
                                    End If
                                Catch ex As Exception
                                    If Not messages Is Nothing Then
                                        messages.AddWarning("Build Trace Error: " & ex.Message)
                                    End If
                                End Try
                                ' The connection is closed once all listed tables are done.
                                If pOleConnection IsNot Nothing Then
                                    If pOleConnection.State = ConnectionState.Open OrElse pOleConnection.State = ConnectionState.Connecting Then
                                        pOleConnection.Close()
                                    End If
                                    pOleConnection.Dispose()
                                    pOleConnection = Nothing
                                End If

                            End If
                        Else
                            ' A path that names no existing file only produces a warning.
                            If Not messages Is Nothing Then
                                messages.AddWarning("Uploaded file " & sResults & " does not exist.")
                            End If
                        End If
                    End If
                End If

            End If

            ' The final pass builds a "Fields" table for each other layer in the name map that has
            ' selected object ids in htParams.
            For Each layercurrent As String In htMaplayerName2Layername.Keys
                If Not layercurrent = sLayerName Then

                    If Not htMaplayerName2Layername Is Nothing Then
                        pFCLayer = ApConfigBasic.HashtableGetValue(htMaplayerName2Layername, layercurrent, Nothing)
                    End If
                    ' Layers without an object id entry in htParams are passed over.
                    htrf = ApConfigBasic.HashtableGetValue(htParams, layercurrent, Nothing)

                    If Not htrf Is Nothing Then
                        pFeatureCursor = pFCLayer.GetFeatures(htrf, False)
                        pFeature = pFeatureCursor.NextFeature
                        sfieldcurrentvalue = ""
                        'FIELDS ADDED using definition field list
                        j = 0

                        htFieldIndex = New Hashtable
                        lFields = Nothing
                        ' Field definitions come from the network's layer list. When the name is
                        ' not there, lFields stays Nothing, no rows are built and nothing is
                        ' stored.
                        pApCurrentLayer = pApLayersSearched.GetApLayerByName(layercurrent)

                        If Not pApCurrentLayer Is Nothing Then
                            ' The header is built only when the cursor returned at least one
                            ' feature.
                            If Not pFeature Is Nothing Then
                                For Each apref As ApField In pApCurrentLayer.Fields.Values
                                    sFieldName = apref.Name
                                    If pFeature.Fields.FindField(sFieldName) > -1 Then
                                        htFieldIndex.Add(CStr(j), CStr(pFeature.Fields.FindField(sFieldName)))
                                        If sfieldcurrentvalue = "" Then
                                            sfieldcurrentvalue = sFieldName
                                        Else
                                            sfieldcurrentvalue = sfieldcurrentvalue + "|" + sFieldName
                                        End If
                                        j = j + 1
                                    End If
                                Next
                            End If
                            ' One slot per selected object id, plus the header slot.
                            ReDim lFields(htrf.Length)
                            lFields(0) = sfieldcurrentvalue
                        End If
                        lIndex = 0
                        While Not pFeature Is Nothing
                            'GETTING VALUES
                            If Not htrf Is Nothing AndAlso Not lFields Is Nothing Then
                                ' Unlike the reference layer, these rows go in cursor order rather
                                ' than by the position of the object id.
                                For j = 0 To htFieldIndex.Count - 1
                                    If sb Is Nothing Then
                                        sb = New System.Text.StringBuilder
                                        sb.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))))
                                    Else

                                        sb.Append("|")
                                        sb.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndex, CStr(j), ""))))

                                    End If
                                Next

                                ' Rows fill slots 1 and up in the order the cursor returns
                                ' features.
                                lFields(lIndex + 1) = sb.ToString

                                sb = Nothing
                                lIndex += 1
                            End If

                            pFeature = pFeatureCursor.NextFeature

                        End While
                        If Not pFeatureCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If
                        ' The table is stored under the upper-cased layer name plus "Fields".
                        If Not pApCurrentLayer Is Nothing Then ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApCurrentLayer.Name)) & "Fields", lFields, True)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any unhandled error ends the work early. It is logged and added as a warning, and
            ' htParams still carries every table added before it.
            ApConfig.Write2Log("Error in BuildTraceReport: " & ex.Message, True)
            If Not messages Is Nothing Then
                messages.AddWarning("Error in BuildTraceReport: " & ex.Message)
            End If
        Finally

            'clean up
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If pOleConnection IsNot Nothing Then
                If pOleConnection.State = ConnectionState.Open OrElse pOleConnection.State = ConnectionState.Connecting Then
                    pOleConnection.Close()
                End If
                pOleConnection.Dispose()
                pOleConnection = Nothing
            End If
            ' A full garbage collection runs on every call, after the COM objects are released.
            GC.Collect()
        End Try

        ' The result is the same hashtable that was passed in, with the report entries added.
        Return htParams
        '*****************************************************************************
    End Function
#End Region

End Class
