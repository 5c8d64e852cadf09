' Rebuilds a polygon basin feature class from node, link, group basin, catchment, preferential
' link and flow direction inputs as an IGPFunction2 geoprocessing tool. ParameterInfo builds eight
' parameters, seven inputs and one derived output, and stores each position in an index field.
' Validate, UpdateParameters and Execute read values through those same indexes, so ParameterInfo
' must have run on the instance first; Validate ensures this on its first call. Execute wraps each
' input in an ApLayer under a fixed tag, resolves it through the shared config manager, and passes
' the set to GenerateICPRBasinWk, which looks each layer up again by tag. That function empties
' the output, builds channel watersheds from link halves in a scratch file geodatabase, merges
' them with catchments and group basin remainders, then appends node-named polygons and assigns
' HydroIDs, restoring the geoprocessor environment in a Finally block.
Imports ESRI
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

''' <summary>
''' The members with a 1 suffix below forward to these interface members. Both names therefore
''' return the same values and run the same code.
''' </summary>
Public Class GPGenerateICPRBasin
    Implements IGPFunction2

    ''' <summary>
    ''' Created on demand in ParameterInfo. Validate and UpdateParameters use it to unpack and
    ''' validate values, and Execute uses it to unpack each input, so an earlier ParameterInfo call
    ''' must have set it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' On the first Validate this holds the template built by ParameterInfo. After that,
    ''' UpdateParameters replaces it with each values array it receives, and InternalValidate checks
    ''' against that array.
    ''' </summary>
    Private m_parameters As IArray

    Private m_metaDataFile As String = "GenerateICPRBasin_archydro.xml"
    Private m_helpContextID As Long = 60060101

    ''' <summary>
    ''' Full path of the config XML. It is assigned only when no manager is found in the current map
    ''' and the file is loaded from the application folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name passed to every layer lookup. It is assigned only when a manager already
    ''' exists for the map; on the load path it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Shared config manager. ParameterInfo and Execute each refresh it with the same
    ''' find-in-map-or-load-XML sequence.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Config node name passed to every ApConfigGP lookup. It is set from LoadXml's result when the
    ''' XML has to be loaded.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array that ParameterInfo builds, 0 to 7 in build order.
    ''' As Integers they start at zero, so until ParameterInfo runs on this instance every index
    ''' reads element 0.
    ''' </summary>
    Private m_icprnodeIndex As Integer
    Private m_icprlinkIndex As Integer
    Private m_flowdirIndex As Integer
    Private m_icprBasinIndex As Integer
    Private m_outputIndex As Integer
    Private m_groupbasinIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_prefLinkIndex As Integer


    ''' <summary>
    ''' FullName asks GPFunctionFactoryGeoICPR for a function name by this value, so this string
    ''' must match the name that factory registers.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "GenerateICPRBasin"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate ICPR Basin"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            Dim pFName As IFunctionName

            ' A new factory is created on every read; the name object is not cached.
            pFactory = New GPFunctionFactoryGeoICPR()
            Return pFactory.GetFunctionName(Name)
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
    ''' Returns True unconditionally, so no license check gates this tool.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile

        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing names no custom dialog class for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing

        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            ' On any exception the getter logs it and skips the assignment at the end, so the
            ' property returns Nothing.
            Try
                ' Created here because Validate calls this getter on first use and then relies on
                ' m_gpUtilities in InternalValidate.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                'Get proid. This opens the project here if it is not in right now.

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' There are two ways to get the manager. If one is tied to the current map, it is
                ' reused and the map element name is read. Otherwise the config XML is loaded from
                ' the application folder, and the project name is left unchanged.
                If (m_apProgMgr Is Nothing) Then
                    'open the xml 
                    m_apProgMgr = New ApFramework.ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameter As IGPParameterEdit3
                Dim outparameter As IGPParameterEdit3
                Dim Currpath As String

                ' Order of Add calls sets each parameter's position; the index fields recorded
                ' after each Add must stay in step with that order.
                Dim [paramarray] As IArray = New ArrayClass()

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                outparameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                '-----------------------------------------------------ICPR Node

                Dim pThisLayer As ApFramework.ApLayer
                ' Every input repeats one pattern: look up the configured layer by tag, build a
                ' required input parameter from it, append it and record its index. The tags
                ' ICPRNode, ICPRLink, GroupBasin, Catchment, PreferentialLink, FlowDirGrid and
                ' ICPRBasin must match the tags Execute creates and GenerateICPRBasinWk looks up.
                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRNode", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_icprnode_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<icprnodeIndex>0</icprnodeIndex>
                m_icprnodeIndex = 0

                '-----------------------------------------------------ICPR Link

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRLink", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_icprlink_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<icprlinkIndex>1</icprlinkIndex>
                m_icprlinkIndex = 1

                '-----------------------------------------------------Group Basin Feature Class

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_groupbasin_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<groupbasinIndex>2</groupbasinIndex>
                m_groupbasinIndex = 2

                '-----------------------------------------------------Catchment Feature Class

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_catchment_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<catchmentIndex>3</catchmentIndex>
                m_catchmentIndex = 3

                '-----------------------------------------------------PreferentialLink Feature Class

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_preferentiallink_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<prefLinkIndex>4</prefLinkIndex>
                m_prefLinkIndex = 4

                '-----------------------------------------------------Flow Direction Grid

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_flow_direction_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<flowdirIndex>5</flowdirIndex>
                m_flowdirIndex = 5

                '-----------------------------------------------------BASIN

                pThisLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRBasin", Currpath, True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pThisLayer, "in_icprbasin_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramarray].Add(parameter)
                '<icprBasinIndex>6</icprBasinIndex>
                m_icprBasinIndex = 6
                '-----------------------------------------------------ICPR Basin--FeatureClass

                outparameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_icprbasin_features", "Output ICPR Basin FeatureClass")
                [paramarray].Add(outparameter)
                '<outputIndex>7</outputIndex>
                m_outputIndex = 7

                ' Assigning to the property name sets the getter's return value. This line is
                ' reached only if every lookup above succeeded.
                ParameterInfo = [paramarray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on success and on failure. It forces a collection and waits for finalizers,
                ' so COM wrappers created by the layer lookups are finalized before the getter
                ' returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            ' The first call builds the template. This also sets the index fields and
            ' m_gpUtilities that UpdateParameters and InternalValidate depend on.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' Runs before InternalValidate so validation sees the field lists added to the basin
            ' parameter. It also swaps m_parameters for paramvalues.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' InternalValidate checks the values against m_parameters. The result is passed to
            ' UpdateMessages before being returned.
            Dim pGpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, pGpMessages)
            Return pGpMessages

        Catch ex As Exception
            ' Any exception is logged and turned into a single error message, so the framework
            ' always gets a messages object back and never an exception.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, later Validate calls check against this values array rather than the
            ' template from ParameterInfo.
            m_parameters = paramvalues

            ' Builds a one-layer ApLayers for the basin with NAME and HYDROID marked
            ' apBypassExist. This is the same field pair Execute declares for the basin input.
            Dim pApLayers As New ApFramework.ApLayers
            Dim pApLayer As ApFramework.ApLayer
            Dim oApLayer As ApFramework.ApLayer
            Dim pApfield As ApFramework.ApField
            Dim parameter As IGPParameter

            pApLayer = pApLayers.Create("ICPRBasin", False)
            With pApLayer.Fields
                pApfield = .Create("NAME", ApFramework.ApField.ApFieldMustExist.apBypassExist)
                .Add(pApfield, pApfield.TagName)
                pApfield = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.apBypassExist)
                .Add(pApfield, pApfield.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' parameter stays the basin input for the rest of the method. The output update below
            ' uses it even when the basin value is empty.
            parameter = paramvalues.Element(m_icprBasinIndex)

            ' The configured basin layer is looked up and the parameter updated with fields only
            ' when the user has supplied a basin value. An empty value skips the lookup.
            If m_gpUtilities.UnpackGPValue(parameter).IsEmpty = False Then
                oApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApFramework.ApLayer.ApLayerType.apAnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.apHasNone, ApFramework.ApLayer.ApHas.apHasNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(parameter, pApLayer, oApLayer)
            End If

            Dim outParam As IGPParameter
            outParam = paramvalues.Element(m_outputIndex)
            ' Links the derived output parameter to the basin input on every update, whether or
            ' not the basin value was empty.
            ApConfigGP.UpdateOutputDETableWithInput(parameter, outParam)

        Catch ex As Exception
            ' Exceptions are only logged, so Validate goes on to InternalValidate with whatever
            ' state the parameters reached.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim pGpMessage As IGPMessage

            ' The messages object is read through IGPMessage to test its overall error state.
            ' Whether or not an error is present, no tool-specific messages are added.
            pGpMessage = Messages

            If (pGpMessage.IsError = True) Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim tmpMessage As String
        Dim pNewParamvalues As ApFramework.ApLayers
        Dim apLayers As ApFramework.ApLayers
        Dim apLayer As ApFramework.ApLayer
        Dim apField As ApFramework.ApField
        Dim gpParameter As IGPParameter
        Dim gpValuesCollection As Hashtable
        Dim gpValue As IGPValue

        Try
            ' Repeats ParameterInfo's manager lookup. Execute then works against the manager for
            ' the current map, or a freshly loaded config when the map has none.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                'open the xml 
                m_apProgMgr = New ApFramework.ApProgworkMgr()
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer
            debug = ApConfig.ProgDebugLevel

            'Covert to ApLayers
            gpValuesCollection = New Hashtable
            ' apLayers and gpValuesCollection run in parallel under the same tag keys: one holds
            ' each input's field requirements, the other the user's value. Hashtable.Add throws on
            ' a repeated key, so each tag may appear only once.
            apLayers = New ApFramework.ApLayers

            '--------------------------------------------------------------------------------------------ICPRNode
            gpParameter = paramvalues.Element(m_icprnodeIndex)
            ' Reads the node input at the index recorded by ParameterInfo. The same
            ' index-then-unpack sequence is used for every input below.
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' NAME and TYPE are declared apMustExist for nodes. Later, NAME feeds the basin names
            ' and TYPE selects CHANNEL and STAGE/AREA nodes.
            apLayer = apLayers.Create("ICPRNode", True)
            With apLayer.Fields
                apField = .Create("NAME", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
                apField = .Create("TYPE", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)

            '--------------------------------------------------------------------------------------------ICPRLink
            gpParameter = paramvalues.Element(m_icprlinkIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' Only TYPE is declared for links. Its coded value for CHANNEL picks the links used to
            ' build channel watersheds.
            apLayer = apLayers.Create("ICPRLink", True)
            With apLayer.Fields
                apField = .Create("TYPE", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)

            '--------------------------------------------------------------------------------------------GroupBasin
            gpParameter = paramvalues.Element(m_groupbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' HYDROID is declared for the group basin input. GenerateICPRBasinWk itself reads the
            ' group basin layer only by path and name.
            apLayer = apLayers.Create("GroupBasin", True)
            With apLayer.Fields
                apField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)


            '--------------------------------------------------------------------------------------------Catchment
            gpParameter = paramvalues.Element(m_catchmentIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' GROUPID and ISTERMINAL are declared here. GenerateICPRBasinWk uses GROUPID as the
            ' dissolve field and ISTERMINAL to split terminal from non-terminal catchments.
            apLayer = apLayers.Create("Catchment", True)
            With apLayer.Fields
                apField = .Create("GROUPID", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
                apField = .Create("ISTERMINAL", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
            End With

            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)


            '--------------------------------------------------------------------------------------------PreferentialLink
            gpParameter = paramvalues.Element(m_prefLinkIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' FEATUREID1 and FEATUREID2 are declared for preferential links. The work function
            ' passes this layer only by path to the upstream selection tool.
            apLayer = apLayers.Create("PreferentialLink", True)
            With apLayer.Fields
                apField = .Create("FEATUREID1", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
                apField = .Create("FEATUREID2", ApFramework.ApField.ApFieldMustExist.apMustExist)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)


            '--------------------------------------------------------------------------------------------FlowDirGrid
            gpParameter = paramvalues.Element(m_flowdirIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' The flow direction grid is a raster, so no fields are declared. It supplies the
            ' extent, snap grid and cell size for the raster steps.
            apLayer = apLayers.Create("FlowDirGrid", True)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)


            '--------------------------------------------------------------------------------------------BASIN
            gpParameter = paramvalues.Element(m_icprBasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)

            ' The basin fields use apBypassExist, unlike the apMustExist inputs. This is the
            ' output class that GenerateICPRBasinWk empties and refills.
            apLayer = apLayers.Create("ICPRBasin", True)
            With apLayer.Fields
                apField = .Create("NAME", ApFramework.ApField.ApFieldMustExist.apBypassExist)
                .Add(apField, apField.TagName)
                apField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.apBypassExist)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuesCollection.Add(apLayer.TagName, gpValue)

            ' Resolves each tagged layer against its value. Problems come back as text in
            ' tmpMessage and end Execute before any data is changed.
            pNewParamvalues = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValuesCollection, tmpMessage, Nothing, "", False)

            If (tmpMessage <> "") Then
                message.AddError(2, tmpMessage)
                Return
            End If

            ' tmpMessage is empty at this call, because a non-empty value returned above. The
            ' return string is ignored, and only exMessage, bound to tmpMessage, decides whether
            ' an error is reported. Cancellation and exceptions assign it; the early exit for no
            ' source points returns without assigning it.
            Call GenerateICPRBasinWk(m_apProgMgr, pNewParamvalues, ApConfig.ProgDebugLevel, trackcancel, message, tmpMessage)

            If (tmpMessage <> "") Then
                message.AddError(2, tmpMessage)

                'cleanup
                pNewParamvalues = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValuesCollection, tmpMessage, Nothing, "", False)

                Return
            End If

            'cleanup
            pNewParamvalues = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValuesCollection, tmpMessage, Nothing, "", False)

        Catch ex As Exception
            ' Catches exceptions raised in Execute itself, since GenerateICPRBasinWk catches its
            ' own. They are logged and reported with the full exception text.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    'ArcGIS 10 And up
    Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing

    End Function
    ''' <summary>
    ''' Forwards to ParameterInfo, so the manager lookup and index assignments happen on every read
    ''' through this name as well.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1() As IArray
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

    ''' <summary>
    ''' Forwards to Execute with the same arguments, so both entry points share one code path.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Call Execute(paramvalues, trackcancel, envMgr, message)

    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            FullName1 = FullName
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

    Function IsLicensed1() As Boolean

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

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

        Return Validate(paramvalues, updateValues, envMgr)
    End Function


    ''' <summary>
    ''' Builds the basin polygons from layers already resolved under Execute's tags, and apLayers
    ''' must contain all seven. On success it returns a status text. On cancel or exception it
    ''' writes the reason to exMessage, which is what Execute checks, and also returns it. Every
    ''' geoprocessing step goes through ApConfigGP.GeoProcessor.
    ''' </summary>
    Public Function GenerateICPRBasinWk(ByVal apProgMgr As ApFramework.ApProgworkMgr, _
                                    ByVal apLayers As ApFramework.ApLayers, _
                                    ByVal debug As Integer, _
                                    ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                    ByRef messages As IGPMessages, _
                                    ByRef exMessage As String) As String

        Dim returnString As String

        Dim pGPUtilities As IGPUtilities2

        Dim ap_icprNode As ApFramework.ApLayer
        Dim ap_icprNodeFC As IFeatureClass
        Dim ap_nameField As ApFramework.ApField
        Dim ap_icprNodeTypeField As ApFramework.ApField
        Dim ap_icprNodeTypeDomain As ICodedValueDomain
        Dim ap_icprNodeTypeDomainname As String

        Dim ap_icprLink As ApFramework.ApLayer
        Dim ap_icprLinkFC As IFeatureClass
        Dim ap_icprLinkTypeField As ApFramework.ApField
        Dim ap_icprLinkTypeDomain As ICodedValueDomain
        Dim ap_icprLinkTypeDomainname As String

        Dim ap_icprGroupBasin As ApFramework.ApLayer
        Dim ap_icprCatchment As ApFramework.ApLayer
        Dim ap_PrefLink As ApFramework.ApLayer

        Dim ap_FlowdirGrid As ApFramework.ApLayer
        Dim ap_flowDirGridDS As IGeoDataset

        Dim ap_icprBasin As ApFramework.ApLayer
        Dim ap_icprBasinFC As IFeatureClass
        Dim ap_icprName As ApFramework.ApField
        Dim ap_icprHydroID As ApFramework.ApField

        Dim fcDSName As IDataset

        Dim OutTable As ITable

        ' Descriptions looked up in the coded value domains to find the stored codes. Only the
        ' codes go into the where clauses.
        Const icprType_Channel As String = "CHANNEL"
        Const icprType_Stage As String = "STAGE/AREA"

        ' Quote characters for the TYPE where clauses. Each is set to a single quote when its
        ' field is text or date, and left empty for numeric fields; sqlExpression serves the link
        ' field and sqlExpressionNode the node field.
        Dim sqlExpression As String = ""
        Dim sqlExpressionNode As String = ""

        Dim gdbPrivWorkfc As String

        Dim icprLinkTypeChannel As String
        Dim icprNodeTypeStage As String
        Dim icprNodeTypeChannel As String

        Dim pGeoDataset As IGeoDataset
        Dim pQFilter As IQueryFilter
        Dim inFeatCursor As IFeatureCursor
        Dim tgtFeatCursor As IFeatureCursor

        Dim privFGDB As IWorkspace
        Dim status As Boolean
        Dim pStepProgress As IStepProgressor
        Dim symDiff_icprbasin_stagingName As String

        Dim bAddOutput2Map As Boolean
        Dim bOverwriteOutput As Boolean
        Dim curRasterSnap As String
        Dim curRasterExtent As String

        Dim groupbasinchannel As IFeatureClass
        Dim bContinue As Boolean
        Dim featureLayerMain As String

        Dim _apUtils As New ApFramework.ApUtilsGen


        Try
            'prepare
            pGPUtilities = New GPUtilitiesClass

            ' Saves four environment settings so Finally can restore them. Outputs are then kept
            ' off the map, and overwriting is turned on so fixed names such as the views and
            ' staging classes can be recreated on every run.
            If Not ApConfigGP.GeoProcessor Is Nothing Then
                'Save the current GEOP environment
                bAddOutput2Map = ApConfigGP.GeoProcessor.AddOutputsToMap
                bOverwriteOutput = ApConfigGP.GeoProcessor.OverwriteOutput
                curRasterSnap = ApConfigGP.GeoProcessor.GetEnvironmentValue("SnapRaster")
                curRasterExtent = ApConfigGP.GeoProcessor.GetEnvironmentValue("Extent")


                ApConfigGP.GeoProcessor.AddOutputsToMap = False
                ApConfigGP.GeoProcessor.OverwriteOutput = True
            End If

            'get master layers
            ap_icprNode = apLayers.GetApLayerByTagName("ICPRNode")
            ' UpdateFieldsIndex resolves the configured fields to positions in this class. The
            ' Field(index) call below needs that position.
            ap_icprNodeFC = CType(ap_icprNode.pLayer, IFeatureLayer).FeatureClass
            ap_icprNode.Fields.UpdateFieldsIndex(ap_icprNodeFC)
            ap_nameField = ap_icprNode.Fields.GetApFieldByTagName("NAME")
            ap_icprNodeTypeField = ap_icprNode.Fields.GetApFieldByTagName("TYPE")
            ' Domain attached to the TYPE field, or Nothing when the field has none.
            ap_icprNodeTypeDomain = ap_icprNodeFC.Fields.Field(ap_icprNodeTypeField.index).Domain

            'get node domain
            If ap_icprNodeTypeDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Node Type domain is not set. Trying to use domain from workspace instead.")
                End If

                ' Fallback order: the domain name configured on the field, or dICPR_NODETYPE when
                ' that name is blank. It is looked up first in the node class's own workspace,
                ' then in the schema workspace; a domain found only in the schema workspace is
                ' added to the node workspace.
                ap_icprNodeTypeDomainname = ap_icprNodeTypeField.DomainName
                If ap_icprNodeTypeDomainname = "" Then ap_icprNodeTypeDomainname = "dICPR_NODETYPE"

                Dim domainCopiedFromSchema As Boolean
                Dim wDomains As IWorkspaceDomains
                domainCopiedFromSchema = False

                'check workspace containing feat
                wDomains = CType(ap_icprNodeFC, IDataset).Workspace
                If Not wDomains Is Nothing Then

                    ap_icprNodeTypeDomain = wDomains.DomainByName(ap_icprNodeTypeDomainname)
                    If ap_icprNodeTypeDomain Is Nothing Then
                        'and then the schema database
                        Dim schemaWorkspace As IWorkspace

                        ' The schema workspace is found through the config node name. If none is
                        ' configured, the domain stays Nothing and only warnings follow.
                        schemaWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If Not schemaWorkspace Is Nothing Then
                            wDomains = schemaWorkspace
                            ap_icprNodeTypeDomain = wDomains.DomainByName(ap_icprNodeTypeDomainname)
                            'copy the domain from schema wd
                            If Not ap_icprNodeTypeDomain Is Nothing Then
                                ' Adds the schema domain to the node class's workspace, so the
                                ' assignment tool below can find it there by name.
                                CType(CType(ap_icprNodeFC, IDataset).Workspace, IWorkspaceDomains).AddDomain(ap_icprNodeTypeDomain)
                                domainCopiedFromSchema = True
                                If Not messages Is Nothing Then
                                    messages.AddWarning("ICPR Node Type Domain copied from Schema Database.")
                                End If
                            End If
                        End If
                    Else
                        ' The domain exists in the node workspace but not on the field. Setting
                        ' the flag here too means the field assignment below runs both in this
                        ' case and after a copy from the schema.
                        domainCopiedFromSchema = True
                    End If

                    If Not ap_icprNodeTypeDomain Is Nothing Then
                        'assign the domain to the field
                        If domainCopiedFromSchema Then
                            Dim varInArray As IVariantArray
                            varInArray = New VarArray
                            varInArray.Add(ap_icprNode.FullDataPathFC)
                            varInArray.Add(ap_icprNodeTypeField.Name)
                            varInArray.Add(ap_icprNodeTypeDomainname)
                            varInArray.Add("")
                            ' AssignDomainToField takes the class path, field name, domain name
                            ' and an empty subtype argument. The warning that follows tells the
                            ' user the layer may need re-adding.
                            ApConfigGP.GeoProcessor.Execute("AssignDomainToField_management", varInArray, trackcancel)
                            If Not messages Is Nothing Then
                                messages.AddWarning(ap_icprNodeTypeDomainname + " domain has been assigned to the field " + ap_icprNodeTypeField.Name + ". You may need to remove and readd the layer " + ap_icprNode.Name + " to unlock the attributes table and reset its source.")
                            End If

                        End If

                    End If

                End If
            End If

            ' Processing continues without a domain. The STAGE/AREA and CHANNEL code lookups
            ' further down are then skipped.
            If ap_icprNodeTypeDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Node Type domain is not set.")

                End If
            End If


            ap_icprLink = apLayers.GetApLayerByTagName("ICPRLink")
            ap_icprLinkFC = CType(ap_icprLink.pLayer, IFeatureLayer).FeatureClass
            ap_icprLink.Fields.UpdateFieldsIndex(ap_icprLinkFC)
            ap_icprLinkTypeField = ap_icprLink.Fields.GetApFieldByTagName("TYPE")
            ap_icprLinkTypeDomain = ap_icprLinkFC.Fields.Field(ap_icprLinkTypeField.index).Domain

            'get link domain
            If ap_icprLinkTypeDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Link Type domain is not set. Trying to use domain from workspace instead.")
                End If

                ' Same three-stage lookup as for nodes, with dICPR_LINKTYPE as the default domain
                ' name and the link class's workspace as the first place searched.
                ap_icprLinkTypeDomainname = ap_icprLinkTypeField.DomainName
                If ap_icprLinkTypeDomainname = "" Then ap_icprLinkTypeDomainname = "dICPR_LINKTYPE"

                Dim domainCopiedFromSchema As Boolean
                Dim wDomains As IWorkspaceDomains
                domainCopiedFromSchema = False

                'check workspace containing feat
                wDomains = CType(ap_icprLinkFC, IDataset).Workspace
                If Not wDomains Is Nothing Then

                    ap_icprLinkTypeDomain = wDomains.DomainByName(ap_icprLinkTypeDomainname)
                    If ap_icprLinkTypeDomain Is Nothing Then
                        'and then the schema database
                        Dim schemaWorkspace As IWorkspace

                        schemaWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If Not schemaWorkspace Is Nothing Then
                            wDomains = schemaWorkspace
                            ap_icprLinkTypeDomain = wDomains.DomainByName(ap_icprLinkTypeDomainname)
                            'copy the domain from schema wd
                            If Not ap_icprLinkTypeDomain Is Nothing Then
                                CType(CType(ap_icprLinkFC, IDataset).Workspace, IWorkspaceDomains).AddDomain(ap_icprLinkTypeDomain)
                                domainCopiedFromSchema = True
                                If Not messages Is Nothing Then
                                    messages.AddWarning("ICPR Link Type Domain copied from Schema Database.")
                                End If
                            End If
                        End If
                    Else
                        ' As with nodes, a domain found in the link workspace also sets the flag,
                        ' so it gets assigned to the TYPE field.
                        domainCopiedFromSchema = True
                    End If

                    If Not ap_icprLinkTypeDomain Is Nothing Then
                        'assign the domain to the field
                        If domainCopiedFromSchema Then
                            Dim varInArray As IVariantArray
                            varInArray = New VarArray
                            varInArray.Add(ap_icprLink.FullDataPathFC)
                            varInArray.Add(ap_icprLinkTypeField.Name)
                            varInArray.Add(ap_icprLinkTypeDomainname)
                            varInArray.Add("")
                            ApConfigGP.GeoProcessor.Execute("AssignDomainToField_management", varInArray, trackcancel)
                            If Not messages Is Nothing Then
                                messages.AddWarning(ap_icprLinkTypeDomainname + " domain has been assigned to the field " + ap_icprLinkTypeField.Name + ". You may need to remove and readd the layer " + ap_icprLink.Name + " to unlock its attribute table and reset its source.")
                            End If

                        End If

                    End If

                End If
            End If

            ' Without a link domain, the CHANNEL code lookup below is skipped.
            If ap_icprLinkTypeDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Link Type domain is not set.")
                End If
            End If

            ' Raster dataset of the flow direction grid. Its extent feeds the geoprocessing Extent
            ' setting, and its path serves as snap raster, cell size source and Watershed input.
            ap_FlowdirGrid = apLayers.GetApLayerByTagName("FlowDirGrid")
            ap_flowDirGridDS = CType(ap_FlowdirGrid.pLayer, IRasterLayer).Raster

            ' NAME and HYDROID positions are resolved on the output class here.
            ap_icprBasin = apLayers.GetApLayerByTagName("ICPRBasin")
            ap_icprBasinFC = CType(ap_icprBasin.pLayer, IFeatureLayer).FeatureClass
            ap_icprBasin.Fields.UpdateFieldsIndex(ap_icprBasinFC)
            ap_icprName = ap_icprBasin.Fields.GetApFieldByTagName("NAME")
            ap_icprHydroID = ap_icprBasin.Fields.GetApFieldByTagName("HYDROID")
            ap_icprGroupBasin = apLayers.GetApLayerByTagName("GroupBasin")
            fcDSName = ap_icprBasinFC

            ' Prepares the unique ID tables, keyed by LAYERKEY, HYDROID and LAYERNAME, in the
            ' basin's workspace before AssignHydroID runs at the end.
            apProgMgr.CreateUniqueIdTables(fcDSName.Workspace, 0, 1, "LAYERKEY", "HYDROID", "LAYERNAME", "")
            '
            OutTable = ap_icprBasinFC
            Try
                ' Every run replaces the whole basin layer. A failure to delete stops the run.
                OutTable.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                exMessage = ex.ToString
                Return exMessage

            End Try

            'end prepare

            'create temp gdb
            Dim tmpWorkSpace As String
            Dim gdbTempName As String
            Dim gdbPrivName As String
            Dim gdbnameTmp As String

            ' Raster intermediates go directly into this temp workspace. Vector intermediates go
            ' into the file geodatabase created inside it.
            tmpWorkSpace = ApHydro.RasterHelper.GetTempRasterWorkspace("")
            ' Each GetTempBaseName call yields a fresh name, which is used for a scratch feature
            ' class, so two runs do not share dataset names.
            gdbTempName = RasterHelper.GetTempBaseName()
            gdbPrivName = RasterHelper.GetTempBaseName()

            ' AHICPR is the base name. GetUniqueDirName returns the .gdb folder name actually used
            ' in the temp workspace, and Try2OpenOrCreateFileGDB opens or creates it.
            gdbnameTmp = "AHICPR"

            gdbnameTmp = ApHydro.ApConfig.GetUniqueDirName(tmpWorkSpace, gdbnameTmp, gdbPrivWorkfc, ".gdb", False, 10000)

            privFGDB = _apUtils.Try2OpenOrCreateFileGDB(tmpWorkSpace, gdbnameTmp, 0, status, Nothing, True)

            gdbPrivWorkfc = privFGDB.PathName

            ' The trailing backslash lets intermediate names be appended directly: X.gdb becomes
            ' X.gdb\ and then X.gdb\groupbasinchannel_spj.
            If Not gdbPrivWorkfc.EndsWith("\") Then gdbPrivWorkfc += "\"

            ' Converts the CHANNEL description to the code stored in the link domain. That code is
            ' used in every channel link clause below.
            If Not ap_icprLinkTypeDomain Is Nothing Then
                icprLinkTypeChannel = ApHydro.GDBHelper.ReturnCodedValueDomainCode(ap_icprLinkTypeDomain, icprType_Channel, exMessage)
            End If


            sqlExpression = ""
            Dim outFieldName As IField

            ' Field type decides the quoting. For example, a text TYPE field with code C gives
            ' TYPE = 'C', while an integer field with code 3 gives TYPE = 3.
            outFieldName = ap_icprLinkFC.Fields.Field(ap_icprLinkFC.Fields.FindField(ap_icprLinkTypeField.Name))
            If outFieldName.Type = esriFieldType.esriFieldTypeDate OrElse outFieldName.Type = esriFieldType.esriFieldTypeString Then
                sqlExpression = "'"
            End If
            Dim rowCount As Long

            pQFilter = New QueryFilterClass
            pQFilter.WhereClause = ap_icprLinkTypeField.Name + " = " + sqlExpression + icprLinkTypeChannel + sqlExpression
            ' Number of CHANNEL links. It gates the channel branch and sets the progress range.
            rowCount = ap_icprLinkFC.FeatureCount(pQFilter)

            If Not pQFilter Is Nothing Then
                Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If

            Dim selectionSuccess As Boolean

            bContinue = False

            ' The channel branch runs only when at least one CHANNEL link exists. Without it,
            ' nodes are joined straight to the group basin view at the end.
            If rowCount > 0 Then
                bContinue = True
            End If

            sqlExpressionNode = ""

            outFieldName = ap_icprNodeFC.Fields.Field(ap_icprNodeFC.Fields.FindField(ap_icprNodeTypeField.Name))
            If outFieldName.Type = esriFieldType.esriFieldTypeDate OrElse outFieldName.Type = esriFieldType.esriFieldTypeString Then
                sqlExpressionNode = "'"
            End If

            Dim varInArray_tmp As IVariantArray
            varInArray_tmp = New VarArray
            'determine input step feature layer
            varInArray_tmp.Add(ap_icprGroupBasin.FullDataPathFC)
            varInArray_tmp.Add(ap_icprGroupBasin.Name + "_view")
            varInArray_tmp.Add("")

            ' A layer over the whole group basin class. It is joined with channel links in the
            ' branch and otherwise serves as the polygon source for the final join.
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

            Dim mainFLayerCh As String
            ' Default polygon source for the final node join. It is replaced by the staging class
            ' only when the channel branch completes.
            mainFLayerCh = ap_icprGroupBasin.Name + "_view"


            '2/6/2016 store all channels (including cross-sections in channel linkages view
            'Which allows to map out storage channels to cross-sections link inside the basin regardless
            'if the reaches have cross-sections or/and assigned floodplain nodes.
            '---Identify channel network

            If bContinue Then
                ' View of CHANNEL links only, using the same where clause as the count above.
                varInArray_tmp = New VarArray
                'determine input step feature layer
                varInArray_tmp.Add(ap_icprLink.FullDataPathFC)
                varInArray_tmp.Add("channellinks_view")
                varInArray_tmp.Add(ap_icprLinkTypeField.Name + " = " + sqlExpression + icprLinkTypeChannel + sqlExpression)

                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

                featureLayerMain = "channellinks_view"

                Dim junctionLinks As Boolean
                junctionLinks = False

                ' For network edge classes, the view is copied into a plain class in the scratch
                ' geodatabase. featureLayerMain then points at that copy instead of the view.
                If ap_icprLinkFC.FeatureType = esriFeatureType.esriFTSimpleEdge Or ap_icprLinkFC.FeatureType = esriFeatureType.esriFTComplexEdge Then
                    junctionLinks = True
                End If

                'rely on MainFcname for next processing step
                If junctionLinks Then
                    If Not messages Is Nothing Then messages.AddMessage("Copying ICPR links of type channel...")
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add(featureLayerMain)
                    featureLayerMain = gdbPrivWorkfc + "channellinks_view_nonetwork"
                    varInArray_tmp.Add(featureLayerMain)
                    varInArray_tmp.Add("")
                    ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", varInArray_tmp, trackcancel)
                End If

                '--------------Step 5 group basin and possibly storage channels

                varInArray_tmp = New VarArray
                ' One output row per group basin and intersecting channel link pair. With
                ' JOIN_ONE_TO_MANY and KEEP_COMMON, basins without channel links drop out; this
                ' class later limits which catchments are used.
                varInArray_tmp.Add(ap_icprGroupBasin.Name + "_view")
                varInArray_tmp.Add(featureLayerMain)
                varInArray_tmp.Add(gdbPrivWorkfc + "groupbasinchannel_spj")
                varInArray_tmp.Add("JOIN_ONE_TO_MANY")
                varInArray_tmp.Add("KEEP_COMMON")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("INTERSECT")
                varInArray_tmp.Add("")

                ApConfigGP.GeoProcessor.Execute("SpatialJoin_analysis", varInArray_tmp, trackcancel)
                groupbasinchannel = pGPUtilities.OpenFeatureClassFromString(gdbPrivWorkfc + "groupbasinchannel_spj")

                ' No group basin touches a channel link, so the channel branch is skipped, just as
                ' when there are no channel links.
                If groupbasinchannel.FeatureCount(Nothing) = 0 Then
                    bContinue = False
                End If

            End If

            ' Codes for STAGE/AREA and CHANNEL nodes. Both are used in the node views; CHANNEL is
            ' also used alone inside the branch.
            If Not ap_icprNodeTypeDomain Is Nothing Then
                icprNodeTypeStage = ApHydro.GDBHelper.ReturnCodedValueDomainCode(ap_icprNodeTypeDomain, icprType_Stage, exMessage)
                icprNodeTypeChannel = ApHydro.GDBHelper.ReturnCodedValueDomainCode(ap_icprNodeTypeDomain, icprType_Channel, exMessage)
            End If


            Dim mainFLayerNode As String

            If bContinue Then

                '----4. Prepare starting point for watershed delineation.

                Dim icprNodeSpCoor As ISpatialReference
                ' Both scratch classes take the node class's spatial reference, so midpoints and
                ' halves share its coordinate system.
                icprNodeSpCoor = CType(ap_icprNodeFC, IGeoDataset).SpatialReference

                ' GROUPID and ISTERMINAL are read as ApFields here. Their Name properties are used
                ' in where clauses and the dissolve.
                ap_icprCatchment = apLayers.GetApLayerByTagName("Catchment")

                Dim ap_icprCatchmentIsTerminalField As ApFramework.ApField
                Dim ap_icprCatchmentGroupIdField As ApFramework.ApField

                ap_icprCatchmentIsTerminalField = ap_icprCatchment.Fields.GetApFieldByTagName("ISTERMINAL")
                ap_icprCatchmentGroupIdField = ap_icprCatchment.Fields.GetApFieldByTagName("GROUPID")

                ap_PrefLink = apLayers.GetApLayerByTagName("PreferentialLink")

                Dim icprChannelMidPointFC As IFeatureClass
                ' Point class for link midpoints, named gdbTempName. The polyline class below,
                ' named gdbPrivName, holds link halves, and later steps reach both by path.
                icprChannelMidPointFC = ApHydro.GDBHelper.CreateFeatureClassGP(privFGDB.PathName, gdbTempName, esriGeometryType.esriGeometryPoint, exMessage, "", "DISABLED", "DISABLED", icprNodeSpCoor, False)

                Dim icprChannelSegmentFC As IFeatureClass
                icprChannelSegmentFC = ApHydro.GDBHelper.CreateFeatureClassGP(privFGDB.PathName, gdbPrivName, esriGeometryType.esriGeometryPolyline, exMessage, "", "DISABLED", "DISABLED", icprNodeSpCoor, False)

                Dim icprChannelMidPointFC_buffer As IFeatureBuffer

                Dim icprChannelMidPointCursor As IFeatureCursor
                Dim icprChannelSegmentFC_buffer As IFeatureBuffer

                Dim icprChannelSegmentCursor As IFeatureCursor

                ' Insert cursors are opened inside this edit session. The session ends with False
                ' on the normal path and with True on cancel or exception.
                pGPUtilities.SetupEditSession(icprChannelMidPointFC)

                icprChannelMidPointFC_buffer = icprChannelMidPointFC.CreateFeatureBuffer
                ' Insert(True) buffers inserts, so features reach the class only when the buffer
                ' fills or Flush is called.
                icprChannelMidPointCursor = icprChannelMidPointFC.Insert(True)

                Dim jL As Long
                icprChannelSegmentFC_buffer = icprChannelSegmentFC.CreateFeatureBuffer
                icprChannelSegmentCursor = icprChannelSegmentFC.Insert(True)

                Dim bEdit As Boolean

                ' Progress is shown only when a cancel tracker is supplied. Its range is twice the
                ' channel link count.
                If trackcancel Is Nothing Then
                Else

                    pStepProgress = trackcancel
                    pStepProgress.MinRange = 0
                    pStepProgress.MaxRange = rowCount * 2
                    pStepProgress.StepValue = 1
                    pStepProgress.Message = "Creating mid point of CHANNEL ICPR links for ICPR Basin identification..."
                    pStepProgress.Position = 0
                    pStepProgress.Show()

                End If

                If Not messages Is Nothing Then messages.AddMessage("Adding mid point of CHANNEL links for ICPR Basin identification...")


                pQFilter = New QueryFilterClass
                ' Same clause as the count, so the loop visits the rowCount CHANNEL links.
                pQFilter.WhereClause = ap_icprLinkTypeField.Name + " = " + sqlExpression + icprLinkTypeChannel + sqlExpression

                inFeatCursor = ap_icprLinkFC.Search(pQFilter, False)

                Dim icprChannelLinkFeat As IFeature

                Dim midPointCurve As ICurve
                Dim SegmentOne As ICurve
                Dim SegmentTwo As ICurve


                icprChannelLinkFeat = inFeatCursor.NextFeature

                jL = 0
                Do While Not icprChannelLinkFeat Is Nothing

                    'Exit when cancel button pressed.
                    If Not trackcancel Is Nothing Then
                        ' On cancel, the edit session ends with True, the progressor is hidden and
                        ' the message is returned. Execute then reports it as an error.
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            pGPUtilities.CleanupEditSession(True)
                            If Not pStepProgress Is Nothing Then pStepProgress.Hide()
                            Return exMessage
                        End If
                    End If

                    'get mid point from the ICPR links

                    midPointCurve = icprChannelLinkFeat.ShapeCopy
                    ' ShapeCopy leaves the stored geometry untouched. With asRatio True, 0 to 0.5
                    ' and 0.5 to 1 are fractions of the length, so a 300 m link gives two 150 m
                    ' halves, and the first half's end point is the midpoint.
                    midPointCurve.GetSubcurve(0, 0.5, True, SegmentOne)
                    midPointCurve.GetSubcurve(0.5, 1, True, SegmentTwo)


                    ' A link whose first half is missing or empty adds nothing to either class and
                    ' is not counted in jL.
                    If Not SegmentOne Is Nothing Then
                        If Not SegmentOne.IsEmpty Then

                            icprChannelMidPointFC_buffer.Shape = SegmentOne.ToPoint
                            icprChannelMidPointCursor.InsertFeature(icprChannelMidPointFC_buffer)

                            'write first segment
                            icprChannelSegmentFC_buffer.Shape = SegmentOne
                            ' Each counted link adds one point and two polylines, so the segment
                            ' class ends with twice as many features as the point class.
                            icprChannelSegmentCursor.InsertFeature(icprChannelSegmentFC_buffer)
                            'write second segment
                            icprChannelSegmentFC_buffer.Shape = SegmentTwo
                            icprChannelSegmentCursor.InsertFeature(icprChannelSegmentFC_buffer)
                            jL = jL + 1
                        End If
                    End If

                    ' Flushes both buffered cursors after every 5000 counted links and resets the
                    ' counter, limiting how many inserts wait in the buffers.
                    If jL = 5000 Then
                        icprChannelMidPointCursor.Flush()
                        icprChannelSegmentCursor.Flush()
                        jL = 0
                    End If
                    ' Releases the per-link geometries on each pass, so COM objects do not build
                    ' up over large link sets.
                    If Not SegmentOne Is Nothing Then
                        Marshal.ReleaseComObject(SegmentOne)
                        SegmentOne = Nothing
                    End If
                    If Not SegmentTwo Is Nothing Then
                        Marshal.ReleaseComObject(SegmentTwo)
                        SegmentTwo = Nothing
                    End If
                    If Not midPointCurve Is Nothing Then
                        Marshal.ReleaseComObject(midPointCurve)
                        midPointCurve = Nothing
                    End If
                    icprChannelLinkFeat = inFeatCursor.NextFeature

                Loop


                If Not inFeatCursor Is Nothing Then
                    Marshal.ReleaseComObject(inFeatCursor)
                    inFeatCursor = Nothing
                End If
                ' Final flush writes the remaining fewer-than-5000 buffered inserts before the
                ' edit session ends.
                If Not icprChannelSegmentCursor Is Nothing Then
                    icprChannelSegmentCursor.Flush()
                End If
                If Not icprChannelMidPointCursor Is Nothing Then
                    icprChannelMidPointCursor.Flush()
                End If


                pGPUtilities.CleanupEditSession(False)

                If Not pStepProgress Is Nothing Then pStepProgress.Hide()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                ' No midpoints means no channel watershed can be built. The function returns an
                ' empty string after a warning; the output rows were deleted earlier, so the basin
                ' class is left empty.
                If (icprChannelMidPointFC.FeatureCount(Nothing) = 0) Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("No source point has been identified.")
                    End If
                    Return ""
                End If

                ' Joins midpoints to the catchments they fall in, one-to-one and keeping only
                ' matches. The result later selects catchments that contain channel midpoints.
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + gdbTempName)
                varInArray_tmp.Add(ap_icprCatchment.FullDataPathFC)
                varInArray_tmp.Add(gdbPrivWorkfc + "channelcatpt_spj")

                varInArray_tmp.Add("JOIN_ONE_TO_ONE")
                varInArray_tmp.Add("KEEP_COMMON")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("INTERSECT")
                varInArray_tmp.Add("")


                ApConfigGP.GeoProcessor.Execute("SpatialJoin_analysis", varInArray_tmp, trackcancel)

                'step 6. delineate the channel network
                'Before delineating the watersheds, set env raster envilonement.


                Dim extent2 As String
                ' Space-separated XMin YMin XMax YMax of the flow direction raster, e.g. 0 0 1000
                ' 2000. With SnapRaster on the same grid, the rasterized halves line up with the
                ' flow direction cells.
                extent2 = CStr(ap_flowDirGridDS.Extent.XMin) + " " + CStr(ap_flowDirGridDS.Extent.YMin) + " " + CStr(ap_flowDirGridDS.Extent.XMax) + " " + CStr(ap_flowDirGridDS.Extent.YMax)
                ApConfigGP.GeoProcessor.SetEnvironmentValue("Extent", extent2)
                ApConfigGP.GeoProcessor.SetEnvironmentValue("SnapRaster", ap_FlowdirGrid.FullDataPathFC)


                Dim channelSegmentGridName As String
                ' Raster outputs take fresh temp names in the raster workspace, while vector
                ' outputs use the scratch geodatabase path.
                channelSegmentGridName = RasterHelper.GetTempBaseName()
                channelSegmentGridName = tmpWorkSpace + channelSegmentGridName

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + gdbPrivName)
                varInArray_tmp.Add("OBJECTID")
                varInArray_tmp.Add(channelSegmentGridName)
                varInArray_tmp.Add("")
                varInArray_tmp.Add("")
                varInArray_tmp.Add(ap_FlowdirGrid.FullDataPathFC)

                ' Each half burns its own OBJECTID, with the flow direction grid supplying the
                ' cell size. Watershed then gives one zone per half, so halves 7 and 8 of a link
                ' drain to two separate zones.
                ApConfigGP.GeoProcessor.Execute("PolylineToRaster_conversion", varInArray_tmp, trackcancel)


                If Not messages Is Nothing Then messages.AddMessage("Delineating channel watersheds...")

                Dim watershedName As String
                watershedName = RasterHelper.GetTempBaseName()
                watershedName = tmpWorkSpace + watershedName

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(ap_FlowdirGrid.FullDataPathFC)
                varInArray_tmp.Add(channelSegmentGridName)
                varInArray_tmp.Add(watershedName)
                varInArray_tmp.Add("")

                ' Watershed traces the flow direction grid upstream from each burned segment cell
                ' and labels every cell with the segment value it drains to.
                ApConfigGP.GeoProcessor.Execute("Watershed_sa", varInArray_tmp, trackcancel)

                Dim waterShedPolyFC As String

                waterShedPolyFC = RasterHelper.GetTempBaseName()
                waterShedPolyFC = privFGDB.PathName + "\" + waterShedPolyFC

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(watershedName)
                varInArray_tmp.Add(waterShedPolyFC)
                ' NO_SIMPLIFY keeps polygon edges on the cell boundaries.
                varInArray_tmp.Add("NO_SIMPLIFY")
                varInArray_tmp.Add("")


                If Not messages Is Nothing Then messages.AddMessage("Converting watersheds to polygons...")
                ApConfigGP.GeoProcessor.Execute("RasterToPolygon_conversion", varInArray_tmp, trackcancel)

                Dim watershedDissFC As String
                watershedDissFC = RasterHelper.GetTempBaseName()
                watershedDissFC = privFGDB.PathName + "\" + watershedDissFC

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(waterShedPolyFC)
                varInArray_tmp.Add(watershedDissFC)
                varInArray_tmp.Add("gridcode")
                ' RasterToPolygon can split one zone into several polygons. Dissolving on gridcode
                ' merges them, so three pieces coded 8 become one watershed feature.
                ApConfigGP.GeoProcessor.Execute("Dissolve_management", varInArray_tmp, trackcancel)

                'Make Layer
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(ap_icprNode.FullDataPathFC)
                varInArray_tmp.Add("channelnode_view")
                ' The in list holds only the CHANNEL code. For a text field with code C it reads
                ' TYPE in ('C').
                varInArray_tmp.Add(ap_icprNodeTypeField.Name + " in (" + sqlExpressionNode + icprNodeTypeChannel + sqlExpressionNode + ")")

                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

                '--------------------------------------------------Step 10 Reselect all catchment intersecting with the group basin channel network that intersect with channel node

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(watershedDissFC)
                varInArray_tmp.Add("delwsh_view")
                varInArray_tmp.Add("")
                ' View over every dissolved watershed. Its selection below determines what
                ' delwatinTerminal_view contains.
                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)


                Dim cell_size As Double
                Dim cellSizeValue As String

                ApHydro.RasterHelper.GetMeanCellSize(CType(ap_flowDirGridDS, IRaster), exMessage)
                ApConfig.getDatasetLinearUnitConv(ap_flowDirGridDS, ApFramework.ApConfigBasic.OtherUnit.apMeter, cellSizeValue, 1, "", "")
                cell_size = CDbl(cellSizeValue)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwsh_view")
                varInArray_tmp.Add("INTERSECT")
                varInArray_tmp.Add("channelnode_view")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("NEW_SELECTION")

                ' Selects watersheds touching a channel node. delwatinTerminal_view is built from
                ' this layer while the selection is active, so it holds only these watersheds.
                ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", varInArray_tmp, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Selecting catchments within Group Basin containing Channels...")

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(ap_icprCatchment.FullDataPathFC)
                varInArray_tmp.Add(gdbPrivWorkfc + "groupbasinchannel_spj")

                varInArray_tmp.Add(gdbPrivWorkfc + "catinchannelbasin_spj")
                varInArray_tmp.Add("JOIN_ONE_TO_ONE")
                varInArray_tmp.Add("KEEP_COMMON")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("WITHIN")
                varInArray_tmp.Add("")

                ' WITHIN keeps only catchments lying entirely inside a group basin that has
                ' channel links.
                ApConfigGP.GeoProcessor.Execute("SpatialJoin_analysis", varInArray_tmp, trackcancel)


                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + "catinchannelbasin_spj")
                varInArray_tmp.Add("catinchannelbasin_view")
                varInArray_tmp.Add("")
                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + "catinchannelbasin_spj")
                varInArray_tmp.Add("catinchannelbasin_terminal")
                ' Terminal catchments are those with ISTERMINAL = 1. The value is unquoted,
                ' matching a numeric field.
                varInArray_tmp.Add(ap_icprCatchmentIsTerminalField.Name + "=1")

                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

                'Create a feature layer from all the delineated watershed


                'Select the watershed that intersect with terminal catchment within the group basin

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwsh_view")
                varInArray_tmp.Add("delwatinTerminal_view")
                varInArray_tmp.Add("")

                ' A second layer over the selected watersheds, so the within-terminal selection
                ' and its inversion do not disturb delwsh_view.
                ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwatinTerminal_view")
                varInArray_tmp.Add("WITHIN")
                varInArray_tmp.Add("catinchannelbasin_terminal")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("NEW_SELECTION")

                ' Selects the channel-node watersheds lying within a terminal catchment.
                ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", varInArray_tmp, trackcancel)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwatinTerminal_view")
                varInArray_tmp.Add(gdbPrivWorkfc + "icprbasin_staging")
                varInArray_tmp.Add("")

                ' icprbasin_staging starts as the channel-node watersheds within terminal
                ' catchments. Later steps append to it.
                ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", varInArray_tmp, trackcancel)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwatinTerminal_view")
                varInArray_tmp.Add("SWITCH_SELECTION")
                varInArray_tmp.Add("")

                ' Inverts the selection within delwatinTerminal_view. What remains selected is the
                ' watersheds not inside a terminal catchment, which feed the Intersect below.
                ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", varInArray_tmp, trackcancel)

                'create the catchment basin based on intersection with channel location pts

                'Select the big channel catchment point that may intersect with then will intersect with the center path
                'select the catchment that intersect includes the big channel points

                If Not messages Is Nothing Then messages.AddMessage("Selecting most downstream catchments containing channel source points...")

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("catinchannelbasin_view")
                varInArray_tmp.Add("INTERSECT")
                varInArray_tmp.Add(gdbPrivWorkfc + "channelcatpt_spj")
                varInArray_tmp.Add("")
                varInArray_tmp.Add("NEW_SELECTION")

                ' Selects catchments inside channel group basins that contain at least one joined
                ' midpoint.
                ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", varInArray_tmp, trackcancel)

                'interesect with the preferential link to identify the upstream catchment

                If Not messages Is Nothing Then messages.AddMessage("Selecting upstream catchments...")


                varInArray_tmp = New VarArray
                varInArray_tmp.Add("catinchannelbasin_view")
                varInArray_tmp.Add(ap_PrefLink.FullDataPathFC)
                varInArray_tmp.Add("OVERWRITE_YES")


                ' Runs on the current selection of catinchannelbasin_view with the preferential
                ' link class. The Intersect and subset selection below read the resulting
                ' selection.
                ApConfigGP.GeoProcessor.Execute("SelectUpstreamCatchmentsUsingPreferentialLink_archydro", varInArray_tmp, trackcancel)

                'isolate the non terminal basin
                varInArray_tmp = New VarArray
                varInArray_tmp.Add("delwatinTerminal_view;catinchannelbasin_view")
                varInArray_tmp.Add(gdbPrivWorkfc + "nonterminalWsh_intersect")
                varInArray_tmp.Add("")

                ' Intersect reads only the selected features of each layer. The output is the
                ' overlap of non-terminal watersheds with the selected catchments.
                ApConfigGP.GeoProcessor.Execute("Intersect_analysis", varInArray_tmp, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Reselecting non terminal catchments...")

                varInArray_tmp = New VarArray
                varInArray_tmp.Add("catinchannelbasin_view")
                varInArray_tmp.Add("SUBSET_SELECTION")
                varInArray_tmp.Add(ap_icprCatchmentIsTerminalField.Name + "<> 1")
                ' SUBSET_SELECTION keeps only features already selected. The result is the
                ' selected catchments whose ISTERMINAL is not 1.
                ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", varInArray_tmp, trackcancel)

                Dim nonterminalBasinFCName As String
                nonterminalBasinFCName = RasterHelper.GetTempBaseName()
                nonterminalBasinFCName = privFGDB.PathName + "\" + nonterminalBasinFCName
                varInArray_tmp = New VarArray
                varInArray_tmp.Add("catinchannelbasin_view")
                varInArray_tmp.Add(gdbPrivWorkfc + "nonterminalWsh_intersect")
                varInArray_tmp.Add("NO_TEST")
                ' Adds those catchments to the intersect pieces. NO_TEST matches fields by name,
                ' so the GROUPID values carry over for the dissolve.
                ApConfigGP.GeoProcessor.Execute("Append_management", varInArray_tmp, Nothing)
                'dissolve based on on the catinchannelbasin_view
                'Reprerametirize this with the defined field in the basin
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + "nonterminalWsh_intersect")
                varInArray_tmp.Add(nonterminalBasinFCName)
                varInArray_tmp.Add(ap_icprCatchmentGroupIdField.Name)

                ' Merges pieces by GROUPID, so each group contributes one polygon; for example,
                ' five pieces with GROUPID 12 become one feature.
                ApConfigGP.GeoProcessor.Execute("Dissolve_management", varInArray_tmp, trackcancel)

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(nonterminalBasinFCName)
                varInArray_tmp.Add(gdbPrivWorkfc + "icprbasin_staging")
                varInArray_tmp.Add("NO_TEST")
                ' Adds the per-group polygons to staging, after the terminal watersheds copied
                ' there earlier.
                ApConfigGP.GeoProcessor.Execute("Append_management", varInArray_tmp, Nothing)


                symDiff_icprbasin_stagingName = RasterHelper.GetTempBaseName()
                symDiff_icprbasin_stagingName = privFGDB.PathName + "\" + symDiff_icprbasin_stagingName

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(ap_icprGroupBasin.FullDataPathFC)
                varInArray_tmp.Add(gdbPrivWorkfc + "icprbasin_staging")
                varInArray_tmp.Add(symDiff_icprbasin_stagingName)
                varInArray_tmp.Add("ONLY_FID")
                ' SymDiff keeps the group basin areas not covered by staging and the staging areas
                ' outside every group basin. ONLY_FID keeps just the FID columns.
                ApConfigGP.GeoProcessor.Execute("SymDiff_analysis", varInArray_tmp, trackcancel)

                If Not messages Is Nothing Then messages.AddMessage("Appending stage/areas ICPR Basin to Channel ICPR Basin features...")

                varInArray_tmp = New VarArray
                varInArray_tmp.Add(symDiff_icprbasin_stagingName)
                varInArray_tmp.Add(gdbPrivWorkfc + "icprbasin_staging")
                varInArray_tmp.Add("NO_TEST")
                ' Those remainder areas join staging, so staging now holds terminal watersheds,
                ' per-group polygons and the leftover areas.
                ApConfigGP.GeoProcessor.Execute("Append_management", varInArray_tmp, Nothing)

                ' The final node join now uses staging instead of the group basin view.
                mainFLayerCh = gdbPrivWorkfc + "icprbasin_staging"

            End If

            varInArray_tmp = New VarArray
            'determine input step feature layer
            varInArray_tmp.Add(ap_icprNode.FullDataPathFC)
            varInArray_tmp.Add("channelstagenode_view")
            ' Runs on both paths. It keeps nodes whose code is STAGE/AREA or CHANNEL, e.g. TYPE in
            ' ('S','C') for text codes S and C.
            varInArray_tmp.Add(ap_icprNodeTypeField.Name + " in (" + sqlExpressionNode + icprNodeTypeStage + sqlExpressionNode + "," + sqlExpressionNode + icprNodeTypeChannel + sqlExpressionNode + ")")

            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", varInArray_tmp, trackcancel)

            mainFLayerNode = "channelstagenode_view"

            Dim junctionNode As Boolean
            junctionNode = False

            ' For network junction classes, the node view is copied into a plain class.
            ' mainFLayerNode then points at the copy.
            If ap_icprNodeFC.FeatureType = esriFeatureType.esriFTSimpleJunction Or ap_icprNodeFC.FeatureType = esriFeatureType.esriFTComplexJunction Then
                junctionNode = True
            End If

            'rely on MainFcname for next processing step
            If junctionNode Then
                If Not messages Is Nothing Then messages.AddMessage("Copying ICPR nodes of type channel or stage/area...")
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(mainFLayerNode)
                mainFLayerNode = gdbPrivWorkfc + "channelstagenodeview_nonetwork"
                varInArray_tmp.Add(mainFLayerNode)
                varInArray_tmp.Add("")
                ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", varInArray_tmp, trackcancel)
            End If

            varInArray_tmp = New VarArray

            varInArray_tmp.Add(mainFLayerCh)
            varInArray_tmp.Add(mainFLayerNode)
            varInArray_tmp.Add(gdbPrivWorkfc + "icprbasinchannel_spj")
            varInArray_tmp.Add("JOIN_ONE_TO_MANY")
            varInArray_tmp.Add("KEEP_COMMON")
            varInArray_tmp.Add("")
            varInArray_tmp.Add("INTERSECT")
            varInArray_tmp.Add("")

            ' One row per polygon and qualifying node it intersects. A polygon with two such nodes
            ' gives two rows, one with none is dropped, and each row carries the node fields,
            ' including NAME.
            ApConfigGP.GeoProcessor.Execute("SpatialJoin_analysis", varInArray_tmp, trackcancel)

            varInArray_tmp = New VarArray

            varInArray_tmp.Add(gdbPrivWorkfc + "icprbasinchannel_spj")
            varInArray_tmp.Add(ap_nameField.Name)
            ' Prefixes each node name with B, so a node named N10 gives a basin named BN10.
            varInArray_tmp.Add("""B"" & [" + ap_nameField.Name + "]")

            ApConfigGP.GeoProcessor.Execute("CalculateField_management", varInArray_tmp, trackcancel)


            If Not messages Is Nothing Then messages.AddMessage("Copying candidate Basins into ICPR Basins...")


            varInArray_tmp = New VarArray
            varInArray_tmp.Add(gdbPrivWorkfc + "icprbasinchannel_spj")
            varInArray_tmp.Add(ap_icprBasin.FullDataPathFC)
            varInArray_tmp.Add("NO_TEST")
            ' NO_TEST maps fields by name into the output class. Because that class was emptied at
            ' the start, it ends holding only this run's rows.
            ApConfigGP.GeoProcessor.Execute("Append_management", varInArray_tmp, Nothing)

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroID to ICPR Basins...")

            varInArray_tmp = New VarArray
            varInArray_tmp.Add(ap_icprBasin.FullDataPathFC)
            varInArray_tmp.Add("OVERWRITE_YES")
            ' Assigns HydroIDs to the output class, with OVERWRITE_YES as the second argument.
            ApConfigGP.GeoProcessor.Execute("AssignHydroID_archydro", varInArray_tmp, trackcancel)

            'continue cleanup

            Try

                ' Each delete has its own empty Catch. A name never created in this run, or a
                ' failed delete, neither stops the other deletes nor makes the run an error.
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(ap_icprGroupBasin.Name + "_view")
                ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)

            Catch ex As Exception

            End Try

            Try
                ' When the channel branch never ran, featureLayerMain is Nothing. VB compares
                ' Nothing as an empty string, so this test is False and the delete is skipped.
                If featureLayerMain <> "" Then
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add(featureLayerMain)
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                End If
            Catch ex As Exception

            End Try

            Try
                varInArray_tmp = New VarArray
                varInArray_tmp.Add("channelstagenode_view")
                ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
            Catch ex As Exception

            End Try

            Try
                varInArray_tmp = New VarArray
                varInArray_tmp.Add(gdbPrivWorkfc + "icprbasinchannel_spj")
                ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
            Catch ex As Exception

            End Try
            'cleanup the rest
            If bContinue Then
                ' Most of these names are created only inside the channel branch, so they are
                ' deleted only when it ran.
                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("channellinks_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)

                Catch ex As Exception

                End Try

                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("delwatinTerminal_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try

                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("catinchannelbasin_terminal")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try

                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("catinchannelbasin_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try


                Try
                    ' The name is set only late in the channel branch. Nothing or an empty string
                    ' means no symmetric difference class was made.
                    If symDiff_icprbasin_stagingName Is Nothing Then
                    ElseIf symDiff_icprbasin_stagingName = "" Then
                    Else
                        varInArray_tmp = New VarArray
                        varInArray_tmp.Add(symDiff_icprbasin_stagingName)
                        ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                    End If

                Catch ex As Exception

                End Try


                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add(gdbPrivWorkfc + "icprbasin_staging")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try


                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("channelstagenode_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try

                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("delwsh_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try

                Try
                    varInArray_tmp = New VarArray
                    varInArray_tmp.Add("channelnode_view")
                    ApConfigGP.GeoProcessor.Execute("Delete_management", varInArray_tmp, Nothing)
                Catch ex As Exception

                End Try

            End If


            ' Execute ignores this text and looks only at exMessage to decide success.
            returnString = "ICPR basin generated successfully!"
            Return returnString

        Catch ex As Exception
            ' Any open edit session ends with True, as on cancel. The exception text then goes to
            ' both exMessage and the return value, so Execute reports it.
            If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            'restore the GP enviornment

            If Not ApConfigGP.GeoProcessor Is Nothing Then
                ' The same check guards the save above. When the geoprocessor was missing at the
                ' start, the saved values were never set and no restore happens.
                ApConfigGP.GeoProcessor.AddOutputsToMap = bAddOutput2Map
                ApConfigGP.GeoProcessor.OverwriteOutput = bOverwriteOutput
                ApConfigGP.GeoProcessor.SetEnvironmentValue("Extent", curRasterExtent)
                ApConfigGP.GeoProcessor.SetEnvironmentValue("SnapRaster", curRasterSnap)
            End If

            ' Any of these may already be Nothing, either released in the loop or never created on
            ' this path, so each release is guarded.
            If Not pQFilter Is Nothing Then
                Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
            If Not inFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(inFeatCursor)
                inFeatCursor = Nothing
            End If
            If Not tgtFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(tgtFeatCursor)
                tgtFeatCursor = Nothing
            End If
            If Not pGeoDataset Is Nothing Then
                Marshal.ReleaseComObject(pGeoDataset)
                pGeoDataset = Nothing
            End If
            If Not groupbasinchannel Is Nothing Then
                Marshal.ReleaseComObject(groupbasinchannel)
                groupbasinchannel = Nothing
            End If

            ' Releases this run's reference to the scratch geodatabase workspace.
            If Not privFGDB Is Nothing Then
                Marshal.ReleaseComObject(privFGDB)
                privFGDB = Nothing
            End If

            ' Forces collection and waits for finalizers, so released COM wrappers are finalized
            ' before the function returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
