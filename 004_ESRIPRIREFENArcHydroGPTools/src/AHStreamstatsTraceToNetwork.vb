' Registers a geoprocessing tool that traces from input batch points to a named geometric network
' and writes three output feature classes: 3D trace lines, 3D paths to the network, and
' intersection points. ParameterInfo builds six parameters from the Arc Hydro XML configuration
' and records their positions in index fields. Validate and Execute read parameters back by those
' indices. Execute re-resolves the configuration and collects the inputs into tagged ApLayers and
' a Params hashtable, then hands them to doStreamstatsTracetoNetwork. It then packs the resulting
' feature class paths back into the output parameters and can add them to the map.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools.ExtractParams
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro.ArcGISCommon
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ArcMapUI
Imports Microsoft.Win32
Imports System.Xml

''' <summary>
''' Geoprocessing function object; the framework queries its properties, then calls Validate,
''' possibly repeatedly, and finally Execute on the same instance, so the fields below carry state
''' between those calls.
''' </summary>
Public Class AHStreamstatsTraceToNetwork

    Implements IGPFunction2

    Public Const ClassId As String = "f7d9c2a0-08d3-47fb-8c68-50ce60a9b133"
    Public Const InterfaceId As String = "32aa251d-b5d7-4ed9-87aa-048984521892"
    Public Const EventsId As String = "3a7749be-f6ef-408c-8878-eaab6115bbb3"
    Private m_metaDataFile As String = "StreamstatsTracetoNetwork_archydro.xml"
    ''' <summary>
    ''' Held as Int64 but narrowed with CInt in HelpContext; 60060511 is within the Int32 range, so
    ''' the conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Int64 = 60060511

    ''' <summary>
    ''' Created lazily inside ParameterInfo; Validate triggers ParameterInfo when m_parameters is
    ''' Nothing, but Execute uses this field directly and does not create it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions passed to InternalValidate; first filled from ParameterInfo in
    ''' Validate, later overwritten with the live values in UpdateParameters.
    ''' </summary>
    Private m_parameters As IArray
#Region "Workspace and Geoprocessing Functions"
    ''' <summary>
    ''' Configuration state shared by ParameterInfo and Execute: either the manager found in the
    ''' current map, or one loaded from ArcHydroTools.xml under the application path, in which case
    ''' m_configNodeName comes from LoadXml.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Only read through IGeoProcessor.AddOutputsToMap in Execute, to decide whether outputs are
    ''' added to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

