' Defines a geoprocessing tool that computes global watershed parameters for a watershed feature
' class and its points, driven by an Arc Hydro XML configuration. ParameterInfo builds the nine
' tool parameters and records each one's array position in the index fields, which Validate,
' UpdateParameters and Execute then use to read values. Validate builds the definitions once, lets
' UpdateParameters copy the watershed input's fields and properties to the derived output, and
' runs the framework's internal validation. Execute expands the requested parameter tags into the
' full set of fields they depend on, adds missing fields to the watershed feature class, gathers
' configuration settings into one hashtable, passes it to ExtractParams.ComputeGlobalParameters,
' and hands the results and the two output paths to the report builder. A program manager tied to
' the open map is preferred throughout, with a manager loaded from ArcHydroTools.xml in the
' application folder as the fallback.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils

Imports System.Math
Imports System.IO
Imports System.Reflection
Imports System.EventArgs
Imports Microsoft.VisualBasic.Strings
Imports System.Xml

''' <summary>
''' Implements IGPFunction2, so the geoprocessing framework creates the instance and drives it
''' through ParameterInfo, Validate, UpdateParameters and Execute. Execute depends on m_gpUtilities
''' and the index fields, which only ParameterInfo sets, so ParameterInfo must have run on the same
''' instance first; Validate ensures this on its first call.
''' </summary>
Public Class AHStreamstatsComputeGlobalParamsServer
    Implements IGPFunction2
#Region "class member variables"
    Private m_metaDataFile As String = "StreamstatsGlobalParametersServer_archydro.xml"
    Private m_helpContextID As Long = 60060505
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute all call it without
    ''' a null check, so they rely on ParameterInfo having run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then overwritten by UpdateParameters
    ''' with the array it is given; Execute passes whatever it holds to InternalValidate as the
    ''' parameter definitions.
    ''' </summary>
    Private m_parameters As IArray

    Private m_geoProcessor As New Geoprocessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath; set only when no program manager is
    ''' found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Name of the map element, read from the map-bound program manager; when the fallback manager
    ''' is used it keeps its earlier value.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Looked up again at the start of both ParameterInfo and Execute, so each of them works with
    ''' the manager of the map that is open at that moment.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml for the fallback configuration; it is passed to GetApLayer and
    ''' serves as the default for the shared ApConfig.ConfigNodeName when that is empty.
    ''' </summary>
    Private m_configNodeName As String

    'Parameter index Constants, make this easy to inseart or delete parameter
    Private m_xmlconfigfileIndex As Integer
    ''' <summary>
    ''' The index fields read by Execute and UpdateParameters are set in ParameterInfo right after
    ''' each parameter is added, from 0 for the watershed input to 8 for the derived output; before
    ''' ParameterInfo runs they hold the Integer default 0.
    ''' </summary>
    Private m_GlobalWatershedIndex As Integer
    Private m_globalwatershedpointIndex As Integer
    Private m_paramsIndex As Integer
    Private m_outputFCIndex As Integer
    Private m_derivedfcsIndex As Integer
    Private m_xmlconfilePathPrevious As String
    Private m_derivedoutputIndex As Integer
    Private m_targetlocationIndex As Integer
    Private m_outParamsXMLfileIndex As Integer
    Private m_outParamsHTMfileIndex As Integer
    Private m_sessionIDIndex As Integer

    Private m_storelocalwshrasterIndex As Integer

    Public Const ClassId As String = "d5681775-a5e5-410b-817b-ac8393a8d06c"
    Public Const InterfaceId As String = "c76ea9d8-e27d-452b-9347-698cc3a660fd"
    Public Const EventsId As String = "a369f66e-a607-4298-8409-3700c8166ce4"

#End Region
    ''' <summary>
    ''' Nothing is set up here; utilities, program manager and parameter definitions are created on
    ''' demand in ParameterInfo.
    ''' </summary>
    Public Sub New()

    End Sub
