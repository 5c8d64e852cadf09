' Adds a geoprocessing tool that computes configured subwatershed parameters as attribute fields
' on a subwatershed feature class. ParameterInfo reads the tool configuration to build five
' parameters and records each parameter's index in fields. Validate and UpdateParameters use those
' indices to shape the derived output schema. GetParamsToCompute expands the chosen parameters
' into the full field list. Execute repeats that expansion, checks the license and the inputs, and
' resolves the subwatershed layer. It then adds any missing fields and hands the work to
' ExtractParams.ComputeSubwatershedParameters. ParameterInfo must run before the other members,
' because it creates m_gpUtilities, loads the configuration and sets the indices they read.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework



''' <summary>
''' Implements IGPFunction2, so the geoprocessing framework drives it through ParameterInfo,
''' Validate, UpdateParameters and Execute. The members keep configuration state between those calls
''' rather than passing it as arguments.
''' </summary>
Public Class AHComputeSubwatershedParameters

    Implements IGPFunction2

#Region "members"

    ''' <summary>
    ''' Returned by MetadataFile, so the tool's metadata is looked up under this file name.
    ''' </summary>
    Dim m_metaDataFile As String = "ComputeSubwatershedParameters_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext together with the file name given by HelpFile.
    ''' </summary>
    Dim m_helpContextID As Long = 60020015

    ''' <summary>
    ''' Created lazily in ParameterInfo and later used by Validate, Execute and UpdateParameters to
    ''' pack, unpack and validate parameter values.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions for InternalValidate. Validate fills it from ParameterInfo
    ''' when it is empty, and UpdateParameters replaces it with the current values.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_geoProcessor As GeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Full path of the configuration file, built from the application path only when no program
    ''' manager is found in the map.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Name of the current map element, set only when an existing program manager is found in the
    ''' map. It is passed into every layer lookup.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Program manager holding the loaded configuration. It is refreshed in ParameterInfo and
    ''' Execute and read by GetParamsToCompute.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name returned by LoadXml and passed to every configuration lookup. On the
    ''' first call to GetProgMgrInMap it has not been set yet.
    ''' </summary>
    Dim m_configNodeName As String

#End Region

#Region "Parameter Index"

    ''' <summary>
    ''' These indices are set in ParameterInfo in the order the parameters are added to the array.
    ''' Until ParameterInfo runs they all hold Integer's default of zero.
    ''' </summary>
    Private m_CUPolyIndex As Integer
    Private m_subWatershedIndex As Integer
    Private m_DatapathIndex As Integer
    Private m_paramsIndex As Integer
    Private m_outputFCIndex As Integer
    Private m_paramprefixIndex As Integer

#End Region

