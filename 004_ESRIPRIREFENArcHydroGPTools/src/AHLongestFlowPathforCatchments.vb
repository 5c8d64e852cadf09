' Exposes the Arc Hydro longest-flow-path-for-catchments operation as a geoprocessing tool through
' IGPFunction2. ParameterInfo builds three parameters from the Arc Hydro XML configuration:
' catchment features, a flow direction raster and output features. It records their positions in
' index fields that Validate, UpdateParameters and Execute later use to pick values out of the
' parameter array. Validate obtains the definitions, lets UpdateParameters fill in the output
' schema and properties, then runs the framework's internal validation. Execute checks the license
' and validation again, maps each parameter value to a tagged ApLayer, runs
' ArcHydroOp.LongestFlowPathforCatchments and can add the output to the map.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' The index fields below start at 0 and only get their real positions when ParameterInfo runs, so
''' ParameterInfo must be read before UpdateParameters or Execute index into a parameter array.
''' </summary>
Public Class AHLongestFlowPathforCatchments
    Implements IGPFunction2


    ''' <summary>
    ''' Used only in Execute, to read the AddOutputsToMap setting before adding the result layer to
    ''' the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' First filled from ParameterInfo in Validate, then replaced by the caller's values in
    ''' UpdateParameters; Validate and Execute pass it to InternalValidate as the parameter
    ''' definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "LongestFlowPathforCatchments_archydro.xml"
    ''' <summary>
    ''' Stored as Long but narrowed with CInt in HelpContext; the value lies within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030025
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when a new program manager has to load the
    ''' configuration itself.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager already attached to the map is found; otherwise it keeps
    ''' whatever value it had before.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap as the lookup node, and replaced by the node name LoadXml returns
    ''' when a new manager is created.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions 0, 1 and 2 follow the order in which ParameterInfo adds the catchment, flow
    ''' direction and output parameters; changing that order requires changing these assignments
    ''' with it.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_longestFlowPathIndex As Integer

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get


            Return "LongestFlowPathForCatchments"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Longest Flow Path for Catchments"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The name passed to the factory must match the string returned by Name, or the tool
            ' name would not resolve to this function.
            Return CType(factory.GetFunctionName("LongestFlowPathForCatchments"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

        Return Nothing 'Provides a renderer for portion of the output data when using a model tool.
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get

    End Property
    ''' <summary>
    ''' Builds the parameter list again on every read, reloading the configuration each time; if any
    ''' step throws, the error is logged and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reuses the Arc Hydro program manager already attached to the current map.
                ' Otherwise a new manager loads ArcHydroTools.xml from the application folder, and
                ' the node name it returns is kept for later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                'create configuration xml file name
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'configuration xml file already exists, try get ArcHydro project name
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim pParameterArray As IArray = New ArrayClass
                Dim pGpParam As IGPParameterEdit3 = New GPParameterClass
                Dim pGpParamDEM As IGPParameter = New GPParameterClass
                Dim pTag As String, pApLayer As ApLayer
                ' Each GetApLayer call looks up the configured layer for a role tag, and
                ' GetGPParameterFromApLayer turns it into a required parameter with the given name
                ' and direction.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pTag, True, ApLayer.ApLayerType.AnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pGpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pGpParam)

                m_drainageAreaIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", pTag, True, ApLayer.ApLayerType.AnyLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pGpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pGpParam)
                m_flowDirIndex = 1

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathCat", pTag, True, ApLayer.ApLayerType.AnyLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ' Unlike the two inputs, which receive an empty string, the output parameter is
                ' given pTag.
                pGpParam = ApConfigGP.GetGPParameterFromApLayer(pTag, pApLayer, "out_longestflowpathcat_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pGpParam)
                m_longestFlowPathIndex = 2

                Return pParameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after the Return as well as after a failure, forcing a collection and
                ' waiting for finalizers so that COM objects created during the lookups are
                ' finalized.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Order matters here: the definitions are obtained first, UpdateParameters adjusts values only
    ''' when updateValues is set, internal validation then produces the messages, and UpdateMessages
    ''' sees them last.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try


            ' Fetched once and kept; later calls reuse the array, which UpdateParameters replaces
            ' with the caller's values.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception is turned into a fresh message set holding a single error with code 2,
            ' so the caller always receives a messages object.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Fills in the output parameter from configuration once it has a value. A local ApLayer
    ''' describes the output with HYDROID and DRAINID fields; the only thing read back from it below
    ''' is its tag name.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            Dim pFloodGV As IGPValue, pFloodPathGV As IGPValue
            Dim pGpFloodParam As IGPParameter, pGpFloodPathParam As IGPParameter

            ' From here on, m_parameters holds the caller's values rather than the definitions
            ' from ParameterInfo.
            m_parameters = paramvalues
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer = pApLayers.Create("LongestFlowPathCat", False)

            Dim pApFields As ApFields = pApLayer.Fields

            Dim pApfield As ApField

            pApfield = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustNotExist)
            pApFields.Add(pApfield, pApfield.TagName)

            pApfield = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MustNotExist)
            pApFields.Add(pApfield, pApfield.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)


            pGpFloodPathParam = m_parameters.Element(m_longestFlowPathIndex)
            pFloodPathGV = m_gpUtilities.UnpackGPValue(pGpFloodPathParam)
            ' Nothing happens while the output is empty. Once it is set, its fields come from the
            ' configured output layer, and its properties are updated only if the catchment input
            ' is also set.
            If Not (pFloodPathGV.IsEmpty) Then
                pApLayer = pApLayers.GetApLayerByTagName("LongestFlowPathCat")
                Dim pOutApLayer As ApLayer
                pOutApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.AnyLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pGpFloodPathParam, pOutApLayer)


                pGpFloodParam = m_parameters.Element(m_drainageAreaIndex)
                pFloodGV = m_gpUtilities.UnpackGPValue(pGpFloodParam)

                If Not (pFloodGV.IsEmpty) Then
                    ' Output properties are derived from the environment and the catchment input
                    ' value; repacking afterwards writes the changed value back into the output
                    ' parameter.
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pFloodGV, pFloodPathGV)


                    m_gpUtilities.PackGPValue(pFloodPathGV, pGpFloodPathParam)
                End If

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally

        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pGPMessage As IGPMessage
            ' Treats the message collection as a single IGPMessage and returns when its error flag
            ' is set; in either case the messages from internal validation pass through unchanged.
            pGPMessage = Messages
            If pGPMessage.IsError Then

                Return

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Stops at the first failure, reported as an error with code 2: missing Spatial Analyst
    ''' license, failed validation, unresolved layers or an error from the operation.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pSr As ISpatialReference = Nothing
        Try
            Dim sMsg As String = ""


            ' The license check reports through sMsg; an empty string means the license is
            ' available.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Return
            End If


            Dim pSeverity As Integer
            ' Validates again without updating values, and stops only when the highest severity
            ' equals the error level; warnings are allowed through.
            pSeverity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
            If pSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Parameter validation failed.")
                Return
            End If
            '0 = warning, 1= error, 2 = bad parameters.

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'create configuration xml file name
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'configuration xml file already exists, try get ArcHydro project name
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The debug level is read again just before the operation runs, so this first value is
            ' replaced.
            Dim iDebug As Integer = ApConfigBasic.ProgDebugLevel

            Dim pCatchParam As IGPParameter, pCatchGV As IGPValue = Nothing
            Dim pGridParam As IGPParameter, pGridGV As IGPValue = Nothing
            Dim pFloodPathParam As IGPParameter, pFloodGV As IGPValue = Nothing

            ' Values are taken by the indices ParameterInfo recorded, so the array must keep that
            ' parameter order.
            pCatchParam = paramvalues.Element(m_drainageAreaIndex)
            pCatchGV = m_gpUtilities.UnpackGPValue(pCatchParam)

            pGridParam = paramvalues.Element(m_flowDirIndex)
            pGridGV = m_gpUtilities.UnpackGPValue(pGridParam)


            pFloodPathParam = paramvalues.Element(m_longestFlowPathIndex)
            pFloodGV = m_gpUtilities.UnpackGPValue(pFloodPathParam)
            '***Prepare the input feature layers for ApGisGeoProcessing 

            Dim pApLayer As ApLayer

            Dim pApLayers As ApLayers
            Dim pApLayerGPValues As Collections.Hashtable
            ' Maps each layer tag to the parameter value supplied for it;
            ' GetApLayersByGPValueCollection pairs the tagged layers with these values.
            pApLayerGPValues = New Hashtable


            pApLayers = New ApLayers
            'catchment
            pApLayer = pApLayers.Create("Catchment", True)
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApfield As ApField

            ' The catchment input must already contain HYDROID. The output fields below are marked
            ' MustNotExist, meaning they are expected to be added to the new layer.
            pApfield = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)

            pApFields.Add(pApfield, pApfield.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayerGPValues.Add(pApLayer.TagName, pCatchGV)


            'FlowDirGrid
            pApLayer = pApLayers.Create("FlowDirGrid", True)
            ' The flow direction grid needs no field definitions; only its tag and value are
            ' registered.
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayerGPValues.Add(pApLayer.TagName, pGridGV)

            'LongestFlowPathCat
            pApLayer = pApLayers.Create("LongestFlowPathCat", False, ApLayer.ApLayerType.DomainLayer, ApLayer.ApLayerCreation.CreateNew)

            ' The output is created as a new domain layer carrying HYDROID, DRAINID and
            ' LENGTHDOWN.
            pApFields = pApLayer.Fields

            pApfield = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustNotExist)

            pApFields.Add(pApfield, pApfield.TagName)
            'Add missing fields to the longest flow path layer
            pApfield = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MustNotExist)
            pApFields.Add(pApfield, pApfield.TagName)
            pApfield = pApFields.Create("LENGTHDOWN", ApField.ApFieldMustExist.MustNotExist)
            pApFields.Add(pApfield, pApfield.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayerGPValues.Add(pApLayer.TagName, pFloodGV)

            ' The catchment input's spatial reference is passed when resolving layers; the cast
            ' requires that input to be a geodataset element, and the reference is released in
            ' Finally.
            pSr = CType(pCatchGV, IDEGeoDataset).SpatialReference

            Dim pErrorMsg As String = ""

            ' Replaces the local layer set with the resolved one; a non-empty error string means
            ' at least one layer could not be resolved, and the run stops.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pApLayerGPValues, pErrorMsg, pSr, "", False)

            If pErrorMsg <> "" Then
                message.AddError(2, pErrorMsg)
                Return
            End If

            iDebug = ApConfigBasic.ProgDebugLevel
            ' The operation reports failure through pErrorMsg and may also write to message;
            ' trackcancel is passed through so the run can be cancelled.
            ArcHydroOp.LongestFlowPathforCatchments(pApLayers, iDebug, trackcancel, message, pErrorMsg)

            If pErrorMsg <> "" Then
                message.AddError(2, pErrorMsg)
                Return
            End If

            ' The output is added only when the utilities allow adding to the map and the
            ' geoprocessor's AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap AndAlso CType(m_geoProcessor, IGeoProcessor).AddOutputsToMap Then


                pApLayer = pApLayers.GetApLayerByTagName("LongestFlowPathCat")

                Dim pOutputGV As IGPValue

                ' Wraps the output feature class path in a new feature layer value, writes it into
                ' the output parameter, adds it to the map under the layer's name and sets the
                ' parameter text to that path.
                pOutputGV = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)


                m_gpUtilities.PackGPValue(pOutputGV, pFloodPathParam)

                m_gpUtilities.AddToMap(pOutputGV, pApLayer.Name, False, Nothing)
                pFloodPathParam.Value.SetAsText(pApLayer.FullDataPathFC)

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' Unexpected exceptions are logged and also reported to the caller as an error
            ' carrying the full exception text.
            message.AddError(2, ex.ToString())

        Finally

            ' Releases the COM reference to the spatial reference whether the run succeeded or
            ' not; it stays Nothing if the failure came before it was read.
            If Not pSr Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pSr)
                pSr = Nothing
            End If

        End Try

    End Sub

#End Region


End Class
