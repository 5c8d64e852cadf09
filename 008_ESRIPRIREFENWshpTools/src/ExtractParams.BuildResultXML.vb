' Builds the results XML for one region type and, when flows are calculated, writes rounded flow
' values into fields of one watershed feature. BuildResultXML is called once per region type with
' the same htparams table. The first call finds RESULTXMLSTRING empty, so it writes the document
' header and opens STREAMFLOWS. Each call appends one STREAMFLOW element, and the call whose
' LASTREGION entry is true closes the document and rewrites some characters. The flow branch loads
' the NSS database and scenario through libStreamstatsDB, lists regions and parameters with range
' checks, and emits area-averaged flows from arrays already stored in htparams. For weighted cases
' it then calls CalculateFlow once per region; other branches only describe regions.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports libStreamstatsDB

Partial Class ExtractParams

    ''' <summary>
    ''' Returns True only when the whole Try block runs; any exception is logged, copied into
    ''' htparams RETURNMSG and makes the result False. htparams is both input and output: it
    ''' supplies scenario XML, flow arrays and lookup tables, and receives RESULTXMLSTRING,
    ''' UNDEFINEDREGIONAREA, REGIONNSSAREATAG and, when the layer is missing, RETURNCODE. mOID is
    ''' the object ID of the watershed feature that receives flow fields. XMLSTRINGTAG names the
    ''' htparams key holding scenario XML; any value other than XMLSTRING also lets areas and
    ''' parameter values be read straight from that XML text.
    ''' </summary>
    Public Shared Function BuildResultXML(ByRef htparams As Hashtable, ByRef bCalculateFlow As Boolean, ByVal pMap As IMap, _
    Optional ByVal lOID As Long = -999, Optional ByVal mOID As Long = -999, Optional ByVal LayerName As String = "", _
    Optional ByRef bIsUndefined As Boolean = False, Optional ByRef bHasUndefined As Boolean = False, Optional ByVal XMLSTRINGTAG As String = "XMLSTRING", Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing,
    Optional ByRef bUrban As Boolean = False) As Boolean

        Dim bRetBool As Boolean = False
        ' Passed to the edit-session close in Finally: True keeps the feature edits, while the
        ' False set in Catch discards them.
        Dim bSavedOK As Boolean
        ' Records which kind of edit session was opened, because Finally closes a multiuser
        ' session with StopEditing alone but a standard session by first ending its edit
        ' operation.
        Dim bMultiuserEditing As Boolean
        ' Set only for remote database workspaces; when it stays Nothing, features are stored
        ' without an edit session and Finally has nothing to close.
        Dim pWorkspaceEdit As IWorkspaceEdit = Nothing
        Dim NSSregion As libStreamstatsDB.nssRegion = Nothing
        Dim NSSscenario As libStreamstatsDB.nssScenario = Nothing
        ' Created only in the flow branch; Finally clears it and closes its database connection
        ' whether or not loading succeeded.
        Dim libNSSDataBase As libStreamstatsDB.nssProject = Nothing
        Dim pExtractParams As ExtractParams = Nothing
        Dim pNewFields As System.Xml.XmlNode = Nothing
        Dim pNum_XMLDoc As System.Xml.XmlDocument = Nothing
        Dim pNSSDisplayXMLDoc As System.Xml.XmlDocument = Nothing
        Try

            bRetBool = False

            ' REGIONTYPE selects the per-type htparams keys read below (PROBABILITY,
            ' FLOWSDISPLAYORDER) and is the key under which areas and area tags are cached between
            ' calls.
            Dim SRegionType As String = ApConfigBasic.HashtableGetString(htparams, "REGIONTYPE", "")
            Dim sRegionDescription As String = ApConfigBasic.HashtableGetString(htparams, "REGIONDESC", "")

            ' XMLSTRINGTAG lets a caller point at a different htparams key; XMLPARSED, when
            ' present, is the text embedded in the output, while the raw text is what the NSS
            ' library loads. With no XMLPARSED the raw text serves both purposes.
            Dim sXMLString As String = ApConfigBasic.HashtableGetString(htparams, XMLSTRINGTAG, "")
            Dim sXMLStringParsed As String = ApConfigBasic.HashtableGetString(htparams, "XMLPARSED", "")
            If sXMLStringParsed = "" Then
                sXMLStringParsed = sXMLString
            End If
            ' Text accumulated by earlier calls for other region types; an empty value means this
            ' is the first call and the header has to be written.
            Dim sResultsXMLString As String = ApConfigBasic.HashtableGetString(htparams, "RESULTXMLSTRING", "")
            Dim sStateText As String = ApConfigBasic.HashtableGetString(htparams, "STATENAME", "")
            ' Region field set of the watershed; it is only used to find the undefined-region area
            ' field by the name held in UndefinedRegionID.
            Dim pRegionFields As ESRI.PRIREFEN.ApFramework.ApFields = CType(ApConfigBasic.HashtableGetValue(htparams, "CREGIONFIELDS", Nothing, True), ESRI.PRIREFEN.ApFramework.ApFields)
            Dim sUndefinedRegionID As String = ApConfigBasic.HashtableGetString(htparams, "UndefinedRegionID", "")
            ' Name of the parameter that carries drainage area. It decides which parameter reports
            ' the scenario area, which XML attribute gives each region's area, and which attribute
            ' is rewritten when per-region XML is built.
            Dim sNSSAreaTag As String = ApConfigBasic.HashtableGetString(htparams, "NSSAREATAG", "")
            If sNSSAreaTag = "" Then
                sNSSAreaTag = "Drainage_Area"
            End If
            Dim sLatitude As String = ApConfigBasic.HashtableGetString(htparams, "LAT", "")
            Dim sLongitude As String = ApConfigBasic.HashtableGetString(htparams, "LON", "")
            ' These values are copied verbatim into the header elements on the first call only;
            ' later calls ignore them.
            Dim sPoint As String = ApConfigBasic.HashtableGetString(htparams, "DRAINID", "")
            Dim hasOutput As String = ApConfigBasic.HashtableGetString(htparams, "HASOUTPUT", "")
            Dim sUrbanNLCD01 As String = ApConfigBasic.HashtableGetString(htparams, "URBNLCD01", "")
            Dim sImpervNLCD01 As String = ApConfigBasic.HashtableGetString(htparams, "IMPNLCD01", "")
            Dim sDisplayParams As String = ApConfigBasic.HashtableGetString(htparams, "DISPLAYPARAMS", "")
            ' Optional name-to-value collection written out as COMPPARAMS; when it is absent or
            ' empty no COMPPARAMS element appears.
            Dim DCHECKPARAMSWITHVALUE As ApFrameWork.dCollection = CType(ApConfigBasic.HashtableGetValue(htparams, "DCHECKPARAMSWITHVALUE", Nothing, True), ApFrameWork.dCollection)
            ' Cache of undefined-region areas keyed by region type, kept in htparams so a later
            ' call for another region type can reuse an area found earlier.
            Dim dDefinedAreas As Hashtable = CType(ApConfigBasic.HashtableGetValue(htparams, "UNDEFINEDREGIONAREA", Nothing, True), Hashtable)
            If dDefinedAreas Is Nothing Then
                dDefinedAreas = New Hashtable
            End If
            ' Parameters listed under PARAMSNOTTODISPLAY get their values hidden in the output.
            ' dNSSGISParams maps NSS parameter names to GIS names, and the GIS name is used as the
            ' lookup key when a mapping exists.
            Dim dParamsToDisplay As Hashtable = CType(ApConfigBasic.HashtableGetValue(htparams, "PARAMSNOTTODISPLAY", Nothing, True), Hashtable)
            Dim dNSSGISParams As Hashtable = CType(ApConfigBasic.HashtableGetValue(htparams, "NSSGISPARAMS", Nothing, True), Hashtable)
            ' Fixed message appended to WARNINGS whenever any parameter value was hidden.
            Dim sOddValuesWarning As String = "The PRISM derived values for the Precipitation and Temperature parameters are not displayed in the table as these data are proprietary."

            Dim pNewFieldsDefinitions As ESRI.PRIREFEN.ApFramework.ApFields
            Dim pNewAreaParam As ESRI.PRIREFEN.ApFramework.ApField
            Dim nvargarea As ESRI.PRIREFEN.ApFramework.dCollection
            Dim sAreaFormat As String = Nothing

            Dim sProbability As String
            Dim sProbabilityType As String
            Dim dRegionNSSAreaTags As Hashtable
            Dim bOddValuesFound As Boolean
            Dim bHiddenParamsFound As Boolean
            Dim vKey As Object
            Dim sParam As String
            Dim dbFile As String
            Dim dOutOfRangeRegions As ESRI.PRIREFEN.ApFramework.dCollection = Nothing
            Dim pFlowsNode As System.Xml.XmlNode
            Dim iNRegions As Integer
            Dim dFlows As System.Array = Nothing
            Dim dErrors As System.Array = Nothing
            Dim dErrorsPlus As System.Array = Nothing
            Dim dEquivYears As System.Array = Nothing
            Dim dPredInts As System.Array = Nothing
            Dim bPredIntsExist As Boolean
            Dim sErrorType As String = Nothing
            Dim sErrorTypePlus As String = Nothing
            Dim dNFFregionsWAreaArg As ApFrameWork.dCollection
            Dim dNSSParamValuesArg As ApFrameWork.dCollection
            Dim i As Integer
            Dim iIndex As Integer
            Dim iFlow As Integer
            Dim iFlowNum As Integer
            Dim sRegionArea As String = Nothing
            Dim dRegionColOrigName As ESRI.PRIREFEN.ApFramework.dCollection
            Dim sTotalArea As String
            Dim sOrigArea As String
            Dim dSumArea As Double
            Dim iOrigCount As Integer
            Dim iOrigCounter As Integer
            Dim iNParams As Integer
            Dim sRegionName As String = Nothing
            Dim sNSSRegionName As String
            Dim pWarning As String
            Dim NSSparam As libStreamstatsDB.nssParameter = Nothing
            Dim sParamValue As String = Nothing
            Dim sMax As String
            Dim sMin As String
            Dim sParamName As String
            Dim bNotDisplayed As Boolean = False
            Dim sGISParamName As String
            Dim nssParamXMLString As String = Nothing
            Dim pNum_XMLNode As System.Xml.XmlNode
            Dim pAreaNode As System.Xml.XmlNode
            Dim pNodeParameters As System.Xml.XmlNodeList
            Dim pNum_XMLElement As System.Xml.XmlElement
            Dim pUndefField As ESRI.PRIREFEN.ApFramework.ApField
            Dim pFld As ESRI.PRIREFEN.ApFramework.ApField = Nothing
            Dim pPartialFlowFeatureLayer As IFeatureLayer = Nothing
            Dim pPartialFlowFeatureClass As IFeatureClass = Nothing
            Dim bFound As Boolean = False
            Dim pApLayers As ESRI.PRIREFEN.ApFramework.ApLayers
            Dim pApLayer As ESRI.PRIREFEN.ApFramework.ApLayer = Nothing
            Dim pFeature As IFeature = Nothing
            Dim pWorkspace As IWorkspace
            Dim pMultiuserEdit As IMultiuserWorkspaceEdit
            Dim StreamflowsDisplayOrder As String
            Dim arrStreamflowsDisplayOrder As String() = Nothing
            Dim iStreamflowsDisplayOrder As Integer = 0
            Dim lStreamflowsDisplayOrder As ApFrameWork.dCollection = Nothing
            Dim sFlowNames As String
            Dim sFlowName As String
            Dim sUnitsAbbrev As String
            Dim sFlowFieldName As String = Nothing
            Dim sFlowPrefix As String
            Dim sLowPredInt As String
            Dim sHighPredInt As String
            Dim sError As String
            Dim sErrorPlus As String
            Dim sEquivYears As String
            Dim sNSSDataSource As String
            Dim sNSSDataSourceURL As String
            Dim pRegionXMLCollection As ESRI.PRIREFEN.ApFramework.dCollection
            ' Becomes 1 when flows are weighted across regions (more than one region, or one
            ' region plus an undefined part); it is written to the feature's WEIGHTED field at the
            ' end.
            Dim iWeighted As Integer = 0
            Dim pRegionXMLDoc As System.Xml.XmlDocument
            Dim pScenarioNode As System.Xml.XmlNode
            Dim sUserRegionName As String
            Dim sScenarioArea As String
            Dim pNum_XMLNodeAtt As System.Xml.XmlNamedNodeMap
            Dim pNum_XMLAttribute As System.Xml.XmlAttribute
            Dim vRegionKey As Object
            Dim sRegionXMLString As String
            Dim sFlow As String
            Dim sUndefinedWarning As String = Nothing
            Dim sRangeWarning As String = Nothing
            Dim sWarning2Text As String = Nothing
            Dim sNSSScenarioArea As String
            Dim pScenarioNodes As System.Xml.XmlNodeList
            Dim sRegionParams As String
            Dim sRegionAreaValue As String
            Dim sAreaTagArg As String
            Dim sArea As String
            Dim iWeightedFld As Integer
            ' True only on the call that wrote the document header. This lets the WEIGHTED field
            ' be overwritten on the first call but only raised from 0 on later calls.
            Dim bResultsStarted As Boolean = False

            ' Reads the ApFields definition tagged ApFields from the WshParams section to learn
            ' how the area parameter is formatted.
            pNewFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
            pNewFieldsDefinitions = ApConfigWork.apProgMgr.GetApFields(pNewFields)

            pNewAreaParam = pNewFieldsDefinitions.GetApFieldByTagName(sNSSAreaTag)
            If Not pNewAreaParam Is Nothing Then
                ' The area field's additional params are parsed as semicolon-separated name=value
                ' pairs. Only FORMAT is used; when it is absent, sAreaFormat stays Nothing and is
                ' passed that way to every FormatParamValue call.
                nvargarea = pNewAreaParam.GetAdditionalParams("", ";", "=", False)
                If Not nvargarea Is Nothing Then
                    sAreaFormat = CStr(nvargarea.GetValueString("FORMAT", ""))
                End If
            End If

            pExtractParams = New ExtractParams

            ' Header and the opening STREAMFLOWS tag are written only when no earlier call has
            ' started the document. The two land-cover tags appear only when their htparams values
            ' are non-empty.
            If sResultsXMLString = "" Then
                sResultsXMLString = "<?xml version=""1.0""?>" + vbCrLf + "<Streamstats>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<OID>" & lOID & "</OID>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<MOID>" & mOID & "</MOID>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<DRAINID>" & sPoint & "</DRAINID>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<HASOUTPUT>" & hasOutput & "</HASOUTPUT>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<STATE>" & sStateText & "</STATE>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<LAT>" & sLatitude & "</LAT>"
                sResultsXMLString = sResultsXMLString + vbCrLf + "<LON>" & sLongitude & "</LON>"
                If sUrbanNLCD01 <> "" Then
                    sResultsXMLString = sResultsXMLString + vbCrLf + "<URBNLCD01>" & sUrbanNLCD01 & "</URBNLCD01>"
                End If
                If sImpervNLCD01 <> "" Then
                    sResultsXMLString = sResultsXMLString + vbCrLf + "<IMPNLCD01>" & sImpervNLCD01 & "</IMPNLCD01>"
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "<STREAMFLOWS>"
                bResultsStarted = True
            End If

            sProbabilityType = ""
            ' The probability flag is looked up under the trimmed, upper-cased region type
            ' followed by PROBABILITY, so REGIONTYPE peakflows reads PEAKFLOWSPROBABILITY. Only a
            ' numeric 1 marks the STREAMFLOW as type Probability, and AndAlso keeps CInt from
            ' running on non-numeric text.
            sProbability = ApConfigBasic.HashtableGetString(htparams, Trim(UCase(SRegionType)) & "PROBABILITY", "")
            If IsNumeric(sProbability) AndAlso CInt(sProbability) = 1 Then
                sProbabilityType = "Probability"
            End If
            ' Opens this call's STREAMFLOW element, which is closed near the end whichever branch
            ' runs. The scenario text follows only when XMLSTRING held something.
            sResultsXMLString = sResultsXMLString & vbCrLf & "<STREAMFLOW type=""" & sProbabilityType & """ name=""" & SRegionType & """ description=""" & sRegionDescription & """ areaparam=""" & sNSSAreaTag & """>"
            If sXMLString <> "" Then
                sResultsXMLString = sResultsXMLString & vbCrLf & sXMLStringParsed
            End If

            bOddValuesFound = False
            bHiddenParamsFound = False
            If Not DCHECKPARAMSWITHVALUE Is Nothing AndAlso DCHECKPARAMSWITHVALUE.Count > 0 Then
                sResultsXMLString = sResultsXMLString & vbCrLf & "<COMPPARAMS> "
                ' Each entry becomes one COMPPARAM. A name starting with a digit gets a leading
                ' underscore, so 2YR becomes _2YR; PARAMETER names below follow the same rule.
                For Each vKey In DCHECKPARAMSWITHVALUE.ReturnKeys()
                    sParam = Trim(CStr(vKey))
                    If IsNumeric(Left(sParam, 1)) Then
                        sParam = "_" & sParam
                    End If
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<COMPPARAM name=""" & sParam & """ value=""" & DCHECKPARAMSWITHVALUE.GetValueString(CStr(vKey), "") & Chr(34) & "/>"
                Next
                sResultsXMLString = sResultsXMLString & vbCrLf & "</COMPPARAMS> "
            End If

            ' Flow branch. It loads the NSS database, lists every user region with its parameters,
            ' emits flows and writes flow values to the watershed feature. The two later branches
            ' only describe regions and never touch the database or the feature.
            If bCalculateFlow Then
                ' Database path comes from the WshParams NSSDBDataPath setting; a blank setting
                ' falls back to StreamStatsDB.mdb in the application folder.
                dbFile = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSDBDataPath", "", "")
                If Trim(dbFile) = "" Then
                    dbFile = ApConfig.AppPath() & "StreamStatsDB.mdb"
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "<REGIONS>"
                ' Collects regions with any parameter outside its min/max, keyed by region name.
                ' The per-region flow output later looks here to blank that region's error
                ' statistics.
                dOutOfRangeRegions = New ESRI.PRIREFEN.ApFramework.dCollection
                libNSSDataBase = New libStreamstatsDB.nssProject
                libNSSDataBase.LoadNSSdatabase(dbFile)
                libNSSDataBase.UserMessage("SuppressMessages", MsgBoxStyle.OkOnly, "NSS")

                ' bUrban picks the first urban scenario instead of the first rural one. If loading
                ' throws, it is retried with every " _" replaced by " ". If the retry also throws,
                ' that error is passed to the outer Catch, which returns False.
                If Not bUrban Then
                    Try
                        libNSSDataBase.XML = sXMLString
                        NSSscenario = CType(libNSSDataBase.RuralScenarios(0), libStreamstatsDB.nssScenario)
                    Catch ex As Exception
                        Try
                            libNSSDataBase.XML = Replace(sXMLString, " _", " ")
                            NSSscenario = CType(libNSSDataBase.RuralScenarios(0), libStreamstatsDB.nssScenario)
                        Catch ex2 As Exception
                            Throw
                        End Try
                    End Try
                Else
                    Try
                        libNSSDataBase.XML = sXMLString
                        NSSscenario = CType(libNSSDataBase.UrbanScenarios(0), libStreamstatsDB.nssScenario)
                    Catch ex As Exception
                        Try
                            libNSSDataBase.XML = Replace(sXMLString, " _", " ")
                            NSSscenario = CType(libNSSDataBase.UrbanScenarios(0), libStreamstatsDB.nssScenario)
                        Catch ex2 As Exception
                            Throw
                        End Try
                    End Try
                End If

                ' Number of user regions. It decides whether a region's area comes from the
                ' scenario total, how the area-averaged FLOWTYPE is labelled, and whether
                ' per-region weighted flows are produced.
                iNRegions = NSSscenario.UserRegions.Count
                ' Flow statistics are not computed here; they are read from htparams and indexed
                ' by the dependent-variable position of the first user region. dPredInts is
                ' two-dimensional: row 0 holds low limits and row 1 high limits.
                dFlows = CType(ApConfigBasic.HashtableGetValue(htparams, "dFlows", Nothing, True), System.Array)
                dErrors = CType(ApConfigBasic.HashtableGetValue(htparams, "dErrors", Nothing, True), System.Array)
                dErrorsPlus = CType(ApConfigBasic.HashtableGetValue(htparams, "dErrorsPlus", Nothing, True), System.Array)
                dEquivYears = CType(ApConfigBasic.HashtableGetValue(htparams, "dEquivYears", Nothing, True), System.Array)
                ' CBool of a missing entry (Nothing) gives False, so prediction intervals are
                ' skipped when the key is absent.
                bPredIntsExist = CBool(ApConfigBasic.HashtableGetValue(htparams, "bPredIntsExist", Nothing, True))
                If bPredIntsExist Then
                    dPredInts = CType(ApConfigBasic.HashtableGetValue(htparams, "dPredInts", Nothing, True), System.Array)
                End If
                sErrorType = ApConfigBasic.HashtableGetString(htparams, "sErrorType", "")
                sErrorTypePlus = ApConfigBasic.HashtableGetString(htparams, "sErrorTypePlus", "")
                ' When present, these collections supply region areas and parameter values by name
                ' and take priority over the scenario object and the XML text.
                dNFFregionsWAreaArg = CType(ApConfigBasic.HashtableGetValue(htparams, "dNFFRegionWithArea", Nothing, True), ApFrameWork.dCollection)
                dNSSParamValuesArg = CType(ApConfigBasic.HashtableGetValue(htparams, "dNSSParamVal", Nothing, True), ApFrameWork.dCollection)

                ' Regions are written in UserRegions order, each as a REGION with optional
                ' ORIGREGIONS followed by PARAMETERS.
                For i = 0 To iNRegions - 1
                    NSSregion = NSSscenario.UserRegions(i).Region
                    sRegionArea = ""
                    ' Region area sources, in priority order: the dNFFRegionWithArea collection;
                    ' the scenario's total area when there is one region and no undefined part;
                    ' or, only when XMLSTRINGTAG is not the default, the sNSSAreaTag attribute of
                    ' the matching NSSRegion element. When none applies, the area attribute is
                    ' written empty.
                    If Not dNFFregionsWAreaArg Is Nothing Then
                        sRegionArea = CStr(dNFFregionsWAreaArg.GetValueString(NSSregion.Name, ""))
                        sRegionArea = ApHydroConfig.FormatParamValue(CDbl(sRegionArea), sAreaFormat)
                    ElseIf iNRegions = 1 And Not bHasUndefined Then
                        sRegionArea = CStr(NSSscenario.GetArea(False))
                    ElseIf XMLSTRINGTAG <> "XMLSTRING" Then
                        nssParamXMLString = sXMLString
                        pNum_XMLDoc = New System.Xml.XmlDocument
                        pNum_XMLDoc.LoadXml(nssParamXMLString)
                        ' The region is matched by its name attribute inside the XPath; when
                        ' found, the area attribute is read from it and formatted, and a missing
                        ' attribute only writes a log line.
                        pNum_XMLNode = pNum_XMLDoc.SelectSingleNode("NSSproject/NSSScenario/NSSRegion[@name='" & NSSregion.Name & "']")
                        If Not pNum_XMLNode Is Nothing Then
                            ApConfig.Write2Log("sNSSAreaTag  " & sNSSAreaTag, False, -1, True, "", Nothing)
                            If Not messages Is Nothing Then
                                messages.AddMessage("sNSSAreaTag  " & sNSSAreaTag)
                            End If
                            pAreaNode = pNum_XMLNode.Attributes.GetNamedItem(sNSSAreaTag)
                            If pAreaNode Is Nothing Then
                                ApConfig.Write2Log("sNSSAreaTag  " & sNSSAreaTag & " returns empty area node.", False, -1, True, "", Nothing)
                            Else
                                sRegionArea = pAreaNode.InnerXml
                                ApConfig.Write2Log(NSSregion.Name & " " & sRegionArea & " sAreaFormat " & sAreaFormat & " IsNumeric(sRegionArea) " & CStr(IsNumeric(sRegionArea)), False, -1, True, "", Nothing)
                                sRegionArea = ApHydroConfig.FormatParamValue(CDbl(sRegionArea), sAreaFormat)
                            End If
                        End If
                        pNum_XMLDoc = Nothing
                    End If
                    ' displayparams repeats the DISPLAYPARAMS htparams value unchanged on every
                    ' region.
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<REGION name=""" & NSSregion.Name & """ area=""" & sRegionArea & """ displayparams=""" & sDisplayParams & """>"

                    ' ORIGREGIONS is written only when DREGIONCOLORIGNAME holds two or more
                    ' entries, each an original region name mapped to its area.
                    dRegionColOrigName = CType(ApConfigBasic.HashtableGetValue(htparams, "DREGIONCOLORIGNAME", Nothing, True), ESRI.PRIREFEN.ApFramework.dCollection)
                    If Not dRegionColOrigName Is Nothing AndAlso dRegionColOrigName.Count > 1 Then
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<ORIGREGIONS>"
                        sTotalArea = sRegionArea
                        dSumArea = 0
                        iOrigCount = dRegionColOrigName.Count
                        iOrigCounter = 0
                        For Each sOrigName As String In dRegionColOrigName.ReturnKeys()
                            iOrigCounter = iOrigCounter + 1
                            sOrigArea = CStr(dRegionColOrigName.GetValueString(sOrigName, ""))
                            sOrigArea = CStr(ApHydroConfig.SignificantDigits(CDbl(sOrigArea), 3))
                            dSumArea = dSumArea + CDbl(sOrigArea)
                            ' Each part area is rounded to 3 significant digits and summed, and
                            ' the last part absorbs the difference so the parts add up to the
                            ' region area. Example: region area 10.0 with parts 3.333, 3.333 and
                            ' 3.334 rounds each to 3.33, the sum is 9.99, so the last becomes 3.33
                            ' + 0.01 = 3.34. Str gives positive numbers a leading space.
                            If iOrigCounter = iOrigCount Then
                                sOrigArea = Str(CDbl(sOrigArea) + (CDbl(sTotalArea) - dSumArea))
                            End If
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<ORIGREGION name=""" & sOrigName & """ area=""" & sOrigArea & """/>"
                        Next
                        sResultsXMLString = sResultsXMLString & vbCrLf & "</ORIGREGIONS>"
                    End If

                    sResultsXMLString = sResultsXMLString & vbCrLf & "<PARAMETERS>"
                    iNParams = NSSregion.Parameters.Count
                    sRegionName = NSSregion.Name
                    ' Comparison operators in region names are replaced with letters, and each
                    ' replacement runs over the whole accumulated text so the REGION element just
                    ' written carries the new name too. Two-character operators are handled before
                    ' single ones; otherwise <= would first become lt=. Example: Area <= 100
                    ' becomes Area le 100.
                    If InStr(1, sRegionName, "<=") > 0 Then
                        sNSSRegionName = Replace(sRegionName, "<=", "le")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If
                    If InStr(1, sRegionName, "=<") > 0 Then
                        sNSSRegionName = Replace(sRegionName, "=<", "le")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If
                    If InStr(1, sRegionName, "=>") > 0 Then
                        sNSSRegionName = Replace(sRegionName, "=>", "ge")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If
                    If InStr(1, sRegionName, ">=") > 0 Then
                        sNSSRegionName = Replace(sRegionName, ">=", "ge")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If
                    If InStr(1, sRegionName, "<") > 0 Then
                        sNSSRegionName = Replace(sRegionName, "<", "lt")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If
                    If InStr(1, sRegionName, ">") > 0 Then
                        sNSSRegionName = Replace(sRegionName, ">", "gt")
                        sResultsXMLString = Replace(sResultsXMLString, sRegionName, sNSSRegionName)
                        sRegionName = sNSSRegionName
                    End If

                    ' Each parameter of the region becomes one PARAMETER element carrying value,
                    ' units, min, max and a range warning.
                    For iIndex = 0 To iNParams - 1
                        pWarning = ""
                        NSSparam = CType(NSSregion.Parameters(iIndex), libStreamstatsDB.nssParameter)
                        ' The area parameter always reports the whole scenario area, not this
                        ' region's share, formatted with sAreaFormat.
                        If NSSparam.NSSName = sNSSAreaTag Then
                            sParamValue = CStr(NSSscenario.GetArea(False))
                            sParamValue = ApHydroConfig.FormatParamValue(CDbl(sParamValue), sAreaFormat)
                        ElseIf Not dNSSParamValuesArg Is Nothing Then
                            sParamValue = CStr(dNSSParamValuesArg.GetValueString(NSSparam.NSSName, ""))
                        ElseIf XMLSTRINGTAG <> "XMLSTRING" Then
                            nssParamXMLString = sXMLString
                            pNum_XMLDoc = New System.Xml.XmlDocument
                            pNum_XMLDoc.LoadXml(nssParamXMLString)
                            pNodeParameters = pNum_XMLDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")
                            For Each pNum_XMLElement In pNodeParameters
                                If Not IsDBNull(pNum_XMLElement.GetAttribute(NSSparam.NSSName)) Then
                                    sParamValue = pNum_XMLElement.GetAttribute(NSSparam.NSSName)
                                End If
                            Next
                            pNum_XMLDoc = Nothing
                        End If
                        ' The range test runs only when value, min and max are all numeric, so a
                        ' missing limit leaves the warning empty. Example: value 250 with max 200
                        ' gives the warning above max value 200; value 5 with min 10 gives below
                        ' min value 10.
                        sMax = CStr(NSSparam.GetMax(False))
                        sMin = CStr(NSSparam.GetMin(False))
                        sParamName = Trim(NSSparam.Name)
                        bNotDisplayed = False
                        If IsNumeric(sParamValue) And IsNumeric(sMax) And IsNumeric(sMin) Then
                            If CDbl(sParamValue) > CDbl(sMax) Then
                                pWarning = "above max value " & sMax
                            ElseIf CDbl(sParamValue) < CDbl(sMin) Then
                                pWarning = "below min value " & sMin
                            End If
                            ' A parameter is hidden when its GIS name from dNSSGISParams, or its
                            ' own name when there is no mapping, is listed in dParamsToDisplay.
                            ' Its value is then replaced by within range or outside of range, it
                            ' gets displayparam=0, and the hidden-values warning is raised. Hiding
                            ' happens only inside the numeric branch.
                            If Not dParamsToDisplay Is Nothing AndAlso dParamsToDisplay.Count > 0 Then
                                sGISParamName = ApConfigBasic.HashtableGetString(dNSSGISParams, sParamName, "")
                                If sGISParamName <> "" Then
                                    If ApConfigBasic.HashtableGetString(dParamsToDisplay, sGISParamName, "") <> "" Then
                                        If pWarning = "" Then
                                            sParamValue = "within range"
                                        Else
                                            sParamValue = "outside of range"
                                        End If
                                        bHiddenParamsFound = True
                                        bNotDisplayed = True
                                    End If
                                ElseIf ApConfigBasic.HashtableGetString(dParamsToDisplay, sParamName, "") <> "" Then
                                    If pWarning = "" Then
                                        sParamValue = "within range"
                                    Else
                                        sParamValue = "outside of range"
                                    End If
                                    bHiddenParamsFound = True
                                    bNotDisplayed = True
                                End If
                            End If
                        End If
                        ' Any range warning marks the whole result as having odd values, which
                        ' blanks error statistics for the area-averaged flows. It also records the
                        ' region, so its own weighted flows lose their statistics too.
                        If pWarning <> "" Then
                            bOddValuesFound = True
                            dOutOfRangeRegions.Add(NSSregion.Name, NSSregion.Name)
                        End If
                        If IsNumeric(Left(sParamName, 1)) Then
                            sParamName = "_" & sParamName
                        End If
                        ' Units use the English label from the parameter's units.
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<PARAMETER name= """ & sParamName & """ value=""" & sParamValue & """ units=""" & NSSparam.Units.EnglishLabel & """ min=""" & sMin & """ max=""" & sMax & """ warning=""" & pWarning & """"
                        If Not bNotDisplayed Then
                            sResultsXMLString = sResultsXMLString & " />"
                        Else
                            sResultsXMLString = sResultsXMLString & " displayparam=""0""/>"
                        End If
                    Next
                    ' Closes this region; the undefined part, if any, is added after all defined
                    ' regions.
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</PARAMETERS>"
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</REGION>"
                Next

                ' The undefined part is listed as its own REGION with only an area. That area
                ' comes from the region field named by UndefinedRegionID and is cached in
                ' UNDEFINEDREGIONAREA under the region type. When the field is not found, the
                ' value cached by an earlier call is used instead.
                If bHasUndefined Then
                    pUndefField = Nothing
                    If Not pRegionFields Is Nothing Then
                        pUndefField = pRegionFields.GetApFieldByName(Trim(sUndefinedRegionID))
                    End If
                    If Not pUndefField Is Nothing Then
                        sParamValue = ApHydroConfig.FormatParamValue(CDbl(pUndefField.Value), sAreaFormat)
                        ApConfigBasic.HashtableAddValue(dDefinedAreas, SRegionType, sParamValue, True)
                        ApConfigBasic.HashtableAddValue(htparams, "UNDEFINEDREGIONAREA", dDefinedAreas, True)
                    ElseIf Not dDefinedAreas Is Nothing Then
                        sParamValue = ApConfigBasic.HashtableGetString(dDefinedAreas, SRegionType, "")
                    End If
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<REGION name=""Undefined Region"" area=""" & sParamValue & """>"
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</REGION>"
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "</REGIONS>"
                ' FLOWS holds the area-averaged FLOWTYPE, when there is no undefined part,
                ' followed by one FLOWTYPE per region in weighted cases.
                sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOWS>"

                ' Flow field definitions come from the ApFields tagged Flows. With none
                ' configured, an empty set is started and flow fields are created on demand below.
                pFlowsNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", "ApFields[@TagName='Flows']", "", "")
                If Not pFlowsNode Is Nothing Then
                    pNewFieldsDefinitions = ApConfigWork.apProgMgr.GetApFields(pFlowsNode)
                Else
                    pNewFieldsDefinitions = New ESRI.PRIREFEN.ApFramework.ApFields
                End If

                ' The watershed feature layer is looked up by layer name, then by dataset name,
                ' and must be valid. If pMap is Nothing or both lookups fail, the GlobalWatershed
                ' entry of TARGETLAYERS is tried.
                If Not pMap Is Nothing Then
                    pPartialFlowFeatureLayer = CType(ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, LayerName, False), IFeatureLayer)
                    If pPartialFlowFeatureLayer Is Nothing Then
                        pPartialFlowFeatureLayer = CType(ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, LayerName, ""), IFeatureLayer)
                    End If
                    bFound = True
                    If pPartialFlowFeatureLayer Is Nothing Then
                        bFound = False
                    ElseIf Not pPartialFlowFeatureLayer.Valid Then
                        bFound = False
                    End If
                End If
                If Not bFound Then
                    If Not bFound Then
                        bFound = True
                        pApLayers = CType(ApConfigBasic.HashtableGetValue(htparams, "TARGETLAYERS", Nothing, True), ESRI.PRIREFEN.ApFramework.ApLayers)
                        If Not pApLayers Is Nothing Then
                            pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershed")
                            If Not pApLayer Is Nothing Then
                                pPartialFlowFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
                            End If
                            If pPartialFlowFeatureLayer Is Nothing Then
                                bFound = False
                            ElseIf Not pPartialFlowFeatureLayer.Valid Then
                                bFound = False
                            End If
                        Else
                            bFound = False
                        End If
                    End If
                    ' When every lookup fails, RETURNCODE and RETURNMSG are set and a warning is
                    ' logged, but the XML is still built. pFeature then stays Nothing, so no field
                    ' values are written.
                    If Not bFound Then
                        ApConfigBasic.HashtableAddValue(htparams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, False)
                        ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", "BuildResultXML: Watershed layer not found.", False)
                        ApConfig.Write2Log("BuildResultXML: Watershed layer not found.", False, -1, True, "", Nothing)
                        If Not messages Is Nothing Then
                            messages.AddWarning("BuildResultXML: Watershed layer not found.")
                        End If
                    End If
                End If
                ' mOID identifies the single watershed feature whose flow fields are updated.
                If bFound Then
                    pPartialFlowFeatureClass = pPartialFlowFeatureLayer.FeatureClass
                    pFeature = pPartialFlowFeatureClass.GetFeature(CInt(mOID))
                End If

                ' Area-averaged flows are written only when no part of the watershed is undefined.
                ' With more than one region the FLOWTYPE is named Area-Averaged; with one region
                ' it is unnamed.
                If Not bHasUndefined Then
                    If iNRegions > 1 Then
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOWTYPE name=""Area-Averaged"" errortype=""" & sErrorType & """"
                    Else
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOWTYPE name="""" errortype=""" & sErrorType & """"
                    End If
                    ' errortypeplus appears only when a second error type was supplied.
                    If sErrorTypePlus <> "" Then
                        sResultsXMLString = sResultsXMLString & " errortypeplus=""" & sErrorTypePlus & """ > "
                    Else
                        sResultsXMLString = sResultsXMLString & " > "
                    End If

                    ' Only remote database workspaces get an edit session. Non-versioned multiuser
                    ' editing is used when supported, otherwise a standard session with one edit
                    ' operation, and bMultiuserEditing tells Finally which close sequence to use.
                    ' Features in other workspace types are stored directly.
                    If Not pPartialFlowFeatureClass Is Nothing Then
                        pWorkspace = CType(pPartialFlowFeatureClass, IDataset).Workspace
                        bMultiuserEditing = False
                        If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                            pWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)
                            pMultiuserEdit = CType(pWorkspace, IMultiuserWorkspaceEdit)
                            If pMultiuserEdit.SupportsMultiuserEditSessionMode(esriMultiuserEditSessionMode.esriMESMNonVersioned) Then
                                pMultiuserEdit.StartMultiuserEditing(esriMultiuserEditSessionMode.esriMESMNonVersioned)
                                bMultiuserEditing = True
                            End If
                            If Not bMultiuserEditing Then
                                pWorkspaceEdit.StartEditing(False)
                                pWorkspaceEdit.StartEditOperation()
                            End If
                        End If
                    End If

                    iStreamflowsDisplayOrder = 0
                    ' FLOWSDISPLAYORDER for the region type is a comma list of flow names, trimmed
                    ' and upper-cased. A count that differs from dFlows only raises a warning.
                    StreamflowsDisplayOrder = ApConfigBasic.HashtableGetString(htparams, SRegionType & "FLOWSDISPLAYORDER", "")
                    If Trim(StreamflowsDisplayOrder) <> "" Then
                        arrStreamflowsDisplayOrder = StreamflowsDisplayOrder.Split(","c)
                        If Not arrStreamflowsDisplayOrder Is Nothing Then
                            iStreamflowsDisplayOrder = arrStreamflowsDisplayOrder.Length
                            For i = 0 To iStreamflowsDisplayOrder - 1
                                arrStreamflowsDisplayOrder(i) = Trim(UCase(arrStreamflowsDisplayOrder(i)))
                            Next
                            If dFlows.Length <> iStreamflowsDisplayOrder Then
                                If Not messages Is Nothing Then
                                    messages.AddWarning("The number of flows computed by NSS (" & CStr(dFlows.Length) & ") is different from the number of flows in the FLOWSDISPLAYORDER list (" & CStr(iStreamflowsDisplayOrder) & ").")
                                End If
                                ApConfig.Write2Log("Warning: The number of flows computed by NSS (" & CStr(dFlows.Length) & ") is different from the number of flows in the FLOWSDISPLAYORDER list (" & CStr(iStreamflowsDisplayOrder) & ").", False, -1, True, "", Nothing)
                            End If
                        End If
                    End If

                    ' lStreamflowsDisplayOrder maps a 1-based display position (the key) to a
                    ' 1-based flow number. Example: order 2,10 with dependent variables named 10
                    ' and 2. Flow 1, named 10, sits at list position 2, so key 2 maps to 1. Flow
                    ' 2, named 2, maps key 1 to 2, and the output lists 2 before 10. Without an
                    ' order, position n maps to flow n.
                    lStreamflowsDisplayOrder = New ApFrameWork.dCollection
                    iIndex = 0
                    If iStreamflowsDisplayOrder > 0 Then
                        sFlowNames = ""
                        For iFlowNum = 1 To dFlows.Length
                            sFlowName = Trim(CStr(NSSscenario.UserRegions(0).Region.DepVars(iFlowNum - 1).Name))
                            If sFlowNames = "" Then
                                sFlowNames = sFlowName
                            Else
                                sFlowNames = sFlowNames & "," & sFlowName
                            End If
                            ' The match is an exact string comparison, so a flow name must equal
                            ' the upper-cased list entry; unmatched flows get no position and are
                            ' not written.
                            i = System.Array.IndexOf(arrStreamflowsDisplayOrder, sFlowName)
                            If i > -1 Then
                                lStreamflowsDisplayOrder.Add(iFlowNum, CStr(i + 1))
                            End If
                        Next
                        ' When no computed flow matches the list, FLOWTYPE stays empty and the
                        ' warning names every computed flow.
                        If lStreamflowsDisplayOrder.Count = 0 AndAlso Not messages Is Nothing Then
                            messages.AddWarning("There are no calculated flows (" & sFlowNames & ") matching FLOWDISPLAYORDER " & StreamflowsDisplayOrder & ".")
                        End If
                    Else
                        For iFlowNum = 1 To dFlows.Length
                            lStreamflowsDisplayOrder.Add(iFlowNum, CStr(iFlowNum))
                        Next
                    End If

                    ' Display positions without a numeric mapping are skipped; iIndex is the
                    ' 0-based index into the flow arrays and the dependent variables.
                    For iFlow = 1 To dFlows.Length
                        If IsNumeric(lStreamflowsDisplayOrder.GetValue(CStr(iFlow))) Then
                            iIndex = Int(lStreamflowsDisplayOrder.GetValue(CStr(iFlow))) - 1
                            sFlowName = Trim(CStr(NSSscenario.UserRegions(0).Region.DepVars(iIndex).Name))
                            ' Unit abbreviation follows the project's metric setting.
                            sUnitsAbbrev = CStr(NSSscenario.UserRegions(0).Region.DepVars(iIndex).Units.Abbrev(NSSscenario.Project.Metric))
                            sFlowFieldName = ""
                            If SRegionType = "PEAKFLOWS" Then
                                sFlowPrefix = "PK"
                            Else
                                sFlowPrefix = "Q"
                            End If
                            ' Flow names become field names. A numeric name gets PK for PEAKFLOWS,
                            ' Q otherwise, with a decimal point turned into an underscore, so 2.33
                            ' becomes PK2_33. A name starting with a digit gets M, then any Q
                            ' after the first character becomes D, plus a Y when there is no + or
                            ' -: 7Q10 becomes M7D10Y. Remaining dots are then removed.
                            If IsNumeric(sFlowName) Then
                                If Int(sFlowName) <> sFlowName Then
                                    sFlowName = ApHydroConfig.StringReplaceChars(sFlowName, ".", "_")
                                End If
                                sFlowName = sFlowPrefix & sFlowName
                            Else
                                If IsNumeric(Left(sFlowName, 1)) Then
                                    sFlowName = "M" & sFlowName
                                    If InStr(1, UCase(sFlowName), "Q") > 1 Then
                                        sFlowName = Replace(sFlowName, "Q", "D")
                                        If InStr(sFlowName, "+") <= 0 And InStr(sFlowName, "-") <= 0 Then
                                            sFlowName = sFlowName & "Y"
                                        End If
                                    End If
                                End If
                                sFlowName = ApHydroConfig.StringReplaceChars(sFlowName, ".", "")
                            End If
                            If sFlowFieldName = "" Then
                                sFlowFieldName = sFlowName
                            End If
                            ' Field definitions are reused by name. A missing one is created as a
                            ' double, 14 wide with 2 decimals, and added so the schema check below
                            ' can create the column.
                            pFld = pNewFieldsDefinitions.GetApFieldByName(sFlowFieldName)
                            If pFld Is Nothing Then
                                pFld = pNewFieldsDefinitions.Create(sFlowFieldName, ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, sFlowFieldName)
                                pFld.FieldWidth = 14
                                pFld.Decimals = 2
                                pNewFieldsDefinitions.Add(pFld, pFld.TagName)
                            End If
                            ' The stored value is rounded to 3 significant digits, for example
                            ' 1234.5 becomes 1230.
                            If IsNumeric(dFlows(iIndex)) Then
                                pFld.Value = CStr(ApHydroConfig.SignificantDigits(CDbl(dFlows(iIndex)), 3))
                            End If
                            ' The field is found by name, then by alias. If it is still missing,
                            ' AllFieldsOk runs over all definitions, the feature is fetched again
                            ' and the name is searched once more. The warnings say whether the
                            ' field was created or still not found.
                            If Not pFeature Is Nothing Then
                                pFld.index = pFeature.Fields.FindField(pFld.Name)
                                If pFld.index < 0 Then
                                    pFld.index = pFeature.Fields.FindFieldByAliasName(pFld.AliasName)
                                End If
                                If pFld.index < 0 Then
                                    ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.apProgMgr.pApp, pApLayer, pNewFieldsDefinitions, Nothing, "")
                                    pFeature = pPartialFlowFeatureClass.GetFeature(CInt(mOID))
                                    pFld.index = pFeature.Fields.FindField(pFld.Name)
                                    If pFld.index < 0 Then
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("Field " & pFld.Name & " not found in " & pPartialFlowFeatureLayer.Name & ".")
                                        End If
                                    ElseIf Not messages Is Nothing Then
                                        messages.AddWarning("Field " & pFld.Name & " created in " & pPartialFlowFeatureLayer.Name & ".")
                                    End If
                                End If
                                If pFld.index > 0 Then
                                    ' Values above 10 raised to (width - decimals + 1) are not
                                    ' written; with width 14 and 2 decimals that limit is 10^13. A
                                    ' companion field named with _YR, if present, receives the
                                    ' equivalent years. The feature is stored after each flow.
                                    If Not (CDbl(pFld.Value) > 10 ^ (pFld.FieldWidth - pFld.Decimals + 1)) Then
                                        If IsNumeric(dFlows(iIndex)) Then
                                            pFeature.Value(pFld.index) = ApHydroConfig.SignificantDigits(CDbl(dFlows(iIndex)), 3)
                                        End If
                                        If pFeature.Fields.FindField(pFld.Name & "_YR") > 0 Then
                                            pFeature.Value(pFeature.Fields.FindField(pFld.Name & "_YR")) = dEquivYears(iIndex)
                                        End If
                                        pFeature.Store()
                                    Else
                                        If Not messages Is Nothing Then
                                            messages.AddWarning(pFld.Name & "= " & pFld.Value & " exceeds the width of the field.")
                                        End If
                                        ApConfig.Write2Log(pFld.Name & "= " & pFld.Value & " exceeds the width of the field.", False, -1, True, "", Nothing)
                                    End If
                                End If
                            End If
                            sLowPredInt = ""
                            sHighPredInt = ""
                            sError = ""
                            sErrorPlus = ""
                            sEquivYears = ""
                            ' Prediction intervals are reported only when they exist and no
                            ' parameter was out of range. Limits are rounded to 3 significant
                            ' digits, and a zero limit is shown as blank.
                            If bPredIntsExist And Not bOddValuesFound Then
                                If IsNumeric(dPredInts(0, iIndex)) Then
                                    sLowPredInt = CStr(ApHydroConfig.SignificantDigits(CDbl(dPredInts(0, iIndex)), 3))
                                End If
                                If CDbl(sLowPredInt) = 0 Then
                                    sLowPredInt = ""
                                End If
                                If IsNumeric(dPredInts(1, iIndex)) Then
                                    sHighPredInt = CStr(ApHydroConfig.SignificantDigits(CDbl(dPredInts(1, iIndex)), 3))
                                End If
                                If CDbl(sHighPredInt) = 0 Then
                                    sHighPredInt = ""
                                End If
                            End If
                            ' Standard errors and equivalent years are rounded to 2 significant
                            ' digits and blanked when zero, again only when every parameter was in
                            ' range.
                            If Not bOddValuesFound Then
                                If IsNumeric(dErrors(iIndex)) Then
                                    sError = CStr(ApHydroConfig.SignificantDigits(CDbl(dErrors(iIndex)), 2))
                                End If
                                If sError <> "" AndAlso CDbl(sError) = 0 Then
                                    sError = ""
                                End If
                                If Not dErrorsPlus Is Nothing Then
                                    If IsNumeric(dErrorsPlus(iIndex)) Then
                                        sErrorPlus = CStr(ApHydroConfig.SignificantDigits(CDbl(dErrorsPlus(iIndex)), 2))
                                    End If
                                    If CDbl(sErrorPlus) = 0 Then
                                        sErrorPlus = ""
                                    End If
                                End If
                                If IsNumeric(dEquivYears(iIndex)) Then
                                    sEquivYears = CStr(ApHydroConfig.SignificantDigits(CDbl(dEquivYears(iIndex)), 2))
                                End If
                                If CDbl(sEquivYears) = 0 Then
                                    sEquivYears = ""
                                End If
                            End If
                            ' The FLOW value is the rounded text held in the field definition, so
                            ' the XML and the feature field show the same number. errorplus
                            ' appears only when dErrorsPlus exists.
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOW name=""" & sFlowName & """ value=""" & pFld.Value & """ unit=""" & sUnitsAbbrev & """ error=""" & sError & """"
                            If Not dErrorsPlus Is Nothing Then
                                sResultsXMLString = sResultsXMLString & " errorplus=""" & sErrorPlus & """"
                            End If
                            sResultsXMLString = sResultsXMLString & " equivyears=""" & sEquivYears & """ lowpredint=""" & sLowPredInt & """ highpredint=""" & sHighPredInt & """/>"
                        End If
                    Next
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</FLOWTYPE>"
                    ' Citation and URL come from the database source of the first user region.
                    sNSSDataSource = CStr(libNSSDataBase.DB.Sources.ItemByKey(NSSscenario.UserRegions(0).Region.DataSourceID).Name)
                    sNSSDataSourceURL = CStr(libNSSDataBase.DB.Sources.ItemByKey(NSSscenario.UserRegions(0).Region.DataSourceID).URL)
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<URL>" & sNSSDataSourceURL & "</URL>"
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<CITATION>" & sNSSDataSource & "</CITATION>"
                End If

                pRegionXMLCollection = CType(ApConfigBasic.HashtableGetValue(htparams, "dRegionXMLCollection", Nothing, True), ESRI.PRIREFEN.ApFramework.dCollection)
                ApConfig.Write2Log("flows in each region nregions " & CStr(iNRegions), False, -1, True, "", Nothing)
                ' In VB, And binds tighter than Or, so the test reads iNRegions > 1 Or (iNRegions
                ' = 1 And bHasUndefined): several regions, or one region plus an undefined part,
                ' produce per-region flows.
                If iNRegions > 1 Or iNRegions = 1 And bHasUndefined Then
                    iWeighted = 1
                    ' Without a prepared dRegionXMLCollection, one scenario XML per region is
                    ' built, and only when XMLSTRINGTAG is not the default. A fresh copy of the
                    ' whole text is loaded, every scenario child naming another region is removed,
                    ' and the remaining region's area attribute is set to the whole scenario area.
                    ' Each region's equations thus run on the full watershed area.
                    If pRegionXMLCollection Is Nothing Then
                        pRegionXMLCollection = New ESRI.PRIREFEN.ApFramework.dCollection
                        If XMLSTRINGTAG <> "XMLSTRING" Then
                            nssParamXMLString = sXMLString
                            pNum_XMLDoc = New System.Xml.XmlDocument
                            pNum_XMLDoc.LoadXml(nssParamXMLString)
                            pNodeParameters = pNum_XMLDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")
                            For Each pNum_XMLElement In pNodeParameters
                                pRegionXMLDoc = New System.Xml.XmlDocument
                                pRegionXMLDoc.LoadXml(nssParamXMLString)
                                pScenarioNode = pRegionXMLDoc.SelectSingleNode("NSSproject/NSSScenario")
                                sUserRegionName = pNum_XMLElement.GetAttribute("name")
                                sScenarioArea = CStr(NSSscenario.GetArea(False))
                                ' ChildNodes is copied to a list first because removing nodes
                                ' while enumerating the live ChildNodes collection would disturb
                                ' the enumeration.
                                Dim pChildNodes As New System.Collections.Generic.List(Of System.Xml.XmlNode)
                                For Each pNum_XMLNode In pScenarioNode.ChildNodes
                                    pChildNodes.Add(pNum_XMLNode)
                                Next
                                For Each pNum_XMLNode In pChildNodes
                                    If pNum_XMLNode.Attributes.Count > 0 Then
                                        pNum_XMLNodeAtt = pNum_XMLNode.Attributes
                                        For Each pNum_XMLAttribute In pNum_XMLNodeAtt
                                            If pNum_XMLAttribute.Name = "name" Then
                                                sRegionName = pNum_XMLAttribute.InnerXml
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If sRegionName <> sUserRegionName Then
                                        pScenarioNode.RemoveChild(pNum_XMLNode)
                                    End If
                                Next
                                For Each pNum_XMLNode In pScenarioNode.ChildNodes
                                    If pNum_XMLNode.Attributes.Count > 0 Then
                                        pNum_XMLNodeAtt = pNum_XMLNode.Attributes
                                        For Each pNum_XMLAttribute In pNum_XMLNodeAtt
                                            If pNum_XMLAttribute.Name = sNSSAreaTag Then
                                                sRegionArea = pNum_XMLAttribute.InnerXml
                                                pNum_XMLAttribute.InnerXml = sScenarioArea
                                                ApConfig.Write2Log("Sregion area " & sRegionArea & " sscenario area " & sScenarioArea, False, -1, True, "", Nothing)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next
                                ' Each reduced document is stored under its region name, which
                                ' becomes the FLOWTYPE name and the suffix of the region's field
                                ' names.
                                pRegionXMLCollection.Add(pRegionXMLDoc.OuterXml, sUserRegionName)
                                pRegionXMLDoc = Nothing
                                If Not IsDBNull(pNum_XMLElement.GetAttribute(NSSparam.NSSName)) Then
                                    sParamValue = pNum_XMLElement.GetAttribute(NSSparam.NSSName)
                                End If
                            Next
                            pNum_XMLDoc = Nothing
                        End If
                    End If
                    ApConfig.Write2Log("dRegionXMLCollection Is Nothing" & CStr(pRegionXMLCollection Is Nothing), False, -1, True, "", Nothing)
                    If Not pRegionXMLCollection Is Nothing Then
                        ' Each region's XML is placed under XMLSTRING and CalculateFlow is run on
                        ' it. The flow, error, equivalent-year and prediction arrays are then read
                        ' again from htparams, so the FLOWTYPE below is written from values read
                        ' after this region's CalculateFlow call.
                        For Each vRegionKey In pRegionXMLCollection.ReturnKeys()
                            sRegionXMLString = CStr(pRegionXMLCollection.GetValueString(CStr(vRegionKey), ""))
                            ApConfigBasic.HashtableAddValue(htparams, "XMLSTRING", sRegionXMLString, True)
                            ApConfig.Write2Log("sRegionXMLString  " & sRegionXMLString, False, -1, True, "", Nothing)
                            bFound = CalculateFlow(htparams, "XMLSTRING", bUrban, False)
                            dFlows = CType(ApConfigBasic.HashtableGetValue(htparams, "dFlows", Nothing, True), System.Array)
                            dErrors = CType(ApConfigBasic.HashtableGetValue(htparams, "dErrors", Nothing, True), System.Array)
                            dErrorsPlus = CType(ApConfigBasic.HashtableGetValue(htparams, "dErrorsPlus", Nothing, True), System.Array)
                            dEquivYears = CType(ApConfigBasic.HashtableGetValue(htparams, "dEquivYears", Nothing, True), System.Array)
                            bPredIntsExist = CBool(ApConfigBasic.HashtableGetValue(htparams, "bPredIntsExist", Nothing, True))
                            If bPredIntsExist Then
                                dPredInts = CType(ApConfigBasic.HashtableGetValue(htparams, "dPredInts", Nothing, True), System.Array)
                            End If
                            sErrorType = ApConfigBasic.HashtableGetString(htparams, "sErrorType", "")
                            sErrorTypePlus = ApConfigBasic.HashtableGetString(htparams, "sErrorTypePlus", "")
                            ' FLOWTYPE is named after the region key with the same
                            ' operator-to-letter replacements, in the same order, as the REGION
                            ' names above.
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOWTYPE name=""" & Replace(Replace(Replace(Replace(Replace(Replace(CStr(vRegionKey), "<=", "le"), "=<", "le"), "=>", "ge"), ">=", "ge"), "<", "lt"), ">", "gt") & """ errortype=""" & sErrorType & """"
                            If sErrorTypePlus = "" Then
                                sResultsXMLString = sResultsXMLString & ">"
                            Else
                                sResultsXMLString = sResultsXMLString & " errortypeplus=""" & sErrorTypePlus & """>"
                            End If

                            ' The display-order mapping is rebuilt only when the area-averaged
                            ' block did not create it, which happens when the watershed has an
                            ' undefined part. Otherwise the same mapping is reused for every
                            ' region.
                            If lStreamflowsDisplayOrder Is Nothing Then
                                iStreamflowsDisplayOrder = 0
                                StreamflowsDisplayOrder = ApConfigBasic.HashtableGetString(htparams, SRegionType & "FLOWSDISPLAYORDER", "")
                                If Trim(StreamflowsDisplayOrder) <> "" Then
                                    arrStreamflowsDisplayOrder = StreamflowsDisplayOrder.Split(","c)
                                    If Not arrStreamflowsDisplayOrder Is Nothing Then
                                        iStreamflowsDisplayOrder = arrStreamflowsDisplayOrder.Length
                                        For i = 0 To iStreamflowsDisplayOrder - 1
                                            arrStreamflowsDisplayOrder(i) = Trim(UCase(arrStreamflowsDisplayOrder(i)))
                                        Next
                                        If dFlows.Length <> iStreamflowsDisplayOrder Then
                                            ApConfig.Write2Log("Warning: The number of flows computed by NSS (" & CStr(dFlows.Length) & ") is different from the number of flows in the FLOWSDISPLAYORDER list (" & CStr(iStreamflowsDisplayOrder) & ").", False, -1, True, "", Nothing)
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Warning: The number of flows computed by NSS (" & CStr(dFlows.Length) & ") is different from the number of flows in the FLOWSDISPLAYORDER list (" & CStr(iStreamflowsDisplayOrder) & ").")
                                            End If
                                        End If
                                    End If
                                End If
                                lStreamflowsDisplayOrder = New ApFrameWork.dCollection
                                iIndex = 0
                                If iStreamflowsDisplayOrder > 0 Then
                                    For iFlowNum = 1 To dFlows.Length
                                        sFlowName = Trim(CStr(NSSscenario.UserRegions(0).Region.DepVars(iFlowNum - 1).Name))
                                        i = System.Array.IndexOf(arrStreamflowsDisplayOrder, sFlowName)
                                        If i > -1 Then
                                            lStreamflowsDisplayOrder.Add(iFlowNum, CStr(i + 1))
                                        End If
                                    Next
                                Else
                                    For iFlowNum = 1 To dFlows.Length
                                        lStreamflowsDisplayOrder.Add(iFlowNum, CStr(iFlowNum))
                                    Next
                                End If
                            End If

                            For iFlow = 1 To dFlows.Length
                                If IsNumeric(lStreamflowsDisplayOrder.GetValue(CStr(iFlow))) Then
                                    iIndex = Int(lStreamflowsDisplayOrder.GetValue(CStr(iFlow))) - 1
                                    sFlowName = Trim(CStr(NSSscenario.UserRegions(0).Region.DepVars(iIndex).Name))
                                    sUnitsAbbrev = CStr(NSSscenario.UserRegions(0).Region.DepVars(iIndex).Units.Abbrev(NSSscenario.Project.Metric))
                                    If SRegionType = "PEAKFLOWS" Then
                                        sFlowPrefix = "PK"
                                    Else
                                        sFlowPrefix = "Q"
                                    End If
                                    If IsNumeric(sFlowName) Then
                                        ' Here a decimal point is dropped instead of turned into
                                        ' an underscore, so 2.33 becomes PK233.
                                        If Int(sFlowName) <> sFlowName Then
                                            sFlowName = ApHydroConfig.StringReplaceChars(sFlowName, ".", "")
                                        End If
                                        sFlowName = sFlowPrefix & sFlowName
                                    Else
                                        If IsNumeric(Left(sFlowName, 1)) Then
                                            sFlowName = "M" & sFlowName
                                            If InStr(1, UCase(sFlowName), "Q") > 1 Then
                                                sFlowName = Replace(sFlowName, "Q", "D")
                                                If InStr(sFlowName, "+") <= 0 And InStr(sFlowName, "-") <= 0 Then
                                                    sFlowName = sFlowName & "Y"
                                                End If
                                            End If
                                        End If
                                        sFlowName = ApHydroConfig.StringReplaceChars(sFlowName, ".", "")
                                    End If
                                    sLowPredInt = ""
                                    sHighPredInt = ""
                                    sError = ""
                                    sErrorPlus = ""
                                    sEquivYears = ""
                                    ' Statistics for this region are blanked when any of its
                                    ' parameters fell outside its range; other regions keep
                                    ' theirs.
                                    If Trim(CStr(dOutOfRangeRegions.GetValueString(CStr(vRegionKey), ""))) = "" Then
                                        If bPredIntsExist Then
                                            If IsNumeric(dPredInts(0, iIndex)) Then
                                                sLowPredInt = CStr(ApHydroConfig.SignificantDigits(CDbl(dPredInts(0, iIndex)), 3))
                                            End If
                                            If CDbl(sLowPredInt) = 0 Then
                                                sLowPredInt = ""
                                            End If
                                            If IsNumeric(dPredInts(1, iIndex)) Then
                                                sHighPredInt = CStr(ApHydroConfig.SignificantDigits(CDbl(dPredInts(1, iIndex)), 3))
                                            End If
                                            If CDbl(sHighPredInt) = 0 Then
                                                sHighPredInt = ""
                                            End If
                                        End If
                                        If IsNumeric(dErrors(iIndex)) Then
                                            sError = CStr(ApHydroConfig.SignificantDigits(CDbl(dErrors(iIndex)), 2))
                                        End If
                                        If sError <> "" AndAlso CDbl(sError) = 0 Then
                                            sError = ""
                                        End If
                                        If Not dErrorsPlus Is Nothing Then
                                            If IsNumeric(dErrorsPlus(iIndex)) Then
                                                sErrorPlus = CStr(ApHydroConfig.SignificantDigits(CDbl(dErrorsPlus(iIndex)), 2))
                                            End If
                                            If CDbl(sErrorPlus) = 0 Then
                                                sErrorPlus = ""
                                            End If
                                        End If
                                        If IsNumeric(dEquivYears(iIndex)) Then
                                            sEquivYears = CStr(ApHydroConfig.SignificantDigits(CDbl(dEquivYears(iIndex)), 2))
                                        End If
                                        If CDbl(sEquivYears) = 0 Then
                                            sEquivYears = ""
                                        End If
                                    End If
                                    ' Flow text is the value rounded to 3 significant digits, or
                                    ' empty when that result is not numeric.
                                    If IsNumeric(ApHydroConfig.SignificantDigits(CDbl(dFlows(iIndex)), 3)) Then
                                        sFlow = CStr(ApHydroConfig.SignificantDigits(CDbl(dFlows(iIndex)), 3))
                                    Else
                                        sFlow = ""
                                    End If
                                    sResultsXMLString = sResultsXMLString & vbCrLf & "<FLOW name=""" & sFlowName & """ value=""" & sFlow & """ unit=""" & sUnitsAbbrev & """ error=""" & sError & """"
                                    If Not dErrorsPlus Is Nothing Then
                                        sResultsXMLString = sResultsXMLString & " errorplus=""" & sErrorPlus & """"
                                    End If
                                    sResultsXMLString = sResultsXMLString & " equivyears=""" & sEquivYears & """ lowpredint=""" & sLowPredInt & """ highpredint=""" & sHighPredInt & """/>"
                                    ' The feature write is wrapped so a field problem only adds a
                                    ' warning, and the remaining flows and regions are still
                                    ' reported. The field name is the flow name, an underscore and
                                    ' the region key.
                                    Try
                                        If Not pFeature Is Nothing Then
                                            sFlowFieldName = sFlowName & "_" & CStr(vRegionKey)
                                            pFld = pNewFieldsDefinitions.GetApFieldByName(sFlowFieldName)
                                            If pFld Is Nothing Then
                                                pFld = pNewFieldsDefinitions.Create(sFlowFieldName, ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, sFlowFieldName)
                                                pFld.FieldWidth = 14
                                                pFld.Decimals = 2
                                                pNewFieldsDefinitions.Add(pFld, pFld.TagName)
                                            End If
                                            If IsNumeric(sFlow) Then
                                                pFld.Value = sFlow
                                            End If
                                            pFld.index = pFeature.Fields.FindField(pFld.Name)
                                            If pFld.index < 0 Then
                                                pFld.index = pFeature.Fields.FindFieldByAliasName(pFld.AliasName)
                                            End If
                                            If pFld.index < 0 Then
                                                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.apProgMgr.pApp, pApLayer, pNewFieldsDefinitions, Nothing, "")
                                                pFeature = pPartialFlowFeatureClass.GetFeature(CInt(mOID))
                                                pFld.index = pFeature.Fields.FindField(pFld.Name)
                                                If pFld.index < 0 Then
                                                    If Not messages Is Nothing Then
                                                        messages.AddWarning("Field " & pFld.Name & " not found in " & pPartialFlowFeatureLayer.Name & ".")
                                                    End If
                                                ElseIf Not messages Is Nothing Then
                                                    messages.AddWarning("Field " & pFld.Name & " created in " & pPartialFlowFeatureLayer.Name & ".")
                                                End If
                                            End If
                                            If pFld.index > 0 Then
                                                ' Same width limit as the area-averaged fields: with
                                                ' width 14 and 2 decimals, values above 10^13 only
                                                ' produce a warning.
                                                If Not (CDbl(pFld.Value) > 10 ^ (pFld.FieldWidth - pFld.Decimals + 1)) Then
                                                    If IsNumeric(dFlows(iIndex)) Then
                                                        pFeature.Value(pFld.index) = pFld.Value
                                                    End If
                                                    pFeature.Store()
                                                Else
                                                    If Not messages Is Nothing Then
                                                        messages.AddWarning(pFld.Name & "= " & pFld.Value & " exceeds the width of the field.")
                                                    End If
                                                    ApConfig.Write2Log(pFld.Name & "= " & pFld.Value & " exceeds the width of the field.", False, -1, True, "", Nothing)
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        If Not messages Is Nothing Then
                                            messages.AddWarning(ex.ToString())
                                        End If
                                    End Try
                                End If
                            Next
                            sResultsXMLString = sResultsXMLString & vbCrLf & "</FLOWTYPE>"
                            ' Source lookup starts from the first region and switches to the user
                            ' region whose name equals the key; without a match, the first
                            ' region's citation is used.
                            NSSregion = NSSscenario.UserRegions(0).Region
                            For i = 0 To iNRegions - 1
                                If NSSscenario.UserRegions(i).Region.Name = CStr(vRegionKey) Then
                                    NSSregion = NSSscenario.UserRegions(i).Region
                                End If
                            Next
                            sNSSDataSource = CStr(libNSSDataBase.DB.Sources.ItemByKey(NSSregion.DataSourceID).Name)
                            sNSSDataSourceURL = CStr(libNSSDataBase.DB.Sources.ItemByKey(NSSregion.DataSourceID).URL)
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<URL>" & sNSSDataSourceURL & "</URL>"
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<CITATION>" & sNSSDataSource & "</CITATION>"
                        Next
                    End If
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "</FLOWS>"

                ' WARNINGS always appears in the flow branch. With an undefined part, the
                ' undefined text comes first, then the range message, which is empty when every
                ' parameter was in range, then the hidden-values message if any value was hidden.
                ' Without an undefined part, the range and hidden messages appear as they apply.
                If bHasUndefined Then
                    sUndefinedWarning = "The selected watershed is partly in an area for which flow equations were not defined. Whole-watershed flow estimates have been provided using the regional equations that are available for other parts of the watershed.  Weighted flows were not calculated. Users should be careful to evaluate the applicability of the provided estimates."
                End If
                If bOddValuesFound Then
                    sRangeWarning = "Some parameters are outside the suggested range. Estimates will be extrapolations with unknown errors."
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNINGS>"
                If sUndefinedWarning <> "" Then
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""Warning: " & sUndefinedWarning & """/>"
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""" & sRangeWarning & """/>"
                    If bHiddenParamsFound Then
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""" & sOddValuesWarning & """/>"
                    End If
                ElseIf sRangeWarning <> "" Then
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""Warning: " & sRangeWarning & """/>"
                    If bHiddenParamsFound Then
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""" & sOddValuesWarning & """/>"
                    End If
                ElseIf bHiddenParamsFound Then
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""Warning: " & sOddValuesWarning & """/>"
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "</WARNINGS>"

            ElseIf Not bIsUndefined Then
                ' No flow calculation and not wholly undefined: regions and parameters are read
                ' from the parsed scenario XML. Characters are rewritten first: % becomes
                ' _Percent, ft/ becomes ft_Per_, ,_ becomes _, commas become underscores unless
                ' the culture uses a comma as decimal separator, and & becomes And. An XML
                ' declaration is then prepended and the text parsed.
                pNSSDisplayXMLDoc = New System.Xml.XmlDocument
                sXMLString = sXMLStringParsed
                sXMLString = ApHydroConfig.StringReplaceChars(sXMLString, "%", "_Percent")
                sXMLString = ApHydroConfig.StringReplaceChars(sXMLString, "ft/", "ft_Per_")
                sXMLString = ApHydroConfig.StringReplaceChars(sXMLString, ",_", "_")
                If System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then
                    sXMLString = ApHydroConfig.StringReplaceChars(sXMLString, ",", "_")
                End If
                sXMLString = ApHydroConfig.StringReplaceChars(sXMLString, "&", "And")
                sXMLString = "<?xml version=""1.0""?>" & vbCrLf & sXMLString
                pNSSDisplayXMLDoc.LoadXml(sXMLString)
                sNSSScenarioArea = ""
                pScenarioNodes = pNSSDisplayXMLDoc.SelectNodes("NSSproject/NSSScenario")
                If pScenarioNodes.Count > 0 Then
                    ' The scenario area is the area attribute of the first NSSScenario, formatted.
                    ' Every region's area PARAMETER shows it, while the REGION element carries the
                    ' region's own area.
                    sNSSScenarioArea = pScenarioNodes.Item(0).Attributes("area").InnerXml
                    sNSSScenarioArea = ApHydroConfig.FormatParamValue(CDbl(sNSSScenarioArea), sAreaFormat)
                End If
                pScenarioNodes = pNSSDisplayXMLDoc.SelectNodes("NSSproject/NSSScenario/NSSRegion")
                If pScenarioNodes.Count > 0 Then
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<REGIONS>"
                    ' Every attribute of an NSSRegion becomes a PARAMETER except name, which
                    ' becomes the REGION name. Hidden parameters get an empty value and
                    ' displayparam=0 rather than the range words used in the flow branch.
                    For Each pRegionNode As System.Xml.XmlNode In pScenarioNodes
                        sRegionParams = ""
                        sRegionName = ""
                        sRegionAreaValue = ""
                        pNum_XMLNodeAtt = Nothing
                        pNum_XMLNodeAtt = pRegionNode.Attributes
                        If pNum_XMLNodeAtt.Count > 0 Then
                            For Each pNum_XMLAttribute In pNum_XMLNodeAtt
                                If pNum_XMLAttribute.Name = "name" Then
                                    sRegionName = pNum_XMLAttribute.InnerXml
                                ElseIf pNum_XMLAttribute.Name = sNSSAreaTag Then
                                    sRegionAreaValue = pNum_XMLAttribute.InnerXml
                                    sRegionAreaValue = ApHydroConfig.FormatParamValue(CDbl(sRegionAreaValue), sAreaFormat)
                                    sRegionParams = sRegionParams & vbCrLf & "<PARAMETER name= """ & pNum_XMLAttribute.Name & """ value=""" & sNSSScenarioArea & """/>"
                                Else
                                    sParamValue = pNum_XMLAttribute.InnerXml
                                    bNotDisplayed = False
                                    If Not dParamsToDisplay Is Nothing AndAlso dParamsToDisplay.Count > 0 Then
                                        sGISParamName = ApConfigBasic.HashtableGetString(dNSSGISParams, pNum_XMLAttribute.Name, "")
                                        If sGISParamName <> "" Then
                                            If ApConfigBasic.HashtableGetString(dParamsToDisplay, sGISParamName, "") <> "" Then
                                                sParamValue = ""
                                                bHiddenParamsFound = True
                                                bNotDisplayed = True
                                            End If
                                        ElseIf ApConfigBasic.HashtableGetString(dParamsToDisplay, pNum_XMLAttribute.Name, "") <> "" Then
                                            sParamValue = ""
                                            bHiddenParamsFound = True
                                            bNotDisplayed = True
                                        End If
                                    End If
                                    sRegionParams = sRegionParams & vbCrLf & "<PARAMETER name= """ & pNum_XMLAttribute.Name & """ value=""" & sParamValue & """"
                                    If Not bNotDisplayed Then
                                        sRegionParams = sRegionParams & "/>"
                                    Else
                                        sRegionParams = sRegionParams & " displayparam=""0""/>"
                                    End If
                                End If
                            Next
                        End If
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<REGION name=""" & sRegionName & """ area=""" & sRegionAreaValue & """>"
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<PARAMETERS>"
                        sResultsXMLString = sResultsXMLString & sRegionParams
                        sResultsXMLString = sResultsXMLString & vbCrLf & "</PARAMETERS>"
                        sResultsXMLString = sResultsXMLString & vbCrLf & "</REGION>"
                    Next
                    pNSSDisplayXMLDoc = Nothing
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</REGIONS>"
                    ' The hidden-values message is added when any parameter value was hidden.
                    sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNINGS>"
                    If sUndefinedWarning <> "" Then
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""Warning: " & sUndefinedWarning & """/>"
                        sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""" & sOddValuesWarning & """/>"
                    ElseIf sOddValuesWarning <> "" Then
                        If bHiddenParamsFound Then
                            sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""Warning: " & sOddValuesWarning & """/>"
                        End If
                    End If
                    sResultsXMLString = sResultsXMLString & sWarning2Text
                    sResultsXMLString = sResultsXMLString & vbCrLf & "</WARNINGS>"
                End If
            Else
                ' Wholly undefined watershed: a single Undefined Region whose area is read from
                ' the htparams key named by AREATAG, or from the WSHAREAFLD key when AREATAG is
                ' empty. A missing area is reported as 0.
                sAreaTagArg = ApConfigBasic.HashtableGetString(htparams, "AREATAG", "")
                If sAreaTagArg = "" Then
                    sArea = ApConfigBasic.HashtableGetString(htparams, WSHAREAFLD, "")
                Else
                    sArea = ApConfigBasic.HashtableGetString(htparams, sAreaTagArg, "")
                End If
                If sArea = "" Then
                    sArea = CStr(0)
                End If
                sResultsXMLString = sResultsXMLString & vbCrLf & "<REGIONS>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "<REGION name=""Undefined Region"" area=""" & sArea & """/>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "</REGIONS>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNINGS>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "<WARNING msg=""The selected watershed is entirely in an area for which flow equations were not defined.""/>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "</WARNINGS>"
            End If

            ' Each call closes its own STREAMFLOW. Only the call with LASTREGION true closes
            ' STREAMFLOWS and Streamstats; CBool of a missing LASTREGION is False, so the document
            ' stays open for another call.
            sResultsXMLString = sResultsXMLString & vbCrLf & "</STREAMFLOW>"
            If CBool(ApConfigBasic.HashtableGetValue(htparams, "LASTREGION", Nothing, True)) Then
                sResultsXMLString = sResultsXMLString & vbCrLf & "</STREAMFLOWS>"
                sResultsXMLString = sResultsXMLString & vbCrLf & "</Streamstats>"
                ' The whole accumulated text gets the same rewrites as the scenario text above,
                ' except that & becomes AND here. Commas are kept when the culture's decimal
                ' separator is a comma.
                sResultsXMLString = ApHydroConfig.StringReplaceChars(sResultsXMLString, "%", "_Percent")
                sResultsXMLString = ApHydroConfig.StringReplaceChars(sResultsXMLString, "ft/", "ft_Per_")
                sResultsXMLString = ApHydroConfig.StringReplaceChars(sResultsXMLString, ",_", "_")
                If System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then
                    sResultsXMLString = ApHydroConfig.StringReplaceChars(sResultsXMLString, ",", "_")
                End If
                sResultsXMLString = ApHydroConfig.StringReplaceChars(sResultsXMLString, "&", "AND")
            End If
            ' The text is stored back even when unfinished, so the next call for another region
            ' type appends to it.
            ApConfigBasic.HashtableAddValue(htparams, "RESULTXMLSTRING", sResultsXMLString, True)

            ' REGIONNSSAREATAG remembers which area tag each region type used and is shared across
            ' calls through htparams.
            dRegionNSSAreaTags = CType(ApConfigBasic.HashtableGetValue(htparams, "REGIONNSSAREATAG", Nothing, True), Hashtable)
            If dRegionNSSAreaTags Is Nothing Then
                dRegionNSSAreaTags = New Hashtable
            End If
            ApConfigBasic.HashtableAddValue(dRegionNSSAreaTags, SRegionType, sNSSAreaTag, True)
            ApConfigBasic.HashtableAddValue(htparams, "REGIONNSSAREATAG", dRegionNSSAreaTags, False)

            ' WEIGHTED is overwritten on the first call; later calls change it only while it is 0,
            ' so once any region type is weighted it stays 1. Example: a first unweighted call
            ' writes 0, a weighted second call writes 1, and an unweighted third call leaves 1.
            If Not pFeature Is Nothing Then
                iWeightedFld = pFeature.Fields.FindField("WEIGHTED")
                If iWeightedFld > -1 Then
                    If bResultsStarted Then
                        pFeature.Value(iWeightedFld) = iWeighted
                    ElseIf Not IsDBNull(pFeature.Value(iWeightedFld)) AndAlso pFeature.Value(iWeightedFld) = 0 Then
                        pFeature.Value(iWeightedFld) = iWeighted
                    End If
                    pFeature.Store()
                End If
            End If

            bSavedOK = True
            bRetBool = True

        Catch e As Exception
            ' The full exception text is logged and stored in RETURNMSG; bSavedOK False makes
            ' Finally discard any edits.
            ApConfig.Write2Log("BuildResultXML exception " & e.ToString, False, -1, True, "", Nothing)
            If Not htparams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", "BuildResultXML Error: " & e.ToString, False)
            End If
            bSavedOK = False
        Finally
            ' A standard session ends its edit operation and then calls ApConfig.StopEditing with
            ' the save flag; a multiuser session is stopped directly. The workspace COM reference
            ' is released afterwards.
            If Not pWorkspaceEdit Is Nothing Then
                If pWorkspaceEdit.IsBeingEdited() Then
                    If Not bMultiuserEditing Then
                        pWorkspaceEdit.StopEditOperation()
                        ApConfig.StopEditing(pWorkspaceEdit, bSavedOK)
                    Else
                        pWorkspaceEdit.StopEditing(bSavedOK)
                    End If
                End If
                Marshal.ReleaseComObject(pWorkspaceEdit)
                pWorkspaceEdit = Nothing
            End If
            If Not NSSregion Is Nothing Then
                NSSregion = Nothing
            End If
            If Not NSSscenario Is Nothing Then
                NSSscenario = Nothing
            End If
            ' The NSS project is cleared and its database connection closed after every call that
            ' created it, including failed ones.
            If Not libNSSDataBase Is Nothing Then
                libNSSDataBase.Clear()
                If Not libNSSDataBase.DB.DB Is Nothing Then
                    libNSSDataBase.DB.DB.Close()
                End If
                libNSSDataBase = Nothing
            End If
            If Not pExtractParams Is Nothing Then
                pExtractParams = Nothing
            End If
            If Not pNewFields Is Nothing Then
                pNewFields = Nothing
            End If
            If Not pNum_XMLDoc Is Nothing Then
                pNum_XMLDoc = Nothing
            End If
            If Not pNSSDisplayXMLDoc Is Nothing Then
                pNSSDisplayXMLDoc = Nothing
            End If
        End Try

        BuildResultXML = bRetBool

    End Function

End Class
