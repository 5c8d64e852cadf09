' Implements a geoprocessing tool that adds parameter fields to a global-watershed feature class
' and then passes the work to the shared ExtractParams.ComputeGlobalParameters routine.
' ParameterInfo builds six parameters, loads the configuration manager and records each
' parameter's position in the index fields. Validate caches that list, lets UpdateParameters
' derive the output schema, and runs internal validation. Execute reloads the configuration and
' fills in invalid input layers from it. It turns the chosen parameter tags, with their related
' and derived fields, into concrete fields, adds any missing fields, runs the computation and
' saves the data path for next time. ParameterInfo must run before the other methods because it
' sets the shared utilities object, the configuration names and the parameter indexes.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools

''' <summary>
''' Holds per-tool state that carries across calls, so the index fields must always match the order
''' in which ParameterInfo adds the parameters.
''' </summary>
Public Class AHComputeGlobalParams 
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeGlobalParameters_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext as an Integer; 60020004 is within Integer range, so the conversion
    ''' does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60020004

    Public Const ClassId As String = "ecb5d0cd-2b1a-4d78-aae6-cf582523624f"
    Public Const InterfaceId As String = "772eadde-eda3-4071-97af-3583e44e88a9"
    Public Const EventsId As String = "1de09a35-5d01-4428-afff-e9ef16f9ad98"

    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters all call through it
    ''' and depend on that having happened first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set first to the ParameterInfo result in Validate, then replaced by the live values in
    ''' UpdateParameters; Execute validates against whichever array it holds at that point.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Full path of the configuration file, set only when no manager is found in the map and the
    ''' XML is loaded from the application folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, set only when an existing manager is found in the map; it stays unchanged
    ''' when the file is loaded from disk.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and, when a new manager is created, replaced by LoadXml's return
    ''' value; every later configuration lookup goes through this node name.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo: 0 global watershed, 1 CU
    ''' polygon, 2 data path, 3 parameter list, 4 prefix, 5 output. Validation messages are read at
    ''' the same positions, because internal validation returns one message per parameter.
    ''' </summary>
    Private m_CUPolyIndex As Integer
    Private m_GlobalWatershedIndex As Integer
    Private m_DatapathIndex As Integer
    Private m_paramsIndex As Integer
    Private m_outputFCIndex As Integer
    Private m_paramprefixIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Same string that FullName passes to the function factory.
            Name = "ComputeGlobalParameters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Compute Global Parameters"
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the array on every call and also sets shared state: the manager, the configuration
    ''' names and all six indexes. If anything throws, the error is logged and the property returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Lazily created here because this is the first member the framework asks for.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Load the xml configuration file
                '
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No manager is open in the map, so the tool falls back to loading the
                ' configuration file from the application folder.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramsEnviron As IArray = New Array
                Dim inParam As IGPParameterEdit3 = New GPParameter
                Dim outParam As IGPParameterEdit3 = New GPParameter
                Dim configLayer As ApLayer
                Dim fsName As String

                'GlobalWatershed -------------------------------------------------------------------------------
                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", fsName, True)
                inParam = ApConfigGP.GetGPParameterFromApLayer("", configLayer, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramsEnviron.Add(inParam)
                ' Each index assignment must follow its Add, because Add appends and the index is
                ' the element's position.
                m_GlobalWatershedIndex = 0

                'CUPolyIndex--------------------------------------------
                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUPolygon", fsName, True)
                inParam = ApConfigGP.GetGPParameterFromApLayer("", configLayer, "in_cupolygon_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramsEnviron.Add(inParam)
                m_CUPolyIndex = 1


                'datapath  ------------------------------------------------------------------------------------
                inParam = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath"), _
                                                           "global_datapath", _
                                                           "Global Data Path", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired)
                paramsEnviron.Add(inParam)
                m_DatapathIndex = 2

                'params -----------------------------------------------------------------------------------------
                Dim fields As ApFields
                ' Builds a required multi-value string parameter whose choices come from a
                ' coded-value domain rather than from free text.
                outParam = New GPParameter
                Dim dataType As IGPDataType = New GPStringType
                Dim stateMultiValue As IGPMultiValue = New GPMultiValue
                stateMultiValue.MemberDataType = dataType
                Dim stateDomain As IGPCodedValueDomain = New GPCodedValueDomain
                Dim paramsNode As Xml.XmlNode


                ' Choices are the field names under WshParams/ApFields; if the node or its fields
                ' are missing, the domain stays empty and nothing can be chosen. Execute later
                ' matches each selected value with GetApFieldByTagName.
                paramsNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields")
                If Not paramsNode Is Nothing Then fields = m_apProgMgr.GetApFields(paramsNode)
                If Not fields Is Nothing Then
                    For Each field As ApField In fields.Values
                        stateDomain.AddStringCode(field.Name, field.Name)
                    Next
                End If

                Dim inParamDataType As IGPMultiValueType = New GPMultiValueType
                inParamDataType.MemberDataType = dataType

                outParam.Name = "input_parameters"
                outParam.DisplayName = "Input Parameters"
                outParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                outParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                outParam.Domain = stateDomain
                outParam.DataType = inParamDataType
                ' Starts as an empty multi-value whose members are strings; the framework joins
                ' the selections with semicolons, which Execute splits.
                outParam.Value = stateMultiValue

                Dim pStringManager As IUID = New UID
                pStringManager.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                ' Assigns the parameter's user-interface control by class identifier, overriding
                ' the default editor for this multi-value.
                outParam.ControlCLSID = pStringManager
                paramsEnviron.Add(outParam)
                m_paramsIndex = 3

                'paramprefix  --------------------------------------------------------------------------------------
                inParam = ApConfigGP.GetGPParameterString("", "paramprefix", _
                                                            "Parameter Prefix", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeOptional)

                paramsEnviron.Add(inParam)
                m_paramprefixIndex = 4


                'out_featureclass -------------------------------------------------------------------------------
                outParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")

                paramsEnviron.Add(outParam)
                m_outputFCIndex = 5

                ' Assigned only when every step succeeded, so a failure partway returns Nothing
                ' rather than a partial list.
                ParameterInfo = paramsEnviron

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())

            Finally
                ' Forces a collection and waits for finalizers, so COM wrappers made above are
                ' released before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, _
    ByVal updateValues As Boolean, _
    ByVal envMgr As IGPEnvironmentManager) _
    As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' The first call caches the parameter definitions; later calls reuse whatever
            ' m_parameters holds.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters replaces m_parameters with paramvalues, so from then on
            ' InternalValidate compares the live values against themselves as the schema.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            ' Produces one message per parameter, in parameter order, which the index fields rely
            ' on.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            ' If anything throws, the error is logged and returned as an error message.
            Validate = gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, _
        ByVal trackcancel As ITrackCancel, _
        ByVal envMgr As IGPEnvironmentManager, _
        ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Declared outside Try so that the Finally block can release it on every exit path.
        Dim spatrefGlobalWatershed As ISpatialReference
        Try
            Dim gpMessages As IGPMessages
            Dim errMsg As String

            ' The license check reports failure only through errMsg; any text there stops the run
            ' before configuration or data is touched.
            ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' Checks without updating values; any error-severity message marks the values for a
            ' second validation after substitution below.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim updateTableNeeded As Boolean
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then updateTableNeeded = True
            ' Load the xml configuration file
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Load input and output layers
            Dim configLayer As ApLayer
            Dim fsName As String
            Dim inParam As IGPParameter
            Dim outParamValue As IGPValue

            ' An invalid global watershed value is replaced with the layer named in the
            ' configuration: GetApLayer fills fsName, GPValueFromApLayer builds a value from it,
            ' and PackGPValue writes it into the parameter in place.
            If gpMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                inParam = paramvalues.Element(m_GlobalWatershedIndex)
                m_gpUtilities.UnpackGPValue(inParam)

                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", fsName, True)
                outParamValue = ApConfigGP.GPValueFromApLayer(fsName, configLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(outParamValue, inParam)
                updateTableNeeded = True
            End If

            ' Same substitution for the CU polygon input, using the CUPolygon configuration entry.
            If gpMessages.GetMessage(m_CUPolyIndex).IsError Then
                inParam = paramvalues.Element(m_CUPolyIndex)
                m_gpUtilities.UnpackGPValue(inParam)

                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUPolygon", fsName, True)
                outParamValue = ApConfigGP.GPValueFromApLayer(fsName, configLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(outParamValue, inParam)
                updateTableNeeded = True
            End If

            ' Revalidates so that the checks below see the substituted values rather than the
            ' original errors.
            If updateTableNeeded Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' The flag is reused from here on to mean "stop after reporting"; both checks run
            ' first, so the user sees every input error at once.
            updateTableNeeded = False

            ' global watershed
            If gpMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                message.AddError(2, "in_globalwatershed_features" & " not defined properly.")
                updateTableNeeded = True
            End If
            If gpMessages.GetMessage(m_CUPolyIndex).IsError Then
                message.AddError(2, "in_cupolygon_features" & " not defined properly.")
                updateTableNeeded = True
            End If
            If updateTableNeeded = True Then
                Exit Sub
            End If
            ' get values
            Dim datapath As IGPValue
            Dim CuPolyGPVal As IGPValue
            Dim paramsGPVal As IGPValue
            Dim paramprefixGPVal As IGPValue
            Dim GlobalWatershedGPVal As IGPValue

            ' Unpacks the five inputs by index; the derived output at index 5 is not read here.
            inParam = paramvalues.Element(m_GlobalWatershedIndex)
            GlobalWatershedGPVal = m_gpUtilities.UnpackGPValue(inParam)
            inParam = paramvalues.Element(m_CUPolyIndex)
            CuPolyGPVal = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_DatapathIndex)
            datapath = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_paramsIndex)
            paramsGPVal = m_gpUtilities.UnpackGPValue(inParam)
            inParam = paramvalues.Element(m_paramprefixIndex)
            paramprefixGPVal = m_gpUtilities.UnpackGPValue(inParam)

            Dim strDatapath As String
            ' When the text is empty, strDatapath and strParams are left as Nothing instead of an
            ' empty string.
            If datapath.GetAsText <> "" Then strDatapath = datapath.GetAsText
            Dim strParams As String
            If paramsGPVal.GetAsText <> "" Then strParams = paramsGPVal.GetAsText
            Dim paramprefix As String
            paramprefix = ""
            ' Without a prefix, field names are used exactly as configured.
            If paramprefixGPVal.GetAsText <> "" Then
                paramprefix = paramprefixGPVal.GetAsText
                If IsNumeric(Left(paramprefix, 1)) Then
                End If
            End If

            Dim fields As ApFields
            Dim paramsNode As Xml.XmlNode
            ' Rereads the same WshParams/ApFields node that supplied the domain, so the selected
            ' values can be looked up here.
            paramsNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields")
            If Not paramsNode Is Nothing Then fields = m_apProgMgr.GetApFields(paramsNode)

            Dim fieldProcessor As GeoProcessor = New GeoProcessorClass()
            Dim resultArr As IGeoProcessorResult
            Dim strMsg As String
            Dim strWarning As String

            Dim strInputParams As ApFields = New ApFields
            Dim paramField As ApField
            ' The multi-value text is semicolon-separated. For example, "AREA;SLOPE" with prefix
            ' "P_" yields two lookups; a configured field named "AREA" becomes "P_AREA". Tags not
            ' found in the configuration are skipped without a message.
            Dim paramArrSplit() As String = strParams.Split(";")
            For i As Integer = 0 To paramArrSplit.Length - 1 Step 1
                Dim tagParam As String = paramArrSplit(i)
                paramField = fields.GetApFieldByTagName(tagParam)
                If Not paramField Is Nothing Then
                    paramField.Name = paramprefix & paramField.Name
                    strInputParams.Add(paramField, paramField.TagName)
                End If
            Next

            ' Collects related fields two levels deep: for each selected field's RelatedParams
            ' layer, each related field and that field's own RelatedParams fields. For example, if
            ' A relates to B and B relates to C, choosing A adds C and then B, both marked
            ' Required and prefixed.
            Dim strInputParamField As ApFields = New ApFields
            'add related fields
            For Each paramField In strInputParams.Values
                If Not paramField.ApLayers Is Nothing Then
                    If Not paramField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                        Dim relatedLayer As ApLayer = paramField.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not relatedLayer Is Nothing Then
                            For Each inputfield As ApField In relatedLayer.Fields.Values
                                Dim relatedField As ApField = fields.GetApFieldByTagName(inputfield.TagName)
                                If Not relatedField Is Nothing Then
                                    If Not relatedField.ApLayers Is Nothing Then
                                        Dim relatedFieldLayer As ApLayer = relatedField.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If Not relatedFieldLayer Is Nothing Then
                                            For Each relatedInputField As ApField In relatedFieldLayer.Fields.Values
                                                Dim inputField2 As ApField = fields.GetApFieldByTagName(relatedInputField.TagName)
                                                If Not inputField2 Is Nothing Then
                                                    inputField2.Required = True
                                                    ' Skips tags already selected or already collected,
                                                    ' so no tag is added or prefixed twice.
                                                    If strInputParams.GetApFieldByTagName(inputField2.TagName) Is Nothing AndAlso strInputParamField.GetApFieldByTagName(inputField2.TagName) Is Nothing Then
                                                        inputField2.Name = paramprefix & inputField2.Name
                                                        strInputParamField.Add(inputField2, inputField2.TagName)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    relatedField.Required = True
                                    If strInputParams.GetApFieldByTagName(relatedField.TagName) Is Nothing AndAlso strInputParamField.GetApFieldByTagName(relatedField.TagName) Is Nothing Then
                                        relatedField.Name = paramprefix & relatedField.Name
                                        strInputParamField.Add(relatedField, relatedField.TagName)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' Selected fields are appended after the related ones, so strInputParamField lists
            ' related fields first. The related pass excluded selected tags, so the two groups do
            ' not overlap.
            For Each paramField In strInputParams.Values
                strInputParamField.Add(paramField, paramField.TagName)
            Next

            Dim globalWatershed As ITable
            Dim globalWatershedQF As IQueryFilter
            Dim pFLayer As IFeatureLayer

            m_gpUtilities.DecodeTableView(GlobalWatershedGPVal, globalWatershed, globalWatershedQF)
            Dim pMap As IMap
            ' The map exists only when a manager is open in it; without it pMap stays Nothing and
            ' lookup tables cannot be resolved below.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                Dim pApplication As ESRI.ArcGIS.Framework.IApplication = ApConfigGP.ApProgMgrInMap.pApp
            End If
            ' Collects the fields actually written to the output. Each input parameter contributes
            ' its DerivedParams fields, one field per lookup-table row, or itself, in that order
            ' of preference.
            Dim strParamsField As ApFields = New ApFields
            Dim pTable As ITable
            Dim apFieldUsed As ApFields
            Dim apFieldParam As ApField
            For Each paramField In strInputParamField.Values
                Dim usedDerived As Boolean = False
                If Not paramField Is Nothing Then
                    If Not paramField.ApLayers Is Nothing Then
                        ' A DerivedParams layer replaces the parameter with its listed fields,
                        ' each prefixed.
                        If Not paramField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            apFieldUsed = paramField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not apFieldUsed Is Nothing Then
                                For Each apFieldParam In apFieldUsed.Values
                                    If Not apFieldParam Is Nothing Then
                                        apFieldParam.Name = paramprefix & apFieldParam.Name
                                        strParamsField.Add(apFieldParam, apFieldParam.TagName)
                                        usedDerived = True
                                    End If
                                Next
                            End If
                        End If
                    End If
                    Dim derivedTag As String = ""
                    If usedDerived = False Then
                        Dim adp As dCollection = paramField.GetAdditionalParams
                        ' Concatenating with "" turns a missing LOOKUPTABLE value into an empty
                        ' string, so the comparison below is safe.
                        If Not adp Is Nothing Then derivedTag = "" & adp.GetValueString("LOOKUPTABLE")
                        If derivedTag <> "" Then
                            If Not paramField.ApLayers Is Nothing Then
                                Dim LookupLayer As ApLayer = paramField.ApLayers.GetApLayerByTagName(derivedTag)
                                If Not LookupLayer Is Nothing Then
                                    'this derived layer has no field name
                                    usedDerived = True
                                    ' VALUEFIELD and FIELDNAME name the columns of the lookup
                                    ' table that supply each row's value and, optionally, its
                                    ' output field name.
                                    Dim vFieldName As ApField = LookupLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                    Dim sFieldName As ApField = LookupLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                    Dim valueFld As Long
                                    Dim fieldFld As Long
                                    If Not vFieldName Is Nothing Then
                                        If Not pMap Is Nothing Then
                                            ' The lookup table is found in the map by the layer's
                                            ' configured name.
                                            LookupLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, LookupLayer.Name, esriDatasetType.esriDTAny, "")
                                            pTable = LookupLayer.pTable
                                        End If
                                        If Not pTable Is Nothing Then
                                            valueFld = pTable.FindField(vFieldName.Name)
                                            fieldFld = -1
                                            If Not sFieldName Is Nothing Then
                                                fieldFld = pTable.FindField(sFieldName.Name)
                                            End If
                                            If valueFld > -1 Then
                                                Dim pCursor As ICursor = pTable.Search(Nothing, False)
                                                Dim pRow As IRow = pCursor.NextRow
                                                apFieldUsed = New ApFields
                                                Do While Not pRow Is Nothing
                                                    Dim sFieldN As String = "" & pRow.Value(valueFld)
                                                    Dim sFieldS As String
                                                    If fieldFld > -1 Then
                                                        sFieldS = "" & pRow.Value(fieldFld)
                                                    Else
                                                        sFieldS = "VALUE_" & sFieldN
                                                    End If
                                                    ' Rows whose FIELDNAME value is empty are skipped.
                                                    If sFieldS <> "" Then
                                                        apFieldParam = New ApField
                                                        apFieldParam = apFieldUsed.Create(sFieldS, ApField.ApFieldMustExist.E_CheckOrCreate, paramField.FieldType, sFieldS, "VALUE_" & sFieldN, paramField.FieldWidth, paramField.Decimals, sFieldS, paramField.AllowNull)
                                                        apFieldUsed.Add(apFieldParam, apFieldParam.TagName)
                                                        strParamsField.Add(apFieldParam, apFieldParam.TagName)
                                                    End If
                                                    pRow = pCursor.NextRow
                                                Loop
                                                If apFieldUsed.Count > 0 Then
                                                    Dim tmpLayer As ApLayer = New ApLayer
                                                    tmpLayer = paramField.ApLayers.Create("DerivedParams", True)
                                                    tmpLayer.Fields = apFieldUsed
                                                    paramField.ApLayers.Add(tmpLayer, tmpLayer.TagName)
                                                End If
                                                If Not pCursor Is Nothing Then
                                                    ' Releases the cursor explicitly, so its COM object
                                                    ' does not wait for garbage collection.
                                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                                    pCursor = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The parameter becomes an output field itself only when neither derived
                    ' fields nor lookup rows replaced it.
                    If usedDerived = False Then strParamsField.Add(paramField, paramField.TagName)
                End If
            Next

            'create global layers
            Dim globals As New Hashtable
            Dim pLayers As ApLayers = New ApLayers
            Dim apLayerCheck As ApLayer
            apLayerCheck = pLayers.Create("GlobalWatershed", True)  '------------
            Dim apFieldsCheck As ApFields = apLayerCheck.Fields
            Dim apFieldCheck As ApField

            ' HYDROID is marked muTrue and the other three are marked muFalse; the same four
            ' fields are listed in UpdateParameters.
            apFieldCheck = apFieldsCheck.Create("HYDROID", ApField.ApFieldMustExist.muTrue)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("DRAINID", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("GLOBALWSHD", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("RELATEDOIDS", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)

            For Each paramField In strParamsField.Values
                If Not paramField Is Nothing Then
                    paramField.MustExist = 3
                    apFieldsCheck.Add(paramField, paramField.TagName)
                End If
            Next

            ' The tag used as the globals key must match the ApLayer tag, so the resolver can pair
            ' each layer with its value.
            pLayers.Add(apLayerCheck, apLayerCheck.TagName)
            globals.Add(apLayerCheck.TagName, GlobalWatershedGPVal)

            '--
            apLayerCheck = pLayers.Create("CUPolygon", True)  '------------
            apFieldsCheck = apLayerCheck.Fields
            apFieldCheck = apFieldsCheck.Create("NAME", ApField.ApFieldMustExist.muTrue)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)

            pLayers.Add(apLayerCheck, apLayerCheck.TagName)
            globals.Add(apLayerCheck.TagName, CuPolyGPVal)

            ' Cast to IDEGeoDataset to take the input's spatial reference for layer resolution;
            ' the Finally block releases it.
            spatrefGlobalWatershed = CType(GlobalWatershedGPVal, IDEGeoDataset).SpatialReference
            Dim inputLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, pLayers, globals, errMsg, spatrefGlobalWatershed, strWarning)
            ' An error aborts the run, while a warning is reported and the run continues.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            ElseIf strWarning <> "" Then
                message.AddWarning(strWarning)
            End If

            Dim apLayerInput As ApLayer = inputLayers.GetApLayerByTagName("GlobalWatershed")
            pFLayer = apLayerInput.pLayer

            Dim globalWshd As IGeoDataset = pFLayer
            Dim pDataset As IDataset = pFLayer.FeatureClass

            'used for adding fields to all input layers (and setting fields types)
            Dim apFieldsUsed As ApFields = New ApFields
            ' Only Required fields missing from the feature class are passed to AllFieldsOk, keyed
            ' by field name. Afterwards the layer is read again so that globalWatershed reflects
            ' the updated schema.
            For Each paramField In strParamsField.Values
                If paramField.Required Then
                    If pFLayer.FeatureClass.Fields.FindField(paramField.Name) < 0 Then apFieldsUsed.Add(paramField, paramField.Name)
                End If
            Next

            If apFieldsUsed.Count > 0 Then
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, apLayerInput, apFieldsUsed, pDataset.Workspace, "")
                pFLayer = apLayerInput.pLayer
                globalWatershed = pFLayer.FeatureClass
            End If
            'create output fields ---------------------------
            For Each paramField In strParamsField.Values
                If Not paramField Is Nothing Then
                    If globalWatershed.FindField(paramField.Name) < 0 Then
                        Dim paramV As IVariantArray = New VarArray
                        paramV.Add(GlobalWatershedGPVal.GetAsText)
                        paramV.Add(paramField.Name)
                        Select Case paramField.FieldType
                            Case esriFieldType.esriFieldTypeDouble
                                paramV.Add("DOUBLE")
                                paramV.Add(paramField.FieldWidth)   'width
                                paramV.Add(paramField.Decimals)  'decimals
                                paramV.Add("")
                            Case esriFieldType.esriFieldTypeString
                                paramV.Add("TEXT")
                                paramV.Add("")   'width
                                paramV.Add("")  'decimals
                                paramV.Add(paramField.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                paramV.Add("DATE")
                                paramV.Add("")   'width
                                paramV.Add("")  'decimals
                                paramV.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                paramV.Add("LONG")
                                paramV.Add(paramField.FieldWidth)   'width
                                paramV.Add("")  'decimals
                                paramV.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                paramV.Add("SHORT")
                                paramV.Add(paramField.FieldWidth)   'width
                                paramV.Add("")  'decimals
                                paramV.Add("")
                            ' Single-precision fields are created as DOUBLE, the same as the
                            ' fallback case.
                            Case esriFieldType.esriFieldTypeSingle
                                paramV.Add("DOUBLE")
                                paramV.Add(paramField.FieldWidth)   'width
                                paramV.Add(paramField.Decimals)  'decimals
                                paramV.Add("")
                            Case Else
                                'else--- mainly for doubles
                                paramV.Add("DOUBLE")
                                paramV.Add(paramField.FieldWidth)   'width
                                paramV.Add(paramField.Decimals)  'decimals
                                paramV.Add("")
                        End Select

                        paramV.Add(paramField.AliasName)
                        paramV.Add("NULLABLE")
                        paramV.Add("")
                        paramV.Add(paramField.DomainName)   'domain
                        resultArr = fieldProcessor.Execute("AddField_management", paramV, Nothing)
                        ' The first failed AddField stops the run; fields added before it remain
                        ' on the table.
                        If resultArr.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                            errMsg = ApConfigGP.ReturnGPMessages(resultArr)
                            message.AddError(2, errMsg)
                            Exit Sub
                        End If
                    End If
                End If
            Next

            message.AddMessage("Performing global parameters computation...")

            ' Runs the computation on the resolved layers. strInputParamField supplies the chosen
            ' parameters, while strMsg and errMsg carry back warnings and errors.
            ESRI.PRIREFEN.WshpTools.ExtractParams.ComputeGlobalParameters(inputLayers, datapath.GetAsText, m_configNodeName, "Compute Global Parameters", False, _
                                                                    strMsg, errMsg, strInputParamField, strDatapath, pMap, "", False, Nothing, message, trackcancel)
            If strMsg <> "" Then message.AddWarning(strMsg)
            If errMsg <> "" Then
                ' Only this exact cancellation text is downgraded to a warning, so a cancelled run
                ' still saves the data path; any other error returns before saving it.
                If errMsg = "Operation cancelled by the user!" Then
                    message.AddWarning(errMsg)
                Else
                    message.AddError(2, errMsg)
                    Exit Sub
                End If
            End If

            ' Saves the folder used as the next default for ParameterInfo.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", datapath.GetAsText)

        Catch ex As Exception
            ' Any exception is reported with its full text as a tool error rather than propagating
            ' to the framework.
            message.AddError(2, ex.ToString)

        Finally
            If Not spatrefGlobalWatershed Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spatrefGlobalWatershed)
                spatrefGlobalWatershed = Nothing
            End If
        End Try
    End Sub


    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Builds the function's name object through the factory, using the same string as
            ' Name.
            FullName = factory.GetFunctionName("ComputeGlobalParameters")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing leaves rendering of every parameter to the framework.
        GetRenderer = Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed; the Spatial Analyst check happens at the start of Execute
        ' instead.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the framework's standard tool dialog in use.
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then
            End If
        Catch ex As Exception
            ' Exceptions are only logged, so Validate still returns the messages it already built.
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Stores the live values, which Execute later validates against.
            m_parameters = paramvalues
            'out_featureclass
            Dim inParam As IGPParameter
            Dim gpVal As IGPValue
            Dim outParam As IGPParameter
            Dim pLayers As ApLayers = New ApLayers
            Dim globalLayerCheck As ApLayer

            Dim apFieldsCheck As ApFields
            Dim apFieldCheck As ApField

            ' Describes the same four global watershed fields that Execute checks, so the output
            ' schema shown before a run includes them.
            globalLayerCheck = pLayers.Create("GlobalWatershed", True)  '------------
            apFieldsCheck = globalLayerCheck.Fields
            apFieldCheck = apFieldsCheck.Create("HYDROID", ApField.ApFieldMustExist.muTrue)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("DRAINID", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("GLOBALWSHD", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            apFieldCheck = apFieldsCheck.Create("RELATEDOIDS", ApField.ApFieldMustExist.muFalse)
            apFieldsCheck.Add(apFieldCheck, apFieldCheck.TagName)
            pLayers.Add(globalLayerCheck, globalLayerCheck.TagName)

            inParam = paramvalues.Element(m_GlobalWatershedIndex)
            gpVal = m_gpUtilities.UnpackGPValue(inParam)
            'create the output layer ---------------------------------------------------------
            If Not gpVal.IsEmpty Then
                outParam = paramvalues.Element(m_outputFCIndex)
                globalLayerCheck = pLayers.GetApLayerByTagName("GlobalWatershed")
                ' Merges the check fields with the configured GlobalWatershed layer into the
                ' output parameter's schema; an empty fsName is passed because only the layer
                ' definition is needed.
                ApConfigGP.UpdateGPParameterWithFields(outParam, globalLayerCheck, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, globalLayerCheck.TagName, "", True))
                ApConfigGP.UpdateOutputDETableWithInput(inParam, outParam)
                Dim outParamValue As IGPValue
                ' Unpacks again after UpdateOutputDETableWithInput has changed the parameters, so
                ' the environment settings apply to current values before the output is packed
                ' back.
                gpVal = m_gpUtilities.UnpackGPValue(inParam)
                outParamValue = m_gpUtilities.UnpackGPValue(outParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpVal, outParamValue)
                m_gpUtilities.PackGPValue(outParamValue, outParam)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
End Class
