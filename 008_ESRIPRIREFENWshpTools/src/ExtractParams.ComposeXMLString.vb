' Builds the NSS project XML that describes a watershed's regions and their parameter values, and
' writes it back into the shared htParams hashtable together with per-region side collections.
' ComposeXMLString reads the area tag, the region area fields and the flow coefficients from
' htParams. It computes a coefficient-weighted total region area and splits the target drainage
' area across the regions. For each region it calls GetNSSParameters against the StreamStats NSS
' database for the parameter IDs, then maps each ID to its GIS source through the GISParameters
' table over OleDb. Missing values switch off flow calculation and add warnings, which are handed
' to the geoprocessing messages in the Finally block.
Imports System.Data
Imports System.Data.OleDb

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Expando
Imports System.Runtime.Remoting.Messaging
Imports System.Xml
Imports System.Threading


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.Object
Imports libStreamstatsDB
Imports System.Threading.Thread  ' Use Sleep method
Imports System.Reflection.Assembly

Imports ESRI.ArcGIS.SpatialAnalyst

Partial Public Class ExtractParams


    ''' <summary>
    ''' Returns True only when the Try block runs to its end; early exits and exceptions leave it
    ''' False. bCalculateFlow is an output telling the caller whether flow can be computed from the
    ''' values found, and sRegionType only prefixes the extra XMLSTRING key. bUrban picks the rural
    ''' or urban scenario header.
    ''' </summary>
    Public Shared Function ComposeXMLString(ByRef htParams As Hashtable, ByRef bCalculateFlow As Boolean, ByRef sRegionType As String, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef bUrban As Boolean = False) As Boolean
        Dim bComposeXMLString As Boolean
        Dim sPrimaryNSSRegionValue As String
        Dim dNSSRegions As dCollection
        Dim sSQL As String
        Dim pCMDNSSParams As OleDb.OleDbCommand
        Dim pCN As ExtractParams
        Dim NSSDB As libStreamstatsDB.nssProject
        Dim sXMLWarning As String
        Dim sWarning As String
        Dim dFlowArea As Double
        Dim apfldA As ApField
        Dim apfldF As ApField
        Dim sxmlstr As String
        Dim sXMLSTRParse As String
        Dim sTotalRegionArea As String
        Dim apTag As String
        Dim dNSSRegionParameters As dCollection
        Dim nssparamname As String
        Dim nssparamid As String
        Dim parasource As String
        Dim nssparavalue As String
        Dim sRegionValue As String
        Dim sRegionValueTest As String
        Dim sNFFRegionName As String
        Dim pnssregion As nssRegion
        Dim pRFieldsF As dCollection
        Dim sXMLStrHead As String
        Dim sRegionXML As String
        Dim sFlowArea2 As String
        Dim dStationArea As Double
        Dim sConn As String
        Dim sNssRegionsDBPath As String
        Dim pConn As OleDb.OleDbConnection = Nothing
        Dim sSQLNSSParams As String
        Dim pRdNSSParams As OleDb.OleDbDataReader = Nothing
        Try
            'parameter for the drainage area
            bComposeXMLString = False
            ' Starts True and is cleared later by a non-numeric target area, by any parameter
            ' whose value comes out empty, or by a zero total region area.
            bCalculateFlow = True 'we calculate the flow initially

            Dim dDRegionPVal As dCollection
            Dim dRegionAreaTag As Object
            Dim sTargetArea As Object
            Dim stargetnssareatag As String
            Dim sUndefinedRegionID As String
            Dim sStateID As String
            Dim apfldColl As ApFields
            Dim apNodeFields As XmlNode
            Dim pNSSDBCollectionFld As ApFields
            Dim dRegionXMLCollection As dCollection
            Dim dFlowCoef As dCollection
            Dim bIndentValue As Boolean = True

            dRegionXMLCollection = New dCollection
            Dim dDNSSParameterField As New dCollection
            ' The ApFields node from the WshParams function config supplies the field definitions
            ' used to find the area field and to check GIS parameter sources.
            apNodeFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
            If apNodeFields Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), ApHydroConfig.EnumReturns.ConfigNodeNotFound & ",WshParams"), False)
                ApConfig.Write2Log("ComputeParams: ApFields node not found.", True, -1, True, "", Nothing)
                ' Exit Try jumps to the Finally block and skips the success assignment, so the
                ' function returns False with RETURNCODE and RETURNMSG already set.
                Exit Try
            End If

            ' ApFields can contain info for both disaggregate complete regional traversal as well as the DA-specific traversal
            apfldColl = ApConfigWork.apProgMgr.GetApFields(apNodeFields)
            ' CREGIONFIELDS holds one ApField per region, with TagName as the region ID and Value
            ' as that region's area; the three loops below all walk it.
            pNSSDBCollectionFld = ApConfigBasic.HashtableGetValue(htParams, "CREGIONFIELDS", Nothing, True)
            sTargetArea = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")
            ' DFLOWCOEF maps a region tag to a multiplier on its area; a region with no entry or a
            ' non-numeric one gets a factor of 1 in every loop below.
            dFlowCoef = ApConfigBasic.HashtableGetValue(htParams, "DFLOWCOEF", Nothing, True)

            If dFlowCoef Is Nothing Then
                dFlowCoef = New dCollection
            End If

            'area for each region in the selected gis layer, it could be sub region for the nss region 
            Dim dParameterRegions As New dCollection

            dDRegionPVal = New dCollection
            dRegionAreaTag = New dCollection

            Dim pCNTmp As ExtractParams = New ExtractParams
            pCN = pCNTmp

            sStateID = ApConfigBasic.HashtableGetString(htParams, "STATEID", "")

            Dim strvparamvalue As String
            ' NSSGISPARAMS maps NSS parameter names to their GIS source tags; it is extended in
            ' the region loop and stored back at the end.
            Dim htGISParams As Hashtable = ApConfigBasic.HashtableGetValue(htParams, "NSSGISPARAMS", Nothing, True)
            If htGISParams Is Nothing Then
                htGISParams = New Hashtable
            End If

            ' XML starts with NSS project information and defines the NSS state. 
            ' Region information follows as nodes in the region tag
            If bUrban = False Then
                ' The currentrural attribute is 1 for the rural scenario and -1 for urban; the
                ' rest of the header is the same.
                sxmlstr = "<NSSproject name=""Unnamed"" state=""" & sStateID & """ analysistype=""0"" currentrural=""1"">"

            Else
                sxmlstr = "<NSSproject name=""Unnamed"" state=""" & sStateID & """ analysistype=""0"" currentrural=""-1"">"


            End If

            sTotalRegionArea = CStr(0)
            ' apfldA is the configured field for the target area tag; if it is not configured,
            ' dFlowArea stays 0 and sSQL stays empty.
            apfldA = apfldColl.GetApFieldByTagName(CStr(sTargetArea))

            Dim sdwfarea As String
            Dim sNSSDBPath As String
            Dim dRegionNames As dCollection
            Dim dRegionColOrig As dCollection
            Dim valueval As String
            If Not (apfldA Is Nothing) Then
                With apfldA
                    ' Additional params are parsed as name=value pairs separated by semicolons;
                    ' only FORMAT is read, and its presence decides which apportioning loop runs
                    ' below.
                    pRFieldsF = .GetAdditionalParams("", ";", "=", False)
                    If Not (pRFieldsF Is Nothing) Then
                        'Format
                        sSQL = pRFieldsF.GetValueString("FORMAT", "")
                    End If

                    ' The target area is read from htParams under the area tag's own name; a
                    ' non-numeric value leaves dFlowArea at 0 and turns flow calculation off.
                    valueval = CStr(ApConfigBasic.HashtableGetValue(htParams, sTargetArea, "", True))
                    If Not IsDBNull(valueval) Then
                        If IsNumeric(valueval) Then
                            dFlowArea = CDbl(valueval)
                        Else
                            bCalculateFlow = False
                        End If
                    Else
                        bCalculateFlow = False ' we cannot calculate the flow if target area value is null
                    End If

                End With


            End If

            ' the total area of the regions, each region area weighted by its flow coefficient
            For Each apfldF In pNSSDBCollectionFld.Values


                ' Total = sum of region area times coefficient. Example: region A with value 30
                ' and coefficient 1 plus region B with value 70 and coefficient 0.5 gives 30 + 35
                ' = 65.
                apTag = apfldF.TagName
                sFlowArea2 = dFlowCoef.GetValueString(apTag, "")
                dStationArea = 1
                If IsNumeric(sFlowArea2) Then

                    dStationArea = CDbl(sFlowArea2)

                End If
                '
                ' AreaTag Field
                sTotalRegionArea = CStr(CDbl(sTotalRegionArea) + CDbl(apfldF.Value) * dStationArea)
                ApConfig.Write2Log("sRegion " & apTag & "sarea " & sTotalRegionArea & " capfieldforregion " & apfldF.Value & " dbflowcoef " & dStationArea, False, -1, True, "", Nothing)
            Next

            sdwfarea = CStr(0)
            ' Both branches apply the same formula; the branch without FORMAT skips regions whose
            ' Value is not numeric.
            If sSQL <> "" Then
                For Each apfldF In pNSSDBCollectionFld.Values

                    apTag = apfldF.TagName
                    sFlowArea2 = dFlowCoef.GetValueString(apTag, "")
                    dStationArea = 1
                    If IsNumeric(sFlowArea2) Then

                        dStationArea = CDbl(sFlowArea2)

                    End If

                    ' Each region adds (dFlowArea / total) × value × coefficient. With the example
                    ' above and dFlowArea 13, A adds 13/65×30 = 6 and B adds 13/65×70×0.5 = 7, so
                    ' sdwfarea = 13. When every value is numeric, the weights sum to the total and
                    ' sdwfarea equals dFlowArea. A zero total gives NaN or Infinity here rather
                    ' than an error.
                    sdwfarea = CStr(CDbl(sdwfarea) + (dFlowArea / CDbl(sTotalRegionArea)) * apfldF.Value * dStationArea)
                Next

            Else

                For Each apfldF In pNSSDBCollectionFld.Values

                    If IsNumeric(apfldF.Value) Then
                        apTag = apfldF.TagName
                        sFlowArea2 = dFlowCoef.GetValueString(apTag, "")
                        dStationArea = 1
                        If IsNumeric(sFlowArea2) Then

                            dStationArea = CDbl(sFlowArea2)

                        End If

                        '  dFlowArea from the area tag field, sdwfarea is the total area from all the eligible primary region tag field
                        sdwfarea = CStr(CDbl(sdwfarea) + (dFlowArea / CDbl(sTotalRegionArea)) * apfldF.Value * dStationArea)
                    End If
                Next

            End If

            If bUrban = False Then
                ' The scenario element carries the apportioned area sdwfarea; the region elements
                ' are appended after it.
                sxmlstr = sxmlstr & vbCrLf & "<NSSScenario name=""Rural 1"" urban=""False"" area=""" & sdwfarea & """>"
            Else
                sxmlstr = sxmlstr & vbCrLf & "<NSSScenario name=""Urban 1"" urban=""True"" area=""" & sdwfarea & """>"

            End If

            ' sXMLStrHead keeps the project and scenario opening tags so a standalone XML can be
            ' built for each region further down.
            sXMLStrHead = sxmlstr
            sXMLSTRParse = sxmlstr

            sConn = ""
            sNssRegionsDBPath = ""
            ' The connection string targets the database holding the GISParameters table. ACE is
            ' tried first, and the region loop falls back to Jet with the same data source if ACE
            ' fails to open.
            sNssRegionsDBPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "NSSRegionsConnectionString", "", "")
            If Trim(sNssRegionsDBPath) = "" Then
                sConn = "Provider=Microsoft.ACE.OLEDB.12.0;"
                sConn = sConn & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"
            Else
                sConn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sNssRegionsDBPath
            End If

            ' A region whose tag matches this ID, compared trimmed and case-insensitively, is left
            ' out of the XML entirely.
            sUndefinedRegionID = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "UndefinedRegionID", "", "")
            ' Without a configured path, the NSS database is expected as StreamStatsDB.mdb in the
            ' application folder.
            sNSSDBPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "NSSDBDataPath", "", "")
            If Trim(sNSSDBPath) = "" Then
                sNSSDBPath = ApConfig.AppPath() & "StreamStatsDB.mdb"
            End If

            NSSDB = New libStreamstatsDB.nssProject
            NSSDB.LoadNSSdatabase(sNSSDBPath)
            With NSSDB
                .UserMessage("SuppressMessages", MsgBoxStyle.OkOnly, "NSS")
            End With

            dRegionNames = New dCollection
            ' DREGIONCOLORIGNAME is first stored as an empty collection, so the key always exists.
            ' It is replaced by the names from GetNSSRegionNames only when DREGIONCOLORIG has
            ' entries.
            dRegionColOrig = ApConfigBasic.HashtableGetValue(htParams, "DREGIONCOLORIG", Nothing, True)
            ApConfigBasic.HashtableAddValue(htParams, "DREGIONCOLORIGNAME", dRegionNames, True)
            If Not dRegionColOrig Is Nothing AndAlso dRegionColOrig.Count > 0 Then
                dRegionNames = GetNSSRegionNames(sStateID, dRegionColOrig, NSSDB)
                ApConfigBasic.HashtableAddValue(htParams, "DREGIONCOLORIGNAME", dRegionNames, True)
            End If

            ' collection of NSS regions and parameters for NSS
            For Each apfldA In pNSSDBCollectionFld.Values

                apTag = apfldA.TagName
                sFlowArea2 = dFlowCoef.GetValueString(apTag, "")
                dStationArea = 1
                If IsNumeric(sFlowArea2) Then

                    dStationArea = CDbl(sFlowArea2)

                End If

                If Trim(UCase(apTag)) <> Trim(UCase(sUndefinedRegionID)) Then

                    If IsNumeric(apfldA.Value) Then
                        ' The region's share of the target area, using the same weighting as
                        ' sdwfarea. With the example numbers, region B gets 7.
                        sPrimaryNSSRegionValue = CStr(dFlowArea / CDbl(sTotalRegionArea) * CDbl(apfldA.Value) * dStationArea)
                    End If

                    sRegionValue = ""
                    sRegionValueTest = ""

                    dNSSRegionParameters = New dCollection

                    ' GetNSSParameters returns parameter ID to NSS name for this region and
                    ' replaces dNSSRegions with a collection holding the matched region. It
                    ' returns Nothing when the state or region cannot be found.
                    dNSSRegionParameters = GetNSSParameters(sStateID, apTag, NSSDB, dNSSRegions)

                    If Not dNSSRegionParameters Is Nothing Then

                        For Each nssparamid In dNSSRegionParameters.ReturnKeys()
                            nssparamname = dNSSRegionParameters.GetValueString(nssparamid, "")
                            parasource = ""

                            ' A new connection is opened and closed for every parameter ID, so
                            ' each lookup below stands alone.
                            pConn = New OleDb.OleDbConnection
                            pConn.ConnectionString = sConn
                            Try
                                pConn.Open()
                            Catch exAce As Exception
                                Try
                                    ' sConn is overwritten with the Jet string, so later
                                    ' parameters in this call connect with Jet directly and skip
                                    ' the ACE attempt.
                                    If sNssRegionsDBPath = "" Then
                                        sConn = "Provider=Microsoft.Jet.OLEDB.4.0;"
                                        sConn = sConn & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"
                                    Else
                                        sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sNssRegionsDBPath
                                    End If
                                    pConn.Dispose()
                                    pConn = New OleDb.OleDbConnection
                                    pConn.ConnectionString = sConn
                                    pConn.Open()
                                Catch exJet As Exception
                                    ' Only RETURNMSG is set on this path. Exit Function still runs
                                    ' the Finally block, and the function returns False.
                                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ComposeXMLString: Cannot open connection string " & sConn & "." & vbCrLf & "Check the XML parameter ApFunction(WshParams)/NSSRegionsConnectionString. real error" & exJet.ToString(), True)
                                    Exit Function
                                End Try
                            End Try

                            ' A parameterized query keyed by the NSS parameter ID. The ID key is
                            ' converted with CDbl, so a non-numeric key throws into the outer
                            ' Catch.
                            sSQLNSSParams = "SELECT * FROM GISParameters WHERE ID = ?"
                            pCMDNSSParams = New OleDb.OleDbCommand(sSQLNSSParams, pConn)
                            pCMDNSSParams.Parameters.AddWithValue("ID", CDbl(nssparamid))
                            pRdNSSParams = pCMDNSSParams.ExecuteReader()
                            ' Only the first matching row is used; with no row, parasource stays
                            ' empty.
                            While pRdNSSParams.Read()
                                parasource = "" & pRdNSSParams("GISParameter")
                                Exit While
                            End While

                            If Not (pRdNSSParams Is Nothing) Then
                                If pRdNSSParams.IsClosed = False Then
                                    pRdNSSParams.Close()
                                End If
                                pRdNSSParams.Dispose()
                                pRdNSSParams = Nothing
                            End If
                            If Not (pCMDNSSParams Is Nothing) Then
                                pCMDNSSParams.Dispose()
                                pCMDNSSParams = Nothing
                            End If
                            If Not (pConn Is Nothing) Then
                                If pConn.State = ConnectionState.Open Or pConn.State = ConnectionState.Connecting Or pConn.State = ConnectionState.Executing Or pConn.State = ConnectionState.Fetching Then
                                    pConn.Close()
                                End If
                                pConn.Dispose()
                                pConn = Nothing
                            End If

                            ' A parameter with no GIS source is written with an empty value. It
                            ' neither records a value nor raises a warning, and it does not turn
                            ' off flow calculation.
                            If parasource = "" Then
                                sRegionValue = sRegionValue & " " & nssparamname & "=""" & """"
                            Else
                                nssparavalue = ""
                                ' When the GIS source is the area tag itself, the value is this
                                ' region's area share. NSSAREATAG remembers which NSS parameter
                                ' name carries the area.
                                If parasource = sTargetArea Then
                                    nssparavalue = sPrimaryNSSRegionValue
                                    stargetnssareatag = nssparamname
                                    ApConfig.Write2Log("sNSSAreaTag  " & stargetnssareatag & " sAreaTag " & sTargetArea & " region area " & sPrimaryNSSRegionValue, False, -1, True, "", Nothing)
                                    ApConfigBasic.HashtableAddValue(htParams, "NSSAREATAG", stargetnssareatag, bIndentValue)
                                Else
                                    ' For other sources, the name-to-source mapping is recorded.
                                    ' The value is read from htParams only when the source tag is
                                    ' a configured ApField; otherwise it stays empty and triggers
                                    ' the warning below.
                                    Dim apfldVal As ApField = apfldColl.GetApFieldByTagName(parasource)
                                    ApConfigBasic.HashtableAddValue(htGISParams, nssparamname, parasource, True)
                                    If Not (apfldVal Is Nothing) Then
                                        nssparavalue = ApConfigBasic.HashtableGetString(htParams, parasource, "")
                                    End If
                                End If

                                ' Parameter names beginning with a digit are collected so the
                                ' XMLPARSED copy can prefix them with an underscore, because XML
                                ' names cannot start with a digit.
                                If IsNumeric(Left(Trim(nssparamname), 1)) Then
                                    dDNSSParameterField.Add(nssparamname, nssparamname)
                                End If

                                sRegionValue = sRegionValue & " " & nssparamname & "=""" & nssparavalue & """"
                                ApConfig.Write2Log("sgeopara " & parasource & " sAreaTag " & sTargetArea & " sArea  " & sTotalRegionArea & " sParaValue " & nssparavalue & " sNFFPara " & nssparamname, False, -1, True, "", Nothing)

                                ' The per-region test XML uses the whole scenario area sdwfarea
                                ' rather than the region's share, as if the full drainage area lay
                                ' in that one region.
                                If parasource = sTargetArea Then
                                    sRegionValueTest = sRegionValueTest & " " & nssparamname & "=""" & sdwfarea & """"
                                Else
                                    sRegionValueTest = sRegionValueTest & " " & nssparamname & "=""" & nssparavalue & """"
                                End If

                                dDRegionPVal.Add(nssparavalue, nssparamname)

                                If nssparavalue = "" Then
                                    bCalculateFlow = False
                                    ' The warning text is searched before appending, so a
                                    ' parameter that is missing in several regions is reported
                                    ' only once.
                                    If InStr(1, sXMLWarning, "Parameter " & nssparamname & " could not be computed.") <= 0 Then
                                        sXMLWarning = sXMLWarning & vbCrLf & "<WARNING msg=""Parameter " & nssparamname & " could not be computed.""/>"
                                        If sWarning = "" Then
                                            sWarning = "Parameter " & nssparamname & " could not be computed."
                                        Else
                                            sWarning = sWarning & vbCrLf & "Parameter " & nssparamname & " could not be computed."
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' The display name comes from the nssRegion that GetNSSParameters matched;
                        ' if none is found under this tag, the tag itself is used.
                        pnssregion = CType(dNSSRegions.GetValue(apTag), nssRegion)
                        If pnssregion Is Nothing Then
                            sNFFRegionName = apTag
                        Else
                            sNFFRegionName = pnssregion.Name
                        End If

                        ' dNFFRegionWithArea ends up mapping each region's name to its share of
                        ' the target area.
                        dRegionAreaTag.Add(sPrimaryNSSRegionValue, sNFFRegionName)

                        ' Only the region name is escaped for XML; sRegionValue already holds the
                        ' quoted name="value" attribute pairs.
                        sxmlstr = sxmlstr & vbCrLf & "<NSSRegion name=""" & System.Security.SecurityElement.Escape("" & sNFFRegionName) & """" & sRegionValue & "/>"

                        ' Standalone per-region project XMLs are built only when there is more
                        ' than one region, keyed by region name.
                        If pNSSDBCollectionFld.Count > 1 Then
                            sRegionXML = sXMLStrHead & vbCrLf & "<NSSRegion name=""" & System.Security.SecurityElement.Escape("" & sNFFRegionName) & """" & sRegionValueTest & "/>"
                            sRegionXML &= vbCrLf & "</NSSScenario>"
                            sRegionXML &= vbCrLf & "</NSSproject>"
                            ApConfig.Write2Log("test xml string " & sRegionXML, False, -1, True, "", Nothing)
                            dRegionXMLCollection.Add(sRegionXML, sNFFRegionName)
                        End If
                    Else
                        ' A region without NSS parameters gets a warning and no NSSRegion element,
                        ' but bCalculateFlow is not changed by this case.
                        sXMLWarning = sXMLWarning & vbCrLf & "<WARNING msg=""No parameters defined in NSS for region ID " & apTag & ".""/>"
                        If sWarning = "" Then
                            sWarning = "No parameters defined in NSS for region ID " & apTag & "."
                        Else
                            sWarning = sWarning & vbCrLf & "No parameters defined in NSS for region ID " & apTag & "."
                        End If
                    End If

                End If

            Next

            If Not (pConn Is Nothing) Then
                If pConn.State = ConnectionState.Open Or pConn.State = ConnectionState.Connecting Or pConn.State = ConnectionState.Executing Or pConn.State = ConnectionState.Fetching Then
                    pConn.Close()
                End If
                pConn.Dispose()
                pConn = Nothing
            End If

            sxmlstr = sxmlstr & vbCrLf & "</NSSScenario>"
            sxmlstr = sxmlstr & vbCrLf & "</NSSproject>"


            ' XMLPARSED starts as a copy of the finished XML. Replace works on the whole string,
            ' so every occurrence of a digit-leading name gets the underscore, not only its
            ' attribute name.
            sXMLSTRParse = sxmlstr


            For Each strvparamvalue In dDNSSParameterField.ReturnKeys()
                sXMLSTRParse = Replace(sXMLSTRParse, strvparamvalue, "_" & strvparamvalue)
            Next

            ApConfig.Write2Log("sRegionType ApHydroConfig.K_XMLSTRING " & sRegionType & " " & sxmlstr, False, -1, True, "", Nothing)
            ApConfigBasic.HashtableAddValue(htParams, "XMLSTRING", sxmlstr, True)
            ' The same XML is also stored under a region-type key; for example, sRegionType "peak"
            ' gives PEAKXMLSTRING.
            ApConfigBasic.HashtableAddValue(htParams, UCase(sRegionType) & "XMLSTRING", sxmlstr, True)
            ApConfigBasic.HashtableAddValue(htParams, "XMLPARSED", sXMLSTRParse, True)

            ApConfigBasic.HashtableAddValue(htParams, "dNFFRegionWithArea", dRegionAreaTag, bIndentValue)
            ApConfigBasic.HashtableAddValue(htParams, "dNSSParamVal", dDRegionPVal, bIndentValue)
            ApConfigBasic.HashtableAddValue(htParams, "dRegionXMLCollection", dRegionXMLCollection, bIndentValue)
            ApConfigBasic.HashtableAddValue(htParams, "NSSGISPARAMS", htGISParams, True)

            'If the total area = 0, then the flow cannot be calculated
            If CDbl(sTotalRegionArea) = 0 Then
                ' A zero total region area means no region contributed area, so flow cannot be
                ' computed even though the XML is still stored.
                bCalculateFlow = False


            End If
            bComposeXMLString = True
        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ComposeXMLString: " & ex.ToString(), False)
            ApConfig.Write2Log("Check Regions: " & ex.ToString(), True, -1, True, "", Nothing)
        Finally
            'WR04
            If Not (messages Is Nothing) Then
                ' This runs in Finally, so warnings reach the geoprocessing messages even when the
                ' method fails or exits early.
                If Not (sWarning = "") Then
                    messages.AddWarning(sWarning)
                End If
            End If
            ' The reader, command and connection are normally released inside the loop; these
            ' checks cover an exception or exit thrown in the middle of a lookup.
            If Not (pRdNSSParams Is Nothing) Then
                If pRdNSSParams.IsClosed = False Then
                    pRdNSSParams.Close()
                End If
                pRdNSSParams.Dispose()
                pRdNSSParams = Nothing
            End If
            If Not (pCMDNSSParams Is Nothing) Then
                pCMDNSSParams.Dispose()
                pCMDNSSParams = Nothing
            End If
            If Not (pConn Is Nothing) Then
                If pConn.State = ConnectionState.Open Or pConn.State = ConnectionState.Connecting Or pConn.State = ConnectionState.Executing Or pConn.State = ConnectionState.Fetching Then
                    pConn.Close()
                End If
                pConn.Dispose()
                pConn = Nothing
            End If

            pnssregion = Nothing
            If Not (NSSDB Is Nothing) Then
                ' The NSS database loaded at the start is closed whether or not the method
                ' succeeded.
                If Not (NSSDB.DB.DB Is Nothing) Then
                    NSSDB.DB.DB.Close()
                End If
                NSSDB = Nothing
            End If

            If Not (pCN Is Nothing) Then
                pCN = Nothing
            End If
            GC.Collect()

        End Try
        ComposeXMLString = bComposeXMLString
    End Function

    ''' <summary>
    ''' Finds the state by trimmed ID in the project's States, then takes the first region matching
    ''' sRegion. Returns that region's parameter IDs mapped to NSS names and sets dRegions to a new
    ''' collection holding the region keyed by its ID. If the state is found but no region matches,
    ''' dRegions is empty and the result is Nothing; any exception also returns Nothing.
    ''' </summary>
    Public Shared Function GetNSSParameters(ByVal sStateID As String, ByVal sRegion As String, ByVal pNSSProject As libStreamstatsDB.nssProject, ByRef dRegions As dCollection) As dCollection


        Dim dNSSParameters As dCollection
        Dim nssState As nssState


        Try

            Dim aNssStates As atcUtility.atcCollection = pNSSProject.DB.States
            nssState = aNssStates(aNssStates.IndexFromKey(Trim(sStateID)))

            If Not nssState Is Nothing Then

                dRegions = New dCollection

                For Each pnssRegion As nssRegion In nssState.Regions

                    ' A region matches on its name, or on its numeric ID when sRegion is numeric.
                    ' For example, "12" matches a region named "12" or one with ID 12. OrElse
                    ' keeps CDbl from running on non-numeric text.
                    If pnssRegion.Name = sRegion OrElse (IsNumeric(sRegion) AndAlso pnssRegion.ID = CDbl(sRegion)) Then

                        dRegions.Add(pnssRegion, pnssRegion.ID)
                        dNSSParameters = New dCollection


                        For Each nssParameter As nssParameter In pnssRegion.Parameters
                            dNSSParameters.Add(nssParameter.NSSName, nssParameter.ID)
                        Next

                        ' Stops at the first matching region, so later regions with the same name
                        ' or ID are ignored.
                        Exit For

                    End If
                Next
                GetNSSParameters = dNSSParameters

            End If
            ' Leaves with the result already assigned; the Finally block still runs.
            Exit Function

        Catch ex As Exception

            GetNSSParameters = Nothing
        Finally

            nssState = Nothing

            'WR05
        End Try

    End Function


End Class