#Region "ESRI Members"

    ''' <summary>
    ''' Must stay equal to the string FullName passes to GetFunctionName, since both identify this
    ''' tool to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamstatsGlobalParametersServer"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Global Parameters Server"
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the whole parameter array on every call, reloading the program manager and looking
    ''' up the configured GlobalWatershed and GlobalWatershedPoint layers to prefill the two inputs.
    ''' If anything throws, the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                'Initialize parameters if needed
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                'initialize mxd, for test purpose change mxd and reinitialize 
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                Dim pApLayer As ApLayer
                Dim gpParam As IGPParameterEdit3
                Dim outputParam As IGPParameterEdit3
                Dim parameters As IArray
                Dim msg As String
                'define the parameters
                If m_apProgMgr Is Nothing Then
                    ' Fallback: load the tool configuration from the application folder; LoadXml's
                    ' return value becomes the configuration node name used for the layer lookups
                    ' below.
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Map-bound case: the project name is read from the map document and passed to
                    ' every GetApLayer call that follows.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' The shared node name is taken from this instance when it is empty or when
                ' m_xmlconfilePathPrevious compares equal to "", which in VB also holds for a
                ' string that was never assigned.
                If ApHydro.ApConfig.ConfigNodeName("") = "" Or m_xmlconfilePathPrevious = "" Then
                    ApHydro.ApConfig.ConfigNodeName("") = m_configNodeName
                End If

                parameters = New ESRI.ArcGIS.esriSystem.Array
                gpParam = New GPParameter
                outputParam = New GPParameter

                'first parameter is the input dataframe
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", msg, True, ApLayer.ApLayerType.TopologicalLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNotDefined, ApLayer.ApHas.HasNotDefined, Nothing)
                ' The configured GlobalWatershed layer, if GetApLayer finds it, becomes the
                ' default value of this required input; msg receives any lookup message.
                gpParam = GetGPParameterFromApLayer("", pApLayer, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(gpParam)
                ' Each index is assigned the position its parameter was just added at; inserting
                ' or removing an Add means renumbering every later index, because Execute and
                ' UpdateParameters read values only through these fields.
                m_GlobalWatershedIndex = 0

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", msg, True, ApLayer.ApLayerType.TopologicalLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNotDefined, ApLayer.ApHas.HasNotDefined, Nothing)
                gpParam = GetGPParameterFromApLayer("", pApLayer, "in_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(gpParam)
                m_globalwatershedpointIndex = 1

                ' Free text holding semicolon-separated configuration tag names; Execute splits it
                ' on ";", so "TAG1;TAG2" asks for two parameters.
                gpParam = GetGPParameterString("", "input_parameters", "Input Parameters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(gpParam)
                m_paramsIndex = 2

                Dim fileDomain As IGPFileDomain = New GPFileDomain
                fileDomain.AddType("xml")
                ' Restricted to .xml by the file domain; Execute stores this path in the result
                ' hashtable as OUTPUTPARAMSXMLFILE for the report step.
                outputParam = GetGPParameterFile(fileDomain, "", "out_paramsxml", "Output Parameters XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(outputParam)
                m_outParamsXMLfileIndex = 3

                Dim fileDomain2 As IGPFileDomain = New GPFileDomain
                fileDomain2.AddType("htm")
                ' Restricted to .htm; stored as OUTPUTPARAMSHTMFILE alongside the XML path.
                outputParam = GetGPParameterFile(fileDomain2, "", "out_paramshtm", "Output Parameters Report File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(outputParam)
                m_outParamsHTMfileIndex = 4

                'target location
                Dim targetlocationdomain As IGPWorkspaceDomain = New GPWorkspaceDomain
                ' Applied to the target workspace parameter further down, limiting it to local and
                ' remote geodatabase workspaces.
                targetlocationdomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                targetlocationdomain.AddType(esriWorkspaceType.esriRemoteDatabaseWorkspace)
                ' Reuses fileDomain, so the optional configuration file is also limited to .xml
                ' files. When set, Execute loads it and switches the shared configuration node
                ' name to the one it contains.
                gpParam = GetGPParameterFile(fileDomain, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(gpParam)
                m_xmlconfigfileIndex = 5

                ' Built by hand so the workspace data type, an empty output value and the
                ' geodatabase domain can be set. Execute creates a .mdb or .gdb at this path when
                ' the value does not already open as a vector workspace.
                outputParam = New GPParameter
                outputParam.Name = "out_vectorlocation"
                outputParam.DisplayName = "Target Vector Location Workspace"
                outputParam.DataType = New DEWorkspaceType
                outputParam.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                outputParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                outputParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                outputParam.Domain = targetlocationdomain
                parameters.Add(outputParam)
                m_targetlocationIndex = 6

                ' Optional; Execute turns an empty value into "AH" plus a timestamp and prefixes
                ' "Tmp_" to a value that starts with a digit.
                gpParam = GetGPParameterString("", "in_sessionID", "Session ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(gpParam)
                m_sessionIDIndex = 7

                'Derived Output Polygon Feature Class
                outputParam = GetGPParameterDerivedFeatureTypeClass("out_globalwatershed_features", "Output Global Watershed FeatureClass")
                ' Derived output whose schema and value UpdateParameters copies from the watershed
                ' input once that input has a value.
                parameters.Add(outputParam)
                m_outputFCIndex = 8

                Return parameters
            Catch ex As Exception
                ' The exception is only logged; the property then returns Nothing to its caller.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers so the COM wrappers created above
                ' are finalized before control returns to the framework.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Ensures the parameter definitions exist, then lets UpdateParameters adjust values before the
    ''' internal validation sees them. An exception is logged and returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Built only once per instance; later calls keep whatever m_parameters holds, which
            ' UpdateParameters replaces with the incoming array.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            'First call UpdateParameters
            If updateValues Then
                ' Runs before InternalValidate so the derived output's fields and value are
                ' already in place when it is checked.
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Perform the default validation and update.
            Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' UpdateMessages sees the validation result last, just before it goes back to the
            ' framework.
            UpdateMessages(paramvalues, envMgr, Messages)
            Return Messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception still yields a message array, with the exception text as its single
            ' error.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try
    End Function

    ''' <summary>
    ''' Checks the Spatial Analyst license, validates and repairs the watershed input, builds the
    ''' field list from the requested tags, ensures those fields exist on the watershed feature
    ''' class, collects settings in hstb and calls ExtractParams.ComputeGlobalParameters. Most
    ''' failures are added to message and end the method with Return; unexpected exceptions are
    ''' caught and added as errors with their full text.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim msg As String
        Dim pMap As IMap
        Dim pApp As IApplication
        Dim pFields As ApFields
        Dim pField As ApField
        Dim pSpRef As ISpatialReference = Nothing
        Dim gpVal As IGPValue
        Dim gpVal_pt As IGPValue
        Dim gpParam As IGPParameter
        Dim gpParam_pt As IGPParameter
        Dim xmlconfigparam As IGPParameter
        Dim gpVal3 As IGPValue
        Dim strOutXMLF As String
        Dim outXMLFparam As IGPParameter
        Dim strOutHTMF As String
        Dim outHTMFparam As IGPParameter

        Dim reportErrString As String
        Dim retMsg As String
        Dim funFields As ApFields

        Dim xmlConfigFileValue As IGPValue

        Dim pTable_pt As ITable
        Dim pQFilter_pt As IQueryFilter

        Try
            ' Carries every setting into ComputeGlobalParameters and receives its results, such as
            ' RESULTXMLSTRING and RETURNMSG, back through the same table.
            Dim hstb As Hashtable = New Hashtable
            ' A non-empty msg means the license check failed; the tool stops before reading any
            ' data.
            RasterHelper.CheckSpatialAnalystLicense(msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If

            Dim returnMessages As IGPMessages
            ' Validation without updating values; only its error state is used below.
            returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hasError As Boolean
            If returnMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            ' Same program-manager lookup as in ParameterInfo, repeated here so the manager and
            ' project name reflect the map at execution time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' If the watershed parameter failed validation, it is refilled with the
            ' GlobalWatershed layer from the configuration, packed back into paramvalues, and
            ' validation is run a second time.
            If returnMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                gpParam = paramvalues.Element(m_GlobalWatershedIndex)
                m_gpUtilities.UnpackGPValue(gpParam)
                Dim pApLayer As ApLayer
                Dim layerMsg As String
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", layerMsg, True, ApLayer.ApLayerType.TopologicalLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNotDefined, ApLayer.ApHas.HasNotDefined, Nothing)
                gpVal = ApConfigGP.GPValueFromApLayer(layerMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpVal, gpParam)
                hasError = True
            End If
            If hasError Then
                returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Reset so that only the result of the second validation decides whether to stop.
            hasError = False

            ' Still invalid after the repair attempt: report and stop.
            If returnMessages.GetMessage(m_GlobalWatershedIndex).IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                hasError = True
            End If

            If hasError Then
                Return
            End If

            Dim gpVal2 As IGPValue
            ' gpVal2 is the watershed input; it is later decoded as a table, read as a geodataset
            ' for its spatial reference, and its text is the target of AddField.
            gpParam = paramvalues.Element(m_GlobalWatershedIndex)
            gpVal2 = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam_pt = paramvalues.Element(m_globalwatershedpointIndex)
            gpVal_pt = m_gpUtilities.UnpackGPValue(gpParam_pt)

            outXMLFparam = paramvalues.Element(m_outParamsXMLfileIndex)
            strOutXMLF = m_gpUtilities.UnpackGPValue(outXMLFparam).GetAsText()

            outHTMFparam = paramvalues.Element(m_outParamsHTMfileIndex)
            strOutHTMF = m_gpUtilities.UnpackGPValue(outHTMFparam).GetAsText()

            gpParam = paramvalues.Element(m_paramsIndex)
            gpVal3 = m_gpUtilities.UnpackGPValue(gpParam)

            xmlconfigparam = paramvalues.Element(m_xmlconfigfileIndex)
            xmlConfigFileValue = m_gpUtilities.UnpackGPValue(xmlconfigparam)
            ' A supplied configuration file replaces the loaded configuration and the shared node
            ' name; without one, an empty shared name falls back to this instance's node name.
            If Not (xmlConfigFileValue.IsEmpty OrElse xmlConfigFileValue.GetAsText = "") Then
                Dim xmlconfigfilestr As String = xmlConfigFileValue.GetAsText
                ApHydro.ApConfig.initConfig(xmlconfigfilestr, False, "Ap", 0, "")
                Dim newconfignodename As String = ApConfigWork.GetConfigNodeName(xmlconfigfilestr)
                ApHydro.ApConfig.ConfigNodeName("") = newconfignodename
            End If
            If ApHydro.ApConfig.ConfigNodeName("") = "" Then
                ApHydro.ApConfig.ConfigNodeName("") = m_configNodeName
            End If

            ' SAVEWSHGR is passed on only when this flag is True.
            Dim configReadOK As Boolean = False
            Dim inparameterstr As String
            If gpVal3.GetAsText() <> "" Then
                inparameterstr = gpVal3.GetAsText()
            End If

            ' The ApFields node of the WshParams function lists every parameter the configuration
            ' can compute; without it no tag can be resolved, so the run stops.
            Dim gnode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "ApFields[@TagName='ApFields']", "", "")
            If Not gnode Is Nothing Then
                funFields = m_apProgMgr.GetApFields(gnode)
            Else
                message.AddError(2, "Node ApFields not found for ApFunction WshParams and configuration node " & ApHydro.ApConfig.ConfigNodeName("") & ".")
                Return
            End If

            Dim geoProcessor2 As Geoprocessor = New Geoprocessor
            Dim derivedWeightedParams As ApFields = New ApFields
            ' Each requested tag is matched by tag name; for example "A;B;X" with X not configured
            ' yields fields A and B plus one warning naming X.
            Dim inparameterarray As String() = inparameterstr.Split(";")
            Dim i As Integer
            For i = 0 To inparameterarray.Length - 1
                Dim parameterstr As String = inparameterarray(i)
                pField = funFields.GetApFieldByTagName(parameterstr)
                If Not pField Is Nothing Then
                    derivedWeightedParams.Add(pField, pField.TagName)
                Else
                    message.AddWarning("Parameter " & parameterstr & " is not defined in the configuration and will not be computed.")
                End If
            Next

            ' Stops when none of the requested tags matched a configured field.
            If derivedWeightedParams.Keys.Count = 0 Then
                message.AddError(2, "There are no valid parameters that can be computed.")
                Return
            End If

            ' Collects the dependencies of each requested field two levels deep: if A's
            ' RelatedParams layer lists B and B's own RelatedParams lists C, the order added is C,
            ' then B. Both come from funFields and are marked Required, which later makes them
            ' candidates for AllFieldsOk.
            Dim derivedParamFieldFunctions As ApFields = New ApFields
            For Each pField In derivedWeightedParams.Values
                If Not pField.ApLayers Is Nothing AndAlso Not pField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                    Dim relatedlayer As ApLayer = pField.ApLayers.GetApLayerByTagName("RelatedParams")
                    If Not relatedlayer Is Nothing Then
                        For Each pRField As ApField In relatedlayer.Fields.Values
                            Dim pwshcalcField As ApField = funFields.GetApFieldByTagName(pRField.TagName)
                            If Not pwshcalcField Is Nothing Then
                                If Not pwshcalcField.ApLayers Is Nothing Then
                                    Dim wshrelatedlayer As ApLayer = pwshcalcField.ApLayers.GetApLayerByTagName("RelatedParams")
                                    If Not wshrelatedlayer Is Nothing Then
                                        For Each relatedParamField As ApField In wshrelatedlayer.Fields.Values
                                            Dim calcinputfield As ApField = funFields.GetApFieldByTagName(relatedParamField.TagName)
                                            If Not calcinputfield Is Nothing Then
                                                calcinputfield.Required = True
                                                derivedParamFieldFunctions.Add(calcinputfield, calcinputfield.TagName)
                                            End If
                                        Next
                                    End If
                                End If
                                pwshcalcField.Required = True
                                derivedParamFieldFunctions.Add(pwshcalcField, pwshcalcField.TagName)
                            End If
                        Next
                    End If
                End If
            Next

            ' Requested fields go after their dependencies, so the list runs from inputs to
            ' results.
            For Each pField In derivedWeightedParams.Values
                derivedParamFieldFunctions.Add(pField, pField.TagName)
            Next

            Dim weightedParams As ApFields = New ApFields
            ' Each requested parameter may name a WeightedField in the GlobalPointDelineation
            ' configuration; that field is looked up by field name, not tag, and collected once,
            ' skipping fields already requested. The set is passed on as WeightParams and later
            ' appended to totalfields.
            Dim gnodecal As XmlNode = m_apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GlobalParameter", "", "")
            If Not gnodecal Is Nothing Then
                For Each pField In derivedWeightedParams.Values
                    Dim gncalcnode As XmlNode = m_apProgMgr.XMLMgr.GetChildNodeByName(gnodecal, "Parameter[@TagName='" & pField.TagName & "']", True)
                    If Not gncalcnode Is Nothing Then
                        Dim gnnode_WeightImageName As XmlNode = gncalcnode.Attributes.GetNamedItem("WeightedField")
                        If Not gnnode_WeightImageName Is Nothing Then
                            Dim weightedFieldName As String = gnnode_WeightImageName.InnerXml
                            If derivedWeightedParams.GetApFieldByName(weightedFieldName) Is Nothing AndAlso weightedParams.GetApFieldByName(weightedFieldName) Is Nothing Then
                                Dim pwshcalcField As ApField = funFields.GetApFieldByName(weightedFieldName)
                                If Not pwshcalcField Is Nothing Then
                                    weightedParams.Add(pwshcalcField, pwshcalcField.TagName)
                                End If
                            End If
                        End If
                    End If
                Next

            End If
            HashtableAddValue(hstb, "WeightParams", weightedParams, True)


            ' Yields the table behind the watershed input; pTable_pt is replaced further down if
            ' fields are added through AllFieldsOk.
            m_gpUtilities.DecodeTableView(gpVal2, pTable_pt, pQFilter_pt)

            ' Lookup tables below are opened only through this map; with no map-bound manager pMap
            ' stays Nothing.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pMap = ApConfigGP.ApProgMgrInMap.pMap
                pApp = ApConfigGP.ApProgMgrInMap.pApp
            End If
            Dim pField2 As ApField
            Dim totalfields As ApFields = New ApFields

            ' Builds totalfields, the field list used for schema changes: each field contributes
            ' either its DerivedParams children, the fields generated from its lookup table, or
            ' itself.
            For Each pField In derivedParamFieldFunctions.Values
                Dim handleFunction As Boolean = False
                If Not pField Is Nothing Then

                    ' A DerivedParams layer may already be attached to the field object, including
                    ' one added by the lookup branch below in an earlier run on the same object.
                    If Not pField.ApLayers Is Nothing AndAlso Not pField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                        pFields = pField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                        If Not pFields Is Nothing Then
                            For Each pField2 In pFields.Values
                                If Not pField2 Is Nothing Then
                                    totalfields.Add(pField2, pField2.TagName)
                                    handleFunction = True
                                End If
                            Next
                        End If
                    End If

                    If handleFunction = False Then
                        Dim derivedParamFunctionName As String = ""
                        ' Additional params are parsed as key=value pairs separated by ";", so
                        ' "LOOKUPTABLE=T1;GLOBAL=0" names lookup layer T1.
                        Dim additionalParams As dCollection = pField.GetAdditionalParams("", ";", "=", False)
                        If Not additionalParams Is Nothing Then
                            derivedParamFunctionName = "" & additionalParams.GetValueString("LOOKUPTABLE", "")
                        End If
                        If derivedParamFunctionName <> "" AndAlso Not pField.ApLayers Is Nothing Then
                            'Lookup table name or applayer name is the function name
                            Dim derivedParamFunctionTableApLayer As ApLayer
                            derivedParamFunctionTableApLayer = pField.ApLayers.GetApLayerByTagName(derivedParamFunctionName)
                            If Not derivedParamFunctionTableApLayer Is Nothing Then
                                ' Set as soon as the lookup layer exists, so from here on the
                                ' field itself is not added to totalfields, even when its table
                                ' cannot be opened or has no rows.
                                handleFunction = True

                                ' VALUEFIELD names the column that must exist in the table;
                                ' FIELDNAME is optional and supplies the names of the generated
                                ' fields.
                                Dim pValuefield As ApField = derivedParamFunctionTableApLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                Dim pTextfield As ApField = derivedParamFunctionTableApLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                If Not pValuefield Is Nothing Then
                                    Dim pTable2 As ITable
                                    If Not pMap Is Nothing Then
                                        ' The table is found in the map by the lookup layer's Name
                                        ' and cached on the layer.
                                        derivedParamFunctionTableApLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, derivedParamFunctionTableApLayer.Name, esriDatasetType.esriDTAny, "")
                                        pTable2 = derivedParamFunctionTableApLayer.pTable
                                    End If
                                    If Not pTable2 Is Nothing Then
                                        Dim pValuefieldIndex As Long
                                        pValuefieldIndex = pTable2.FindField(pValuefield.Name)
                                        Dim pNamefieldIndex As Long = -1
                                        If Not pTextfield Is Nothing Then
                                            pNamefieldIndex = pTable2.FindField(pTextfield.Name)
                                        End If
                                        If pValuefieldIndex > -1 Then
                                            Dim pCursor2 As ICursor
                                            Dim pValue2 As String
                                            Dim pfield3 As String
                                            Dim pRow2 As IRow
                                            pCursor2 = pTable2.Search(Nothing, False)
                                            pRow2 = pCursor2.NextRow
                                            pFields = New ApFields
                                            Dim newfield As ApField

                                            ' One field per row, copying type, width, decimals and
                                            ' null rule from the parent field. With no FIELDNAME
                                            ' column, a row whose value is 11 gives VALUE_11; with
                                            ' one, the row's name is used and rows with an empty
                                            ' name are skipped.
                                            Do Until pRow2 Is Nothing
                                                pValue2 = "" & pRow2.Value(pValuefieldIndex)
                                                If pNamefieldIndex > -1 Then
                                                    pfield3 = "" & pRow2.Value(pNamefieldIndex)
                                                Else
                                                    pfield3 = "VALUE_" & pValue2
                                                End If
                                                If pfield3 <> "" Then
                                                    newfield = New ApField
                                                    newfield = pFields.Create(pfield3, ApField.ApFieldMustExist.DatasetFieldCreate, pField.FieldType, pfield3, "VALUE_" & pValue2, pField.FieldWidth, pField.Decimals, pfield3, pField.AllowNull)
                                                    pFields.Add(newfield, newfield.TagName)
                                                    totalfields.Add(newfield, newfield.TagName)
                                                End If
                                                pRow2 = pCursor2.NextRow
                                            Loop
                                            ' Attached as a DerivedParams layer so the field takes
                                            ' the branch above the next time it is processed.
                                            If pFields.Count > 0 Then
                                                Dim derivelayer As ApLayer
                                                derivelayer = New ApLayer
                                                derivelayer = pField.ApLayers.Create("DerivedParams", True)
                                                derivelayer.Fields = pFields
                                                pField.ApLayers.Add(derivelayer, derivelayer.TagName)
                                            End If
                                            If Not pCursor2 Is Nothing Then
                                                ' The cursor is a COM object; releasing it frees it
                                                ' now instead of at finalization.
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor2)
                                                pCursor2 = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Fields with neither derived nor lookup children are computed as themselves.
                    If handleFunction = False Then
                        totalfields.Add(pField, pField.TagName)
                    End If
                End If
            Next

            ' Weight fields are appended last so they are created with the rest.
            For Each pField In weightedParams.Values
                totalfields.Add(pField, pField.TagName)
            Next

            Dim pCTypes As Hashtable = New Hashtable
            Dim pLyrs As ApLayers = New ApLayers
            Dim pLyr As ApLayer


            ' Describes the watershed layer for GetApLayersByGPValueCollection: HYDROID must
            ' exist, the other ID fields may be missing, and every field in totalfields is flagged
            ' DatasetFieldCreate. pCTypes pairs each layer tag with its input value.
            pLyr = pLyrs.Create("GlobalWatershed", True)
            Dim pID_field As ApField
            Dim pFields2 As ApFields = pLyr.Fields

            pID_field = pFields2.Create("HYDROID", ApField.ApFieldMustExist.DatasetFieldTrue)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("DRAINID", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("GLOBALWSHD", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("RELATEDOIDS", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            For Each pField In totalfields.Values
                If Not pField Is Nothing Then
                    pField.MustExist = ApField.ApFieldMustExist.DatasetFieldCreate
                    pFields2.Add(pField, pField.TagName)
                End If
            Next

            pLyrs.Add(pLyr, pLyr.TagName)
            pCTypes.Add(pLyr.TagName, gpVal2)

            ' Same description for the point layer; no parameter fields are attached to it.
            pLyr = pLyrs.Create("GlobalWatershedPoint", True)
            pFields2 = pLyr.Fields

            pID_field = pFields2.Create("HYDROID", ApField.ApFieldMustExist.DatasetFieldTrue)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("DRAINID", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("REACHCODE", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields2.Create("Measure", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string


            pLyrs.Add(pLyr, pLyr.TagName)
            pCTypes.Add(pLyr.TagName, gpVal_pt)

            ' The watershed input's spatial reference is passed on; a returned msg stops the run
            ' with an error, while retMsg only becomes a warning.
            Dim pDEGeoDS As IDEGeoDataset = gpVal2
            pSpRef = pDEGeoDS.SpatialReference
            Dim apLyrs2 As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, ApHydro.ApConfig.ConfigNodeName(""), m_ahProjName, pLyrs, pCTypes, msg, pSpRef, retMsg, False)
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If
            If retMsg <> "" Then
                message.AddWarning(retMsg)
            End If

            Dim lyrCU As ApLayer
            Dim hsLyr As IFeatureLayer
            Dim hsGeoDs As IGeoDataset
            Dim pDataset As IDataset
            ' This resolved watershed layer is the one whose feature class receives new fields.
            lyrCU = apLyrs2.GetApLayerByTagName("GlobalWatershed")
            hsLyr = lyrCU.pLayer
            hsGeoDs = hsLyr

            pDataset = hsLyr.FeatureClass

            Dim addFields As ApFields = New ApFields
            ' Only Required fields, the dependencies marked earlier, that are missing from the
            ' feature class go through AllFieldsOk; the layer and pTable_pt are then re-read so
            ' the next check sees the new schema.
            For Each pField In totalfields.Values
                If pField.Required Then
                    If hsLyr.FeatureClass.Fields.FindField(pField.Name) < 0 Then
                        addFields.Add(pField, pField.Name)
                    End If
                End If
            Next

            If addFields.Count > 0 Then
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, lyrCU, addFields, pDataset.Workspace, "")
                'Re-initialize the layers 
                hsLyr = lyrCU.pLayer
                pTable_pt = hsLyr.FeatureClass
            End If

            Dim argArray As IVariantArray
            Dim outResults As IGeoProcessorResult
            Dim strErr As String

            ' Any field still missing from pTable_pt is added with AddField_management. Arguments
            ' run table, name, type, precision, scale, length, alias, nullability, a blank
            ' required flag and domain; for example a string field of width 50 gives
            ' "TEXT","","",50 for type, precision, scale and length.
            For Each pField In totalfields.Values
                If Not pField Is Nothing Then
                    If pTable_pt.FindField(pField.Name) < 0 Then
                        argArray = New VarArray
                        argArray.Add(gpVal2.GetAsText())
                        argArray.Add(pField.Name)
                        ' Single and unrecognised types are added as DOUBLE; the integer types
                        ' pass the field width as precision.
                        Select Case pField.FieldType
                            Case esriFieldType.esriFieldTypeDouble
                                argArray.Add("DOUBLE")
                                argArray.Add(pField.FieldWidth)
                                argArray.Add(pField.Decimals)
                                argArray.Add("")
                            Case esriFieldType.esriFieldTypeString
                                argArray.Add("TEXT")
                                argArray.Add("")
                                argArray.Add("")
                                argArray.Add(pField.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                argArray.Add("DATE")
                                argArray.Add("")
                                argArray.Add("")
                                argArray.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                argArray.Add("LONG")
                                argArray.Add(pField.FieldWidth)
                                argArray.Add("")
                                argArray.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                argArray.Add("SHORT")
                                argArray.Add(pField.FieldWidth)
                                argArray.Add("")
                                argArray.Add("")
                            Case esriFieldType.esriFieldTypeSingle
                                argArray.Add("DOUBLE")
                                argArray.Add(pField.FieldWidth)
                                argArray.Add(pField.Decimals)
                                argArray.Add("")
                            Case Else
                                argArray.Add("DOUBLE")
                                argArray.Add(pField.FieldWidth)
                                argArray.Add(pField.Decimals)
                                argArray.Add("")
                        End Select

                        argArray.Add(pField.AliasName)
                        argArray.Add("NULLABLE")
                        argArray.Add("")
                        argArray.Add(pField.DomainName)

                        outResults = geoProcessor2.Execute("AddField_management", argArray, Nothing)


                        ' Severity 2 or higher means the tool failed; its messages are reported
                        ' and the run stops, leaving fields already added in place.
                        If outResults.MaxSeverity >= 2 Then

                            msg = ApConfigGP.ReturnGPMessages(outResults)
                            message.AddError(2, msg)
                            Return
                        End If
                    End If
                End If
            Next

            ' DataPath is passed to the computation; GlobalDataPath must open as a feature
            ' workspace because the cataloging-unit polygons are read from it below.
            Dim manDelinewshdPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "DataPath", "", "")
            Dim manDelineGlobalPath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GlobalDataPath", "", "")
            Dim hsworkspace As IWorkspace = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(manDelineGlobalPath)

            If hsworkspace Is Nothing Then
                message.AddError(2, "GlobalDataPath " & manDelineGlobalPath & " is not a valid workspace.")
                Return
            End If

            ' A trailing backslash is ensured, so C:\grids becomes C:\grids\. A missing folder is
            ' only a warning, and then the path is not passed on.
            Dim rasterfilepath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "RASTERDATAPATH", "", "")
            If rasterfilepath <> "" Then
                rasterfilepath = IIf(Right(rasterfilepath, 1) = "\", rasterfilepath, rasterfilepath & "\")
                If DirExist(rasterfilepath, False) Then
                    HashtableAddValue(hstb, "RASTERDATAPATH", rasterfilepath, True)
                Else
                    message.AddWarning("RASTERDATAPATH " & rasterfilepath & " does not exist.")
                End If
            End If

            ' Checked by opening it as a workspace; a failure only warns and the key is left out
            ' of hstb.
            Dim vectorfilepath As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "VECTORDATAPATH", "", "")
            If vectorfilepath <> "" Then
                Dim vectorWS As IWorkspace
                vectorWS = ApConfigWork.apProgMgr.pUtils.OpenFeatureWorkspace(vectorfilepath)
                If Not vectorWS Is Nothing Then
                    HashtableAddValue(hstb, "VECTORDATAPATH", vectorfilepath, True)
                Else
                    message.AddWarning("VECTORDATAPATH " & vectorfilepath & " does not exist.")
                End If
            End If

            Dim cuLayer As ApLayer

            ' CUPolygon layer description with a required NAME field, added to pLyrs.
            pLyr = pLyrs.Create("CUPolygon", True)
            pFields2 = pLyr.Fields

            pID_field = pFields2.Create("NAME", ApField.ApFieldMustExist.DatasetFieldTrue)
            pFields2.Add(pID_field, pID_field.TagName)  'update hash string


            pLyrs.Add(pLyr, pLyr.TagName)

            Dim gnodeCU As XmlNode
            ' GlobalLayers may define HUCPoly or CUPolygon, with HUCPoly preferred. The class is
            ' opened from the global workspace by trimmed name, wrapped in a new feature layer and
            ' added to apLyrs2; if the node is missing the step is skipped.
            gnodeCU = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
            Dim apCuLayers As ApLayers
            If Not gnodeCU Is Nothing Then
                apCuLayers = ApConfigWork.apProgMgr.GetApLayers(gnodeCU, "TagName")
            End If
            Dim shp As IFeatureClass
            Dim lyrflowdirgrid As ApLayer
            Dim lyrShape As ESRI.ArcGIS.Carto.IFeatureLayer

            If Not apCuLayers Is Nothing Then
                cuLayer = apCuLayers.GetApLayerByTagName("HUCPoly")
                If cuLayer Is Nothing Then
                    cuLayer = apCuLayers.GetApLayerByTagName("CUPolygon")
                End If
                If Not cuLayer Is Nothing Then
                    shp = ApConfigWork.apProgMgr.pUtils.OpenFeatureClass(hsworkspace, Trim(cuLayer.Name))
                End If
                If shp Is Nothing Then
                    message.AddError(2, "Cannot find the " & "Cataloging Unit Polygon layer.")
                    Return
                End If
                lyrShape = New FeatureLayer
                lyrShape.FeatureClass = shp
                cuLayer.pLayer = lyrShape
                apLyrs2.Add(cuLayer, cuLayer.TagName)
            End If

            ' FlowDirGrid from the DataLayers node is added to apLyrs2 under the key
            ' "zonalraster".
            gnodeCU = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
            If Not gnodeCU Is Nothing Then
                apCuLayers = ApConfigWork.apProgMgr.GetApLayers(gnodeCU, "TagName")
                Dim pcount As Integer = apCuLayers.Count
                If pcount > 0 Then
                    lyrflowdirgrid = apCuLayers.GetApLayerByTagName("FlowDirGrid")
                    apLyrs2.Add(lyrflowdirgrid, "zonalraster")
                End If
            End If

            ' gnodeCU now points to the WshParams field list that drives the report settings
            ' below.
            gnodeCU = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")

            Dim productsParamValuesStr As String
            Dim usetdescInt As Integer
            Try
                ' A numeric USEDESC is used as is; a non-numeric value or a failed read gives 1.
                ' The value 1 makes Desc the report label, any other number the alias.
                productsParamValuesStr = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "USEDESC", "", "")
                If IsNumeric(productsParamValuesStr) Then
                    usetdescInt = CInt(productsParamValuesStr)
                Else
                    usetdescInt = 1
                End If
            Catch ex As Exception
                usetdescInt = 1
            End Try

            Dim derivedParams As Hashtable = New Hashtable
            Dim derivedParamFields As Hashtable = New Hashtable
            Dim reportParams As Hashtable = New Hashtable
            Dim paramsDisplayOrder As String
            Try
                ' Comma-separated parameter order, passed on whole as ParamsDisplayOrder; a failed
                ' read counts as empty.
                paramsDisplayOrder = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "ParamsDisplayOrder", "", "")
            Catch ex As Exception
                paramsDisplayOrder = ""
            End Try
            If paramsDisplayOrder <> "" Then
                Dim paramsDisplayOrderAry() As String = paramsDisplayOrder.Split(","c)
                If Not paramsDisplayOrderAry Is Nothing AndAlso paramsDisplayOrderAry.Length > 0 Then
                    HashtableAddValue(hstb, "ParamsDisplayOrder", paramsDisplayOrder, True)
                End If
            End If

            ' For each configured field: DISPLAYPARAM 0 or FALSE hides it; otherwise its label
            ' goes into PARAMFIELDS, requested tags also into REPORTPARAMS, and GLOBAL 0 or FALSE
            ' marks it local in LOCALPARAMS. For example "GLOBAL=false" with no DISPLAYPARAM gives
            ' a shown, local parameter.
            If Not gnodeCU Is Nothing Then
                Dim pfiledCollection As ApFields = ApConfigWork.apProgMgr.GetApFields(gnodeCU)
                For Each pField In pfiledCollection.Values
                    Dim pAdditionalCollection As dCollection
                    Dim addreportparam As Boolean = True
                    pAdditionalCollection = pField.GetAdditionalParams("", ";", "=", False)
                    Dim tmpString As String
                    If Not pAdditionalCollection Is Nothing Then
                        tmpString = Trim(UCase(pAdditionalCollection.GetValueString("DISPLAYPARAM", "")))
                        If tmpString = "0" Or tmpString = "FALSE" Then
                            addreportparam = False
                        End If
                    End If
                    If addreportparam Then
                        HashtableAddValue(derivedParamFields, pField.TagName, IIf(usetdescInt = 1, pField.Desc, pField.AliasName), True)

                        If Not derivedWeightedParams.GetApFieldByTagName(pField.TagName) Is Nothing Then
                            HashtableAddValue(reportParams, pField.TagName, pField.TagName, True)
                        End If
                        If Not pAdditionalCollection Is Nothing Then
                            tmpString = pAdditionalCollection.GetValueString("GLOBAL", "")
                            If Trim(tmpString) = "0" Or Trim(UCase(tmpString)) = "FALSE" Then
                                HashtableAddValue(derivedParams, pField.TagName, pField.TagName, True)
                            End If
                        End If
                    End If
                Next
            End If


            HashtableAddValue(hstb, "REPORTPARAMS", reportParams, True)
            HashtableAddValue(hstb, "PARAMFIELDS", derivedParamFields, True)
            HashtableAddValue(hstb, "LOCALPARAMS", derivedParams, True)

            ' A value that opens as a workspace is used as is; otherwise a path ending in .mdb or
            ' .gdb is split at the last "\" and created, so C:\out\res.gdb gives name res.gdb in
            ' folder C:\out. A failed creation adds an error but the run continues, and the value
            ' is stored either way.
            Dim targetlocationvalueparam As IGPParameter = paramvalues.Element(m_targetlocationIndex)
            Dim targetlocvalue As String = m_gpUtilities.UnpackGPValue(targetlocationvalueparam).GetAsText()
            If targetlocvalue <> "" Then
                Dim targetlocParts() As String = targetlocvalue.Split("\")
                Dim targetlocstrpath As String = targetlocvalue
                If Not m_apProgMgr.pUtils.OpenVectorWorkSpace(targetlocvalue, 0) Is Nothing Then

                    'Shapefile
                ElseIf targetlocvalue.ToLower.EndsWith(".mdb") Or targetlocvalue.ToLower.EndsWith(".gdb") Then
                    'FileGDB or Geodatabase - create if not existing
                    Dim targetlocNamestr As String = targetlocParts(targetlocParts.Length - 1)
                    targetlocstrpath = targetlocstrpath.Substring(0, targetlocstrpath.Length - targetlocParts(targetlocParts.Length - 1).Length - 1)

                    Dim targetGws As IFeatureWorkspace = CreateTargetVectorWorkspace(m_apProgMgr, targetlocNamestr, targetlocstrpath, "", Nothing)
                    If targetGws Is Nothing Then
                        message.AddError(2, "Could not create target vector location " & targetlocvalue)
                    End If
                End If
            End If

            HashtableAddValue(hstb, ApConfigWork.K_TargetLocation, targetlocvalue, True)

            Dim sessionIDValueparam As IGPParameter = paramvalues.Element(m_sessionIDIndex)
            Dim sessionIDValue As String = Trim(m_gpUtilities.UnpackGPValue(sessionIDValueparam).GetAsText())
            Dim sessionIDstr As String
            ' Blank gives "AH" plus a yyyyMMddHHmmss timestamp; a value starting with a digit,
            ' such as 42, becomes Tmp_42; anything else is used unchanged.
            If sessionIDValue = "" Then
                sessionIDstr = "AH" & Now.ToString("yyyyMMddHHmmss")
            Else
                If IsNumeric(Left(sessionIDValue, 1)) Then
                    sessionIDstr = "Tmp_" & sessionIDValue
                Else
                    sessionIDstr = sessionIDValue
                End If
            End If
            HashtableAddValue(hstb, "SessionTimeStamp", sessionIDstr, False)

            If configReadOK = True Then
                HashtableAddValue(hstb, "SAVEWSHGR", "1", False)
            End If

            ' The datum list is split on ";" and added from the last entry to the first, each with
            ' an empty value.
            Dim latlongtyupes As Hashtable = New Hashtable
            Dim glstr As String
            Dim gldescs() As String = Nothing
            glstr = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "GeographicDatumList", "", "")
            If glstr <> "" Then
                gldescs = glstr.Split(";")
                If Not gldescs Is Nothing AndAlso gldescs.Length > 0 Then
                    For i = 0 To gldescs.Length - 1
                        HashtableAddValue(latlongtyupes, gldescs(gldescs.Length - 1 - i), "", False)
                    Next

                End If
            End If
            HashtableAddValue(hstb, "LATLONGTYPE", latlongtyupes, True)

            Dim strareaid As String
            ' Read from the GlobalPointDelineation settings and passed on as read.
            strareaid = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GeoTransformationArea", "", "")
            HashtableAddValue(hstb, "GeoTransformationArea", strareaid, True)

            message.AddMessage("Performing global parameters computation...")
            ' Main computation: apLyrs2 supplies the layers, derivedParamFieldFunctions the
            ' ordered field list and hstb the settings; errors come back in msg and
            ' reportErrString, results in hstb.
            ExtractParams.ComputeGlobalParameters(apLyrs2, manDelinewshdPath, ApHydro.ApConfig.ConfigNodeName(""), "Compute Global Parameters", False, reportErrString, msg, derivedParamFieldFunctions, "", Nothing, "", False, hstb, message, Nothing)
            If reportErrString <> "" Then
                message.AddWarning(reportErrString)
            End If

            If Not hstb Is Nothing Then
                ' The report is built only when the computation left an XML result; the two output
                ' paths are placed in hstb first so the report builder gets them with the results.
                If HashtableGetString(hstb, "RESULTXMLSTRING", "") <> "" Then
                    HashtableAddValue(hstb, "OUTPUTPARAMSXMLFILE", strOutXMLF, True)
                    HashtableAddValue(hstb, "OUTPUTPARAMSHTMFILE", strOutHTMF, True)
                    ArcHydroOp.MakeHTMLResultPageForParameters(hstb)
                End If
            End If

            If Not hstb Is Nothing Then
                ' Text from the call's msg and from hstb's RETURNMSG is joined, and any text at
                ' all is reported as an error.
                If msg = "" Then
                    msg = HashtableGetString(hstb, "RETURNMSG", "")
                Else
                    msg = msg & HashtableGetString(hstb, "RETURNMSG", "")
                End If

            End If

            If msg <> "" Then
                message.AddError(2, msg)
            End If

            Return

        Catch ex As Exception
            ' Reports the full exception text, stack trace included.
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Releases the spatial reference's COM wrapper on every exit path, including the early
            ' Returns.
            If Not pSpRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If

        End Try
    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Asks the tool's function factory for the name registered under the same string that
            ' Name returns.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory

            'use the IGPFunctionFactory to create an esriSystem.Name object
            Return factoryName.GetFunctionName("StreamstatsGlobalParametersServer")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer for any parameter.
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' The field is Long while the interface returns Integer, so the value is narrowed
            ' here.
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports licensed without a check; the Spatial Analyst license is checked at the start of
        ' Execute instead.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog is supplied.
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' These members carry no Implements clause, so framework calls through IGPFunction2 reach the
    ''' implemented members above instead.
    ''' </summary>
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    ''' <summary>
    ''' Not bound to IGPFunction2; the framework runs Execute.
    ''' </summary>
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

#End Region



#Region "public methods"
    '========================================================================================================
    ' Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages)
    ' Purpose: Called after returning from the internal validate function. Use to set appropriate
    '          messages to return to the user.
    '          paramvalues            - array passed into execute and other methods, not those passed back from perform
    '                                   validation. Contains the entire array of parameters for the function.
    '          EnvMgr                 - geoprocessing environment manager for the function.
    '          Messages               - array of messages returned from calling the function's
    '                                   internal validate code.
    '========================================================================================================
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        ' Messages is only read through IGPMessage and not changed, so the framework receives the
        ' validation messages as InternalValidate produced them.
        Try
            Dim gpMessage As IGPMessage = Messages
            gpMessage.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    '========================================================================================================
    '	Inputs:	paramvalues:  Array of parameter containing the input ones and empty output ones derived from input and the Environment Manager
    '========================================================================================================
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ' Replaces m_parameters with the incoming array, which Execute then passes to its own
        ' InternalValidate calls.
        Try
            m_parameters = paramvalues
            Dim nonLayerParam As IGPParameter = Nothing
            Dim nonLayerValue As IGPValue
            Dim checkValue As IGPValue
            Dim outputdataelement As IGPParameter

            'get the function information params

            Dim xmlconfigfileValue As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim xmlconfigfileValue2 As IGPValue = m_gpUtilities.UnpackGPValue(xmlconfigfileValue)

            Dim xmlconfigfilestr As String

            ' A supplied configuration path is only read here; Execute does the loading.
            If Not (xmlconfigfileValue2.IsEmpty OrElse xmlconfigfileValue2.GetAsText = "") Then
                xmlconfigfilestr = xmlconfigfileValue2.GetAsText
            End If

            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pID_field As ApField
            Dim pFields As ApFields  'fields to be added to each layer in temp dataset

            ' Same GlobalWatershed description Execute builds; the two field lists need to match.
            pApLayer = pApLayers.Create("GlobalWatershed", True)
            pFields = pApLayer.Fields
            pID_field = pFields.Create("HYDROID", ApField.ApFieldMustExist.DatasetFieldTrue)
            pFields.Add(pID_field, pID_field.TagName)  'update hash string
            pID_field = pFields.Create("DRAINID", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields.Add(pID_field, pID_field.TagName)  'update hash string

            pID_field = pFields.Create("GLOBALWSHD", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields.Add(pID_field, pID_field.TagName)  'update hash string
            pID_field = pFields.Create("RELATEDOIDS", ApField.ApFieldMustExist.DatasetFieldFalse)
            pFields.Add(pID_field, pID_field.TagName)  'update hash string

            pApLayers.Add(pApLayer, pApLayer.TagName)


            nonLayerParam = paramvalues.Element(m_GlobalWatershedIndex)
            checkValue = m_gpUtilities.UnpackGPValue(nonLayerParam)


            ' Nothing happens until the watershed input has a value. Then the configured
            ' GlobalWatershed layer's fields are applied to the derived output, the input's value
            ' is copied to it, and environment-based properties are set before the value is packed
            ' back.
            If Not checkValue.IsEmpty Then
                outputdataelement = paramvalues.Element(m_outputFCIndex)
                pApLayer = pApLayers.GetApLayerByTagName("GlobalWatershed")
                Dim watershedLayer As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.TopologicalLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNotDefined, ApLayer.ApHas.HasNotDefined, Nothing)
                UpdateGPParameterWithFields(outputdataelement, pApLayer, watershedLayer)
                'update the value too
                UpdateOutputDETableWithInput(nonLayerParam, outputdataelement)

                'update properties
                nonLayerValue = m_gpUtilities.UnpackGPValue(nonLayerParam)
                checkValue = m_gpUtilities.UnpackGPValue(outputdataelement)
                UpdateOutputProperties(pEnvMgr, nonLayerValue, checkValue)
                m_gpUtilities.PackGPValue(checkValue, outputdataelement)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Not bound to IGPFunction2; Validate handles framework validation.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
#End Region


End Class
