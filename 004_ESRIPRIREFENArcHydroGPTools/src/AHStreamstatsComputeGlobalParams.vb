Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

Public Class AHStreamstatsComputeGlobalParams
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile, so renaming the file means changing only this value.
    ''' </summary>
    Private m_metaDataFile As String = "StreamstatsGlobalParameters_archydro.xml" 'xml file that is located in the same location as the dll.
    ''' <summary>
    ''' Returned through HelpContext, which is declared as Integer, so the Long value is narrowed on
    ''' return.
    ''' </summary>
    Private m_helpContextID As Long = 60060504
    ''' <summary>
    ''' Created in ParameterInfo when still Nothing. Validate, UpdateParameters and Execute use it
    ''' without a null check, so ParameterInfo must run before any of them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Used as the reference definitions for InternalValidate. Validate fills it from ParameterInfo
    ''' on its first call, and each UpdateParameters call replaces it with the live parameter
    ''' values.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    '**********************************************************
    Public Const ClassId As String = "e6aa3bea-ff5b-49cc-a363-b00bb689b308"
    Public Const InterfaceId As String = "c051c3f8-a734-4ed5-90e7-dfba0431a6fa"
    Public Const EventsId As String = "b89ec644-9881-4663-8c40-b99aba5ede75"

    '**********************************************************
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the map holding the progress manager. It is set only when
    ''' GetProgMgrInMap finds a manager; otherwise it keeps its earlier value, which starts as
    ''' Nothing, and is passed as such to the layer lookups.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Either the manager attached to the current map or a new one loaded from ArcHydroTools.xml in
    ''' the application path. ParameterInfo and Execute each resolve it again on every call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Fallback node name that is copied into the shared ApHydro.ApConfig.ConfigNodeName whenever
    ''' that value is empty. It is set by LoadXml when no manager is attached to the map.
    ''' </summary>
    Private m_configNodeName As String               '' part of the configuration
    ''' <summary>
    ''' Each of these index fields holds the position ParameterInfo gave one parameter: 0 global
    ''' watershed, 1 global watershed point, 2 input parameters, 3 output XML, 4 output HTML report,
    ''' 5 XML configuration, 6 target location, 7 session ID, 8 derived output. They read 0 until
    ''' ParameterInfo has run.
    ''' </summary>
    Private m_xmlconfigfileIndex As Integer
    Private m_GlobalWatershedIndex As Integer
    Private m_globalwatershedpointIndex As Integer
    Private m_paramsIndex As Integer
    Private m_outputFCIndex As Integer
    Private m_derivedfcsIndex As Integer
    ''' <summary>
    ''' VB string comparison treats Nothing as equal to "", so until a configuration file is chosen
    ''' this value counts as empty, both in the test in ParameterInfo and in the change check in
    ''' UpdateParameters.
    ''' </summary>
    Private m_xmlconfilePathPrevious As String       ' keep track of change in xml configuration file
    Private m_derivedoutputIndex As Integer
    Private m_targetlocationIndex As Integer
    Private m_outParamsXMLfileIndex As Integer
    Private m_outParamsHTMfileIndex As Integer
    Private m_sessionIDIndex As Integer
    Private m_storelocalwshrasterIndex As Integer
    ''' <summary>
    ''' Does nothing; all setup happens in ParameterInfo when it is first read.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' FullName asks the function factory for this same string, so the two must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamstatsGlobalParameters"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Global Parameters"
        End Get
    End Property
    ''' <summary>
    ''' Builds the tool's nine parameters in a fixed order and stores each position in its index
    ''' field, so any change to the order of the Add calls must be matched in those assignments. As
    ''' a side effect it resolves the progress manager and may reset the shared configuration node.
    ''' When an exception is caught it is logged, and the Get ends without a Return, which yields
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' retrieve the ArcHydro Tool and the map name
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' When no manager is attached to the current map, a standalone one is loaded from
                ' ArcHydroTools.xml next to the application and its default node name is kept.
                ' Otherwise the map element name is read so that it can be passed to the layer
                ' lookups below.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                ' Because of the Or, the shared node is overwritten whenever UpdateParameters has
                ' not yet seen a configuration file, even when the shared node is already set.
                If ApHydro.ApConfig.ConfigNodeName = "" Or m_xmlconfilePathPrevious = "" Then 'default the configNodeName to m_configNodeName if it is empty
                    ApHydro.ApConfig.ConfigNodeName = m_configNodeName
                End If

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim GlobalWatershedParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim DrainPointParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' Input Global Watershed Feature
                Dim pApLayer As ApLayer
                Dim aplayername As String
                ' Looks up the layer configured under the GlobalWatershed tag; the ApLayer
                ' returned here supplies the default value of the required input parameter.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", aplayername, True, ApLayer.ApLayerType.Feature, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                GlobalWatershedParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_globalwatershed_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(GlobalWatershedParam)
                ' Execute and UpdateParameters read paramvalues.Element at this position, so it
                ' must equal the number of parameters added before this one.
                m_GlobalWatershedIndex = 0

                ' Same lookup for the GlobalWatershedPoint tag. The GlobalWatershedParam variable
                ' is reused for the second input, which is placed at position 1.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", aplayername, True, ApLayer.ApLayerType.Feature, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                GlobalWatershedParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_globalwatershedpoint_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(GlobalWatershedParam)
                m_globalwatershedpointIndex = 1

                ' select the given parameter and output fields
                Dim mvector_param As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim meterTypeExist As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim stringType As IGPDataType = New ESRI.ArcGIS.Geodatabase.GPStringTypeClass
                Dim multiValueTypeExist As IGPMultiValue = New ESRI.ArcGIS.Geodatabase.GPMultiValueClass
                multiValueTypeExist.MemberDataType = stringType
                Dim codedValueDomainExist As IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass
                Dim codedValueDerivedDomainExist As IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass
                ' Reads the ApFields under the WshParams function of the current shared node. If
                ' the node is missing, apFieldsExist stays Nothing and the parameter list is
                ' offered with an empty domain.
                Dim apfieldsNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "WshParams", "ApFields[@TagName='ApFields']")
                Dim apFieldsExist As ApFramework.ApFields
                If apfieldsNode IsNot Nothing Then apFieldsExist = m_apProgMgr.GetApFields(apfieldsNode)
                Dim pHtbl_Derived_Fields As New Hashtable
                Dim aField As ApField

                If apFieldsExist IsNot Nothing Then
                    ' Each configured field name becomes one selectable code, with the name used
                    ' both as the value and as the label.
                    For Each aField In apFieldsExist.Values
                        codedValueDomainExist.AddStringCode(aField.Name, aField.Name)
                        Dim aLayers As ApFramework.ApLayers = aField.ApLayers
                        If aLayers IsNot Nothing Then
                            For Each aLayer As ApLayer In aLayers.Values
                                If Trim(UCase(aLayer.TagName)) <> Trim(UCase("RelatedParams")) And _
                                    Trim(UCase(aLayer.TagName)) <> Trim(UCase("DerivedParams")) Then
                                    If (Not aLayer.ForInput) AndAlso ApConfigBasic.HashtableGetString(pHtbl_Derived_Fields, aLayer.TagName, "") = "" Then
                                        ApConfigBasic.HashtableAddValue(pHtbl_Derived_Fields, aLayer.TagName, aLayer.TagName, False)
                                        codedValueDerivedDomainExist.AddStringCode(aLayer.TagName, aLayer.Name)
                                    End If
                                End If
                            Next
                        End If

                    Next
                End If

                ' Add and populate the given field parameter
                Dim multiValueType As IGPMultiValueType = New ESRI.ArcGIS.Geodatabase.GPMultiValueTypeClass
                ' A multivalue of strings lets several fields be picked at once. The starting
                ' value is an empty multivalue, so the list opens with nothing checked.
                multiValueType.MemberDataType = stringType
                mvector_param.Name = "input_parameters"
                mvector_param.DisplayName = "Input Parameters"
                mvector_param.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                mvector_param.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                mvector_param.Domain = codedValueDomainExist
                mvector_param.DataType = multiValueType
                mvector_param.Value = multiValueTypeExist
                ' Set the control clsid so that a multi-valued listbox appears for the tool dialog
                Dim controlClsid As ESRI.ArcGIS.esriSystem.IUID = New ESRI.ArcGIS.esriSystem.UIDClass
                controlClsid.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                mvector_param.ControlCLSID = controlClsid
                parameters.Add(mvector_param)
                ' UpdateParameters later replaces this parameter's domain and filters its value
                ' whenever the configuration file changes.
                m_paramsIndex = 2

                ' Output Params XML File
                Dim paramsxml_pFileDom As ESRI.ArcGIS.Geodatabase.IGPFileDomain = New ESRI.ArcGIS.Geodatabase.GPFileDomainClass
                ' The same .xml file domain is reused below for the optional configuration file
                ' input.
                paramsxml_pFileDom.AddType("xml")
                ' Both report outputs are required, so validation flags the tool until paths for
                ' the XML file and the HTML file are both given.
                meterTypeExist = ApConfigGP.GetGPParameterFile(paramsxml_pFileDom, "", "out_paramsxml", "Output Parameters XML File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(meterTypeExist)
                m_outParamsXMLfileIndex = 3

                Dim paramshtm_pFileDom As ESRI.ArcGIS.Geodatabase.IGPFileDomain = New ESRI.ArcGIS.Geodatabase.GPFileDomainClass
                paramshtm_pFileDom.AddType("htm")
                meterTypeExist = ApConfigGP.GetGPParameterFile(paramshtm_pFileDom, "", "out_paramshtm", "Output Parameters Report File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(meterTypeExist)
                m_outParamsHTMfileIndex = 4

                ' xml configuration file
                meterTypeExist = ApConfigGP.GetGPParameterFile(paramsxml_pFileDom, "", "in_xmlconfig", "Input XML Configuration File", _
                                                        ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                        ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                ' Optional. When it is empty, Execute and UpdateParameters keep whatever
                ' configuration node is already set.
                parameters.Add(meterTypeExist)
                m_xmlconfigfileIndex = 5

                ''Target vector feature location
                Dim targetvectorlocation_pWSDom As ESRI.ArcGIS.Geoprocessing.IGPWorkspaceDomain = New ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomainClass
                ' The domain accepts only local or remote database workspaces. Execute creates the
                ' workspace itself when the entered path does not open and ends in .mdb or .gdb.
                targetvectorlocation_pWSDom.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace)
                targetvectorlocation_pWSDom.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace)

                meterTypeExist = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                meterTypeExist.Name = "out_vectorlocation"
                meterTypeExist.DisplayName = "Target Vector Location Workspace"
                meterTypeExist.DataType = New DEWorkspaceTypeClass
                ' Starts as an empty output workspace value; an empty target location is still
                ' passed on to the computation as an empty string.
                meterTypeExist.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceTypeClass, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                meterTypeExist.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                meterTypeExist.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                meterTypeExist.Domain = targetvectorlocation_pWSDom
                parameters.Add(meterTypeExist)
                m_targetlocationIndex = 6

                ' Optional. When it is blank, Execute builds an ID from the current time.
                meterTypeExist = ApConfigGP.GetGPParameterString("", "in_sessionID", "Session ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(meterTypeExist)
                m_sessionIDIndex = 7

                Dim outputfeatureclass As IGPParameterEdit3
                ' Output data that will be a derived output
                outputfeatureclass = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_globalwatershed_features", "Output Global Watershed FeatureClass") '- Derived Dataset in a geodatabase
                parameters.Add(outputfeatureclass)
                ' Derived output: its fields, workspace and spatial reference are set by
                ' UpdateParameters from the chosen watershed input instead of being entered by the
                ' user.
                m_outputFCIndex = 8

                Return parameters

            Catch ex As Exception
                ' Errors are only logged here; the caller then receives Nothing instead of a
                ' parameter array.
                ApConfig.Write2Log(ex.ToString, False, , True)
            Finally
                ' Runs whether the build succeeded or failed, forcing a collection and waiting for
                ' finalizers so that released wrappers let go of the COM objects created above.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
    ''' <summary>
    ''' The first call fills m_parameters from ParameterInfo. When updateValues is True,
    ''' UpdateParameters then replaces m_parameters with the live values before InternalValidate
    ''' checks them. Any exception is logged and returned as one error message instead of being
    ''' raised to the caller.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' InternalValidate checks the values against the parameter definitions, such as types,
            ' domains and required flags, and the resulting messages pass through UpdateMessages
            ' before they are returned.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, , True)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function
    ''' <summary>
    ''' Every failure is reported through message followed by an early exit, and any exception is
    ''' turned into a single error that carries the full exception text. pSpatialRef is declared
    ''' outside the Try so that the Finally block can release it whichever way the method ends.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Try
            Dim pHTbl_Params As New Hashtable
            Dim sMsg As String
            'check spatial analyst license
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' Validates without updating values. An overall error severity sets hasChange, which
            ' here only means that a second validation is needed; the flag is reused further down
            ' as the abort flag.
            Dim errorMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' check if GlobalWatershed is an error condition
            Dim hasChange As Boolean = False
            If errorMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then hasChange = True
            ' Same resolution as in ParameterInfo: use the manager attached to the map if there is
            ' one, otherwise load one from ArcHydroTools.xml.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' If the watershed input failed validation, the layer configured under the
            ' GlobalWatershed tag is packed into paramvalues in its place, so a missing or stale
            ' input falls back to the configured layer before the parameters are checked again.
            If errorMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                ' get the global watershed feature layer
                Dim pGWPGPPAram As IGPParameter = paramvalues.Element(m_GlobalWatershedIndex)
                Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGWPGPPAram)
                Dim pApLayer As ApLayer
                Dim aplayername As String
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", aplayername, True, ApLayer.ApLayerType.Feature, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                Dim pNewGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(aplayername, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewGPValue, pGWPGPPAram)
                hasChange = True
            End If
            If hasChange Then errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            hasChange = False
            ' If the input still fails after the substitution, the run stops with a fixed error
            ' that names the parameter.
            If errorMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                hasChange = True
            End If
            If hasChange Then
                Exit Sub
            End If

            ' From here on every input is read at the positions stored by ParameterInfo.
            Dim pGWGPPAram As IGPParameter = paramvalues.Element(m_GlobalWatershedIndex)
            Dim pGWGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGWGPPAram)

            Dim pDrainPGPPAram As IGPParameter = paramvalues.Element(m_globalwatershedpointIndex)
            Dim pDrainPGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pDrainPGPPAram)

            Dim pOutParamsGPPAram As IGPParameter = paramvalues.Element(m_outParamsXMLfileIndex)
            Dim pOutParamsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutParamsGPPAram)
            ' The output paths are stored in pHTbl_Params only later, and only when the
            ' computation returns a result XML string.
            Dim sOutParamsXMLfile As String = pOutParamsGPValue.GetAsText

            Dim pOutParamsHTMGPPAram As IGPParameter = paramvalues.Element(m_outParamsHTMfileIndex)
            Dim pOutParamsHTMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutParamsHTMGPPAram)
            Dim sOutParamsHTMfile As String = pOutParamsHTMGPValue.GetAsText

            ' input parameters
            Dim pInputParamsPGPPAram As IGPParameter = paramvalues.Element(m_paramsIndex)
            Dim pInputParamsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInputParamsPGPPAram)

            Dim pXMLConfigPGPPAram As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim pXMLConfigGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pXMLConfigPGPPAram)

            ' is the plug-in data model is chosen
            Dim projectedProjectionName As String
            ' A supplied configuration file reinitialises the shared configuration and switches
            ' ApHydro.ApConfig.ConfigNodeName to the node read from that file; the fallback below
            ' applies only if that node comes back empty.
            If Not pXMLConfigGPValue.IsEmpty AndAlso pXMLConfigGPValue.GetAsText <> "" Then
                Dim sConfigFile As String = pXMLConfigGPValue.GetAsText
                ApHydro.ApConfig.initConfig(sConfigFile, False, "Ap", 0, "")
                projectedProjectionName = ApConfigWork.GetConfigNodeName(sConfigFile)
                ApHydro.ApConfig.ConfigNodeName = projectedProjectionName
            End If

            If ApHydro.ApConfig.ConfigNodeName = "" Then 'default the configNodeName to m_configNodeName if it is empty
                ApHydro.ApConfig.ConfigNodeName = m_configNodeName
            End If


            Dim bSelectedFieldFeaturesOnly As Boolean = False

            ' retrieve input parameters
            Dim strInParams As String
            If pInputParamsGPValue.GetAsText <> "" Then
                strInParams = pInputParamsGPValue.GetAsText
            End If

            ' Reads the field definitions under WshParams of whichever node is now current, so a
            ' configuration file given at run time decides which selections are recognised.
            Dim apfieldsNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "WshParams", "ApFields[@TagName='ApFields']")
            Dim apFieldsExist As ApFields
            If apfieldsNode IsNot Nothing Then apFieldsExist = m_apProgMgr.GetApFields(apfieldsNode)

            Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' collect the selected parameter fields
            Dim selectedApFields As New ApFields
            ' The multivalue arrives as field names separated by ";". Example: "A;B" gives two entries,
            ' and entries not defined in WshParams are dropped.
            Dim sSelectedParams() As String = strInParams.Split(";")
            ' Each entry is looked up by field Name, the text shown in the list, but it is stored
            ' in selectedApFields under its TagName.
            For iParam As Integer = 0 To sSelectedParams.Length - 1
                Dim sParamTag As String = sSelectedParams(iParam)
                Dim selField As ApField = apFieldsExist.GetApFieldByName(sParamTag)
                If selField IsNot Nothing Then
                    selectedApFields.Add(selField, selField.TagName)
                End If
            Next

            ' add the related parameters ahead of the selected ones
            Dim allApFields As New ApFields
            ' Related fields are followed two levels deep: each selected field's RelatedParams,
            ' and then each related field's own RelatedParams, with sub-related fields added
            ' before their parent. Every field reached this way is marked Required, which puts it
            ' into the missing-field check further down. Example: A relates to B and B relates to
            ' C, so selecting A gives the order C, B, A.
            For Each selField As ApField In selectedApFields.Values
                If selField.ApLayers IsNot Nothing AndAlso selField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing Then
                    Dim relatedLayer As ApLayer = selField.ApLayers.GetApLayerByTagName("RelatedParams")
                    If relatedLayer IsNot Nothing Then
                        For Each relField As ApField In relatedLayer.Fields.Values
                            Dim relApField As ApField = apFieldsExist.GetApFieldByTagName(relField.TagName)
                            If relApField IsNot Nothing Then
                                If relApField.ApLayers IsNot Nothing Then
                                    Dim subRelatedLayer As ApLayer = relApField.ApLayers.GetApLayerByTagName("RelatedParams")
                                    If subRelatedLayer IsNot Nothing Then
                                        For Each subRelField As ApField In subRelatedLayer.Fields.Values
                                            Dim subApField As ApField = apFieldsExist.GetApFieldByTagName(subRelField.TagName)
                                            If subApField IsNot Nothing Then
                                                subApField.Required = True
                                                allApFields.Add(subApField, subApField.TagName)
                                            End If
                                        Next
                                    End If
                                End If
                                relApField.Required = True
                                allApFields.Add(relApField, relApField.TagName)
                            End If
                        Next
                    End If
                End If
            Next
            ' Selected fields are appended after all related ones, so in allApFields related
            ' fields always come before the fields that pulled them in.
            For Each selField As ApField In selectedApFields.Values
                allApFields.Add(selField, selField.TagName)
            Next

            ' weighted fields of the global parameters
            Dim weightApFields As New ApFields
            ' A selected field may name a WeightedField in its Parameter entry under
            ' GlobalPointDelineation/GlobalParameter. That field is added once, and only if it is
            ' not selected itself and is defined under WshParams. Example: parameter A has
            ' WeightedField W and W is not selected, so W is computed as an extra field; if W is
            ' also selected, nothing is added.
            Dim globalParamNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GlobalParameter")
            If globalParamNode IsNot Nothing Then
                For Each selField As ApField In selectedApFields.Values
                    Dim paramNode As XmlNode = m_apProgMgr.XMLMgr.GetChildNodeByName(globalParamNode, "Parameter[@TagName='" & selField.TagName & "']", True)
                    If paramNode IsNot Nothing Then
                        Dim weightNode As XmlNode = paramNode.Attributes.GetNamedItem("WeightedField")
                        If weightNode IsNot Nothing Then
                            Dim sWeightedField As String = weightNode.InnerXml
                            If selectedApFields.GetApFieldByName(sWeightedField) Is Nothing AndAlso weightApFields.GetApFieldByName(sWeightedField) Is Nothing Then
                                Dim weightApField As ApField = apFieldsExist.GetApFieldByName(sWeightedField)
                                If weightApField IsNot Nothing Then
                                    weightApFields.Add(weightApField, weightApField.TagName)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' Weighting fields are handed to the computation under WeightParams and are also
            ' appended to the fields to compute below.
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "WeightParams", weightApFields, True)

            Dim pTable As ITable
            Dim pQfilter As IQueryFilter
            ' DecodeTableView fills pTable and pQfilter from the watershed input; pTable is later
            ' used to test which fields already exist.
            m_gpUtilities.DecodeTableView(pGWGPValue, pTable, pQfilter)
            Dim pMap As IMap = Nothing
            ' pMap is known only when a manager is attached to a map, and lookup tables are opened
            ' only through that map.
            If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                Dim pApp As ESRI.ArcGIS.Framework.IApplication = ApConfigGP.ApProgMgrInMap.pApp
            End If

            ' expand the derived parameters
            Dim computeApFields As New ApFields
            Dim sLookupTable As String
            Dim pLookupTable As ITable = Nothing
            ' A field that has derived fields is replaced by them: first from a configured
            ' DerivedParams layer, otherwise from a lookup table named by LOOKUPTABLE in its
            ' additional parameters. A field with neither is computed as itself.
            For Each allField As ApField In allApFields.Values
                Dim bDerived As Boolean = False
                If allField IsNot Nothing Then
                    Dim derivedFields As ApFields
                    If allField.ApLayers IsNot Nothing AndAlso allField.ApLayers.GetApLayerByTagName("DerivedParams") IsNot Nothing Then
                        derivedFields = allField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                        If derivedFields IsNot Nothing Then
                            For Each derivedField As ApField In derivedFields.Values
                                If derivedField IsNot Nothing Then
                                    computeApFields.Add(derivedField, derivedField.TagName)
                                    bDerived = True
                                End If
                            Next
                        End If
                    End If
                    If Not bDerived Then
                        sLookupTable = ""
                        ' The additional parameters are read with ";" and "=" passed as
                        ' separators; LOOKUPTABLE names a sub-layer tag of this field, and the
                        ' Name of that sub-layer is the table to open.
                        Dim hl_pParams As ApFramework.dCollection = allField.GetAdditionalParams("", ";", "=", False)
                        If hl_pParams IsNot Nothing Then
                            ' Prefixing "" turns a Nothing result into an empty string, so the
                            ' test below compares strings only.
                            sLookupTable = "" & hl_pParams.GetValueString("LOOKUPTABLE", "")
                        End If
                        If sLookupTable <> "" AndAlso allField.ApLayers IsNot Nothing Then
                            Dim lookupLayer As ApLayer = allField.ApLayers.GetApLayerByTagName(sLookupTable)
                            If lookupLayer IsNot Nothing Then
                                ' bDerived is set as soon as the lookup layer is found, so the
                                ' parent field itself is not added to computeApFields, even when
                                ' the table cannot be opened or has no VALUEFIELD.
                                bDerived = True
                                Dim valueApField As ApField = lookupLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                Dim nameApField As ApField = lookupLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                If valueApField IsNot Nothing Then
                                    If pMap IsNot Nothing Then
                                        ' The table is opened from the map by the lookup layer's
                                        ' Name and kept on the layer's pTable.
                                        lookupLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, lookupLayer.Name, esriDatasetType.esriDTAny, "")
                                        pLookupTable = lookupLayer.pTable
                                    End If
                                    If pLookupTable IsNot Nothing Then
                                        Dim lValueIdx As Long = pLookupTable.FindField(valueApField.Name)
                                        Dim lNameIdx As Long = -1
                                        If nameApField IsNot Nothing Then
                                            lNameIdx = pLookupTable.FindField(nameApField.Name)
                                        End If
                                        If lValueIdx > -1 Then
                                            ' A Nothing filter returns every row, and each row
                                            ' becomes one derived field. The name comes from the
                                            ' FIELDNAME column when one is configured, otherwise
                                            ' it is VALUE_ followed by the value, and rows whose
                                            ' name comes out empty are skipped. Example: value 3
                                            ' with no FIELDNAME column gives VALUE_3.
                                            Dim pCursor As ICursor = pLookupTable.Search(Nothing, False)
                                            Dim pRow As IRow = pCursor.NextRow
                                            derivedFields = New ApFields
                                            Do While pRow IsNot Nothing
                                                Dim sValue As String = "" & pRow.Value(CInt(lValueIdx))
                                                Dim sFieldName As String
                                                If lNameIdx > -1 Then
                                                    sFieldName = "" & pRow.Value(CInt(lNameIdx))
                                                Else
                                                    sFieldName = "VALUE_" & sValue
                                                End If
                                                If sFieldName <> "" Then
                                                    Dim newApField As ApField = New ApField
                                                    ' The new field takes the parent's field type,
                                                    ' width, decimals and nullability, so every
                                                    ' generated field shares one column definition.
                                                    newApField = derivedFields.Create(sFieldName, ApField.ApFieldMustExist.Create, allField.FieldType, sFieldName, "VALUE_" & sValue, allField.FieldWidth, allField.Decimals, sFieldName, allField.AllowNull)
                                                    derivedFields.Add(newApField, newApField.TagName)
                                                    computeApFields.Add(newApField, newApField.TagName)
                                                End If
                                                pRow = pCursor.NextRow
                                            Loop
                                            ' Attaching the generated fields as a DerivedParams
                                            ' layer makes the parent look like a field with
                                            ' configured derived parameters.
                                            If derivedFields.Count > 0 Then
                                                Dim derivedLayer As ApLayer = New ApLayer
                                                derivedLayer = allField.ApLayers.Create("DerivedParams", True)
                                                derivedLayer.Fields = derivedFields
                                                allField.ApLayers.Add(derivedLayer, derivedLayer.TagName)
                                            End If
                                            If pCursor IsNot Nothing Then
                                                ' The cursor is a COM object; releasing it here
                                                ' frees it without waiting for garbage collection.
                                                Marshal.ReleaseComObject(pCursor)
                                                pCursor = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Not bDerived Then
                        computeApFields.Add(allField, allField.TagName)
                    End If
                End If
            Next
            ' Weighting fields come last, after all the expanded fields.
            For Each weightField As ApField In weightApFields.Values
                computeApFields.Add(weightField, weightField.TagName)
            Next

            ' define the input layers
            Dim pHtbl_GPValues As New Hashtable
            ' pApLayers describes the expected schema of the two inputs: HYDROID is required on
            ' both and the other listed fields only as needed. pHtbl_GPValues maps each layer tag
            ' to the value chosen in the dialog so that the layers can be resolved against those
            ' values.
            Dim pApLayers As New ApFramework.ApLayers
            Dim pGWApLayer As ApLayer = pApLayers.Create("GlobalWatershed", True)
            Dim pFieldsDef As ApFields = pGWApLayer.Fields
            Dim pApField As ApField = pFieldsDef.Create("HYDROID", ApField.ApFieldMustExist.Required)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("DRAINID", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("GLOBALWSHD", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("RELATEDOIDS", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            For Each computeField As ApField In computeApFields.Values
                If computeField IsNot Nothing Then
                    ' Setting MustExist to Create on each compute field marks it to be created
                    ' when it is missing while the layers are resolved.
                    computeField.MustExist = ApField.ApFieldMustExist.Create
                    pFieldsDef.Add(computeField, computeField.TagName)
                End If
            Next
            pApLayers.Add(pGWApLayer, pGWApLayer.TagName)
            pHtbl_GPValues.Add(pGWApLayer.TagName, pGWGPValue)

            pGWApLayer = pApLayers.Create("GlobalWatershedPoint", True)
            pFieldsDef = pGWApLayer.Fields
            pApField = pFieldsDef.Create("HYDROID", ApField.ApFieldMustExist.Required)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("DRAINID", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("REACHCODE", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApField = pFieldsDef.Create("Measure", ApField.ApFieldMustExist.AsNeeded)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApLayers.Add(pGWApLayer, pGWApLayer.TagName)
            pHtbl_GPValues.Add(pGWApLayer.TagName, pDrainPGPValue)

            ' The watershed input's spatial reference is used for layer resolution and is released
            ' in the Finally block.
            pSpatialRef = CType(pGWGPValue, IDEGeoDataset).SpatialReference
            Dim sWarning As String
            ' A non-empty sMsg is a hard failure that stops the run; sWarning is passed on as a
            ' warning only.
            Dim pInputApLayers As ApFramework.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ApHydro.ApConfig.ConfigNodeName, m_ahProjName, pApLayers, pHtbl_GPValues, sMsg, pSpatialRef, sWarning, False)
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If
            If sWarning <> "" Then
                message.AddWarning(sWarning)
            End If

            ' The resolved GlobalWatershed layer is the one that receives the computed values; its
            ' feature class and workspace are used for the field checks and additions below.
            Dim pOutApLayer As ApLayer = pInputApLayers.GetApLayerByTagName("GlobalWatershed")
            Dim pFeatureLayer As IFeatureLayer = CType(pOutApLayer.pLayer, IFeatureLayer)
            Dim pGeoDataset As IGeoDataset = CType(pFeatureLayer, IGeoDataset)
            Dim pDataset As IDataset = CType(pFeatureLayer.FeatureClass, IDataset)

            ' make sure the required fields exist
            Dim missingApFields As New ApFields
            ' Only fields flagged Required are checked here, such as the related fields marked
            ' above. Missing ones go to AllFieldsOk, after which the layer and pTable are read
            ' again from pOutApLayer so that the next loop sees the updated table.
            For Each computeField As ApField In computeApFields.Values
                If computeField.Required AndAlso pFeatureLayer.FeatureClass.Fields.FindField(computeField.Name) < 0 Then
                    missingApFields.Add(computeField, computeField.Name)
                End If
            Next
            If missingApFields.Count > 0 Then
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pOutApLayer, missingApFields, pDataset.Workspace, "")
                pFeatureLayer = CType(pOutApLayer.pLayer, IFeatureLayer)
                pTable = CType(pFeatureLayer.FeatureClass, ITable)
            End If

            ' add the parameter fields that are not in the output
            For Each computeField As ApField In computeApFields.Values
                ' Each compute field still absent from pTable is added with the
                ' AddField_management tool on the watershed input path. The arguments follow that
                ' tool's order: table, name, type, precision, scale, length, alias, nullable,
                ' required and domain.
                If computeField IsNot Nothing AndAlso pTable.FindField(computeField.Name) < 0 Then
                    Dim pVarArray As IVariantArray = New VarArrayClass
                    pVarArray.Add(pGWGPValue.GetAsText)
                    pVarArray.Add(computeField.Name)
                    ' Type mapping: Double, Single and any other type become DOUBLE with width as
                    ' precision and decimals as scale; Integer becomes LONG and SmallInteger
                    ' SHORT, with width as precision; String becomes TEXT with width as length;
                    ' Date takes no size.
                    Select Case computeField.FieldType
                        Case esriFieldType.esriFieldTypeDouble
                            pVarArray.Add("DOUBLE")
                            pVarArray.Add(computeField.FieldWidth)
                            pVarArray.Add(computeField.Decimals)
                            pVarArray.Add("")
                        Case esriFieldType.esriFieldTypeString
                            pVarArray.Add("TEXT")
                            pVarArray.Add("")
                            pVarArray.Add("")
                            pVarArray.Add(computeField.FieldWidth)
                        Case esriFieldType.esriFieldTypeDate
                            pVarArray.Add("DATE")
                            pVarArray.Add("")
                            pVarArray.Add("")
                            pVarArray.Add("")
                        Case esriFieldType.esriFieldTypeInteger
                            pVarArray.Add("LONG")
                            pVarArray.Add(computeField.FieldWidth)
                            pVarArray.Add("")
                            pVarArray.Add("")
                        Case esriFieldType.esriFieldTypeSmallInteger
                            pVarArray.Add("SHORT")
                            pVarArray.Add(computeField.FieldWidth)
                            pVarArray.Add("")
                            pVarArray.Add("")
                        Case esriFieldType.esriFieldTypeSingle
                            pVarArray.Add("DOUBLE")
                            pVarArray.Add(computeField.FieldWidth)
                            pVarArray.Add(computeField.Decimals)
                            pVarArray.Add("")
                        Case Else
                            pVarArray.Add("DOUBLE")
                            pVarArray.Add(computeField.FieldWidth)
                            pVarArray.Add(computeField.Decimals)
                            pVarArray.Add("")
                    End Select
                    pVarArray.Add(computeField.AliasName)
                    pVarArray.Add("NULLABLE")
                    pVarArray.Add("")
                    pVarArray.Add(computeField.DomainName)
                    Dim pResult As IGeoProcessorResult = pGeoProcessor.Execute("AddField_management", pVarArray, Nothing)
                    ' Severity 2 is the error level, so an error from AddField stops the run with
                    ' that tool's messages; earlier fields added in this loop stay on the table.
                    If pResult.MaxSeverity >= 2 Then
                        sMsg = ApConfigGP.ReturnGPMessages(pResult)
                        message.AddError(2, sMsg)
                        Exit Sub
                    End If
                End If
            Next

            ' data paths
            Dim sDataPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "DataPath")
            ' DataPath is mandatory. GlobalDataPath must open as a feature workspace because the
            ' cataloging unit polygons are read from it below.
            If sDataPath = "" Then
                message.AddError(2, "Datapath for configuration node " & ApHydro.ApConfig.ConfigNodeName & " is not set under node ApFunction(GlobalPointDelineation)\DataPath.")
                Exit Sub
            End If
            Dim sGlobalDataPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GlobalDataPath")
            Dim pGlobalWorkspace As IWorkspace = CType(ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sGlobalDataPath), IWorkspace)
            If pGlobalWorkspace Is Nothing Then
                message.AddError(2, "GlobalDataPath " & sGlobalDataPath & " is not a valid workspace.")
                Exit Sub
            End If
            Dim sRasterPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "RASTERDATAPATH")
            If sRasterPath <> "" Then
                ' A trailing backslash is added when missing, for example rasters becomes
                ' rasters\. The path is kept only if the directory exists; otherwise the run
                ' continues with a warning.
                sRasterPath = IIf(Right(sRasterPath, 1) = "\", sRasterPath, sRasterPath & "\")
                If ApConfigBasic.DirExist(sRasterPath, False) Then
                    ApConfigBasic.HashtableAddValue(pHTbl_Params, "RASTERDATAPATH", sRasterPath, True)
                Else
                    message.AddWarning("RASTERDATAPATH " & sRasterPath & " does not exist.")
                End If
            End If
            Dim sVectorPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "VECTORDATAPATH")
            If sVectorPath <> "" Then
                ' The vector path is kept only if it opens as a feature workspace; otherwise the
                ' run continues with a warning.
                If ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(sVectorPath) IsNot Nothing Then
                    ApConfigBasic.HashtableAddValue(pHTbl_Params, "VECTORDATAPATH", sVectorPath, True)
                Else
                    message.AddWarning("VECTORDATAPATH " & sVectorPath & " does not exist.")
                End If
            End If

            ' cataloging unit polygon layer
            pGWApLayer = pApLayers.Create("CUPolygon", True)
            pFieldsDef = pGWApLayer.Fields
            pApField = pFieldsDef.Create("NAME", ApField.ApFieldMustExist.Required)
            pFieldsDef.Add(pApField, pApField.TagName)
            pApLayers.Add(pGWApLayer, pGWApLayer.TagName)
            Dim pConfigNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
            Dim pGlobalApLayers As ApFramework.ApLayers
            If pConfigNode IsNot Nothing Then
                pGlobalApLayers = ApConfigWork.apProgMgr.GetApLayers(pConfigNode, "TagName")
            End If
            Dim pCUFeatureClass As IFeatureClass
            ' The layer passed to the computation comes from the GlobalLayers configuration, with
            ' HUCPoly tried first and CUPolygon as fallback. It is opened from the global
            ' workspace and wrapped in a new feature layer. When GlobalLayers is not configured,
            ' no cataloging unit layer is added and the run continues.
            If pGlobalApLayers IsNot Nothing Then
                Dim pCUApLayer As ApLayer = pGlobalApLayers.GetApLayerByTagName("HUCPoly")
                If pCUApLayer Is Nothing Then
                    pCUApLayer = pGlobalApLayers.GetApLayerByTagName("CUPolygon")
                End If
                If pCUApLayer IsNot Nothing Then
                    pCUFeatureClass = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(CType(pGlobalWorkspace, IFeatureWorkspace), Trim(pCUApLayer.Name))
                End If
                If pCUFeatureClass Is Nothing Then
                    message.AddError(2, "Cannot find the Cataloging Unit Polygon layer.")
                    Exit Sub
                End If
                Dim pCUFeatureLayer As IFeatureLayer = New FeatureLayerClass
                pCUFeatureLayer.FeatureClass = pCUFeatureClass
                pCUApLayer.pLayer = CType(pCUFeatureLayer, ILayer)
                pInputApLayers.Add(pCUApLayer, pCUApLayer.TagName)
            End If

            ' zonal raster
            pConfigNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            ' When DataLayers holds any layers, the FlowDirGrid entry is added to the inputs under
            ' the key zonalraster rather than under its own tag.
            If pConfigNode IsNot Nothing Then
                Dim pDataApLayers As ApFramework.ApLayers = ApConfigWork.apProgMgr.GetApLayers(pConfigNode, "TagName")
                Dim iCount As Integer = pDataApLayers.Count
                If iCount > 0 Then
                    Dim pFlowDirGridApLayer As ApLayer = pDataApLayers.GetApLayerByTagName("FlowDirGrid")
                    pInputApLayers.Add(pFlowDirGridApLayer, "zonalraster")
                End If
            End If

            ' The WshParams field definitions are read once more here to build the display and
            ' report tables.
            pConfigNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']")

            Dim strUIDesc As String
            Dim iDesc As Integer

            ' USEDESC chooses each parameter's label: 1, a value that is not a number, or a failed
            ' read selects the field description, and any other number selects the alias. Example:
            ' USEDESC=0 gives alias names.
            Try
                strUIDesc = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "USEDESC", "", "")
                If IsNumeric(strUIDesc) Then
                    iDesc = CInt(strUIDesc)
                Else
                    iDesc = 1
                End If
            Catch ex As Exception
                iDesc = 1
            End Try
            Dim pHtbl_Local_Params As New Hashtable
            Dim pHtbl_ParamFields As New Hashtable
            Dim pHtbl_ReportParams As New Hashtable
            Dim sParamField As String

            Dim sParams As String
            Try
                sParams = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "ParamsDisplayOrder")
            Catch ex As Exception
                sParams = ""
            End Try
            ' ParamsDisplayOrder is a comma-separated list that is stored unchanged as one string.
            If sParams <> "" Then
                Dim sAParams As String() = sParams.Split(",")
                If Not sAParams Is Nothing AndAlso sAParams.Length > 0 Then ApConfigBasic.HashtableAddValue(pHTbl_Params, "ParamsDisplayOrder", sParams, True)
            End If

            ' collect the parameters to display and report
            If Not pConfigNode Is Nothing Then
                Dim pApFields As ApFields = ApConfigWork.apProgMgr.GetApFields(pConfigNode)

                Dim hasParam As Boolean
                ' Every configured field is displayed unless DISPLAYPARAM is 0 or FALSE, ignoring
                ' case. Displayed fields go to PARAMFIELDS with their label, those the user
                ' selected go to REPORTPARAMS, and those with GLOBAL set to 0 or FALSE go to
                ' LOCALPARAMS. Fields pulled in only as related or weighting fields are not
                ' reported. Example: a selected field with GLOBAL=0 lands in all three tables.
                For Each stField As ApField In pApFields.Values
                    hasParam = True
                    Dim hl_pParams As ApFramework.dCollection = stField.GetAdditionalParams("", ";", "=", False)
                    If Not hl_pParams Is Nothing Then
                        sParamField = Trim(UCase(hl_pParams.GetValueString("DISPLAYPARAM", "")))
                        If sParamField = "0" Or sParamField = "FALSE" Then hasParam = False
                    End If

                    If hasParam Then
                        ApConfigBasic.HashtableAddValue(pHtbl_ParamFields, stField.TagName, IIf(iDesc = 1, stField.Desc, stField.AliasName), True)
                        If selectedApFields.GetApFieldByTagName(stField.TagName) IsNot Nothing Then
                            ApConfigBasic.HashtableAddValue(pHtbl_ReportParams, stField.TagName, stField.TagName, True)
                        End If

                        If Not hl_pParams Is Nothing Then
                            sParamField = hl_pParams.GetValueString("GLOBAL", "")
                            If Trim(sParamField) = "0" Or Trim(UCase(sParamField)) = "FALSE" Then
                                ApConfigBasic.HashtableAddValue(pHtbl_Local_Params, stField.TagName, stField.TagName, True)
                            End If
                        End If
                    End If
                Next
            End If
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "REPORTPARAMS", pHtbl_ReportParams, True)
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "PARAMFIELDS", pHtbl_ParamFields, True)
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "LOCALPARAMS", pHtbl_Local_Params, True)

            Dim ptlocationPGPPAram As IGPParameter = paramvalues.Element(m_targetlocationIndex)
            Dim ptlocationPGPValue As IGPValue = m_gpUtilities.UnpackGPValue(ptlocationPGPPAram)
            Dim psTargetLocation As String = ptlocationPGPValue.GetAsText

            ' An empty target location skips creation but is still stored. If the path does not
            ' open as a vector workspace and ends in .mdb or .gdb, the last segment is split off
            ' and created in its parent folder. Example: out\target.gdb creates target.gdb inside
            ' out.
            If psTargetLocation <> "" Then
                Dim spath() As String = psTargetLocation.Split("\")
                Dim gpath As String = psTargetLocation
                If (m_apProgMgr.pUtils.OpenVectorWorkSpace(psTargetLocation, 0)) Is Nothing AndAlso (psTargetLocation.ToLower.EndsWith(".mdb") Or psTargetLocation.ToLower.EndsWith(".gdb")) Then 'create the database
                    Dim mdbname As String = spath(spath.Length - 1)
                    gpath = gpath.Substring(0, gpath.Length - spath(spath.Length - 1).Length - 1)
                    If ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, mdbname, gpath, "", Nothing) Is Nothing Then
                        message.AddError(2, "Could not create target vector location " & psTargetLocation)
                        Exit Sub
                    End If
                    'Else is a shapefile folder.  Not need to create it
                End If
            End If
            ApConfigBasic.HashtableAddValue(pHTbl_Params, ApConfigWork.K_TargetLocation, psTargetLocation, True)

            ' session ID
            Dim psessionPGPPAram As IGPParameter = paramvalues.Element(m_sessionIDIndex)
            Dim psessionGPValue As IGPValue = m_gpUtilities.UnpackGPValue(psessionPGPPAram)
            Dim psSessionID As String = Trim(psessionGPValue.GetAsText)
            ' Without a session ID, the ID is AH followed by the current time as yyyyMMddHHmmss,
            ' 14 digits. A supplied ID that starts with a digit gets a prefix, so 123 becomes
            ' Tmp_123.
            If psSessionID = "" Then
                psSessionID = "AH" & Now().ToString("yyyyMMddHHmmss")
            Else 'check only when sessionID is provided by TASC
                If IsNumeric(Left(psSessionID, 1)) Then psSessionID = "Tmp_" + psSessionID 'If session ID starts with a number, add Tmp_ to prefix to make it valid. This is done only from Tasc tool
            End If
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "SessionTimeStamp", psSessionID, False)


            If bSelectedFieldFeaturesOnly Then ApConfigBasic.HashtableAddValue(pHTbl_Params, "SAVEWSHGR", "1", False)

            '' add geographic list
            Dim ht_LATLONGDList As New Hashtable
            Dim laLLTypes() As String = Nothing
            ' GeographicDatumList is ";"-separated, and its entries are added as keys with empty
            ' values, working from last to first. Example: "A;B" adds B and then A.
            Dim sllDefine As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "GeographicDatumList")
            If sllDefine <> "" Then
                laLLTypes = sllDefine.Split(";")
                If laLLTypes.Length > 0 Then
                    For i As Integer = 0 To laLLTypes.Length - 1
                        ApConfigBasic.HashtableAddValue(ht_LATLONGDList, laLLTypes(laLLTypes.Length - 1 - i), "", False)
                    Next
                End If
            End If

            ApConfigBasic.HashtableAddValue(pHTbl_Params, "LATLONGTYPE", ht_LATLONGDList, True)

            'read the global parameter 
            Dim trimArea As String
            ' GeoTransformationArea is passed through unchanged, even when it is empty.
            trimArea = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea")
            ApConfigBasic.HashtableAddValue(pHTbl_Params, "GeoTransformationArea", trimArea, True)

            message.AddMessage("Performing global parameters computation...")
            Dim sResultXMLtring As String

            ' All settings travel in pHTbl_Params. Results are read back from that same table
            ' afterwards: RESULTXMLSTRING triggers the report and RETURNMSG is appended to any
            ' message.
            WshpTools.ExtractParams.ComputeGlobalParameters(pInputApLayers, sDataPath, ApHydro.ApConfig.ConfigNodeName, "Compute Global Parameters", False, sResultXMLtring, sMsg, allApFields, "", Nothing, "", False, pHTbl_Params, message, Nothing)
            ' Any text returned in sResultXMLtring is shown as a warning, not as an error.
            If sResultXMLtring <> "" Then message.AddWarning(sResultXMLtring)

            ' The HTML report is built only when a result XML string is present. Both output paths
            ' are added to the same table that the page builder reads.
            If Not pHTbl_Params Is Nothing AndAlso ApConfigBasic.HashtableGetString(pHTbl_Params, "RESULTXMLSTRING", "") <> "" Then
                ApConfigBasic.HashtableAddValue(pHTbl_Params, "OUTPUTPARAMSXMLFILE", sOutParamsXMLfile, True)
                ApConfigBasic.HashtableAddValue(pHTbl_Params, "OUTPUTPARAMSHTMFILE", sOutParamsHTMfile, True)
                ' create the HTML document
                ApHydro.ArcHydroOp.MakeHTMLResultPageForParameters(pHTbl_Params) ' do the report for either globalparameters or child parameters

            End If

            ' sMsg and RETURNMSG are joined without a separator, and any resulting text marks the
            ' run as failed even after the report has been written.
            If Not pHTbl_Params Is Nothing Then
                If sMsg = "" Then
                    sMsg = ApConfigBasic.HashtableGetString(pHTbl_Params, "RETURNMSG", "")
                Else
                    sMsg = sMsg & ApConfigBasic.HashtableGetString(pHTbl_Params, "RETURNMSG", "")
                End If

            End If
            If sMsg <> "" Then
                message.AddError(2, sMsg)
            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, becomes a single error.
            message.AddError(2, ex.ToString)
        Finally
            ' release the spatial reference
            If Not pSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try


    End Sub
    ''' <summary>
    ''' The function factory is asked for the same name string that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim aoFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(aoFactory.GetFunctionName("StreamstatsGlobalParameters"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' The tool always reports itself as licensed; the Spatial Analyst license is checked in
    ''' Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        Return True

    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing leaves the standard geoprocessing dialog in use.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property
    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub
    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function
    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property
    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property
    Public Function IsLicensed1() As Boolean

    End Function
    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property
    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property
    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    ''' <summary>
    ''' The messages from InternalValidate are passed back unchanged; only an exception raised here
    ''' is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, , True)
        End Try

    End Sub
    ''' <summary>
    ''' Called from Validate when values may be updated. It adopts paramvalues as m_parameters and
    ''' rebuilds the input-parameter list only when the configuration path differs from the last one
    ''' seen. Once a watershed input is set, it derives the output's fields, workspace and spatial
    ''' reference from that input. Exceptions are logged and swallowed, so Validate still goes on to
    ''' InternalValidate.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim pApLayers As ApFramework.ApLayers
        Dim pApField As ApFramework.ApField
        Try

            ' From this point InternalValidate in Validate and Execute compares against these live
            ' values.
            m_parameters = paramvalues
            Dim configXMLFile As String = ""
            ' if the configuration changed, update the ApUIDefine accordingly
            Dim pXMLConfigGPPAram As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim pXMLConfigGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pXMLConfigGPPAram)

            If Not pXMLConfigGPValue.IsEmpty AndAlso pXMLConfigGPValue.GetAsText <> "" Then
                configXMLFile = pXMLConfigGPValue.GetAsText
            End If
            ' Because the rebuild runs only on a change, repeated validation with the same file
            ' leaves the user's selection alone. Switching files resets the domain and keeps only
            ' selections that still exist, in configuration order. Example: "A;B" selected, and
            ' the new configuration defines only A and C, which leaves "A".
            If m_xmlconfilePathPrevious <> configXMLFile Then
                m_xmlconfilePathPrevious = configXMLFile ' update 
                ' start to change the configuration node in the form 
                ApHydro.ApConfig.initConfig(configXMLFile, False, "Ap", 0, "")
                Dim configNode As String = ApConfigWork.GetConfigNodeName(configXMLFile)
                ApHydro.ApConfig.ConfigNodeName = configNode

                ' Same fallback as in Execute, so a configuration file that yields no node name
                ' still leaves a usable node.
                If ApHydro.ApConfig.ConfigNodeName = "" Then 'default the configNodeName to m_configNodeName if it is empty
                    ApHydro.ApConfig.ConfigNodeName = m_configNodeName
                End If

                'get the parameter
                Dim InputParamsParam As IGPParameter3 = paramvalues.Element(m_paramsIndex)
                Dim pInputParamsGPParamEx As IGPParameterEdit3 = CType(InputParamsParam, IGPParameterEdit3)
                Dim pInputParamsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(InputParamsParam)
                Dim hsTbl As New Hashtable
                ' the currently selected parameters
                Dim smStreamValue As String = pInputParamsGPValue.GetAsText

                If smStreamValue <> "" Then
                    Dim sStreamValues() As String = smStreamValue.Split(";")
                    For i As Integer = 0 To sStreamValues.Length - 1
                        Dim sFieldName As String = sStreamValues(i)
                        ApConfigBasic.HashtableAddValue(hsTbl, sFieldName, sFieldName, False)
                    Next
                End If

                'any options that are in the shape files
                Dim codedValueDomainExist As IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass
                Dim codedValueDerivedDomainExist As IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass
                Dim apfieldsNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName, "WshParams", "ApFields[@TagName='ApFields']")
                Dim apFieldsExist As ApFramework.ApFields
                If apfieldsNode IsNot Nothing Then apFieldsExist = m_apProgMgr.GetApFields(apfieldsNode)

                Dim aField As ApField
                Dim strFieldDomain As String = ""

                Dim hstbls As New Hashtable
                If apFieldsExist IsNot Nothing Then
                    For Each aField In apFieldsExist.Values
                        codedValueDomainExist.AddStringCode(aField.Name, aField.Name)
                        If ApConfigBasic.HashtableGetString(hsTbl, aField.Name, "") <> "" Then
                            If strFieldDomain = "" Then
                                strFieldDomain = aField.Name
                            Else
                                strFieldDomain = strFieldDomain & ";" & aField.Name
                            End If
                        End If
                    Next
                End If
                pInputParamsGPParamEx.Domain = codedValueDomainExist
                ' The filtered selection is written back joined by ";", in the order of the
                ' configured fields, not in the order of the old selection.
                pInputParamsGPValue.SetAsText(strFieldDomain)
            End If

            ' prepare the field list for displayed streamstats global parameters

            pApLayers = New ApFramework.ApLayers
            ' The base schema matches the one Execute builds for the watershed layer, but without
            ' the compute fields.
            Dim pMainApLayer As ApLayer = pApLayers.Create("GlobalWatershed", True)
            With pMainApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.AsNeeded)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.AsNeeded)
                .Add(pApField, pApField.TagName)
                pApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.AsNeeded)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pMainApLayer, pMainApLayer.TagName)

            ' check if the global watershed input is set
            Dim pGWCUGPPAram As IGPParameter = paramvalues.Element(m_GlobalWatershedIndex)
            Dim pGWCUGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGWCUGPPAram)
            ' This step runs only when a watershed input is chosen. The derived output then takes
            ' its fields from the configured layer and its spatial properties from the input and
            ' the environment, and is packed back into paramvalues.
            If Not pGWCUGPValue.IsEmpty Then
                Dim pWCUPAram As IGPParameter = paramvalues.Element(m_outputFCIndex)
                Dim pWCUGPParamEx As IGPParameterEdit3 = CType(pWCUPAram, IGPParameterEdit3)
                pMainApLayer = pApLayers.GetApLayerByTagName("GlobalWatershed")
                ' Passes m_configNodeName, the node found when the manager was loaded, rather than
                ' ApHydro.ApConfig.ConfigNodeName.
                Dim pWCUApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pMainApLayer.TagName, "", True, ApLayer.ApLayerType.Feature, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                ApConfigGP.UpdateGPParameterWithFields(pWCUGPParamEx, pMainApLayer, pWCUApLayer)
                ' change the output to the same workspace as the input
                ApConfigGP.UpdateOutputDETableWithInput(pGWCUGPPAram, pWCUPAram)
                pGWCUGPValue = m_gpUtilities.UnpackGPValue(pGWCUGPPAram)
                ' update the output with proper spatial reference information
                Dim pOutputValue As IGPValue = m_gpUtilities.UnpackGPValue(pWCUPAram)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGWCUGPValue, pOutputValue)
                m_gpUtilities.PackGPValue(pOutputValue, pWCUPAram)
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, , True)
        End Try
    End Sub
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

End Class