#End Region

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName, or the factory lookup
            ' returns a different or no function name.
            Return "StreamstatsTracetoNetwork"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Streamstats Trace to Network"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim pFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Resolves this tool's function name through the factory by the same string as Name.
            Return CType(pFunctionFactory.GetFunctionName("StreamstatsTracetoNetwork"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            ' Builds the parameter array in a fixed order; any exception is logged and the
            ' property then returns Nothing, since ParameterInfo is never assigned on that path.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                'check if the config table is in system, if not load one
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' When no manager is found in the map, the configuration is loaded from file; only
                ' the in-map branch sets m_ahProjName, so in the file branch it keeps any earlier
                ' value.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit3 = New GPParameter
                Dim pOutParam As IGPParameterEdit3 = New GPParameter
                Dim pApLayer As ApLayer
                Dim LayerName As String

                'Input Trace Points
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", LayerName)
                ' The input point parameter gets an empty default name, unlike the outputs, which
                ' take LayerName from the configuration.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                pArray.Add(pParam)

                ' These index fields tie each parameter's position in pArray to the reads in
                ' Validate, Execute and UpdateParameters; reordering the Add calls without
                ' updating them makes Execute unpack the wrong parameter.
                m_globalwatershedpointIndex = 0

                ' geometric network name field
                pParam = ApConfigGP.GetGPParameterString("HYDRO_NET", "in_networkname", "Geometric Network Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' Required string parameter whose default text is HYDRO_NET; Execute passes its
                ' text as NetworkName.
                pArray.Add(pParam)
                m_networknameIndex = 1


                'output trace features (line)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", LayerName)
                ' LayerName here is whatever the preceding GetApLayer call left in it, and it
                ' becomes the default output name.
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(LayerName, pApLayer, "out_Line3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pArray.Add(pOutParam)
                m_outtracefeaturesIndex = 2

                'output path to network features (polyline)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PathtoNetwork3d", LayerName)
                ' If the configuration has no PathtoNetwork3d entry, a bare geodatabase feature
                ' class layer with that tag stands in, so the output parameter can still be built.
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer
                    pApLayer.TagName = "PathtoNetwork3d"
                    pApLayer.LayerType = ApLayer.ApLayerType.Geodatabase_FeatureClass
                End If
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(LayerName, pApLayer, "out_pathtoNetwork3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pArray.Add(pOutParam)
                m_outpathtonetworkIndex = 3

                'output intersection point features (point)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoint", LayerName)
                ' Same fallback as above, for the IntersectPoint tag.
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer
                    pApLayer.TagName = "IntersectPoint"
                    pApLayer.LayerType = ApLayer.ApLayerType.Geodatabase_FeatureClass
                End If
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(LayerName, pApLayer, "outintersectpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pArray.Add(pOutParam)
                m_outintersectpointIndex = 4

                'input xml config file
                Dim pFileDom As IGPFileDomain = New GPFileDomain
                pFileDom.AddType("xml")
                ' Optional; when Execute finds text in it, that file replaces the configuration
                ' node name used for the whole run.
                pParam = ApConfigGP.GetGPParameterFile(pFileDom, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pParam)
                m_xmlconfigfileIndex = 5

                ' Assigning to the property name sets the value returned by Get.
                ParameterInfo = pArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces collection and finalizer runs so COM objects created while building
                ' parameters are released before control returns to the framework.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Private m_globalwatershedIndex As Integer
    Private m_globalwatershedpointIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_sessionIDIndex As Integer
    Private m_networknameIndex As Integer
    Private m_outtracefeaturesIndex As Integer
    Private m_outpathtonetworkIndex As Integer
    Private m_outintersectpointIndex As Integer
    Private s As String

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        ' Any exception is logged and turned into a single error message, so the dialog shows the
        ' failure instead of the call throwing.
        Try
            ' The first Validate call builds the definitions, which also creates m_gpUtilities.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' Output properties are updated only when the framework asks for value updates, before
            ' internal validation runs on the same values.
            If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

            ' Validation runs against m_parameters, which after UpdateParameters holds the live
            ' parameter values rather than the ParameterInfo definitions.
            Dim results As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, results)

            Return results
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Each failure path adds an error to message and leaves through Exit Try or Exit Sub; the
    ''' Finally block always releases the spatial reference taken from the input points.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim results As IGPMessages
        Dim msg As String = ""
        Dim pSpatialRef As ISpatialReference = Nothing

        Try
            'check out spatialanalysis if it is not checked out
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(msg)
            ' A non-empty msg from the license check means Spatial Analyst is unavailable, and the
            ' tool stops before touching any parameter.
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            ' Validation without updating values; only the error severity and the first message
            ' are used below.
            results = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bHasError As Boolean = False
            If results.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If


            'check if the config table is in system, if not load one
            Dim pApLayer As ApLayer
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pGPParam As IGPParameter
            Dim pWatershedPoint As ApLayer, sFn As String, pGPVal As IGPValue



            'get global point feature if the feature is not valid (not all fields are there)
            'note: for some reason we need to create global point feature shape index since we cannot call unpack too many time in arcmap
            If results.GetMessage(0).IsError Then
                ' If the first message is an error, the point input is replaced by the BatchPoint
                ' layer named in the configuration, and validation is run again on the substituted
                ' value.
                pGPParam = paramvalues.Element(m_globalwatershedpointIndex)
                m_gpUtilities.UnpackGPValue(pGPParam)
                pWatershedPoint = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", sFn)
                pGPVal = ApConfigGP.GPValueFromApLayer(sFn, pWatershedPoint, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPVal, pGPParam)
                bHasError = True
            End If

            ' Reset Results for the Inputs need to be inspected
            If bHasError = True Then
                ' Re-validation happens only when a substitution was made or the first pass
                ' already had an error.
                results = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            'reset errors for input validation
            bHasError = False

            'now check all the parameters not specified by the configuration within the messages
            If results.GetMessage(0).IsError Then
                ' Only message 0 is inspected; errors on other parameters do not stop execution
                ' here.
                message.AddError(2, "in_batchpoint_features not defined properly.") : bHasError = True
            End If

            If bHasError Then
                ' Exit Try skips the rest of the work but still runs Finally.
                Exit Try
            End If

            ' set full path if there is not a path from the parameter
            Dim pGlobalPointParam As IGPParameter = paramvalues.Element(m_globalwatershedpointIndex)
            Dim pGPBatchPointVal As IGPValue = m_gpUtilities.UnpackGPValue(pGlobalPointParam)
            ' The input dataset's spatial reference is passed on to layer resolution and released
            ' in Finally, because it is a COM object.
            pSpatialRef = CType(pGPBatchPointVal, IDEGeoDataset).SpatialReference

            'networkname
            Dim pGPNetParam As IGPParameter = paramvalues.Element(m_networknameIndex)
            ' GetAsText returns the network name text, for example HYDRO_NET by default.
            Dim netName As String = m_gpUtilities.UnpackGPValue(pGPNetParam).GetAsText()


            'output layers
            Dim pOutLine3DParam As IGPParameter = paramvalues.Element(m_outtracefeaturesIndex)
            Dim pOutLine3DGPValue As IGPValue
            ' Output values are unpacked before execution so their target names and locations can
            ' be handed to layer resolution through LayerCollection.
            pOutLine3DGPValue = m_gpUtilities.UnpackGPValue(pOutLine3DParam)
            Dim pOutPathToNetworkParam As IGPParameter = paramvalues.Element(m_outpathtonetworkIndex)
            Dim pOutPathToNetworkGPValue As IGPValue
            pOutPathToNetworkGPValue = m_gpUtilities.UnpackGPValue(pOutPathToNetworkParam)
            Dim pOutIntersectPointParam As IGPParameter = paramvalues.Element(m_outintersectpointIndex)
            Dim pOutIntersectPointGPValue As IGPValue
            pOutIntersectPointGPValue = m_gpUtilities.UnpackGPValue(pOutIntersectPointParam)

            'xmlconfig
            Dim pUIDParam As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim pUIDVal As IGPValue
            pUIDVal = m_gpUtilities.UnpackGPValue(pUIDParam)
            Dim sXmlFilePath As String
            ' An XML file given here re-initialises the configuration and supplies its own node
            ' name; an empty parameter leaves the configuration as it was.
            If Not pUIDVal.IsEmpty Then
                If pUIDVal.GetAsText() <> "" Then
                    sXmlFilePath = pUIDVal.GetAsText()
                    initConfig(sXmlFilePath)
                    Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName(sXmlFilePath)
                    ConfigNodeName() = sConfigNodeName
                End If
            End If


            ' Falls back to the node name resolved earlier in this method when no XML file set
            ' one.
            If ConfigNodeName() = "" Then
                ConfigNodeName() = m_configNodeName
            End If

            ' The trace direction is fixed; it is converted to the TraceType enum's integer value
            ' further down.
            Dim sTraceType As String = "Downstream"

            ' set up the parameters don't have a match parameter in the table
            Dim Params As Hashtable = New Hashtable
            ' Params carries settings that have no matching configuration parameter;
            ' doStreamstatsTracetoNetwork receives it and may return RETURNMSG in it.
            ApConfigWork.HashtableAddValue(Params, "NetworkName", netName)
            Dim LayerCollection As Hashtable = New Hashtable
            Dim pApLayers As ApLayers = New ApLayers


            'create global point
            pApLayer = pApLayers.Create("BatchPoint", True)
            ' The input point layer is declared with HYDROID as a field that must exist.
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' LayerCollection maps each layer tag to the GP value supplied by the user, so
            ' resolution can match declared layers to actual datasets.
            LayerCollection.Add(pApLayer.TagName, pGPBatchPointVal)


            ' Each output is declared as a geodatabase copy with Z values and a given geometry
            ' type; FEATUREID is marked Should rather than Must, so its absence is not a hard
            ' requirement.
            pApLayer = pApLayers.Create("Line3D", False, ApLayer.ApLayerType.Geodatabase_FeatureClass, ApLayer.ApLayerCreation.GeodatabaseCopy)
            pApLayer.ShapeType = esriGeometryType.esriGeometryPolyline
            pApLayer.HasZ = ApLayer.ApHas.Yes
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.Should, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            LayerCollection.Add(pApLayer.TagName, pOutLine3DGPValue)

            pApLayer = pApLayers.Create("PathtoNetwork3d", False, ApLayer.ApLayerType.Geodatabase_FeatureClass, ApLayer.ApLayerCreation.GeodatabaseCopy)
            pApLayer.ShapeType = esriGeometryType.esriGeometryPolyline
            pApLayer.HasZ = ApLayer.ApHas.Yes
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.Should, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            LayerCollection.Add(pApLayer.TagName, pOutPathToNetworkGPValue)

            pApLayer = pApLayers.Create("IntersectPoint", False, ApLayer.ApLayerType.Geodatabase_FeatureClass, ApLayer.ApLayerCreation.GeodatabaseCopy)
            pApLayer.ShapeType = esriGeometryType.esriGeometryPoint
            pApLayer.HasZ = ApLayer.ApHas.Yes
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.Should, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            LayerCollection.Add(pApLayer.TagName, pOutIntersectPointGPValue)

            ' Resolves the declared layers against the user's values and the configuration; a
            ' non-empty msg means resolution failed, and the tool stops before tracing.
            Dim pInputApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ConfigNodeName, m_ahProjName, pApLayers, LayerCollection, msg, pSpatialRef)
            If msg <> "" Then
                message.AddError(2, msg) : Exit Try
            End If

            ' The XML path is also passed through Params so the trace routine can see which
            ' configuration file was used.
            If sXmlFilePath <> "" Then
                ApConfigWork.HashtableAddValue(Params, "XMLCONFIG", sXmlFilePath, False)
            End If

            Dim GeogArray As Hashtable = New Hashtable
            Dim GeogArray1 As String() = Nothing
            Dim GeogName As String
            Dim ii As Integer
            ' Reads a semicolon-separated list from the WshParams section of the configuration; an
            ' empty result leaves GeogArray empty.
            GeogName = ApConfigWork.apProgMgr.GetFunctionParam(ConfigNodeName, "WshParams", "GeographicDatumList", "", "")
            If GeogName <> "" Then
                GeogArray1 = GeogName.Split(";")
                If GeogArray1.Length > 0 Then
                    For ii = 0 To GeogArray1.Length - 1
                        ' Entries are added from last to first; for a list "A;B;C" the adds happen
                        ' in the order C, B, A, each with an empty value.
                        ApConfigWork.HashtableAddValue(GeogArray, GeogArray1(GeogArray1.Length - 1 - ii), "", False)
                    Next
                End If
            End If
            ' The datum list is stored under LATLONGTYPE even when it is empty.
            ApConfigWork.HashtableAddValue(Params, "LATLONGTYPE", GeogArray)

            Dim GeoTransformation As String

            'retrieve default settings from configuration table
            GeoTransformation = ApConfigWork.apProgMgr.GetFunctionParam(ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea", "", "")
            ' The GeoTransformationArea setting is read from the GlobalPointDelineation section
            ' and passed through Params unchanged.
            ApConfigWork.HashtableAddValue(Params, "GeoTransformationArea", GeoTransformation)

            Dim TraceTypeid As Integer
            ' EnumGetValue maps the text "Downstream" to its TraceType member, and the result is
            ' stored as an integer.
            TraceTypeid = CType(ApConfigWork.EnumGetValue(GetType(ApConfigGP.TraceType), sTraceType), Integer)

            Dim debugLevel As Integer

            ' Runs the trace with the resolved layers; any error text it produces comes back in
            ' msg and is reported after the outputs are packed.
            doStreamstatsTracetoNetwork(pInputApLayers, ConfigNodeName, Params, TraceTypeid, debugLevel, trackcancel, message, msg)
            ' The same tags used when declaring the outputs retrieve the layers the trace
            ' populated; their FullDataPathFC values become the output parameter values.
            Dim pLine3DApLayer As ApLayer = pInputApLayers.GetApLayerByTagName("Line3D")
            Dim pPathToNetworkApLayer As ApLayer = pInputApLayers.GetApLayerByTagName("PathtoNetwork3d")
            Dim pIntersectPointApLayer As ApLayer = pInputApLayers.GetApLayerByTagName("IntersectPoint")


            'output values
            If m_gpUtilities.CanAddToMap Then
                ' 1) output: Line3D
                pOutLine3DGPValue = m_gpUtilities.CreateParameterValue(pLine3DApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                ' Each output is packed as a feature layer value pointing at the produced feature
                ' class, so downstream tools receive the real path.
                m_gpUtilities.PackGPValue(pOutLine3DGPValue, pOutLine3DParam)
                ' Map insertion and symbology depend on the geoprocessor's AddOutputsToMap
                ' setting; packing happens regardless.
                If CType(m_geoProcessor, IGeoProcessor).AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pOutLine3DGPValue, pLine3DApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pLine3DApLayer)
                End If
                ' The parameter text is set to the feature class path after packing, so the
                ' value's text shows the path.
                pOutLine3DParam.Value.SetAsText(pLine3DApLayer.FullDataPathFC)
                ' 2) output: PathToNetwork3d
                pOutPathToNetworkGPValue = m_gpUtilities.CreateParameterValue(pPathToNetworkApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutPathToNetworkGPValue, pOutPathToNetworkParam)
                If CType(m_geoProcessor, IGeoProcessor).AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pOutPathToNetworkGPValue, pPathToNetworkApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pPathToNetworkApLayer)
                End If
                pOutPathToNetworkParam.Value.SetAsText(pPathToNetworkApLayer.FullDataPathFC)
                ' 3) output: IntersectPoint
                pOutIntersectPointGPValue = m_gpUtilities.CreateParameterValue(pIntersectPointApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutIntersectPointGPValue, pOutIntersectPointParam)
                If CType(m_geoProcessor, IGeoProcessor).AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pOutIntersectPointGPValue, pIntersectPointApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pIntersectPointApLayer)
                End If
                pOutIntersectPointParam.Value.SetAsText(pIntersectPointApLayer.FullDataPathFC)
            End If

            ' Messages from resolution or tracing are combined with any RETURNMSG left in Params,
            ' with RETURNMSG appended last.
            If Not Params Is Nothing Then
                If msg = "" Then
                    msg = ApConfigWork.HashtableGetString(Params, "RETURNMSG", "")
                Else
                    msg = msg & ApConfigWork.HashtableGetString(Params, "RETURNMSG", "")
                End If
            End If
            ' A non-empty combined message is reported as an error even though the outputs may
            ' already have been packed above.
            If msg <> "" Then
                message.AddError(2, msg) : Exit Try
            End If

        Catch ex As Exception
            message.AddError(2, ex.ToString)
        Finally
            ' Releasing here ensures the COM reference is freed on success, error and early exit
            ' alike.
            If Not pSpatialRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' The call's result is discarded; any exception it raises is only logged.
            CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Stores the live values, which Validate then passes to InternalValidate as the
            ' parameter set.
            m_parameters = paramvalues
            Dim pApLayers As ApLayers = New ApLayers
            Dim pInParam As IGPParameter
            Dim pInGPValue As IGPValue, pOutGPValue As IGPValue
            Dim pOutParam As IGPParameter
            Dim pApField As ApField
            ' A GlobalWatershed layer with HYDROID, DRAINID, GLOBALWSHD and RELATEDOIDS fields is
            ' built here, but nothing below reads pApLayers.
            Dim pApLayer As ApLayer = pApLayers.Create("GlobalWatershed", True)
            Dim pApFields As ApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Key)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GLOBALWSHD", ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("RELATEDOIDS", ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' m_globalwatershedIndex is not assigned anywhere in this class, so it keeps 0, the
            ' position of the input points.
            pInParam = paramvalues.Element(m_globalwatershedIndex)
            pInGPValue = m_gpUtilities.UnpackGPValue(pInParam)
            ' Output properties are derived only once an input is set; with an empty input the
            ' trace-line output is left untouched.
            If Not pInGPValue.IsEmpty Then
                pOutParam = paramvalues.Element(m_outtracefeaturesIndex)
                pInGPValue = m_gpUtilities.UnpackGPValue(pInParam)
                pOutGPValue = m_gpUtilities.UnpackGPValue(pOutParam)
                ' Copies properties from the input value and environment onto the trace-line
                ' output, which is then packed back into its parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pInGPValue, pOutGPValue)
                m_gpUtilities.PackGPValue(pOutGPValue, pOutParam)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub
End Class
