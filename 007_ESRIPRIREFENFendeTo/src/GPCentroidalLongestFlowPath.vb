' Implements a geoprocessing tool that, for each subbasin, projects the subbasin's centroid point
' onto its longest flow path line and stores the part of that line from the projected point to the
' line's end as a new feature, together with its length. ParameterInfo must run first on an
' instance. It loads the program manager, creates m_gpUtilities and records the positions of the
' three input parameters and the output parameter, which Validate, UpdateParameters and Execute
' then read. Execute resolves the parameter values to layers through tag names, checks that each
' layer has the fields it needs, and hands them to CentroidalLongestFlowpathWk, which does the
' geometry and the editing. Features are matched across the layers by the subbasin HYDROID value
' equalling the DRAINID value in the centroid, longest flow path and output layers.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Serves as the tool object that the geoprocessing framework calls through IGPFunction2. One
''' instance keeps the program manager, the config names and the parameter indices between calls, so
''' the calls share state.
''' </summary>
Public Class GPCentroidalLongestFlowPath
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily by ParameterInfo. Validate, UpdateParameters and Execute use it without a
    ''' null check, so ParameterInfo must already have run on this instance.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' The parameter array that Validate passes to InternalValidate. Validate fills it from
    ''' ParameterInfo when it is empty, and each UpdateParameters call replaces it with the live
    ''' parameter values.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "CentroidalLongestFlowpath.xml"
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property, so the value must stay
    ''' within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Path of the config file, set only when no program manager is found in the map.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    ''' <summary>
    ''' Empty when the manager was loaded from the config file, otherwise the name of the active map
    ''' element. Every GetApLayer lookup receives it.
    ''' </summary>
    Private m_mapElementName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Passed as it stands to GetProgMgrInMap, so it is empty on the first call. When no manager is
    ''' found in the map, it is replaced by the node name that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array built by ParameterInfo: 0 subbasin, 1 centroid, 2 longest flow path,
    ''' 3 output. All four stay 0 until ParameterInfo runs, so every lookup by index depends on that
    ''' call.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_centroidalLongestFlowPathIndex As Integer
    Private m_centroidIndex As Integer
    Private m_longestFlowPathIndex As Integer
    Private m_utilsGen As New ApFramework.ApUtilsGen
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CentroidalLongestFlowpath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Centroidal Longest Flowpath"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks up the function name in the toolbox factory using the same string that Name
            ' returns, so the two strings must stay equal.
            Dim pGPFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return pGPFunctionFactory.GetFunctionName("CentroidalLongestFlowpath")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing supplies no custom renderer for any parameter.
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports the tool as licensed without any check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied for the tool.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                ' Prefers a program manager already attached to the open map. Without one, a fresh
                ' manager loads the config file from the application folder and the map element
                ' name is set to empty before the layer lookups below.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paramReturnArray As ESRI.ArcGIS.esriSystem.IArray
                Dim inSubbasin As IGPParameterEdit3
                Dim inCentroid As IGPParameterEdit3
                Dim inLongestFlowPath As IGPParameterEdit3

                Dim outCentroidalLongestFlowPath As IGPParameterEdit3
                Dim strActiveProjectID As String
                Dim pLayer As ApLayer
                ' Parameters are added in a fixed order, and each Add is followed by recording its
                ' index. Reordering the Adds without updating the index fields would make
                ' UpdateParameters and Execute read the wrong parameter.
                paramReturnArray = New ESRI.ArcGIS.esriSystem.Array
                Dim aliasName As String
                inSubbasin = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                outCentroidalLongestFlowPath = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                aliasName = ""
                ' Resolves the configured Subbasin layer. GetGPParameterFromApLayer then turns it
                ' into a required input parameter named in_subbasin_features. The centroid and
                ' longest flow path parameters below are built the same way.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", _
                                                aliasName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                inSubbasin = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_subbasin_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramReturnArray.Add(inSubbasin)
                m_subbasinIndex = 0
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Centroid", _
                                               aliasName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                inCentroid = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_centroid_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramReturnArray.Add(inCentroid)
                m_centroidIndex = 1
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "LongestFlowPath", _
                                               aliasName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                inLongestFlowPath = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_longestflowpath_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                paramReturnArray.Add(inLongestFlowPath)
                m_longestFlowPathIndex = 2

                ' The output parameter is built the same way, but with the output direction, and
                ' it is the only one given aliasName.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "CentroidalLongestFlowPath", _
                                               aliasName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                outCentroidalLongestFlowPath = ApConfigGP.GetGPParameterFromApLayer(aliasName, pLayer, "out_centroidallongestflowpath_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                ' When the active project ID is numeric and the output layer's alias does not
                ' already end with it, the default output becomes aliasName, a backslash, the
                ' alias and the ID. For example, alias CentroidalLongestFlowPath with ID 3 gives
                ' aliasName\CentroidalLongestFlowPath3. A non-numeric or empty ID keeps the value
                ' from GetGPParameterFromApLayer.
                strActiveProjectID = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateProject", "ActiveProjectID", "", "")
                If IsNumeric(strActiveProjectID) Then
                    If Not pLayer.AliasName.EndsWith(strActiveProjectID) Then
                        outCentroidalLongestFlowPath.Value = m_gpUtilities.CreateParameterValue(aliasName & "\" & pLayer.AliasName & strActiveProjectID, New GPFeatureLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    End If
                End If
                paramReturnArray.Add(outCentroidalLongestFlowPath)
                m_centroidalLongestFlowPathIndex = 3

                Return paramReturnArray
            Catch ex As Exception
                ' On any failure the error is logged, and the property falls through to return
                ' Nothing as the parameter array.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            Finally
                ' Forces a collection and waits for finalizers so that COM objects whose wrappers
                ' are no longer referenced are released now.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Checks the parameters and returns the validation messages. On an exception the error is
    ''' logged and returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Filling m_parameters from ParameterInfo also creates m_gpUtilities and sets the
            ' index fields used by the calls below.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters also assigns paramvalues to m_parameters before InternalValidate
            ' reads it.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim messages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' InternalValidate checks the values against the parameter array. Its messages are
            ' then passed through UpdateMessages and returned to the caller.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                                         updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Errors are added with code 2 throughout this class.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ' Internal validate is automatically called by ArcMap and ArcCatalog with the proper 
        ' parameters before callingIGPFunction2::UpdateMessages. 

        Try
            Dim aliasName As String = ""
            m_parameters = paramvalues
            Dim pLayers As ApLayers
            pLayers = New ApLayers
            Dim pOutputLayer As ApLayer
            ' Describes the output layer with two fields declared as new fields, DRAINID and
            ' CENTROIDALFL. These match the fields that Execute declares for the output.
            pOutputLayer = pLayers.Create("CentroidalLongestFlowPath", False)
            Dim outCentroidalLongestFlowPathFields As ApFields
            outCentroidalLongestFlowPathFields = pOutputLayer.Fields
            Dim inCentroidalLongestFlowPathFields As ApField
            Dim drainageId As ApField
            drainageId = outCentroidalLongestFlowPathFields.Create("DRAINID", ApField.ApFieldMustExist.NewField)
            outCentroidalLongestFlowPathFields.Add(drainageId, drainageId.TagName)
            inCentroidalLongestFlowPathFields = outCentroidalLongestFlowPathFields.Create("CENTROIDALFL", ApField.ApFieldMustExist.NewField)
            outCentroidalLongestFlowPathFields.Add(inCentroidalLongestFlowPathFields, inCentroidalLongestFlowPathFields.TagName)
            pLayers.Add(pOutputLayer, pOutputLayer.TagName)

            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            ' Reads the output by the index ParameterInfo stored. When an output has been given,
            ' the parameter is updated with the described fields against the configured output
            ' layer. An empty output leaves the parameter unchanged.
            pGPParam = paramvalues.Element(m_centroidalLongestFlowPathIndex)
            Dim pGPValue As IGPValue
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            If Not pGPValue.IsEmpty Then
                Dim pApLayer As ApLayer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, pOutputLayer.TagName, _
                                                aliasName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pGPParam, pOutputLayer, pApLayer)
            End If
        Catch ex As Exception
            ' Failures are only logged, so validation carries on with the parameters as they were.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMsg As ESRI.ArcGIS.Geodatabase.IGPMessage
            ' Messages is cast to IGPMessage to test its error state. The method adds no messages
            ' of its own in either case, and a failed cast is only logged.
            pMsg = Messages
            If pMsg.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            Dim progDebugLevel As Integer

            ' Repeats the lookup from ParameterInfo so that the manager, node name and map element
            ' name reflect the map at the time the tool runs.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            progDebugLevel = ApConfigBasic.ProgDebugLevel
            ' layerTagCol maps each layer's tag name to the value given for that layer. It pairs
            ' with pInLayers, which lists the same tags with the fields each layer must have.
            Dim layerTagCol As New Hashtable
            Dim pInLayers As ApLayers
            pInLayers = New ApLayers

            'Subbasin
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pGPParam = paramvalues.Element(m_subbasinIndex)
            Dim pGPValue As IGPValue
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim inSubbasinLayer As ApLayer
            Dim inSubbasinFields As ApFields
            Dim hydroID As ApField
            ' Inputs are created with True and the output with False. The subbasin must already
            ' carry a HYDROID field, the key that is matched against DRAINID in the other layers.
            inSubbasinLayer = pInLayers.Create("Subbasin", True)
            inSubbasinFields = inSubbasinLayer.Fields
            hydroID = inSubbasinFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            inSubbasinFields.Add(hydroID, hydroID.TagName)
            pInLayers.Add(inSubbasinLayer, inSubbasinLayer.TagName)
            ' Hashtable.Add throws on a repeated key, so each tag can be added only once.
            layerTagCol.Add(inSubbasinLayer.TagName, pGPValue)

            'Centroid
            pGPParam = paramvalues.Element(m_centroidIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim inCentroidLayer As ApLayer
            Dim inCentroidFields As ApFields
            Dim drainId As ApField
            ' Centroids are matched through a DRAINID field that must already exist.
            inCentroidLayer = pInLayers.Create("Centroid", True)
            inCentroidFields = inCentroidLayer.Fields
            drainId = inCentroidFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            inCentroidFields.Add(drainId, drainId.TagName)
            pInLayers.Add(inCentroidLayer, inCentroidLayer.TagName)
            layerTagCol.Add(inCentroidLayer.TagName, pGPValue)

            'LongestFlowPath
            pGPParam = paramvalues.Element(m_longestFlowPathIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim inLongestFlowPathLayer As ApLayer
            Dim inLongestFlowPathFields As ApFields
            Dim drainageId As ApField
            ' Longest flow paths are matched through a DRAINID field that must already exist.
            inLongestFlowPathLayer = pInLayers.Create("LongestFlowPath", True)
            inLongestFlowPathFields = inLongestFlowPathLayer.Fields
            drainageId = inLongestFlowPathFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            inLongestFlowPathFields.Add(drainageId, drainageId.TagName)
            pInLayers.Add(inLongestFlowPathLayer, inLongestFlowPathLayer.TagName)
            layerTagCol.Add(inLongestFlowPathLayer.TagName, pGPValue)

            'Centroidal LongestFlowpath
            Dim pOutGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pOutGPParam = paramvalues.Element(m_centroidalLongestFlowPathIndex)
            Dim pOutGPValue As IGPValue
            pOutGPValue = m_gpUtilities.UnpackGPValue(pOutGPParam)
            Dim outCentroidalLongestFlowPathLayer As ApLayer
            Dim outCentroidalLongestFlowPathFields As ApFields
            ' Both output fields are declared NewField rather than MustExist, unlike the input
            ' fields above.
            outCentroidalLongestFlowPathLayer = pInLayers.Create("CentroidalLongestFlowPath", False)
            outCentroidalLongestFlowPathFields = outCentroidalLongestFlowPathLayer.Fields
            Dim inCentroidalLongestFlowPathFields As ApField
            inCentroidalLongestFlowPathFields = outCentroidalLongestFlowPathFields.Create("CENTROIDALFL", ApField.ApFieldMustExist.NewField)
            outCentroidalLongestFlowPathFields.Add(inCentroidalLongestFlowPathFields, inCentroidalLongestFlowPathFields.TagName)
            drainageId = outCentroidalLongestFlowPathFields.Create("DRAINID", ApField.ApFieldMustExist.NewField)
            outCentroidalLongestFlowPathFields.Add(drainageId, drainageId.TagName)
            pInLayers.Add(outCentroidalLongestFlowPathLayer, outCentroidalLongestFlowPathLayer.TagName)
            layerTagCol.Add(outCentroidalLongestFlowPathLayer.TagName, pOutGPValue)

            'check layers
            Dim exMessage As String
            exMessage = ""
            Dim inApLayers As ApLayers
            ' Resolves every tag to an actual layer from the given values. Any problem comes back
            ' as text in exMessage, and then the tool reports it and stops before any data is
            ' touched.
            inApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, pInLayers, layerTagCol, exMessage, Nothing, "")
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' The worker's return value is not used. Success or failure is judged only by
            ' exMessage, which the worker sets on cancellation, on a missing flow path or
            ' centroid, and on any exception.
            CentroidalLongestFlowpathWk(inApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' Runs only when the host allows adding results and an output was given. The parameter
            ' value is rebuilt from the full path of the output feature class, packed back into
            ' the parameter, added to the map under the layer name, set as text and symbolized.
            If m_gpUtilities.CanAddToMap AndAlso Not pOutGPValue.IsEmpty Then
                Dim pOutLayer As ApLayer
                pOutLayer = inApLayers.GetApLayerByTagName("CentroidalLongestFlowPath")
                pOutGPValue = m_gpUtilities.CreateParameterValue(pOutLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutGPValue, pOutGPParam)
                m_gpUtilities.AddToMap(pOutGPValue, pOutLayer.Name, False, Nothing)
                pOutGPParam.Value.SetAsText(pOutLayer.FullDataPathFC)
                ApConfigGP.ApplySymbology(m_apProgMgr, pOutLayer)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The members ending in 1 are public wrappers outside the interface. Each forwards to the
    ''' matching interface member with the same arguments and result.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Returns a status text. Callers should check exMessage, which is set on every failure path
    ''' and is left untouched on success.
    ''' </summary>
    Public Function CentroidalLongestFlowpathWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                               ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                               ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                               ByRef exMessage As String) As String
        Dim pGPUtils1 As IGPUtilities2
        Dim fCursor As IFeatureCursor
        Dim pCentroidCur As IFeatureCursor
        Dim pCursor As ICursor
        Dim intCursor As IFeatureCursor
        Dim pCentroidFCursor As IFeatureCursor
        Dim pStepProgressor As IStepProgressor
        Dim drainIDq As String
        Dim pCentroidPoint As IFeature
        Dim intFeat As IFeature
        Dim curDistance As Double, distFromPoint As Double
        Dim fromRightSide As Boolean
        ' Counts the features stored since the edit session was last opened, and is reset every
        ' 5000.
        Dim fc As Long

        Try
            pGPUtils1 = New GPUtilitiesClass
            'define input parameters
            Dim pSubbasinFeatureLayer As IFeatureLayer
            Dim pSubbasinFeatureClass As IFeatureClass
            Dim subbasinFields As ApFields
            Dim pSubbasinLayer As ApLayer
            Dim pLongestFlowpathFeatureLayer As IFeatureLayer
            Dim pLongestFlowpathFeatureClass As IFeatureClass
            Dim pLongestFlowpathLayer As ApLayer
            Dim longestFlowpathFields As ApFields
            Dim longestFlowpathId As ApField
            Dim subbasinLongestFlowpathId As ApField
            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinFeatureLayer = pSubbasinLayer.pLayer
            pSubbasinFeatureClass = pSubbasinFeatureLayer.FeatureClass
            subbasinFields = pSubbasinLayer.Fields
            ' Field indices are refreshed against each feature class before any .index value is
            ' read from those fields below.
            subbasinFields.UpdateFieldsIndex(pSubbasinFeatureClass)
            pLongestFlowpathLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            pLongestFlowpathFeatureLayer = pLongestFlowpathLayer.pLayer
            pLongestFlowpathFeatureClass = pLongestFlowpathFeatureLayer.FeatureClass
            longestFlowpathFields = pLongestFlowpathLayer.Fields
            longestFlowpathFields.UpdateFieldsIndex(pLongestFlowpathFeatureClass)

            'define output parameters
            Dim pCentroidFeatureLayer As IFeatureLayer
            Dim pCentroidFeatureClass As IFeatureClass
            Dim pCentroidLayer As ApLayer
            Dim areaId As ApField
            Dim outCentroidalLongestFlowPathFeatureLayer As IFeatureLayer
            Dim outCentroidalLongestFlowPathFeatureClass As IFeatureClass
            Dim outCentroidalLongestFlowPathLayer As ApLayer
            Dim inCentroidalLongestFlowPathFields As ApField
            Dim outDrainageId As ApField
            pCentroidLayer = apLayers.GetApLayerByTagName("Centroid")
            pCentroidFeatureLayer = pCentroidLayer.pLayer
            pCentroidFeatureClass = pCentroidFeatureLayer.FeatureClass
            pCentroidLayer.Fields.UpdateFieldsIndex(pCentroidFeatureClass)
            outCentroidalLongestFlowPathLayer = apLayers.GetApLayerByTagName("CentroidalLongestFlowPath")
            outCentroidalLongestFlowPathFeatureLayer = outCentroidalLongestFlowPathLayer.pLayer
            outCentroidalLongestFlowPathFeatureClass = outCentroidalLongestFlowPathFeatureLayer.FeatureClass
            outCentroidalLongestFlowPathLayer.Fields.UpdateFieldsIndex(outCentroidalLongestFlowPathFeatureClass)
            ' The subbasin HYDROID is the key. DRAINID in the centroid, longest flow path and
            ' output layers holds the same value for the same subbasin.
            subbasinLongestFlowpathId = pSubbasinLayer.Fields.GetApFieldByTagName("HYDROID")
            inCentroidalLongestFlowPathFields = outCentroidalLongestFlowPathLayer.Fields.GetApFieldByTagName("CENTROIDALFL")
            outDrainageId = outCentroidalLongestFlowPathLayer.Fields.GetApFieldByTagName("DRAINID")
            areaId = pCentroidLayer.Fields.GetApFieldByTagName("DRAINID")
            longestFlowpathId = pLongestFlowpathLayer.Fields.GetApFieldByTagName("DRAINID")

            Dim outWs As IWorkspace
            Dim pDataset As IDataset
            ' The output workspace serves as the workspace for the temporary selection when no
            ' subbasin is selected.
            pDataset = outCentroidalLongestFlowPathFeatureClass
            outWs = pDataset.Workspace
            Dim pSelectSubbasin As IFeatureSelection
            Dim pSelSubbasinSet As ISelectionSet
            Dim selSubbasins As Long
            Dim allFeatures As Boolean
            pSelectSubbasin = pSubbasinFeatureLayer
            pSelSubbasinSet = pSelectSubbasin.SelectionSet
            selSubbasins = pSelSubbasinSet.Count
            ' With no subbasins selected, every subbasin is processed through an ID selection set
            ' over the whole class. selSubbasins stays 0 and marks this case further down.
            If selSubbasins = 0 Then
                pSelSubbasinSet = pSubbasinFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, outWs)
                allFeatures = True
            End If
            Dim affectedDrains As New List(Of Integer)
            Dim selectDrains As New List(Of Integer)
            Dim sel1OutletPoints As New List(Of Integer)
            Dim pQueryFilter As IQueryFilter
            Dim pFeat As IFeature
            Dim drainageIdVal As Object
            ' Collects the HYDROID of each processed subbasin, skipping nulls. These IDs drive
            ' both the removal of old output and the main loop. Int keeps the whole-number part of
            ' each value.
            pSelSubbasinSet.Search(Nothing, False, fCursor)
            pFeat = fCursor.NextFeature
            Do Until pFeat Is Nothing
                drainageIdVal = pFeat.Value(subbasinLongestFlowpathId.index)
                If Not IsDBNull(drainageIdVal) Then sel1OutletPoints.Add(Int(drainageIdVal))
                pFeat = fCursor.NextFeature
            Loop
            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            Dim pTable As ITable
            pTable = outCentroidalLongestFlowPathFeatureClass
            ' Existing output rows are cleared before new ones are written, so a recomputed
            ' subbasin does not end up with two result features.
            If pTable.RowCount(Nothing) > 0 Then
                ' With nothing selected, the known IDs are simply the processed IDs. With a
                ' selection, the known IDs are every HYDROID in the subbasin class, read here
                ' through a separate cursor.
                If selSubbasins = 0 Then
                    affectedDrains = sel1OutletPoints
                Else
                    Dim areaIdVal As Object
                    pCentroidCur = pSubbasinFeatureClass.Search(Nothing, False)
                    pCentroidPoint = pCentroidCur.NextFeature
                    Do Until pCentroidPoint Is Nothing
                        areaIdVal = pCentroidPoint.Value(subbasinLongestFlowpathId.index)
                        If Not IsDBNull(areaIdVal) Then affectedDrains.Add(Int(areaIdVal))
                        pCentroidPoint = pCentroidCur.NextFeature
                    Loop
                    If Not pCentroidCur Is Nothing Then
                        Marshal.ReleaseComObject(pCentroidCur)
                        pCentroidCur = Nothing
                    End If
                End If
                Dim pRow As IRow
                Dim doit As Boolean
                ' A row is marked when its DRAINID matches no known subbasin or belongs to a
                ' subbasin about to be recomputed. Rows of unselected existing subbasins are kept,
                ' and rows with a null DRAINID are never deleted. Example: subbasins 1, 2 and 3
                ' with 2 selected, and output rows 1, 2 and 7, give the list (2,7) and keep row 1.
                ' With nothing selected, every row with a non-null DRAINID is marked.
                pCursor = pTable.Search(Nothing, False)
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing
                    doit = False
                    drainageIdVal = pRow.Value(outDrainageId.index)
                    If Not IsDBNull(drainageIdVal) Then
                        If Not affectedDrains.Contains(Int(drainageIdVal)) Then
                            doit = True
                        Else
                            If sel1OutletPoints.Contains(Int(drainageIdVal)) Then
                                doit = True
                            End If
                        End If
                    End If
                    If doit Then
                        selectDrains.Add(Int(drainageIdVal))
                        ' drainIDq starts as Nothing, which VB compares as equal to an empty
                        ' string, so the first ID opens the list with a parenthesis.
                        If drainIDq = "" Then
                            drainIDq = "(" & Int(drainageIdVal)
                        Else
                            drainIDq = drainIDq & "," & Int(drainageIdVal)
                        End If
                    End If
                    pRow = pCursor.NextRow
                Loop
                If Not pCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

                ' All marked rows are removed by one IN query inside their own edit session on the
                ' output class. The closing parenthesis is added only here, once the list has
                ' entries.
                If selectDrains.Count > 0 Then
                    pGPUtils1.SetupEditSession(outCentroidalLongestFlowPathFeatureClass)
                    drainIDq = drainIDq & ")"
                    pQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = outDrainageId.Name & " in " & drainIDq
                    pTable.DeleteSearchedRows(pQueryFilter)
                    pGPUtils1.CleanupEditSession(False)
                End If

            End If
            ' The edit session for the new features is opened on the subbasin class, kept across
            ' the loop, and closed and reopened every 5000 features.
            pGPUtils1.SetupEditSession(pSubbasinFeatureClass)

            Dim pCentroid As IPoint
            Dim longestFlowpathIdVal As Object
            Dim longestFlowpathQF As IQueryFilter
            Dim pPolyline As IPolyline
            Dim pPolyline2 As IPolyline

            ' The progressor gets a range of selSubbasins and is advanced by one step for each
            ' feature written.
            If Not trackcancel Is Nothing Then
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = selSubbasins
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Computing centroidal longest flowpath.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If
            If Not messages Is Nothing Then messages.AddMessage("Computing centroidal longest flowpath..")
            ' IDs are processed in the order the subbasin cursor returned them. A missing flow
            ' path or centroid for any ID stops the whole run with a message rather than skipping
            ' that ID.
            For i As Integer = 0 To sel1OutletPoints.Count - 1
                longestFlowpathIdVal = sel1OutletPoints.Item(i)

                ' Cancellation is checked before each subbasin. It hides the progressor, closes
                ' the edit session and returns the cancel text through exMessage.
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
                    pGPUtils1.CleanupEditSession(False)
                    Return exMessage
                End If

                ' Items come from a List(Of Integer), so the DBNull test always passes and both
                ' lookups run for every ID.
                If Not IsDBNull(longestFlowpathIdVal) Then
                    longestFlowpathQF = New QueryFilter
                    ' Val turns the boxed ID into a number. For ID 12 and a field named DRAINID,
                    ' the clause reads DRAINID = 12.
                    longestFlowpathQF.WhereClause = longestFlowpathId.Name & " = " & Val(longestFlowpathIdVal) & ""

                    ' Only the first matching flow path is used. The cursor does not recycle
                    ' features, so intFeat stays valid after the cursor is released below.
                    intCursor = pLongestFlowpathFeatureClass.Search(longestFlowpathQF, False)
                    intFeat = intCursor.NextFeature
                    If intFeat Is Nothing Then
                        exMessage = "Compute flow path for the drainage area and try again!"
                        pGPUtils1.CleanupEditSession(False)
                        Return exMessage
                    End If
                    If Not intCursor Is Nothing Then
                        Marshal.ReleaseComObject(intCursor)
                        intCursor = Nothing
                    End If

                    longestFlowpathQF = New QueryFilter
                    longestFlowpathQF.WhereClause = areaId.Name & " = " & Val(longestFlowpathIdVal) & ""
                    ' Likewise, only the first centroid with a matching DRAINID is used, and it
                    ' stays valid after its cursor is released.
                    pCentroidFCursor = pCentroidFeatureClass.Search(longestFlowpathQF, False)
                    pCentroidPoint = pCentroidFCursor.NextFeature
                    If pCentroidPoint Is Nothing Then
                        exMessage = "Compute centroid for the drainage area and try again!"
                        pGPUtils1.CleanupEditSession(False)
                        Return exMessage
                    End If
                    If Not pCentroidFCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCentroidFCursor)
                        pCentroidFCursor = Nothing
                    End If
                End If

                ' Projects the centroid onto the flow path without extending the line. curDistance
                ' is the distance along the line from its start to the nearest point, and
                ' GetSubcurve keeps the part from there to the line's end. Example: a path 1000
                ' long whose nearest point lies 400 from its start yields a piece from 400 to
                ' 1000, which is 600 long.
                pPolyline = intFeat.ShapeCopy
                pCentroid = New Point
                pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                                pCentroidPoint.ShapeCopy, False, _
                                                pCentroid, _
                                                curDistance, distFromPoint, fromRightSide)
                pPolyline.GetSubcurve(curDistance, pPolyline.Length, False, pPolyline2)

                ' Each result gets the subbasin ID in DRAINID and its own length in CENTROIDALFL,
                ' measured in the length units of the flow path's coordinates.
                Dim pFeatureBuffer As IFeature
                pFeatureBuffer = outCentroidalLongestFlowPathFeatureClass.CreateFeature
                pFeatureBuffer.Shape = pPolyline2
                pFeatureBuffer.Value(outDrainageId.index) = Val(longestFlowpathIdVal)
                pFeatureBuffer.Value(inCentroidalLongestFlowPathFields.index) = pPolyline2.Length
                pFeatureBuffer.Store()
                fc += 1
                ' Closing and reopening the session after every 5000 stored features limits how
                ' many new features a single session holds.
                If fc = 5000 Then
                    pGPUtils1.CleanupEditSession(False)
                    pGPUtils1.SetupEditSession(pSubbasinFeatureClass)
                    fc = 0
                End If

                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If
            Next
            ' Closes the session with False on the normal path, whereas the exception path below
            ' passes True.
            pGPUtils1.CleanupEditSession(False)
            ' Records the subbasin layer's alias on the output layer under the Subbasin tag.
            outCentroidalLongestFlowPathLayer.SetTagValue("Subbasin", pSubbasinLayer.AliasName)
            Return "Centroidal longest flowpath computed successfully!"
        Catch ex As Exception
            ' Any exception closes the edit session with True and returns the full exception text
            ' through exMessage.
            pGPUtils1.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases any cursor still held after an early exit. Cursors released on the normal
            ' path were set to Nothing, so none is released twice.
            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If Not pCentroidFCursor Is Nothing Then
                Marshal.ReleaseComObject(pCentroidFCursor)
                pCentroidFCursor = Nothing
            End If
            If Not intCursor Is Nothing Then
                Marshal.ReleaseComObject(intCursor)
                intCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pCentroidCur Is Nothing Then
                Marshal.ReleaseComObject(pCentroidCur)
                pCentroidCur = Nothing
            End If
            ' Hiding the progressor here covers every exit, including the cancel and error
            ' returns.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
        End Try

    End Function
End Class
