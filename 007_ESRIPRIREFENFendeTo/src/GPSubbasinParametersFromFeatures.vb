' Computes, for each subbasin feature, an area-weighted value of a numeric field from a parameter
' polygon layer and writes it to the subbasin field of a chosen parameter tag. ParameterInfo loads
' the configuration, gathers tag fields from the common block and from the current loss and
' transform methods, and fixes the order of five parameters that Validate, UpdateParameters and
' Execute read back by stored index. Execute resolves the two input layers and hands them to
' SubbasinParamsFromFeaturesWk. That method builds or reuses an intersect holding per-piece keys
' and area percentages, links it to both inputs through in-memory relationships, and sums
' percentage times value per subbasin. Failures travel back as message text rather than
' exceptions.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Xml

Public Class GPSubbasinParametersFromFeatures
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Shared geoprocessor that runs the Intersect and DeleteField tools in the worker; its
    ''' AddOutputsToMap setting is switched on for the intersect and put back afterwards.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created only inside ParameterInfo, so Validate, UpdateParameters and Execute rely on
    ''' ParameterInfo having run on this instance first.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Parameter array handed to InternalValidate; filled lazily from ParameterInfo and replaced
    ''' with the live values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    Private m_metaDataFile As String = "SubbasinParametersFromFeatures_geohms.xml"
    Private m_helpContextID As Long = 60030018

    ' local configuration for geohms
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String

    ''' <summary>
    ''' Configuration manager, reloaded at the start of both ParameterInfo and Execute: taken from
    ''' the map when one is attached, otherwise built from BrinoDor.xml in the application path.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array ParameterInfo builds (0 subbasin layer, 1 parameter layer, 2 tag, 3
    ''' field, 4 output); Execute and UpdateParameters read values back by these, so they must
    ''' follow any reordering.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_paramLayerIndex As Integer
    Private m_paramTagIndex As Integer
    Private m_paramFieldIndex As Integer
    Private m_outputIndex As Integer

    Private m_utilsGen As New ApUtilsGen
    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Tag fields from the common SubbasinParams block, the current loss methods and the current
    ''' transform methods; ParameterInfo fills them and merges each into m_apFieldsSubbasin.
    ''' </summary>
    Private m_paramApFields As ApFields
    Private m_lossParamApFields As ApFields
    Private m_transformParamApFields As ApFields
    ''' <summary>
    ''' Union of all tag fields, each recreated as an optional Double field; it is never cleared,
    ''' and the tag check before each Add keeps a tag from entering twice across repeated
    ''' ParameterInfo calls.
    ''' </summary>
    Private m_apFieldsSubbasin As New ApFields

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SubbasinParametersFromFeatures"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Subbasin Parameters From Features"
        End Get
    End Property

    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks up this tool's name object through the GeoHMS factory by the same string that
            ' Name returns.
            Dim pFac As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return pFac.GetFunctionName("SubbasinParametersFromFeatures")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim paramNode As XmlNode
            Dim lossMethodsNode As XmlNode
            Dim lossMethodNode As XmlNode
            Try
                'Get the GP utilities
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' load configuration settings
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                ' If no manager is attached to the map, settings come from BrinoDor.xml in the
                ' application path and there is no map element name.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Parameters are appended in a fixed order and each Add is followed by recording
                ' its position in the matching index field.
                Dim pParam As IGPParameterEdit3
                Dim paramArr As New ESRI.ArcGIS.esriSystem.ArrayClass

                'First parameter
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pOutParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim sTargetDataset As String = ""
                ' The subbasin layer parameter is described from the configured 'Subbasin' layer
                ' and becomes required input 0.
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", sTargetDataset, True, ApLayer.ApLayerType.FeatureLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subbasin_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(pParam)
                m_subbasinIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "ParamLayer", sTargetDataset, True, ApLayer.ApLayerType.FeatureLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_param_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(pParam)
                m_paramLayerIndex = 1

                ' find the ApFields for Subbasin
                paramNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "", "")
                If paramNode IsNot Nothing Then m_paramApFields = m_apProgMgr.GetApFields(paramNode)

                ' Find ApFields for all LossMethods
                ' add the parameters field to list, if the parameter does not exists
                lossMethodsNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "LossMethods", "", "")
                If lossMethodsNode IsNot Nothing Then
                    For ilayer = 0 To lossMethodsNode.ChildNodes.Count - 1
                        lossMethodNode = lossMethodsNode.ChildNodes.Item(ilayer)
                        ' Only method nodes whose Current attribute reads exactly "True"
                        ' contribute; the first such method's ApFields object becomes the list and
                        ' later ones only add tags not yet in it, so the first definition of a
                        ' repeated tag wins. Example: current methods with tags A,B and B,C give
                        ' A,B,C with B from the first.
                        If lossMethodNode.Attributes IsNot Nothing AndAlso lossMethodNode.Attributes.GetNamedItem("Current") IsNot Nothing AndAlso lossMethodNode.Attributes.GetNamedItem("Current").InnerXml = "True" Then
                            paramNode = lossMethodNode.SelectSingleNode("ApFields[@TagName='ApFields']")
                            If paramNode IsNot Nothing Then
                                Dim apFields As ApFields = m_apProgMgr.GetApFields(paramNode)
                                If m_lossParamApFields Is Nothing Then
                                    m_lossParamApFields = apFields
                                Else
                                    For Each field As ApField In apFields.Values
                                        If m_lossParamApFields.GetApFieldByTagName(field.TagName) Is Nothing Then
                                            m_lossParamApFields.Add(field, field.TagName)
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    Next

                End If

                ' Find ApFields for all TransformMethods
                ' add the parameters field to list, if the parameter does not exists
                Dim transMethodsNode As XmlNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "TransformMethods", "", "")
                If transMethodsNode IsNot Nothing Then
                    For ilayer = 0 To transMethodsNode.ChildNodes.Count - 1
                        Dim transMethodNode As XmlNode = transMethodsNode.ChildNodes.Item(ilayer)
                        ' Same merge rule as the loss methods: current methods only, first
                        ' definition of a tag kept.
                        If transMethodNode.Attributes IsNot Nothing AndAlso transMethodNode.Attributes.GetNamedItem("Current") IsNot Nothing AndAlso transMethodNode.Attributes.GetNamedItem("Current").InnerXml = "True" Then
                            paramNode = transMethodNode.SelectSingleNode("ApFields[@TagName='ApFields']")
                            If paramNode IsNot Nothing Then
                                Dim apFields As ApFields = m_apProgMgr.GetApFields(paramNode)
                                If m_transformParamApFields Is Nothing Then
                                    m_transformParamApFields = apFields
                                Else
                                    For Each field As ApField In apFields.Values
                                        If m_transformParamApFields.GetApFieldByTagName(field.TagName) Is Nothing Then
                                            m_transformParamApFields.Add(field, field.TagName)
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    Next

                End If

                ' With none of the three lists found, the tool returns the two layer parameters
                ' plus one string parameter carrying the configuration error, and the tag, field
                ' and output indices are left unset.
                If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing And m_transformParamApFields Is Nothing Then
                    pParam = ApConfigGP.GetGPParameterString("", "parameter", "SubbasinParams node under ApFunctions not defined correctly!", _
                        ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                        ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                    paramArr.add(pParam)
                    Return paramArr
                End If

                Dim apLayers As New ApLayers
                Dim apField As ApField
                Dim i As Integer = 0
                ' The tag array starts with one slot and grows by ReDim Preserve in the order
                ' common, loss, transform; if the lists exist but hold no fields it keeps a single
                ' unset element. A tag present in two lists appears twice here but only once in
                ' m_apFieldsSubbasin.
                Dim paramTagNames(0) As String
                If m_paramApFields IsNot Nothing Then
                    For Each apField In m_paramApFields.Values
                        ReDim Preserve paramTagNames(i)
                        paramTagNames(i) = apField.TagName
                        i = i + 1
                        ' copy field to subbasin T class
                        apField = m_apFieldsSubbasin.Create(apField.TagName, ApField.ApFieldMustExist.Optional, esriFieldType.esriFieldTypeDouble)
                        If m_apFieldsSubbasin.GetApFieldByTagName(apField.TagName) Is Nothing Then m_apFieldsSubbasin.Add(apField, apField.TagName)
                    Next
                End If

                If m_lossParamApFields IsNot Nothing Then
                    For Each apField In m_lossParamApFields.Values
                        ReDim Preserve paramTagNames(i)
                        paramTagNames(i) = apField.TagName
                        i = i + 1
                        ' copy field to subbasin T class
                        apField = m_apFieldsSubbasin.Create(apField.TagName, ApField.ApFieldMustExist.Optional, esriFieldType.esriFieldTypeDouble)
                        If m_apFieldsSubbasin.GetApFieldByTagName(apField.TagName) Is Nothing Then m_apFieldsSubbasin.Add(apField, apField.TagName)
                    Next
                End If

                If m_transformParamApFields IsNot Nothing Then
                    For Each apField In m_transformParamApFields.Values
                        ReDim Preserve paramTagNames(i)
                        paramTagNames(i) = apField.TagName
                        i = i + 1
                        ' copy field to subbasin T class
                        apField = m_apFieldsSubbasin.Create(apField.TagName, ApField.ApFieldMustExist.Optional, esriFieldType.esriFieldTypeDouble)
                        If m_apFieldsSubbasin.GetApFieldByTagName(apField.TagName) Is Nothing Then m_apFieldsSubbasin.Add(apField, apField.TagName)
                    Next
                End If

                Dim parameterDomain As IGPDomain

                ' The tag choices become a string domain, so the user can pick only configured
                ' tags.
                parameterDomain = ApConfigGP.ReturnStringDomain(paramTagNames)
                pParam = ApConfigGP.GetGPParameterStringDomain(parameterDomain, "", "param_tag", "Parameter Tag", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.add(pParam)
                m_paramTagIndex = 2

                ' find all numeric field (integer, double, long ...) in in_param_features

                parameterDomain = ApConfigGP.ReturnNumericFieldDomain
                ' The field parameter offers only numeric fields and depends on in_param_features,
                ' so its choices follow the selected parameter layer.
                pParam = ApConfigGP.GetGPParameterField(parameterDomain, "", "param_field", "Parameter Field", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                ' dependent on in_param_features
                pParam.AddDependency("in_param_features")
                paramArr.add(pParam)
                m_paramFieldIndex = 3

                ' out_subbasin_features
                pOutParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", "Output Subbasin Features")
                paramArr.add(pOutParam)
                m_outputIndex = 4

                Return paramArr
            Catch ex As Exception
                ' On any exception the error is logged and the getter falls through, returning
                ' Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")

            Finally
                paramNode = Nothing
                lossMethodsNode = Nothing
                lossMethodNode = Nothing
                ' Forces a collection so COM wrappers from configuration loading are finalized
                ' before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The first Validate call builds the parameter list, which also creates m_gpUtilities
            ' needed by InternalValidate below.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            ' UpdateParameters runs before InternalValidate so validation sees the refreshed field
            ' description and derived output.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Exceptions become a single error message instead of propagating to the framework.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim vaParam As IGPParameter
            Dim vaValue As IGPValue
            m_parameters = paramvalues

            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField

            ' Builds a throwaway 'Subbasin' layer description whose fields are all tag fields
            ' marked optional, so none of them is demanded from the input.
            apLayer = apLayers.Create("Subbasin", True)
            apFields = apLayer.Fields
            For Each apField In m_apFieldsSubbasin.Values
                ' MustExist is set on the same field objects held in m_apFieldsSubbasin.
                apField.MustExist = ApField.ApFieldMustExist.Optional
                apFields.Add(apField, apField.TagName)
            Next
            apLayers.Add(apLayer, apLayer.TagName)

            vaParam = paramvalues.Element(m_subbasinIndex)
            vaValue = m_gpUtilities.UnpackGPValue(vaParam)
            ' Field information is applied only once a subbasin input has been chosen; the output
            ' is refreshed from vaParam either way.
            If Not vaValue.IsEmpty Then
                ApConfigGP.UpdateGPParameterWithFields(vaParam, apLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayer.TagName, "", True, _
                        ApLayer.ApLayerType.FeatureLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing))
            End If

            Dim vaOutput As IGPParameter
            vaOutput = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(vaParam, vaOutput)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")

        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Returns early when the messages carry an error; otherwise nothing is added, so the
            ' messages from InternalValidate stand as they are.
            If CType(Messages, ESRI.ArcGIS.Geodatabase.IGPMessage).IsError Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' load configuration settings
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel
            Dim sMessage As String

            Dim htLayers As New Hashtable
            Dim apLayers As New ApLayers
            ' intersect subbasin and param layers, join two tables and copy field value from ParamLayer to subbasin
            ' only one(uniq) subbasin per outlet
            Dim v1 As IGPValue
            Dim vaParam As IGPParameter

            ' loading water shed
            ' only load subbasin_ID field, which is unique to subbasin
            vaParam = paramvalues.Element(m_subbasinIndex)
            Dim vaSubbasins As IGPValue = m_gpUtilities.UnpackGPValue(vaParam)

            Dim apLayer As ApLayer = apLayers.Create("Subbasin", True)
            Dim apFields As ApFields = apLayer.Fields
            ' mustexist is not exist, add all HMSConfig.SubbasinFields to xml node
            Dim apField As ApField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            For Each apField In m_apFieldsSubbasin.Values
                apField.MustExist = ApField.ApFieldMustExist.Optional
                apFields.Add(apField, apField.TagName)
            Next
            apLayers.Add(apLayer, apLayer.TagName)
            ' htLayers pairs each layer tag with its GP value so GetApLayersByGPValueCollection
            ' can resolve both inputs into layers in one call.
            htLayers.Add(apLayer.TagName, vaSubbasins)

            ' loading param layer
            vaParam = paramvalues.Element(m_paramLayerIndex)
            v1 = m_gpUtilities.UnpackGPValue(vaParam)
            ' The parameter layer is described with no fields; its numeric field is located by
            ' name inside the worker.
            apLayer = apLayers.Create("ParamLayer", True)
            apFields = apLayer.Fields
            apLayers.Add(apLayer, apLayer.TagName)
            htLayers.Add(apLayer.TagName, v1)

            ' get the name of the parametr feature class and fieldname
            vaParam = paramvalues.Element(m_paramTagIndex)
            Dim vParamTag As IGPValue = m_gpUtilities.UnpackGPValue(vaParam)
            vaParam = paramvalues.Element(m_paramFieldIndex)
            Dim vParamField As IGPValue = m_gpUtilities.UnpackGPValue(vaParam)

            sMessage = ""
            Dim apLayersGP As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apLayers, htLayers, sMessage, Nothing, "")
            ' Any text in sMessage stops execution with an error before the worker runs.
            If Not sMessage = "" Then
                message.AddError(2, sMessage)
                Exit Sub
            End If

            ' intersect layers, create join and calculate parameters into output layer 
            SubbasinParamsFromFeaturesWk(apLayersGP, vParamTag.GetAsText, vParamField.GetAsText, m_mapElementName, ApConfigBasic.ProgDebugLevel, _
                       trackcancel, message, sMessage)

            ' Success is judged from sMessage, not from the worker's return value; any text left
            ' there is reported as an error, whether it came from the shape-file check, a cancel,
            ' a GDBHelper call or the worker's catch.
            If Not sMessage = "" Then
                message.AddError(2, sMessage)
                Exit Sub
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            message.AddError(2, ex.ToString)

        Finally

            ' Clearing the common and loss lists means the next ParameterInfo call starts them
            ' fresh from the configuration instead of merging into the old ones.
            m_paramApFields = Nothing
            m_lossParamApFields = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Returns a success text naming the field, or the error text, which is also passed back
    ''' through exMessage for Execute to check; trackcancel allows cancelling during the area loop
    ''' and messages receives progress lines.
    ''' </summary>
    Private Function SubbasinParamsFromFeaturesWk(ByVal apLayers As ApLayers, ByVal paramTagName As String, ByVal paramFieldName As String, ByVal mapName As String, ByVal debug As Integer, _
                    ByRef trackcancel As ITrackCancel, _
                    ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pSubFeature As IFeature, pParamFeature As IFeature, pSubbasinFeats As IFeatureCursor = Nothing
        Dim pNewParamFeature As IFeature
        Dim pDsSubBasin As IDataset
        Dim fldSubbasin As Long, fldParamValue As Long, fldParamValue2 As Long
        Dim fldFromPct As Long, fldToPct As Long
        Dim pParamValue As Object, pParamValue2 As Object
        Dim pFeaturelayer As IFeatureLayer = Nothing, pRelParamClass As IRelationshipClass = Nothing
        Dim pRelSubClass As IRelationshipClass = Nothing
        Dim pRelateFeats As ISet
        Dim pRelatedParamRec As ISet
        Dim pSubFeatCursor As IFeatureCursor
        Dim paramResults As String
        Dim lCounter As Long = 0
        Dim fromParamField As Long, toParamField As Long
        Dim pFiltDataset As IDataset
        Dim pDataCursor As ICursor = Nothing

        Try
            Dim apLayer As ApLayer
            Dim apParamLayer As ApLayer

            ' load subbasin layer and parameter layer
            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim pSubbasinLayer As IFeatureLayer = apLayer.pLayer

            Dim pSubbasinClass As IFeatureClass = pSubbasinLayer.FeatureClass
            ' Field indices are refreshed against the actual subbasin class so apFieldParam.index
            ' below points at the right column.
            apLayer.Fields.UpdateFieldsIndex(pSubbasinClass)

            ' find fields for HYDROID and the parameter
            Dim apFieldsID As ApField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim apFieldParam As ApField = apLayer.Fields.GetApFieldByTagName(paramTagName)

            apParamLayer = apLayers.GetApLayerByTagName("ParamLayer")
            Dim pParamLayer As IFeatureLayer = apParamLayer.pLayer

            Dim pParamClass As IFeatureClass = pParamLayer.FeatureClass
            apParamLayer.Fields.UpdateFieldsIndex(pParamClass)

            Dim geoprocessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            geoprocessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim apUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            apUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            ' dataset can't be a shape file
            pFiltDataset = pParamClass
            ' Parameter classes in a file-system workspace are rejected before any intersect is
            ' attempted.
            If pFiltDataset.Workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                exMessage = "Parameter feature class can not be a shape file. Please export the shape file to a geodatabase and try again!"
                Exit Function
            End If

            pDsSubBasin = pSubbasinClass
            Dim fcWorkspace As IWorkspace = pDsSubBasin.Workspace
            ' if intersect is created already.
            Dim pNewParamFeats As IFeatureClass = Nothing
            Try
                ' The intersect lives beside the subbasins in their target dataset and is named
                ' ParamLayerName_SubbasinName, e.g. Soils_Subbasin. If it opens, it is reused with
                ' its stored keys and percentages; any failure to open leaves it Nothing so it is
                ' built below.
                pNewParamFeats = apUtilities.OpenFeatureClassFromString(fcWorkspace.PathName & "\" & apLayer.TargetDataset & "\" & _
                    apParamLayer.Name & "_" & apLayer.Name)
            Catch ex As Exception
            End Try

            fldParamValue = pParamClass.FindField(pParamClass.OIDFieldName)
            fldSubbasin = pSubbasinClass.FindField(pSubbasinClass.OIDFieldName)
            ' Index of the user's numeric field in the parameter class; it is read from each
            ' related parameter feature.
            fldParamValue2 = pParamClass.FindField(paramFieldName)
            ' if the intersect subbasinlayer_paramlayer not created, create it
            If pNewParamFeats Is Nothing Then

                messages.AddMessage("Intersecting " & pParamClass.AliasName & " with " & apLayer.Name & "...")
                Dim bAddOutputsToMap As Boolean = m_geoProcessor.AddOutputsToMap
                ' AddOutputsToMap is switched on for the intersect and restored after the area
                ' loop or on cancel.
                m_geoProcessor.AddOutputsToMap = True
                Dim pVariantArray As IVariantArray = New VarArrayClass
                Dim outFileString As String = fcWorkspace.PathName & "\" & apLayer.TargetDataset & "\" & apParamLayer.Name & "_" & apLayer.Name
                pVariantArray.Add(pParamClass.AliasName & " ; " & pSubbasinClass.AliasName)
                pVariantArray.Add(outFileString)
                ' ONLY_FID keeps just the FID_ key columns of both inputs, which the joins below
                ' rely on.
                pVariantArray.Add("ONLY_FID")
                m_geoProcessor.Execute("Intersect_analysis", pVariantArray, trackcancel)
                pNewParamFeats = m_gpUtilities.OpenDatasetFromLocation(outFileString)

                If pNewParamFeats.FindField("HydroID_1") <> -1 Then
                    pVariantArray = New VarArrayClass
                    pVariantArray.Add(outFileString)
                    pVariantArray.Add("HydroID_1")
                    m_geoProcessor.Execute("DeleteField_management", pVariantArray, trackcancel)
                End If

                ' KEYFROM and KEYTO hold the source parameter and subbasin OIDs; PCTFROM and PCTTO
                ' hold the piece's share of each source's area.
                GDBHelper.AddFieldToObjectClass(outFileString, "KEYFROM", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFileString, "KEYTO", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFileString, "PCTFROM", "DOUBLE", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFileString, "PCTTO", "DOUBLE", exMessage, False)

                pFeaturelayer = New FeatureLayerClass
                pFeaturelayer.FeatureClass = pNewParamFeats
                ' Joining both inputs onto a layer over the intersect lets one cursor read each
                ' piece with its parameter and subbasin rows; joined columns are addressed as
                ' BrowseName.FieldName.
                GDBHelper.JoinTableToLayer(pFeaturelayer, pParamClass, "FID_" & pParamClass.AliasName, pParamClass.OIDFieldName, exMessage)
                GDBHelper.JoinTableToLayer(pFeaturelayer, pSubbasinClass, "FID_" & pSubbasinClass.AliasName, pSubbasinClass.OIDFieldName, exMessage)

                ' set fromParam and toParam fields
                fldFromPct = pNewParamFeats.FindField("PCTFROM")
                fldToPct = pNewParamFeats.FindField("PCTTO")
                fromParamField = pNewParamFeats.FindField("KEYFROM")
                toParamField = pNewParamFeats.FindField("KEYTO")

                m_gpUtilities.SetupEditSession(pNewParamFeats)

                ' calculate area for both param and subbasin layers


                Dim paramAreaIndex As Long = pParamClass.FindField(pParamClass.AreaField.Name)
                Dim subAreaIndex As Long = pSubbasinClass.FindField(pSubbasinClass.AreaField.Name)
                Dim newAreaIndex As Long = pNewParamFeats.FindField(pNewParamFeats.AreaField.Name)

                messages.AddMessage("Computing area percentage...")

                Dim pParamDataset As IDataset = pParamClass
                Dim pSubDataset As IDataset = pSubbasinClass
                Dim pNewParamDataset As IDataset = pNewParamFeats
                Dim pDataLayer As IDisplayTable = pFeaturelayer
                Dim pDataTable As ITable = pDataLayer.DisplayTable
                pDataCursor = pDataTable.Search(Nothing, False)
                Dim pDataRow As IRow = pDataCursor.NextRow
                Dim pOldParamArea As Double, pNewParamArea As Double
                Dim pSubbasinArea As Double

                Do Until pDataRow Is Nothing

                    ' A cancel closes the edit session and restores AddOutputsToMap before
                    ' leaving, and the message it sets makes Execute report an error.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        m_gpUtilities.CleanupEditSession(False)
                        m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
                        Exit Function
                    End If

                    ' The display row's OID is the intersect feature's OID, since the intersect is
                    ' the layer's base class.
                    pNewParamFeature = pNewParamFeats.GetFeature(pDataRow.OID)
                    pOldParamArea = pDataRow.Value(pDataTable.FindField(pParamDataset.BrowseName & "." & pParamClass.AreaField.Name))
                    pNewParamArea = pDataRow.Value(pDataTable.FindField(pNewParamDataset.BrowseName & "." & pNewParamFeats.AreaField.Name))
                    pNewParamFeature.Value(fromParamField) = pDataRow.Value(pDataTable.FindField(pParamDataset.BrowseName & "." & pParamClass.OIDFieldName))
                    ' Worked example: a 4 km² piece of a 20 km² parameter polygon lying in a 10
                    ' km² subbasin gets PCTFROM 20 and PCTTO 40.
                    pNewParamFeature.Value(fldFromPct) = pNewParamArea / pOldParamArea * 100
                    pNewParamFeature.Store()

                    pSubbasinArea = pDataRow.Value(pDataTable.FindField(pSubDataset.BrowseName & "." & pSubbasinClass.AreaField.Name))
                    pNewParamFeature.Value(toParamField) = pDataRow.Value(pDataTable.FindField(pSubDataset.BrowseName & "." & pSubbasinClass.OIDFieldName))
                    pNewParamFeature.Value(fldToPct) = pNewParamArea / pSubbasinArea * 100
                    pNewParamFeature.Store()

                    lCounter = lCounter + 1
                    ' clean edit session every 1000 record
                    If lCounter = 1000 Then
                        m_gpUtilities.CleanupEditSession(False)
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                        m_gpUtilities.SetupEditSession(pNewParamFeats)
                        lCounter = 0
                    End If

                    pDataRow = pDataCursor.NextRow
                Loop
                m_gpUtilities.CleanupEditSession(False)

                m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
            Else
                ' to get field index  
                fldFromPct = pNewParamFeats.FindField("PCTFROM")
                fldToPct = pNewParamFeats.FindField("PCTTO")
                fromParamField = pNewParamFeats.FindField("KEYFROM")
                toParamField = pNewParamFeats.FindField("KEYTO")

            End If

            messages.AddMessage("Joining 'from' feature class...")
            ' In-memory one-to-one relationships link each piece to its parameter feature by
            ' KEYFROM and to its subbasin by KEYTO; both are released in Finally.
            pRelParamClass = GDBHelper.JoinObjectClassesInMemory(pNewParamFeats, _
                                pParamClass, _
                                esriRelCardinality.esriRelCardinalityOneToOne, _
                                "KEYFROM", pParamClass.OIDFieldName, exMessage)

            messages.AddMessage("Joining 'to' feature class...")
            pRelSubClass = GDBHelper.JoinObjectClassesInMemory(pNewParamFeats, _
                   pSubbasinClass, _
                   esriRelCardinality.esriRelCardinalityOneToOne, _
                   "KEYTO", pSubbasinClass.OIDFieldName, exMessage)

            messages.AddMessage("Computing subbasin parameter...")
            ' for each subbasin feature, calculate params
            m_gpUtilities.SetupEditSession(pSubbasinClass)


            pSubbasinFeats = pSubbasinClass.Search(Nothing, False)
            pSubFeature = pSubbasinFeats.NextFeature

            Do Until pSubFeature Is Nothing

                ' The set holds the intersect pieces whose KEYTO equals this subbasin's OID.
                pRelateFeats = pRelSubClass.GetObjectsRelatedToObject(pSubFeature)
                pRelateFeats.Reset()
                ' all related param features
                pNewParamFeature = pRelateFeats.Next
                ' The sum is PCTTO/100 times the parameter value over all pieces. Pieces with a
                ' null percentage, no parameter feature or a null value add nothing, and the rest
                ' are not rescaled. Example: pieces of 60% at 80 and 40% at 60 give 72; if the 60
                ' were null, 48. A subbasin with no pieces gets 0.
                Dim pWeightedParam As Double = 0
                Do Until pNewParamFeature Is Nothing
                    pParamValue = pNewParamFeature.Value(fldToPct)
                    If Not IsDBNull(pParamValue) Then
                        ' get the param value
                        pRelatedParamRec = pRelParamClass.GetObjectsRelatedToObject(pNewParamFeature)
                        pRelatedParamRec.Reset()
                        pParamFeature = pRelatedParamRec.Next
                        If Not (pParamFeature Is Nothing) Then
                            pParamValue2 = pParamFeature.Value(fldParamValue2)
                            If Not IsDBNull(pParamValue2) Then
                                ' weight the param value by the area percentage
                                pWeightedParam = pWeightedParam + pParamValue / 100 * pParamValue2
                            End If
                        End If
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelatedParamRec)
                        pRelatedParamRec = Nothing
                    End If

                    pNewParamFeature = pRelateFeats.Next
                Loop
                ' The result goes into the column of the chosen tag, found by UpdateFieldsIndex
                ' above.
                pSubFeature.Value(apFieldParam.index) = pWeightedParam
                pSubFeature.Store()
                ' The counter carries over from the area loop, so the first restart here can come
                ' after fewer than 1000 subbasins.
                lCounter = lCounter + 1
                ' clean edit session every 1000 record
                If lCounter = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(pSubbasinClass)
                    lCounter = 0
                End If

                ' Each related set is released per subbasin so COM objects do not pile up over a
                ' long run.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelateFeats)
                pRelateFeats = Nothing
                pSubFeature = pSubbasinFeats.NextFeature

            Loop

            m_gpUtilities.CleanupEditSession(False)
            ' exMessage may have been set by a GDBHelper call during an otherwise complete run;
            ' that text is then returned instead of the success message.
            If exMessage = "" Then
                paramResults = paramFieldName & " value computed successfully!"
            Else
                paramResults = exMessage
            End If

            Return paramResults

        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage

        Finally
            ' release all com object
            If Not pSubbasinFeats Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubbasinFeats)
            End If
            If Not pSubFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubFeatCursor)
            End If
            If Not pRelParamClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelParamClass)
            End If
            If Not pRelSubClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelSubClass)
            End If
            If Not pFeaturelayer Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaturelayer)
            End If
            If Not pDataCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDataCursor)
            End If

        End Try
    End Function

#End Region


#Region "IGPFunction Members"

    ''' <summary>
    ''' Plain delegates to the IGPFunction2 members above, with no Implements clause of their own.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    ReadOnly Property ParameterInfo1() As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As IName
        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
