' A geoprocessing tool that takes drainage-area features and a set of hydrologic rasters and
' produces a travel-time raster and a longest-flow-path feature class. ParameterInfo looks up the
' Arc Hydro configuration, builds ten parameters in a fixed order and records each one's position
' in an index field. Validate and UpdateParameters then read values by those indexes. Execute
' resolves the same configuration again and maps every parameter value to a tagged layer
' description. It then runs three ArcHydroOp steps in sequence and optionally adds both outputs to
' the map. m_gpUtilities and the index fields are only set inside ParameterInfo, so that property
' must run before Validate, UpdateParameters or Execute.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

''' <summary>
''' Implements IGPFunction2, so besides the IGPFunction members the host can call UpdateParameters
''' and UpdateMessages directly.
''' </summary>
Public Class AHComputeTimeofConcentration
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    '
    ' Member variables.
    '
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute use it without
    ''' creating it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the live value array each
    ''' time UpdateParameters runs, so InternalValidate sees whichever was set last.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Set once in the constructor and returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String
    ''' <summary>
    ''' Set once in the constructor and returned by HelpContext.
    ''' </summary>
    Private m_helpContextID As Long
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path; only assigned when no program
    ''' manager is found in the current map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Only assigned when a program manager is found in the map; otherwise it keeps its earlier
    ''' value, which is Nothing on a fresh instance.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Shared by ParameterInfo, UpdateParameters and Execute for every configuration lookup;
    ''' ParameterInfo and Execute each reassign it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Read by GetProgMgrInMap and reassigned from LoadXml's return value when a new manager has to
    ''' be loaded from the XML file.
    ''' </summary>
    Private m_configNodeName As String


    '
    ' Param Indexes
    '
    Private m_drainageAreaIndex As Integer
    ''' <summary>
    ''' Each index field is set in ParameterInfo to the position where its parameter was added (0 to
    ''' 8 in declaration order, with hydro edge last at 9). Until ParameterInfo runs they are all 0,
    ''' so every lookup would read element 0.
    ''' </summary>
    Private m_hydroEdgeIndex As Integer
    Private m_TR55ZoneIndex As Integer
    Private m_fdrIndex As Integer
    Private m_slopeIndex As Integer
    Private m_rain2YrIndex As Integer
    Private m_manningsNIndex As Integer
    Private m_surfaceIndex As Integer
    Private m_travelTimeGridIndex As Integer
    Private m_longestFpIndex As Integer

    '
    ' Constructor.
    '
    Public Sub New()
        '
        ' Set up geoprocessor.
        '
        m_geoProcessor = New GeoProcessorClass
        '
        ' Set up metadata file name.
        '
        m_metaDataFile = "ComputeTimeofConcentration_archydro.xml"

        '
        ' Set up help context id.
        '
        m_helpContextID = 60060401
    End Sub

#Region "IGPFunction Members"

    ''' <summary>
    ''' Must match the name passed to GetFunctionName in FullName, or the factory would return a
    ''' different function name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "ComputeTimeofConcentration"
        End Get
    End Property

    ''' <summary>
    ''' Label shown to users in the tool dialog; unlike Name it may contain spaces.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Compute Time of Concentration"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new AHGPFunctionFactory on every read and asks it for this tool's name object.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            '
            ' Query the function factory for a function name. 
            ' (We could alternatively create our own IName implementation and return that here.)
            '
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The literal is the same as the Name property; changing one without the other breaks
            ' the lookup.
            Return CType(functionFactory.GetFunctionName("ComputeTimeofConcentration"), IName)

        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing leaves the default rendering in place for every parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the id assigned in the constructor.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return Me.m_helpContextID
        End Get
    End Property

    ''' <summary>
    ''' Compiled help file shared with the other tools in this toolbox.
    ''' </summary>
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is only checked at the start of
    ''' Execute.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Returns the file name assigned in the constructor.
    ''' </summary>
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the host uses its default dialog for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the full parameter array on every read, re-resolving the configuration first. The
    ''' index fields are overwritten each time with the same values.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                '
                ' Get utilities object for to help create and manage parameters.
                '
                If m_gpUtilities Is Nothing Then
                    ' Only created once; later reads reuse the same utilities object.
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a program manager tied to the current map's ArcHydroTools.xml
                ' configuration.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no map-bound manager, a new one loads the XML from the application path.
                ' LoadXml's return becomes the node name used in every GetApLayer call below.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Project name comes from the map element, so layer defaults follow the active
                    ' map; this branch is the only place it is assigned.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                '
                ' Create array to hold parameter definitions.
                '
                Dim parameters As IArray = New ArrayClass
                ' These initial objects are replaced by the ones GetGPParameterFromApLayer
                ' returns; only the returned parameters end up in the array.
                Dim pParam, pOutParam As IGPParameterEdit3
                pParam = New GPParameterClass
                pOutParam = New GPParameterClass

                Dim pApLayerInfo As ApLayer
                Dim errString As String

                ' The extra True and ApDataContainerIn arguments are passed only for the
                ' drainage-area lookup; the other lookups use the shorter overload.
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", _
                                                     errString, True, ApLayer.ApLayerType.ApDataContainerIn)
                ' Input parameters pass an empty string as the first argument, while the two
                ' outputs below pass errString instead.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_drainagearea_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The index is stored on the same line as the Add, so it always equals the array
                ' position; reordering these blocks must keep that pairing.
                parameters.Add(pParam) : m_drainageAreaIndex = 0

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TR55Zone", errString)
                ' Zone raster, required input at position 1.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_TR55Zone_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_TR55ZoneIndex = 1

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", errString)
                ' Flow direction raster at position 2; UpdateParameters uses its value to set
                ' properties on the travel-time output.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_fdrIndex = 2

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Slopefpf", errString)
                ' Slope raster, required input at position 3.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_slopefpf_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_slopeIndex = 3

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Rain2YrInch", errString)
                ' Two-year rainfall raster, required input at position 4.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_rain2YrInch_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_rain2YrIndex = 4

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ManNGrid", errString)
                ' Manning's n raster, required input at position 5.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_manningsn_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_manningsNIndex = 5

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SurfaceGrid", errString)
                ' Surface raster, required input at position 6.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_surface_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam) : m_surfaceIndex = 6

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TtGrid", errString)
                ' First output; its default path comes from the TtGrid layer configuration, and
                ' errString from the lookup is handed to the builder.
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(errString, pApLayerInfo, _
                        "out_traveltime_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pOutParam) : m_travelTimeGridIndex = 7

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", errString)
                ' Second output, the longest-flow-path features at position 8.
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(errString, pApLayerInfo, _
                        "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pOutParam) : m_longestFpIndex = 8

                '
                ' Retrieve a set of AH layer informations from the progmgr.
                '
                pApLayerInfo = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", errString)
                ' The only optional parameter, placed last at position 9 even though its index
                ' field is declared second.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInfo, _
                        "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(pParam) : m_hydroEdgeIndex = 9

                '
                ' Return the parameters.
                '
                Return parameters

            Catch ex As Exception
                ' On any failure the error is logged and the property ends without a Return, so
                ' the caller receives Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs after both the success and failure paths, so a collection is forced on
                ' every read of this property.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs in three steps in a fixed order: parameter updates when updateValues is True, then
    ''' framework validation against m_parameters, then this tool's UpdateMessages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            '
            ' Get a list of parameter names for internal validate.
            '
            If m_parameters Is Nothing Then
                ' ParameterInfo is read only when nothing is cached yet; this is also where
                ' m_gpUtilities first gets created.
                m_parameters = ParameterInfo
            End If

            '
            ' If updating, update the parameters.
            '
            If updateValues Then
                ' UpdateParameters replaces m_parameters with paramvalues, so InternalValidate
                ' then compares the values against themselves rather than against the original
                ' definitions.
                UpdateParameters(paramvalues, envMgr)
            End If

            '
            ' Validate the parameters (internal).
            '
            Dim messages As IGPMessages
            ' Uses m_gpUtilities, which exists only because ParameterInfo ran above or earlier.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' 
            ' Validate the parameters (external).
            ' 
            UpdateMessages(paramvalues, envMgr, messages)

            '
            ' Return the messages.
            '
            Return messages

        Catch ex As Exception
            ' On exception, Validate logs and returns the error as a message.
            ApConfig.Write2Log(ex.ToString)
            ' Error code 2 is used for every error this class reports.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Updates the field expectations on the drainage-area and longest-flow-path parameters, then
    ''' derives the travel-time output's properties from the flow direction input. Each step only
    ''' runs once its source parameter has a value.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Caches the live values so Validate's InternalValidate call uses them.
            m_parameters = paramvalues

            Dim pApLayers As New ApLayers
            Dim pApLayerInfo As ApLayer
            Dim pApFields As ApFields
            Dim pApPara As ApField
            Dim pApLayer As ApLayer
            Dim pGpParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pGpParam2 As IGPParameter
            Dim pGPValue2 As IGPValue

            '
            ' Update the parameters.
            '
            pApLayerInfo = pApLayers.Create("DrainageArea", True)
            pApFields = pApLayerInfo.Fields
            pApPara = pApFields.Create("TC", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pApPara, pApPara.TagName)
            pApLayers.Add(pApLayerInfo, pApLayerInfo.TagName)

            pGpParam = paramvalues.Element(m_drainageAreaIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            ' Nothing is changed while the drainage-area parameter is still empty.
            If Not pGPValue.IsEmpty Then
                ' An empty string is passed for the error argument, so a lookup problem here is
                ' not reported to the caller.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    pApLayerInfo.TagName, "", True, ApLayer.ApLayerType.ApDataContainerIn)
                ApConfigGP.UpdateGPParameterWithFields(pGpParam, pApLayerInfo, pApLayer)
            End If

            ' The longest flow path is described with HYDROID, DRAINID and TC, the same three
            ' fields Execute declares for it.
            pApLayerInfo = pApLayers.Create("LongestFlowPath", False)
            pApFields = pApLayerInfo.Fields
            pApPara = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pApPara, pApPara.TagName)
            pApPara = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pApPara, pApPara.TagName)
            pApPara = pApFields.Create("TC", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pApPara, pApPara.TagName)
            pApLayers.Add(pApLayerInfo, pApLayerInfo.TagName)

            ' pGpParam2 is reused; it is reassigned again below for the travel-time output.
            pGpParam2 = paramvalues.Element(m_longestFpIndex)
            pGPValue2 = m_gpUtilities.UnpackGPValue(pGpParam2)
            ' Field updates are only pushed when the output already has a value.
            If Not pGPValue2.IsEmpty Then
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                               pApLayerInfo.TagName, "", True, ApLayer.ApLayerType.ApDataContainerIn)
                ApConfigGP.UpdateGPParameterWithFields(pGpParam2, pApLayerInfo, pApLayer)
            End If

            '
            ' Update ouput raster.
            '
            pGpParam = paramvalues.Element(m_fdrIndex)
            ' The travel-time output is only adjusted once a flow-direction raster is chosen.
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            If Not pGPValue.IsEmpty Then
                pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
                ' Reads the current travel-time output value so UpdateOutputProperties can change
                ' it using the flow direction value and the environment.
                pGpParam2 = paramvalues.Element(m_travelTimeGridIndex)
                pGPValue2 = m_gpUtilities.UnpackGPValue(pGpParam2)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValue, pGPValue2)
                ' Packing writes the modified value back into the output parameter; without it the
                ' updated properties would stay on the local value only.
                m_gpUtilities.PackGPValue(pGPValue2, pGpParam2)
            End If
            ' Returns before the Catch, so normal completion does no logging.
            Return
        Catch ex As Exception
            ' Failures are only logged; the caller sees no message and the parameters keep
            ' whatever was applied before the error.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own: it returns early when framework validation already found an
    ''' error and otherwise does nothing.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Processes in a fixed sequence: license check, configuration lookup, mapping parameter values
    ''' to tagged layers, three ArcHydroOp computations, then optional map display. Each step that
    ''' reports an error string stops the run.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim strError As String

        Dim pRasInput As IRaster
        Dim pRasDataset As IRasterDataset
        Dim pSpatialReference As ISpatialReference

        Try
            ' Returns with an error message before any parameter is read when the Spatial Analyst
            ' license is unavailable.
            RasterHelper.CheckSpatialAnalystLicense(strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Return
            End If

            ' Repeats the same configuration lookup as ParameterInfo, so the manager, node name
            ' and project name are refreshed for this run.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim intDebugLevel As Integer = ApConfig.ProgDebugLevel

            ' Unpacks all ten values by the index fields set in ParameterInfo; the 13 and 14
            ' suffixes refer to the two outputs.
            Dim pGpParam, pGpParam2, pGpParam3, pGpParam4, pGpParam5, pGpParam6, pGpParam7, pGpParam8, pGpParam13, pGpParam14 As IGPParameter
            Dim pGPValue, pGPValue2, pGPValue3, pGPValue4, pGPValue5, pGPValue6, pGPValue7, pGPValue8, pGPValue13, pGPValue14 As IGPValue
            pGpParam = paramvalues.Element(m_drainageAreaIndex) : pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            pGpParam2 = paramvalues.Element(m_hydroEdgeIndex) : pGPValue2 = m_gpUtilities.UnpackGPValue(pGpParam2)
            pGpParam3 = paramvalues.Element(m_TR55ZoneIndex) : pGPValue3 = m_gpUtilities.UnpackGPValue(pGpParam3)
            pGpParam4 = paramvalues.Element(m_fdrIndex) : pGPValue4 = m_gpUtilities.UnpackGPValue(pGpParam4)
            pGpParam5 = paramvalues.Element(m_slopeIndex) : pGPValue5 = m_gpUtilities.UnpackGPValue(pGpParam5)
            pGpParam6 = paramvalues.Element(m_rain2YrIndex) : pGPValue6 = m_gpUtilities.UnpackGPValue(pGpParam6)
            pGpParam7 = paramvalues.Element(m_manningsNIndex) : pGPValue7 = m_gpUtilities.UnpackGPValue(pGpParam7)
            pGpParam8 = paramvalues.Element(m_surfaceIndex) : pGPValue8 = m_gpUtilities.UnpackGPValue(pGpParam8)
            pGpParam13 = paramvalues.Element(m_travelTimeGridIndex) : pGPValue13 = m_gpUtilities.UnpackGPValue(pGpParam13)
            pGpParam14 = paramvalues.Element(m_longestFpIndex) : pGPValue14 = m_gpUtilities.UnpackGPValue(pGpParam14)

            ' pApLayers describes each expected layer and its fields, and the hashtable maps each
            ' tag name to the user's value. Both are keyed by the same tag names, and
            ' Hashtable.Add throws if a tag were added twice.
            Dim pApLayers As New ApLayers
            Dim pApLayerInput As New Hashtable
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pField As ApField
            pApLayer = pApLayers.Create("DrainageArea", True)
            pApFields = pApLayer.Fields
            ' HYDROID uses ApFYes while TC uses ApFEqual, a different rule for the same layer.
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFYes)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("TC", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pField, pField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue)

            pApLayer = pApLayers.Create("HydroEdge", True)
            pApFields = pApLayer.Fields
            ' The hydro edge layer lists four fields with ApFYes even though its parameter is
            ' optional, so the value passed may be empty.
            pField = pApFields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApFYes)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("MANNINGSN", ApField.ApFieldMustExist.ApFYes)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("WETPERIFT", ApField.ApFieldMustExist.ApFYes)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("CSAREAFT2", ApField.ApFieldMustExist.ApFYes)
            pApFields.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue2)

            ' The raster inputs carry no field requirements; only their tag and value are
            ' registered.
            pApLayer = pApLayers.Create("TR55Zone", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue3)
            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue4)
            pApLayer = pApLayers.Create("Slopefpf", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue5)
            pApLayer = pApLayers.Create("Rain2YrInch", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue6)

            pApLayer = pApLayers.Create("ManNGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue7)
            pApLayer = pApLayers.Create("SurfaceGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue8)

            ' The travel-time grid is created with False, like the longest flow path below; the
            ' tag TtGrid must match the lookups after the computations.
            pApLayer = pApLayers.Create("TtGrid", False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue13)

            pApLayer = pApLayers.Create("LongestFlowPath", False)
            pApFields = pApLayer.Fields
            ' These three fields match the ones UpdateParameters declares for this layer.
            pField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pField, pField.TagName)
            pField = pApFields.Create("TC", ApField.ApFieldMustExist.ApFEqual)
            pApFields.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayerInput.Add(pApLayer.TagName, pGPValue14)

            ' The spatial reference comes from the drainage-area value; if that value is not an
            ' IDEGeoDataset the cast throws and the Catch reports it.
            pSpatialReference = CType(pGPValue, IDEGeoDataset).SpatialReference

            Dim theSpatialRefString As String = ""
            Dim pApInputLayers As ApLayers
            ' Resolves every tagged description against its GP value and the configuration, and
            ' returns the layer set that the three computations share.
            pApInputLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pApLayerInput, strError, pSpatialReference, theSpatialRefString)
            If strError <> "" Then
                message.AddError(2, strError)
                Return
            End If

            '
            ' Calculation time of concentration and overland flow length
            '
            ArcHydroOp.ComputeTimeofConcentration(pApInputLayers, ApConfig.ProgDebugLevel, trackcancel, message, strError)
            ' The first step must finish cleanly because the next step opens the TtGrid dataset it
            ' is expected to produce.
            If strError <> "" Then
                message.AddError(2, strError)
                Return
            End If

            ' Opens the travel-time output by its resolved path and creates the default raster
            ' that the longest-flow-path step receives.
            pApLayer = pApInputLayers.GetApLayerByTagName("TtGrid")
            pRasDataset = m_gpUtilities.OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
            pRasInput = pRasDataset.CreateDefaultRaster
            '
            ' Calculation longest flowpath
            '
            ArcHydroOp.ComputeLongestFlowpath(pApInputLayers, ApConfig.ProgDebugLevel, trackcancel, message, strError, pRasInput)
            ' The longest flow path is computed from the travel-time raster just opened; an error
            ' stops the run before the Tc step.
            If strError <> "" Then
                message.AddError(2, strError)
                Return
            End If

            ' Third step; it takes no raster argument and works from the resolved layer set alone.
            ArcHydroOp.ComputeTcFromTravelTimeRaster(pApInputLayers, ApConfig.ProgDebugLevel, trackcancel, message, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Return
            End If

            '
            ' Allow running gp w/o add to map
            '
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap = True Then
                    ' An output is only displayed if the user supplied a value for it.
                    If Not pGPValue13.IsEmpty Then
                        pApLayer = pApInputLayers.GetApLayerByTagName("TtGrid")
                        ' The value is rebuilt from the resolved layer's data path, which may
                        ' differ from the text the user entered, then packed back and added under
                        ' the layer's configured name.
                        pGPValue13 = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(pGPValue13, pGpParam13)
                        m_gpUtilities.AddToMap(pGPValue13, pApLayer.Name)
                        ' Symbology from the configuration is applied after the layer is added.
                        ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                        ' Writes the resolved path back as the parameter's text.
                        pGpParam13.Value.SetAsText(pApLayer.FullDataPathFC)
                    End If

                    If Not pGPValue14.IsEmpty Then
                        pApLayer = pApInputLayers.GetApLayerByTagName("LongestFlowPath")
                        ' Same sequence as the travel-time raster, but as a feature layer.
                        pGPValue14 = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(pGPValue14, pGpParam14)
                        m_gpUtilities.AddToMap(pGPValue14, pApLayer.Name)
                        ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                        pGpParam14.Value.SetAsText(pApLayer.FullDataPathFC)
                    End If
                End If
            End If

            ' Leaves before the Catch; the Finally block still runs.
            Exit Sub
        Catch ex As Exception
            ' Logs and reports the full exception text, stack included, as an error message.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit, including the early Returns; a variable still Nothing, for
            ' example the raster when the first computation failed, is skipped.
            If Not pSpatialReference Is Nothing Then Marshal.ReleaseComObject(pSpatialReference) : pSpatialReference = Nothing
            If Not pRasInput Is Nothing Then Marshal.ReleaseComObject(pRasInput) : pRasInput = Nothing
            If Not pRasDataset Is Nothing Then Marshal.ReleaseComObject(pRasDataset) : pRasDataset = Nothing
        End Try
    End Sub

#End Region

End Class
