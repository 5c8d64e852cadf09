' Exposes an Arc Hydro geoprocessing tool that removes duplicate terminal sinks from group basins
' and then refreshes the preferential node and link feature classes. ParameterInfo builds the
' eleven tool parameters from the Arc Hydro configuration and records each one's position in the
' index fields. Validate, UpdateParameters and Execute read parameters through those indexes, so
' ParameterInfo must run before them. Execute describes every layer with its required field tags,
' resolves the layers from the parameter values, and runs the ArcHydroOp operations in sequence.
' It then adds the two output layers to the map when the geoprocessor allows it.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr.UniqueIDAssignmentOp
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing


Public Class AHRemoveDuplicateTerminalSinksfromGroupBasin

    Implements IGPFunction2

    ''' <summary>
    ''' Used only in Execute, to ask whether outputs should be added to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor()
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set from ParameterInfo the first time Validate runs, and replaced by the incoming values
    ''' each time UpdateParameters runs; it is then handed to InternalValidate as the parameter
    ''' definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RemoveDuplicateTerminalSinksfromGroupBasin_archydro.xml"
    Private m_helpContextID As Long = 60080308
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' The program manager, config node name and project name are shared by ParameterInfo,
    ''' UpdateParameters and Execute, and both ParameterInfo and Execute re-resolve them on each
    ''' call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Parameter positions are assigned only in ParameterInfo; until it runs they are 0, as Integer
    ''' fields are, and every Element lookup would then return the first parameter.
    ''' </summary>
    Private m_sinkPointIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_hydroJunctionIndex As Integer
    Private m_drainConnIndex As Integer
    Private m_groupBasinIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_demGridIndex As Integer
    Private m_dbIndex As Integer
    Private m_boundaryDrainageLineIndex As Integer

    Private m_linkIndex As Integer
    Private m_nodeIndex As Integer
    Private m_toleranceIndex As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Must equal the string passed to the function factory in FullName, so that the factory
    ''' resolves the tool to this class.
    ''' </summary>
    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RemoveDuplicateTerminalSinksfromGroupBasin"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Remove Duplicate Terminal Sinks from Group Basin"  'This name is shown in the ArcToolBox 
        End Get
    End Property

    ''' <summary>
    ''' Looks the tool up in the Arc Hydro function factory under the same string Name returns.
    ''' </summary>
    Public ReadOnly Property FullName As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName("RemoveDuplicateTerminalSinksfromGroupBasin"), IName)
        End Get
    End Property

    Public Function GetRenderer(pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        GetRenderer = Nothing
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

    ''' <summary>
    ''' No license check is made here, so the tool always reports itself as available.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh parameter array on every read, filling each parameter from the Arc Hydro
    ''' layer configured for its tag, so the defaults follow the current map and configuration.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Validate calls InternalValidate on m_gpUtilities, so this property has to create
                ' it first.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                'using apfwk in the backgroud to avoid input all parameters

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When the open map has no program manager, a new one loads ArcHydroTools.xml from
                ' the application folder, and its result becomes the config node name. In that
                ' branch m_ahProjName keeps the value it already had.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a manager found in the map, the project name is taken from the map
                    ' element of the active map, so layers resolve against that map's
                    ' configuration.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pFeatureClassName As String
                ' Parameter order is fixed by the order of the Add calls, and each index field
                ' must match it. For example, GroupBasin is added first and becomes element 0,
                ' while PreferentialLink is added eleventh and becomes element 10.
                Dim [paramArray] As IArray = New ArrayClass

                Dim pParaIn As IGPParameterEdit3 = New GPParameterClass
                Dim pParaOut As IGPParameterEdit3 = New GPParameterClass
                Dim pApLayer As ApLayer

                '0 groupbasin
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", pFeatureClassName)
                ' Inputs pass an empty string as the first argument, whereas the two outputs below
                ' pass pFeatureClassName.
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_groupbasin_features")
                [paramArray].Add(pParaIn)
                m_groupBasinIndex = 0

                '1 Catchment
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features")
                [paramArray].Add(pParaIn)
                m_catchmentIndex = 1

                '2 SinkPoint
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_sinkpoint_features")
                [paramArray].Add(pParaIn)
                m_sinkPointIndex = 2

                '3 HydroEdge
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydroedge_features")
                [paramArray].Add(pParaIn)
                m_hydroEdgeIndex = 3

                '4 HydroJunction
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydrojunction_features")
                [paramArray].Add(pParaIn)
                m_hydroJunctionIndex = 4

                '5 drainageboundary
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageboundary_features")
                [paramArray].Add(pParaIn)
                m_dbIndex = 5

                '6 boundarydrainageline
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BoundaryDrainageLine", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_boundarydrainageline_features")
                [paramArray].Add(pParaIn)
                m_boundaryDrainageLineIndex = 6

                '7 drainconn
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainConn", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageconn_table")
                [paramArray].Add(pParaIn)
                m_drainConnIndex = 7

                '8 DEM
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", pFeatureClassName)
                pParaIn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_terrain_raster")
                [paramArray].Add(pParaIn)
                m_demGridIndex = 8

                '9  preferentialnode
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialNode", pFeatureClassName)
                ' This parameter is created with output direction. Its node fields are added later
                ' by UpdateParameters once the user has given a value.
                pParaOut = ApConfigGP.GetGPParameterFromApLayer(pFeatureClassName, pApLayer, "out_preferentialnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                [paramArray].Add(pParaOut)
                m_nodeIndex = 9

                '10  preferentiallink
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", pFeatureClassName)
                pParaOut = ApConfigGP.GetGPParameterFromApLayer(pFeatureClassName, pApLayer, "out_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                [paramArray].Add(pParaOut)
                m_linkIndex = 10

                ' The Finally block still runs after this Return, so the garbage collection below
                ' happens on every read.
                Return [paramArray]
            Catch ex As Exception
                ' On failure the error is logged and no Return is reached, so the property yields
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)

            Finally
                ' Forces collection and finalization so that COM wrappers created while building
                ' the parameters are released at once.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Any exception is turned into a message collection holding one error, rather than being
    ''' raised to the caller.
    ''' </summary>
    Public Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Loads the parameter definitions only once; later calls reuse them unless
            ' UpdateParameters has replaced them.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters runs before InternalValidate, so the output fields it attaches are
            ' already present when validation runs.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim errorMessages As IGPMessages
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errorMessages)
            Return errorMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Error code 2 with the exception text is the same form Execute uses when it reports
            ' failures.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    ''' <summary>
    ''' Attaches the field lists the run writes to the two output parameters, but only when they
    ''' have values. These tags must stay the same as the PreferentialNode and PreferentialLink
    ''' fields built in Execute.
    ''' </summary>
    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored definitions with the current values, which Validate then passes
            ' to InternalValidate.
            m_parameters = paramvalues

            Dim pApLayers As ApLayers = New ApLayers
            ' Builds a stand-alone description of the node layer's required fields. It is not kept
            ' beyond this call.
            Dim pApLayer As ApLayer = pApLayers.Create("PreferentialNode", True)
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField

            pApField = pApFields.Create("HYDROID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("SINKID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("DRAINID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("ISCONNECTED", 3)
            pApFields.Add(pApField, pApField.TagName)

            Dim pPara As IGPParameter = paramvalues.Element(m_nodeIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)
            ' An empty output value is left untouched. Otherwise the parameter is updated against
            ' the configured layer with the same tag.
            If Not pGPValue.IsEmpty Then ApConfigGP.UpdateGPParameterWithFields(pPara, pApLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName))


            ' Repeats the same steps for the link output, reusing pPara and pGPValue.
            pApLayer = pApLayers.Create("PreferentialLink", True)
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("HYDROID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FNID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("TNID", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("FEATUREID1", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FEATUREID2", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("ISFLIPPED", 3)
            pApFields.Add(pApField, pApField.TagName)

            ' The link output is read at m_linkIndex, which ParameterInfo sets to 10.
            pPara = paramvalues.Element(m_linkIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pPara)
            If Not pGPValue.IsEmpty Then ApConfigGP.UpdateGPParameterWithFields(pPara, pApLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName))
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Stops when validation already reported an error; no other messages are changed here.
            If Messages.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the tool: it resolves every layer from the parameter values, runs the removal operation
    ''' and the conditional follow-ups, and adds outputs to the map. Each failure is reported as an
    ''' error message and ends the run.
    ''' </summary>
    Public Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pSpatialRef As ISpatialReference
        Try

            'Get input parameters
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Re-resolves the program manager the same way ParameterInfo does, because Execute may
            ' run with state that differs from the state at parameter build time.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pProgDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim pPara As IGPParameter

            'input parameters

            '0 in_groupbasin 
            pPara = paramvalues.Element(m_groupBasinIndex)
            ' Each value is unpacked at the index recorded by ParameterInfo, so the element
            ' positions here rely on that method having run.
            Dim pInGroupBasinGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '1 Catchment
            pPara = paramvalues.Element(m_catchmentIndex)
            Dim pCatchmentGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '2 in_sinkpoint
            pPara = paramvalues.Element(m_sinkPointIndex)
            Dim pinSinkPointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '3  "in_hydroedge"
            pPara = paramvalues.Element(m_hydroEdgeIndex)
            Dim pinedgeGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '4 "in_hydrojunction"
            pPara = paramvalues.Element(m_hydroJunctionIndex)
            Dim pInHydroJunctionGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '5  "in_drainageboundary" 
            pPara = paramvalues.Element(m_dbIndex)
            Dim pInDrainageBoundaryGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '6  "in_boundarydrainageline" 
            pPara = paramvalues.Element(m_boundaryDrainageLineIndex)
            Dim pInBoundaryDrainageLineGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '7 in_drainageconn"
            pPara = paramvalues.Element(m_drainConnIndex)
            Dim pInDrainageConnGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '8 "in_demgrid"
            pPara = paramvalues.Element(m_demGridIndex)
            Dim pInDEMGridGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPara)

            '9 PreferentialLink
            Dim pPreferentialLinkPara As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim pPreferentialLinkGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPreferentialLinkPara)

            '10 PreferentialNode
            Dim pPreferentialNodePara As IGPParameter = paramvalues.Element(m_nodeIndex)
            Dim pPreferentialNodeGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pPreferentialNodePara)

            ' Maps each layer tag to the value the user supplied. Hashtable.Add throws on a
            ' repeated key, and the Catch would then report it, so each tag may be added only
            ' once.
            Dim directlyInputFCNames As Hashtable = New Hashtable

            Dim pApLayers As ApLayers = New ApLayers
            ' Each ApLayer lists the fields the operation needs by tag. The number passed to
            ' Create is kept as it stands for each field.
            Dim pApLayer As ApLayer = pApLayers.Create("GroupBasin", True)
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField
            pApField = pApFields.Create("HYDROID", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("NbTerminalSinks", 1)
            pApFields.Add(pApField, pApField.TagName)

            ' A layer must be added both to pApLayers and to the hashtable under the same tag, so
            ' that the resolver can pair its description with its value.
            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInGroupBasinGPValue)

            pApLayer = pApLayers.Create("Catchment", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GROUPID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISTERMINAL", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pCatchmentGPValue)

            pApLayer = pApLayers.Create("SinkPoint", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISTERMINAL", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pinSinkPointGPValue)

            pApLayer = pApLayers.Create("HydroEdge", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FLOWDIR", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISPREFERRED", 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FTYPE", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pinedgeGPValue)

            pApLayer = pApLayers.Create("HydroJunction", True)
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("HYDROID", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FTYPE", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("ELEV", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInHydroJunctionGPValue)

            ' The drainage boundary layer declares no required fields.
            pApLayer = pApLayers.Create("DrainageBoundary", True)
            pApFields = pApLayer.Fields
            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInDrainageBoundaryGPValue)

            pApLayer = pApLayers.Create("BoundaryDrainageLine", True)
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("DRAINID", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("LINKID", 1)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FTYPE", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInBoundaryDrainageLineGPValue)


            pApLayer = pApLayers.Create("DrainConn", True)
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("FEATUREID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FEATUREID1", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("FEATUREID2", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("CONNECTTYPE", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInDrainageConnGPValue)

            ' The output layers are not new (NeverCreate): the existing classes given are resolved
            ' from their values, as inputs are, and updated by the run.
            pApLayer = pApLayers.Create("PreferentialNode", True, ApLayer.ApLayerType.ApRasterType, ApLayer.ApLayerCreation.NeverCreate)
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("HYDROID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("SINKID", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("DRAINID", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("ISCONNECTED", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' The output values are resolved like inputs. The removal operation and the follow-ups
            ' then update these existing classes.
            directlyInputFCNames.Add(pApLayer.TagName, pPreferentialNodeGPValue)

            '===== create PreferentialLink
            pApLayer = pApLayers.Create("PreferentialLink", True, ApLayer.ApLayerType.ApRasterType, ApLayer.ApLayerCreation.NeverCreate)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FNID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("TNID", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FEATUREID1", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("FEATUREID2", 3)
            pApFields.Add(pApField, pApField.TagName)


            pApField = pApFields.Create("ISFLIPPED", 3)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pPreferentialLinkGPValue)

            'dem
            pApLayer = pApLayers.Create("DEM", True)
            ' The DEM is passed by tag alone, with no field list.
            pApLayers.Add(pApLayer, pApLayer.TagName)
            directlyInputFCNames.Add(pApLayer.TagName, pInDEMGridGPValue)

            ' The catchment value supplies the spatial reference used when resolving all layers.
            ' If the value is not a dataset the cast throws, and the Catch reports it.
            pSpatialRef = CType(pCatchmentGPValue, IDEGeoDataset).SpatialReference

            Dim errMsg As String

            '============calling Operation =======================
            Dim pOutputApLayers As ApLayers

            ' errMsg starts as Nothing. In Visual Basic, Nothing compares equal to an empty
            ' string, so the checks below pass unless a call sets a message.
            pOutputApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, directlyInputFCNames, errMsg, pSpatialRef)
            ' Resolution errors end the run before any data is changed.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' Starts at 0, and the follow-up updates below run only if it is no longer 0 after the
            ' removal operation returns.
            Dim outApLayersGetUniqueHydroId As Integer = 0

            ' Works on the resolved layers and reports its outcome through the counter, the
            ' messages and errMsg. The cancel tracker is passed through to the operation.
            ArcHydroOp.RemoveDuplicateTerminalSinksfromGroupBasin(pOutputApLayers, outApLayersGetUniqueHydroId, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            If Not outApLayersGetUniqueHydroId = 0 Then
                ' Refreshes the overland preferential nodes and links first. The linear structures
                ' are added only if this step sets no error.
                ArcHydroOp.UpdateOverlandPreferentialNodeLink(pOutputApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
                If errMsg <> "" Then
                    message.AddError(2, errMsg)
                    Exit Sub
                End If
                ' The final True argument is passed as it stands to the linear-structure step.
                ArcHydroOp.AddLinearStructureToPreferentialLink(pOutputApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg, True)
                ' errMsg is checked after each call.
                If errMsg <> "" Then
                    message.AddError(2, errMsg)
                    Exit Sub
                End If
            End If

            '=====================================================
            'added output to map
            If m_gpUtilities.CanAddToMap Then
                ' Outputs reach the map only when both the utilities and the geoprocessor settings
                ' allow it. Otherwise the output parameters keep the values they were given.
                If m_geoProcessor.AddOutputsToMap Then
                    pApLayer = pOutputApLayers.GetApLayerByTagName("PreferentialNode")

                    ' Wraps the resolved class path as an output feature layer value and packs it
                    ' into the original parameter, so the tool's result points at the class
                    ' actually written.
                    pPreferentialNodeGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pPreferentialNodeGPValue, pPreferentialNodePara)
                    m_gpUtilities.AddToMap(pPreferentialNodeGPValue, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                    ' Also sets the parameter's text to the same path, so that it shows the
                    ' resolved location.
                    pPreferentialNodePara.Value.SetAsText(pApLayer.FullDataPathFC)

                    pApLayer = pOutputApLayers.GetApLayerByTagName("PreferentialLink")
                    pPreferentialLinkGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pPreferentialLinkGPValue, pPreferentialLinkPara)
                    m_gpUtilities.AddToMap(pPreferentialLinkGPValue, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                    pPreferentialLinkPara.Value.SetAsText(pApLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ' Unexpected exceptions are logged and reported with the full exception text as a
            ' single error.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' Finally also runs after each Exit Sub above, so the spatial reference COM object is
            ' released on every path once it has been obtained.
            If Not (pSpatialRef Is Nothing) Then
                Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try
    End Sub
End Class
