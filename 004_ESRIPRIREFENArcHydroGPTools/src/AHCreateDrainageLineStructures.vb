' Implements an Arc Hydro geoprocessing tool. It takes a raw DEM and a stream feature class,
' writes stream flow direction and stream link rasters and a drainage line feature class, and
' publishes a derived flow split table. The framework first asks ParameterInfo for the parameter
' list. Validate then runs UpdateParameters, internal validation and UpdateMessages, and Execute
' does the work. All three read slots through the m_*Index fields that ParameterInfo assigns, and
' they share config state (m_apProgMgr, m_configNodeName, m_ahProjName) loaded from
' ArcHydroTools.xml. Execute checks the Spatial Analyst license, resolves every layer into an
' ApLayers collection and reads tuning values from config. It calls
' ApHydro.ArcHydroOp.CreateDrainageLineStructures, then packs and maps the outputs.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst


''' <summary>
''' The public members below carry the Implements clauses for IGPFunction2, so they are the ones the
''' geoprocessing framework calls. The private IGPFunction2_* members further down are not bound to
''' the interface.
''' </summary>
Public Class AHCreateDrainageLineStructures
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Class Constant"
    Public Const ClassId As String = "db1dce76-24cb-4855-9a2d-63f1a3e6ccd1"
    Public Const InterfaceId As String = "9c6d82b3-ec76-447a-a532-c05a0796a9d8"
    Public Const EventsId As String = "080d8796-5f99-4aae-8651-1c4e2af2d33f"
#End Region

#Region "Class Variable Definitions"

    ''' <summary>
    ''' Returned as-is by MetadataFile. It is a bare file name, not a path.
    ''' </summary>
    Private m_metaDataFile As String = "CreateDrainageLineStructures_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed with CInt in HelpContext. The value fits in an Integer, so the
    ''' conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60030034
    ''' <summary>
    ''' Created with the instance. ParameterInfo recreates it if it is ever Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Set from ParameterInfo on the first Validate, then replaced by the live paramvalues in
    ''' UpdateParameters. Execute validates against it, so Execute expects Validate to have run at
    ''' least once before.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Read only for its AddOutputsToMap flag when Execute publishes outputs.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml. It is set only when no map-hosted program manager is found.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the active map. It is set only when a map-hosted manager exists;
    ''' otherwise it keeps whatever value it already had.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Config node name. It is returned by LoadXml, or passed to GetProgMgrInMap, which may fill it
    ''' when a map-hosted manager is found.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Parameter positions. Each one is written in ParameterInfo at the moment its parameter is
    ''' added, and every other method indexes paramvalues with them.
    ''' </summary>
    Private m_DrainageLineIndex As Integer
    Private m_clearRightAngleIndex As Integer
    Private m_useRasterExtentIndex As Integer
    ''' <summary>
    ''' UpdateParameters touches the edit point and river point slots only when these indexes differ
    ''' from m_rawDEMIndex.
    ''' </summary>
    Private m_editPointIndex As Integer
    Private m_riverPointIndex As Integer

    Private m_rawDEMIndex As Integer
    Private m_streamIndex As Integer
    Private m_strfdrIndex As Integer
    Private m_strLinkIndex As Integer
    Private m_divFlagFieldIndex As Integer

    ''' <summary>
    ''' Slot 8, the derived table whose value UpdateParameters computes and Execute publishes.
    ''' </summary>
    Private m_outLineFlowSplitTableIndex As Integer


    ''' <summary>
    ''' Starts at -9999. While nonzero, ParameterInfo builds placeholder layers and caches the
    ''' array. The first UpdateParameters call sets it to 0, and from then on each ParameterInfo
    ''' call rebuilds the parameters from the project config.
    ''' </summary>
    Private m_iInitTool As Int32 = -9999
    ''' <summary>
    ''' Parameter array cached while m_iInitTool is nonzero, so repeated ParameterInfo calls before
    ''' initialisation return the same object.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

