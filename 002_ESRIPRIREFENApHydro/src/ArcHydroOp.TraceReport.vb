' Turns the features found by a network trace into pipe-delimited report tables and writes them
' back into the same Hashtable that carries the trace inputs. The features of the linear-reference
' layer are read first through ArcObjects, and each one's code is gathered into a list. That list,
' together with the trace's own code, its measure and the direction, then drives OleDb SQL queries
' against the configured related tables and against an optional uploaded dBASE or Access file.
' Last, every other traced layer gets its own field table. Each table is a String array whose
' element 0 holds the header of field names and whose later elements hold the rows. Every query
' phase depends on the code list, so the first phase must run before any of them.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.esriSystem

Imports System.Xml

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Reads its inputs from htParams: LinearRefLayer (an ApLayer), htLayerName2FC (layer name to
    ''' IFeatureClass), LinearRefCode, Measure, NetworkName, and one Integer() of OIDs for each
    ''' traced layer, keyed by layer name. sRelatedLayers is a comma list of layer names, aliases or
    ''' tags. sUploadedLayer has the form "tables|filepath". intDir chooses the measure comparison.
    ''' Results are added to htParams, which is then returned. With Option Strict Off, intDir is
    ''' compared against string literals through implicit conversion.
    ''' </summary>
    Public Shared Function BuildTraceReport(ByVal pMap As IMap, ByVal sLayers As String, ByVal intDir As Integer, ByVal htParams As Hashtable, Optional ByVal sRelatedLayers As String = "", Optional ByVal sUploadedLayer As String = "", Optional ByVal pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing) As Hashtable
        ' The start time feeds the elapsed-time figure that Write2Log reports for count errors and
        ' for the final timing message.
        Dim tStart As Long = DateTime.Now.Ticks
        Dim lLogFlags As Long
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pOleDbConnection As System.Data.OleDb.OleDbConnection = Nothing

        Try
            Dim pApProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim pProgWorkUtils As Object = pApProgMgr.pUtils

            Dim pApLayers As New ApLayers
            Dim pApSelectedLayers As New ApLayers
            Dim bHasLRCode As Boolean = False
            Dim htLayerName2RelatedName As New Hashtable
            ' These are the default column names used on the uploaded table. The loop over related
            ' layers replaces them when an UPLOADEDLAYER child is configured with LinearRefCode or
            ' Measure tags.
            Dim sLRCodeFieldName As String = "ReachCode"
            Dim sMeasureFieldName As String = "Measure"

            Dim aRelatedLayers() As String = Nothing
            Dim htLayerName2FC As Hashtable = Nothing
            Dim pFeatureClass As IFeatureClass = Nothing
            Dim sLinearRefLayerName As String = Nothing
            Dim lRowCount As Long
            Dim pLinearRefFeatureClass As IFeatureClass = Nothing
            Dim lLinearRefCodeIndex As Long
            Dim dMeasure As Double
            Dim bAscending As Boolean
            Dim dSortValues() As Double = Nothing
            Dim sSortFieldIndex As String = Nothing
            Dim htSortValue2Row As Hashtable = Nothing
            Dim sbRow As System.Text.StringBuilder = Nothing
            Dim sWhereClause As String = Nothing
            Dim pDataReader As System.Data.OleDb.OleDbDataReader = Nothing
            Dim nRecordCount As Integer
            Dim sOperator As String = Nothing
            Dim aLayerOIDs() As Integer = Nothing
            Dim bHasMeasureField As Boolean
            Dim sUploadedOperator As String = Nothing
            Dim nUploadedCount As Integer

            Dim pApLayer As ApLayer = Nothing
            Dim aFeatureOIDs() As Integer
            Dim pFeature As IFeature
            Dim aRows() As String
            Dim sFieldNames As String
            Dim sFieldName As String
            Dim htFieldIndexes As Hashtable
            Dim nFieldIndex As Integer
            Dim nRowIndex As Integer
            Dim pApLayerRef As ApLayer
            Dim pApNetworkLayers As ApLayers
            Dim pNetworkLayersNode As XmlNode
            Dim pApFieldLRCode As ApField
            Dim pApFieldMeasure As ApField
            Dim sInLRCodes As String
            Dim sTmp As String
            Dim sLRTraceCode As String
            Dim sNetworkName As String
            Dim pdColl As dCollection
            Dim sSort As String
            Dim iSortIndex As Integer
            Dim sbInCodes As System.Text.StringBuilder
            Dim sIndex As String

            ' The reference layer config and its feature class are looked up by name. If
            ' htLayerName2FC lacks that name, pLinearRefFeatureClass stays Nothing.
            pApLayerRef = CType(ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing, True), ApLayer)
            If Not pApLayerRef Is Nothing Then
                sLinearRefLayerName = pApLayerRef.Name
                htLayerName2FC = CType(ApConfigBasic.HashtableGetValue(htParams, "htLayerName2FC", Nothing, True), Hashtable)
                If Not htLayerName2FC Is Nothing Then
                    pLinearRefFeatureClass = CType(ApConfigBasic.HashtableGetValue(htLayerName2FC, sLinearRefLayerName, Nothing, True), IFeatureClass)
                End If
                ' The field indexes must be refreshed against the actual class before .index is
                ' read, because that index is used directly as a position in pFeature.Value when
                ' the code of each traced feature is read.
                pApLayerRef.Fields.UpdateFieldsIndex(CType(pLinearRefFeatureClass, ITable))
                pApFieldLRCode = pApLayerRef.Fields.GetApFieldByTagName("LinearRefCode")
                If Not pApFieldLRCode Is Nothing Then
                    lLinearRefCodeIndex = pApFieldLRCode.index
                End If
            End If

            ' HashtableGetDouble already yields a number, so the CStr and IsNumeric round trip
            ' always succeeds. A missing Measure leaves dMeasure at 0.
            sLRTraceCode = ApConfigBasic.HashtableGetString(htParams, "LinearRefCode", "")
            sTmp = CStr(ApConfigBasic.HashtableGetDouble(htParams, "Measure", 0))
            If IsNumeric(sTmp) Then
                dMeasure = CDbl(sTmp)
            End If
            ' Without a trace code, the related-table and uploaded-file queries are skipped
            ' entirely. The field tables for the linear-reference layer and for the other traced
            ' layers are still built.
            If sLRTraceCode <> "" Then
                bHasLRCode = True
            Else
                ApConfig.Write2Log("Reachcode value not found.", False, -1, True, "", Nothing)
            End If

            sNetworkName = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            ' An XPath predicate selects the NHDTrace Layers node whose TagName equals the network
            ' name. If no node matches, ConfigNodeNotFound and a message are placed in htParams
            ' and the method returns before building anything.
            pNetworkLayersNode = pApProgMgr.GetFunctionParamNode(pApProgMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']", "", "")
            If pNetworkLayersNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.", False)
                Return htParams
            End If
            pApNetworkLayers = ApConfigWork.apProgMgr.GetApLayers(pNetworkLayersNode, "TagName")

            ' The candidate related tables are the child layers configured under the
            ' linear-reference layer. They are only examined when a trace code exists.
            If bHasLRCode AndAlso Not pApLayerRef.ApLayers Is Nothing Then
                pApLayers = pApLayerRef.ApLayers
                If pApLayers.Count > 0 Then
                    If Trim(sRelatedLayers) <> "" Then
                        aRelatedLayers = sRelatedLayers.Split(",")
                    End If
                    ' Each child layer is matched case-insensitively and after trimming against
                    ' every entry of sRelatedLayers, using its Name, AliasName or TagName. For
                    ' example, the entry "Gages" selects a layer whose AliasName is "gages ". The
                    ' entry text is remembered per layer name, and it later becomes the key of
                    ' that layer's output.
                    For Each pApLayer In pApLayers.Values
                        If Not aRelatedLayers Is Nothing Then
                            For Each sTmp In aRelatedLayers
                                If Trim(UCase(pApLayer.Name)) = Trim(UCase(sTmp)) Or Trim(UCase(pApLayer.AliasName)) = Trim(UCase(sTmp)) Or Trim(UCase(pApLayer.TagName)) = Trim(UCase(sTmp)) Then
                                    pApSelectedLayers.Add(pApLayer, pApLayer.Name)
                                    ApConfigBasic.HashtableAddValue(htLayerName2RelatedName, pApLayer.Name, sTmp, True)
                                End If
                            Next
                        End If
                        ' The child tagged UPLOADEDLAYER is not queried here. It only supplies the
                        ' code and measure column names used when the uploaded file is read.
                        If Trim(UCase(pApLayer.TagName)) = "UPLOADEDLAYER" Then
                            Dim pApFieldUploadedLRCode As ApField = pApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                            If Not pApFieldUploadedLRCode Is Nothing Then
                                sLRCodeFieldName = pApFieldUploadedLRCode.Name
                            End If
                            Dim pApFieldUploadedMeasure As ApField = pApLayer.Fields.GetApFieldByTagName("Measure")
                            If Not pApFieldUploadedMeasure Is Nothing Then
                                sMeasureFieldName = pApFieldUploadedMeasure.Name
                            End If
                        End If
                    Next
                End If
            End If

            sInLRCodes = ""
            ' The OIDs of the traced features are stored in htParams under the reference layer's
            ' name. If there are none, the method returns with no report tables at all.
            aFeatureOIDs = CType(ApConfigBasic.HashtableGetValue(htParams, pApLayerRef.Name, Nothing, True), Integer())
            If aFeatureOIDs Is Nothing Then
                Return htParams
            End If
            ' With recycling set to False, each NextFeature returns a separate feature object, so
            ' the current feature stays valid while its values are read.
            pFeatureCursor = pLinearRefFeatureClass.GetFeatures(aFeatureOIDs, False)
            pFeature = pFeatureCursor.NextFeature()
            sFieldNames = ""
            nFieldIndex = 0
            htFieldIndexes = New Hashtable
            ' The column list comes from the configured fields that exist on the first feature's
            ' class. Configured fields that are missing are dropped. htFieldIndexes maps the
            ' output column position, as a string, to the class field index, as a string. For
            ' example, if fields A, B and C are configured and B is missing, the map holds "0"
            ' pointing to A's index and "1" pointing to C's index, and the header is "A|C".
            For Each pApField As ApField In pApLayerRef.Fields.Values
                sFieldName = pApField.Name
                If pFeature.Fields.FindField(sFieldName) > -1 Then
                    htFieldIndexes.Add(CStr(nFieldIndex), CStr(pFeature.Fields.FindField(sFieldName)))
                    If sFieldNames = "" Then
                        sFieldNames = sFieldName
                    Else
                        sFieldNames = sFieldNames & "|" & sFieldName
                    End If
                    nFieldIndex += 1
                End If
            Next
            ' The array holds one slot per requested OID plus slot 0 for the header, so index n+1
            ' belongs to the nth requested OID.
            ReDim aRows(aFeatureOIDs.Length)
            aRows(0) = sFieldNames
            nRowIndex = 0
            Dim lstLRCodes As New List(Of String)
            Do While Not pFeature Is Nothing
                If Not aFeatureOIDs Is Nothing Then
                    ' The code of every traced feature other than the trace's own is collected.
                    ' These codes become the IN list of the SQL filters below. The comparison
                    ' trims the value, but the untrimmed text is what gets stored, and duplicate
                    ' codes are kept.
                    If bHasLRCode AndAlso Not IsDBNull(pFeature.Value(CInt(lLinearRefCodeIndex))) Then
                        sTmp = CStr(pFeature.Value(CInt(lLinearRefCodeIndex)))
                        If Trim(sTmp) <> sLRTraceCode Then
                            lstLRCodes.Add(sTmp)
                        End If
                    End If
                    For nFieldIndex = 0 To htFieldIndexes.Count - 1
                        If sbRow Is Nothing Then
                            sbRow = New System.Text.StringBuilder
                            ' Appending the field value uses its ToString, so a DBNull value
                            ' contributes an empty cell between the pipes.
                            sbRow.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                        Else
                            sbRow.Append("|")
                            sbRow.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                        End If
                    Next
                    ' Rows are placed by the position of the OID in the requested array, not by
                    ' cursor order. For example, with aFeatureOIDs {7, 3, 9}, the feature with OID
                    ' 3 lands in aRows(2), so the table follows the order of the request.
                    sIndex = CStr(System.Array.IndexOf(aFeatureOIDs, pFeature.OID))
                    aRows(Int(sIndex) + 1) = sbRow.ToString()
                    sbRow = Nothing
                End If
                pFeature = pFeatureCursor.NextFeature()
            Loop
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' At most 5000 rows are published under the upper-cased layer name followed by
            ' "Fields". For larger results, only a Warning string is stored under the same name
            ' followed by "Warning", and the rows are discarded.
            If aFeatureOIDs.Length <= 5000 Then
                ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApLayerRef.Name)) & "Fields", aRows, True)
            Else
                ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApLayerRef.Name)) & "Warning", CStr(aFeatureOIDs.Length) & " features have been found, which exceeds the maximum number of features that may be displayed in the report (5000).", True)
            End If

            If bHasLRCode Then
                Dim pOleDbCommand As System.Data.OleDb.OleDbCommand
                Dim sCountSQL As String
                Dim sSQL As String
                Dim sSelectSQL As String
                Dim bFirstRow As Boolean
                Dim bHasOID As Boolean
                Dim nOIDOrdinal As Integer

                If Not pApSelectedLayers Is Nothing AndAlso pApSelectedLayers.Count > 0 Then
                    ' The OleDb connection string is read from the VectorLocation parameter of the
                    ' NHDTrace function config. A failed Open is only logged, after which each
                    ' layer's commands fail and are logged one by one.
                    sTmp = pApProgMgr.GetFunctionParam(pApProgMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_VectorLocation, "", "")
                    Dim sConnectionString As String = sTmp
                    pOleDbConnection = New System.Data.OleDb.OleDbConnection(sConnectionString)
                    Try
                        pOleDbConnection.Open()
                    Catch ex As Exception
                        ApConfig.Write2Log("Invalid connection string.", False, -1, True, "", Nothing)
                    End Try
                    For Each pApLayer In pApSelectedLayers.Values
                        pApFieldLRCode = pApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                        pApFieldMeasure = pApLayer.Fields.GetApFieldByTagName("Measure")
                        ' The first query reads the whole code column of the related table. Its
                        ' only purpose is to find which traced codes actually occur in that table,
                        ' so that the later IN list stays limited to those.
                        sSQL = "SELECT " & pApFieldLRCode.Name & " FROM " & pApLayer.Name
                        pOleDbCommand = New System.Data.OleDb.OleDbCommand(sSQL, pOleDbConnection)
                        ' A CommandTimeout of zero lets the command run with no time limit.
                        pOleDbCommand.CommandTimeout = 0
                        Try
                            ' If the reader cannot be created, pDataReader stays Nothing and this
                            ' layer is skipped. That holds because the reader is reset to Nothing
                            ' after each layer.
                            pDataReader = pOleDbCommand.ExecuteReader()
                        Catch ex As Exception
                            ApConfig.Write2Log("Build Trace Report: " & ex.Message, False, -1, True, "", Nothing)
                        End Try
                        sbInCodes = Nothing
                        If Not pDataReader Is Nothing Then
                            ' A code is appended once for every matching row, so the list can
                            ' repeat a code. The codes are joined without quotes, so they go into
                            ' SQL as bare literals. sInLRCodes is only overwritten when at least
                            ' one code matched.
                            Do While pDataReader.Read()
                                sTmp = CStr(pDataReader.GetValue(pDataReader.GetOrdinal(pApFieldLRCode.Name)))
                                If lstLRCodes.Contains(sTmp) Then
                                    If sbInCodes Is Nothing Then
                                        sbInCodes = New System.Text.StringBuilder
                                        sbInCodes.Append(sTmp)
                                    Else
                                        sbInCodes.Append(",")
                                        sbInCodes.Append(sTmp)
                                    End If
                                End If
                            Loop
                            If Not sbInCodes Is Nothing Then
                                sInLRCodes = sbInCodes.ToString()
                            End If
                            If Not pDataReader Is Nothing Then
                                If Not pDataReader.IsClosed Then
                                    pDataReader.Close()
                                End If
                                pDataReader = Nothing
                            End If
                            sbInCodes = Nothing
                            ' intDir 1 keeps the rows on the trace's own code whose measure is at
                            ' or above dMeasure. intDir 2 keeps those at or below it. intDir 3
                            ' drops the measure test. For any other value, sOperator keeps
                            ' whatever it held for the previous layer; on the first layer it is
                            ' Nothing, which VB treats as equal to an empty string.
                            If Not pApFieldLRCode Is Nothing AndAlso Not pApFieldMeasure Is Nothing Then
                                Select Case intDir
                                    Case "1"
                                        sOperator = " >= "
                                    Case "2"
                                        sOperator = " <= "
                                    Case "3"
                                        sOperator = ""
                                End Select
                                ' Worked example with sInLRCodes "101,102", trace code "100",
                                ' measure 42.5 and intDir 1. The clause becomes: ReachCode in
                                ' (101,102) or (ReachCode='100' and Measure >= 42.5). With intDir
                                ' 3 it becomes: ReachCode in (101,102,'100'). The trace code has
                                ' its single quotes doubled so that it stays one string literal.
                                If sOperator <> "" Then
                                    If Trim(sInLRCodes) <> "" Then
                                        sWhereClause = pApFieldLRCode.Name & " in (" & sInLRCodes & ") or (" & pApFieldLRCode.Name & "='" & Replace(sLRTraceCode, "'", "''") & "' and " & pApFieldMeasure.Name & sOperator & CStr(dMeasure) & ")  "
                                    Else
                                        sWhereClause = "(" & pApFieldLRCode.Name & "='" & Replace(sLRTraceCode, "'", "''") & "' and " & pApFieldMeasure.Name & sOperator & CStr(dMeasure) & ")  "
                                    End If
                                ElseIf Trim(sInLRCodes) <> "" Then
                                    sWhereClause = pApFieldLRCode.Name & " in (" & sInLRCodes & ",'" & Replace(sLRTraceCode, "'", "''") & "') "
                                Else
                                    sWhereClause = pApFieldLRCode.Name & "='" & Replace(sLRTraceCode, "'", "''") & "'"
                                End If
                            End If
                            nRowIndex = 0
                            Try
                                ' The row count is taken first because it sizes the row, sort and
                                ' OID arrays. A failed count is logged and leaves nRecordCount at
                                ' its earlier value.
                                sCountSQL = "SELECT COUNT(*) FROM " & pApLayer.Name & " WHERE " & sWhereClause
                                pOleDbCommand = New System.Data.OleDb.OleDbCommand(sCountSQL, pOleDbConnection)
                                pOleDbCommand.CommandTimeout = 0
                                nRecordCount = CInt(pOleDbCommand.ExecuteScalar())
                            Catch ex As Exception
                                ApConfig.Write2Log("Error count " & ex.Message, True, tStart, True, "", Nothing)
                            End Try
                            If nRecordCount > 0 Then
                                Try
                                    sSelectSQL = "SELECT * FROM " & pApLayer.Name & " WHERE " & sWhereClause
                                    pOleDbCommand = New System.Data.OleDb.OleDbCommand(sSelectSQL, pOleDbConnection)
                                    pOleDbCommand.CommandTimeout = 0
                                    pDataReader = pOleDbCommand.ExecuteReader()
                                    bFirstRow = True
                                    bHasOID = False
                                    nOIDOrdinal = -1
                                    Do While pDataReader.Read()
                                        ' The column layout is settled once, on the first row,
                                        ' because the reader exists only from that point on. Both
                                        ' OBJECTID and OID are tried. GetOrdinal throws when a
                                        ' name is absent, and the empty Catch then simply moves
                                        ' on. lRowCount is still zero at this stage, so the flag
                                        ' is set whenever a lookup succeeds.
                                        If bFirstRow Then
                                            Try
                                                nOIDOrdinal = pDataReader.GetOrdinal("OBJECTID")
                                                If lRowCount > -1 Then
                                                    bHasOID = True
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            If Not bHasOID Then
                                                Try
                                                    nOIDOrdinal = pDataReader.GetOrdinal("OID")
                                                    If lRowCount > -1 Then
                                                        bHasOID = True
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            ' aRows and dSortValues have nRecordCount+1 slots,
                                            ' with slot 0 kept for the header. aLayerOIDs is
                                            ' indexed from zero and has one slot per row.
                                            aRows = Nothing
                                            sSortFieldIndex = "-1"
                                            ReDim aRows(nRecordCount)
                                            ReDim dSortValues(nRecordCount)
                                            ReDim aLayerOIDs(nRecordCount - 1)
                                            htSortValue2Row = New Hashtable
                                            nFieldIndex = 0
                                            htFieldIndexes = New Hashtable
                                            sFieldNames = ""
                                            For Each pField As ApField In pApLayer.Fields.Values
                                                sFieldName = pField.Name
                                                sSort = ""
                                                ' The Sort entry comes from the field's additional
                                                ' parameters. ASC/ASCENDING or DESC/DESCENDING, in
                                                ' any case, marks that field as the sort column. If
                                                ' several fields carry a Sort entry, the last one
                                                ' wins. Because GetOrdinal throws rather than
                                                ' returning -1, a configured field that is missing
                                                ' from the table ends this layer through the
                                                ' surrounding Catch.
                                                pdColl = pField.GetAdditionalParams("", ";", "=", False)
                                                If Not pdColl Is Nothing Then
                                                    sSort = CStr(pdColl.GetValueString("Sort", ""))
                                                End If
                                                If pDataReader.GetOrdinal(sFieldName) > -1 Then
                                                    htFieldIndexes.Add(CStr(nFieldIndex), CStr(pDataReader.GetOrdinal(sFieldName)))
                                                    If Trim(UCase(sSort)) = "ASCENDING" Or Trim(UCase(sSort)) = "ASC" Then
                                                        sSortFieldIndex = CStr(pDataReader.GetOrdinal(sFieldName))
                                                        bAscending = True
                                                    ElseIf Trim(UCase(sSort)) = "DESCENDING" Or Trim(UCase(sSort)) = "DESC" Then
                                                        sSortFieldIndex = CStr(pDataReader.GetOrdinal(sFieldName))
                                                        bAscending = False
                                                    End If
                                                    If sFieldNames = "" Then
                                                        sFieldNames = sFieldName
                                                    Else
                                                        sFieldNames = sFieldNames & "|" & sFieldName
                                                    End If
                                                    nFieldIndex += 1
                                                End If
                                            Next
                                            bFirstRow = False
                                        End If
                                        sbRow = Nothing
                                        For nFieldIndex = 0 To htFieldIndexes.Count - 1
                                            ' A null value becomes an empty cell, so each row
                                            ' always has one cell per header column.
                                            If Not IsDBNull(pDataReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), "")))) Then
                                                sTmp = CStr(pDataReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                            Else
                                                sTmp = ""
                                            End If
                                            If sbRow Is Nothing Then
                                                sbRow = New System.Text.StringBuilder
                                                sbRow.Append(sTmp)
                                            Else
                                                sbRow.Append("|")
                                                sbRow.Append(sTmp)
                                            End If
                                            ' The sort value is stored in the same row slot as its
                                            ' text, then used as the key in htSortValue2Row to get
                                            ' the row text back after sorting. CDbl fails on
                                            ' non-numeric or null sort values, and that aborts
                                            ' this layer's report.
                                            If IsNumeric(sSortFieldIndex) AndAlso ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), "") = sSortFieldIndex Then
                                                dSortValues(nRowIndex + 1) = CDbl(pDataReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                            End If
                                        Next
                                        aRows(nRowIndex + 1) = sbRow.ToString()
                                        If bHasOID Then
                                            aLayerOIDs(nRowIndex) = CInt(pDataReader.GetValue(nOIDOrdinal))
                                        End If
                                        If sSortFieldIndex <> "-1" Then
                                            ApConfigBasic.HashtableAddValue(htSortValue2Row, dSortValues(nRowIndex + 1), sbRow.ToString(), True)
                                        End If
                                        nRowIndex += 1
                                        sbRow = Nothing
                                    Loop
                                    If Not pDataReader Is Nothing Then
                                        If Not pDataReader.IsClosed Then
                                            pDataReader.Close()
                                        End If
                                        pDataReader = Nothing
                                    End If
                                    ' Worked example with positive values. If rows 1 to 3 hold the
                                    ' sort values 5, 2 and 9, the array {0,5,2,9} sorts to
                                    ' {0,2,5,9}. Ascending order then reads indexes 1 to 3, giving
                                    ' rows 2, 5, 9. Descending order reads Length minus i, which
                                    ' is indexes 3, 2, 1, giving 9, 5, 2.
                                    If sSortFieldIndex <> "-1" Then
                                        System.Array.Sort(dSortValues)
                                        iSortIndex = 1
                                        If bAscending Then
                                            Do While iSortIndex <> dSortValues.Length
                                                aRows(iSortIndex) = ApConfigBasic.HashtableGetString(htSortValue2Row, dSortValues(iSortIndex), "")
                                                iSortIndex += 1
                                            Loop
                                        Else
                                            Do While iSortIndex <> dSortValues.Length
                                                aRows(iSortIndex) = ApConfigBasic.HashtableGetString(htSortValue2Row, dSortValues(dSortValues.Length - iSortIndex), "")
                                                iSortIndex += 1
                                            Loop
                                        End If
                                    End If
                                    ' The header is written after sorting, because the rewrite
                                    ' above fills only indexes from 1 upward.
                                    aRows(0) = sFieldNames
                                    ' The output key is the text that matched in sRelatedLayers,
                                    ' not the layer name. OIDs are stored under that key followed
                                    ' by "OIDs", in the same order the rows were read.
                                    sTmp = ApConfigBasic.HashtableGetString(htLayerName2RelatedName, pApLayer.Name, "")
                                    ApConfigBasic.HashtableAddValue(htParams, sTmp, aRows, False)
                                    If bHasOID Then
                                        ApConfigBasic.HashtableAddValue(htParams, sTmp & "OIDs", aLayerOIDs, False)
                                    End If
                                Catch ex As Exception
                                    ApConfig.Write2Log("BuildTraceReport error " & ex.ToString(), False, -1, True, "", Nothing)
                                End Try
                            End If
                        End If
                    Next
                    ' The shared connection is closed once all selected layers are done. The
                    ' Finally block also closes it if an exception escapes earlier.
                    If Not pOleDbConnection Is Nothing Then
                        If pOleDbConnection.State = ConnectionState.Open OrElse pOleDbConnection.State = ConnectionState.Connecting Then
                            pOleDbConnection.Close()
                        End If
                        pOleDbConnection.Dispose()
                        pOleDbConnection = Nothing
                    End If
                End If

                If sUploadedLayer <> "" Then
                    Dim aUploadedLayer() As String
                    Dim sUploadedFile As String = ""
                    ' The part before the pipe names the tables and the part after it is the file
                    ' path. Without a pipe, the index lookup throws, the path stays empty, and the
                    ' uploaded layer is ignored.
                    aUploadedLayer = Split(sUploadedLayer, "|")
                    Try
                        sUploadedFile = aUploadedLayer(1)
                    Catch ex As Exception
                    End Try
                    If sUploadedFile <> "" Then
                        If ApConfigBasic.fileExist(sUploadedFile, 0) Then
                            Dim sFileExtension As String
                            Dim sFilePath As String = ApConfigBasic.GetFilePath(sUploadedFile)
                            sFileExtension = ApConfigBasic.GetFileExtension(sUploadedFile, True)
                            Dim sUploadedTable As String = ApConfigBasic.GetFileName(sUploadedFile, "", "", "")
                            sFileExtension = sFileExtension.ToLower()
                            Dim sUploadedConnectionString As String = ""
                            ' For dBASE, Jet treats the folder as the database and the file name,
                            ' without its extension, as the table name. For an .mdb file, the
                            ' tables are listed in the part before the pipe. Any other extension
                            ' leaves the connection string empty, and the file is skipped without
                            ' a log entry.
                            If sFileExtension.Equals(".dbf") Then
                                Dim nDotIndex As Integer = sUploadedTable.LastIndexOf(".")
                                sUploadedTable = sUploadedTable.Substring(0, nDotIndex)
                                sUploadedConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & sFilePath & ";Extended Properties=""DBASE IV;"";"
                            ElseIf sFileExtension.Equals(".mdb") Then
                                sUploadedConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sUploadedFile & ";"
                                sUploadedTable = aUploadedLayer(0)
                            End If
                            If sUploadedConnectionString <> "" Then
                                pOleDbConnection = New System.Data.OleDb.OleDbConnection(sUploadedConnectionString)
                                Try
                                    pOleDbConnection.Open()
                                    Dim pUploadedReader As System.Data.OleDb.OleDbDataReader
                                    ' Each comma-separated table has its own Try, so a failure on
                                    ' one table is logged and the next table is still processed.
                                    For Each sUploadedTableItem As String In sUploadedTable.Split(","c)
                                        Try
                                            sUploadedTable = sUploadedTableItem
                                            Dim sUploadedSQL As String = "SELECT * FROM " & QuoteUploadedTableName(sUploadedTable)
                                            Dim pUploadedCommand As New System.Data.OleDb.OleDbCommand(sUploadedSQL, pOleDbConnection)
                                            pUploadedCommand.CommandTimeout = 0
                                            pUploadedReader = pUploadedCommand.ExecuteReader()
                                            lRowCount = 0
                                            sbInCodes = Nothing
                                            sInLRCodes = ""
                                            Dim sUploadedWhereClause As String
                                            Dim sUploadedCountSQL As String
                                            Do While pUploadedReader.Read()
                                                ' lRowCount is used here as a first-row flag. If the
                                                ' code column is missing, a warning is logged and
                                                ' stored under the upper-cased table name followed
                                                ' by "Warning". The GetOrdinal lookup just below
                                                ' then throws, which ends work on this table through
                                                ' the per-table Catch.
                                                If lRowCount = 0 Then
                                                    Try
                                                        pUploadedReader.GetOrdinal(sLRCodeFieldName)
                                                    Catch ex As Exception
                                                        ApConfig.Write2Log("Linear reference field " & sLRCodeFieldName & " no found in uploaded layer " & sUploadedTableItem & ".", False, -1, True, "", Nothing)
                                                        ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(sUploadedTableItem)) & "Warning", "Linear reference field " & sLRCodeFieldName & " no found in uploaded layer " & sUploadedTableItem & ".", True)
                                                    End Try
                                                    Try
                                                        pUploadedReader.GetOrdinal(sMeasureFieldName)
                                                        bHasMeasureField = True
                                                    Catch ex As Exception
                                                        bHasMeasureField = False
                                                        ApConfig.Write2Log("Linear reference measure field " & sMeasureFieldName & " no found in uploaded layer " & sUploadedTableItem & ".", False, -1, True, "", Nothing)
                                                    End Try
                                                    lRowCount += 1
                                                End If
                                                ' Unlike the related-table path, here every matching
                                                ' code is wrapped in single quotes, with embedded
                                                ' quotes doubled. For example, the codes 101 and 102
                                                ' become '101','102'.
                                                sTmp = CStr(pUploadedReader.GetValue(pUploadedReader.GetOrdinal(sLRCodeFieldName)))
                                                If lstLRCodes.Contains(sTmp) Then
                                                    If sbInCodes Is Nothing Then
                                                        sbInCodes = New System.Text.StringBuilder
                                                        sbInCodes.Append("'")
                                                        sbInCodes.Append(Replace(sTmp, "'", "''"))
                                                        sbInCodes.Append("'")
                                                    Else
                                                        sbInCodes.Append(",")
                                                        sbInCodes.Append("'")
                                                        sbInCodes.Append(Replace(sTmp, "'", "''"))
                                                        sbInCodes.Append("'")
                                                    End If
                                                End If
                                            Loop
                                            If Not sbInCodes Is Nothing Then
                                                sInLRCodes = sbInCodes.ToString()
                                            End If
                                            ' The reader is closed before the count and select
                                            ' commands below run on the same connection.
                                            pUploadedReader.Close()
                                            sbInCodes = Nothing
                                            ' When the uploaded table has no measure column, the
                                            ' direction is ignored and every row on the trace code
                                            ' or on a matching code is selected.
                                            If bHasMeasureField Then
                                                Select Case intDir
                                                    Case "1"
                                                        sUploadedOperator = " >= "
                                                    Case "2"
                                                        sUploadedOperator = " <= "
                                                    Case "3"
                                                        sUploadedOperator = ""
                                                End Select
                                            Else
                                                sUploadedOperator = ""
                                            End If
                                            If sUploadedOperator <> "" Then
                                                If Trim(sInLRCodes) <> "" Then
                                                    sUploadedWhereClause = sLRCodeFieldName & " in (" & sInLRCodes & ") or (" & sLRCodeFieldName & "='" & Replace(sLRTraceCode, "'", "''") & "' and " & sMeasureFieldName & sUploadedOperator & CStr(dMeasure) & ")  "
                                                Else
                                                    sUploadedWhereClause = "(" & sLRCodeFieldName & "='" & Replace(sLRTraceCode, "'", "''") & "' and " & sMeasureFieldName & sUploadedOperator & CStr(dMeasure) & ")  "
                                                End If
                                            ElseIf Trim(sInLRCodes) <> "" Then
                                                sUploadedWhereClause = sLRCodeFieldName & " in (" & sInLRCodes & ",'" & Replace(sLRTraceCode, "'", "''") & "') "
                                            Else
                                                sUploadedWhereClause = sLRCodeFieldName & "='" & Replace(sLRTraceCode, "'", "''") & "'"
                                            End If
                                            nRowIndex = 0
                                            Try
                                                sUploadedCountSQL = "SELECT COUNT(*) FROM " & QuoteUploadedTableName(sUploadedTable) & " WHERE " & sUploadedWhereClause
                                                Dim pUploadedCountCommand As New System.Data.OleDb.OleDbCommand(sUploadedCountSQL, pOleDbConnection)
                                                pUploadedCountCommand.CommandTimeout = 0
                                                nUploadedCount = CInt(pUploadedCountCommand.ExecuteScalar())
                                            Catch ex As Exception
                                                ApConfig.Write2Log("Error count " & ex.Message, True, tStart, True, "", Nothing)
                                            End Try
                                            If nUploadedCount > 0 Then
                                                Try
                                                    Dim sUploadedSelectSQL As String = "SELECT * FROM " & QuoteUploadedTableName(sUploadedTable) & " WHERE " & sUploadedWhereClause
                                                    Dim pUploadedSelectCommand As New System.Data.OleDb.OleDbCommand(sUploadedSelectSQL, pOleDbConnection)
                                                    pUploadedSelectCommand.CommandTimeout = 0
                                                    pUploadedReader = pUploadedSelectCommand.ExecuteReader()
                                                    Dim bUploadedFirstRow As Boolean = True
                                                    Do While pUploadedReader.Read()
                                                        If bUploadedFirstRow Then
                                                            aRows = Nothing
                                                            ' Nothing in this path marks a sort column, so
                                                            ' sSortFieldIndex stays "-1" and the rows keep the
                                                            ' reader's order.
                                                            sSortFieldIndex = "-1"
                                                            ReDim aRows(nUploadedCount)
                                                            ReDim dSortValues(nUploadedCount)
                                                            htSortValue2Row = New Hashtable
                                                            nFieldIndex = 0
                                                            htFieldIndexes = New Hashtable
                                                            sFieldNames = ""
                                                            nFieldIndex = 0
                                                            ' All columns of the uploaded table are reported
                                                            ' except those of type Byte[]. htFieldIndexes.Count
                                                            ' serves as the next output position, so the skipped
                                                            ' columns leave no gaps.
                                                            For nFieldIndex = 0 To pUploadedReader.FieldCount - 1
                                                                If pUploadedReader.GetFieldType(nFieldIndex).ToString() <> "System.Byte[]" Then
                                                                    sFieldName = pUploadedReader.GetName(nFieldIndex)
                                                                    htFieldIndexes.Add(CStr(htFieldIndexes.Count), CStr(pUploadedReader.GetOrdinal(sFieldName)))
                                                                    If sFieldNames = "" Then
                                                                        sFieldNames = sFieldName
                                                                    Else
                                                                        sFieldNames = sFieldNames & "|" & sFieldName
                                                                    End If
                                                                End If
                                                            Next
                                                            bUploadedFirstRow = False
                                                        End If
                                                        sbRow = Nothing
                                                        For nFieldIndex = 0 To htFieldIndexes.Count - 1
                                                            If Not IsDBNull(pUploadedReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), "")))) Then
                                                                sTmp = CStr(pUploadedReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                                            Else
                                                                sTmp = ""
                                                            End If
                                                            If sbRow Is Nothing Then
                                                                sbRow = New System.Text.StringBuilder
                                                                sbRow.Append(sTmp)
                                                            Else
                                                                sbRow.Append("|")
                                                                sbRow.Append(sTmp)
                                                            End If
                                                            If IsNumeric(sSortFieldIndex) AndAlso ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), "") = sSortFieldIndex Then
                                                                dSortValues(nRowIndex + 1) = CDbl(pUploadedReader.GetValue(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                                            End If
                                                        Next
                                                        aRows(nRowIndex + 1) = sbRow.ToString()
                                                        If sSortFieldIndex <> "-1" Then
                                                            ApConfigBasic.HashtableAddValue(htSortValue2Row, dSortValues(nRowIndex + 1), sbRow.ToString(), True)
                                                        End If
                                                        nRowIndex += 1
                                                        sbRow = Nothing
                                                    Loop
                                                    pUploadedReader.Close()
                                                    If sSortFieldIndex <> "-1" Then
                                                        System.Array.Sort(dSortValues)
                                                        iSortIndex = 1
                                                        If bAscending Then
                                                            Do While iSortIndex <> dSortValues.Length
                                                                aRows(iSortIndex) = ApConfigBasic.HashtableGetString(htSortValue2Row, dSortValues(iSortIndex), "")
                                                                iSortIndex += 1
                                                            Loop
                                                        Else
                                                            Do While iSortIndex <> dSortValues.Length
                                                                aRows(iSortIndex) = ApConfigBasic.HashtableGetString(htSortValue2Row, dSortValues(dSortValues.Length - iSortIndex), "")
                                                                iSortIndex += 1
                                                            Loop
                                                        End If
                                                    End If
                                                    aRows(0) = sFieldNames
                                                    ' The rows are stored under the table name as it
                                                    ' appeared in the comma list, before bracket
                                                    ' quoting.
                                                    ApConfigBasic.HashtableAddValue(htParams, sUploadedTable, aRows, False)
                                                Catch ex As Exception
                                                    ApConfig.Write2Log("BuildTraceReport error " & ex.ToString(), False, -1, True, "", Nothing)
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            ApConfig.Write2Log("Build Trace Report: Error building report for uploaded layer " & sUploadedTableItem & ": " & ex.ToString(), False, -1, True, "", Nothing)
                                        End Try
                                    Next
                                Catch ex As Exception
                                    ApConfig.Write2Log("Invalid connection string: " & sUploadedConnectionString, False, -1, True, "", Nothing)
                                End Try
                                If Not pOleDbConnection Is Nothing Then
                                    If pOleDbConnection.State = ConnectionState.Open OrElse pOleDbConnection.State = ConnectionState.Connecting Then
                                        pOleDbConnection.Close()
                                    End If
                                    pOleDbConnection.Dispose()
                                    pOleDbConnection = Nothing
                                End If
                            End If
                        Else
                            ApConfig.Write2Log("Uploaded file " & sUploadedFile & " does not exist.", False, -1, True, "", Nothing)
                        End If
                    End If
                End If
            End If

            ' Last phase: every other layer with OIDs in htParams gets a field table. Its columns
            ' come from the network layer configuration that has the same name. Rows follow cursor
            ' order, not the order of the OIDs, and no 5000-row limit applies.
            For Each oKey As Object In htLayerName2FC.Keys
                sTmp = CStr(oKey)
                If sTmp <> sLinearRefLayerName Then
                    If Not htLayerName2FC Is Nothing Then
                        pFeatureClass = CType(ApConfigBasic.HashtableGetValue(htLayerName2FC, sTmp, Nothing, True), IFeatureClass)
                    End If
                    aFeatureOIDs = CType(ApConfigBasic.HashtableGetValue(htParams, sTmp, Nothing, True), Integer())
                    If Not aFeatureOIDs Is Nothing Then
                        pFeatureCursor = pFeatureClass.GetFeatures(aFeatureOIDs, False)
                        pFeature = pFeatureCursor.NextFeature()
                        sFieldNames = ""
                        nFieldIndex = 0
                        htFieldIndexes = New Hashtable
                        aRows = Nothing
                        ' If the first feature is missing, no fields are mapped and the header
                        ' stays empty. If there is no config layer for this name, aRows is never
                        ' sized.
                        pApLayerRef = pApNetworkLayers.GetApLayerByName(sTmp)
                        If Not pApLayerRef Is Nothing Then
                            If Not pFeature Is Nothing Then
                                For Each pApField As ApField In pApLayerRef.Fields.Values
                                    sFieldName = pApField.Name
                                    If pFeature.Fields.FindField(sFieldName) > -1 Then
                                        htFieldIndexes.Add(CStr(nFieldIndex), CStr(pFeature.Fields.FindField(sFieldName)))
                                        If sFieldNames = "" Then
                                            sFieldNames = sFieldName
                                        Else
                                            sFieldNames = sFieldNames & "|" & sFieldName
                                        End If
                                        nFieldIndex += 1
                                    End If
                                Next
                            End If
                            ReDim aRows(aFeatureOIDs.Length)
                            aRows(0) = sFieldNames
                        End If
                        nRowIndex = 0
                        Do While Not pFeature Is Nothing
                            If Not aFeatureOIDs Is Nothing Then
                                For nFieldIndex = 0 To htFieldIndexes.Count - 1
                                    If sbRow Is Nothing Then
                                        sbRow = New System.Text.StringBuilder
                                        sbRow.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                    Else
                                        sbRow.Append("|")
                                        sbRow.Append(pFeature.Value(CInt(ApConfigBasic.HashtableGetString(htFieldIndexes, CStr(nFieldIndex), ""))))
                                    End If
                                Next
                                aRows(nRowIndex + 1) = sbRow.ToString()
                                sbRow = Nothing
                                nRowIndex += 1
                            End If
                            pFeature = pFeatureCursor.NextFeature()
                        Loop
                        If Not pFeatureCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If
                        ' The table is published under the upper-cased config layer name followed
                        ' by "Fields", the same key pattern used for the linear-reference layer.
                        ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pApLayerRef.Name)) & "Fields", aRows, True)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception that escapes is logged, and htParams is still returned with every
            ' entry added before the failure.
            ApConfig.Write2Log("BuildTraceReport: " & ex.ToString, True, -1, True, "", Nothing)
        Finally

            ' Cursors and connections still open after an early exit are released here. This runs
            ' whether or not an exception occurred.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pOleDbConnection Is Nothing Then
                If pOleDbConnection.State = ConnectionState.Open OrElse pOleDbConnection.State = ConnectionState.Connecting Then
                    pOleDbConnection.Close()
                End If
                pOleDbConnection.Dispose()
                pOleDbConnection = Nothing
            End If

            If (lLogFlags And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOp BuildTraceReport", True, tStart, True, "", Nothing)
            End If

            ' A full garbage collection is forced on every call.
            System.GC.Collect()
        End Try

        Return htParams
    End Function

    ''' <summary>
    ''' Trims the name and wraps it in brackets so that Jet accepts table names containing spaces or
    ''' other special characters. An empty name, or one that contains a bracket, throws an
    ''' ArgumentException, which the per-table Catch of the caller logs.
    ''' </summary>
    Private Shared Function QuoteUploadedTableName(ByVal sTableName As String) As String
        Dim sName As String = Trim(sTableName)
        If sName = "" OrElse sName.IndexOfAny(New Char() {"["c, "]"c}) > -1 Then
            Throw New ArgumentException("Invalid table name " & sTableName & ".")
        End If
        Return "[" & sName & "]"
    End Function

End Class
