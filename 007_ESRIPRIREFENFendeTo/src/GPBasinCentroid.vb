' Provides a geoprocessing tool that writes one centroid point per subbasin into a centroid
' feature class, using one of three methods the user picks. ParameterInfo loads the project
' configuration, builds six parameters and records each one's position in the index fields.
' UpdateParameters, UpdateMessages and Execute later read the parameter array through those
' indexes, so ParameterInfo has to run first; it is also the only place that creates
' m_gpUtilities. UpdateParameters enables only the optional inputs the chosen method needs, and
' UpdateMessages turns an enabled but blank input into an error. Execute resolves the parameters
' into ApLayer objects and hands them to BasinCentroidWk, which deletes stale centroids and then
' walks the selected subbasins, or all of them, inside an edit session. For each one it places a
' point at the area centroid, at the midpoint of the longest flow path, or on the accumulation
' cell just above half the reach's flow.
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices

''' <summary>
''' Each IGPFunction2 member exists twice: the plain-named members hold the logic, and the members
''' suffixed with 1 are the interface bindings that forward to them, apart from UpdateParameters and
''' UpdateMessages, which implement the interface directly.
''' </summary>
Public Class GPBasinCentroid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    'local class variables
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Created only inside ParameterInfo and then used without a null check by Validate,
    ''' UpdateParameters, UpdateMessages and Execute, so those members depend on ParameterInfo
    ''' having run earlier on this instance.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions handed to InternalValidate; Validate fills it from ParameterInfo when
    ''' empty, and UpdateParameters replaces it with the incoming value array each time it runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "BasinCentroid_geohms.xml"
    Private m_helpContextID As Long = 60030018

    ''' <summary>
    ''' Configuration state set both by ParameterInfo and by Execute: the program manager, the
    ''' configuration node name it reports, and the map element name used for layer lookups, which
    ''' is empty when no manager was found in the current map.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo; the other members index
    ''' paramvalues with these, and because they are plain Integers they stay 0 until ParameterInfo
    ''' assigns them.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_longestFlowPathIndex As Integer
    Private m_riverIndex As Integer
    Private m_flowAccGridIndex As Integer
    Private m_centroidIndex As Integer
    Private m_methodTypesIndex As Integer

    ''' <summary>
    ''' These texts fill the method choice list and are compared verbatim in UpdateParameters,
    ''' Execute and BasinCentroidWk, so editing one changes which branch every one of those members
    ''' takes.
    ''' </summary>
    Private Const K_CENTEROFGRAVITY_METHOD = "Center of gravity"
    Private Const K_LONGEST_FLOWPATH_METHOD = "Longest flow path"
    Private Const K_FIFTYPERCENT_AREA_METHOD = "Fifty percent area"

#Region "GPFunction Interface implementation"
    ReadOnly Property Name() As String
        Get
            Return "BasinCentroid"
        End Get
    End Property

    ReadOnly Property DisplayName() As String
        Get
            Return "Basin Centroid"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            ' Looks the function name up through the GeoHMS factory under the same key that Name
            ' returns.
            Dim pGPFactoryName As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return pGPFactoryName.GetFunctionName("BasinCentroid")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        'not implemented
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        ' No license or extension check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            'return nothing for ArcGIS Desktop tools
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ' Loads the configuration, then builds the parameter list in a fixed order whose
            ' positions are stored in the index fields. On any exception the error is logged and
            ' the property returns Nothing, so callers receive no parameter array.
            Try
                'get the utilities object
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'get configuration file
                '============================================================================================
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                ' A manager already attached to the map is reused and the map element name is
                ' derived from the active map; otherwise the configuration XML is loaded from the
                ' application folder, LoadXml supplies the node name, and the map element name
                ' stays empty.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath + "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName( _
                            m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, _
                            m_apProgMgr.pMap)
                End If

                'Get the parameters
                '============================================================================================
                Dim pParams As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' param is reused for every input parameter, while outParam is kept separate
                ' because the centroid output may get its default value replaced below.
                Dim param As IGPParameterEdit3 = New GPParameter
                Dim outParam As IGPParameterEdit3 = New GPParameter
                Dim paramValue As String = ""

                ' First parameter,
                ' DataType: String
                ' DataValue: Radio Button- Center of gravity, Longest flow path, Fifty percent area
                Dim methodType() As String = {K_CENTEROFGRAVITY_METHOD, K_LONGEST_FLOWPATH_METHOD, _
                                K_FIFTYPERCENT_AREA_METHOD}
                ' Builds a string domain from the three method texts, which makes the first
                ' parameter a required choice list with center of gravity as the default.
                Dim pGPStringDomain As IGPDomain = ApConfigGP.ReturnStringDomain(methodType)
                param = ApConfigGP.GetGPParameterStringDomain(pGPStringDomain, _
                        K_CENTEROFGRAVITY_METHOD, "centroid_method", _
                        "Select Centroid Method", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParams.Add(param)
                ' Each index assignment must match the order of the Add calls; inserting a
                ' parameter elsewhere shifts every later position.
                m_methodTypesIndex = 0

                ' Second parameter
                ' DataType: String
                ' DataValue: FeatureLayer Data File/Geodatabase FeatureClass
                Dim pLayer As ApLayer
                ' Each layer is looked up by its configuration tag; paramValue is passed in on
                ' every lookup and is used again below as the folder prefix of the default
                ' centroid output.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_mapElementName, "Subbasin", paramValue)
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_subbasin_features", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParams.Add(param)
                m_subbasinIndex = 1

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_mapElementName, "Centroid", paramValue)
                ' Unlike the inputs, the output parameter receives paramValue as its value, so it
                ' starts with the location the Centroid lookup left in paramValue.
                outParam = ApConfigGP.GetGPParameterFromApLayer(paramValue, pLayer, "out_centroid_features", _
                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                'apply default ArcHydro GDB workspace  from
                Dim appDbShortName As String = m_apProgMgr.GetFunctionParam(m_configNodeName, _
                                                "GenerateProject", "ActiveProjectID", _
                                                "", "")
                ' A numeric active project ID is appended to the layer alias to make the default
                ' output name. For example, alias Centroid and ID 12 give paramValue\Centroid12;
                ' if the alias already ends with 12 the default is left untouched, and a
                ' non-numeric ID skips this step.
                If IsNumeric(appDbShortName) Then
                    If Not pLayer.AliasName.EndsWith(appDbShortName) Then
                        outParam.Value = m_gpUtilities.CreateParameterValue(paramValue + "\" + pLayer.AliasName + appDbShortName, _
                                        New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    End If
                End If
                pParams.Add(outParam)
                m_centroidIndex = 2


                ' Fourth parameter
                ' DataType: Raster Layer
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        "FlowAccGrid", paramValue)
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_flow_accumulation_raster", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeOptional)
                ' The optional inputs are cleared so no layer is preselected; UpdateMessages later
                ' demands a value only for the ones the chosen method enables.
                param.Value = Nothing
                pParams.Add(param)
                m_flowAccGridIndex = 3

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        "River", paramValue)
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_river_features", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeOptional)
                param.Value = Nothing
                pParams.Add(param)
                m_riverIndex = 4

                ' Sixth parameter
                ' DataType: Polyline Layer
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        "LongestFlowPath", paramValue)
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_longestflowpath_features", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeOptional)
                param.Value = Nothing
                pParams.Add(param)
                m_longestFlowPathIndex = 5

                ' The returned array holds six parameters at indexes 0 to 5: method, subbasins,
                ' centroid output, flow accumulation, river and longest flow path.
                Return pParams
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)

            Finally
                ' Forces a collection and waits for finalizers so that COM objects created while
                ' building the parameters and no longer referenced are released before the
                ' property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                         ByVal updateValues As Boolean, _
                                         ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Runs the custom parameter update when asked, then the standard validation, then the
        ' extra checks in UpdateMessages on its result. Any exception is logged and returned as a
        ' single error message instead of propagating.
        Try
            'do validation using default validation method
            If m_parameters Is Nothing Then
                ' The definitions are built only once per instance; later calls reuse
                ' m_parameters, which UpdateParameters may already have replaced with the incoming
                ' values.
                m_parameters = ParameterInfo
            End If
            'get the validate results
            If updateValues Then
                ' Must run before InternalValidate so that the enabled flags it sets are already
                ' in place when validation and UpdateMessages inspect the parameters.
                UpdateParameters(paramvalues, envMgr)
            End If

            'Perform the standard validation
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate( _
                                        m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages edits the same message object in place, so the returned messages
            ' include both the standard and the extra checks.
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Error code 2 is also the code used by the other error paths in this class.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                            ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters holds the caller's value array, which the next Validate
            ' call passes to InternalValidate as the definitions.
            m_parameters = paramvalues

            'include this line to get the datasource and add datasouce to the Catalog window
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim pMapApLayer As ApLayer

            ' Describes the centroid output as needing a DRAINID field, added if missing, so the
            ' output parameter can be updated with that field.
            pApLayer = pApLayers.Create("Centroid", False)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.AddIfMissing)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim methodTypeVal As String


            gpParam = paramvalues.Element(m_centroidIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Field information is merged into the output parameter only when the user has given
            ' an output; an empty output is left as it is.
            If gpValue.IsEmpty = False Then
                pMapApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        pApLayer.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(gpParam, pApLayer, pMapApLayer)

            End If

            gpParam = paramvalues.Element(m_centroidIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            Dim MethodTypeParam As IGPParameterEdit3
            ' The method parameter and the three optional inputs are fetched by the positions
            ' recorded in ParameterInfo.
            MethodTypeParam = paramvalues.Element(m_methodTypesIndex)

            Dim FlowPathParam As IGPParameterEdit3
            FlowPathParam = paramvalues.Element(m_longestFlowPathIndex)

            Dim GridParam As IGPParameterEdit3
            GridParam = paramvalues.Element(m_flowAccGridIndex)

            Dim RiverParam As IGPParameterEdit3
            RiverParam = paramvalues.Element(m_riverIndex)

            Dim gvMethodTypeVal As IGPValue
            gvMethodTypeVal = m_gpUtilities.UnpackGPValue(MethodTypeParam)
            methodTypeVal = gvMethodTypeVal.GetAsText

            ' All three optional inputs are disabled first, so each method enables only its own
            ' and a method text matching no case leaves them all disabled.
            FlowPathParam.Enabled = False
            GridParam.Enabled = False
            RiverParam.Enabled = False


            ' Center of gravity needs no extra input, the longest flow path method needs the flow
            ' path layer, and the fifty percent method needs both the accumulation raster and the
            ' river layer.
            Select Case methodTypeVal
                Case K_CENTEROFGRAVITY_METHOD
                Case K_LONGEST_FLOWPATH_METHOD
                    FlowPathParam.Enabled = True
                Case K_FIFTYPERCENT_AREA_METHOD
                    GridParam.Enabled = True
                    RiverParam.Enabled = True
            End Select

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)

        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                          ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                          ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            'after the standard validation, do any additional checks
            Dim msg As IGPMessage = Messages
            ' The messages object is cast to a single message to test its overall status; if
            ' standard validation already failed, no further checks are added.
            If msg.IsError Then Return

            Dim flowPathParam As IGPParameter = paramvalues.Element _
                                        (m_longestFlowPathIndex)
            Dim accGridParam As IGPParameter = paramvalues.Element _
                                        (m_flowAccGridIndex)
            Dim riverParam As IGPParameter = paramvalues.Element _
                                        (m_riverIndex)

            ' An enabled input whose text is blank gets its message replaced with an error. Since
            ' UpdateParameters enables only the inputs of the chosen method, a blank input that is
            ' disabled never blocks the run.
            If flowPathParam.Enabled = True Then
                Dim flowPathValue As IGPValue = m_gpUtilities.UnpackGPValue(flowPathParam)
                If flowPathValue.GetAsText = "" Then
                    Messages.ReplaceError(m_longestFlowPathIndex, 2, _
                        "Specify Longest Flowpath Features")
                End If
            End If

            If accGridParam.Enabled = True Then
                Dim gridValue As IGPValue = m_gpUtilities.UnpackGPValue(accGridParam)
                If gridValue.GetAsText = "" Then
                    Messages.ReplaceError(m_flowAccGridIndex, 2, _
                        "Specify Flow Accumulation Raster")
                End If
            End If

            If riverParam.Enabled = True Then
                Dim riverValue As IGPValue = m_gpUtilities.UnpackGPValue(riverParam)
                If riverValue.GetAsText = "" Then
                    Messages.ReplaceError(m_riverIndex, 2, _
                        "Specify River Raster")
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)

        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                    ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                    ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' Reloads the configuration in the same way as ParameterInfo, then builds a set of ApLayer
        ' requirements keyed by tag together with the matching parameter values. It resolves them
        ' against the map, runs BasinCentroidWk and, if possible, adds the output to the map.
        ' Failures are reported only through message; the string returned by BasinCentroidWk is
        ' not used.
        Try
            'get the configuration file
            '============================================================================================
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath + "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName( _
                        m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, _
                        m_apProgMgr.pMap)
            End If

            'retrive global Debug variable
            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            ''get the input parameters values
            '============================================================================================

            Dim methodTypeVal As String
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue

            'get the list of apLayers from the parameters
            Dim dictoryValues As New Hashtable
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField

            ' The method text decides below which optional layers are collected; layers for
            ' methods not chosen are never resolved.
            gpParam = paramvalues.Element(m_methodTypesIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            methodTypeVal = gpValue.GetAsText

            gpParam = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The subbasin layer must already hold a HYDROID field, because BasinCentroidWk reads
            ' that field as the ID it writes into each centroid.
            pApLayer = pApLayers.Create("Subbasin", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ''added the needed attributes or additional layers
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Exists)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dictoryValues.Add(pApLayer.TagName, gpValue)

            ' The fifty percent method needs the river network, with HYDROID, DRAINID and
            ' NEXTDOWNID all existing, plus the flow accumulation raster, which has no field
            ' requirements.
            If methodTypeVal = K_FIFTYPERCENT_AREA_METHOD Then
                ' River 
                gpParam = paramvalues.Element(m_riverIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                pApLayer = pApLayers.Create("River", True)

                pApFields = pApLayer.Fields
                pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Exists)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Exists)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Exists)
                pApFields.Add(pApField, pApField.TagName)

                pApLayers.Add(pApLayer, pApLayer.TagName)
                dictoryValues.Add(pApLayer.TagName, gpValue)

                '' get flow accumation grid file
                gpParam = paramvalues.Element(m_flowAccGridIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                pApLayer = pApLayers.Create("FlowAccGrid", True)

                pApLayers.Add(pApLayer, pApLayer.TagName)
                dictoryValues.Add(pApLayer.TagName, gpValue)
            End If

            ' The longest flow path method needs a DRAINID field on the flow path layer so each
            ' path can be matched to its subbasin.
            If methodTypeVal = K_LONGEST_FLOWPATH_METHOD Then
                'longest flow path - this layer usually created and stored in the project
                gpParam = paramvalues.Element(m_longestFlowPathIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                pApLayer = pApLayers.Create("LongestFlowPath", True)

                pApFields = pApLayer.Fields
                pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Exists)
                pApFields.Add(pApField, pApField.TagName)

                pApLayers.Add(pApLayer, pApLayer.TagName)
                dictoryValues.Add(pApLayer.TagName, gpValue)
            End If

            'centroid
            gpParam = paramvalues.Element(m_centroidIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The centroid output may be new or existing; DRAINID is added if missing, and this is
            ' the field each new point is tagged with.
            pApLayer = pApLayers.Create("Centroid", False)

            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.AddIfMissing)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The dictionary pairs each tag with its unpacked parameter value, which is how the
            ' resolver knows which dataset to use for each ApLayer.
            dictoryValues.Add(pApLayer.TagName, gpValue)

            'retrive apLayers list
            Dim newApLayers As ApLayers
            Dim paramValue As String

            paramValue = ""
            ' paramValue is reset to empty and used as the error channel of the resolver; any text
            ' left in it stops the run with that text as the error.
            newApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
                                m_configNodeName, m_mapElementName, pApLayers, _
                                dictoryValues, paramValue, Nothing, "")
            If Not paramValue = "" Then
                message.AddError(2, paramValue)
                Return
            End If

            ''Call the main execute subroutine
            '============================================================================================
            BasinCentroidWk(newApLayers, methodTypeVal, _
                    ApConfigBasic.ProgDebugLevel, trackcancel, message, paramValue)
            ' BasinCentroidWk signals failure or cancellation through its last argument, which
            ' also carries the cancellation text.
            If Not paramValue = "" Then
                message.AddError(2, paramValue)
                Return
            End If

            ' gpValue still holds the centroid output value unpacked earlier, so the layer is
            ' added to the map only when an output was actually given.
            If m_gpUtilities.CanAddToMap Then
                If gpValue.IsEmpty = False Then
                    pApLayer = newApLayers.GetApLayerByTagName("Centroid")
                    ' The output parameter is rebuilt from the resolved feature class path, packed
                    ' back into the parameter, added to the map under the layer name and then
                    ' given the configured symbology.
                    gpValue = m_gpUtilities.CreateParameterValue( _
                        pApLayer.FullDataPathFC, _
                        New GPFeatureLayerType, _
                        esriGPParameterDirection.esriGPParameterDirectionOutput)

                    m_gpUtilities.PackGPValue(gpValue, gpParam)
                    m_gpUtilities.AddToMap(gpValue, pApLayer.Name)
                    gpParam.Value.SetAsText(pApLayer.FullDataPathFC)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)

                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Interface bindings from here to the end of the region only forward to the plain-named
    ''' members above.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal updateValues As Boolean, _
                              ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

    ''' <summary>
    ''' Computes and stores centroids for the target subbasins and returns a status text. Failures
    ''' and cancellation are also written to exMessage, the channel Execute checks. The apLayers
    ''' argument must already hold resolved Centroid and Subbasin layers, plus FlowAccGrid and River
    ''' for the fifty percent method or LongestFlowpath for the flow path method.
    ''' </summary>
    Public Function BasinCentroidWk(ByVal apLayers As ApLayers, ByVal methodType As String, _
                                    ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                    ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim origAddOutputs As Boolean
        Dim asRatio As Boolean
        Dim pCursor As ICursor
        Dim pPoint As IPoint
        Dim pSubCursor As IFeatureCursor
        Dim distAlong As Double
        Dim pSelCursor As IFeatureCursor
        Dim pAccGeoDataset As IGeoDataset
        Dim pFlowPathCursor As IFeatureCursor
        Dim pGP As IGeoProcessor
        Dim pGPUtils As IGPUtilities2
        Dim bRightSide As Boolean
        Dim distFrom As Double
        Dim origOverwrite As Boolean
        Dim pPointCursor As IFeatureCursor
        Dim pRasterEnv As IRasterAnalysisEnvironment
        Dim pRiverCursor As IFeatureCursor
        Dim editCount As Long
        Dim pStepProgressor As IStepProgressor
        Dim idList As String
        Dim pArea As IArea
        Dim halfAccValue As Integer
        Dim cellSize As Double
        Dim pCentroidApLayer As ApLayer
        Dim pCentroidFC As IFeatureClass
        Dim pNewFeature As IFeature
        Dim pCentroidLayer As IFeatureLayer
        Dim pRow As IRow
        Dim pCentroidTable As ITable
        Dim pConditionalOp As IConditionalOp
        Dim pCurve As ICurve
        Dim pSubFeature As IFeature
        Dim pSubbasinApLayer As ApLayer
        Dim pSubbasinFC As IFeatureClass
        Dim pSubbasinLayer As IFeatureLayer
        Dim drainID As Object
        Dim pCentroidDrainField As ApField
        Dim pFlowPathDrainField As ApField
        Dim centroidDrainIdx As Integer
        Dim pRiverDrainField As ApField
        Dim pFCDescriptor As IFeatureClassDescriptor
        Dim pSelFeature As IFeature
        Dim pFeatSelection As IFeatureSelection
        Dim pAccApLayer As ApLayer
        Dim pAccLayer As IRasterLayer
        Dim pFlowPathFeature As IFeature
        Dim pCondition As IGeoDataset
        Dim pConst As IGeoDataset
        Dim pLessThan As IGeoDataset
        Dim pMin As IGeoDataset
        Dim pPointGrid As IGeoDataset
        Dim pZone As IGeoDataset
        Dim hydroID As Object
        Dim pSubHydroField As ApField
        Dim subHydroID As Object
        Dim subHydroIdx As Integer
        Dim pRiverHydroField As ApField
        Dim pLogicalOp As ILogicalOp
        Dim pFlowPathApLayer As ApLayer
        Dim pFlowPathFC As IFeatureClass
        Dim pFlowPathLayer As IFeatureLayer
        Dim deleteIDs As List(Of Integer)
        Dim allSubIDs As List(Of Integer)
        Dim selSubIDs As List(Of Integer)
        Dim pNearPoint As IPoint
        Dim pRiverNextDownField As ApField
        Dim pPointFC As IFeatureClass
        Dim pPointFeature As IFeature
        Dim pPolygon As IPolygon
        Dim pQF As IQueryFilter
        Dim pDeleteQF As IQueryFilter
        Dim pConvertHelper As IRasterConvertHelper
        Dim pRasterHelper As RasterHelper = New RasterHelper

        Try
            Dim pMakerOp As IRasterMakerOp
            Dim pRelOp As IRelationalOperator
            Dim pRiverApLayer As ApLayer
            Dim pRiverFC As IFeatureClass
            Dim pRiverLayer As IFeatureLayer
            Dim pRiverFeature As IFeature
            Dim selCount As Long
            Dim pSelSet As ISelectionSet
            Dim pTopoOp As ITopologicalOperator2
            Dim pUpRiverFeature As IFeature
            Dim pUpCursor As IFeatureCursor
            Dim pZonalOp As IZonalOp
            Dim bDelete As Boolean
            Dim fromAcc As Long
            Dim pMask As IGeoDataset
            Dim workspacePath As String
            Dim toAcc As Long
            Dim pSubCurve As ICurve
            Dim pVarArray As IVariantArray
            Dim tempName As String

            ' A separate geoprocessor instance is used for the raster-to-point conversion; its
            ' add-to-map and overwrite settings are saved here and restored in Finally.
            pGPUtils = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            origAddOutputs = pGP.AddOutputsToMap
            origOverwrite = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False

            pCentroidApLayer = apLayers.GetApLayerByTagName("Centroid")
            pCentroidLayer = pCentroidApLayer.pLayer
            pCentroidFC = pCentroidLayer.FeatureClass
            pCentroidDrainField = pCentroidApLayer.Fields.GetApFieldByTagName("DRAINID")
            ' The DRAINID field index is looked up once and reused for every new centroid feature.
            centroidDrainIdx = pCentroidFC.FindField(pCentroidDrainField.Name)

            pSubbasinApLayer = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinLayer = pSubbasinApLayer.pLayer
            pSubbasinFC = pSubbasinLayer.FeatureClass
            pSubHydroField = pSubbasinApLayer.Fields.GetApFieldByTagName("HYDROID")
            ' The subbasin HYDROID is what each centroid receives as its DRAINID, linking the
            ' point back to its subbasin.
            subHydroIdx = pSubbasinFC.FindField(pSubHydroField.Name)

            ' The current map selection on the subbasin layer decides which subbasins are
            ' processed; an empty selection means all of them.
            pFeatSelection = pSubbasinLayer
            pSelSet = pFeatSelection.SelectionSet
            selCount = pSelSet.Count

            'remove the existing centroids of the subbasins to be processed
            pCentroidTable = pCentroidFC
            ' Deletion runs only when the centroid table already has rows. A centroid row is
            ' deleted when its DRAINID matches no subbasin at all, or when it matches a subbasin
            ' about to be recomputed.
            If pCentroidTable.RowCount(Nothing) > 0 Then
                allSubIDs = New List(Of Integer)
                deleteIDs = New List(Of Integer)
                selSubIDs = New List(Of Integer)

                ' Collects every non-null subbasin HYDROID, truncated to an integer, so centroids
                ' pointing at missing subbasins can be found.
                pSubCursor = pSubbasinFC.Search(Nothing, False)
                pSubFeature = pSubCursor.NextFeature
                Do While pSubFeature IsNot Nothing
                    subHydroID = pSubFeature.Value(subHydroIdx)
                    If Not IsDBNull(subHydroID) Then
                        allSubIDs.Add(CInt(Int(subHydroID)))
                    End If
                    pSubFeature = pSubCursor.NextFeature
                Loop
                If pSubCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pSubCursor)
                    pSubCursor = Nothing
                End If

                ' With no selection every subbasin is recomputed, so the recompute list is the
                ' full list and every centroid with a non-null DRAINID is deleted.
                If selCount = 0 Then
                    selSubIDs = allSubIDs
                Else
                    pSelSet.Search(Nothing, False, pSelCursor)
                    pSelFeature = pSelCursor.NextFeature
                    Do While pSelFeature IsNot Nothing
                        subHydroID = pSelFeature.Value(subHydroIdx)
                        If Not IsDBNull(subHydroID) Then
                            selSubIDs.Add(CInt(Int(subHydroID)))
                        End If
                        pSelFeature = pSelCursor.NextFeature
                    Loop
                End If
                If pSelCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pSelCursor)
                    pSelCursor = Nothing
                End If

                ' Example: subbasins 1, 2 and 3 with only 2 selected, and centroids with DRAINID
                ' 2, 3 and 7. Row 2 is recomputed and row 7 is orphaned, so both are deleted, row
                ' 3 is kept, and the ID list becomes (2,7).
                pCursor = pCentroidTable.Search(Nothing, False)
                pRow = pCursor.NextRow
                Do While pRow IsNot Nothing
                    bDelete = False
                    drainID = pRow.Value(centroidDrainIdx)
                    ' A row whose DRAINID is null is never marked for deletion.
                    If Not IsDBNull(drainID) Then
                        If Not allSubIDs.Contains(CInt(Int(drainID))) Then
                            bDelete = True
                        ElseIf selSubIDs.Contains(CInt(Int(drainID))) Then
                            bDelete = True
                        End If
                    End If
                    If bDelete Then
                        deleteIDs.Add(CInt(Int(drainID)))
                        If idList = "" Then
                            idList = "(" & Int(drainID)
                        Else
                            idList = idList & "," & Int(drainID)
                        End If
                    End If
                    pRow = pCursor.NextRow
                Loop
                If pCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

                ' All marked rows are removed by one where clause of the form DRAINID field in
                ' (2,7), run in its own short edit session.
                If deleteIDs.Count > 0 Then
                    pGPUtils.SetupEditSession(pCentroidFC)
                    idList &= ")"
                    pDeleteQF = New QueryFilterClass
                    pDeleteQF.WhereClause = pCentroidDrainField.Name & " in " & idList
                    pCentroidTable.DeleteSearchedRows(pDeleteQF)
                    pGPUtils.CleanupEditSession(False)
                End If
            End If

            ' The selection count is read again; with no selection an ID set of every subbasin is
            ' selected, so the loops below always walk a selection set.
            selCount = pSelSet.Count
            If selCount = 0 Then
                pSelSet = pSubbasinFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, _
                            esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            selCount = pSelSet.Count

            ' The progressor runs from 0 to the number of subbasins and steps once per centroid
            ' written.
            If trackcancel IsNot Nothing Then
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = CInt(selCount)
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Computing basin centroid.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If
            messages.AddMessage("Computing basin centroid..")

            pSelSet.Search(Nothing, False, pSelCursor)
            pSelFeature = pSelCursor.NextFeature
            ' One edit session covers the main loop; it is restarted every 5000 new features and
            ' closed on every exit path below.
            pGPUtils.SetupEditSession(pCentroidFC)

            ' Only one of the three method branches matches, and each branch drains the shared
            ' selection cursor, so exactly one loop writes centroids.
            If methodType = K_FIFTYPERCENT_AREA_METHOD Then
                pAccApLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
                pAccLayer = pAccApLayer.pLayer
                pAccGeoDataset = pAccLayer.Raster

                pRiverApLayer = apLayers.GetApLayerByTagName("River")
                pRiverLayer = pRiverApLayer.pLayer
                pRiverFC = pRiverLayer.FeatureClass
                ' The river field indexes are refreshed against the actual feature class before
                ' the HYDROID index is read from the field object below.
                pRiverApLayer.Fields.UpdateFieldsIndex(pRiverFC)
                pRiverDrainField = pRiverApLayer.Fields.GetApFieldByTagName("DRAINID")
                pRiverHydroField = pRiverApLayer.Fields.GetApFieldByTagName("HYDROID")
                pRiverNextDownField = pRiverApLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

                pRasterHelper = New RasterHelper
                ' Sets up a raster analysis environment from the accumulation raster; a non-empty
                ' exMessage from this or the cell size lookup closes the edit session and aborts.
                pRasterEnv = RasterHelper.SetNewDefaultEnvironment(pAccGeoDataset, exMessage, Nothing)
                If exMessage <> "" Then
                    pGPUtils.CleanupEditSession(False)
                    Return exMessage
                End If
                workspacePath = pRasterEnv.OutWorkspace.PathName

                ' The mean cell size is used to trim one cell length off the downstream end of
                ' each reach before its accumulation is sampled.
                cellSize = RasterHelper.GetMeanCellSize(pAccGeoDataset, exMessage)
                If exMessage <> "" Then
                    pGPUtils.CleanupEditSession(False)
                    Return exMessage
                End If

                Do While pSelFeature IsNot Nothing
                    ' Cancelling returns at once. Rows already stored in this run are kept and the
                    ' edit session is closed before returning.
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtils.CleanupEditSession(False)
                        Return exMessage
                    End If

                    ' Each subbasin is processed on the extent of its own envelope, which keeps
                    ' the raster operations small.
                    pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                            pSelFeature.Extent.Envelope, pAccGeoDataset)
                    pRasterEnv.SetAsNewDefaultEnvironment()

                    drainID = pSelFeature.Value(subHydroIdx)

                    'river segment of the subbasin
                    pQF = New QueryFilterClass
                    ' The river reach of the subbasin is the reach whose DRAINID equals the
                    ' subbasin HYDROID; only the first match is used.
                    pQF.WhereClause = pRiverDrainField.Name & " = " & drainID & ""
                    pRiverCursor = pRiverFC.Search(pQF, False)
                    pRiverFeature = pRiverCursor.NextFeature
                    If pRiverCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(pRiverCursor)
                        pRiverCursor = Nothing
                    End If

                    'upstream river segment
                    hydroID = pRiverFeature.Value(pRiverHydroField.index)
                    ' The upstream reach, if any, is the reach whose NEXTDOWNID points at this
                    ' reach's HYDROID; only whether it exists matters here.
                    pQF.WhereClause = pRiverNextDownField.Name & " = " & hydroID & ""
                    pUpCursor = pRiverFC.Search(pQF, False)
                    pUpRiverFeature = pUpCursor.NextFeature
                    If pUpCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(pUpCursor)
                        pUpCursor = Nothing
                    End If

                    pCurve = pRiverFeature.ShapeCopy
                    ' The reach is cut short by one cell, for example a 1000 m reach with a 30 m
                    ' cell gives a subcurve from 0 to 970 m, and the accumulation is read at the
                    ' subcurve's end point.
                    pCurve.GetSubcurve(0, pCurve.Length - cellSize, False, pSubCurve)
                    toAcc = CLng(RasterHelper.GetCellValue(pSubCurve.ToPoint, pAccLayer, exMessage))
                    ' Half accumulation is the midpoint of the flow leaving the reach and the flow
                    ' entering it. With no upstream reach, toAcc 1000 gives 500; with fromAcc 400
                    ' it gives 700, and an exact half such as 700.5 is rounded by CInt to the even
                    ' value 700.
                    If pUpRiverFeature Is Nothing Then
                        halfAccValue = CInt(toAcc / 2)
                    Else
                        fromAcc = CLng(RasterHelper.GetCellValue(pSubCurve.FromPoint, pAccLayer, exMessage))
                        halfAccValue = CInt((fromAcc + toAcc) / 2)
                    End If

                    'mask the analysis to the subbasin
                    pQF = New QueryFilterClass
                    ' The analysis mask is built by rasterizing just this subbasin, selected by
                    ' its object ID, so cells outside its polygon are ignored.
                    pQF.WhereClause = pSubbasinFC.OIDFieldName & " = " & pSelFeature.OID
                    pFCDescriptor = New FeatureClassDescriptorClass
                    pFCDescriptor.Create(pSubbasinFC, pQF, pSubbasinFC.OIDFieldName)
                    pConvertHelper = New RasterConvertHelperClass
                    pMask = pConvertHelper.ToRaster1(pFCDescriptor, "GRID", pRasterEnv)
                    pRasterEnv.Mask = pMask
                    pRasterEnv.SetAsNewDefaultEnvironment()

                    pMakerOp = New RasterMakerOpClass
                    pLogicalOp = New RasterMathOpsClass
                    pConditionalOp = New RasterConditionalOpClass
                    pZonalOp = New RasterZonalOpClass

                    ' With a debug level above zero, each intermediate raster is also saved under
                    ' a fixed name in the output workspace and overwritten on the next subbasin.
                    pConst = pMakerOp.MakeConstant(halfAccValue, True)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pConst, workspacePath, "geoConst", True, exMessage)
                    End If

                    ' Produces 1 where the accumulation is at or below half and 0 where it is
                    ' above.
                    pLessThan = pLogicalOp.LessThanEqual(pAccGeoDataset, pConst)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pLessThan, workspacePath, "geoLessThan", True, exMessage)
                    End If

                    ' SetNull turns the true cells into NoData, leaving a single zone of cells
                    ' whose accumulation is above half, all with value 0.
                    pZone = pConditionalOp.SetNull(pLessThan, pLessThan)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pZone, workspacePath, "geoZone", True, exMessage)
                    End If

                    ' The statistic is Minimum, the smallest accumulation value inside that
                    ' single zone. Every cell in the zone gets this one
                    ' value.
                    pMin = pZonalOp.ZonalStatistics(pZone, pAccGeoDataset, _
                            esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pMin, workspacePath, "geoMin", True, exMessage)
                    End If

                    ' Marks every cell whose accumulation differs from the zone minimum, so only
                    ' cells equal to that minimum stay false.
                    pCondition = pLogicalOp.NotEqual(pAccGeoDataset, pMin)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pCondition, workspacePath, "geoCondition", True, exMessage)
                    End If

                    ' Keeps only the cells at the minimum. Example: half 500 and cells 480, 510,
                    ' 530 and 900 give a zone of 510, 530 and 900, a minimum of 510, and a point
                    ' grid holding just the 510 cell.
                    pPointGrid = pConditionalOp.SetNull(pCondition, pMin)
                    If ApConfigBasic.ProgDebugLevel > 0 Then
                        RasterHelper.MakePermanentGrid(pPointGrid, workspacePath, "geoPoint", True, exMessage)
                    End If

                    'convert the cell to a point
                    tempName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
                    ' The base name of a fresh temporary file gives a unique output name for the
                    ' raster-to-point result, written into the raster output workspace.
                    pVarArray = New VarArrayClass
                    pVarArray.Add(pPointGrid)
                    pVarArray.Add(pRasterEnv.OutWorkspace.PathName & "\" & tempName)
                    pGP.AddOutputsToMap = False
                    pGP.OverwriteOutput = True
                    ' Overwrite is forced on and add-to-map off for the conversion; the original
                    ' settings are restored in Finally.
                    pGP.Execute("RasterToPoint_conversion", pVarArray, trackcancel)

                    pPoint = Nothing
                    ' The conversion output is opened as a shapefile in that workspace, and only
                    ' its first point is used, so when several cells tie at the minimum the others
                    ' are ignored.
                    pPointFC = pGPUtils.OpenFeatureClassFromString(pRasterEnv.OutWorkspace.PathName & "\" & tempName & ".shp")
                    If pPointFC IsNot Nothing Then
                        pPointCursor = pPointFC.Search(Nothing, False)
                        pPointFeature = pPointCursor.NextFeature
                        If pPointFeature IsNot Nothing Then
                            pPoint = pPointFeature.ShapeCopy
                        End If
                        If pPointCursor IsNot Nothing Then
                            Marshal.ReleaseComObject(pPointCursor)
                            pPointCursor = Nothing
                        End If
                    End If

                    ' A centroid row is stored even when no point was produced; it then has no
                    ' shape but still carries the DRAINID.
                    pNewFeature = pCentroidFC.CreateFeature
                    If pPoint IsNot Nothing Then
                        pNewFeature.Shape = pPoint
                    End If
                    pNewFeature.Value(centroidDrainIdx) = drainID
                    pNewFeature.Store()

                    ' editCount counts stored features across the loop; at 5000 the edit session
                    ' is closed and reopened and the count starts again.
                    editCount += 1
                    If editCount = 5000 Then
                        pGPUtils.CleanupEditSession(False)
                        pGPUtils.SetupEditSession(pCentroidFC)
                        editCount = 0
                    End If

                    If pStepProgressor IsNot Nothing Then
                        pStepProgressor.Step()
                    End If
                    pSelFeature = pSelCursor.NextFeature
                Loop
            End If

            ' Places each centroid halfway along the subbasin's longest flow path, found by
            ' matching the path's DRAINID to the subbasin HYDROID.
            If methodType = K_LONGEST_FLOWPATH_METHOD Then
                pFlowPathApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
                pFlowPathLayer = pFlowPathApLayer.pLayer
                pFlowPathFC = pFlowPathLayer.FeatureClass
                pFlowPathApLayer.Fields.UpdateFieldsIndex(pFlowPathFC)
                pFlowPathDrainField = pFlowPathApLayer.Fields.GetApFieldByTagName("DRAINID")

                ' Cancellation is handled as in the fifty percent loop.
                Do While pSelFeature IsNot Nothing
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtils.CleanupEditSession(False)
                        Return exMessage
                    End If

                    drainID = pSelFeature.Value(subHydroIdx)
                    pPoint = Nothing
                    pQF = New QueryFilterClass
                    pQF.WhereClause = pFlowPathDrainField.Name & " = " & drainID & ""
                    pFlowPathCursor = pFlowPathFC.Search(pQF, False)
                    pFlowPathFeature = pFlowPathCursor.NextFeature
                    If pFlowPathFeature IsNot Nothing Then
                        pCurve = pFlowPathFeature.ShapeCopy
                        pPoint = New PointClass
                        ' With asRatio True, 0.5 means half the curve length; an 8 km path yields
                        ' the point 4 km from its start.
                        pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                    End If
                    If pFlowPathCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(pFlowPathCursor)
                        pFlowPathCursor = Nothing
                    End If

                    ' A subbasin with no matching flow path still gets a centroid row, without a
                    ' shape.
                    pNewFeature = pCentroidFC.CreateFeature
                    If pPoint IsNot Nothing Then
                        pNewFeature.Shape = pPoint
                    End If
                    pNewFeature.Value(centroidDrainIdx) = drainID
                    pNewFeature.Store()

                    editCount += 1
                    If editCount = 5000 Then
                        pGPUtils.CleanupEditSession(False)
                        pGPUtils.SetupEditSession(pCentroidFC)
                        editCount = 0
                    End If

                    If pStepProgressor IsNot Nothing Then
                        pStepProgressor.Step()
                    End If
                    pSelFeature = pSelCursor.NextFeature
                Loop
            End If

            ' Uses the area centroid of the simplified subbasin polygon and moves it onto the
            ' polygon boundary when it falls outside.
            If methodType = K_CENTEROFGRAVITY_METHOD Then
                Do While pSelFeature IsNot Nothing
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtils.CleanupEditSession(False)
                        Return exMessage
                    End If

                    drainID = pSelFeature.Value(subHydroIdx)
                    pPolygon = pSelFeature.Shape
                    ' Simplify is forced by clearing IsKnownSimple first, so the centroid is
                    ' computed on a valid polygon.
                    pTopoOp = pPolygon
                    pTopoOp.IsKnownSimple = False
                    pTopoOp.Simplify()
                    pArea = pPolygon
                    pPoint = pArea.Centroid

                    'move the centroid onto the boundary when it falls outside the subbasin
                    pRelOp = pSelFeature.ShapeCopy
                    ' The centroid of a concave or multipart polygon can lie outside it; in that
                    ' case the nearest point on the polygon outline replaces it.
                    If pRelOp.Disjoint(pPoint) Then
                        pCurve = pSelFeature.ShapeCopy
                        pNearPoint = New PointClass
                        ' The polygon copy is used as a curve, so the nearest point lies on its
                        ' boundary; the distance outputs are not used.
                        pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, asRatio, _
                                pNearPoint, distAlong, distFrom, bRightSide)
                        pPoint = pNearPoint
                        Marshal.ReleaseComObject(pCurve)
                    End If

                    pNewFeature = pCentroidFC.CreateFeature
                    If pPoint IsNot Nothing Then
                        pNewFeature.Shape = pPoint
                    End If
                    pNewFeature.Value(centroidDrainIdx) = drainID
                    pNewFeature.Store()

                    editCount += 1
                    If editCount = 5000 Then
                        pGPUtils.CleanupEditSession(False)
                        pGPUtils.SetupEditSession(pCentroidFC)
                        editCount = 0
                    End If

                    If pStepProgressor IsNot Nothing Then
                        pStepProgressor.Step()
                    End If
                    pSelFeature = pSelCursor.NextFeature
                Loop
            End If

            ' Normal completion hides the progressor, releases the selection cursor and ends the
            ' edit session.
            If pStepProgressor IsNot Nothing Then
                pStepProgressor.Hide()
            End If
            If pSelCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pSelCursor)
                pSelCursor = Nothing
            End If
            pGPUtils.CleanupEditSession(False)

            ' Records on the centroid ApLayer the alias of the subbasin layer it was computed
            ' from.
            pCentroidApLayer.SetTagValue("Subbasin", pSubbasinApLayer.AliasName)

            Return "Basin centroid computation is completed!"

        Catch ex As Exception
            ' Unlike the other exits, the exception path calls CleanupEditSession with True; the
            ' exception text is returned and also written to exMessage.
            pGPUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit, including cancellation and the early returns, releasing any
            ' cursor still held.
            If pSelCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pSelCursor)
                pSelCursor = Nothing
            End If
            If pFlowPathCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pFlowPathCursor)
                pFlowPathCursor = Nothing
            End If
            If pPointCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pPointCursor)
                pPointCursor = Nothing
            End If
            If pRiverCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
            If pSubCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pSubCursor)
                pSubCursor = Nothing
            End If
            If pCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' The raster environment is given back the accumulation raster as its mask and
            ' re-applied as default before being released.
            If pRasterEnv IsNot Nothing Then
                pRasterEnv.Mask = pAccGeoDataset
                pRasterEnv.SetAsNewDefaultEnvironment()
                Marshal.ReleaseComObject(pRasterEnv)
                pRasterEnv = Nothing
            End If
            ' Restores the geoprocessor's add-to-map and overwrite settings saved at the start.
            If pGP IsNot Nothing Then
                pGP.AddOutputsToMap = origAddOutputs
                pGP.OverwriteOutput = origOverwrite
            End If
        End Try
    End Function

End Class