#Region " COM Registration Function(s) "
    ''' <summary>
    ''' GUID strings used for the class's COM registration.
    ''' </summary>
    Public Const ClassId As String = "4c82fd8e-a97e-41b9-90b8-d6e64c6fac15"
    Public Const InterfaceId As String = "53e8a50a-70cf-4c88-a53b-0a9b6ce5390a"
    Public Const EventsId As String = "1903bd77-0131-4d99-af45-0045c39efabb"
#End Region

#Region " IGPFunction Interface Implementations"


    'A GP function is identified by a unique name. By default this name will appear in Catalog.
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName, so the factory returns
            ' this tool's name object.
            Return "ComputeSubwatershedParameters"
        End Get
    End Property

    'The display name appears when the GP function is used in a model and when warning or error messages are returned from the GP function.
    'NOTE: Returning an empty string will cause the class name to be used as the display name.
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Compute Subwatershed Parameters"
        End Get
    End Property

    'The ParameterInfo property returns an array of IGPParameter objects that define what goes in and out of a GP function. When the
    'parameters are returned in the array, the order they appear is typically the order they appear in the dialog of a GP tool. There
    'are several ways a parameter can be defined to make them an input, output, or derived output. There are also ways to make a parameter
    'required or optional.
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' Created only once and kept for the other members, which all use it without
                ' checking it for Nothing.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Prefers a program manager already attached to the open map, so the tool reads
                ' the same configuration the map is using.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' If no map-bound manager exists, a fresh one loads the configuration file from
                ' the application folder, and LoadXml supplies the node name used by every later
                ' lookup.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-bound manager, the map element name is read so that layer lookups
                    ' resolve against that map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pOutParam As IGPParameterEdit3 = New GPParameterClass
                Dim pInParam As IGPParameterEdit3 = New GPParameterClass

                Dim sNodeName As String
                Dim pApLayer As ApLayer = Nothing
                ' Resolves the configured Subwatershed layer and returns its configuration node
                ' name through sNodeName. The result becomes the default of the required input
                ' parameter.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sNodeName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apUnknown, ApLayer.ApHas.apUnknown, Nothing)
                pInParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(pInParam)

                ' Index 0 is the first array entry; Execute and UpdateParameters read the input
                ' features through this index.
                m_subWatershedIndex = 0

                pOutParam = New GPParameterClass

                Dim pStringType As IGPDataType = New GPStringType
                ' The empty multi-value of strings is the parameter's initial value, so the dialog
                ' starts with no parameter chosen.
                Dim mv As IGPMultiValue = New GPMultiValue
                mv.MemberDataType = pStringType

                Dim apParams As ApFields

                Dim pGPDomain As IGPCodedValueDomain = New GPCodedValueDomainClass

                Dim oXmlNode As XmlNode

                ' Reads the ApFields listed under the WshParams function node. These are the
                ' candidate parameters shown to the user.
                oXmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
                If Not oXmlNode Is Nothing Then
                    apParams = m_apProgMgr.GetApFields(oXmlNode)
                End If
                ' Only fields whose additional parameters name the expected custom operation get a
                ' coded value. A comparison after Trim and UCase makes the match insensitive to
                ' case and surrounding spaces. Fields with no additional parameters are left out.
                For Each param As ApField In apParams.Values
                    Dim pCustOp As dCollection = param.GetAdditionalParams("", ";", "=", False)
                    If Not pCustOp Is Nothing AndAlso Trim(UCase(CStr(pCustOp.GetValueString("CUSTOPNAME", "")))) = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
                        ' Code and display name are both the field name, so the text that reaches
                        ' Execute is the field name itself.
                        pGPDomain.AddStringCode(param.Name, param.Name)
                    End If
                Next

                ' The data type is a multi-value of strings, so the user may pick several domain
                ' codes; Execute and UpdateParameters later split them on semicolons.
                Dim pMultiValue As IGPMultiValueType = New GPMultiValueType
                pMultiValue.MemberDataType = pStringType

                pOutParam.Name = "input_parameters"
                pOutParam.DisplayName = "Input Parameters"
                pOutParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOutParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ' The coded value domain restricts the multi-value to the parameter names
                ' collected above.
                pOutParam.Domain = CType(pGPDomain, IGPDomain)
                pOutParam.DataType = pMultiValue
                pOutParam.Value = mv

                Dim oUid As UID
                oUid = New UIDClass
                oUid.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                ' Assigns the dialog control for this multi-value parameter by its class id.
                pOutParam.ControlCLSID = oUid

                [paramArray].Add(pOutParam)

                ' Execute and UpdateParameters unpack the selected parameter names from this
                ' index.
                m_paramsIndex = 1

                ' The folder parameter defaults to the DataPath value saved under
                ' GlobalPointDelineation. Execute writes that same setting back after a successful
                ' run.
                pInParam = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", "", ""), "datapath", "Data Path", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)

                [paramArray].Add(pInParam)
                m_DatapathIndex = 2

                ' Optional prefix. It is prepended to output field names, so the same parameters
                ' can be computed into differently named fields.
                pInParam = ApConfigGP.GetGPParameterString("", "paramprefix", "Parameter Prefix", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(pInParam)

                m_paramprefixIndex = 3

                Dim pFeatureLayerType As IGPDataType
                Dim pFeatureLayer As IGPValue
                pOutParam = New GPParameterClass

                ' Derived output. UpdateParameters copies the input's description into it and adds
                ' the fields to be computed, so downstream tools see the final schema.
                pOutParam.Name = "out_subwatershed_features"

                pOutParam.DisplayName = "Output Subwatershed Features"
                pFeatureLayerType = New GPFeatureLayerType
                pFeatureLayer = New GPFeatureLayer
                pOutParam.DataType = pFeatureLayerType
                pOutParam.Value = pFeatureLayer
                pOutParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pOutParam.Enabled = True
                pOutParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                [paramArray].Add(pOutParam)

                ' Position 4 is the last of the five parameters; UpdateParameters writes the
                ' derived schema to this index.
                m_outputFCIndex = 4

                Return [paramArray]
            Catch ex As Exception
                ' On failure the exception is only logged and the property returns Nothing, so
                ' callers such as Validate then hold no parameter definitions.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                'Cleanup
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    'Geoprocessing provides a method for validating the GP function before it is excuted. The validate method we give it is shown below,
    'but can be modified. This method is commonly modified to produce more meaningful messages.
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' Parameter definitions are built once per instance and reused; InternalValidate
            ' checks the supplied values against them.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' UpdateParameters runs before validation so that the derived output schema is current
            ' when it is checked.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, Validate)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Any exception becomes one error message of severity 2, so the tool dialog shows the
            ' failure instead of crashing.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function


    ''' <summary>
    ''' Runs the computation in stages. It validates and resolves the inputs, expands the chosen
    ''' parameters, resolves the subwatershed layer and adds any missing fields. It then computes
    ''' the values and saves the data path. Each failure adds an error and returns before the next
    ''' stage.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim sError As String
        sError = ""
        Dim pSpatialReference As ISpatialReference = Nothing
        Try

            ' Checked here rather than in IsLicensed: a missing Spatial Analyst license fills
            ' sError and ends the run with that error.
            RasterHelper.CheckSpatialAnalystLicense(sError)
            If Not sError = "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            Dim bCancel As Boolean

            Dim responseValidateMessage As IGPMessages
            ' Validates without updating values. Execute relies on m_parameters and m_gpUtilities
            ' from earlier ParameterInfo and Validate calls.
            responseValidateMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If responseValidateMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bCancel = True

            ' Repeats the ParameterInfo lookup, because the map or configuration may have changed
            ' since the dialog was built.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' InternalValidate gives one message per parameter in parameter order, so the stored
            ' index picks the message for the input features.
            If responseValidateMessage.GetMessage(m_subWatershedIndex).IsError Then

                Dim paramValue As IGPParameter
                Dim pNameGP As IGPValue
                paramValue = paramvalues.Element(m_subWatershedIndex)
                pNameGP = m_gpUtilities.UnpackGPValue(paramValue)

                Dim sNodeName As String
                Dim pInApLayer As ApLayer = Nothing

                pInApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sNodeName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apUnknown, ApLayer.ApHas.apUnknown, Nothing)
                ' Replaces an invalid input with the layer found from the configuration and writes
                ' it back into the parameter value, but the run is still cancelled.
                pNameGP = ApConfigGP.GPValueFromApLayer(sNodeName, pInApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNameGP, paramValue)


                bCancel = True

            End If
            ' A generic error is added only when validation failed on a parameter other than the
            ' input features; those get their own message below.
            If bCancel AndAlso Not responseValidateMessage.GetMessage(m_subWatershedIndex).IsError Then message.AddError(2, "Input parameters not defined properly.")

            If responseValidateMessage.GetMessage(m_subWatershedIndex).IsError Then
                message.AddError(2, "in_subwatershed_features not defined properly.")
                bCancel = True
            End If
            ' Nothing below runs once any of the checks above has flagged the inputs.
            If bCancel = True Then Exit Sub

            ' Values are read by the indices recorded in ParameterInfo: features at 0, parameter
            ' list at 1, data path at 2, prefix at 3.
            Dim paramValue1 As IGPParameter
            Dim pNameGP1 As IGPValue
            paramValue1 = paramvalues.Element(m_subWatershedIndex)
            pNameGP1 = m_gpUtilities.UnpackGPValue(paramValue1)

            Dim paramValue2 As IGPParameter
            Dim pNameGP2 As IGPValue
            paramValue2 = paramvalues.Element(m_DatapathIndex)
            pNameGP2 = m_gpUtilities.UnpackGPValue(paramValue2)

            Dim paramValue4 As IGPParameter
            Dim pNameGP4 As IGPValue
            paramValue4 = paramvalues.Element(m_paramsIndex)
            pNameGP4 = m_gpUtilities.UnpackGPValue(paramValue4)

            Dim paramValue5 As IGPParameter
            Dim pNameGP5 As IGPValue
            paramValue5 = paramvalues.Element(m_paramprefixIndex)
            pNameGP5 = m_gpUtilities.UnpackGPValue(paramValue5)

            Dim sdatapath As String
            Dim sparams As String
            ' sdatapath and sparams stay unset when their parameter text is empty.
            If Not pNameGP2.GetAsText() = "" Then sdatapath = pNameGP2.GetAsText()
            If Not pNameGP4.GetAsText() = "" Then sparams = pNameGP4.GetAsText()

            If Not pNameGP4.GetAsText() = "" Then sparams = pNameGP4.GetAsText()

            ' The prefix defaults to an empty string, so with no prefix the configured field names
            ' are used as they are.
            Dim sparamprefix As String = ""
            If Not pNameGP5.GetAsText() = "" Then
                sparamprefix = pNameGP5.GetAsText()
            End If

            Dim apParams As ApFields
            Dim oXmlNode As XmlNode
            ' Loads the same WshParams field definitions that ParameterInfo used to build the
            ' domain, so every selectable name can be found here.
            oXmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
            If Not oXmlNode Is Nothing Then
                apParams = m_apProgMgr.GetApFields(oXmlNode)
            End If
            Dim sDependsOn As String
            Dim gp As GeoProcessor = New GeoProcessorClass

            Dim pTempApFields As ApFields = New ApFields
            Dim prefixed As New Collections.Hashtable
            ' The multi-value text is split on semicolons (character 59). For example,
            ' "AREA;SLOPE" gives the entries AREA and SLOPE.
            For Each vSParam As String In sparams.Split(Chr(59))
                Dim pParam As ApField = apParams.GetApFieldByTagName(vSParam)
                ' An entry is matched by tag name first and then by field name, so either form of
                ' identifier selects the parameter.
                If pParam Is Nothing Then pParam = apParams.GetApFieldByName(vSParam)
                If Not pParam Is Nothing Then
                    ' The same prefixed table is passed to every PrefixFieldOnce call in this
                    ' method, so its state carries across the selected, related and nested related
                    ' fields.
                    AHComputePointParameters.PrefixFieldOnce(pParam, sparamprefix, prefixed)
                    pTempApFields.Add(pParam, pParam.TagName)
                Else
                    ' Unmatched entries produce a warning and are skipped rather than stopping the
                    ' run.
                    message.AddWarning("Parameter " & vSParam & " is not configured and will not be computed.")
                End If

            Next

            ' Collects the related parameters that each selected parameter depends on, going two
            ' levels deep through RelatedParams layers.
            Dim pTempApFields2 As ApFields = New ApFields
            For Each pApField1 As ApField In pTempApFields.Values
                If Not pApField1.ApLayers Is Nothing Then
                    If Not pApField1.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                        Dim pRelatedLayer As ApLayer = pApField1.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not pRelatedLayer Is Nothing Then
                            For Each pRelatedApField As ApField In pRelatedLayer.Fields.Values
                                ' A related field is looked up again in the full configured list
                                ' by tag name. Related entries that are not configured themselves
                                ' are ignored.
                                Dim pTemp As ApField = apParams.GetApFieldByTagName(pRelatedApField.TagName)

                                If Not pTemp Is Nothing Then
                                    If Not pTemp.ApLayers Is Nothing Then
                                        Dim pRelatedLayer1 As ApLayer = pTemp.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If Not pRelatedLayer1 Is Nothing Then
                                            For Each pRelatedApField1 As ApField In pRelatedLayer1.Fields.Values
                                                Dim pTemp1 As ApField = apParams.GetApFieldByTagName(pRelatedApField1.TagName)
                                                If Not pTemp1 Is Nothing Then
                                                    ' Second-level related fields are marked Required
                                                    ' and added before their parent. A field marked
                                                    ' Required that is missing from the feature class is
                                                    ' later passed to AllFieldsOk.
                                                    pTemp1.Required = True
                                                    AHComputePointParameters.PrefixFieldOnce(pTemp1, sparamprefix, prefixed)
                                                    pTempApFields2.Add(pTemp1, pTemp1.TagName)
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' The first-level related field is likewise marked Required,
                                    ' prefixed and added after its own dependencies.
                                    pTemp.Required = True
                                    AHComputePointParameters.PrefixFieldOnce(pTemp, sparamprefix, prefixed)
                                    pTempApFields2.Add(pTemp, pTemp.TagName)
                                End If
                            Next
                        End If
                    End If
                End If

            Next

            ' Selected parameters are added after their related ones, so in the combined list the
            ' dependencies come before the parameters that need them.
            For Each pApField1 As ApField In pTempApFields.Values
                pTempApFields2.Add(pApField1, pApField1.TagName)
            Next

            Dim pTable As ITable = Nothing
            Dim pQuery As IQueryFilter = Nothing
            ' Gets the table behind the input features; it is used below to find fields when no
            ' alternative fields are added.
            m_gpUtilities.DecodeTableView(pNameGP1, pTable, pQuery)
            Dim pMap As IMap = Nothing
            Dim pApp As IApplication = Nothing
            ' The map and application come from the program manager bound to the map, if there is
            ' one. Without a map no lookup table can be read, and lookup-based fields add no
            ' output fields.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                pApp = ApConfigGP.ApProgMgrInMap.pApp
            End If

            ' Expands each field into the output fields it actually produces. A field with
            ' DerivedParams is replaced by those derived fields, a lookup-driven field by one
            ' field per lookup row, and any other field is kept as it is.
            Dim pTempApFields1 As ApFields = New ApFields
            For Each pApField1 As ApField In pTempApFields2.Values
                Dim bProceed As Boolean = False
                If Not pApField1 Is Nothing Then
                    If Not pApField1.ApLayers Is Nothing Then
                        If Not pApField1.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            Dim pFields1 As ApFields = pApField1.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not pFields1 Is Nothing Then
                                For Each pApField2 As ApField In pFields1.Values
                                    If Not pApField2 Is Nothing Then
                                        ' Derived fields are prefixed by direct concatenation:
                                        ' with prefix "P_", the derived field SLOPE becomes
                                        ' P_SLOPE.
                                        pApField2.Name = sparamprefix & pApField2.Name
                                        pTempApFields1.Add(pApField2, pApField2.TagName)
                                        bProceed = True
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' The lookup route is tried only when the DerivedParams route added nothing.
                    If bProceed = False Then
                        Dim sTable As String = ""
                        Dim pCustOp As dCollection = pApField1.GetAdditionalParams("", ";", "=", False)
                        ' When pCustOp is Nothing, sTable stays "", so the lookup branch is
                        ' skipped.
                        If Not pCustOp Is Nothing Then sTable = "" & pCustOp.GetValueString("LOOKUPTABLE", "")

                        If Not sTable = "" Then
                            If Not pApField1.ApLayers Is Nothing Then
                                ' The LOOKUPTABLE value names the ApLayer tag that describes the
                                ' lookup table. Once that layer is found, bProceed is set and the
                                ' parent field itself is not added as an output field.
                                Dim pLayer As ApLayer = pApField1.ApLayers.GetApLayerByTagName(sTable)
                                If Not pLayer Is Nothing Then
                                    bProceed = True
                                    'ADD DERIVED FIELDS HERE
                                    Dim pValueField As ApField = pLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                    ' VALUEFIELD gives the column holding the codes. FIELDNAME,
                                    ' which is optional, gives the column holding each output
                                    ' field's name.
                                    Dim pnameField As ApField = pLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                    If Not pValueField Is Nothing Then
                                        Dim pLookupTable As ITable = Nothing
                                        If Not pMap Is Nothing Then
                                            ' The lookup table is found in the map by the layer's
                                            ' configured name and stored on the layer.
                                            pLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, pLayer.Name, esriDatasetType.esriDTAny, "")
                                            pLookupTable = pLayer.pTable
                                        End If
                                        If Not pLookupTable Is Nothing Then 'get values
                                            Dim nValueFieldIndex As Long
                                            Dim nNameFieldIndex As Long = -1

                                            nValueFieldIndex = pLookupTable.FindField(pValueField.Name)
                                            ' The name column index stays -1 when no FIELDNAME is
                                            ' configured, which makes names fall back to the
                                            ' value.
                                            If Not pnameField Is Nothing Then nNameFieldIndex = pLookupTable.FindField(pnameField.Name)
                                            If nValueFieldIndex > -1 Then

                                                Dim pCursor As ICursor = Nothing
                                                ' Reads every row of the lookup table without a
                                                ' filter; each row may give one output field.
                                                pCursor = pLookupTable.Search(Nothing, False)

                                                Dim pRow As IRow
                                                pRow = pCursor.NextRow
                                                Dim pTempApFields3 As ApFields = New ApFields
                                                While Not pRow Is Nothing
                                                    Dim svalue, sname As String
                                                    ' Concatenating with an empty string turns the row
                                                    ' value into text.
                                                    svalue = "" & pRow.Value(nValueFieldIndex)
                                                    If nNameFieldIndex > -1 Then
                                                        sname = "" & pRow.Value(nNameFieldIndex)
                                                    Else
                                                        ' With no name column, a row whose value is 3 yields
                                                        ' the field name VALUE_3.
                                                        sname = "VALUE_" & svalue
                                                    End If

                                                    ' Rows whose name column is empty are skipped, so
                                                    ' they add no field.
                                                    If Not sname = "" Then
                                                        Dim pApField2 As ApField = New ApField
                                                        ' The new field takes its type, width, decimals and
                                                        ' null setting from the parent field and carries
                                                        ' both the row's name and the VALUE_-prefixed value.
                                                        ' These names are not given the prefix.
                                                        pApField2 = pTempApFields3.Create(sname, ApField.ApFieldMustExist.jointIfExists, pApField1.FieldType, sname, "VALUE_" & svalue, pApField1.FieldWidth, pApField1.Decimals, sname, pApField1.AllowNull)
                                                        pTempApFields3.Add(pApField2, pApField2.TagName)
                                                        pTempApFields1.Add(pApField2, pApField2.TagName)
                                                    End If

                                                    pRow = pCursor.NextRow
                                                End While
                                                ' The generated fields are attached to the parent as
                                                ' a DerivedParams layer. If the same ApField object
                                                ' is processed again, the DerivedParams branch above
                                                ' handles it instead of re-reading the table.
                                                If pTempApFields3.Count > 0 Then
                                                    Dim pNewApLayer As ApLayer = New ApLayer
                                                    pNewApLayer = pApField1.ApLayers.Create("DerivedParams", True)
                                                    pNewApLayer.Fields = pTempApFields3
                                                    pApField1.ApLayers.Add(pNewApLayer, pNewApLayer.TagName)
                                                End If

                                                If Not pCursor Is Nothing Then
                                                    ' Releases the COM cursor at once so it does not
                                                    ' keep the lookup table open.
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
                    ' Fields with neither derived fields nor a found lookup layer pass through
                    ' unchanged.
                    If bProceed = False Then pTempApFields1.Add(pApField1, pApField1.TagName)
                End If
            Next


            Dim pAlternateFields As Hashtable = New Hashtable
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pFields As ApFields
            ' Describes the layer the computation needs: HYDROID and DRAINID plus every expanded
            ' output field.
            pApLayer = pApLayers.Create("Subwatershed", True)
            pFields = pApLayer.Fields
            Dim pField As ApField
            ' HYDROID and DRAINID are created with stricter existence flags than the computed
            ' fields.
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.jointAll)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApField.ApFieldMustExist.jointInt)
            pFields.Add(pField, pField.TagName)
            For Each pApField1 As ApField In pTempApFields1.Values
                ' Computed fields are marked jointIfExists, so resolving the layer does not fail
                ' just because they are not present yet; missing ones are added further down.
                pApField1.MustExist = ApField.ApFieldMustExist.jointIfExists
                pFields.Add(pApField1, pApField1.TagName)
            Next

            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Maps the Subwatershed tag to the user's input value, so the layer resolves to the
            ' chosen features rather than to the configured default.
            pAlternateFields.Add(pApLayer.TagName, pNameGP1)

            Dim sOutputs As String
            ' The input value is cast to a dataset element to read its spatial reference, which
            ' the Finally block releases.
            pSpatialReference = CType(pNameGP1, IDEGeoDataset).SpatialReference
            ' Resolves the layers and their fields against the input. It reports a failure through
            ' sError and informational output through sOutputs, which is shown later as a warning.
            Dim pApLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pAlternateFields, sError, pSpatialReference, sOutputs, False)
            If Not sError = "" Then
                message.AddError(2, sError)
                Exit Sub
            End If
            ' Only the Subwatershed layer is needed from the result; it gives the feature layer
            ' that receives the fields.
            Dim pApLayer2 As ApLayer = pApLayers2.GetApLayerByTagName("Subwatershed")

            Dim pFLayer As IFeatureLayer = CType(pApLayer2.pLayer, IFeatureLayer)
            Dim pGDataset As IGeoDataset = CType(pFLayer, IGeoDataset)
            Dim pDataset As IDataset = CType(pFLayer.FeatureClass, IDataset)

            ' Gathers required fields, meaning the related parameters marked above, that the
            ' feature class does not yet have. The table is keyed by field name.
            Dim pAlterantiveFields1 As ApFields = New ApFields
            For Each pApField1 As ApField In pTempApFields1.Values
                If pApField1.Required = True Then
                    If pFLayer.FeatureClass.Fields.FindField(pApField1.Name) < 0 Then
                        pAlterantiveFields1.Add(pApField1, pApField1.Name)
                    End If
                End If
            Next

            If pAlterantiveFields1.Count > 0 Then
                ' Missing required fields go through AllFieldsOk, after which the layer and the
                ' table are read again so the field checks below see the updated schema.
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pApLayer2, pAlterantiveFields1, pDataset.Workspace, "")
                pFLayer = CType(pApLayer2.pLayer, IFeatureLayer)
                pTable = CType(pFLayer.FeatureClass, ITable)
            End If

            ' Any output field still missing from the table is added with the AddField_management
            ' tool.
            For Each pApField2 As ApField In pTempApFields1.Values
                If Not pApField2 Is Nothing Then
                    Dim i As Integer = pTable.FindField(pApField2.Name)
                    ' FindField returns a negative index when the field does not exist, and only
                    ' then is a field added.
                    If i < 0 Then
                        Dim vParams As IVariantArray
                        vParams = New ESRI.ArcGIS.esriSystem.VarArray
                        vParams.Add(pNameGP1.GetAsText())
                        vParams.Add(pApField2.Name)
                        ' The arguments follow AddField_management's order: table, name, type,
                        ' precision, scale, length, alias, nullable, required, domain. Numeric
                        ' types put width and decimals into precision and scale.
                        Select Case pApField2.FieldType
                            Case esriFieldType.esriFieldTypeDouble
                                vParams.Add("DOUBLE")
                                vParams.Add(pApField2.FieldWidth)
                                vParams.Add(pApField2.Decimals)
                                vParams.Add("")
                            ' For TEXT the width goes into the length slot, leaving precision and
                            ' scale empty.
                            Case esriFieldType.esriFieldTypeString
                                vParams.Add("TEXT")
                                vParams.Add("")
                                vParams.Add("")
                                vParams.Add(pApField2.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                vParams.Add("DATE")
                                vParams.Add("")
                                vParams.Add("")
                                vParams.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                vParams.Add("LONG")
                                vParams.Add(pApField2.FieldWidth)
                                vParams.Add("")
                                vParams.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                vParams.Add("SHORT")
                                vParams.Add(pApField2.FieldWidth)
                                vParams.Add("")
                                vParams.Add("")
                            ' Single-precision fields, like any type not listed, are added as
                            ' DOUBLE.
                            Case esriFieldType.esriFieldTypeSingle
                                vParams.Add("DOUBLE")
                                vParams.Add(pApField2.FieldWidth)
                                vParams.Add(pApField2.Decimals)
                                vParams.Add("")
                            Case Else
                                vParams.Add("DOUBLE")
                                vParams.Add(pApField2.FieldWidth)
                                vParams.Add(pApField2.Decimals)
                                vParams.Add("")
                        End Select
                        ' Alias and domain come from the field definition; every added field is
                        ' nullable, and the required argument is left empty.
                        vParams.Add(pApField2.AliasName)
                        vParams.Add("NULLABLE")
                        vParams.Add("")
                        vParams.Add(pApField2.DomainName)
                        Dim gpMsgs1 As IGeoProcessorResult
                        gpMsgs1 = CType(gp, IGeoProcessor).Execute("AddField_management", vParams, Nothing)
                        ' A severity of 2 or more marks an error from the tool; its messages are
                        ' reported and the run stops.
                        If gpMsgs1.MaxSeverity >= 2 Then
                            sError = ApConfigGP.ReturnGPMessages(gpMsgs1)
                            message.AddError(2, sError)
                            Exit Sub
                        End If
                    End If
                End If
            Next

            ' Errors from resolving the layers are reported right after they are resolved.
            If Not sError = "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            ' Layer-resolution output is shown as a warning, not an error, so the computation
            ' still continues.
            If Not sOutputs = "" Then
                message.AddWarning(sOutputs)
            End If

            message.AddMessage("Performing subwatershed parameters computation...")
            ' The combined list of selected and related parameters is passed in, not the expanded
            ' output list, together with the resolved layers, the data path and the map.
            ' sDependsOn and sError come back filled.
            ExtractParams.ComputeSubwatershedParameters(pApLayers2, pNameGP2.GetAsText(), m_configNodeName, "Compute Subwatershed Parameters", False, sDependsOn, sError, pTempApFields2, sdatapath, pMap, "", False, Nothing, message)
            ' Dependency notes from the computation are shown as warnings; any error is checked
            ' next.
            If Not sDependsOn = "" Then
                message.AddWarning(sDependsOn)
            End If

            If Not sError = "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            'Set params in config file
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", pNameGP2.GetAsText(), "")

        Catch ex As Exception
            ' Unexpected failures become one error containing the full exception text.
            message.AddError(2, ex.ToString)
        Finally
            ' The spatial reference COM object is released whether the run succeeded or not.
            If Not pSpatialReference Is Nothing Then
                Marshal.ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If


        End Try

    End Sub


    'This is the name object for the GP function. The fullname is typically the displayname along with the toolbox alias.
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' A new factory resolves the name object under the same name that the Name property
            ' returns.
            Dim aoHydroToolboxFact As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(aoHydroToolboxFact.GetFunctionName("ComputeSubwatershedParameters"), IName)
        End Get
    End Property

    'Used for model builder to return output GP values.
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    'HelpContext returns the context id in the help file.
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            ' The Long field is returned through the Integer property.
            Return m_helpContextID
        End Get
    End Property

    'The HelpFile is the name of the help file containing the HelpContext.
    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    'IsLicensed returns true or false if this function is available for the installed license.
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' Always reports licensed; the Spatial Analyst license is checked at the start of Execute.
        Return True
    End Function

    'The MetadataFile is the name of the file containing the tool metadata.
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the dialog to the geoprocessing framework's default.
            Return Nothing
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Validate calls this after InternalValidate; any exception here is only logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try

            If CType(Messages, IGPMessage).IsError = False Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the derived output schema from the current inputs each time values change. Validate
    ''' calls it only when values are being updated.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try

            Dim pParamVal As IGPParameter
            Dim pNameGP As IGPValue
            ' Replaces the stored definitions with the current values, so the next
            ' InternalValidate compares against them.
            m_parameters = paramvalues


            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pFields As ApFields
            ' Builds the same HYDROID and DRAINID layer description that Execute builds, so the
            ' output schema matches what Execute produces.
            pApLayer = pApLayers.Create("Subwatershed", True)
            pFields = pApLayer.Fields
            Dim pField As ApField
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.jointAll)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApField.ApFieldMustExist.jointInt)
            pFields.Add(pField, pField.TagName)

            Dim paramValue5 As IGPParameter = paramvalues.Element(m_paramprefixIndex)
            Dim pNameGP5 As IGPValue = m_gpUtilities.UnpackGPValue(paramValue5)

            Dim paramValue4 As IGPParameter = paramvalues.Element(m_paramsIndex)
            Dim pNameGP4 As IGPValue = m_gpUtilities.UnpackGPValue(paramValue4)

            ' Output fields are added only once at least one parameter is selected; otherwise the
            ' schema lists just HYDROID and DRAINID.
            If Not pNameGP4.GetAsText = "" Then

                ' Uses GetParamsToCompute, so the schema shows the expanded output fields,
                ' including lookup and derived ones, with the prefix applied.
                Dim pda As ApFields = GetParamsToCompute(pNameGP4.GetAsText(), pNameGP5.GetAsText())
                For Each pApField As ApField In pda.Values
                    pFields.Add(pApField, pApField.TagName)
                Next

            End If
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pParamVal = paramvalues.Element(m_subWatershedIndex)
            pNameGP = m_gpUtilities.UnpackGPValue(pParamVal)

            ' The output is updated only when input features are set; otherwise the derived
            ' parameter keeps its previous value.
            If Not pNameGP.IsEmpty Then

                Dim paramValue2 As IGPParameter = paramvalues.Element(m_outputFCIndex)

                pApLayer = pApLayers.GetApLayerByTagName("Subwatershed")
                ' Looks up the configured Subwatershed layer, which UpdateGPParameterWithFields
                ' uses alongside the schema description.
                Dim pApLayer2 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apUnknown, ApLayer.ApHas.apUnknown, Nothing)

                ' Copies the input's description into the output parameter first, and the fields
                ' are added on top of that copy.
                ApConfigGP.UpdateOutputDETableWithInput(pParamVal, paramValue2)

                ApConfigGP.UpdateGPParameterWithFields(paramValue2, pApLayer, pApLayer2)
                Dim pFNameGP As IGPValue
                pNameGP = m_gpUtilities.UnpackGPValue(pParamVal)
                pFNameGP = m_gpUtilities.UnpackGPValue(paramValue2)
                ' The input and output values are unpacked again after the calls above, so the
                ' environment settings apply to the updated output before it is packed back.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pNameGP, pFNameGP)
                m_gpUtilities.PackGPValue(pFNameGP, paramValue2)

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

#Region "outter functions"

    ''' <summary>
    ''' Expands a semicolon-separated parameter list into the output fields it produces, following
    ''' the same steps as Execute. It issues no warnings for unknown names and adds no fields to any
    ''' table.
    ''' </summary>
    Public Function GetParamsToCompute(ByVal params As String, ByVal paramprefix As String) As ApFields

        Dim apParams As ApFields
        Dim oXmlNode As XmlNode
        Dim pApFields As ApFields

        Try
            pApFields = New ApFields
            ' Reloads the WshParams field definitions through the program manager, so
            ' ParameterInfo or Execute must have set m_apProgMgr first.
            oXmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
            If Not oXmlNode Is Nothing Then
                apParams = m_apProgMgr.GetApFields(oXmlNode)
            End If
            Dim pTempApFields As ApFields = New ApFields
            Dim prefixed As New Collections.Hashtable
            ' For example, "AREA;SLOPE" is split into AREA and SLOPE; entries not configured are
            ' skipped without notice.
            For Each vSParam As String In params.Split(Chr(59))
                Dim pParam As ApField = apParams.GetApFieldByTagName(vSParam)
                If pParam Is Nothing Then pParam = apParams.GetApFieldByName(vSParam)
                If Not pParam Is Nothing Then
                    AHComputePointParameters.PrefixFieldOnce(pParam, paramprefix, prefixed)
                    pTempApFields.Add(pParam, pParam.TagName)
                End If
            Next
            ' Adds first- and second-level related parameters marked Required, ahead of the
            ' selected ones, as in Execute.
            Dim pTempApFields2 As ApFields = New ApFields
            For Each pApField1 As ApField In pTempApFields.Values
                If Not pApField1.ApLayers Is Nothing Then
                    If Not pApField1.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                        Dim pRelatedLayer As ApLayer = pApField1.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not pRelatedLayer Is Nothing Then
                            For Each pRelatedApField As ApField In pRelatedLayer.Fields.Values
                                Dim pTemp As ApField = apParams.GetApFieldByTagName(pRelatedApField.TagName)
                                If Not pTemp Is Nothing Then
                                    If Not pTemp.ApLayers Is Nothing Then
                                        Dim pRelatedLayer1 As ApLayer = pTemp.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If Not pRelatedLayer1 Is Nothing Then
                                            For Each pRelatedApField1 As ApField In pRelatedLayer1.Fields.Values
                                                Dim pTemp1 As ApField = apParams.GetApFieldByTagName(pRelatedApField1.TagName)
                                                If Not pTemp1 Is Nothing Then
                                                    pTemp1.Required = True
                                                    AHComputePointParameters.PrefixFieldOnce(pTemp1, paramprefix, prefixed)
                                                    pTempApFields2.Add(pTemp1, pTemp1.TagName)
                                                End If
                                            Next
                                        End If
                                    End If
                                    pTemp.Required = True
                                    AHComputePointParameters.PrefixFieldOnce(pTemp, paramprefix, prefixed)
                                    pTempApFields2.Add(pTemp, pTemp.TagName)
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' Selected parameters come after their dependencies, the same order Execute passes on
            ' to the computation.
            For Each pApField1 As ApField In pTempApFields.Values
                pTempApFields2.Add(pApField1, pApField1.TagName)
            Next

            Dim pMap As IMap = Nothing
            Dim pApp As IApplication = Nothing
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                pApp = ApConfigGP.ApProgMgrInMap.pApp
            End If

            ' A fresh collection receives only the expanded output fields.
            pApFields = New ApFields
            For Each pApField1 As ApField In pTempApFields2.Values
                Dim bProceed As Boolean = False
                If Not pApField1 Is Nothing Then
                    If Not pApField1.ApLayers Is Nothing Then
                        If Not pApField1.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            Dim pFields1 As ApFields = pApField1.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not pFields1 Is Nothing Then
                                For Each pApField2 As ApField In pFields1.Values
                                    If Not pApField2 Is Nothing Then
                                        ' Derived names get the prefix by concatenation, so with
                                        ' prefix "P_" the field SLOPE becomes P_SLOPE.
                                        pApField2.Name = paramprefix & pApField2.Name
                                        pApFields.Add(pApField2, pApField2.TagName)
                                        bProceed = True
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If bProceed = False Then
                        Dim sTable As String = ""
                        Dim pCustOp As dCollection = pApField1.GetAdditionalParams("", ";", "=", False)
                        If Not pCustOp Is Nothing Then sTable = "" & pCustOp.GetValueString("LOOKUPTABLE", "")

                        If Not sTable = "" Then
                            If Not pApField1.ApLayers Is Nothing Then
                                Dim pLayer As ApLayer = pApField1.ApLayers.GetApLayerByTagName(sTable)
                                If Not pLayer Is Nothing Then
                                    ' Finding the lookup layer is enough to drop the parent field.
                                    ' If the table cannot be read, because there is no map, no
                                    ' value column or no rows, no field is added for it.
                                    bProceed = True
                                    'ADD DERIVED FIELDS HERE
                                    Dim pValueField As ApField = pLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                    Dim pnameField As ApField = pLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                    If Not pValueField Is Nothing Then
                                        Dim pTable As ITable = Nothing
                                        If Not pMap Is Nothing Then
                                            pLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, pLayer.Name, esriDatasetType.esriDTAny, "")
                                            pTable = pLayer.pTable
                                        End If
                                        If Not pTable Is Nothing Then 'get values
                                            Dim nValueFieldIndex As Long
                                            Dim nNameFieldIndex As Long = -1

                                            nValueFieldIndex = pTable.FindField(pValueField.Name)
                                            If Not pnameField Is Nothing Then nNameFieldIndex = pTable.FindField(pnameField.Name)
                                            If nValueFieldIndex > -1 Then

                                                Dim pCursor As ICursor = Nothing
                                                pCursor = pTable.Search(Nothing, False)

                                                Dim pRow As IRow
                                                pRow = pCursor.NextRow
                                                Dim pTempApFields3 As ApFields = New ApFields
                                                While Not pRow Is Nothing
                                                    Dim svalue, sname As String
                                                    svalue = "" & pRow.Value(nValueFieldIndex)
                                                    If nNameFieldIndex > -1 Then
                                                        sname = "" & pRow.Value(nNameFieldIndex)
                                                    Else
                                                        ' Without a name column, a value of 12 produces the
                                                        ' field VALUE_12.
                                                        sname = "VALUE_" & svalue
                                                    End If

                                                    If Not sname = "" Then
                                                        Dim pApField2 As ApField = New ApField
                                                        ' Each row becomes a field that inherits type,
                                                        ' width, decimals and null setting from the parent
                                                        ' and is named from the row, without the prefix.
                                                        pApField2 = pTempApFields3.Create(sname, ApField.ApFieldMustExist.jointIfExists, pApField1.FieldType, sname, "VALUE_" & svalue, pApField1.FieldWidth, pApField1.Decimals, sname, pApField1.AllowNull)
                                                        pTempApFields3.Add(pApField2, pApField2.TagName)
                                                        pApFields.Add(pApField2, pApField2.TagName)
                                                    End If

                                                    pRow = pCursor.NextRow
                                                End While
                                                ' The generated fields are stored on the parent as a
                                                ' DerivedParams layer, which later passes over the
                                                ' same ApField object pick up directly.
                                                If pTempApFields3.Count > 0 Then
                                                    Dim pNewApLayer As ApLayer = New ApLayer
                                                    pNewApLayer = pApField1.ApLayers.Create("DerivedParams", True)
                                                    pNewApLayer.Fields = pTempApFields3
                                                    pApField1.ApLayers.Add(pNewApLayer, pNewApLayer.TagName)
                                                End If

                                                If Not pCursor Is Nothing Then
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
                    ' Fields that neither branch handled are returned as they are.
                    If bProceed = False Then pApFields.Add(pApField1, pApField1.TagName)
                End If
            Next

        Catch ex As Exception
        End Try

        ' Any exception is swallowed, and the fields collected up to that point are returned.
        Return pApFields

    End Function

#End Region

End Class
