' Recomputes regional streamflow results from an earlier result XML document that already holds
' one NSSproject fragment per region. Those fragments are first collected by region name, and then
' the configured region layers are walked in order. For each layer not flagged as undefined, the
' code stores the layer's display settings, runs CalculateFlow on that region's fragment, and
' matches the configured watershed-area field to an NSS area parameter through the GISParameters
' table; BuildResultXML is then called for the layer. Everything passes through htParams: input
' keys, per-region keys and output keys (RETURNCODE, RETURNMSG, NSSAREATAG, LASTREGION) are all
' held there, and the same table is returned. doRecomputeFlows can load configuration from
' XMLCONFIG before it delegates here.
Option Strict Off
Imports System.Xml
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports libStreamstatsDB

Partial Public Class ExtractParams

#Region "via server code"
    ''' <summary>
    ''' Reads XMLSTRING, HASUNDEFINEDREGION and ISUNDEFINEDREGION from htParams and writes its
    ''' results back into the same table, which is also the return value.
    ''' </summary>
    Public Shared Function RecomputeFlows(ByVal htParams As Hashtable, Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        ' Start time in ticks, used by the Finally block to report how long the call took.
        Dim t1 As Long = Date.Now.Ticks
        Dim oXmlResult As XmlDocument
        Dim pSelectedRegionTypes As Integer
        Dim filteredRegionLayers As ApLayers
        Dim pMap As IMap
        Dim sNullNSSProjectReturnMsg As String
        Dim State As String
        Dim pNSSAreaParamValues As dCollection
        Dim pTextDB As nssProject
        Dim bCalculateFlow As Boolean
        ' The reader and connection are declared outside the Try so the Finally block can still
        ' close them after an early exit or an exception.
        Dim dbReader As OleDbDataReader = Nothing
        Dim dbConnection As OleDbConnection = Nothing
        Try
            Dim sXMLdocument As String = ApConfigBasic.HashtableGetString(htParams, "XMLSTRING", "")
            If sXMLdocument <> "" Then
                oXmlResult = New XmlDocument
                oXmlResult.XmlResolver = Nothing
                ' XmlDocument.Load treats XMLSTRING as a file path or URI, not as XML text,
                ' whereas the per-region fragments further down are parsed with LoadXml.
                oXmlResult.Load(sXMLdocument)
            End If

            'get regional flows from results XML
            Dim pNssFlows As New Hashtable
            ' Expected shape: Streamstats/STREAMFLOWS, whose children are region elements with a
            ' name attribute, each holding an NSSproject child whose outer XML is stored under
            ' that region name.
            Dim streamStatsFlows As XmlNodeList = oXmlResult.SelectNodes("Streamstats/STREAMFLOWS")
            For Each rf As XmlElement In streamStatsFlows
                Dim nssRegions As XmlNodeList = rf.ChildNodes
                For Each regionXml As XmlElement In nssRegions
                    Dim regionName As String = regionXml.GetAttribute("name")
                    Dim childrenNodes As XmlNodeList = regionXml.ChildNodes
                    For Each cn As XmlElement In childrenNodes
                        Dim nssDoc As String
                        If cn.Name = "NSSproject" Then
                            nssDoc = cn.OuterXml   ' Now regional NSSproject contains complete flows
                            ApConfigBasic.HashtableAddValue(pNssFlows, regionName, nssDoc, True)
                        End If
                    Next
                Next
            Next

            ' The RegionLayers list comes from the WshParams configuration node; without it the
            ' method records a system error and leaves the Try, so the Finally block still runs
            ' and htParams is still returned.
            Dim pApFunctionNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_LayersNode & "[@TagName='RegionLayers']", "", "")
            If pApFunctionNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Region layers node not found.", False)
                Exit Try
            End If
            Dim pApRegionLayers As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pApFunctionNode, "TagName")
            Dim currentCount As Integer

            currentCount = 0

            Dim intRegionCount As Integer = pApRegionLayers.Count
            ' LASTREGION is reset before the loop and is set True only when currentCount reaches
            ' intRegionCount, so later calls can tell when the final region is being handled.
            ApConfigBasic.HashtableAddValue(htParams, "LASTREGION", False, True) 'initialize hidden dynamic value
            Dim hasUndefinedRegion, isUndefinedRegion As Hashtable
            ' Both are nested tables keyed by the trimmed, upper-cased layer tag; each lookup
            ' below is wrapped in its own Try, so a missing table or key gives False.
            hasUndefinedRegion = ApConfigBasic.HashtableGetValue(htParams, "HASUNDEFINEDREGION", Nothing, True)
            isUndefinedRegion = ApConfigBasic.HashtableGetValue(htParams, "ISUNDEFINEDREGION", Nothing, True)
            If intRegionCount > 0 Then
                'process filtering if selected regions are in only one type of Arc hydro regions layer
                If pSelectedRegionTypes > 0 Then
                    filteredRegionLayers = New ApLayers
                    For Each pRL As ApLayer In pApRegionLayers.Values
                        'Check if this layer should be excluded
                        Dim bExcludeThisLayer As Boolean = False
                        Dim sExcludeLayer As String = ""
                        Dim iExcludeLayer As Integer = -1
                        ' Additional params are parsed as semicolon-separated name=value pairs.
                        Dim dColAdditionalParams As dCollection = pRL.GetAdditionalParams("", ";", "=", False)
                        If Not dColAdditionalParams Is Nothing Then
                            sExcludeLayer = dColAdditionalParams.GetValueString("EXCLUDECODE", "")
                            If IsNumeric(sExcludeLayer) Then
                                iExcludeLayer = CInt(sExcludeLayer)
                            End If
                        End If
                        If iExcludeLayer > 0 Then
                            If (pSelectedRegionTypes And iExcludeLayer) = iExcludeLayer Then
                                bExcludeThisLayer = True
                            End If
                        End If
                        If Not bExcludeThisLayer Then
                            filteredRegionLayers.Add(pRL, pRL.TagName) 'this layer should be processed
                        End If
                    Next
                    If Not filteredRegionLayers Is Nothing Then pApRegionLayers = filteredRegionLayers
                    ' The count is recomputed after filtering so the LASTREGION test matches the
                    ' filtered list.
                    intRegionCount = pApRegionLayers.Count  'reflects only selected region type
                End If

                Dim bIsUrban As Boolean = False
                For Each pRL As ApLayer In pApRegionLayers.Values
                    Dim bBuildResult As Boolean = True
                    bIsUrban = False
                    Dim bIsUndefinedRegion, bHasUndefinedRegion As Boolean
                    bIsUndefinedRegion = False
                    bHasUndefinedRegion = False
                    Dim regionType As String = Trim(UCase(pRL.TagName))
                    ' currentCount grows for every layer, undefined ones included, so it stays in
                    ' step with intRegionCount.
                    currentCount += 1   'current number used to detect last layer processed
                    Try
                        'is undefined region
                        bIsUndefinedRegion = CBool(ApConfigBasic.HashtableGetValue(isUndefinedRegion, regionType, False, True))
                    Catch ex As Exception
                        bIsUndefinedRegion = False
                    End Try
                    Try
                        bHasUndefinedRegion = CBool(ApConfigBasic.HashtableGetValue(hasUndefinedRegion, regionType, False, True))
                    Catch ex As Exception
                        bHasUndefinedRegion = False 'not found for this region, assume default=False
                    End Try

                    ' Undefined regions skip the whole recomputation but still reach
                    ' BuildResultXML below with bIsUndefinedRegion set to True.
                    If Not bIsUndefinedRegion Then  'undefined region will never be processed again
                        Dim dc As dCollection

                        'get flows display control values
                        Dim fdo As String = ""
                        dc = pRL.GetAdditionalParams("", ";", "=", False)
                        fdo = ""
                        Dim pbt As String = ""
                        dc = pRL.GetAdditionalParams("", ";", "=", False)
                        If Not dc Is Nothing Then
                            fdo = dc.GetValueString("FLOWSDISPLAYORDER", "")
                            pbt = dc.GetValueString("PROBABILITY", "")
                            'get indicator for region Urban index
                            Dim sIsUrban As String = dc.GetValueString("URBAN", "")
                            ' Per-region settings are stored under the upper-cased tag as a
                            ' prefix; for example, tag "Rural " gives the key
                            ' "RURALFLOWSDISPLAYORDER".
                            ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pRL.TagName)) & "FLOWSDISPLAYORDER", fdo, True)
                            ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pRL.TagName)) & "PROBABILITY", pbt, True)
                            ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(pRL.TagName)) & "URBAN", sIsUrban, True)
                            ' URBAN is case-insensitive; only "1" or "TRUE" marks the region as
                            ' urban, and any other value leaves it rural.
                            If Trim(UCase(sIsUrban)) = "1" Or Trim(UCase(sIsUrban)) = "TRUE" Then
                                bIsUrban = True
                            End If
                        End If
                        ' REGIONDESC, and REGIONTYPE further down, are single shared keys that are
                        ' overwritten on each pass, so they always describe the region currently
                        ' being processed.
                        ApConfigBasic.HashtableAddValue(htParams, "REGIONDESC", Trim(pRL.Desc), True)
                        If currentCount = intRegionCount Then ApConfigBasic.HashtableAddValue(htParams, "LASTREGION", True, True)
                        ' The fragment is looked up by the trimmed, upper-cased layer tag, so the
                        ' region name in the result XML has to match that key.
                        Dim sXMLdoc As String = ApConfigBasic.HashtableGetString(pNssFlows, regionType, sNullNSSProjectReturnMsg)
                        If sXMLdoc = "" Then
                            If Not messages Is Nothing Then
                                messages.AddWarning("No scenario found for region " & regionType & ".")
                                ' bBuildResult is cleared only when a messages sink exists;
                                ' without one, BuildResultXML still runs for a region that has no
                                ' fragment.
                                bBuildResult = False
                            End If
                        Else
                            ' CalculateFlow receives the name of the htParams key that holds the
                            ' fragment, not the XML itself; BuildResultXML later gets the same key
                            ' name.
                            Dim ParamName As String = regionType & "XMLSTRING"
                            ApConfigBasic.HashtableAddValue(htParams, regionType & "XMLSTRING", sXMLdoc, True)
                            bCalculateFlow = CalculateFlow(htParams, ParamName, "", bIsUrban)
                            If bCalculateFlow = False AndAlso sNullNSSProjectReturnMsg <> "" AndAlso Not messages Is Nothing Then messages.AddWarning(sNullNSSProjectReturnMsg)
                            ApConfigBasic.HashtableAddValue(htParams, "REGIONTYPE", regionType, True)
                            Dim regionFieldIsWshdarea As String = ""
                            ' The watershed-area code defaults to "1" unless the layer's
                            ' ISWATERSHEDAREA overrides it.
                            Dim isWshdArea As String = "1"
                            If Not pRL.GetAdditionalParams("", ";", "=", False) Is Nothing Then
                                If Trim(pRL.GetAdditionalParams("", ";", "=", False).GetValueString("ISWATERSHEDAREA", "")) <> "" Then
                                    isWshdArea = Trim(pRL.GetAdditionalParams("", ";", "=", False).GetValueString("ISWATERSHEDAREA", ""))
                                End If
                            End If
                            pApFunctionNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
                            If Not pApFunctionNode Is Nothing Then
                                Dim pApRegionFields As ApFields = ApConfigWork.apProgMgr.GetApFields(pApFunctionNode)
                                ' The loop does not exit, so the last field whose ISWATERSHEDAREA
                                ' matches wins. Example: with layer code "2" and fields A=1 and
                                ' B=2, regionFieldIsWshdarea becomes B's tag.
                                For Each pRF As ApField In pApRegionFields.Values
                                    dc = pRF.GetAdditionalParams("", ";", "=", False)
                                    If Not dc Is Nothing Then
                                        If Trim(UCase(dc.GetValueString("ISWATERSHEDAREA", ""))) = Trim(UCase(isWshdArea)) Then
                                            regionFieldIsWshdarea = pRF.TagName
                                        End If
                                    End If
                                Next

                            End If
                            ' The fragment is parsed again to read the root state attribute and
                            ' the NSSRegion names under NSSScenario. State keeps its previous
                            ' value when there is no NSSproject root.
                            oXmlResult = New XmlDocument
                            oXmlResult.XmlResolver = Nothing
                            oXmlResult.LoadXml(sXMLdoc)
                            Dim oAreaNodes As XmlNode = oXmlResult.SelectSingleNode("NSSproject")
                            If Not oAreaNodes Is Nothing Then
                                State = oAreaNodes.Attributes.GetNamedItem("state").InnerXml
                            End If
                            'get list of available regional flows
                            Dim xmlNodeList As XmlNodeList = oXmlResult.SelectNodes("NSSproject/NSSScenario/NSSRegion")
                            Dim regionFlows As New dCollection
                            If Not xmlNodeList Is Nothing Then
                                Dim xn As XmlElement
                                For Each xn In xmlNodeList
                                    Dim rCode As String = xn.GetAttribute("name")
                                    ' Each region name is used as both key and value, so
                                    ' regionFlows works as a set of the region codes present in
                                    ' this fragment.
                                    regionFlows.Add(rCode, rCode)
                                Next
                            End If

                            oXmlResult = Nothing
                            Dim oExtractParams As ExtractParams = New ExtractParams

                            Dim pNSSAreaParamNames As New dCollection

                            Dim dbPathName As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSDBDataPath", "", "")
                            ' When NSSDBDataPath is blank, StreamStatsDB.mdb in the application
                            ' folder is used instead.
                            If Trim(dbPathName) = "" Then dbPathName = ApConfig.AppPath() & "StreamStatsDB.mdb"
                            'open StreamStats Data Access database
                            If Not pTextDB Is Nothing AndAlso Not pTextDB.DB.DB Is Nothing Then pTextDB.DB.DB.Close()
                            pTextDB = New nssProject
                            pTextDB.LoadNSSdatabase(dbPathName)
                            pTextDB.UserMessage("SuppressMessages", MsgBoxStyle.OkOnly, "NSS")
                            ' The keys of the returned collection are used as IDs in the
                            ' GISParameters query, and the value of the matching key becomes
                            ' NSSAREATAG.
                            pNSSAreaParamNames = GetNSSAreaParameters(State, regionFlows, pTextDB, pNSSAreaParamValues)
                            If Not pNSSAreaParamNames Is Nothing Then
                                Dim regionKey As String = ""
                                'Going to use a connection to the ArcHydroSchema.mdb as an alternative
                                Dim ahConnString As String = ""
                                Dim nssRegionsDBPath As String = ""
                                ' This setting is used only as the Data Source path, with the
                                ' provider prefixed here; a blank setting means ArcHydroSchema.mdb
                                ' in the application folder.
                                nssRegionsDBPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSRegionsConnectionString", "", "")
                                If Trim(nssRegionsDBPath) = "" Then
                                    ahConnString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                                    ahConnString = ahConnString & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"

                                Else
                                    ahConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & nssRegionsDBPath
                                End If
                                dbConnection = New OleDbConnection
                                dbConnection.ConnectionString = ahConnString
                                'Try open the connection using Microsoft.ACE.OLEDB.12.0
                                Try
                                    ' The ACE 12.0 provider is tried first; if it fails, the Jet
                                    ' 4.0 provider is tried with the same data source.
                                    dbConnection.Open()
                                Catch ex As Exception
                                    'Try open the connection using Microsoft.Jet.OLEDB.4.0
                                    Try
                                        If nssRegionsDBPath = "" Then
                                            ahConnString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                                            ahConnString = ahConnString & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"
                                        Else
                                            ahConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & nssRegionsDBPath
                                        End If
                                        dbConnection.Dispose()
                                        dbConnection = New OleDbConnection
                                        dbConnection.ConnectionString = ahConnString
                                        dbConnection.Open()
                                    Catch ex1 As Exception
                                        ' When both providers fail, the error text goes to
                                        ' RETURNMSG and the function exits at once; the Finally
                                        ' block still releases the reader, connection and NSS
                                        ' database.
                                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "RecomputeFlows: Cannot open connection string " & ahConnString & "." & vbCrLf & "Check the XML parameter ApFunction(WshParams)/NSSRegionsConnectionString. real error" & ex1.ToString, True)
                                        Exit Function
                                    End Try

                                End Try

                                ' Each ID is queried separately and only the first row's
                                ' GISParameter is read; prefixing "" turns a DBNull value into an
                                ' empty string.
                                For Each pKey As String In pNSSAreaParamNames.ReturnKeys()
                                    Dim pID As String = pNSSAreaParamNames.GetValueString(pKey, "")
                                    Dim gisParameter As String = ""
                                    Dim Query As String = "SELECT * FROM GISParameters WHERE ID in (" & pKey & ")"
                                    Dim cmd As OleDbCommand = New OleDbCommand(Query, dbConnection)
                                    dbReader = cmd.ExecuteReader()
                                    While dbReader.Read()
                                        gisParameter = "" & dbReader.Item("GISParameter")
                                        Exit While
                                    End While
                                    ' The reader is closed before the next command runs on the
                                    ' same connection.
                                    If Not dbReader Is Nothing Then
                                        If Not dbReader.IsClosed Then
                                            dbReader.Close()
                                        End If
                                        dbReader = Nothing
                                    End If
                                    ' The first ID whose GISParameter equals the watershed-area
                                    ' field tag becomes NSSAREATAG. If none matches, NSSAREATAG
                                    ' keeps whatever an earlier region stored.
                                    If gisParameter = regionFieldIsWshdarea Then
                                        regionKey = pID
                                        ApConfigBasic.HashtableAddValue(htParams, "NSSAREATAG", regionKey, True)
                                        Exit For
                                    End If
                                Next
                            End If

                            oXmlResult = Nothing

                            ' The reader and connection are released at the end of each region, so
                            ' the next region opens a fresh connection.
                            If Not dbReader Is Nothing Then
                                If Not dbReader.IsClosed Then
                                    dbReader.Close()
                                End If
                                dbReader = Nothing
                            End If
                            If Not dbConnection Is Nothing Then
                                If (dbConnection.State = ConnectionState.Open) OrElse (dbConnection.State = ConnectionState.Connecting) Then
                                    dbConnection.Close()
                                End If
                                dbConnection.Dispose()
                                dbConnection = Nothing
                            End If
                        End If
                    End If 'end if not IsUndefinedRegion

                    If bBuildResult Then
                        ' BuildResultXML receives the CalculateFlow outcome and overwrites
                        ' bCalculateFlow with its own result.
                        bCalculateFlow = BuildResultXML(htParams, bCalculateFlow, pMap, -999, -999, "", bIsUndefinedRegion, bHasUndefinedRegion, regionType & "XMLSTRING", messages, bIsUrban)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are reported to the messages sink when one is present, always logged, and
            ' stored in htParams under an "ERR:" key so the caller sees them in the returned
            ' table.
            If Not messages Is Nothing Then
                messages.AddMessage("Recomputeflows error: " & ex.ToString)
            End If
            ApConfig.Write2Log("Recomputeflows error: " & ex.ToString, False, -1, True, "", Nothing)

            If htParams Is Nothing Then htParams = New Hashtable
            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "ERR: ApHydroServer.ApHydroFunctions.RecomputeFlows", ex.ToString, False)
            End If
        Finally
            ' WebDebug is a bit set. Elapsed ticks are divided by 10,000,000 (ticks per second)
            ' and formatted with "0.00", so 25,000,000 ticks appear as 2.50 s.
            If (ApConfigBasic.WebDebug And ApStringConst.DebugOption.printDebugInfo) = ApStringConst.DebugOption.printDebugInfo Then ApConfigBasic.HashtableAddValue(htParams, "ds_RecomputeFlows", ApConfigBasic.GetDSMsg(t1, -1, 10000000, "0.00", "s"), False)
            If (ApConfigBasic.WebDebug And ApStringConst.DebugOption.printLogInfo) = ApStringConst.DebugOption.printLogInfo Then ApConfig.Write2Log("RecomputeFlows: ", False, t1, True, "", Nothing)
            ' The final cleanup covers exits taken from inside the loop, such as the Exit Function
            ' after a failed connection.
            If Not dbReader Is Nothing Then
                If Not dbReader.IsClosed Then
                    dbReader.Close()
                End If
                dbReader.Dispose()
                dbReader = Nothing
            End If
            If Not dbConnection Is Nothing Then
                If (dbConnection.State = ConnectionState.Open) OrElse (dbConnection.State = ConnectionState.Connecting) Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
            If Not pTextDB Is Nothing Then
                If Not pTextDB.DB.DB Is Nothing Then
                    pTextDB.DB.DB.Close()
                End If
                pTextDB = Nothing
            End If
            GC.Collect()
        End Try
        Return htParams
    End Function
    ''' <summary>
    ''' Access to RecomputeFlows function
    ''' </summary>
    ''' <param name="pMap">innput open document</param>
    ''' <param name="htReturn">returning hashtable</param>
    Public Shared Function doRecomputeFlows( _
    ByVal pMap As IMap, _
    ByRef htReturn As Hashtable, _
    ByVal debug As Integer, _
    ByRef trackcancel As ITrackCancel, _
    ByRef messages As IGPMessages, _
    ByRef exMessage As String _
    ) As Hashtable
        ' Holds the RETURNMSG produced by RecomputeFlows, so the Finally block can write it back
        ' only when it is not empty.
        Dim rl As String = ""
        Try

            Dim s As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG", "")
            If s <> "" Then
                ' A non-empty XMLCONFIG entry reinitializes the configuration before recomputing,
                ' since RecomputeFlows reads its layers, fields and paths from that configuration.
                ApConfig.initConfig(s, False, "Ap", 0, "")
            End If
            Try
                RecomputeFlows(htReturn, messages)
                Dim rm As String = ApConfigBasic.HashtableGetString(htReturn, "RETURNMSG", "")
                rl = If(rl = "", rm, rl & vbCrLf & rl)
            Catch ex As Exception
                ' Exceptions thrown by RecomputeFlows are appended to exMessage on a new line
                ' instead of replacing earlier text.
                exMessage = If(exMessage = "", ex.ToString, exMessage & vbCrLf & ex.ToString)
            End Try
        Catch ex As Exception
            exMessage = ex.ToString
        Finally
            ' An empty rl leaves whatever RETURNMSG RecomputeFlows stored untouched.
            If rl <> "" Then ApConfigBasic.HashtableAddValue(htReturn, "RETURNMSG", rl, True) 'overwrite previous return message
        End Try
    End Function
#End Region
End Class
