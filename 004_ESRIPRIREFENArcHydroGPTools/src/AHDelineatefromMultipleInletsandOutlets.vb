' Registers an Arc Hydro geoprocessing tool that delineates watersheds from several inlet and
' outlet points, using a flow direction raster and a stream raster. ParameterInfo builds five
' parameters and records each one's position in an index field, which UpdateParameters and Execute
' then use to read values back out of the parameter array. Validate builds the parameter list on
' first use, runs UpdateParameters when asked, then runs the framework's internal validation.
' Execute loads the Arc Hydro configuration, pairs each layer tag with its parameter value,
' resolves real layers, reads a snap tolerance, runs the delineation and optionally adds both
' outputs to the map. ParameterInfo must run before UpdateParameters or Execute, because it is the
' only place m_gpUtilities is created.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


Public Class AHDelineatefromMultipleInletsandOutlets
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    'by convention, the function qualified name is the same as the class name
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created on demand in ParameterInfo and used by Validate, UpdateParameters and Execute to
    ''' pack, unpack and validate values.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the caller's values in
    ''' UpdateParameters; Execute validates against whatever it last held.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "DelineateFromMultipleInletsAndOutlets_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; the value fits in an
    ''' Integer, so the conversion is exact.
    ''' </summary>
    Private m_helpContextID As Long = 60100006

    ''' <summary>
    ''' Full path of the ArcHydroTools.xml file, set only when no configuration manager is found in
    ''' the current map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project key in configuration lookups; set only when a manager
    ''' is found in the map, otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager shared by ParameterInfo, UpdateParameters and Execute; both
    ''' ParameterInfo and Execute load it again on each call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node returned by LoadXml or passed to GetProgMgrInMap, then passed to every
    ''' ApConfigGP lookup.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo: point source 0, flow
    ''' direction 1, stream grid 2, watershed 3, watershed point 4.
    ''' </summary>
    Private m_pointSourceIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_streamGridIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer


