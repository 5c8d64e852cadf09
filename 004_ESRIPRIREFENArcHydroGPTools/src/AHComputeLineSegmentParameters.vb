' Adds configured parameter fields to a line feature class and then passes the line layer, and an
' optional line raster, to ExtractParams.ComputeLineSegmentParameters. ParameterInfo builds six
' parameters in a fixed order and records each position in an index field; Validate,
' UpdateParameters and Execute read the parameter array through those indexes. Configuration comes
' from an ApProgworkMgr that is taken from the map or loaded from ArcHydroTools.xml. ParameterInfo
' and Execute both fetch the manager again, and the node name it yields is kept in
' m_configNodeName. Execute turns the chosen parameter names into LineParams or WshParams fields,
' expands related and derived fields, adds the missing ones, runs the computation, and saves the
' data path back to the configuration.
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.IO
Imports System.Xml


Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CatalogIDs
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApGeodatabase
Imports ESRI.PRIREFEN.ApUtility
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utility
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports stdole
Imports System.Windows.Forms

''' <summary>
''' Geoprocessing tool class; the framework calls its IGPFunction2 members, and they share state
''' through the fields below.
''' </summary>
Public Class AHComputeLineSegmentParameters
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeLineSegmentParameters_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, together with the help file named in HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60020018
    ''' <summary>
    ''' Created on the first call to ParameterInfo; Validate and Execute call methods on it, so
    ''' ParameterInfo must have run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo by the first Validate, then replaced by UpdateParameters with the
    ''' current values; Execute validates against whatever it holds.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Full path of the configuration file; set only when no manager was found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name; set only when the manager comes from the map, and otherwise left as it
    ''' was.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node used by every lookup. On the very first call it is still Nothing when
    ''' passed to GetProgMgrInMap, and LoadXml assigns it in the fallback branch.
    ''' </summary>
    Private m_configNodeName As String

    Dim m_CUPolyIndex As Integer
    Dim m_lineIndex As Integer
    Dim m_DatapathIndex As Integer
    Dim m_paramsIndex As Integer
    Dim m_outputFCIndex As Integer
    Dim m_linerasterindex As Integer
    Dim m_paramprefixIndex As Integer

#Region "COM GUIDs"
    Public Const ClassId As String = "813dbf46-fbba-4876-8dcd-95a1c82ba203"
    Public Const InterfaceId As String = "ccb42ddf-84a6-409a-a21c-86506a58b21c"
    Public Const EventsId As String = "2a2fb3d6-ea1a-4bee-ab4b-7588debf1e92"
#End Region

    ''' <summary>
    ''' Nothing is set up here; ParameterInfo creates the utilities and configuration state lazily.
    ''' </summary>
    Public Sub New()

    End Sub

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get

            ' Same string that FullName passes to the function factory, so the two must stay
            ' equal.
            Return "ComputeLineSegmentParameters"
        End Get
    End Property
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Line Segment Parameters"
        End Get
    End Property
    ''' <summary>
    ''' Builds the parameter list from the configuration on every call and updates the index fields
    ''' while doing so. On an exception the error is logged and the property returns Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'create a new progmgr
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When no manager is attached to the map, a new one loads ArcHydroTools.xml from
                ' the application path, and the node name it returns drives every later lookup.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map manager, the project name is read from the current map so that
                    ' layer lookups can resolve map-specific settings.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New ArrayClass

                Dim pInputLineFeatClassParam, pInputLineRaster As IGPParameterEdit3, pOutputLineFeatClassParam As IGPParameterEdit3
                Dim outputName As String
                Dim pApLayer As ApLayer


                '------------------------------------
                'First parameters are input and output
                '-----------------------------------
                pInputLineFeatClassParam = New GPParameterClass
                pInputLineRaster = New GPParameterClass
                ' Resolves the configured "Line" layer. The parameter built from it is required
                ' and takes position 0; outputName receives the resolved name.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", outputName, True, ApLayer.ApLayerType.JustLayer, _
                            esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
                pInputLineFeatClassParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, _
                                            "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pInputLineFeatClassParam)
                m_lineIndex = 0

                ' The configured "LineRaster" layer becomes an optional parameter at position 1.
                ' Execute adds the GRIDID and gridcode fields only when this parameter has a
                ' value.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LineRaster", outputName, True, ApLayer.ApLayerType.JustLayer, _
                                            esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
                pInputLineRaster = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, _
                                            "in_line_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                parameters.Add(pInputLineRaster)
                m_linerasterindex = 1

                'Build param for attributes to include in the line coverage based om configuration
                Dim inputParameter As IGPParameterEdit3 = New GPParameterClass
                Dim datatypestring As IGPDataType = New GPStringType
                Dim DefaultValues As IGPMultiValue = New GPMultiValue
                DefaultValues.MemberDataType = datatypestring
                ' Collects the selectable parameter names from both configuration groups; each
                ' name serves as both the code and its label.
                Dim GPCodedValueDomain_default As IGPCodedValueDomain = New GPCodedValueDomain

                Dim paramsnode As XmlNode

                ' Reads the fields declared under LineParams in the configuration.
                paramsnode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "LineParams", "ApFields", "", "")
                Dim LineParams As ApFields
                If Not paramsnode Is Nothing Then
                    LineParams = m_apProgMgr.GetApFields(paramsnode)
                End If
                ' A field becomes a choice only when its additional parameters, split on ";" and
                ' "=", hold a CUSTOPNAME that equals the given operation name after trimming and
                ' upper-casing. For example "CustOpName=esri.prirefen.wshptools.gptoolop"
                ' qualifies.
                For Each pParamField As ApField In LineParams.Values
                    Dim paramvalstring As String = ""
                    Dim fielddelimiter As String = ";"
                    Dim valuedelimiter As String = "="
                    Dim stripvalues As Boolean = False
                    Dim valuesDictionary As dCollection = pParamField.GetAdditionalParams(paramvalstring, fielddelimiter, valuedelimiter, stripvalues)
                    If valuesDictionary Is Nothing = False Then
                        Dim GPToolOP As String = Trim(UCase(valuesDictionary.GetValueString("CUSTOPNAME", "")))
                        If GPToolOP = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
                            GPCodedValueDomain_default.AddStringCode(pParamField.Name, pParamField.Name)
                        End If
                    End If
                Next

                ' WshParams fields pass through the same CUSTOPNAME test and are added to the same
                ' domain, so one list offers both groups.
                paramsnode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
                Dim WshParams As ApFields
                If Not paramsnode Is Nothing Then
                    WshParams = m_apProgMgr.GetApFields(paramsnode)
                End If
                For Each pParamField As ApField In WshParams.Values
                    Dim paramvalstring As String = ""
                    Dim fielddelimiter As String = ";"
                    Dim valuedelimiter As String = "="
                    Dim stripvalues As Boolean = False
                    Dim valuesDictionary As dCollection = pParamField.GetAdditionalParams(paramvalstring, fielddelimiter, valuedelimiter, stripvalues)
                    If valuesDictionary Is Nothing = False Then
                        Dim GPToolOP As String = Trim(UCase(valuesDictionary.GetValueString("CUSTOPNAME", "")))
                        If GPToolOP = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
                            GPCodedValueDomain_default.AddStringCode(pParamField.Name, pParamField.Name)
                        End If
                    End If
                Next

                ' A multi-value string type lets the user pick several names. Execute receives
                ' them as one ";"-separated text and splits it.
                Dim vtArray As IGPMultiValueType = New GPMultiValueType
                vtArray.MemberDataType = datatypestring


                inputParameter.Name = "input_parameters"
                inputParameter.DisplayName = "Input Parameters"
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inputParameter.Domain = GPCodedValueDomain_default
                inputParameter.DataType = vtArray
                ' Starts with an empty multi-value of strings.
                inputParameter.Value = DefaultValues
                ' Inherits from String value table and uses the Add/Delete paradigm
                Dim Clsid As New UID
                Clsid.Value = ("{38C34610-C7F7-11D5-A693-0008C711C8C1}")
                inputParameter.ControlCLSID = Clsid 'parameter was esriControlVariableStringTable

                parameters.Add(inputParameter)
                m_paramsIndex = 2

                ' The default folder is read from the DataPath entry of GlobalPointDelineation in the
                ' configuration, where Execute saves it.
                pInputLineFeatClassParam = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", "", ""), _
                                                                            "datapath", "Data Path", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(pInputLineFeatClassParam)
                m_DatapathIndex = 3

                ' Optional text prepended to the names of generated fields. Execute rejects a
                ' prefix whose first character is numeric.
                pInputLineFeatClassParam = ApConfigGP.GetGPParameterString("", "paramprefix", "Parameter Prefix", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(pInputLineFeatClassParam)
                m_paramprefixIndex = 4

                ' Derived output at position 5; UpdateParameters fills its schema and value from
                ' the input line layer.
                pOutputLineFeatClassParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_line_featureclass", "Output Line Feature Class")
                parameters.Add(pOutputLineFeatClassParam)
                m_outputFCIndex = 5

                ' Return the parameters
                Return parameters
            Catch ex As Exception
                ' The exception is only logged, so the caller receives Nothing instead of a
                ' parameter array.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Runs on every exit and forces a collection that waits for finalizers, so the COM
                ' wrappers created above can be released.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Makes sure m_parameters exists, optionally refreshes the derived output, then validates the
    ''' values against it. If anything throws, a single error message is returned rather than the
    ''' exception.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                ' Runs before InternalValidate, so the output parameter already reflects the
                ' current input when it is validated.
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim validateMsgs As IGPMessages
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, validateMsgs)

            Return validateMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Checks the license and the parameters, builds the list of fields to compute, adds any
    ''' missing fields to the line feature class, runs the computation, and stores the data path.
    ''' Every failure is reported through message and ends the run early.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pSr As ISpatialReference

        Try
            Dim strError As String
            Dim strOutputError As String
            Dim pParentMap As IMap
            Dim pApp As IApplication

            ' Spatial Analyst is required; any non-empty strError stops the run before validation.
            RasterHelper.CheckSpatialAnalystLicense(strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            Dim validateMsgs As IGPMessages
            ' Validates without updating; errors only set boolExit at first, so the specific
            ' messages can still be chosen below.
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim boolExit As Boolean

            If validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then boolExit = True

            ' Fetches the configuration manager again, because Execute may run without
            ' ParameterInfo having been called in this instance.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            Dim inputParameter As IGPParameter

            ' InternalValidate returns one message per parameter, so m_lineIndex picks the message
            ' for the line input. On an error, the configured Line layer value is packed into that
            ' parameter, but the run still stops.
            If validateMsgs.GetMessage(m_lineIndex).IsError Then
                inputParameter = paramvalues.Element(m_lineIndex)
                m_gpUtilities.UnpackGPValue(inputParameter)

                'fillup the parameter name with the value for output area
                Dim outputName As String
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                  "Line", outputName, True, ApLayer.ApLayerType.JustLayer, _
                                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)

                Dim inputGPV As IGPValue = ApConfigGP.GPValueFromApLayer(outputName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inputGPV, inputParameter)
                boolExit = True
            End If

            ' The generic error is added only when some parameter other than the line input failed
            ' validation.
            If boolExit AndAlso Not validateMsgs.GetMessage(m_lineIndex).IsError Then message.AddError(2, "Input parameters not defined properly.")
            'send with output setting and check for errors
            If validateMsgs.GetMessage(m_lineIndex).IsError = True Then
                message.AddError(2, "in_line_features not defined properly.")
                boolExit = True
            End If

            ' Single exit point for every validation failure collected above.
            If boolExit Then Exit Sub

            Dim inputParameterLineFC As IGPParameter = paramvalues.Element(m_lineIndex)
            Dim inputGPV_LineFC As IGPValue = m_gpUtilities.UnpackGPValue(inputParameterLineFC)
            Dim inputParameterLineRaster As IGPParameter = paramvalues.Element(m_linerasterindex)
            Dim inputGPV_LineRaster As IGPValue = m_gpUtilities.UnpackGPValue(inputParameterLineRaster)

            inputParameter = paramvalues.Element(m_DatapathIndex)
            Dim inputGPV_Datapath As IGPValue = m_gpUtilities.UnpackGPValue(inputParameter)
            inputParameter = paramvalues.Element(m_paramsIndex)
            Dim inputGPV_Params As IGPValue = m_gpUtilities.UnpackGPValue(inputParameter)
            Dim inputParameterPrefix As IGPParameter = paramvalues.Element(m_paramprefixIndex)
            Dim inputGPV_Prefix As IGPValue = m_gpUtilities.UnpackGPValue(inputParameterPrefix)

            Dim DataPath, sWshParams, sParamPrefix, sLineParams As String
            ' Empty texts leave DataPath and sWshParams unset. Input Parameters is required, so a
            ' missing selection has already stopped the run through boolExit.
            If inputGPV_Datapath.GetAsText <> "" Then DataPath = inputGPV_Datapath.GetAsText
            If inputGPV_Params.GetAsText <> "" Then sWshParams = inputGPV_Params.GetAsText
            sParamPrefix = ""
            If inputGPV_Prefix.GetAsText <> "" Then
                sParamPrefix = inputGPV_Prefix.GetAsText
                ' Only the first character is tested: "2x_" is rejected, while "x2_" and "x_2" are
                ' accepted.
                If IsNumeric(Left(sParamPrefix, 1)) Then
                    message.AddError(2, "Parameter prefix cannot start with a number.")
                    Exit Sub
                End If
            End If

            'need to get fields passed from LineParams ApField and WshParams Apfield
            Dim pLineFields, pWshFields As ApFields
            Dim nodeFields As XmlNode
            ' Reads the two configured field groups again to resolve the names the user selected.
            nodeFields = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "LineParams", "ApFields", "", "")
            If Not nodeFields Is Nothing Then pLineFields = m_apProgMgr.GetApFields(nodeFields)
            nodeFields = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
            If Not nodeFields Is Nothing Then pWshFields = m_apProgMgr.GetApFields(nodeFields)

            Dim CUGeoproc As GeoProcessor = New GeoProcessor

            Dim pSelectedAttributes As ApFields = New ApFields
            ' Each name is looked up in LineParams by tag and then by name, and only after that in
            ' WshParams. A name defined in both groups therefore resolves to LineParams. With
            ' "Slope;Foo", where only Slope is configured, Slope is kept and Foo produces a
            ' warning.
            Dim SWshParamsTokens() As String = sWshParams.Split(";"c)
            Dim pApfield As ApField
            For Each KeyStr As String In SWshParamsTokens
                pApfield = pLineFields.GetApFieldByTagName(KeyStr)
                If pApfield Is Nothing Then
                    pApfield = pLineFields.GetApFieldByName(KeyStr)
                End If
                If pApfield Is Nothing = False Then
                    ' Selected fields are keyed by tag name.
                    pSelectedAttributes.Add(pApfield, pApfield.TagName)
                Else
                    'then search in Wsh params
                    Dim pApLineField As ApField
                    pApLineField = pWshFields.GetApFieldByTagName(KeyStr)
                    If pApLineField Is Nothing Then
                        pApLineField = pWshFields.GetApFieldByName(KeyStr)
                    End If
                    If pApLineField Is Nothing = False Then
                        pSelectedAttributes.Add(pApLineField, pApLineField.TagName)
                    Else
                        message.AddWarning("Parameter " & KeyStr & " is not configured and will not be computed.")
                    End If
                End If
            Next

            ' Holds the fields passed to the computation: related fields first, then the selected
            ' ones.
            Dim pAdditionalFields As ApFields = New ApFields
            'add all related ApFields to LineParameters including Depth, velocity, and manning, if found in LineParams and are Sublayers of current field
            For Each pApLineField As ApField In pSelectedAttributes.Values()
                'find the related params to LineParams
                If Not pApLineField.ApLayers Is Nothing AndAlso Not pApLineField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                    Dim pRelatedLayer As ApLayer
                    pRelatedLayer = pApLineField.ApLayers.GetApLayerByTagName("RelatedParams")
                    If pRelatedLayer Is Nothing = False Then
                        For Each pRelatedField As ApField In pRelatedLayer.Fields.Values
                            Dim pAddAPField As ApField
                            pAddAPField = pLineFields.GetApFieldByTagName(pRelatedField.TagName)
                            If pAddAPField Is Nothing = False Then
                                If Not pAddAPField.ApLayers Is Nothing Then
                                    Dim pRelated2Layer As ApLayer = pAddAPField.ApLayers.GetApLayerByTagName("RelatedParams")
                                    If Not pRelated2Layer Is Nothing Then
                                        For Each pParamField As ApField In pRelated2Layer.Fields.Values
                                            Dim pDepthVelManningAPField As ApField
                                            pDepthVelManningAPField = pLineFields.GetApFieldByTagName(pParamField.TagName)
                                            If pDepthVelManningAPField Is Nothing = False AndAlso pAdditionalFields.GetApFieldByTagName(pDepthVelManningAPField.TagName) Is Nothing Then
                                                ' Required fields are the ones later checked against
                                                ' the feature class and passed to AllFieldsOk when
                                                ' missing.
                                                pDepthVelManningAPField.Required = 1
                                                pDepthVelManningAPField.Name = sParamPrefix & pDepthVelManningAPField.Name
                                                pAdditionalFields.Add(pDepthVelManningAPField, pDepthVelManningAPField.TagName)
                                            End If
                                        Next
                                    End If
                                End If
                                If pAdditionalFields.GetApFieldByTagName(pAddAPField.TagName) Is Nothing Then
                                    pAddAPField.Required = 1
                                    pAddAPField.Name = sParamPrefix & pAddAPField.Name
                                    pAdditionalFields.Add(pAddAPField, pAddAPField.TagName)
                                End If
                            End If
                        Next
                    End If
                End If

            Next
            'create differently WshParams so that they aren't already included for DerivedParams process
            For Each pApLineField As ApField In pSelectedAttributes.Values
                pAdditionalFields.Add(pApLineField, pApLineField.TagName)
            Next

            Dim pInputTable As ITable
            Dim pQueryFilter As IQueryFilter
            ' Provides pInputTable, which the field checks below use to decide which fields
            ' AddField must create.
            m_gpUtilities.DecodeTableView(inputGPV_LineFC, pInputTable, pQueryFilter)
            ' Without a map manager, pParentMap stays Nothing, and lookup tables below cannot be
            ' opened.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pParentMap = ApConfigGP.ApProgMgrInMap.pMap
                pApp = ApConfigGP.ApProgMgrInMap.pApp
            End If

            Dim pApLayer_Derived As ApLayer
            Dim pApLayer_DerivedFields As ApFields
            Dim pApField_DerivedParams, pApField_Derived As ApField

            ' Collects the output fields to create. A field with a "DerivedParams" sublayer is
            ' replaced by its prefixed members. A field with a LOOKUPTABLE setting is replaced by
            ' one field per lookup row. Any other field is kept as it is.
            Dim pDerivedFields As ApFields = New ApFields
            'expand derived fields
            For Each pApLineField As ApField In pAdditionalFields.Values  'so WshParams is the selected fields from the line theme
                Dim boolSolved As Boolean = False
                If Not pApLineField Is Nothing Then
                    If Not pApLineField.ApLayers Is Nothing AndAlso Not pApLineField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                        pApLayer_DerivedFields = pApLineField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                        If Not pApLayer_DerivedFields Is Nothing Then
                            '-------------------------------------------------------
                            'Add derived fields to the Line Params field collection
                            'DerivedParams is something else to derived WshParams
                            '-------------------------------------------------------
                            For Each pApField_DerivedParams In pApLayer_DerivedFields.Values
                                If Not pApField_DerivedParams Is Nothing Then
                                    ' The prefix changes the configured field object itself.
                                    pApField_DerivedParams.Name = sParamPrefix & pApField_DerivedParams.Name
                                    pDerivedFields.Add(pApField_DerivedParams, pApField_DerivedParams.TagName)
                                    boolSolved = True
                                End If
                            Next
                        End If
                    End If

                    ' Lookup expansion is tried only when no DerivedParams member was found.
                    If Not boolSolved Then


                        Dim pParamAdditionalProperties As dCollection
                        Dim ApLookupTable As String = ""
                        Dim pApLayerLookup As ApLayer
                        Dim valField, nameField As ApField
                        Dim pLookupTable As ITable
                        Dim paramvalstring As String = ""
                        Dim fielddelimiter As String = ";"
                        Dim valuedelimiter As String = "="
                        Dim stripvalues As Boolean = False
                        pParamAdditionalProperties = pApLineField.GetAdditionalParams(paramvalstring, fielddelimiter, valuedelimiter, stripvalues)
                        If Not pParamAdditionalProperties Is Nothing Then
                            ' Concatenating with "" turns a missing value into an empty string.
                            ApLookupTable = "" & pParamAdditionalProperties.GetValueString("LOOKUPTABLE", "")
                        End If
                        If ApLookupTable <> "" Then
                            '-------------------------------------------------------
                            'First handle possible field lookup
                            '-------------------------------------------------------
                            If Not pApLineField.ApLayers Is Nothing Then
                                ' The lookup layer is a sublayer of the line field, named by
                                ' LOOKUPTABLE. Once it is found, the field counts as solved even
                                ' if its table cannot be opened, so the field itself is then not
                                ' added as an output.
                                pApLayerLookup = pApLineField.ApLayers.GetApLayerByTagName(ApLookupTable)
                                If Not pApLayerLookup Is Nothing Then
                                    boolSolved = True
                                    ' VALUEFIELD must be configured for any field to be generated;
                                    ' FIELDNAME is optional.
                                    valField = pApLayerLookup.Fields().GetApFieldByTagName("VALUEFIELD")
                                    nameField = pApLayerLookup.Fields().GetApFieldByTagName("FIELDNAME")
                                    If Not valField Is Nothing Then
                                        If Not pParentMap Is Nothing Then

                                            ' The lookup table is opened by the sublayer's name
                                            ' from the parent map, with any dataset type accepted.
                                            pApLayerLookup.pTable = m_apProgMgr.pUtils.GetpTable(pParentMap, pApLayerLookup.Name, esriDatasetType.esriDTAny, "")
                                            pLookupTable = pApLayerLookup.pTable

                                        End If
                                        If Not pLookupTable Is Nothing Then
                                            Dim bIndex As Int64 = pLookupTable.FindField(valField.Name)
                                            Dim bIndex_Name As Int64 = -1
                                            If Not nameField Is Nothing Then
                                                bIndex_Name = pLookupTable.FindField(nameField.Name)
                                            End If
                                            ' Nothing is generated when the value column is
                                            ' missing from the table.
                                            If bIndex > -1 Then
                                                'Build derived ApFields
                                                Dim pRows As ESRI.ArcGIS.Geodatabase.ICursor = pLookupTable.Search(Nothing, False)
                                                Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pRows.NextRow

                                                Dim pApFields_Derived As ApFields = New ApFields
                                                While Not pRow Is Nothing
                                                    ' For a row with value 3 and name "Grass", this
                                                    ' creates a field "Grass" whose Create arguments
                                                    ' include "VALUE_3". Without a name column, the
                                                    ' field is named "VALUE_3". Rows whose name is empty
                                                    ' are skipped.
                                                    Dim sFieldValue As String = "" & pRow.Value(bIndex)
                                                    Dim sFieldName As String
                                                    If bIndex_Name > -1 Then
                                                        sFieldName = "" & pRow.Value(bIndex_Name)
                                                    Else
                                                        sFieldName = "VALUE_" & sFieldValue
                                                    End If
                                                    If sFieldName <> "" Then
                                                        pApField_Derived = New ApField
                                                        ' Type, width, decimals and null handling are copied
                                                        ' from the line field that owns the lookup.
                                                        pApField_Derived = pApFields_Derived.Create(sFieldName, ApField.ApFieldMustExist.NotNecessary, pApLineField.FieldType, sFieldName, "VALUE_" & sFieldValue, pApLineField.FieldWidth, pApLineField.Decimals, sFieldName, pApLineField.AllowNull)
                                                        pApFields_Derived.Add(pApField_Derived, pApField_Derived.TagName)
                                                        pDerivedFields.Add(pApField_Derived, pApField_Derived.TagName)
                                                    End If
                                                    pRow = pRows.NextRow
                                                End While

                                                '-------------------------------------------------------
                                                'Add the Derived ApFields to the Line Params field collection
                                                'Build also applayer collection to be used later in UpdateSDEFeatureClass
                                                '-------------------------------------------------------
                                                If pApFields_Derived.Count > 0 Then
                                                    pApLayer_Derived = New ApLayer
                                                    pApLayer_Derived = pApLineField.ApLayers.Create("DerivedParams", True)
                                                    pApLayer_Derived.Fields = pApFields_Derived
                                                    pApLineField.ApLayers.Add(pApLayer_Derived, pApLayer_Derived.TagName)

                                                End If

                                                If Not pRows Is Nothing Then
                                                    ' Releases the search cursor as soon as all rows
                                                    ' have been read.
                                                    Marshal.ReleaseComObject(pRows)
                                                    pRows = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' A field with neither derived nor lookup expansion becomes an output field
                    ' itself.
                    If Not boolSolved Then pDerivedFields.Add(pApLineField, pApLineField.TagName)
                End If


            Next

            ' Maps each template layer tag to its GP value so the layers can be resolved together.
            Dim GPValueTable As Hashtable = New Hashtable
            Dim pApLayersEmpty As New ApLayers
            Dim pApLineParams As ApLayer = pApLayersEmpty.Create("Line", True)
            Dim pFields As ApFields = pApLineParams.Fields
            ' HYDROID must exist on the line layer. GRIDID and gridcode are declared with
            ' DontCheck and only when a raster was supplied.
            Dim pCatField As ApField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            pFields.Add(pCatField, pCatField.TagName)
            If inputGPV_LineRaster.GetAsText <> "" Then
                pCatField = pFields.Create("GRIDID", ApField.ApFieldMustExist.DontCheck)
                pFields.Add(pCatField, pCatField.TagName)

                pCatField = pFields.Create("gridcode", ApField.ApFieldMustExist.DontCheck)
                pFields.Add(pCatField, pCatField.TagName)

            End If

            For Each pOutField As ApField In pDerivedFields.Values
                ' Marked NotNecessary so that fields not yet present do not fail layer resolution;
                ' they are added afterwards.
                pOutField.MustExist = ApField.ApFieldMustExist.NotNecessary
                pFields.Add(pOutField, pOutField.TagName)
            Next
            pApLayersEmpty.Add(pApLineParams, pApLineParams.TagName)
            GPValueTable.Add(pApLineParams.TagName, inputGPV_LineFC)
            If inputGPV_LineRaster.GetAsText <> "" Then
                ' The raster entry is resolved from its own GP value under the "LineRaster" tag.
                pApLineParams = pApLayersEmpty.Create("LineRaster", True, ApLayer.ApLayerType.FeatureLayer)
                pApLayersEmpty.Add(pApLineParams, pApLineParams.TagName)
                GPValueTable.Add(pApLineParams.TagName, inputGPV_LineRaster)
            End If

            ' Spatial reference of the input, passed to layer resolution and released in Finally.
            pSr = CType(inputGPV_LineFC, IDEGeoDataset).SpatialReference
            ' Errors stop the run here; output warnings in strOutputError are reported after the
            ' fields have been added.
            Dim pApLayers_Line As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayersEmpty, _
                                        GPValueTable, strError, pSr, strOutputError, False)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If
            Dim pApLayer_Line As ApLayer = pApLayers_Line.GetApLayerByTagName("Line")
            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = pApLayer_Line.pLayer
            Dim pGeodataset As IGeoDataset = pFeatureLayer
            Dim pFC As IDataset = pFeatureLayer.FeatureClass
            Dim pFieldsCheck As ApFields = New ApFields
            ' Required derived fields that are missing from the feature class are keyed by name
            ' and handed to AllFieldsOk.
            For Each pOutField As ApField In pDerivedFields.Values
                If pOutField.Required AndAlso pFeatureLayer.FeatureClass.Fields.FindField(pOutField.Name) < 0 Then
                    pFieldsCheck.Add(pOutField, pOutField.Name)
                End If

            Next
            If pFieldsCheck.Count > 0 Then
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pApLayer_Line, pFieldsCheck, pFC.Workspace, "")
                ' Re-reads the layer and table from pApLayer_Line so that the FindField checks
                ' below see the class as it is after AllFieldsOk.
                pFeatureLayer = pApLayer_Line.pLayer
                pInputTable = pFeatureLayer.FeatureClass
            End If
            ' Any field still missing is added with AddField_management. The arguments follow the
            ' tool's order: table, name, type, precision, scale, length, alias, nullable,
            ' required, domain.
            For Each pOutField As ApField In pDerivedFields.Values
                If Not pOutField Is Nothing AndAlso pInputTable.FindField(pOutField.Name) < 0 Then
                    Dim fieldargs As IVariantArray = New VarArray
                    fieldargs.Add(inputGPV_LineFC.GetAsText)
                    fieldargs.Add(pOutField.Name)
                    Select Case pOutField.FieldType
                        ' A double of width 12 with 4 decimals becomes precision 12 and scale 4.
                        ' Single fields and any type not listed are also created as DOUBLE.
                        Case esriFieldType.esriFieldTypeDouble
                            fieldargs.Add("DOUBLE")
                            fieldargs.Add(pOutField.FieldWidth)
                            fieldargs.Add(pOutField.Decimals)
                            fieldargs.Add("")
                        Case esriFieldType.esriFieldTypeString
                            ' Text fields pass their width as the length argument instead of the
                            ' precision argument.
                            fieldargs.Add("TEXT")
                            fieldargs.Add("")
                            fieldargs.Add("")
                            fieldargs.Add(pOutField.FieldWidth)
                        Case esriFieldType.esriFieldTypeDate
                            fieldargs.Add("DATE")
                            fieldargs.Add("")
                            fieldargs.Add("")
                            fieldargs.Add("")
                        Case esriFieldType.esriFieldTypeInteger
                            fieldargs.Add("LONG")
                            fieldargs.Add(pOutField.FieldWidth)
                            fieldargs.Add("")
                            fieldargs.Add("")
                        Case esriFieldType.esriFieldTypeSmallInteger
                            fieldargs.Add("SHORT")
                            fieldargs.Add(pOutField.FieldWidth)
                            fieldargs.Add("")
                            fieldargs.Add("")
                        Case esriFieldType.esriFieldTypeSingle
                            fieldargs.Add("DOUBLE")
                            fieldargs.Add(pOutField.FieldWidth)
                            fieldargs.Add(pOutField.Decimals)
                            fieldargs.Add("")
                        Case Else
                            fieldargs.Add("DOUBLE")
                            fieldargs.Add(pOutField.FieldWidth)
                            fieldargs.Add(pOutField.Decimals)
                            fieldargs.Add("")

                    End Select

                    fieldargs.Add(pOutField.AliasName)
                    fieldargs.Add("NULLABLE")
                    fieldargs.Add("")
                    fieldargs.Add(pOutField.DomainName)
                    ' Runs synchronously on a separate GeoProcessor; the first failing field ends
                    ' the run with the tool's messages.
                    Dim retval As IGeoProcessorResult = CUGeoproc.Execute("AddField_management", fieldargs, Nothing)
                    If retval.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                        strError = ApConfigGP.ReturnGPMessages(retval)
                        message.AddError(2, strError)
                        Exit Sub
                    End If
                End If
            Next

            ' Errors from the layer resolution are checked once more here; its output warnings
            ' are reported after the missing fields have been added.
            If strError <> "" Then

                message.AddError(2, strError)
                Exit Sub
            End If

            If strOutputError <> "" Then
                message.AddWarning(strOutputError)
            End If

            ' ExtractParams receives the resolved layers, the expanded field list and the parent
            ' map. sLineParams returns warning text and strError returns failures.
            message.AddMessage("Performing line segment parameters computation...")
            Call ExtractParams.ComputeLineSegmentParameters(pApLayers_Line, inputGPV_Datapath.GetAsText, m_configNodeName, _
                                                "Compute Line Segment Parameters", False, sLineParams, strError, pAdditionalFields, _
                                                DataPath, pParentMap, "", False, Nothing, message)

            If sLineParams <> "" Then
                message.AddWarning(sLineParams)
            End If


            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            'Write to file the contents of the fields in the publishing field for the geoprocessing tools
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", inputGPV_Datapath.GetAsText, "")

        Catch ex As Exception
            ' The full exception text, including the stack trace, is reported as an error.
            message.AddError(2, ex.ToString())
        Finally
            'remember to release com interop
            If Not pSr Is Nothing Then
                Marshal.ReleaseComObject(pSr)
                pSr = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the function name through the tool's factory using the same string as Name.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryName.GetFunctionName("ComputeLineSegmentParameters")

        End Get
    End Property
    ''' <summary>
    ''' No custom renderer; the default drawing is used.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' Always reports the tool as licensed; the Spatial Analyst check happens in Execute.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' No custom dialog; the standard geoprocessing dialog is used.
    ''' </summary>
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Leaves the messages produced by InternalValidate unchanged; any exception here is only
    ''' written to the log.
    ''' </summary>
    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim Messages_ As IGPMessage = Messages

            Messages_.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current values as m_parameters. When a line input is set, it shapes the output
    ''' parameter from a Line template (HYDROID required, DRAINID unchecked) and the configured
    ''' layer, copies the input into the output, and applies environment settings.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim inputParameter As IGPParameter
            m_parameters = paramvalues
            Dim inputGPV_lineFC As IGPValue
            Dim pOutputFC_Lines As IGPValue
            Dim pOutputFC_LinesParam As IGPParameter

            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLineParams As ApLayer = pApLayers.Create("Line", True)
            Dim pFields As ApFields = pApLineParams.Fields
            Dim pCatField As ApField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            pFields.Add(pCatField, pCatField.TagName)
            pCatField = pFields.Create("DRAINID", ApField.ApFieldMustExist.DontCheck)
            pFields.Add(pCatField, pCatField.TagName)
            pApLayers.Add(pApLineParams, pApLineParams.TagName)

            inputParameter = paramvalues.Element(m_lineIndex)
            inputGPV_lineFC = m_gpUtilities.UnpackGPValue(inputParameter)
            ' An empty input leaves the output parameter as it was.
            If Not inputGPV_lineFC.IsEmpty Then
                pOutputFC_LinesParam = paramvalues.Element(m_outputFCIndex)
                pApLineParams = pApLayers.GetApLayerByTagName("Line")

                Dim outputName As String = ""
                Dim pConfigLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLineParams.TagName, outputName, True, ApLayer.ApLayerType.JustLayer, _
                                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pOutputFC_LinesParam, pApLineParams, pConfigLayer)

                ApConfigGP.UpdateOutputDETableWithInput(inputParameter, pOutputFC_LinesParam)

                ' The names are swapped from here on: pOutputFC_Lines holds the input value and
                ' inputGPV_lineFC holds the output value.
                pOutputFC_Lines = m_gpUtilities.UnpackGPValue(inputParameter)
                inputGPV_lineFC = m_gpUtilities.UnpackGPValue(pOutputFC_LinesParam)

                ApConfigGP.UpdateOutputProperties(pEnvMgr, pOutputFC_Lines, inputGPV_lineFC)

                ' Writes the updated output value back so that validation and the dialog see it.
                m_gpUtilities.PackGPValue(inputGPV_lineFC, pOutputFC_LinesParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Has no Implements clause and an empty body, so it returns Nothing; the tool's validation
    ''' goes through Validate.
    ''' </summary>
    Public Function Validate1(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages


    End Function

    ''' <summary>
    ''' Empty body with no Implements clause; the tool runs through Execute.
    ''' </summary>
    Public Sub Execute1(paramvalues As IArray, TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages)

    End Sub

    ''' <summary>
    ''' Empty body, so it returns Nothing; GetRenderer serves the interface.
    ''' </summary>
    Public Function GetRenderer1(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    ''' <summary>
    ''' Empty body, so it returns False; IsLicensed serves the interface.
    ''' </summary>
    Public Function IsLicensed1() As Boolean

    End Function

    ''' <summary>
    ''' This private property and the ones after it have empty getters and return their type's
    ''' default value; the interface is served by the members without the "1" suffix.
    ''' </summary>
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Private ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As IArray
        Get
        End Get
    End Property

End Class
