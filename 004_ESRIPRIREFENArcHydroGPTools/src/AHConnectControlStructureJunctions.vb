' Wraps one Arc Hydro operation as an ArcGIS geoprocessing tool: it declares the tool's
' parameters, keeps derived outputs in step with the chosen inputs, and at run time links hydro
' junctions to hydro edges through ArcHydroOp.ConnectControlStructureJunctions. ParameterInfo
' builds a seven-slot parameter array and records each slot's position in the index fields.
' UpdateParameters and Execute read parameter values through those index fields, and through
' m_gpUtilities, which only ParameterInfo creates, so ParameterInfo must run on the same instance
' first. Execute lists the fields each layer needs and pairs each layer with its parameter value
' by tag name. It has ApConfigGP resolve the real layers, reads junction and edge type lists from
' the config XML, runs the operation and then re-adds the edited edges and junctions to the map.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Xml
Public Class AHConnectControlStructureJunctions
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Used only in Execute, to read the AddOutputsToMap setting before any results are added to
    ''' the map.
    ''' </summary>
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute dereference it
    ''' without checking for Nothing.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo on its first call; UpdateParameters later replaces it
    ''' with the values array it receives.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Dim m_metaDataFile As String = "ConnectControlStructureJunctions_archydro.xml"
    ''' <summary>
    ''' Held as Long but handed out through the Integer HelpContext property; 60080103 is below
    ''' 2,147,483,647, so the narrowing conversion succeeds.
    ''' </summary>
    Dim m_helpContextID As Long = 60080103
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application folder, set only when no program
    ''' manager is found in the current map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, set only when a program manager is found in the map; otherwise it keeps
    ''' its earlier value, which starts as Nothing. It is passed to every ApConfigGP layer lookup.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager resolved from the map, or loaded from ArcHydroTools.xml; ParameterInfo and
    ''' Execute each reassign it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is passed to GetProgMgrInMap; when the XML file has to be loaded, it
    ''' is replaced by the node name that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the five inputs in the parameter array, assigned 0 to 4 in ParameterInfo in the
    ''' same order the parameters are added.
    ''' </summary>
    Private m_hydroJunctionIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_drainageLineIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_flowDirIndex As Integer

    ''' <summary>
    ''' Positions of the two derived outputs, assigned 5 and 6 after the inputs; UpdateParameters
    ''' writes into these slots.
    ''' </summary>
    Private m_outputEdgeIndex As Integer
    Private m_outputJunctionIndex As Integer

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "ConnectControlStructureJunctions"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Connect Control Structure Junctions"
        End Get
    End Property

    ''' <summary>
    ''' Passes Name to the toolbox's function factory, so Name must match the name the factory knows
    ''' for this tool.
    ''' </summary>
    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionFac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            FullName = functionFac.GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always True; the Spatial Analyst license is checked at the start of Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so no custom dialog class is supplied for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Try

                'get apProgMgr
                If m_gpUtilities Is Nothing Then
                    ' Created here only when missing, and shared with Validate, UpdateParameters
                    ' and Execute.
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a program manager attached to the current map first; the else branch
                ' reads the project name from that map. Otherwise it falls back to loading the
                ' configuration file.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' The order of the Add calls below fixes each parameter's position and must match
                ' the index field assigned right after each one.
                Dim parGPArray As New ESRI.ArcGIS.esriSystem.Array
                'construct parameters
                Dim par As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim dpar As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim dataPath As String
                Dim pApLayer As ApLayer

                'hydro junctions
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", dataPath, True)
                ' Each input parameter is built from the configured layer for its tag, so the tool
                ' opens with that layer's data as the default where one is configured.
                par = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                parGPArray.Add(par)
                m_hydroJunctionIndex = 0

                'hydro edges
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", dataPath, True)
                par = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                parGPArray.Add(par)
                m_hydroEdgeIndex = 1

                'drainage lines
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", dataPath, True)
                ' The only input created as optional; Execute includes drainage lines only when
                ' this value's text is not empty.
                par = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parGPArray.Add(par)
                m_drainageLineIndex = 2

                'catchment 
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", dataPath, True)
                par = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                parGPArray.Add(par)
                m_catchmentIndex = 3

                'flow direction grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", dataPath, True)
                par = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput)
                parGPArray.Add(par)
                m_flowDirIndex = 4

                'output hydro edge
                dpar = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_hydroedge_features", "Output HydroEdge Features")
                parGPArray.Add(dpar)
                m_outputEdgeIndex = 5

                'Output hydro junction
                dpar = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_hydrojunction_features", "Output HydroJunction Features")
                parGPArray.Add(dpar)
                m_outputJunctionIndex = 6

                ' Assigning to the property name sets the value that the following Return hands
                ' back.
                ParameterInfo = parGPArray

                Return ParameterInfo
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs a full garbage collection and waits for finalizers on every read, whether
                ' it succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs UpdateParameters first when updateValues is set, then the framework's internal
    ''' validation, then UpdateMessages on the resulting messages. Any exception is logged and
    ''' returned as one error message with code 2.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            ' Only on the first Validate call on this instance; this is also the call that creates
            ' m_gpUtilities and sets the index fields.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' Runs before InternalValidate so that validation sees the derived outputs already
            ' filled from their inputs.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msg)
            Return msg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Describes the required fields of the HydroJunction and HydroEdge layers, one MustExist entry
    ''' each, registered under its tag name. For each of these two inputs that has a value, it
    ''' attaches the field list to the input parameter and copies the input into its derived output
    ''' slot. The other inputs are left untouched.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            'Set parmeters
            m_parameters = paramvalues

            'set required fields
            Dim pLayers As New ApLayers
            ' Describes the junction layer's expected fields; nothing is looked up yet, and the
            ' list is only used if the junction input has a value.
            Dim pInLayer As ApLayer = pLayers.Create("HydroJunction", True)
            Dim pFields As ApFields, pFieldTest As ApField, pParameter As IGPParameter, pOutParameter As IGPParameter
            Dim pApLayer As ApLayer
            pFields = pInLayer.Fields
            pFieldTest = pFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("ENABLED", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("ANCILLARYROLE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("SCHEMAROLE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("JUNCTION_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("ISPREFERRED", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)


            'This is the hydro junction input
            pParameter = CType(paramvalues.Element(Me.m_hydroJunctionIndex), IGPParameter)
            'this is to update output hydro junction
            ' if this input has a value
            If Not m_gpUtilities.UnpackGPValue(pParameter).IsEmpty Then
                ' Resolves the configured layer for the same tag, so UpdateGPParameterWithFields
                ' can compare it with the required field list.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pInLayer.TagName)
                ApConfigGP.UpdateGPParameterWithFields(pParameter, pInLayer, pApLayer)

                'derived out put
                pOutParameter = CType(paramvalues.Element(Me.m_outputJunctionIndex), IGPParameter)
                ' Fills the derived junction output from the junction input parameter, which ties
                ' slot 6 to slot 0.
                ApConfigGP.UpdateOutputDETableWithInput(pParameter, pOutParameter)
            End If

            'set required fields
            pInLayer = pLayers.Create("HydroEdge", True)
            pFields = pInLayer.Fields
            pFieldTest = pFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("ENABLED", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("FLOWDIR", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("HYDROEDGE_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("HYDROEDGE_PLACEMENT_TXT", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("ISPREFERRED", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)
            pFieldTest = pFields.Create("EDGETYPE", ApField.ApFieldMustExist.MustExist)
            pFields.Add(pFieldTest, pFieldTest.TagName)

            pLayers.Add(pInLayer, pInLayer.TagName)

            ' Same flow as for junctions: the edge input at slot 1 feeds the derived edge output
            ' at slot 5.
            pParameter = CType(paramvalues.Element(Me.m_hydroEdgeIndex), IGPParameter)
            'this is to update output hydro edge
            ' if this input has a value
            If Not m_gpUtilities.UnpackGPValue(pParameter).IsEmpty Then
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pInLayer.TagName)
                ApConfigGP.UpdateGPParameterWithFields(pParameter, pInLayer, pApLayer)

                'derived out put
                pOutParameter = CType(paramvalues.Element(Me.m_outputEdgeIndex), IGPParameter)
                ApConfigGP.UpdateOutputDETableWithInput(pParameter, pOutParameter)
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so any parameters already updated stay updated
            ' and Validate continues.
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Validate calls this with the messages from InternalValidate; any exception here is only
    ''' logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in order: license check, program manager resolution, unpacking inputs, describing
    ''' layers, resolving them, reading type lists, running the operation, then re-adding layers to
    ''' the map. Each failure point adds an error with code 2 and returns early. The Finally block
    ''' clears the two type tables on every exit path.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Names of the function parameter nodes under the ConnectControlStructureJunctions entry
        ' in the config XML.
        Const controlStructureTypeFuncionParamName As String = "JunctionTypes"
        Const edgeTypeFuncionParamName As String = "EdgeTypes"
        ' Declared outside the Try so that the Finally block can clear them even after an early
        ' Return or an exception.
        Dim hydraulicTypes As Hashtable = Nothing
        Dim edgeTypes As Hashtable = Nothing

        Try
            'check Spatial analyst
            Dim errMsg As String = ""
            ' A non-empty errMsg means the license is unavailable; the tool stops before touching
            ' any data.
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Return
            End If
            'get apProgMgr
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debuglevel As Integer = ApConfigBasic.ProgDebugLevel

            ' These are the hydro junctions and hydro edges as gp values
            Dim pParam As IGPParameter = CType(paramvalues.Element(Me.m_hydroJunctionIndex), IGPParameter)
            ' Unpacking turns each parameter into its underlying value; all five are read by
            ' index, so the index fields must already be set.
            Dim inputHydroJunctionsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim pParam2 As IGPParameter = CType(paramvalues.Element(Me.m_hydroEdgeIndex), IGPParameter)
            Dim inputHydroEdgesGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam2)

            ' These are the drainage lines, catchments and flow direction grid
            Dim pParam3 As IGPParameter = CType(paramvalues.Element(Me.m_drainageLineIndex), IGPParameter)
            Dim drainageLinesGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam3)
            Dim pParam4 As IGPParameter = CType(paramvalues.Element(Me.m_catchmentIndex), IGPParameter)
            Dim catchmentGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam4)
            Dim pParam6 As IGPParameter = CType(paramvalues.Element(Me.m_flowDirIndex), IGPParameter)
            Dim flowDirGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam6)
            ' The edge value's spatial reference is passed to the layer lookup below. If the value
            ' is not an IDEGeoDataset, the cast throws and the Catch reports the error.
            Dim pSpRef As ISpatialReference = CType(inputHydroEdgesGPValue, IDEGeoDataset).SpatialReference

            ' Get apLayers
            Dim gpValTable As New Hashtable

            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer = pApLayers.Create("HydroJunction", True)
            Dim pApFields As ApFields = pApLayer.Fields
            ' The first two junction fields are MayExist, so their absence is tolerated; every
            ' field added after them is MustExist.
            Dim pField As ApField = pApFields.Create("INCLUDECONNECT_DESC", ApField.ApFieldMustExist.MayExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.MayExist)
            pApFields.Add(pField, pField.TagName)

            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ENABLED", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ANCILLARYROLE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("SCHEMAROLE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("JUNCTION_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpValTable.Add(pApLayer.TagName, inputHydroJunctionsGPValue)

            pApLayer = pApLayers.Create("HydroEdge", True)
            pApFields = pApLayer.Fields
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ENABLED", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("FLOWDIR", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("HYDROEDGE_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("HYDROEDGE_PLACEMENT_TXT", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("EDGETYPE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpValTable.Add(pApLayer.TagName, inputHydroEdgesGPValue)

            ' An empty optional drainage-line value leaves the DrainageLine tag out of both
            ' pApLayers and gpValTable, so the resolved set has no drainage layer.
            If (drainageLinesGPValue.GetAsText <> "") Then
                pApLayer = pApLayers.Create("DrainageLine", True)
                Dim pApFields9 As ApFields = pApLayer.Fields
                pField = pApFields9.Create("DRAINID", ApField.ApFieldMustExist.MayExist)
                pApFields9.Add(pField, pField.TagName)
                pApLayers.Add(pApLayer, pApLayer.TagName)
                gpValTable.Add(pApLayer.TagName, drainageLinesGPValue)
            End If

            ' Catchment is always described, with HYDROID as an optional field.
            pApLayer = pApLayers.Create("Catchment", True)
            Dim pApFields10 As ApFields = pApLayer.Fields
            pField = pApFields10.Create("HYDROID", ApField.ApFieldMustExist.MayExist)
            pApFields10.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpValTable.Add(pApLayer.TagName, catchmentGPValue)

            'the flow direction grid
            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpValTable.Add(pApLayer.TagName, flowDirGPValue)

            'get apLayers
            Dim pApLayersgot As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, gpValTable, errMsg, pSpRef)
            ' Check Error
            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Return
            End If

            'save the selectable .. need to turn off to show all the features
            pApLayer = pApLayersgot.GetApLayerByTagName("HydroEdge")
            Dim pOutFeatureLayer As IFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            Dim edgeSelectable As Boolean = pOutFeatureLayer.Selectable
            pApLayer = pApLayersgot.GetApLayerByTagName("HydroJunction")
            pOutFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            Dim junctionSelectable As Boolean = pOutFeatureLayer.Selectable

            ' Code for getting control structure types
            hydraulicTypes = New Hashtable
            ' This lookup uses ApConfigWork.apProgMgr and ApConfig.ConfigNodeName rather than
            ' m_apProgMgr and m_configNodeName.
            Dim controlStructureTypesNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "ConnectControlStructureJunctions", controlStructureTypeFuncionParamName)
            ' With no config node, a warning is added and the defaults CS and INLET are used; keys
            ' equal values, so each table acts as a set of names.
            If controlStructureTypesNode Is Nothing Then
                If message IsNot Nothing Then
                    message.AddWarning("Could not find the ApFunction(ConnectControlStructureJunctions)>" & controlStructureTypeFuncionParamName & " node in the XML. Using default hydraulic types: CS, INLET.")
                End If
                hydraulicTypes.Add("CS", "CS")
                hydraulicTypes.Add("INLET", "INLET")
            Else
                Dim controlStructureTypeNode As XmlNode
                Dim idx As Integer
                For idx = 0 To controlStructureTypesNode.ChildNodes.Count - 1
                    controlStructureTypeNode = controlStructureTypesNode.ChildNodes.Item(idx)
                    ' Each child's Name attribute becomes both key and value; for example,
                    ' children named CS and WEIR give {CS, WEIR}. A repeated Name makes
                    ' Hashtable.Add throw, and a child without a Name attribute fails on .Value.
                    ' Either case ends in the Catch and is reported as an error.
                    hydraulicTypes.Add(controlStructureTypeNode.Attributes.GetNamedItem("Name").Value, controlStructureTypeNode.Attributes.GetNamedItem("Name").Value)
                Next
            End If

            ' Code getting edge types
            edgeTypes = New Hashtable
            ' Same lookup pattern as the junction types, with CON and CHAN as the defaults when
            ' the node is missing.
            Dim edgeTypesNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "ConnectControlStructureJunctions", edgeTypeFuncionParamName)
            If edgeTypesNode Is Nothing Then
                If message IsNot Nothing Then
                    message.AddWarning("Could not find the ApFunction(ConnectControlStructureJunctions)>" & edgeTypeFuncionParamName & " node in the XML. Using default hydraulic types: CON, CHAN.")
                End If
                edgeTypes.Add("CON", "CON")
                edgeTypes.Add("CHAN", "CHAN")
            Else
                Dim edgeTypeNode As XmlNode
                Dim idx As Integer
                For idx = 0 To edgeTypesNode.ChildNodes.Count - 1
                    edgeTypeNode = edgeTypesNode.ChildNodes.Item(idx)
                    edgeTypes.Add(edgeTypeNode.Attributes.GetNamedItem("Name").Value, edgeTypeNode.Attributes.GetNamedItem("Name").Value)
                Next
            End If

            ' Runs the edit with the resolved layers and both type sets; cancellation goes through
            ' trackCancel, and any failure comes back in errMsg.
            ArcHydroOp.ConnectControlStructureJunctions(pApLayersgot, hydraulicTypes, edgeTypes, ApConfigBasic.ProgDebugLevel, trackCancel, message, errMsg)

            ' Check Error
            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Return
            End If

            'restore selectable
            ' set all the selectable back
            ' add to TOC
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    If Not inputHydroEdgesGPValue.IsEmpty Then
                        pApLayer = pApLayersgot.GetApLayerByTagName("HydroEdge")
                        pOutFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
                        ' Selectable is written back only when it was originally True; a layer
                        ' that was not selectable is left as it is.
                        If edgeSelectable Then pOutFeatureLayer.Selectable = edgeSelectable
                        ' Builds a new layer value from the resolved feature class path and packs
                        ' it into the input parameter, so the added layer points at the edited
                        ' data under the layer's name.
                        inputHydroEdgesGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionInput)
                        m_gpUtilities.PackGPValue(inputHydroEdgesGPValue, pParam2)
                        m_gpUtilities.AddToMap(inputHydroEdgesGPValue, pApLayer.Name)
                    End If

                    'junction
                    If Not inputHydroJunctionsGPValue.IsEmpty Then
                        pApLayer = pApLayersgot.GetApLayerByTagName("HydroJunction")
                        pOutFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
                        ' Same re-add sequence for junctions, packed into the junction input
                        ' parameter.
                        If junctionSelectable Then pOutFeatureLayer.Selectable = junctionSelectable
                        inputHydroJunctionsGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionInput)
                        m_gpUtilities.PackGPValue(inputHydroJunctionsGPValue, pParam)
                        m_gpUtilities.AddToMap(inputHydroJunctionsGPValue, pApLayer.Name)
                    End If

                End If
            End If

            Return

        Catch ex As Exception
            ' The full exception text is both logged and returned as the tool's error message.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Runs on every exit, including each early Return, and empties both type tables.
            If hydraulicTypes IsNot Nothing Then
                hydraulicTypes.Clear()
                hydraulicTypes = Nothing
            End If
            If edgeTypes IsNot Nothing Then
                edgeTypes.Clear()
                edgeTypes = Nothing
            End If
        End Try
    End Sub

End Class