#Region "IGPFunction2 Members"
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name passed to the factory in FullName, or the tool's registered name
            ' would not resolve to this function.
            Return "DelineateFromMultipleInletsAndOutlets"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Delineate from Multiple Inlets and Outlets"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'set the full name of the GPFunctionName
            'AH part is Module name-- name it the same as .NET assembly name
            'GPFunctionName part can be anything, but make the same as 
            'the .NET class name for easy reference
            Dim functionName As AHGPFunctionName = New AHGPFunctionName
            Dim gpFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory builds the function name object from the tool name string, so the two
            ' names must stay in step.
            Return CType(gpFunctionFactory.GetFunctionName("DelineateFromMultipleInletsAndOutlets"), _
                ESRI.ArcGIS.esriSystem.IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer, so outputs are drawn with whatever symbology is applied after
        ' execution.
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed; the Spatial Analyst check happens instead at the start of
        ' Execute, where a missing license becomes an error message.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' No custom dialog class is given, so the geoprocessing framework builds its default
            ' parameter dialog.
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    ' Created only here; UpdateParameters and Execute depend on this having run
                    ' first.
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                    'm_GPUtil is nothing only if this function
                    'is called by dialog
                End If
                'Get configuration from xml file
                'configuration contains all the information about datasets and layers
                'both GIS and non GIS
                'Also update the apMapTool data classes
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no Arc Hydro manager in the map, a new one is loaded from ArcHydroTools.xml
                ' under the application path, and the node name comes from that file. Otherwise
                ' the project name is taken from the active map.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                ' Passed into each GetApLayer call and, for the two outputs, used as the
                ' parameter's default value.
                Dim ipFeatureClassName As String

                Dim parameters As IArray = New ArrayClass

                'in_pointsource
                Dim paraPointSource As IGPParameterEdit3 = New GPParameterClass
                Dim inputParam2 As IGPParameterEdit3 = New GPParameterClass
                Dim pApLayer As ApLayer
                ' Each parameter is built from the configured layer for its tag, so the default
                ' value reflects the current map or configuration file.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PointSource", ipFeatureClassName)
                paraPointSource = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_pointsource_features", _
                                                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                        esriGPParameterType.esriGPParameterTypeRequired)
                ' Adds happen in the same order as the index assignments, so element positions in
                ' the array match the stored indices.
                parameters.Add(paraPointSource)

                m_pointSourceIndex = 0

                'define in_flow_direction_grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", ipFeatureClassName)
                inputParam2 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", _
                                                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                        esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(inputParam2)
                m_flowDirIndex = 1

                'define in_stream_grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", ipFeatureClassName)
                inputParam2 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stream_raster", _
                                                                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                        esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(inputParam2)
                m_streamGridIndex = 2

                'Define out_water_features
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Watershed", ipFeatureClassName, True)
                inputParam2 = ApConfigGP.GetGPParameterFromApLayer(ipFeatureClassName, pApLayer, "out_watershed_features", _
                                                                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                        esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(inputParam2)
                m_watershedIndex = 3

                'Define out_watershedpoint_features
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WatershedPoint", ipFeatureClassName, True)
                inputParam2 = ApConfigGP.GetGPParameterFromApLayer(ipFeatureClassName, pApLayer, "out_watershedpoint_features", _
                                                                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                        esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(inputParam2)
                m_watershedPointIndex = 4

                ' The five parameters are returned in index order; their order must not change
                ' without also changing the index fields.
                Return parameters

            Catch ex As Exception
                ' Any failure is logged and the property falls through to return Nothing, which
                ' leaves Validate with no parameter list.
                ApConfig.Write2Log(ex.ToString)
            Finally
                'release com objects
                System.GC.Collect()
                ' Runs on both the success and the failure path, after the return value has been
                ' decided.
                System.GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter list is built only once; later calls reuse m_parameters, which
            ' UpdateParameters may by then have replaced.
            If m_parameters Is Nothing Then m_parameters = CType(ParameterInfo, IArray)
            ' Output fields and properties are refreshed before validation so that the validation
            ' sees the updated values.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' Internal validation compares the stored parameter definitions with the current
            ' values, and the result is passed through UpdateMessages unchanged.
            Dim Messages As IGPMessages = CType(m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr), IGPMessages)
            UpdateMessages(paramvalues, envMgr, Messages)
            Return Messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On an exception the caller still gets a message object, holding one error with the
            ' exception text rather than Nothing.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
        Return Nothing
    End Function
#End Region

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, m_parameters refers to the caller's value array instead of the
            ' definitions from ParameterInfo.
            m_parameters = paramvalues

            'The following params are the ones that have dependency on other params.
            'set their domains if it is dependent on other params.
            Dim pGPParam As IGPParameter = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            ' The flow direction value is read first because both outputs take their
            ' environment-based properties from it.
            Dim pFlowDirValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField

            'out_watershed_features
            pApLayer = pApLayers.Create("Watershed", False)
            pApField = pApLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            'out_watershedpoint_features
            pApLayer = pApLayers.Create("WatershedPoint", False)
            pApField = pApLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("NAME", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("SRCTYPE", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("ONRIVER", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            'Update the out_water_features feature layer output
            pGPParam = CType(paramvalues.Element(m_watershedIndex), IGPParameter)
            Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            ' Outputs are updated only once the user has given them a value; an empty output
            ' parameter is left as it is.
            If Not pValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("Watershed")
                ' The layer is fetched from configuration by tag, and its fields are then attached
                ' to the output parameter.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pGPParam, pApLayer)
                ' Output properties are copied from the flow direction raster only when one is
                ' set, and the changed value is packed back into the parameter.
                If Not pFlowDirValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pFlowDirValue, pValue)
                    m_gpUtilities.PackGPValue(pValue, pGPParam)
                End If
            End If

            'out_watershedpoint_features
            pGPParam = CType(paramvalues.Element(m_watershedPointIndex), IGPParameter)
            pValue = m_gpUtilities.UnpackGPValue(pGPParam)
            If Not pValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("WatershedPoint")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pGPParam, pApLayer)
                If Not pFlowDirValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pFlowDirValue, pValue)
                    m_gpUtilities.PackGPValue(pValue, pGPParam)
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged, so a failure here leaves the parameters as they were and
            ' validation still runs.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim bError As Boolean
            ' Only reads the error flag; the messages from InternalValidate are not changed here.
            bError = Messages.IsError
            'Not check IsLicensed() here because this function
            'cannot be called by dialog
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim errMsg As String
        Dim minFlowDirGridParam, minPointFeatureLayerParam, bpFlowDirValue, outShedParam, outShedPointParam As IGPParameter
        Dim outShedValue, outShedPointValue As IGPValue
        Try
            ' A non-empty errMsg means Spatial Analyst is not available; the tool reports it and
            ' stops before reading any parameters.
            Call RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If Not errMsg = "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            'retrieve the input and output parameters
            Dim envUpdated As Integer
            ' Runs validation without updating values; the returned severity is stored but not
            ' checked afterwards.
            envUpdated = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
            ''Get configuration from xml file
            ''configuration contains all the information about datasets and layers
            ''both GIS and non GIS
            ''Also update the apMapTool data classes
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'debug level
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Each value is unpacked using the index recorded by ParameterInfo; a different
            ' parameter order would feed the wrong dataset to the wrong tag.
            minPointFeatureLayerParam = CType(paramvalues.Element(m_pointSourceIndex), IGPParameter)
            Dim pointSourceValue As IGPValue = m_gpUtilities.UnpackGPValue(minPointFeatureLayerParam)

            minFlowDirGridParam = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            Dim flowDirValue As IGPValue = m_gpUtilities.UnpackGPValue(minFlowDirGridParam)

            bpFlowDirValue = CType(paramvalues.Element(m_streamGridIndex), IGPParameter)
            Dim streamGridValue As IGPValue = m_gpUtilities.UnpackGPValue(bpFlowDirValue)

            outShedParam = CType(paramvalues.Element(m_watershedIndex), IGPParameter)
            outShedValue = m_gpUtilities.UnpackGPValue(outShedParam)

            outShedPointParam = CType(paramvalues.Element(m_watershedPointIndex), IGPParameter)
            outShedPointValue = m_gpUtilities.UnpackGPValue(outShedPointParam)

            ' Maps each layer tag to its GP value; it pairs with pApLayers, which holds the field
            ' requirements under the same tags. Hashtable.Add throws on a repeated key, so each
            ' tag can appear only once.
            Dim inValues As Hashtable = New Hashtable
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            ' The point source input is created with the one-argument form, and its NAME,
            ' DESCRIPTION, SRCTYPE and SNAPON fields are added without the MustExist flag.
            pApLayer = pApLayers.Create("PointSource")
            pApField = pApLayer.Fields.Create("NAME")
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("DESCRIPTION")
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("SRCTYPE")
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("SNAPON")
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inValues.Add(pApLayer.TagName, pointSourceValue)

            'create in_flow_direction_grid 
            pApLayer = pApLayers.Create("FlowDirGrid")
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inValues.Add(pApLayer.TagName, flowDirValue)

            'create in_stream_grid
            pApLayer = pApLayers.Create("StreamGrid")
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inValues.Add(pApLayer.TagName, streamGridValue)

            'out_watershed_features
            pApLayer = pApLayers.Create("Watershed", False)
            pApField = pApLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inValues.Add(pApLayer.TagName, outShedValue)

            'out_watershedpoint_features
            pApLayer = pApLayers.Create("WatershedPoint", False)
            pApField = pApLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("NAME", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("SRCTYPE", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("ONRIVER", ApField.ApFieldMustExist.MustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inValues.Add(pApLayer.TagName, outShedPointValue)

            'Call the ArcHydro general function GetApLayersByGPValueCollection to get the Hydro Toolbox layer
            'if there is a Hydro Toolbox in the TOC, its layers are used; if not a set of hydro layers are created
            'based on the GP Values in the input collection
            Dim in_spatialRef As ISpatialReference
            ' The flow direction raster supplies the spatial reference for resolving layers; a
            ' value that is not an IDEGeoDataset raises a cast exception, which is reported by the
            ' outer Catch.
            in_spatialRef = CType(flowDirValue, IDEGeoDataset).SpatialReference
            Dim outApLayers As PRIREFEN.ApFramework.ApLayers
            ' Resolves real Arc Hydro layers from the tag-to-value map, passing the configuration
            ' and project keys set above; problems are returned in errMsg.
            outApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, _
                                                                inValues, errMsg, in_spatialRef)
            'Return error if errMsg <> ""
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' Snap tolerance, in cells, comes from the configuration entry for this tool.
            Dim in_snapTolerance_string As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DelineatefromMultipleInletsOutlets", "SnapToleranceNumCells")
            ' An empty or non-numeric entry falls back to 6: for example, "abc" becomes "6" and
            ' then 6.0, while "4" stays "4" and gives 4.0.
            in_snapTolerance_string = IIf(in_snapTolerance_string = "", "6", in_snapTolerance_string)
            in_snapTolerance_string = IIf(IsNumeric(in_snapTolerance_string), in_snapTolerance_string, "6")

            'added to replace the "." in Parameter Value with the local's decimal separator
            in_snapTolerance_string = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(in_snapTolerance_string)
            ' CDbl parses using the current culture, which is why the separator is adjusted first;
            ' for example, "2.5" must become "2,5" under a comma-decimal locale to give 2.5.
            Dim in_snapTolerance As Double = CDbl(in_snapTolerance_string)

            Dim basinCount As Integer
            '-- hydro operations
            Dim infoStr As String = ArcHydroOp.DelineatefromMultipleInletsandOutlets(outApLayers, _
                                                                                    in_snapTolerance, _
                                                                                    basinCount, _
                                                                                    debugLevel, _
                                                                                    trackcancel, message, errMsg)

            ' On failure the tool stops before the info message is added and before anything is
            ' added to the map.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            If infoStr <> "" Then message.AddMessage(infoStr)

            ' Outputs are added only when the host allows map additions and the geoprocessor
            ' setting asks for it; in every other case the parameters keep their original values.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then

                    'Create Watershed
                    pApLayer = outApLayers.GetApLayerByTagName("Watershed")
                    ' The output value is rebuilt from the feature class path actually produced,
                    ' which may differ from the text the user entered, and is then packed into the
                    ' parameter.
                    outShedValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outShedValue, outShedParam)
                    m_gpUtilities.AddToMap(outShedValue, pApLayer.Name)  'for putting on a dialog
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                    ' After symbology is applied, the parameter text is set to the produced path
                    ' so the reported output matches the written data.
                    outShedParam.Value.SetAsText(pApLayer.FullDataPathFC)

                    'Create WatershedPoint
                    pApLayer = outApLayers.GetApLayerByTagName("WatershedPoint")
                    ' Same steps as the watershed output, applied to the watershed point layer
                    ' found under its tag.
                    outShedPointValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outShedPointValue, outShedPointParam)
                    m_gpUtilities.AddToMap(outShedPointValue, pApLayer.Name)  'for putting on a dialog
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                    outShedPointParam.Value.SetAsText(pApLayer.FullDataPathFC)

                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The full exception text, including the stack trace, is logged and also returned as
            ' the tool's error message.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
End Class