#Region "Class Properties"
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CreateDrainageLineStructures"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Create Drainage Line Structures"
        End Get
    End Property


    ''' <summary>
    ''' Builds nine parameters in a fixed order. The Add order must match the index assignments,
    ''' because Validate, UpdateParameters and Execute read paramvalues only through those indexes.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Once initialised, the program manager and project name are looked up again on
                ' every call, so changes to the map or the config are picked up.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                    ' In the event of trying to run the function from outside ArcCatalog or ArcMap
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    ' No manager is hosted in the current map, so config is loaded straight from
                    ' ArcHydroTools.xml in the application folder.
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' Inside a map, the project name comes from the active map's element name
                        ' and is used to find project-specific layer settings.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                Else
                    ' Before initialisation the first built array is reused instead of being
                    ' rebuilt.
                    If Not m_parametersInit Is Nothing Then Return m_parametersInit
                End If

                Dim parameterArray As IArray
                parameterArray = New Array

                ' pGPParam holds input and optional parameters and pGPParam2 holds outputs. Both
                ' are only reassigned holders, because each parameter object is added to the array
                ' before the variable is reused.
                Dim pGPParam As IGPParameterEdit3 = New GPParameter
                Dim pGPParam2 As IGPParameterEdit3 = New GPParameter
                Dim pSubParam As IGPDataType

                'Input_Raw_DEM_Raster  (0)
                'GetGPParameter setups out a input/output GP parameter from the configuration and project variables
                Dim pApLayer As ApLayer
                ' Input parameters pass an empty string as the first argument of
                ' GetGPParameterFromApLayer, while output parameters pass this msg value as filled
                ' by GetApLayer.
                Dim msg As String
                'Input Raw DEM
                If m_iInitTool = 0 Then
                    ' After initialisation the layer definition for tag RawDEM comes from the
                    ' project config.
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                Else
                    ' Before initialisation only the tag and layer type are set, so the dialog can
                    ' be described without reading any config.
                    pApLayer = New ApLayer
                    pApLayer.TagName = "RawDEM"
                    pApLayer.LayerType = ApLayer.ApLayerType.ALTRasterFileWorkspace
                End If

                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Raw_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(pGPParam)
                ' Written right after the Add, so the index equals the position in parameterArray.
                m_rawDEMIndex = 0

                'Input_Stream_Feature_Class 
                'Input Stream
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "Stream"
                    pApLayer.LayerType = ApLayer.ApLayerType.ALTFeatureClass
                End If
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Stream_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(pGPParam)
                m_streamIndex = 1
                'Output_Stream_Flow_Direction_Raster
                'Output stream flow direction 
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamFlowDir", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "StreamFlowDir"
                    pApLayer.LayerType = ApLayer.ApLayerType.ALTRasterFileWorkspace
                End If

                ' This is an output, so it is created with direction Output and its location is
                ' later aligned to the DEM in UpdateParameters.
                pGPParam2 = ApConfigGP.GetGPParameterFromApLayer(msg, pApLayer, "Output_Stream_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(pGPParam2)
                m_strfdrIndex = 2
                'Output_Stream_Link_Raster
                'Output stream link raster
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "StreamLink"
                    pApLayer.LayerType = ApLayer.ApLayerType.ALTRasterFileWorkspace
                End If
                pGPParam2 = ApConfigGP.GetGPParameterFromApLayer(msg, pApLayer, "Output_Stream_Link_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(pGPParam2)
                m_strLinkIndex = 3

                'Output_Drainage_Line_Feature_Class
                'output drainage line with all the new fields
                'Output segmented line features
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainageLine"
                    pApLayer.LayerType = ApLayer.ApLayerType.ALTFeatureClass
                End If
                pGPParam2 = ApConfigGP.GetGPParameterFromApLayer(msg, pApLayer, "Output_Drainage_Line_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(pGPParam2)
                m_DrainageLineIndex = 4

                'Clear_Right_Angles  (5)
                pGPParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("ClearRightAngle_YES", "ClearRightAngle_NO"), False, _
                                                                 "Clear_Right_Angles", "Clear Right Angles", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(pGPParam)
                m_clearRightAngleIndex = 5

                'Use_Raster_extent  (6)
                pGPParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("UseRasterExtent_YES", "UseRasterExtent_NO"), False, _
                                                                 "Use_Raster_extent", "Use Raster Extent", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(pGPParam)
                m_useRasterExtentIndex = 6

                'Input_Divergence_Flag_Field (7)
                pGPParam = New GPParameter
                ' Optional numeric field parameter. The dependency on Input_Stream_Feature_Class
                ' fills its field list from the stream layer, so this string must match the stream
                ' parameter's name exactly.
                pGPParam = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", _
                                                                 "Input_Divergence_Flag_Field", "Input Divergence Flag Field", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeOptional)
                pGPParam.AddDependency("Input_Stream_Feature_Class")
                parameterArray.Add(pGPParam)
                m_divFlagFieldIndex = 7


                'Output Line&Flow Split Table (8) 
                pGPParam = New GPParameter
                ' Derived output: the user never enters it. UpdateParameters derives its path from
                ' the drainage line output, and Execute writes the final value.
                pGPParam.Name = "Output_Drainage_Line_Flow_Split_Table"
                pGPParam.DisplayName = "Output Drainage Line Flow Split Table"
                pGPParam.DataType = New GPTableViewType
                pGPParam.Value = New GPTableView
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                parameterArray.Add(pGPParam)
                m_outLineFlowSplitTableIndex = 8

                ' Only pre-initialisation arrays are cached. After m_iInitTool becomes 0 each call
                ' returns a fresh array.
                If Not m_iInitTool = 0 Then m_parametersInit = parameterArray

                Return parameterArray

            Catch ex As Exception
                ' On an exception the error is logged and the property returns Nothing, so a
                ' caller such as Validate gets no parameter list.
                Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally

                ' Runs on success and on failure alike, so the COM objects created while building
                ' parameters are finalised before control returns to the framework.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


#End Region

#Region "Class Methods"
    ''' <summary>
    ''' The order matters. Parameters are fetched lazily, UpdateParameters may rewrite values and
    ''' replace m_parameters, internal validation then checks them, and UpdateMessages finally edits
    ''' the resulting messages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' Internal validation
            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                updateValues, True, envMgr)

            ' Customerized validation
            ' To change or remove any error and warning or to add additional error 
            ' and warning to the gpMessage created in internal validation, you 
            ' need to modify updateMessage function.
            UpdateMessages(paramvalues, envMgr, gpMessages)
            ' If an exception occurs, it is logged and Validate returns it as an error message.
            Validate = gpMessages
        Catch ex As Exception
            ' Any failure is logged and turned into a single error message with code 2, so the
            ' framework still gets a message set.
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Runs in stages: license check, validation with config-based repair of the two inputs, layer
    ''' resolution, reading config values, the main operation, and publishing the outputs. Each
    ''' failing stage adds an error with code 2 and returns early.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim ErrMsg As String

        Try

            'check spatial analyst license
            Call RasterHelper.CheckSpatialAnalystLicense(ErrMsg)
            ' A non-empty ErrMsg from the license check aborts the run before any parameter is
            ' read.
            If ErrMsg <> "" Then
                message.AddError(2, ErrMsg)
                Exit Sub
            End If

            ' Validates without updating values. The messages are indexed by parameter slot, which
            ' the checks below rely on.
            Dim gpMessagesValidate As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                                                False, False, envMgr)
            Dim bValidated As Boolean
            ' At this point bValidated means "validate again". It is set when any message has
            ' error severity, and the repair blocks below set it as well.
            If gpMessagesValidate.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bValidated = True

            'OK, lets get our data source right

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim pGPParam As IGPParameter
            Dim pApLayer As ApLayer
            Dim msg As String
            ' A raw DEM slot in error is refilled from the configured RawDEM layer and packed back
            ' into paramvalues, so a tool saved with stale data paths can still run.
            If gpMessagesValidate.GetMessage(m_rawDEMIndex).IsError Then
                'your file was not found, lets see what happens when we do getApLayer
                'This function upgrades old gp tools by adding information to them
                'a little dangerous
                Dim pGPVal As IGPValue
                pGPParam = paramvalues.Element(m_rawDEMIndex)
                m_gpUtilities.UnpackGPValue(pGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                pGPVal = ApConfigGP.GPValueFromApLayer(msg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPVal, pGPParam)
                'If you didn't get an error on the raw DEM, you probably won't get errors on the other data sources either
                bValidated = True
            End If

            ' The same repair for the stream slot, using the configured Stream layer.
            If gpMessagesValidate.GetMessage(Me.m_streamIndex).IsError Then
                'your file was not found, lets see what happens when we do getApLayer
                'This function upgrades old gp tools by adding information to them
                'a little dangerous
                Dim pGPVal As IGPValue
                pGPParam = paramvalues.Element(Me.m_streamIndex)
                m_gpUtilities.UnpackGPValue(pGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", msg, True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing)
                pGPVal = ApConfigGP.GPValueFromApLayer(msg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPVal, pGPParam)
                'If you didn't get an error on the raw DEM, you probably won't get errors on the other data sources either
                bValidated = True
            End If

            ' Validation reruns only when something was flagged. Otherwise the first message set
            ' is reused.
            If bValidated Then gpMessagesValidate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            'initialize the error variable to 0 
            bValidated = False

            'now the raw DEM parameter gets a value
            If gpMessagesValidate.GetMessage(m_rawDEMIndex).IsError Then
                ' Both input errors are reported before the early exit, so the user sees every
                ' failing input at once.
                message.AddError(2, "Input_Raw_DEM_Raster raster not defined properly.")
                bValidated = True
            End If

            If gpMessagesValidate.GetMessage(Me.m_streamIndex).IsError Then
                message.AddError(2, "Input_Stream_Feature_Class not defined properly.")
                bValidated = True
            End If

            If bValidated Then
                Exit Sub
            End If

            ' Get the tools parameters
            '------------------------

            pGPParam = paramvalues.Element(Me.m_rawDEMIndex)
            ' Every value is unpacked through its index from ParameterInfo. Optional slots may be
            ' empty and are checked again where they are used.
            Dim pDEMVal As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            Dim pStreamVal As IGPValue
            Dim pGPParam_Stream As IGPParameter
            pGPParam_Stream = paramvalues.Element(Me.m_streamIndex)
            pStreamVal = m_gpUtilities.UnpackGPValue(pGPParam_Stream)


            Dim pDivFlgFieldVal As IGPValue
            Dim pGPParam_divFlgField As IGPParameter
            pGPParam_divFlgField = paramvalues.Element(Me.m_divFlagFieldIndex)
            pDivFlgFieldVal = m_gpUtilities.UnpackGPValue(pGPParam_divFlgField)


            Dim pStrFdrVal As IGPValue
            Dim pGPParam_StrFdr As IGPParameter
            pGPParam_StrFdr = paramvalues.Element(Me.m_strfdrIndex)
            pStrFdrVal = m_gpUtilities.UnpackGPValue(pGPParam_StrFdr)

            Dim pStrLinkVal As IGPValue
            Dim pGPParam_StrLink As IGPParameter
            pGPParam_StrLink = paramvalues.Element(Me.m_strLinkIndex)
            pStrLinkVal = m_gpUtilities.UnpackGPValue(pGPParam_StrLink)

            Dim pDrainageLinesFeatClassVal As IGPValue
            Dim pGPParam_DrainageLine As IGPParameter
            pGPParam_DrainageLine = paramvalues.Element(Me.m_DrainageLineIndex)
            pDrainageLinesFeatClassVal = m_gpUtilities.UnpackGPValue(pGPParam_DrainageLine)

            ' add a table view for line and flow split table
            Dim pDrainageLinesFlowSplitTableViewVal As IGPValue
            Dim pGPParam_DrainageLine_FlowSplitTable As IGPParameter
            pGPParam_DrainageLine_FlowSplitTable = paramvalues.Element(Me.m_outLineFlowSplitTableIndex)
            pDrainageLinesFlowSplitTableViewVal = m_gpUtilities.UnpackGPValue(pGPParam_DrainageLine_FlowSplitTable)

            Dim pGPVal_Stream As IGPValue = pStreamVal
            Dim pFeatCls As IFeatureClass 'Route Arc Targets (feature layer input)
            Dim pFeatLayer As IFeatureLayer
            Dim qFilter As IQueryFilter
            'Translate input GPValue into a more workabale form of a gx object
            'In AH 1.2.1 all input Featurelayers have the possibility of a SQL definition query
            'The function below converts the GP value into a gx layer with an associated query filter
            m_gpUtilities.DecodeFeatureLayer(pGPVal_Stream, pFeatCls, qFilter)

            'check projection
            Dim pLayers As ApLayers
            Dim pField As ApField
            ' Keyed by tag name, in parallel with pLayers. GetApLayersByGPValueCollection pairs
            ' each layer definition with the GP value stored under the same tag.
            Dim pGPValLayers As Hashtable = New Hashtable
            pLayers = New ApLayers

            'build the new function I just designed package
            'clean out unwanted fields
            pApLayer = pLayers.Create("DrainageLine", False, ApLayer.ApLayerType.ALTFeatureClass, ApLayer.ApLayerCreation.ALCCreate)
            With pApLayer.Fields

                pField = .Create("HYDROID", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

                pField = .Create("GRIDID", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

                pField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

                pField = .Create("FROMNODE", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

                pField = .Create("TONODE", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

                pField = .Create("FEATUREID", ApField.ApFieldMustExist.AFMERequired)
                .Add(pField, pField.TagName)

            End With
            pLayers.Add(pApLayer, pApLayer.TagName)
            pGPValLayers.Add(pApLayer.TagName, pDrainageLinesFeatClassVal)

            'don't strictly need this one - just wanted to check everything is OK
            pApLayer = pLayers.Create("RawDEM", True)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pGPValLayers.Add(pApLayer.TagName, pDEMVal)

            'make fields for the one I know is not there
            pApLayer = pLayers.Create("Stream", True)
            pLayers.Add(pApLayer, pApLayer.TagName)
            With pApLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.AFMEOptional)
                .Add(pField, pField.TagName)
            End With
            pGPValLayers.Add(pApLayer.TagName, pStreamVal)

            ' Both output rasters are declared as raster file workspace layers to create, and
            ' their GP values supply the target locations.
            pApLayer = pLayers.Create("StreamFlowDir", False, ApLayer.ApLayerType.ALTRasterFileWorkspace, ApLayer.ApLayerCreation.ALCCreate)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pGPValLayers.Add(pApLayer.TagName, pStrFdrVal)

            pApLayer = pLayers.Create("StreamLink", False, ApLayer.ApLayerType.ALTRasterFileWorkspace, ApLayer.ApLayerCreation.ALCCreate)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pGPValLayers.Add(pApLayer.TagName, pStrLinkVal)

            'will use lDC as a spatial reference
            Dim pSpRfc As ESRI.ArcGIS.Geometry.ISpatialReference
            ' The DEM's spatial reference is used when the layers are resolved. A DEM value that
            ' cannot be cast to IDEGeoDataset raises an exception, which the final Catch reports
            ' as an error.
            pSpRfc = CType(pDEMVal, IDEGeoDataset).SpatialReference

            'how can I get rid of the extra parameters here?
            Dim pApLayers As ApLayers
            ' Resolves every tagged layer against the project config and its GP value. Any error
            ' text stops the run.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, pGPValLayers, ErrMsg, pSpRfc, "", False)
            If ErrMsg <> "" Then
                message.AddError(2, ErrMsg)
                Exit Sub
            End If

            If ErrMsg <> "" Then
                message.AddError(2, ErrMsg)
                Exit Sub
            End If

            ' Get Stream Layer 
            pFeatCls = CType(pApLayers.GetApLayerByTagName("Stream").pLayer, IFeatureLayer).FeatureClass

            '****************Assign Parameters****************************
            'Get StepSize from config file
            Dim sStepSize As String
            ' An empty or non-numeric StepSize becomes 0.5. The string is then normalised for the
            ' regional decimal separator before CDbl; for example, "" becomes 0.5, which is then
            ' parsed to a Double.
            sStepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "CreateDrainageLineStructures", "StepSize", "", "")
            sStepSize = IIf(sStepSize = "", 0.5, sStepSize)
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 0.5)
            sStepSize = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sStepSize)
            message.AddMessage("Stepsize: " & sStepSize & " " & CDbl(sStepSize))

            Dim startElev As String
            ' Read from the AssignStreamSlope section of the config, not this tool's own section.
            ' Empty or non-numeric values become 10000, and unlike StepSize no separator
            ' normalisation is done before CDbl.
            startElev = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "", "")
            startElev = IIf(startElev = "", 10000, startElev)
            startElev = IIf(IsNumeric(startElev), startElev, 10000)
            message.AddMessage("Start Elevation: " & startElev)

            '*************************************************************************
            'check the output grid names for existence
            If m_gpUtilities.Exists(pStrFdrVal) Then
                m_gpUtilities.Delete(pStrFdrVal)
            End If

            '*************************************************************************
            ' Execte main tool functions 
            '*************************************************************************
            ApConfigBasic.ProgDebugLevel = m_apProgMgr.GetProgDebug(m_configNodeName, "")
            Dim blnClearRightAngle As Boolean
            Dim pGPparam_ClearRightAngle As IGPParameter
            Dim pGPVal_ClearRightAngle As IGPValue
            pGPparam_ClearRightAngle = paramvalues.Element(m_clearRightAngleIndex)
            pGPVal_ClearRightAngle = m_gpUtilities.UnpackGPValue(pGPparam_ClearRightAngle)
            ' An empty value means False, and only the exact lowercase text "true" means True,
            ' because the comparison is case-sensitive.
            If pGPVal_ClearRightAngle.IsEmpty = True Then
                blnClearRightAngle = False
            Else
                If pGPVal_ClearRightAngle.GetAsText = "true" Then
                    blnClearRightAngle = True
                Else
                    blnClearRightAngle = False
                End If
            End If


            Dim bUseRasterExtent As Boolean
            Dim pGPparam_UseRasterExtent As IGPParameter
            Dim pGPVal_UseRasterExtent As IGPValue
            pGPparam_UseRasterExtent = paramvalues.Element(m_useRasterExtentIndex)
            pGPVal_UseRasterExtent = m_gpUtilities.UnpackGPValue(pGPparam_UseRasterExtent)
            ' Parsed with the same rule as Clear Right Angles: empty means False, and only "true"
            ' means True.
            If pGPVal_UseRasterExtent.IsEmpty = True Then
                bUseRasterExtent = False
            Else
                If pGPVal_UseRasterExtent.GetAsText = "true" Then
                    bUseRasterExtent = True
                Else
                    bUseRasterExtent = False
                End If
            End If

            ' TryParse always overwrites its out argument, so the starting values here never reach
            ' the call. Traced: ProcessingThreshold "abc" gives 15001, "-5" gives 15000, and "0"
            ' stays 0.
            Dim lProcessThreshold As Integer = 15002
            Dim dShortStreamThresHold As Double = 2.90
            Dim sValue As String
            sValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "CreateDrainageLineStructures", "ProcessingThreshold", "", "")
            If Not Integer.TryParse(sValue, lProcessThreshold) Then
                lProcessThreshold = 15001
            End If
            If lProcessThreshold < 0 Then
                lProcessThreshold = 15000
            End If

            sValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "CreateDrainageLineStructures", "nCells4ShortLine", "", "")
            ' nCells4ShortLine follows the same pattern. Unparsable text gives 2.85, and zero or
            ' negative gives 2.88; for example, "0" parses to 0.0 and becomes 2.88.
            If Not Double.TryParse(sValue, dShortStreamThresHold) Then
                dShortStreamThresHold = 2.85
            End If
            If dShortStreamThresHold <= 0.0 Then
                dShortStreamThresHold = 2.88
            End If

            ' StructTypes is split on commas with no trimming, so "a, b" yields "a" and " b". An
            ' empty setting passes Nothing rather than an empty list.
            sValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "CreateDrainageLineStructures", "StructTypes", "", "")
            Dim slStructTypes As List(Of String)
            If sValue <> "" Then
                slStructTypes = New List(Of String)
                Dim sStructs As String() = sValue.Split(",".ToCharArray())
                ' The loop reuses sValue as its control variable. After this point it holds the
                ' last split item, not the config text.
                For Each sValue In sStructs
                    slStructTypes.Add(sValue)
                Next
            Else
                slStructTypes = Nothing
            End If


            Dim sFlowSplitTableName As String
            ' Passed to the main operation. Whatever text it holds afterwards is published as the
            ' flow split table output.
            sFlowSplitTableName = "" 'default empty string.

            Dim pDivFlgField As String
            pDivFlgField = ""
            ' An unset divergence field is passed as an empty string rather than Nothing.
            If pDivFlgFieldVal.GetAsText <> "" Then
                pDivFlgField = pDivFlgFieldVal.GetAsText
            End If
            ' The main operation works entirely on the resolved pApLayers plus the values read
            ' above. Any ErrMsg it returns stops the run before the outputs are published.
            ApHydro.ArcHydroOp.CreateDrainageLineStructures(pApLayers, pStreamVal.GetAsText, _
                                                           CDbl(sStepSize), CDbl(startElev), blnClearRightAngle _
                                                           , trackcancel, message, ErrMsg, ApConfig.AppDebugLevel, lProcessThreshold, dShortStreamThresHold, bUseRasterExtent, slStructTypes, _
                                                           sFlowSplitTableName, pDivFlgField)
            If ErrMsg <> "" Then
                message.AddError(2, ErrMsg)
                Exit Sub
            End If

            ' Outputs are published only when the framework allows adding to the map. Each
            ' output's value is rebuilt from its resolved layer path and packed back into its
            ' slot.
            If m_gpUtilities.CanAddToMap() Then
                ' Stream Flow Direction Raster Layer
                pApLayer = pApLayers.GetApLayerByTagName("StreamFlowDir")
                pStrFdrVal = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                    New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pStrFdrVal, pGPParam_StrFdr)
                If m_geoProcessor.AddOutputsToMap Then
                    ' Adding to the map and applying symbology depend on the geoprocessor's
                    ' AddOutputsToMap setting, but the parameter text is set either way.
                    m_gpUtilities.AddToMap(pStrFdrVal, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                pGPParam_StrFdr.Value.SetAsText(pApLayer.FullDataPathFC)


                ' Drainage Lines Layer
                pApLayer = pApLayers.GetApLayerByTagName("DrainageLine")
                pDrainageLinesFeatClassVal = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                    New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pDrainageLinesFeatClassVal, pGPParam_DrainageLine)
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pDrainageLinesFeatClassVal, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                pGPParam_DrainageLine.Value.SetAsText(pApLayer.FullDataPathFC)

                ' add a table view for line and flow split table

                If m_gpUtilities.CanAddToMap() Then

                    If m_geoProcessor.AddOutputsToMap Then
                        ' The table is mapped under the drainage line layer name plus "_FS", the
                        ' same suffix UpdateParameters uses for its default path.
                        pDrainageLinesFlowSplitTableViewVal = m_gpUtilities.CreateParameterValue(sFlowSplitTableName, _
                            New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(pDrainageLinesFlowSplitTableViewVal, pGPParam_DrainageLine_FlowSplitTable)
                        If m_geoProcessor.AddOutputsToMap Then
                            m_gpUtilities.AddToMap(pDrainageLinesFlowSplitTableViewVal, pApLayer.Name & "_FS", False, Nothing)
                        End If

                    End If
                End If
                ' Set whether or not the table was added to the map, so the derived parameter
                ' always carries the name the operation left in sFlowSplitTableName.
                pGPParam_DrainageLine_FlowSplitTable.Value.SetAsText(sFlowSplitTableName)


                'Stream link
                pApLayer = pApLayers.GetApLayerByTagName("StreamLink")
                pStrLinkVal = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                    New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pStrLinkVal, pGPParam_StrLink)
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pStrLinkVal, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                pGPParam_StrLink.Value.SetAsText(pApLayer.FullDataPathFC)

            End If


        Catch ex As Exception
            ' Unlike the other methods, Execute reports exceptions as an error message with the
            ' full exception text instead of logging them.
            message.AddError(2, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Creates a 200 by 100, one-band, unsigned-byte GRID with origin (0,0), cell size 1 and an
    ''' unknown coordinate system. Each pixel is set to (x*y) mod 255; for example, x=20 and y=15
    ''' give 300 mod 255 = 45, so values range from 0 to 254. Any failure returns Nothing.
    ''' </summary>
    Function createFileRasterDataset(ByVal directoryName As String, ByVal fileName As String) As IRasterDataset
        Try
            Dim pRasterDataset As IRasterDataset = Nothing
            Dim pOrigin As IPoint = New Point()
            pOrigin.PutCoords(0, 0)
            pRasterDataset = createRasterWorkspace(directoryName).CreateRasterDataset(fileName, "GRID", pOrigin, 200, 100, 1, 1, 1, rstPixelType.PT_UCHAR, New UnknownCoordinateSystem(), True)

            Dim pRawPixels As IRawPixels = Nothing
            Dim pPixelBlock As IPixelBlock3 = Nothing
            Dim pBlockTLC As IPnt = Nothing
            Dim pBlockSize As IPnt = Nothing
            Dim pX As Integer
            Dim pY As Integer
            Dim pData As System.Array
            Dim pRasterProps As IRasterProps
            Dim pCacheData As Object
            Dim pRasterBandColl As IRasterBandCollection

            pRasterBandColl = pRasterDataset

            pRawPixels = pRasterBandColl.Item(0)
            pRasterProps = pRawPixels
            pBlockTLC = New Pnt
            pBlockTLC.SetCoords(0, 0)
            pBlockSize = New Pnt
            pBlockSize.SetCoords(pRasterProps.Width, pRasterProps.Height)
            ' One pixel block covers the whole raster, so a single read and a single write fill
            ' every cell.
            pPixelBlock = pRawPixels.CreatePixelBlock(pBlockSize)
            pRawPixels.Read(pBlockTLC, pPixelBlock)

            pData = pPixelBlock.PixelData(0)
            For pX = 0 To pRasterProps.Width - 1 Step 1
                For pY = 0 To pRasterProps.Height - 1 Step 1
                    pData.SetValue(Convert.ToByte((pX * pY) Mod 255), pX, pY)
                Next
            Next

            pPixelBlock.PixelData(0) = pData
            ' The raster cache is acquired before the write and returned after it, bracketing the
            ' block write.
            pCacheData = pRawPixels.AcquireCache()
            pRawPixels.Write(pBlockTLC, pPixelBlock)
            pRawPixels.ReturnCache(pCacheData)
            Dim pRasBand1 As IRasterBand

            pRasBand1 = pRasterBandColl.Item(0)
            ' Statistics are computed first, and then the attribute table is built from the
            ' written values.
            pRasBand1.ComputeStatsAndHist()

            Dim pRasterDatasetEdit As IRasterDatasetEdit2

            pRasterDatasetEdit = pRasBand1.RasterDataset
            pRasterDatasetEdit.BuildAttributeTable()
            Return pRasterDataset
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a directory as a raster workspace. The result is converted to IRasterWorkspace2
    ''' implicitly, so a factory result without that interface would raise an exception.
    ''' </summary>
    Function createRasterWorkspace(ByVal pathName As String) As IRasterWorkspace2
        Dim workspaceFact As IWorkspaceFactory = New RasterWorkspaceFactory()
        Return workspaceFact.OpenFromFile(pathName, 0)
    End Function

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            '//The fullname format for all user installed geoprocessing
            '//is <path.namespace.toolname>
            Dim pNameFact As IGPFunctionFactory = New AHGPFunctionFactory
            ' The name passed here must match the tool name returned by Name for the factory to
            ' resolve this function.
            FullName = pNameFact.GetFunctionName("CreateDrainageLineStructures")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returns Nothing, so the framework uses its default rendering for every output.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        '//use to set the context ID for custom help
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        'use to define a custom CHM
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        '//The IsLicensed function denotes whether or not the current tool can be used based on 
        '//the users product and extension licensing.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        '// Provide path to file.
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        '//use to control ArcCatalog dialog
        Get
            ' Nothing leaves the framework's default tool dialog in place.
            Return Nothing
        End Get
    End Property

