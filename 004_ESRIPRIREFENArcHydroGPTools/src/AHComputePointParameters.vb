' Sets up and runs a geoprocessing tool that computes configured parameter values at point
' features and writes them into fields on the point feature class. ParameterInfo builds five
' parameters: point features, a multi-value choice list, an optional data path, an optional name
' prefix and a derived output. It records each parameter's position in the index fields, which
' Execute and UpdateParameters later use to read the value array. Validate fills m_parameters from
' ParameterInfo, lets UpdateParameters shape the output schema, then runs the utilities' internal
' validation. Execute resolves the chosen names against the PointParams configuration and pulls in
' related parameters two levels deep. It expands derived and lookup-table fields, adds any missing
' fields, calls ExtractParams.ComputePointParameters and stores the data path back in the
' configuration.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfig
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP

''' <summary>
''' <para>Extract 8: Compute Point Paramters</para>
''' 
''' <para>This tool is used to compute parameter values at points. The values are computed for any of the fields specified in the Input Parameters dialog that is filled in by the user. If the specified parameter belongs to a related group of parameters, then the values for all parameters in the group are also computed. The related parameters are specified by the RelatedParams layer of each parameter.</para>
''' 
''' <para>Required Extensions: Spatial Analyst</para>
''' 
''' </summary>
<Guid("8bed29e3-deeb-46c8-bae5-3163ccc3d5bd")> _
Public Class AHComputePointParameters
    Implements IGPFunction2

    ''' <summary>
    ''' File name returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputePointParameters_archydro.xml"
    ''' <summary>
    ''' Value returned by HelpContext.
    ''' </summary>
    Private m_helpContextID As Int64 = 60020018
    ''' <summary>
    ''' Created in ParameterInfo on first use; Validate, Execute and UpdateParameters dereference it
    ''' without creating it, so ParameterInfo must have run before them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the definitions built by ParameterInfo until UpdateParameters replaces it with the
    ''' current value array; Execute validates against whatever it holds at that point.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml in the application folder, set only when no progress manager
    ''' is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project name in layer lookups; assigned only when a progress
    ''' manager exists in the map.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration and progress manager, looked up in the map again by both ParameterInfo and
    ''' Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name; LoadXml sets it when the configuration file is loaded directly, and
    ''' every configuration lookup in this class passes it.
    ''' </summary>
    Private m_configNodeName As String
    Private m_CUPolyIndex As Integer
    ''' <summary>
    ''' Positions of the parameters in the array built by ParameterInfo; they must match the order
    ''' of the Add calls there, because Execute and UpdateParameters read paramvalues.Element by
    ''' these values.
    ''' </summary>
    Private m_pointIndex As Integer
    Private m_DatapathIndex As Integer
    Private m_paramsIndex As Integer
    Private m_outputFCIndex As Integer
    Private m_paramprefixIndex As Integer

    ''' <summary>
    ''' COM identifiers for the class; ClassId repeats the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "8bed29e3-deeb-46c8-bae5-3163ccc3d5bd"
    Public Const InterfaceId As String = "52de4afd-0b99-4557-93e0-48076e8eef52"
    Public Const EventsId As String = "a0d6bba5-2aaf-43c7-96f5-f3ac4a1d1577"

    ''' <summary>
    ''' Does no setup; utilities, configuration and parameter indices are all set in ParameterInfo.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "IGPFunction2 Implementations"

    ''' <summary>
    ''' Must equal the name FullName passes to the function factory.
    ''' </summary>
    ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "ComputePointParameters"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Compute Point Parameters"
        End Get
    End Property

    ''' <summary>
    ''' Builds the five tool parameters in a fixed order and records each one's index, drawing
    ''' defaults from the Arc Hydro configuration.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                'return value
                Dim [paramArray] As IArray
                ' Created lazily so that the other members can use the utilities after the first
                ' parameter build.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'get map and progmgr in map if exists
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' With no manager in the map, a new one loads ArcHydroTools.xml from the
                ' application path and LoadXml supplies the node name; otherwise the project name
                ' is read from the map element of the existing manager.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = String.Concat(ApConfig.AppPath(), "ArcHydroTools.xml")
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                [paramArray] = New Array

                'first parameter is featurelayer
                Dim pPointParam As IGPParameterEdit3 = New GPParameterClass
                Dim pOutputPointParam As IGPParameterEdit3 = New GPParameterClass
                Dim pointFeatureLayer As ApLayer
                Dim dllExtractPath As String

                ' Looks up the feature layer configured under the tag Point for this project,
                ' restricted to point geometry; it supplies the default for the required input
                ' point parameter.
                pointFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName,
                                "Point", dllExtractPath, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPoint)

                pPointParam = GetGPParameterFromApLayer(String.Empty, pointFeatureLayer, "in_point_features",
                                                        esriGPParameterDirection.esriGPParameterDirectionInput,
                                                            esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pPointParam)

                ' Index 0 is the point features parameter just added.
                m_pointIndex = 0

                ' apPtPrmts is assigned only when the PointParams node exists in the
                ' configuration.
                Dim apPtPrmts As ApFields
                Dim pPtChoiceParam As IGPParameterEdit3 = New GPParameterClass
                Dim pointPrmtList As IGPMultiValue
                Dim pPointStringType As IGPDataType = New GPStringType
                ' Starts the choice parameter with an empty list of strings, so nothing is chosen
                ' until the user picks names from the domain.
                pointPrmtList = New GPMultiValue
                pointPrmtList.MemberDataType = pPointStringType

                Dim m_domain As IGPCodedValueDomain
                m_domain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomain

                Dim tmpNode As Xml.XmlNode
                ' Reads the field definitions under the PointParams function node; these are the
                ' parameters that can be offered.
                tmpNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PointParams", "ApFields")
                If (Not tmpNode Is Nothing) Then
                    apPtPrmts = m_apProgMgr.GetApFields(tmpNode)
                End If
                Dim paramField As ApField
                'add fields to domain based on AdditionalParams
                For Each paramField In apPtPrmts.Values
                    Dim addPrms As dCollection
                    With paramField
                        addPrms = .GetAdditionalParams()
                    End With
                    If (Not addPrms Is Nothing) Then
                        If (Trim(UCase(CStr(addPrms.GetValueString("CUSTOPNAME")))) = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP") Then
                            Call m_domain.AddStringCode(paramField.Name, paramField.Name)
                        End If
                    End If
                Next

                ' The data type is a multi-value of strings, and the coded value domain limits
                ' each member to the names added above.
                Dim pOutputMultiValueType As ESRI.ArcGIS.Geodatabase.IGPMultiValueType = New ESRI.ArcGIS.Geodatabase.GPMultiValueType
                pOutputMultiValueType.MemberDataType = pPointStringType
                pPtChoiceParam.Name = "input_parameters"
                pPtChoiceParam.DisplayName = "Input Parameters"
                pPtChoiceParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pPtChoiceParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pPtChoiceParam.Domain = m_domain
                pPtChoiceParam.DataType = pOutputMultiValueType
                pPtChoiceParam.Value = pointPrmtList
                ' Sets the control used to show the choice list, identified by this class id.
                Dim pUID As UID = New UID
                pUID.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                pPtChoiceParam.ControlCLSID = pUID

                [paramArray].Add(pPtChoiceParam)

                ' Index 1 is the choice list; Execute reads the selected names from here.
                m_paramsIndex = 1

                ' The data path default is read from the GlobalPointDelineation node of the configuration, where Execute saves it.
                pPointParam = GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath"),
                                                                "datapath", "Data Path", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                          esriGPParameterType.esriGPParameterTypeOptional)
                ' Index 2 is the optional data path folder, whose text Execute also writes back to
                ' the configuration.
                [paramArray].Add(pPointParam)
                m_DatapathIndex = 2

                ' Optional text put in front of each computed field name; Execute rejects a prefix
                ' whose first character is a digit.
                pPointParam = GetGPParameterString(String.Empty, "paramprefix", "Parameter Prefix",
                                            esriGPParameterDirection.esriGPParameterDirectionInput,
                                            esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(pPointParam)
                m_paramprefixIndex = 3

                ' Derived output whose schema UpdateParameters fills from the input point layer.
                pOutputPointParam = GetGPParameterDerivedFeatureTypeClass("out_point_featureclass", "Output Point Feature Class")
                [paramArray].Add(pOutputPointParam)

                ' Index 4 is the derived output; UpdateParameters reads it here.
                m_outputFCIndex = 4

                Return [paramArray]

            Catch ex As Exception
                ' The error is only logged, so the getter then ends with no Return and yields
                ' Nothing.
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs a full collection and waits for finalizers after every build, whether it
                ' succeeded or failed.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Fills m_parameters on the first call, lets UpdateParameters change values when asked, then
    ''' validates and passes the result through UpdateMessages.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' Without this, InternalValidate would have no parameter definitions to check the
            ' values against.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' UpdateParameters sets m_parameters to paramvalues, so after an update the validation
            ' below runs against the value array itself.
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' The last argument asks the utilities to also check the values against the parameter
            ' domains.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)
            Return pGPMessages
        Catch ex As Exception
            ' On failure the exception is logged and returned as a single error message with code
            ' 2 instead of the validation result.
            ApConfig.Write2Log(ex.ToString())
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Checks the license and the inputs, builds the set of fields to compute, adds the missing
    ''' fields to the point feature class and then runs the computation; any error adds a message
    ''' and returns.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

        Dim dllMsg As String
        Dim dllWarnings As String
        Dim paramAddMsg As String
        Dim pSpRef As ISpatialReference
        Try

            ' A non-empty dllMsg after the Spatial Analyst license check stops the tool before any
            ' input is read.
            Call ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(dllMsg)
            If dllMsg <> "" Then
                message.AddError(2, dllMsg)
                Return
            End If

            ' Validates without updating values and without the domain check; any error-level
            ' message marks the run as failed.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bErrors As Boolean
            ' Only an error-level maximum sets bErrors; warnings let the run continue.
            If (pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then bErrors = True

            'get project and progress manager in the map, this is where configuration is
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            'if there is no config node with ArcHydro tools, create one
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = String.Concat(ApConfig.AppPath(), "ArcHydroTools.xml")
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' When the point features parameter fails validation, the configured Point layer is
            ' packed into it as its value, but the run is still marked as failed, so Execute
            ' returns below after reporting the error.
            If (pGPMessages.GetMessage(m_pointIndex).IsError()) Then

                Dim pInPointParam As IGPParameter
                pInPointParam = paramvalues.Element(m_pointIndex)
                Call m_gpUtilities.UnpackGPValue(pInPointParam)
                Dim gpValue As IGPValue
                Dim pointFeatureLayer As ApLayer
                Dim dllExtractPath As String
                pointFeatureLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName,
                                "Point", dllExtractPath, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPoint)
                gpValue = GPValueFromApLayer(dllExtractPath, pointFeatureLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Call m_gpUtilities.PackGPValue(gpValue, pInPointParam)
                bErrors = True

            End If

            ' Adds a general error when validation failed but the message at the point index is
            ' not an error.
            If (bErrors AndAlso Not pGPMessages.GetMessage(m_pointIndex).IsError()) Then message.AddError(2, "Input parameters not defined properly.")

            If (pGPMessages.GetMessage(m_pointIndex).IsError()) Then
                message.AddError(2, "in_point_features not defined properly.")
                bErrors = True
            End If

            ' Stops after all validation errors have been added to the messages.
            If (bErrors = True) Then
                Return
            End If

            Dim pInPoint As IGPParameter
            pInPoint = paramvalues.Element(m_pointIndex)
            Dim pPointGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pInPoint)

            Dim pInDpath As IGPParameter
            pInDpath = paramvalues.Element(m_DatapathIndex)
            Dim pInDpathGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pInDpath)

            Dim pInPrmts As IGPParameter
            pInPrmts = paramvalues.Element(m_paramsIndex)
            Dim pInPrmtsGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pInPrmts)

            Dim pInParamPrefix As IGPParameter
            pInParamPrefix = paramvalues.Element(m_paramprefixIndex)
            Dim pInParamPrefixGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pInParamPrefix)

            Dim pointDpathName As String
            ' pointDpathName stays Nothing when the data path is empty; it is passed unchanged to
            ' the computation.
            If (pInDpathGPVal.GetAsText() <> "") Then
                pointDpathName = pInDpathGPVal.GetAsText()
            End If

            Dim pointPrmtsName As String
            ' The multi-value text lists the chosen names separated by semicolons, which the Split
            ' below depends on.
            If (pInPrmtsGPVal.GetAsText() <> "") Then
                pointPrmtsName = pInPrmtsGPVal.GetAsText()
            End If

            Dim paramPrefix As String = ""
            If (pInParamPrefixGPVal.GetAsText() <> "") Then
                paramPrefix = pInParamPrefixGPVal.GetAsText()
                ' Only the first character is tested: "2a_" is rejected because IsNumeric("2") is
                ' True, while "a2_" is accepted.
                If (IsNumeric(Left(paramPrefix, 1))) Then
                    message.AddError(2, "Parameter prefix cannot start with a number.")
                    Return
                End If
            End If

            'create a collection of the parameters selected
            Dim tmpNode As Xml.XmlNode
            Dim apPtPrmts As ApFields
            ' Reads the same PointParams field definitions that ParameterInfo offered, so chosen
            ' names can be found by tag or by name.
            tmpNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PointParams", "ApFields")
            If (Not tmpNode Is Nothing) Then
                apPtPrmts = m_apProgMgr.GetApFields(tmpNode)
            End If

            'create a gp processor
            Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim apPointPrmts As ApFields
            apPointPrmts = New ApFields
            ' For example "SLOPE;AREA" becomes two names, each of which is looked up on its own.
            Dim prmts() As String = pointPrmtsName.Split(";"c)
            Dim prefixedFields As New Collections.Hashtable
            Dim prmt As String
            Dim paramField As ApField
            ' Each name is matched first by tag and then by field name; a name matching neither
            ' gives only a warning, so the run goes on with the rest.
            For Each prmt In prmts
                paramField = apPtPrmts.GetApFieldByTagName(prmt)

                If (paramField Is Nothing) Then
                    paramField = apPtPrmts.GetApFieldByName(prmt)
                End If
                If (Not paramField Is Nothing) Then
                    ' The field is prefixed through PrefixFieldOnce so that a later pass that
                    ' reaches it again as a related field does not prefix it twice.
                    PrefixFieldOnce(paramField, paramPrefix, prefixedFields)
                    apPointPrmts.Add(paramField, paramField.TagName)
                Else
                    message.AddWarning(String.Concat("Parameter ", prmt, " is not configured and will not be computed."))
                End If
            Next

            ' Collects the related parameters, then the chosen ones; this is the set passed to the
            ' computation.
            Dim apPointPrmtsDep As ApFields = New ApFields

            ' Follows RelatedParams two levels deep, not recursively: choosing A whose
            ' RelatedParams lists B, which in turn lists C, adds C and then B. Each field pulled
            ' in is marked Required and prefixed once.
            For Each paramField In apPointPrmts.Values
                If (Not paramField.ApLayers Is Nothing) Then
                    If (Not paramField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                        Dim relLayer As ApLayer = paramField.ApLayers.GetApLayerByTagName("RelatedParams")
                        If (Not relLayer Is Nothing) Then
                            For Each fld As ApField In relLayer.Fields.Values
                                Dim apRelParamField As ApField = apPtPrmts.GetApFieldByTagName(fld.TagName)
                                If (Not apRelParamField Is Nothing) Then
                                    If (Not apRelParamField.ApLayers Is Nothing) Then
                                        'this is extra check that makes sure of additional fields as well
                                        Dim aplrelParam As ApLayer = apRelParamField.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If (Not aplrelParam Is Nothing) Then
                                            Dim apFrelparamrelParams As ApField
                                            For Each fieldrelrelParams As ApField In aplrelParam.Fields.Values
                                                apFrelparamrelParams = apPtPrmts.GetApFieldByTagName(fieldrelrelParams.TagName)
                                                If (Not apFrelparamrelParams Is Nothing) Then
                                                    ' Required is what later makes the field part of the
                                                    ' check for missing fields at the AllFieldsOk step.
                                                    apFrelparamrelParams.Required = True
                                                    PrefixFieldOnce(apFrelparamrelParams, paramPrefix, prefixedFields)
                                                    Call apPointPrmtsDep.Add(apFrelparamrelParams, apFrelparamrelParams.TagName)
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Only related fields found in the configuration are marked
                                    ' and added; tags without a configured field are skipped
                                    ' without a message.
                                    apRelParamField.Required = True
                                    PrefixFieldOnce(apRelParamField, paramPrefix, prefixedFields)
                                    Call apPointPrmtsDep.Add(apRelParamField, apRelParamField.TagName)
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' The chosen fields are added after their related fields.
            For Each paramField In apPointPrmts.Values
                Call apPointPrmtsDep.Add(paramField, paramField.TagName)
            Next

            Dim pTable As ITable
            Dim pQf As IQueryFilter
            ' Decodes the point input into its table; pTable is replaced at the AllFieldsOk step
            ' when required fields had to be added.
            Call m_gpUtilities.DecodeTableView(pPointGPVal, pTable, pQf)

            Dim pMap As IMap
            Dim pApp As IApplication
            ' pMap and pApp stay Nothing when the map holds no progress manager; without pMap no
            ' lookup table can be opened below.
            If Not (Nothing Is ApConfigGP.ApProgMgrInMap) Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                pApp = ApConfigGP.ApProgMgrInMap.pApp
            End If

            'develop the list of fields that need to be added
            Dim apPointPrmtsFinal As ApFields
            Dim apl As ApLayer
            Dim apFlds As ApFields
            Dim fieldNotOkay As Boolean
            apPointPrmtsFinal = New ApFields
            ' Each parameter ends up in the final list in one of three ways: as its DerivedParams
            ' fields, as fields built from its lookup table, or, when neither applies, as itself.
            For Each paramField In apPointPrmtsDep.Values
                fieldNotOkay = False
                If Not (paramField Is Nothing) Then
                    If Not (paramField.ApLayers Is Nothing) Then
                        If Not (paramField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing) Then
                            apFlds = paramField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not (apFlds Is Nothing) Then
                                Dim tmpField As ApField
                                For Each tmpField In apFlds.Values
                                    If (Not tmpField Is Nothing) Then
                                        ' Derived field names are prefixed here directly rather
                                        ' than through PrefixFieldOnce; for example the prefix
                                        ' "P_" and the field "MEAN" give "P_MEAN".
                                        tmpField.Name = String.Concat(paramPrefix, tmpField.Name)
                                        Call apPointPrmtsFinal.Add(tmpField, tmpField.TagName)
                                        fieldNotOkay = True
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Reached only when no DerivedParams field was added for this parameter.
                    If (fieldNotOkay = False) Then 'will use lookup table if no DerivedParams exist
                        With paramField
                            Dim LUTableName As String = ""
                            Dim addPrms As dCollection
                            addPrms = .GetAdditionalParams()
                            If (Not addPrms Is Nothing) Then
                                ' LOOKUPTABLE holds the tag of one of the parameter's layers;
                                ' concatenating with "" gives an empty string when the value is
                                ' missing.
                                LUTableName = "" & addPrms.GetValueString("LOOKUPTABLE")
                            End If

                            If (LUTableName <> "") Then
                                If (Not paramField.ApLayers Is Nothing) Then
                                    apl = paramField.ApLayers.GetApLayerByTagName(LUTableName)
                                    If Not (apl Is Nothing) Then
                                        Dim pWSPrmtTab As ITable
                                        ' Set as soon as the lookup layer is found, so the
                                        ' parameter itself is left out of the final list even if
                                        ' the table cannot be opened or has no rows.
                                        fieldNotOkay = True
                                        ' VALUEFIELD names the column with the values; FIELDNAME,
                                        ' which may be absent, names the column giving each output
                                        ' field name.
                                        Dim valueLDField As ApField = apl.Fields.GetApFieldByTagName("VALUEFIELD")
                                        Dim fieldLDField As ApField = apl.Fields.GetApFieldByTagName("FIELDNAME")
                                        If Not (valueLDField Is Nothing) Then
                                            If (Not pMap Is Nothing) Then
                                                ' The table is resolved by the layer name in the
                                                ' map, and only when a map is available.
                                                apl.pTable = m_apProgMgr.pUtils.GetpTable(pMap, apl.Name, esriDatasetType.esriDTAny)
                                                pWSPrmtTab = apl.pTable
                                            End If
                                            If (Not pWSPrmtTab Is Nothing) Then
                                                ' FindField returns -1 when the column is absent;
                                                ' with no VALUEFIELD column no rows are read.
                                                Dim indField As Long = pWSPrmtTab.FindField(valueLDField.Name)
                                                Dim indFieldName As Long = -1
                                                If Not (fieldLDField Is Nothing) Then
                                                    indFieldName = pWSPrmtTab.FindField(fieldLDField.Name)
                                                End If
                                                If (indField > -1) Then
                                                    Dim LDFilter As IQueryFilter
                                                    LDFilter = Nothing
                                                    ' A Nothing filter returns every row, and the
                                                    ' non-recycling cursor keeps each row usable after
                                                    ' the next read.
                                                    Dim pCursor As ICursor = pWSPrmtTab.Search(LDFilter, False)
                                                    Dim pRow As IRow = pCursor.NextRow
                                                    Dim tmpAPFlds As ApFields
                                                    tmpAPFlds = New ApFields
                                                    While Not (pRow Is Nothing)
                                                        Dim tmpStr As String = "" & pRow.Value(indField)
                                                        Dim tmpFieldName As String
                                                        If (indFieldName > -1) Then
                                                            tmpFieldName = "" & pRow.Value(indFieldName)
                                                        Else
                                                            ' Without a FIELDNAME column the name is built from
                                                            ' the value: a row with value 3 gives "VALUE_3".
                                                            tmpFieldName = "VALUE_" & tmpStr
                                                        End If
                                                        ' Rows whose field name comes out empty create no
                                                        ' field.
                                                        If Not (tmpFieldName = "") Then
                                                            Dim tmpField As ApField = New ApField
                                                            ' Each new field takes the parameter's type, width,
                                                            ' decimals and null setting, with the tag "VALUE_"
                                                            ' plus the value; these names do not receive the
                                                            ' prefix.
                                                            tmpField = tmpAPFlds.Create(tmpFieldName, ApField.ApFieldMustExist.Exists, paramField.FieldType, tmpFieldName, "VALUE_" & tmpStr, paramField.FieldWidth, paramField.Decimals, tmpFieldName, paramField.AllowNull)
                                                            Call tmpAPFlds.Add(tmpField, tmpField.TagName)
                                                            apPointPrmtsFinal.Add(tmpField, tmpField.TagName)
                                                        End If
                                                        pRow = pCursor.NextRow
                                                    End While

                                                    ' The built fields are stored as a DerivedParams
                                                    ' layer on the parameter, so the parameter now
                                                    ' carries them for the computation as well.
                                                    If (tmpAPFlds.Count > 0) Then
                                                        apl = New ApLayer
                                                        apl = paramField.ApLayers.Create("DerivedParams", True)
                                                        apl.Fields = tmpAPFlds
                                                        Call paramField.ApLayers.Add(apl, apl.TagName)
                                                    End If
                                                    If Not (pCursor Is Nothing) Then
                                                        ' Releases the cursor's COM object at once instead
                                                        ' of waiting for collection.
                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                                        pCursor = Nothing
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End With
                    End If
                    If (fieldNotOkay = False) Then
                        apPointPrmtsFinal.Add(paramField, paramField.TagName)
                    End If
                End If
            Next

            ' Maps the layer tag "Point" to the input value so that the layer lookup below can
            ' resolve the layer from the tool input.
            Dim dict1 As Collections.Hashtable
            dict1 = New Collections.Hashtable
            Dim aplrs As ApLayers
            aplrs = New ApLayers

            ' Describes the expected point layer: HYDROID must already exist, and every final
            ' field is marked Exists.
            apl = aplrs.Create("Point", True)
            Dim tmpFlds As ApFields
            tmpFlds = apl.Fields
            Dim tmpField1 As ApField
            tmpField1 = tmpFlds.Create("HYDROID", ApField.ApFieldMustExist.FieldMustExist)
            Call tmpFlds.Add(tmpField1, tmpField1.TagName)
            For Each tmpField1 In apPointPrmtsFinal.Values
                tmpField1.MustExist = ApField.ApFieldMustExist.Exists
                Call tmpFlds.Add(tmpField1, tmpField1.TagName)
            Next
            Call aplrs.Add(apl, apl.TagName)

            With dict1
                .Add(apl.TagName, pPointGPVal)
            End With

            ' Read from the input dataset, passed to the layer lookup and released in the Finally
            ' block.
            pSpRef = CType(pPointGPVal, IDEGeoDataset).SpatialReference
            Dim apLayerCoDataPoint As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName,
                                                aplrs, dict1, dllMsg, pSpRef, dllWarnings)
            ' Any message from resolving the layers ends the run before the schema is changed.
            If (dllMsg <> "") Then
                message.AddError(2, dllMsg)
                Return
            End If

            Dim apLayerPoint As ApLayer = apLayerCoDataPoint.GetApLayerByTagName("Point")
            Dim pFLayerPoint As IFeatureLayer = apLayerPoint.pLayer
            Dim pGeoPoint As IGeoDataset = pFLayerPoint
            Dim pDSetPoint As IDataset = pFLayerPoint.FeatureClass
            Dim apRequiredFieldsPoint As ApFields
            apRequiredFieldsPoint = New ApFields
            ' Collects Required fields absent from the feature class, keyed by field name.
            For Each apf As ApField In apPointPrmtsFinal.Values
                If (apf.Required = True) Then
                    If (pFLayerPoint.FeatureClass.Fields.FindField(apf.Name) < 0) Then
                        apRequiredFieldsPoint.Add(apf, apf.Name)
                    End If
                End If
            Next

            ' AllFieldsOk goes through the work manager and application in ApConfigWork rather
            ' than m_apProgMgr; afterwards the layer is read again so the field checks below see
            ' the current schema.
            If (apRequiredFieldsPoint.Count > 0) Then
                With ApConfigWork.apProgMgr
                    .pUtils.AllFieldsOk(ApConfigWork.pApp, apLayerPoint, apRequiredFieldsPoint, pDSetPoint.Workspace)
                End With
                pFLayerPoint = apLayerPoint.pLayer
                pTable = pFLayerPoint.FeatureClass
            End If

            Dim varArray As IVariantArray
            ' Adds each final field still missing from pTable with AddField_management, whose
            ' arguments are in this order: table, name, type, precision, scale, length, alias,
            ' nullable, required and domain.
            For Each paramField In apPointPrmtsFinal.Values
                If (Not paramField Is Nothing) Then
                    If (pTable.FindField(paramField.Name) < 0) Then
                        varArray = New VarArray
                        varArray.Add(pPointGPVal.GetAsText())
                        varArray.Add(paramField.Name)
                        Select Case paramField.FieldType
                            ' For DOUBLE the width goes in as precision and the decimals as scale;
                            ' length stays empty.
                            Case esriFieldType.esriFieldTypeDouble
                                varArray.Add("DOUBLE")
                                varArray.Add(paramField.FieldWidth)
                                varArray.Add(paramField.Decimals)
                                varArray.Add("")
                            ' For TEXT only the length is set, from the field width.
                            Case esriFieldType.esriFieldTypeString
                                varArray.Add("TEXT")
                                varArray.Add("")
                                varArray.Add("")
                                varArray.Add(paramField.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                varArray.Add("DATE")
                                varArray.Add("")
                                varArray.Add("")
                                varArray.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                varArray.Add("LONG")
                                varArray.Add(paramField.FieldWidth)
                                varArray.Add("")
                                varArray.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                varArray.Add("SHORT")
                                varArray.Add(paramField.FieldWidth)
                                varArray.Add("")
                                varArray.Add("")
                            ' Single-precision fields and any type not listed are both added as
                            ' DOUBLE.
                            Case esriFieldType.esriFieldTypeSingle
                                varArray.Add("DOUBLE")
                                varArray.Add(paramField.FieldWidth)
                                varArray.Add(paramField.Decimals)
                                varArray.Add("")
                            Case Else
                                varArray.Add("DOUBLE")
                                varArray.Add(paramField.FieldWidth)
                                varArray.Add(paramField.Decimals)
                                varArray.Add("")
                        End Select
                        varArray.Add(paramField.AliasName)
                        ' Each added field is NULLABLE, whatever AllowNull says, and the required
                        ' flag is left empty.
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add(paramField.DomainName)

                        Dim pGpResults As IGeoProcessorResult
                        pGpResults = pGeoProcessor.Execute("AddField_management", varArray, Nothing)

                        ' The first failed AddField ends the run with the geoprocessor's messages;
                        ' fields added before it remain.
                        If (pGpResults.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError) Then
                            dllMsg = ApConfigGP.ReturnGPMessages(pGpResults)
                            message.AddError(2, dllMsg)
                            Return
                        End If

                    End If
                End If
            Next
            ' dllMsg is checked once more before the computation.
            If (dllMsg <> "") Then
                message.AddError(2, dllMsg)
                Return
            End If

            ' Warnings from the layer lookup are reported only once the schema is ready.
            If dllWarnings <> "" Then
                message.AddWarning(dllWarnings)
            End If
            message.AddMessage("Performing point parameters computation...")

            ' Runs the computation on the resolved point layer with the dependency set and the
            ' data path; problems come back through paramAddMsg as warnings and through dllMsg as
            ' errors.
            ESRI.PRIREFEN.WshpTools.ExtractParams.ComputePointParameters(apLayerCoDataPoint, pInDpathGPVal.GetAsText, m_configNodeName, "Compute Point Parameters",
                                                         False, paramAddMsg, dllMsg, apPointPrmtsDep, pointDpathName, pMap, "", False, , message)
            If (paramAddMsg <> "") Then
                message.AddWarning(paramAddMsg)
            End If

            ' An error here returns before the data path is saved, so the stored default changes
            ' only after a successful computation.
            If (dllMsg <> "") Then
                message.AddError(2, dllMsg)
                Return
            End If

            'push back the datapath
            Call m_apProgMgr.SetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", pInDpathGPVal.GetAsText)

        Catch ex As Exception
            ' The full exception text, stack included, goes into the tool messages.
            message.AddError(2, ex.ToString())
        Finally
            ' The spatial reference is released on every exit path, including the early returns.
            If Not (pSpRef Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Prefixes a field's name once per run: done records the fields already renamed, so with
    ''' prefix "P_" the name "SLOPE" becomes "P_SLOPE" and a second call leaves it unchanged.
    ''' </summary>
    Friend Shared Sub PrefixFieldOnce(ByVal fld As ApField, ByVal prefix As String, ByVal done As Collections.Hashtable)
        If (Not done.Contains(fld)) Then
            fld.Name = String.Concat(prefix, fld.Name)
            done.Add(fld, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Looks up this tool's name object through the function factory, under the same name as the
    ''' Name property.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            Dim pFact As IGPFunctionFactory = New AHGPFunctionFactory()
            Dim pName As IGPFunctionName = pFact.GetFunctionName("ComputePointParameters")
            Return CType(pName, IName)
        End Get
    End Property

    ''' <summary>
    ''' Nothing leaves each parameter with the default renderer.
    ''' </summary>
    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked at the start of Execute.
    ''' </summary>
    Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed

        Return True

    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing keeps the standard tool dialog.
    ''' </summary>
    ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            'not implemented
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Leaves the validation messages as they are; an exception is only logged.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Fills the derived output's schema from the input point layer once a point value exists;
    ''' m_parameters is replaced with the current values before anything else.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            m_parameters = paramvalues

            Dim pInPointParam As IGPParameter
            Dim pInPrmFCParam As IGPParameter
            Dim inFC As IGPValue
            Dim pPointGPVal As IGPValue

            Dim aplrs As ApLayers
            aplrs = New ApLayers

            Dim apl As ApLayer
            ' Expected point layer: HYDROID must exist and DRAINID must not.
            apl = aplrs.Create("Point", True)
            Dim tmpFlds As ApFields
            tmpFlds = apl.Fields
            Dim tmpField1 As ApField
            tmpField1 = tmpFlds.Create("HYDROID", ApField.ApFieldMustExist.FieldMustExist)
            tmpFlds.Add(tmpField1, tmpField1.TagName)
            tmpField1 = tmpFlds.Create("DRAINID", ApField.ApFieldMustExist.MustNotExist)
            tmpFlds.Add(tmpField1, tmpField1.TagName)
            aplrs.Add(apl, apl.TagName)

            pInPointParam = paramvalues.Element(m_pointIndex)
            pPointGPVal = m_gpUtilities.UnpackGPValue(pInPointParam)

            ' With no point value the output parameter is left untouched.
            If Not (pPointGPVal.IsEmpty()) Then

                pInPrmFCParam = paramvalues.Element(m_outputFCIndex)
                Dim tmpUpdateFC As ApLayer = aplrs.GetApLayerByTagName("Point")

                ' Merges the expected fields and the configured Point layer into the output
                ' parameter's field description.
                UpdateGPParameterWithFields(pInPrmFCParam, tmpUpdateFC,
                                            ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName,
                                            tmpUpdateFC.TagName, "", True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPoint))
                ' Copies the input description into the output, reads both values again and
                ' applies the environment settings to the output before packing it back into its
                ' parameter.
                UpdateOutputDETableWithInput(pInPointParam, pInPrmFCParam)
                pPointGPVal = m_gpUtilities.UnpackGPValue(pInPointParam)
                inFC = m_gpUtilities.UnpackGPValue(pInPrmFCParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pPointGPVal, inFC)
                m_gpUtilities.PackGPValue(inFC, pInPrmFCParam)
            End If

        Catch ex As Exception
            ' Errors are logged only, so validation carries on with the values as they stand.
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

#End Region

End Class
