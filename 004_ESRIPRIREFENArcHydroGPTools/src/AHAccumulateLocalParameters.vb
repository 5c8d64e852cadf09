Imports System.Xml
Imports System.Collections

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Public Class AHAccumulateLocalParameters
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class members"

#Region "tool definitions"

    ''' <summary>
    ''' Identifiers for the tool's COM class, interface and events. They must stay stable once the
    ''' tool is registered.
    ''' </summary>
    Public Const ClassId As String = "2b1dc0f3-0169-4881-8811-051a8b192f70"
    Public Const InterfaceId As String = "039b80ce-e3b8-4178-b178-77000202f23c"
    Public Const EventsId As String = "94633e74-abcf-4040-b246-a95365c010e3"

    Private m_metaDataFile As String = "AccumulateLocalParameters_archydro.xml"
    ''' <summary>
    ''' Topic number inside arc_hydro_toolbox.chm, which HelpFile returns.
    ''' </summary>
    Private m_helpContextID As Long = 60020017
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    Dim m_apProgMgr As ApFramework.ApProgworkMgr
    Dim m_configNodeName As String
    Private m_tracetypeIndex As Integer
    Private m_tracelayerindex As Integer
    Private m_tracelayernextdownfieldIndex As Integer
    Private m_sourcelayerIndex As Integer
    Private m_targetoutputIndex As Integer
    ''' <summary>
    ''' Zero selects the normal configuration-driven path in ParameterInfo and UpdateParameters.
    ''' </summary>
    Private m_iInitTool As Integer = 0
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray
    Private m_attributesIndex As Integer
    Private m_sourceparamprefixIndex As Integer
    Private m_accparamprefixIndex As Integer
    Private m_sourcelayerPrevious As String
    Private Const C_SplitFT = "_FS" 'in tool AHTraceDownstreamWeightedAccumulation, suffix used for temp feature class
    Private idebug As Integer
#End Region

#End Region

