' Works out which regression regions really apply to one feature, and rewrites the region list and
' region collection held in htParams. It opens an OLE DB connection to the NSSRegions table and
' collects the GIS parameters that the listed regions depend on. ComputeBasinParams computes those
' parameters, and their values are then read from the feature fetched by mOID. For each region
' row, the values are put into the Condition and FlowCoef expressions. These are evaluated by the
' VBScript script control, or by a Python script if that fails, and a true condition moves the
' region's value onto the row's NSSREGIONID. The results go back into htParams, and the readers,
' the connection and the COM objects are released in Finally.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

#Region "Other Functions"

    ''' <summary>
    ''' Check if the selected feature contains regions with multiple regression.
    ''' If true, calculates the parameters and flow coefficient for the combined regions and updates the REGIONLIST and DREGIONCOL
    ''' </summary>
    ''' <param name="pMap">the map</param>
    ''' <param name="LayerName">the name of the layer to be used for querying the region list</param>
    ''' <param name="mOID">the obbject id of the feature to be queried</param>
    ''' <param name="htParams">the hashtable with  parameters: REGIONLIST will be updated, DREGIONCOL will be updated</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckForMultiEquationRegions(ByVal pMap As IMap, ByVal lOID As Long, ByVal mOID As Long, ByVal LayerName As String, ByRef htParams As Hashtable,
                                                                ByRef bIsUndefined As Boolean,
                                                                ByRef bHasUndefined As Boolean, ByRef sHucIndex As String, Optional ByVal messages As IGPMessages = Nothing, Optional ByVal tmpdir As String = "") As Boolean
        ' These are declared outside the Try so that the Finally block can close and release them,
        ' whichever return or exception ends the function.
        Dim cmdGetRegionList As OleDbCommand = Nothing
        Dim myReaderRegions As OleDbDataReader = Nothing
        Dim oleDBConnReg As OleDbConnection = Nothing
        Dim pFeatBasin As IFeature = Nothing
        Dim pFeatMouthGaugeWshed As IFeature = Nothing
        Dim pFCBasin As IFeatureClass = Nothing
        Try
            ' The result starts as False, and only the assignment at the end of the Try sets it to
            ' True. Every early Exit Function, every Return False and every caught exception
            ' therefore reports failure to the caller.
            CheckForMultiEquationRegions = False
            Dim sSQL As String
            Dim key As Object
            Dim sAllParamsUsedInFormulas As String
            Dim sCondition As String
            Dim sGISParameter As String
            Dim lLen As Long
            Dim aStr() As String
            Dim pColCheckWithValue As dCollection  'Collection that contains Region parameters found in XML file with the actual values
            Dim i As Integer
            Dim pFlag As Object
            Dim lIndex As Long
            Dim pColFlowCoef As dCollection 'region as key, flow coefficient as value
            Dim sFlowCoef As String
            Dim sCondParam As String
            Dim bRemoveKeyFromCol As Boolean 'used to mark the key for removal from collection
            Dim pApLayer As ApLayer
            Dim pApLayers As ApLayers
            Dim pFeatLyr As IFeatureLayer
            Dim pPrefWork As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim sFormat As String 'stores the format read from additional parameters
            Dim pApField As ApField 'an apfield
            ' With an empty escape character, parameter names are matched bare inside the
            ' condition and flow coefficient texts.
            Dim sEscapeChar As String = ""
            pColCheckWithValue = New dCollection

            ' pColRegions is the collection object stored in htParams, and it is changed in place
            ' below. Keys are region IDs and values are numbers that are summed when regions
            ' merge. sRegionList is rebuilt from its remaining keys at the end.
            Dim pColRegions As dCollection = DirectCast(ApConfigBasic.HashtableGetValue(htParams, "DREGIONCOL", Nothing, True), dCollection)
            Dim sRegionList As String = CStr(ApConfigBasic.HashtableGetValue(htParams, "REGIONLIST", Nothing, True))
            ' CHECKPARAMS and COMPUTEDPARAMS are read if present and created empty otherwise. They
            ' grow during this call and are written back under the D-prefixed keys DCHECKPARAMS
            ' and DCOMPUTEDPARAMS, not under the keys they were read from.
            Dim pColParams As dCollection = DirectCast(ApConfigBasic.HashtableGetValue(htParams, "CHECKPARAMS", Nothing, True), dCollection)
            If pColParams Is Nothing Then pColParams = New dCollection
            Dim pColComputParams As dCollection = DirectCast(ApConfigBasic.HashtableGetValue(htParams, "COMPUTEDPARAMS", Nothing, True), dCollection)
            If pColComputParams Is Nothing Then pColComputParams = New dCollection

            Dim pApFieldsGlobs As ApFields
            Dim pApDCollAdditional As dCollection
            Dim sParamVal As String
            Dim iCnt As Integer

            ''First get the apfields for all the global parameters based on ApFunction
            Dim pNodeApFields As XmlNode = pPrefWork.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
            ' Without the ApFields node no parameter can be resolved. The return code and message
            ' are set, the problem is logged, and the function exits with False.
            If (pNodeApFields Is Nothing) Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), CInt(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"), False)
                ApHydro.ApConfig.Write2Log("ComputParams: ApFields node not found.", True, -1, True, "", Nothing)

                Exit Function
            End If
            pApFieldsGlobs = ApConfigWork.apProgMgr.GetApFields(pNodeApFields)

            ' With an empty region collection nothing is queried or rewritten, and the function
            ' still returns True with htParams unchanged.
            If (pColRegions.Count > 0) Then
                Dim wshTools As New ExtractParams

                'get the connection string
                Dim sNSSConnectionString As String = ""
                Dim sNSSStatisticsReadFromXMLFile As String = ""
                ' The XML value is used only as the Data Source path of the database file. When it
                ' is blank, the default database in the application path is used.
                sNSSStatisticsReadFromXMLFile = pPrefWork.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "NSSRegionsConnectionString", "", "")
                If (Trim(sNSSStatisticsReadFromXMLFile) = "") Then
                    sNSSConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" 'fix remote desktop issue where jet engine will not be loaded
                    sNSSConnectionString += "Data Source=" + ApHydro.ApConfig.AppPath() + "ArcHydroSchema.mdb"
                Else
                    sNSSConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + sNSSStatisticsReadFromXMLFile
                End If

                oleDBConnReg = New OleDbConnection
                oleDBConnReg.ConnectionString = sNSSConnectionString
                Dim pApFields As ApFields
                Dim sVal As String
                Dim pApFeild As ApField
                Dim dParamUnitConv As Double 'factor to convert a parameter to internal units
                Dim bHasError As Boolean
                Dim sUndefRegion As String
                Dim sThisParam As String
                ' The connection is tried with the ACE provider first. On failure it is rebuilt
                ' with the Jet 4.0 provider, using the same Data Source choice. If that also
                ' fails, RETURNMSG receives the connection string and the error, and the function
                ' returns False.
                Try
                    oleDBConnReg.Open()
                Catch Exp As Exception
                    Try
                        'Try using 32 bit connection
                        If (sNSSStatisticsReadFromXMLFile = "") Then
                            sNSSConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                            sNSSConnectionString += "Data Source=" + ApHydro.ApConfig.AppPath() + "ArcHydroSchema.mdb"
                        Else
                            sNSSConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + sNSSStatisticsReadFromXMLFile
                        End If
                        ' The failed connection object is disposed before a new one replaces it,
                        ' so Finally only has to deal with the connection that is actually in use.
                        oleDBConnReg.Dispose()
                        oleDBConnReg = New OleDbConnection
                        oleDBConnReg.ConnectionString = sNSSConnectionString
                        oleDBConnReg.Open()

                    Catch exp0 As Exception
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot open connection string " & sNSSConnectionString & "." & vbCr & vbLf &
                                               "Check the XML parameter ApFunction(WshParams)/NSSRegionsConnectionString. real error" & exp0.ToString, True)
                        Return False
                    End Try

                End Try

                Dim colStates As New dCollection
                Dim allUnionParams As New dCollection

                sAllParamsUsedInFormulas = ""
                If oleDBConnReg.State = ConnectionState.Open Then
                    ' sRegionList goes straight into the IN clause, so it must already be a
                    ' comma-separated list of region IDs written as SQL literals, for example "12,
                    ' 15".
                    sSQL = "SELECT * FROM NSSRegions WHERE REGIONID in (" & sRegionList & ")"
                    'Using the regionlist find the parameters used by the regions
                    cmdGetRegionList = New OleDbCommand(sSQL, oleDBConnReg)
                    myReaderRegions = cmdGetRegionList.ExecuteReader
                    iCnt = 0
                    ' Each GISParameter is added once to pColParams and appended to
                    ' sAllParamsUsedInFormulas. For example, rows with DRNAREA, PRECIP, DRNAREA
                    ' give "DRNAREA,PRECIP" when pColParams starts empty. A parameter already in
                    ' pColParams from the incoming hashtable is not appended, so it is neither
                    ' computed nor substituted below.
                    While myReaderRegions.Read
                        iCnt += 1
                        sGISParameter = Trim(UCase("" & myReaderRegions.Item("GISParameter")))
                        If Trim(CStr(pColParams.GetValueString(sGISParameter, ""))) = "" Then
                            pColParams.Add(sGISParameter, sGISParameter)
                            If sAllParamsUsedInFormulas = "" Then
                                sAllParamsUsedInFormulas = sGISParameter
                            Else
                                sAllParamsUsedInFormulas = sAllParamsUsedInFormulas & "," & sGISParameter
                            End If
                        End If
                    End While
                    ' The reader and command are closed and set to Nothing before the per-region
                    ' loop reuses these variables. The Finally block then finds nothing left to
                    ' dispose twice.
                    If Not myReaderRegions Is Nothing Then
                        If Not myReaderRegions.IsClosed Then
                            myReaderRegions.Close()
                        End If
                        myReaderRegions.Dispose()
                        myReaderRegions = Nothing
                    End If
                    If Not cmdGetRegionList Is Nothing Then
                        cmdGetRegionList.Dispose()
                        cmdGetRegionList = Nothing
                    End If

                    Dim pColRegToEvaluate As dCollection
                    ' Basin parameters are computed and both features fetched only when at least
                    ' one new parameter was found. Otherwise pFeatMouthGaugeWshed stays Nothing.
                    If Trim(sAllParamsUsedInFormulas) <> "" Then
                        'Calculate the watershed parameters
                        bHasError = False
                        ' Failure is either a False return or bHasError being set. Both stop the
                        ' function with a message naming the parameters.
                        If Not ComputeBasinParams(pMap, lOID, mOID, LayerName, sAllParamsUsedInFormulas, htParams, sHucIndex, messages, bHasError, tmpdir, "", "") Or bHasError Then
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Error calculating parameters " & sAllParamsUsedInFormulas & " for regions with multiple equations.", False)
                            Return False
                        End If
                        ' The layer is looked up in this order: by layer name in the map, then by
                        ' dataset name, then through the TARGETLAYERS entry tagged
                        ' GlobalWatershed.
                        If Not pMap Is Nothing Then
                            pFeatLyr = pPrefWork.pUtils.GetpLayerByName(pMap, LayerName, False)
                            If pFeatLyr Is Nothing Then 'try layer names, maybe it is well defined layer name
                                pFeatLyr = pPrefWork.pUtils.GetpLayerByDatasetName(pMap, LayerName, "")
                            End If
                        End If
                        If pFeatLyr Is Nothing Then 'try to use the target layers of the target layers indexed by the tags
                            pApLayers = DirectCast(ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True), ApLayers)
                            If (Not pApLayers Is Nothing) Then
                                pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershed") 'select the layer with GlobalWatershed tag
                                If (Not pApLayer Is Nothing) Then
                                    pFeatLyr = pApLayer.pLayer
                                End If
                            End If
                        End If
                        If (Not pFeatLyr Is Nothing) Then
                            pFCBasin = pFeatLyr.FeatureClass
                        End If
                        ' Both features come from the same feature class: lOID gives the basin and
                        ' mOID gives the feature whose fields supply the parameter values. CInt
                        ' throws an overflow for object IDs beyond the Integer range, and the
                        ' outer Catch handles that exception.
                        pFeatBasin = pFCBasin.GetFeature(CInt(lOID))
                        pFeatMouthGaugeWshed = pFCBasin.GetFeature(CInt(mOID))
                    End If

                    ' The keys are copied into pColRegToEvaluate because the loop below adds,
                    ' updates and removes entries of pColRegions. Iterating the copy keeps the set
                    ' of keys being evaluated fixed.
                    pColFlowCoef = New dCollection
                    pColRegToEvaluate = New dCollection
                    For Each key In pColRegions.ReturnKeys()
                        pColRegToEvaluate.Add(pColRegions.GetValue(key), CStr(key))
                    Next

                    For Each key In pColRegToEvaluate.ReturnKeys()
                        bRemoveKeyFromCol = False
                        ' Each region is queried on its own. It may return several rows, each with
                        ' its own condition, flow coefficient and target NSSREGIONID.
                        sSQL = "SELECT * FROM NSSRegions WHERE REGIONID in (" & CStr(key) & ")"
                        cmdGetRegionList = New OleDbCommand(sSQL, oleDBConnReg)
                        myReaderRegions = cmdGetRegionList.ExecuteReader
                        While myReaderRegions.Read
                            With myReaderRegions
                                ' CStr on a DBNull column throws. Condition, GISParameter and
                                ' FlowCoef must therefore hold values, or the exception ends the
                                ' whole function through the outer Catch.
                                sCondition = CStr(.Item("Condition"))
                                sCondParam = CStr(.Item("GISParameter"))
                                sFlowCoef = CStr(.Item("FlowCoef"))
                            End With

                            'get the value for the parameter and replace the variables inside the conditions
                            lLen = ApConfigWork.apProgMgr.pUtilsSup.StringParser(sAllParamsUsedInFormulas, ",", aStr)
                            If lLen > 0 Then
                                For i = 0 To lLen - 1
                                    sGISParameter = Trim(UCase(aStr(i)))
                                    lIndex = -1
                                    ' The lookup by tag name finds the field on the mOID feature.
                                    ' A non-blank value in that field marks the parameter as
                                    ' computed in pColComputParams.
                                    If Not pApFieldsGlobs.GetApFieldByTagName(sGISParameter) Is Nothing Then
                                        lIndex = pFeatMouthGaugeWshed.Fields.FindField(pApFieldsGlobs.GetApFieldByTagName(sGISParameter).Name)
                                        If lIndex > -1 AndAlso Not IsDBNull(pFeatMouthGaugeWshed.Value(CInt(lIndex))) AndAlso Trim(CStr(pFeatMouthGaugeWshed.Value(CInt(lIndex)))) <> "" Then
                                            pColComputParams.Add(Trim(UCase(sGISParameter)), Trim(UCase(sGISParameter)))
                                        End If
                                    End If
                                    sThisParam = sGISParameter
                                    sFormat = ""
                                    ' A second lookup, by name rather than tag, supplies the
                                    ' FORMAT option and the description. The description becomes
                                    ' the key under which the value is recorded in
                                    ' pColCheckWithValue.
                                    pApField = pApFieldsGlobs.GetApFieldByName(sGISParameter)
                                    If Not pApField Is Nothing Then
                                        pApDCollAdditional = pApField.GetAdditionalParams("", ";", "=", False)
                                        If Not pApDCollAdditional Is Nothing Then
                                            sFormat = CStr(pApDCollAdditional.GetValueString("FORMAT", ""))
                                        End If
                                        sThisParam = pApField.Desc
                                    End If
                                    ' A numeric field value is formatted with FORMAT. Otherwise
                                    ' the value that ComputeBasinParams left in htParams under the
                                    ' parameter name is used.
                                    If lIndex > -1 Then
                                        If IsNumeric(pFeatMouthGaugeWshed.Value(CInt(lIndex))) Then
                                            sParamVal = ApHydroConfig.FormatParamValue(CDbl(pFeatMouthGaugeWshed.Value(CInt(lIndex))), sFormat)
                                        Else
                                            sParamVal = CStr(ApConfigBasic.HashtableGetValue(htParams, sGISParameter, Nothing, True))
                                        End If
                                    Else
                                        sParamVal = CStr(ApConfigBasic.HashtableGetValue(htParams, sGISParameter, Nothing, True))
                                    End If
                                    ' A single non-numeric parameter value ends the function with
                                    ' False. A warning is added only when messages was passed, and
                                    ' RETURNMSG is not set on this path.
                                    If Not IsNumeric(sParamVal) Then
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("Parameter " & sGISParameter & " used to evaluate the region is not numeric.")
                                        End If
                                        Return False
                                    End If
                                    ' Only the first value seen for each parameter description is
                                    ' kept, so later rows and regions do not overwrite it.
                                    If Trim(CStr(pColCheckWithValue.GetValueString(sThisParam, ""))) = "" Then
                                        pColCheckWithValue.Add(sParamVal, sThisParam)
                                    End If
                                    ' Replace upper-cases the whole condition before substituting.
                                    ' For example, "drnarea > 50" with DRNAREA = 52.3 becomes
                                    ' "52.3 > 50".
                                    If InStr(1, UCase(sCondition), UCase(sEscapeChar & sGISParameter & sEscapeChar)) > 0 Then
                                        sCondition = Replace(UCase(sCondition), Trim(UCase(sEscapeChar & sGISParameter & sEscapeChar)), sParamVal)
                                    End If
                                    ' The flow coefficient is rewritten only when it is an
                                    ' expression, that is, neither numeric nor blank.
                                    If Not IsNumeric(sFlowCoef) AndAlso Trim(sFlowCoef) <> "" Then
                                        sFlowCoef = Replace(UCase(sFlowCoef), Trim(UCase(sEscapeChar & sGISParameter & sEscapeChar)), sParamVal)
                                    End If
                                Next
                            End If

                            'evaluate the condition
                            Try
                                ' Commas become periods before evaluation, so values formatted
                                ' with a comma decimal separator evaluate as numbers. For example,
                                ' "52,3 > 50" becomes "52.3 > 50", which VBScript then evaluates
                                ' as a Boolean.
                                Dim objScriptControl As Object = CreateObject("MSScriptControl.ScriptControl")
                                sCondition = Replace(UCase(sCondition), ",", ".")
                                With objScriptControl
                                    .Language = "VBScript"
                                    pFlag = .Eval(sCondition)
                                End With
                            Catch ex As Exception
                                ' -99999 is the sentinel for "not evaluated". If the script
                                ' control cannot be created or evaluated, pyeval.py from the
                                ' application path is run with the lower-cased condition as its
                                ' argument, and its result becomes the flag.
                                pFlag = -99999
                                If File.Exists(ApConfig.AppPath() & "pyeval.py") Then
                                    Dim sPyScript As String = """" & ApConfig.AppPath() & "pyeval.py"""
                                    pFlag = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", sPyScript & " " & LCase(sCondition))
                                Else
                                    pFlag = -99999
                                    If Not messages Is Nothing Then
                                        messages.AddWarning("Script " & ApConfig.AppPath() & "pyeval.py does not exist." & vbCrLf & "Condition " & sCondition & " could not be evaluated for parameter " & If(pApField Is Nothing, sGISParameter, pApField.Name) & ".")
                                    End If
                                End If
                            End Try
                            ' An unevaluated condition only produces a warning, and that row
                            ' simply does not reassign the region.
                            If pFlag = -99999 AndAlso Not messages Is Nothing Then
                                messages.AddWarning("Could not evaluate condition " & sCondition)
                            End If
                            ' When the condition is true and the row targets a different region,
                            ' the key's value is added to the target, or copied to it as a new
                            ' entry. For example, key 12 holding 0.4 and target 30 holding 0.6
                            ' leave 30 at 1.0. Removal of the key waits until all its rows are
                            ' read, so each true row adds the key's value to its own target.
                            If pFlag <> -99999 AndAlso CBool(pFlag) Then
                                If CStr(key) <> CStr(myReaderRegions.Item("NSSREGIONID")) Then
                                    If Trim(CStr(pColRegions.GetValueString(CStr(key), ""))) <> "" Then
                                        bRemoveKeyFromCol = True
                                    End If
                                    If Trim(CStr(pColRegions.GetValueString(CStr(myReaderRegions.Item("NSSREGIONID")), ""))) <> "" Then
                                        pColRegions.SetValue(CDbl(pColRegions.GetValueString(CStr(myReaderRegions.Item("NSSREGIONID")), "")) + CDbl(pColRegions.GetValueString(CStr(key), "")), CStr(myReaderRegions.Item("NSSREGIONID")))
                                    Else
                                        pColRegions.Add(pColRegions.GetValueString(CStr(key), ""), CStr(myReaderRegions.Item("NSSREGIONID")))
                                    End If
                                End If
                                ' A numeric FlowCoef column is stored as it is, keyed by the
                                ' target region, but only when it differs from 1. A coefficient of
                                ' 1 is left out of DFLOWCOEF.
                                If IsNumeric(myReaderRegions.Item("FlowCoef")) Then
                                    If CDbl(myReaderRegions.Item("FlowCoef")) <> 1 Then
                                        pColFlowCoef.Add(CDbl(myReaderRegions.Item("FlowCoef")), CStr(myReaderRegions.Item("NSSREGIONID")))
                                    End If
                                ElseIf Trim(CStr(myReaderRegions.Item("FlowCoef"))) <> "" Then
                                    'evaluate the flow coefficient expression
                                    Try
                                        pFlag = -99999
                                        Dim objScriptControl As Object = CreateObject("MSScriptControl.ScriptControl")
                                        sFlowCoef = Replace(UCase(sFlowCoef), ",", ".")
                                        With objScriptControl
                                            .Language = "VBScript"
                                            pFlag = .Eval(sFlowCoef)
                                        End With
                                    Catch ex As Exception
                                        pFlag = -99999
                                        If File.Exists(ApConfig.AppPath() & "pyeval.py") Then
                                            Dim sPyScript As String = """" & ApConfig.AppPath() & "pyeval.py"""
                                            pFlag = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", sPyScript & " " & LCase(sFlowCoef))
                                        Else
                                            pFlag = -99999
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Script " & ApConfig.AppPath() & "pyeval.py does not exist." & vbCrLf & "FlowCoef Expression " & sFlowCoef & " could not be evaluated for parameter " & pApField.Name & ".")
                                            End If
                                        End If
                                    End Try
                                    If pFlag = -99999 Then
                                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Error evaluation expression sFlowCoef= " & sFlowCoef & " for regions with multiple equations.", False)
                                        Return False
                                    End If
                                    ' The evaluated coefficient is kept only when it is numeric
                                    ' and not 1, keyed by the row's NSSREGIONID.
                                    If IsNumeric(pFlag) AndAlso CDbl(pFlag) <> 1 Then
                                        pColFlowCoef.Add(CDbl(pFlag), CStr(myReaderRegions.Item("NSSREGIONID")))
                                    End If
                                End If
                            End If
                        End While
                        ' The key is removed only after all its rows have been processed, and only
                        ' if some true row moved its value to another region.
                        If bRemoveKeyFromCol Then
                            pColRegions.RemoveByKey(CStr(key))
                        End If
                        If Not myReaderRegions Is Nothing Then
                            If Not myReaderRegions.IsClosed Then
                                myReaderRegions.Close()
                            End If
                            myReaderRegions.Dispose()
                            myReaderRegions = Nothing
                        End If
                        If Not cmdGetRegionList Is Nothing Then
                            cmdGetRegionList.Dispose()
                            cmdGetRegionList = Nothing
                        End If
                    Next

                    ''Now get the list of non defined regions, get the undefined region code from the XML file
                    sRegionList = ""
                    ' Region keys that match the configured undefined region ID (trimmed,
                    ' case-insensitive) are left out of the new REGIONLIST and set bHasUndefined.
                    ' If no other key remains, bIsUndefined is set too. Neither flag is ever reset
                    ' to False here.
                    sUndefRegion = pPrefWork.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "UndefinedRegionID", "", "")
                    If pColRegions.Count > 0 Then
                        For Each key In pColRegions.ReturnKeys()
                            If Trim(UCase(CStr(key))) <> Trim(UCase(sUndefRegion)) Then
                                If sRegionList = "" Then
                                    sRegionList = CStr(key)
                                Else
                                    ' The rebuilt list uses ", " as its separator, a form that a
                                    ' later call can again place in the IN clause.
                                    sRegionList = sRegionList & ", " & CStr(key)
                                End If
                            Else
                                ApHydro.ApConfig.Write2Log("one of the region is undefined", False, -1, True, "", Nothing)
                                bHasUndefined = True
                            End If
                        Next
                        If bHasUndefined And sRegionList = "" Then
                            bIsUndefined = True
                        End If

                        'Add conversion factor
                        dParamUnitConv = ApConfigBasic.HashtableGetDouble(htParams, "dUnitConv", 1)
                        pApFields = New ApFields
                        For Each key In pColRegions.ReturnKeys()
                            sVal = CStr(pColRegions.GetValueString(CStr(key), ""))
                            pApFeild = pApFields.Create(CStr(key), ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                            If IsNumeric(sVal) Then
                                pApFeild.Value = CStr(CDbl(sVal) * dParamUnitConv * dParamUnitConv)
                                pApFields.Add(pApFeild, pApFeild.TagName)
                            End If
                        Next
                        ' All results are written back with overwrite set. This happens only when
                        ' pColRegions still has entries; otherwise htParams keeps its earlier
                        ' REGIONLIST.
                        ApConfigBasic.HashtableAddValue(htParams, "REGIONLIST", sRegionList, True)
                        ApConfigBasic.HashtableAddValue(htParams, "DREGIONCOL", pColRegions, True)
                        ApConfigBasic.HashtableAddValue(htParams, "DCHECKPARAMS", pColParams, True)
                        ApConfigBasic.HashtableAddValue(htParams, "DCOMPUTEDPARAMS", pColComputParams, True)
                        ApConfigBasic.HashtableAddValue(htParams, "DFLOWCOEF", pColFlowCoef, True)
                        ApConfigBasic.HashtableAddValue(htParams, "CREGIONFIELDS", pApFields, True)
                        ApConfigBasic.HashtableAddValue(htParams, "DCHECKPARAMSWITHVALUE", pColCheckWithValue, True)
                    End If
                End If
            End If
            CheckForMultiEquationRegions = True
        Catch ex As Exception
            ' Any unexpected exception sets RETURNCODE to -1, stores the message and logs the full
            ' exception. The function returns False because the result was never set to True.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ESRI.PRIREFEN.WshpTools.ExtractParams: " & ex.Message, False)
            ApHydro.ApConfig.Write2Log("CheckForMultiREquationRegions: " & ex.ToString(), True, -1, True, "", Nothing)
        Finally
            ' This repeats the in-loop cleanup for paths that left early. Those paths set the
            ' variables to Nothing, so already-disposed objects are skipped.
            If Not myReaderRegions Is Nothing Then
                If Not myReaderRegions.IsClosed Then
                    myReaderRegions.Close()
                End If
                myReaderRegions.Dispose()
                myReaderRegions = Nothing
            End If
            If Not cmdGetRegionList Is Nothing Then
                cmdGetRegionList.Dispose()
                cmdGetRegionList = Nothing
            End If
            ' The connection is closed only when it is in an active state, and it is always
            ' disposed.
            If Not oleDBConnReg Is Nothing Then
                If oleDBConnReg.State = ConnectionState.Open OrElse oleDBConnReg.State = ConnectionState.Connecting OrElse oleDBConnReg.State = ConnectionState.Executing OrElse oleDBConnReg.State = ConnectionState.Fetching Then
                    oleDBConnReg.Close()
                End If
                oleDBConnReg.Dispose()
                oleDBConnReg = Nothing
            End If
            ' The features and the feature class are COM objects. ReleaseComObject drops their
            ' references now instead of waiting for garbage collection.
            If Not pFeatMouthGaugeWshed Is Nothing Then
                Marshal.ReleaseComObject(pFeatMouthGaugeWshed)
                pFeatMouthGaugeWshed = Nothing
            End If
            If Not pFeatBasin Is Nothing Then
                Marshal.ReleaseComObject(pFeatBasin)
                pFeatBasin = Nothing
            End If
            If Not pFCBasin Is Nothing Then
                Marshal.ReleaseComObject(pFCBasin)
                pFCBasin = Nothing
            End If
        End Try
    End Function
#End Region

End Class