#End Region

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Private Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute1(paramvalues, TrackCancel, envMgr, message)
    End Sub
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Private Function IGPFunction2_GetRenderer(ByVal pParam As IGPParameter) As Object
        Return GetRenderer1(pParam)
    End Function
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        GetRenderer1 = Nothing
    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Private Function IGPFunction2_IsLicensed() As Boolean
        Return IsLicensed1()
    End Function
    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
        Get
        End Get
    End Property

    ' fields and other parameters that do not exist yet as parameters values are 
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            'Custom Validation for divergence flag field only check fields exist after stream or div grid parameter is valid
            Dim pGPMessage As IGPMessage
            pGPMessage = Messages.GetMessage(m_divFlagFieldIndex)
            If pGPMessage.IsError Then
                'this is a field
                If pGPMessage.ErrorCode = 840 Then 'field does not exist
                    Dim pParameter As IGPParameter = paramvalues.Element(m_divFlagFieldIndex)

                    Dim pDivFieldVal As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)
                    If pDivFieldVal.IsEmpty Then
                        Messages.ReplaceMessage(m_divFlagFieldIndex, "")
                    Else
                        If pDivFieldVal.GetAsText = "" Then
                            Messages.ReplaceMessage(m_divFlagFieldIndex, "")
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            ' Exceptions are logged, and the messages stay as internal validation produced them.
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' On first use it switches the tool to config-driven parameters and copies defaults into empty
    ''' slots. It then makes m_parameters the live array and, once a DEM is set, aligns every output
    ''' to the DEM and derives the flow split table path.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'Explores the parameter dependencies and populates accordingly
            'This should prevent requests on the workspace window
            Dim pGPParam As IGPParameter
            Dim pGPVal As IGPValue

            ' m_iInitTool is cleared before ParameterInfo is called, so the array returned is
            ' built from the project config and not from the placeholders.
            If Not m_iInitTool = 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then

                    For i = 0 To m_parameters.Count - 1
                        Dim pGPParam3 As IGPParameter3
                        pGPParam3 = paramvalues.Element(i)
                        Dim pGPValue3 As IGPValue
                        pGPValue3 = m_gpUtilities.UnpackGPValue(pGPParam3)
                        ' Copying stops at the first slot that already has text, so later slots
                        ' keep their current values. If slot 0 is filled, nothing is copied at
                        ' all.
                        If pGPValue3.GetAsText <> "" Then Exit For ' Getting out there is a default value in paramvalues

                        pGPParam = m_parameters.Element(i)
                        pGPVal = m_gpUtilities.UnpackGPValue(pGPParam)
                        pGPValue3.SetAsText(pGPVal.GetAsText)
                        m_gpUtilities.PackGPValue(pGPValue3, pGPParam3)
                    Next

                End If
            End If


            ' From now on Validate and Execute validate against the live values rather than the
            ' definition array.
            m_parameters = paramvalues
            Dim pGPParamDEM As IGPParameter
            Dim pGPValDEM As IGPValue
            pGPParamDEM = paramvalues.Element(m_rawDEMIndex)
            pGPValDEM = m_gpUtilities.UnpackGPValue(pGPParamDEM)

            ' Everything below needs a DEM value, because each output's properties are derived
            ' from it.
            If Not pGPValDEM.IsEmpty Then
                Dim pGPParamStrFdr As IGPParameter
                Dim pGPValStrFdr As IGPValue
                pGPParamStrFdr = paramvalues.Element(Me.m_strfdrIndex)
                pGPValStrFdr = m_gpUtilities.UnpackGPValue(pGPParamStrFdr)
                ' Output properties of the flow direction raster are set from the DEM and the
                ' environment, then packed back into the slot.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValDEM, pGPValStrFdr)
                m_gpUtilities.PackGPValue(pGPValStrFdr, pGPParamStrFdr)


                Dim pGPParamStrLink As IGPParameter
                Dim pGPValStrLink As IGPValue
                pGPParamStrLink = paramvalues.Element(Me.m_strLinkIndex)
                pGPValStrLink = m_gpUtilities.UnpackGPValue(pGPParamStrLink)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValDEM, pGPValStrLink)
                m_gpUtilities.PackGPValue(pGPValStrLink, pGPParamStrLink)

                'update editpoint shape name
                'update riverpoint shape name
                Dim pGPParamEditPoint As IGPParameter
                Dim pGPValEditPoint As IGPValue
                If m_editPointIndex <> m_rawDEMIndex Then
                    pGPParamEditPoint = paramvalues.Element(m_editPointIndex)
                    pGPValEditPoint = m_gpUtilities.UnpackGPValue(pGPParamEditPoint)
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValDEM, pGPValEditPoint)
                    m_gpUtilities.PackGPValue(pGPValEditPoint, pGPParamEditPoint)
                End If

                Dim pGPParamRiverPoint As IGPParameter
                Dim pGPValRiverPoint As IGPValue
                If m_riverPointIndex <> m_rawDEMIndex Then
                    pGPParamRiverPoint = paramvalues.Element(m_riverPointIndex)
                    pGPValRiverPoint = m_gpUtilities.UnpackGPValue(pGPParamRiverPoint)
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValDEM, pGPValRiverPoint)
                    m_gpUtilities.PackGPValue(pGPValRiverPoint, pGPParamRiverPoint)
                End If

                Dim pLayers As ApLayers
                Dim pApLayer As ApLayer
                Dim pField As ApField

                ' Mirrors the field list in Execute, so the output parameter advertises the same
                ' required fields the run will create.
                pLayers = New ApLayers
                pApLayer = pLayers.Create("DrainageLine", False)

                ' add other default fields from ahd
                With pApLayer.Fields

                    pField = .Create("HYDROID", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)

                    pField = .Create("GRIDID", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)

                    pField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)

                    pField = .Create("FROMNODE", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)

                    pField = .Create("TONODE", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)

                    pField = .Create("FEATUREID", ApField.ApFieldMustExist.AFMERequired)
                    .Add(pField, pField.TagName)
                End With

                pLayers.Add(pApLayer, pApLayer.TagName)

                Dim pGPPararm As IGPParameter
                pGPPararm = paramvalues.Element(Me.m_DrainageLineIndex)

                pApLayer = pLayers.GetApLayerByTagName("DrainageLine")
                ' The configured DrainageLine layer supplies the field details for the output
                ' parameter.
                ApConfigGP.UpdateGPParameterWithFields(pGPPararm, pApLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.ALTUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AHUnknown, ApLayer.ApHas.AHUnknown, Nothing))

                pGPVal = m_gpUtilities.UnpackGPValue(pGPPararm)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValDEM, pGPVal)
                m_gpUtilities.PackGPValue(pGPVal, pGPPararm)

                Dim pGPParam_LineFlowSplitTable As IGPParameter
                pGPParam_LineFlowSplitTable = paramvalues.Element(Me.m_outLineFlowSplitTableIndex)

                Dim pGPVal_LineFlowSplitTable As IGPValue

                pGPVal_LineFlowSplitTable = m_gpUtilities.UnpackGPValue(pGPParam_LineFlowSplitTable)

                ' The table path is derived from the drainage line output. A bare layer name gives
                ' name+"_FS". A full path such as D:\w\a.gdb\ds\Lines tries D:\w\a.gdb\ds and then
                ' D:\w\a.gdb as the workspace. The table is named after the configured layer name,
                ' not the last path part.
                If Not pGPVal.IsEmpty Then
                    Dim sOutfc As String
                    sOutfc = pGPVal.GetAsText
                    If sOutfc = pApLayer.Name Then
                        ' This happens when a table name
                        pGPVal_LineFlowSplitTable.SetAsText(pApLayer.Name & "_FS")
                    Else
                        Dim sOwsPath As String
                        Dim sTempOwsPath As String
                        Dim sOwsName() As String 'e.g. Output_Drainage_Line_Feature_Class
                        sOwsName = sOutfc.Split("\")
                        ' Strips the last backslash segment. A value with fewer than two
                        ' separators fails in the following Substring calls, and that exception is
                        ' logged by the outer Catch.
                        sOutfc = sOutfc.Substring(0, sOutfc.Length - sOwsName(sOwsName.Length - 1).Length - 1) 'ows path
                        sTempOwsPath = sOutfc
                        sOwsPath = sOutfc.Substring(0, sOutfc.Length - sOwsName(sOwsName.Length - 2).Length - 1)

                        Dim pTestOutputWs As IWorkspace
                        Try
                            pTestOutputWs = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(sTempOwsPath, 0)
                            ' If the immediate parent does not open as a workspace, the next level
                            ' up is tried, for a feature class that sits inside a feature dataset.
                            If pTestOutputWs Is Nothing Then
                                pTestOutputWs = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(sOwsPath, 0)

                            End If
                        Catch ex As Exception
                            pTestOutputWs = Nothing
                        End Try
                        If Not pTestOutputWs Is Nothing Then
                            sOwsPath = pTestOutputWs.PathName
                        Else
                            ' When neither level opens, the table text starts with a bare
                            ' backslash followed by the layer name and "_FS".
                            sOwsPath = ""
                        End If
                        pGPVal_LineFlowSplitTable.SetAsText(sOwsPath & "\" & pApLayer.Name & "_FS")
                    End If

                Else
                    ' Blank the output reach
                    pGPVal_LineFlowSplitTable.SetAsText("")
                End If

            End If


        Catch ex As Exception
            ' A failure part way through is logged, and parameters already packed before it keep
            ' their new values.
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Private Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate1(paramvalues, updateValues, envMgr)
    End Function
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function
End Class