#Region "required member functions for the IGPFunction"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "AccumulateLocalParameters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Accumulate Local Parameters" 'GPFunction
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Try
                Dim [paramArray] As IArray

                Dim sTagName As String

                ' m_iInitTool = 0 is the normal path, where the configuration is loaded. Any other
                ' value builds parameters without config layers and returns the cached array on
                ' later calls.
                If m_iInitTool = 0 Then
                    If (m_gpUtilities Is Nothing) Then

                        m_gpUtilities = New GPUtilitiesClass()

                    End If

                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                    If (m_apProgMgr Is Nothing) Then

                        m_apProgMgr = New ApFramework.ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                    Else
                        'check if tool in toolbox belongs to the RasterRef prog work
                        'if m_progmgr has been previously set (map doc opened and mapped to xml)
                        'and you reopen a different map document, m_progmgr does not change and
                        'tool name will be from other doc.

                        'look for the map name in Map index file
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If Not m_parametersInit Is Nothing Then

                        Return m_parametersInit

                    End If
                End If

                ' Parameter order is fixed at 0 to 6. The m_*Index fields set after each Add are
                ' what Execute and UpdateParameters use to read values, so reordering means
                ' updating them too.
                [paramArray] = New ESRI.ArcGIS.esriSystem.ArrayClass()

                Dim pGPParam As IGPParameterEdit3 = New GPParameterClass
                Dim pGPFeatureLayerParam As IGPParameterEdit3 = New GPParameterClass
                Dim pGPMultiValueType As IGPMultiValueType

                'traceLayer (can not use existing system layer because there is no hydroid)
                Dim pLayer As ApLayer = Nothing
                If m_iInitTool = 0 Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TraceLayer", sTagName, True, ApLayer.ApLayerType.FeatureLayer, _
                                                    esriGeometryType.esriGeometryPoint)

                End If
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_tracinglayer_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(pGPParam)
                m_tracelayerindex = 0

                'TraceNextDownField
                pGPParam = New GPParameterClass
                pGPParam = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(), "", "nextDownID_field", "NextDownID Field")
                ' this is the only way the param name and dependancies were not getting set right
                pGPParam.AddDependency("in_tracinglayer_features")
                [paramArray].Add(pGPParam)
                m_tracelayernextdownfieldIndex = 1

                'sourcelayer
                pLayer = Nothing
                If m_iInitTool = 0 Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SourceLayer", sTagName, True, ApLayer.ApLayerType.FeatureLayer, _
                                                            esriGeometryType.esriGeometryPoint)

                End If
                ' If the configuration has no SourceLayer, a bare feature class definition is
                ' used, so the required parameter still exists.
                If pLayer Is Nothing Then
                    pLayer = New ApLayer
                    pLayer.TagName = "SourceLayer"
                    pLayer.LayerType = ApLayer.ApLayerType.FeatureClass

                End If
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_sourcelayer_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(pGPParam)
                m_sourcelayerIndex = 2

                'attributes
                Dim pGPStringType As IGPDataType = New GPStringTypeClass
                Dim pGPValues As IGPMultiValue = New GPMultiValueClass
                pGPValues.MemberDataType = pGPStringType
                Dim pGPCodedValueDomain As New GPCodedValueDomain
                Dim xnSources As XmlNode
                Dim pApFields As ApFramework.ApFields = New ApFramework.ApFields()
                ' Only configured fields with a non-blank ACCUMULATE parameter become choices. The
                ' field name serves as both code and label.
                If Not (Me.m_configNodeName Is Nothing) Then
                    xnSources = m_apProgMgr.GetFunctionParamNode(Me.m_configNodeName, "WshParams", "ApFields")
                    If Not (xnSources Is Nothing) Then pApFields = m_apProgMgr.GetApFields(xnSources)
                    For Each pApField As ApFramework.ApField In pApFields.Values

                        Dim dOptionalParams As ApFramework.dCollection
                        dOptionalParams = pApField.GetAdditionalParams()
                        If Not (dOptionalParams Is Nothing) Then

                            If Trim(UCase(dOptionalParams.GetValueString("ACCUMULATE"))) <> "" Then
                                pGPCodedValueDomain.AddStringCode(pApField.Name, pApField.Name)
                            End If
                        End If

                    Next
                End If


                pGPMultiValueType = New GPMultiValueTypeClass
                pGPMultiValueType.MemberDataType = pGPStringType

                pGPParam = New GPParameterClass
                With pGPParam
                    .Name = "input_parameters"
                    .DisplayName = "Input Parameters"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Domain = pGPCodedValueDomain
                    .DataType = pGPMultiValueType
                    .Value = pGPValues

                    Dim pUID As New UID
                    pUID.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
                    'NOTE: You can use "{38C34610-C7F7-11D5-A693-0008C711C8C1}" as the guid
                    '      value to get the multivalue control for the Metadata combo edit box parameter.
                    .ControlCLSID = pUID

                End With
                [paramArray].Add(pGPParam)
                m_attributesIndex = 3
                pGPParam = ApConfigGP.GetGPParameterString("", "sourceparamprefix", "Source Parameter Prefix", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(pGPParam)
                m_sourceparamprefixIndex = 4

                pGPParam = ApConfigGP.GetGPParameterString("", "accumulatedparamprefix", "Accumulated Parameter Prefix", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(pGPParam)
                m_accparamprefixIndex = 5

                'TargetOutput FC
                pGPFeatureLayerParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_target_features", "Output Target Features")
                [paramArray].Add(pGPFeatureLayerParam)
                m_targetoutputIndex = 6
                ' The array is cached only on the non-default init path. The normal path rebuilds
                ' it on every call.
                If m_iInitTool <> 0 Then
                    m_parametersInit = [paramArray]

                End If

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces collection so COM objects created while building parameters are released
                ' promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Checks parameter values for the GP framework and, when updateValues is set, refreshes
    ''' dependent parameters first.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            'Set the output schema that is known only after the input parameters are specified.

            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo 'get parameters arrays to be used
            End If

            ' Parameters are updated before InternalValidate so the derived output is known when
            ' it is checked.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)

            End If

            'This method calls IGPFunction2.UpdateMessages with the Geoprocessor environment manager
            'so the GPFunction100 can check environment settings.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)

            'Return the messages.
            Return pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pSpatRefOut As ISpatialReference = Nothing
        Try
            Dim sval As String

            'Get the messages object from the InternalValidate method.
            '
            Dim pValidateMessages As IGPMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            Dim maxSeverity As Integer = pValidateMessages.MaxSeverity
            ' Execute can run without ParameterInfo having loaded the configuration in this
            ' instance, so the progwork manager and config node are resolved again here.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else

                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue
            pGPParam = paramvalues.Element(m_sourceparamprefixIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim sSourceParamPrefix As String = ""
            If pGPValue.GetAsText() <> "" Then
                sSourceParamPrefix = pGPValue.GetAsText()
                If IsNumeric(Left(sSourceParamPrefix, 1)) Then ' if 1 character and numeric   

                End If

            End If
            pGPParam = paramvalues.Element(m_accparamprefixIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim sAccParamPrefix As String = ""
            If pGPValue.GetAsText() <> "" Then
                sAccParamPrefix = pGPValue.GetAsText()
                If IsNumeric(Left(sSourceParamPrefix, 1)) Then ' if 1 character and numeric   

                End If

            End If
            'get attributes
            pGPParam = paramvalues.Element(m_attributesIndex)
            Dim sAttrVal As String = m_gpUtilities.UnpackGPValue(pGPParam).GetAsText()
            'get the optional attributes in a list 
            '
            Dim xnSources As XmlNode
            Dim pApFields As ApFramework.ApFields
            Dim pnewApField As ApFramework.ApField
            xnSources = m_apProgMgr.GetFunctionParamNode(Me.m_configNodeName, "WshParams", "ApFields")
            If Not (xnSources Is Nothing) Then pApFields = m_apProgMgr.GetApFields(xnSources)

            Dim pGeoProcessor As New GeoProcessor
            'create a collection of output fields with mustexist = fieldmatch (if field exists in input field collection
            Dim pNewApFields As New ApFramework.ApFields()
            ' Inside a spec, columns are separated by a space and items by ";".
            Dim sSepCol As String = " "
            Dim sSepMult As String = ";"
            Dim sSourceParamname As String
            Dim sSourceParamNamePrefix As String
            Dim sSourceParamNameNoPrefix As String = ""
            Dim pApFieldSource As ApFramework.ApField
            Dim sSourceParameterWithOpandParams As String
            Dim asAccumParam() As String 'list of one char prefix, values from GP multivalue calling this tool
            Dim sAccumParamtemp As String
            Dim iAccumParam, i1 As Integer
            Dim collColumn As New ApFramework.ApFields
            Dim pField As Field
            Dim sNewFieldName As String = Nothing 'accumulate
            Dim iIndexData As Integer
            Dim sDerivedFieldName As String
            Dim sOutputFieldname As String
            ' The multivalue parameter returns the chosen entries as one ";"-separated string.
            asAccumParam = sAttrVal.Split(";")
            Dim sAccParam1 As String
            sNewFieldName = ""

            For iAccumParam = 0 To asAccumParam.Length - 1
                'make output field
                sAccumParamtemp = asAccumParam(iAccumParam)
                ' Entries are looked up by tag name. Entries with no matching ApField, or with no
                ' ACCUMULATE parameter, are ignored.
                pApFieldSource = pApFields.GetApFieldByTagName(sAccumParamtemp)
                If Not (pApFieldSource Is Nothing) Then
                    Dim dOptionalfields As ApFramework.dCollection = pApFieldSource.GetAdditionalParams()
                    If Not (dOptionalfields Is Nothing) Then
                        sAccumParamtemp = dOptionalfields.GetValueString("ACCUMULATE")
                        sDerivedFieldName = ""

                        If sAccumParamtemp <> "" Then
                            If Not pApFieldSource.ApLayers Is Nothing Then
                                If Not pApFieldSource.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                                    Dim pLayerSourceColumns As ApFramework.ApFields
                                    pLayerSourceColumns = pApFieldSource.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                                    If Not pLayerSourceColumns Is Nothing Then
                                        For Each pApFieldSource2 As ApFramework.ApField In pLayerSourceColumns.Values 'col_names 
                                            ' this is the field required for the source layer

                                            If Not pApFieldSource2 Is Nothing Then

                                                ' Swaps the configured field's tag for each
                                                ' DerivedParams column tag. This turns one
                                                ' ACCUMULATE spec into one spec per derived column,
                                                ' joined with ";". For example, "P SUM P_A" with
                                                ' columns X and Y gives "X SUM P_A;Y SUM P_A".
                                                sSourceParameterWithOpandParams = Replace(sAccumParamtemp, pApFieldSource.TagName, pApFieldSource2.TagName)

                                                If sDerivedFieldName = "" Then
                                                    sDerivedFieldName = sSourceParameterWithOpandParams

                                                Else
                                                    sDerivedFieldName = sDerivedFieldName & sSepMult & sSourceParameterWithOpandParams
                                                End If

                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            If sDerivedFieldName <> "" Then
                                sAccumParamtemp = sDerivedFieldName
                            End If
                            'check if optional attribute in the list
                            sAccumParamtemp = Replace(sAccumParamtemp, "|", sSepMult) 'change separator of multivalue to ;

                            Dim sAccumParamSplit As String()

                            sAccumParamSplit = sAccumParamtemp.Split(sSepMult.ToCharArray())
                            For i1 = 0 To sAccumParamSplit.Length - 1
                                Dim sParamColumn As String()
                                sParamColumn = sAccumParamSplit(i1).Split(sSepCol.ToCharArray())
                                ' Only items with at least three space-separated columns (source,
                                ' operator, output) create an output field. Shorter items are
                                ' skipped here but are still kept in sNewFieldName.
                                If sParamColumn.Length > 2 Then
                                    sAccParam1 = sParamColumn(2)
                                    ' A non-empty accumulated prefix replaces the output column
                                    ' with prefix & source column. For example, prefix "acc" and
                                    ' "AREA SUM AREA_ACC" give "accAREA". String2ApParams builds
                                    ' the same name.
                                    If sAccParamPrefix <> "" Then
                                        sAccParam1 = sAccParamPrefix & sParamColumn(0) 'assuming prefix replaces first character, feaid
                                    End If
                                    sOutputFieldname = sAccParam1
                                    ' Output fields are doubles and are flagged must-not-exist.
                                    ' Layer resolution and AllFieldsOk then check them as new
                                    ' fields on the source feature class.
                                    pnewApField = pNewApFields.Create(sOutputFieldname, ApFramework.ApField.ApFieldMustExist.fieldMustNotExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                                    pnewApField.Required = True
                                    pNewApFields.Add(pnewApField, pnewApField.TagName)


                                End If

                            Next

                            ' Collects every spec into one ";"-joined string. This is the input
                            ' String2ApParams parses, so its column layout must match what that
                            ' function expects.
                            If sNewFieldName = "" Then
                                sNewFieldName = sAccumParamtemp
                            Else
                                sNewFieldName = sNewFieldName & ";" & sAccumParamtemp
                            End If
                        End If

                    End If
                End If
            Next

            ' get the tracing layer
            Dim pGPValueTrace As IGPValue
            pGPParam = paramvalues.Element(m_tracelayerindex)
            pGPValueTrace = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim iDerivationType As Integer = 0


            ' get selected attribute value = from FlowBased, Next Down or to Field to use for the feature they drain to 
            'GP table from fields in source layer
            pGPParam = paramvalues.Element(m_tracelayernextdownfieldIndex)
            Dim sOutFieldName As String = m_gpUtilities.UnpackGPValue(pGPParam).GetAsText()

            'get the source layer
            'GP table from fields in source layer
            Dim pGPValueSource As IGPValue
            pGPParam = paramvalues.Element(m_sourcelayerIndex)
            pGPValueSource = m_gpUtilities.UnpackGPValue(pGPParam)


            ' The source dataset's spatial reference is passed to layer resolution. The COM object
            ' is released in Finally.
            pSpatRefOut = CType(pGPValueSource, IDEGeoDataset).SpatialReference


            ' pLayersGP is keyed by the same tag names as pLayersAP.
            ' GetApLayersByGPValueCollection pairs each layer definition with its GP value through
            ' that key.
            Dim pLayersGP As New Hashtable 'use tagname as key
            Dim pLayersAP As New ApLayers()
            Dim pLayer As ApLayer

            'make output fields as AP fields (AHTraceDownstreamWeightedAccumulation uses a GP multivalue )
            'create copy of source layer
            ' need a trace layer a summary layer and a source layer
            ' make a traceLayer.  

            pLayer = pLayersAP.Create("TraceLayer", True)
            Dim collTL As ApFields = pLayer.Fields
            Dim pField2 As ApField
            ' The trace layer must carry HYDROID and the chosen next-down field, and both are
            ' declared must-exist. Resolution then reports a missing field instead of failing
            ' later in the accumulation.
            pField2 = collTL.Create("HYDROID", ApField.ApFieldMustExist.fieldMustExist)
            collTL.Add(pField2, pField2.TagName)
            ' change this so if the optional field exists dont add it 
            If iDerivationType = 0 Then
                pField2 = collTL.Create(sOutFieldName, ApField.ApFieldMustExist.fieldMustExist)
                collTL.Add(pField2, pField2.TagName)
            End If
            pLayersAP.Add(pLayer, pLayer.TagName)
            pLayersGP.Add(pLayer.TagName, pGPValueTrace)

            'Set up layer collection that will contain data stored in GP multivalue, table views and layers in the map

            pLayer = pLayersAP.Create("SourceLayer", True)
            Dim collSL As ApFields = pLayer.Fields

            pLayersAP.Add(pLayer, pLayer.TagName)
            pLayersGP.Add(pLayer.TagName, pGPValueSource)

            pLayer = pLayersAP.Create("TargetLayer", True)
            ' The target layer takes the output field collection built above, so its fields are
            ' the must-not-exist doubles.
            pLayer.Fields = pNewApFields 'replace field collection with output field collection
            pLayersAP.Add(pLayer, pLayer.TagName)
            pLayersGP.Add(pLayer.TagName, sval)


            Dim sMsg As String
            Dim sMSg1 As String
            Dim iDebug As Integer
            ' A numeric ProgDebug setting overrides the application debug level. If the setting
            ' does not parse, the current level is kept.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug"), iDebug) Then
                iDebug = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = iDebug
            End If
            Dim pApLayersGP As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, pLayersAP, pLayersGP, sMsg, pSpatRefOut)
            ' Any resolution message is treated as fatal, and nothing is written.
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If
            Dim pTraceApLayer As ApLayer = pApLayersGP.GetApLayerByTagName("TraceLayer")
            Dim pTraceFL As IFeatureLayer = CType(pTraceApLayer.pLayer, IFeatureLayer)
            Dim pSourceApLayer As ApLayer = pApLayersGP.GetApLayerByTagName("SourceLayer")
            Dim pSourceFL As IFeatureLayer = CType(pSourceApLayer.pLayer, IFeatureLayer)
            Dim pSourceFC As IFeatureClass = pSourceFL.FeatureClass

            Dim pTemplateFC As IFeatureClass
            Dim pSumTemplateFTData As IFeatureClass
            Dim pSumFL As IFeatureLayer = pSourceFL

            'Note that if the datasets are in different directories, we will want to copy both.
            'The assumption is that the summary layer and the source layer have the same geometry and
            'SR and thus only the source layer will be cloned for the tool.  Later a spatial relationship
            'will be used to relate the source data to the summary areas ( a dissolve followed by a 
            ' spatial join).  A check is made to see if the summary layer (historic data traditionally)

            If Not pTraceApLayer.FullDataPathFC = pSourceApLayer.FullDataPathFC Then
                sMsg = ""
                Dim iRet As Integer
                'check for relationclasses first, if none exists exit
                iRet = CheckRelatedLayer(pTraceFL.FeatureClass, pSourceFC, sMsg)
                If iRet = -1 Then
                    If sMsg = "" Then
                        sMsg = "No relationship was found between " & pTraceApLayer.Name & " and " & pSourceApLayer.Name & "."
                    End If
                    message.AddError(2, sMsg)
                    Exit Sub

                End If

            End If

            ' The summary layer is the source layer itself (pSumFL = pSourceFL). The accumulated
            ' fields therefore go onto the source feature class, and its workspace is the one
            ' checked below.
            pTemplateFC = pSourceFC
            pSumTemplateFTData = pSumFL.FeatureClass

            Dim pDs As IDataset = pTemplateFC

            If pNewApFields.Count > 0 Then
                ApConfigWork.pApProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pSourceApLayer, pNewApFields, pDs.Workspace)
            End If

            Dim pApParamsAdj2 As ApParamFeature.ApParams = Nothing
            Dim sMultipleWeightFields As String = ""

            ' sMultipleWeightFields is the ByRef sMsg of String2ApParams, and any text in it is a
            ' weight conflict. Conflicts can only be detected once all items for the same source
            ' field have been merged.
            pApParamsAdj2 = String2ApParams(sNewFieldName, ";", " ", sSourceParamPrefix, sAccParamPrefix, sMultipleWeightFields) 'won't be able to tell if multiple weight fields are used until here, also deal with multiple op on the same source field

            ' place more meaningful error message here
            If sMultipleWeightFields <> "" Then
                message.AddError(-930, sMultipleWeightFields)
                Exit Sub
            End If

            ' Execute stops on any failure to resolve field indexes. The extra error is added only
            ' when not a single source field was found in the source feature class.
            If Not pApParamsAdj2.UpdateFieldIndex(pTemplateFC, pSumTemplateFTData, sMSg1, message) Then

                Dim sErr As String = ""
                If pApParamsAdj2.NumberOfSourceFieldsFound(sErr) = 0 Then ' if sourcefieldenum=0, maybe should throw back exception....
                    message.AddError(-718, "None of the source fields were found in " & pTemplateFC.AliasName & vbCrLf & sErr)

                End If
                Exit Sub

            End If

            ' HYDROID identifies the trace features and sOutFieldName holds the next-down ID they
            ' drain to. FEATUREID on the source features links them to the trace features.
            ApConfigGPSS.AccumulateAttributes(pSourceFL, pSumFL, pTraceFL, pApParamsAdj2, "HYDROID", sOutFieldName, 12000, "FEATUREID", trackcancel, message, iDebug)

            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' The table of contents is refreshed only when a progwork manager is bound to an open
            ' map.
            If Not (ApConfigGP.ApProgMgrInMap Is Nothing) Then
                'update ArcMap display
                Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_apProgMgr.pMxDoc
                Dim pContentsView As IContentsView

                'Get the content view and make it the current view
                pContentsView = pMxDoc.ContentsView(0)
                pMxDoc.CurrentContentsView = pContentsView

                ' Perform updates
                pMxDoc.UpdateContents()
            End If


        Catch ex As Exception

            ' Any exception is reported to the tool as an error with its full text.
            message.AddError(2, ex.ToString())
        Finally

            If Not pSpatRefOut Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatRefOut)
                pSpatRefOut = Nothing
            End If


        End Try
    End Sub
    ''' <summary>
    ''' Parses the accumulate specs into ApParams. Items are split on ItemSep and columns on
    ''' FieldSep as "source op target [weight]". For example, "AREA SUM AREA_ACC" gives source AREA,
    ''' operator SUM and output AREA_ACC. sourcefieldprefix goes in front of every source name. A
    ''' non-empty targetfieldprefix replaces the target column with prefix &amp; source. Weight
    ''' conflicts come back in sMsg rather than as an exception.
    ''' </summary>
    Function String2ApParams(ByVal sFields As String, Optional ByVal ItemSep As String = ";", Optional ByVal FieldSep As String = " ", _
                           Optional ByVal sourcefieldprefix As String = "", Optional ByVal targetfieldprefix As String = "", _
                           Optional ByRef sMsg As String = "") As ApParamFeature.ApParams
        Dim pNewApParams As New ApParamFeature.ApParams
        Dim [paramArray]() As String
        Dim paramArray2() As String
        Dim pNewApParam As ApParamFeature.ApParam

        Try
            Dim iLenParamArray As Integer
            Dim sParamname As String
            Dim pNewApParamT, pApParamT As ApParamFeature.ApParamT
            Dim iOpType As Integer
            Dim sWeightfield, sOp As String

            'parse string into ap fields
            [paramArray] = sFields.Split(ItemSep.ToCharArray())
            Dim iParam As Integer
            For iParam = 0 To [paramArray].Length - 1
                paramArray2 = [paramArray](iParam).Split(FieldSep.ToCharArray()) ' assuming min of tagname and datatype
                iLenParamArray = paramArray2.Length
                If iLenParamArray > 2 Then
                    sParamname = sourcefieldprefix & paramArray2(0)

                    pNewApParam = Nothing
                    ' Items that repeat a source name merge into one ApParam. Each item adds an
                    ' operator/target pair, so one source field can feed several outputs.
                    If Not pNewApParams.ContainsKey(sParamname) Then
                        pNewApParam = New ApParamFeature.ApParam
                        pNewApParam.Name = sParamname
                        ' tagname to be determined later = sParamname
                        ' name is optional for anything but exact match.....

                        If iLenParamArray > 3 Then 'weight column
                            sWeightfield = paramArray2(3)
                            If sWeightfield <> "#" Then
                                If sWeightfield <> "" Then
                                    pNewApParam.WeightField = sWeightfield
                                End If
                            End If
                            'check that the same weightfield is used for each new tagname
                        End If
                        pNewApParams.Add(sParamname, pNewApParam)
                    Else 'get existing new param
                        pNewApParam = pNewApParams.Item(sParamname)
                        If iLenParamArray > 3 Then 'weight column
                            sWeightfield = paramArray2(3)
                            If sWeightfield <> "#" Then 'outweight
                                If sWeightfield <> "" Then 'weight
                                    ' A weight appearing after SUM or MEAN was already registered
                                    ' unweighted for this source mixes weighted and unweighted
                                    ' results. sMsg is set, and the caller stops on any non-empty
                                    ' message.
                                    If pNewApParam.WeightField = "" Then
                                        For Each pApParamT In pNewApParam.lApParamT
                                            If (pApParamT.OPType = ApParamFeature.ApParamOP.SUM) Or (pApParamT.OPType = ApParamFeature.ApParamOP.MEAN) Then
                                                sMsg = "Cannot have at the same time a weight field or no weight field for a given source field for the operators MEAN and SUM."

                                            End If
                                        Next
                                        pNewApParam.WeightField = sWeightfield
                                    Else 'check that weight fields match
                                        ' Weight names are compared trimmed and
                                        ' case-insensitively, so "Area" and " AREA" count as the
                                        ' same field.
                                        If Trim(UCase(pNewApParam.WeightField)) <> Trim(UCase(sWeightfield)) Then
                                            sMsg = "Different weight fields are used for the same parameter."

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Not pNewApParam Is Nothing Then
                        'add new param type
                        iOpType = ApConfigBasic.EnumGetValue(GetType(ApParamFeature.ApParamOP), paramArray2(1))
                        If targetfieldprefix = "" Then
                            pNewApParamT = New ApParamFeature.ApParamT
                            With pNewApParamT
                                .OPType = iOpType
                                .Name = paramArray2(2)

                            End With
                            ' tagname to be determined later = pNewApParamT.Name

                            pNewApParam.lApParamT.Add(pNewApParamT)
                        Else
                            ' Builds the output name the same way as the field creation in Execute
                            ' (prefix & source column). The parsed target then matches a field
                            ' that was actually created.
                            pNewApParamT = New ApParamFeature.ApParamT
                            With pNewApParamT
                                .OPType = iOpType
                                .Name = targetfieldprefix & paramArray2(0)
                            End With
                            pNewApParam.lApParamT.Add(pNewApParamT)
                        End If
                    End If

                End If
            Next
        Catch ex As System.Exception
            ' A parse error is only logged, and whatever params were built before it are still
            ' returned.
            ApConfig.Write2Log("String2ApParams " & ex.Message)
        End Try
        Return pNewApParams

    End Function

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName

        Get
            Dim pFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return pFunctionFactory.GetFunctionName("AccumulateLocalParameters")
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext

        Get
            Return m_helpContextID

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get

    End Property
    ''' <summary>
    ''' This method is used to determine whether we have the correct license to use this gp tool
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        Return True

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get

    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

            Return Nothing
        End Get

    End Property
#End Region

#Region "required member functions for the IGPFunction2"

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

    Private ReadOnly Property ParameterInfo1() As IArray
        Get
        End Get
    End Property

    ''' <summary>
    ''' Replaces whatever InternalValidate reported for the Input Parameters entry with an empty
    ''' message.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            Dim iIndex As Integer
            iIndex = m_attributesIndex
            Dim pMsg As IGPMessage
            pMsg = Messages.GetMessage(iIndex)

            Messages.ReplaceMessage(iIndex, "")


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes dependent parameters while the dialog is edited. On the non-default init path it
    ''' first fills in preset values.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try

            Dim iIndexParam As Integer
            Dim pGPParam, pGPParam2, pGPParam3 As IGPParameter
            Dim pGPParam4 As IGPParameter3
            Dim pGPValue, pGPValue2 As IGPValue
            Dim pGPValue3 As IGPValue

            'Checking to see if any GP parameters have been set in a GP tool
            'that has been opened in the ArcMap toolbox to automatically populate the GP tool
            'with parameters from the APF input parameters that have been set.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo 'get parameters arrays to be used

                'Check each one of the parameters in the ParameterInfo to see if it has been set 
                'It is expected that the first parameter that has not been set indicates that none
                'of the remaining parameters have not been entered in the tool dialog
                If Not m_parameters Is Nothing Then
                    ' Presets are copied in order until the first parameter that already holds a
                    ' value. From that point on the dialog values are kept.
                    For iIndexParam = 0 To m_parameters.Count - 1 'minus 1 for layertype

                        pGPParam4 = paramvalues.Element(iIndexParam) 'get a gp parameter from the array
                        pGPValue = m_gpUtilities.UnpackGPValue(pGPParam4)

                        If Not pGPValue.GetAsText() = "" Then

                            Exit For
                        End If

                        pGPParam = m_parameters.Element(iIndexParam) 'get a gp parameter from the array
                        pGPValue2 = m_gpUtilities.UnpackGPValue(pGPParam)
                        pGPValue.SetAsText(pGPValue2.GetAsText())
                        m_gpUtilities.PackGPValue(pGPValue, pGPParam4)
                    Next
                End If
            End If

            'make sure we have the current parameters to work with and handle all subsequent tools as copies 
            m_parameters = paramvalues

            'populate output feature class data type so you can set a new name in UI for output
            pGPParam = paramvalues.Element(m_sourcelayerIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            If Not pGPValue.IsEmpty Then
                Dim a As String = pGPValue.GetAsText 'return name

            End If


            pGPParam = paramvalues.Element(m_sourcelayerIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            ' Output schema follows the source layer, so the output is updated only when a source
            ' is chosen.
            If Not pGPValue.IsEmpty Then

                'Create a copy of the value so we decode the value of the copy.
                pGPValue3 = CType(pGPValue, IClone).Clone

                'Decode the table, so the name of the layer file(or featureclass) that is coming
                'in from the table view instead of the personal GDB gp table
                m_gpUtilities.DecodeDETable(pGPValue3)

                'Create a copy of the output parameter, so we can create a DE dataset

                pGPParam2 = paramvalues.Element(m_targetoutputIndex)
                ApConfigGP.UpdateOutputDETableWithInput(pGPParam, pGPParam2)

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    'The GP framework does not call this method. Use Validate.
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region
    ''' <summary>
    ''' Returns 0 when some relationship class on the trace feature class has the summary class as
    ''' origin or destination, matched by alias name. Otherwise it returns -1, and different
    ''' workspace paths also set exmessage. An exception is swallowed and also yields -1 with
    ''' exmessage unchanged.
    ''' </summary>
    Private Function CheckRelatedLayer(ByRef pFCTrace As IFeatureClass, ByRef pSummaryFC As IFeatureClass, ByRef exmessage As String) As Integer
        CheckRelatedLayer = -1
        Dim prelClass As IRelationshipClass
        Try


            Dim pSummaryFD As IDataset = pSummaryFC
            Dim ptracefd As IDataset = pFCTrace
            ' Workspaces are compared by path name, so two connections to the same data under
            ' different paths count as different.
            If pSummaryFD.Workspace.PathName <> ptracefd.Workspace.PathName Then
                exmessage = pFCTrace.AliasName & " and " & pSummaryFC.AliasName & " must belong to the same workspace."
                Return CheckRelatedLayer

            End If

            Dim pRClassEnum As IEnumRelationshipClass

            pRClassEnum = (pFCTrace.RelationshipClasses(ESRI.ArcGIS.Geodatabase.esriRelRole.esriRelRoleAny))

            prelClass = pRClassEnum.Next
            While Not prelClass Is Nothing

                If prelClass.OriginClass.AliasName = pSummaryFC.AliasName Then
                    CheckRelatedLayer = 0
                    Exit Function
                ElseIf prelClass.DestinationClass.AliasName = pSummaryFC.AliasName Then
                    CheckRelatedLayer = 0
                    Exit Function
                End If
                prelClass = pRClassEnum.Next

            End While
        Catch ex As Exception

        End Try
    End Function

End Class
