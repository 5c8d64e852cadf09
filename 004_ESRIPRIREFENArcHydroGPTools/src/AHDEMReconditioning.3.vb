' Defines a geoprocessing tool that reconditions a raw elevation raster to agree with a stream
' feature layer by lowering cells on and near the streams. ParameterInfo builds seven parameters
' whose defaults come from an Arc Hydro configuration XML loaded through ApProgWorkMgr, and
' Validate and Execute address those parameters by the same fixed positions. When validation flags
' either input, the code substitutes the layer named in the configuration and validates again.
' Execute rasterizes the streams to a temporary grid, builds a smooth drop that tapers across a
' buffer plus a sharp drop on stream cells, saves the result, and writes the chosen layers back to
' the configuration file.
Imports System
Imports System.Environment
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports ESRI.ArcGIS.esriSystem.UID
Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt

''' <summary>
''' Exposed to COM with the class, interface and events GUID constants declared below and with the
''' ProgId string.
''' </summary>
<ComClass(AHDEMReconditioning.ClassId, AHDEMReconditioning.InterfaceId, AHDEMReconditioning.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDEMReconditioning")> _
Public Class AHDEMReconditioning
    Implements IGPFunction

#Region "Class Constructorm"
    Public Sub New()
    End Sub
#End Region

#Region "Arc Hydro GP Function used COM GUIDS"
    Public Const ClassId As String = "6bab2e99-7447-4e08-a1e9-5d336887ebf6"
    Public Const InterfaceId As String = "114f14f2-fcc6-427c-ba37-988cd28a6ad6"
    Public Const EventsId As String = "4628a739-0140-4833-b6d1-b943611a2580"
#End Region

#Region "Class Private Members"

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DEMReconditioning_archydro.xml" 'Do not localize
    Private m_helpContextID As Long = 60030006
    ''' <summary>
    ''' Used for all parameter packing, unpacking, validation, input decoding and map output;
    ''' Validate creates a new instance if this is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass 'IGPUtilties 
    ''' <summary>
    ''' Only read from: it supplies the ahdocument and ahprojectname environment values and the
    ''' OverwriteOutput flag used when the result is saved.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Parameter definitions used as the schema for every InternalValidate call; Validate fills it
    ''' lazily from ParameterInfo, and Execute then reuses it.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Path of the Arc Hydro document; after ParameterInfo it holds the value returned by
    ''' CheckAndCreateAHD, and in Execute it holds the raw environment value; Execute skips saving
    ''' choices when it is empty.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Node name returned by LoadXml; it scopes every parameter, layer and raster-location lookup
    ''' against the configuration.
    ''' </summary>
    Private m_configNodeName As String

    'Evaluate the name currently used for the project during construction..
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Project name from the environment, passed with the node name when resolving configured
    ''' layers and the default raster folder.
    ''' </summary>
    Private m_ahProjName As String

#End Region

#Region "IGPFunction Implementations"
    ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName.
            Return "DEMReconditioning"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "DEM Reconditioning"
        End Get
    End Property
    ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim gpFuncFact As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory resolves the function name by the same string that Name returns.
            Return gpFuncFact.GetFunctionName("DEMReconditioning") 'Do not localize
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object _
    Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm" 'Do not localize
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing here means no custom dialog class is specified.
            Return Nothing
        End Get
    End Property
    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get

            ' Any exception in this block makes the property return Nothing instead of a parameter
            ' list; this includes CDbl on a non-numeric default below.
            Try
                'Read AHD:
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
                ' The helper's return value replaces the environment value as the document path
                ' used from here on.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                'load config xml, default
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                ' The state set here is also what Validate depends on when it repairs inputs:
                ' m_apProgMgr and the returned node name.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                ' The order of the Add calls fixes the indexes used elsewhere: 0 raw DEM, 1 stream
                ' features, 2 buffer cells, 3 smooth drop, 4 sharp drop, 5 output agree DEM, 6
                ' raise negative.
                Dim paramvalues As IArray = New ArrayClass

                'buffer number of cells
                Dim sNumberCells As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "StreamBufferNumCells")
                ' Defaults are read as strings from the DEMReconditioning entry of the
                ' configuration and converted with CDbl below.
                Dim sSmoothDrop As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "SmoothDropRaise")
                Dim sSharpDrop As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "SharpDropRaise")

                Dim param As IGPParameter
                Dim paramEdit As IGPParameterEdit
                Dim gpdouble As IGPDouble
                Dim pLayer As ApFramework9.ApLayer
                Dim sMessage As String = Nothing

                'input (2)
                'RawDEM
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sMessage) 'Do not localize
                ' The layer configured as RawDEM becomes the default value of this required input;
                ' an empty message string is passed for inputs.
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvalues.Add(param)

                'agree stream layer
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sMessage) 'Do not localize
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_agreestream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvalues.Add(param)

                ' A single domain object shared by the three numeric parameters, so each value
                ' must be at least 1, with 1 itself accepted.
                Dim nld As IGPNumericDomain
                nld = New GPNumericDomain
                nld.LowLimit = 1
                nld.LowLimitInclusive = True

                'number of cells for buffer (value is in m_apProgMgr)
                gpdouble = New GPDouble
                ' The default comes from the configuration string; for example, "5" becomes 5.0.
                gpdouble.Value = CDbl(sNumberCells)
                param = New GPParameter
                paramEdit = CType(param, IGPParameterEdit)
                paramEdit.Name = "number_cells_buffer"
                paramEdit.DisplayName = "Number of Cells for Stream Buffer"
                paramEdit.DataType = New GPDoubleType
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.Value = gpdouble 'this is where we set the default value of the parameter
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramEdit.Domain = nld

                paramvalues.Add(param)

                ' smooth drop
                gpdouble = New GPDouble
                gpdouble.Value = CDbl(sSmoothDrop)
                param = New GPParameter
                paramEdit = CType(param, IGPParameterEdit)
                paramEdit.Name = "zdrop_smooth"
                paramEdit.DisplayName = "Smooth Drop in Z Units"
                paramEdit.DataType = New GPDoubleType
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.Value = gpdouble 'this is where we set the default value of the parameter
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramEdit.Domain = nld
                paramvalues.Add(param)

                ' sharp drop
                gpdouble = New GPDouble
                gpdouble.Value = CDbl(sSharpDrop)
                param = New GPParameter
                paramEdit = CType(param, IGPParameterEdit)
                paramEdit.Name = "zdrop_sharp"
                paramEdit.DisplayName = "Sharp Drop in Z Units"
                paramEdit.DataType = New GPDoubleType
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.Value = gpdouble 'this is where we set the default value of the parameter
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramEdit.Domain = nld
                paramvalues.Add(param)

                'output
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeDEM", sMessage) 'Do not localize
                Dim paramedit1 As IGPParameterEdit
                ' Unlike the two inputs, this output receives sMessage as left by the preceding
                ' GetApLayer calls rather than an empty string.
                paramedit1 = ApConfigGP.GetGPParameterFromApLayer(sMessage, pLayer, "out_agreedem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvalues.Add(paramedit1)

                'additional parameter - no ap layer
                Dim domBoole As IGPDomain
                ' A helper-built boolean domain with the keywords NEGATIVE_YES and NEGATIVE_NO; no
                ' default value is set on this optional parameter.
                domBoole = ApConfigGP.ReturnBooleanDomain("NEGATIVE_YES", "NEGATIVE_NO")
                param = New GPParameter
                paramEdit = CType(param, IGPParameterEdit)
                paramEdit.Name = "raise_negative"
                paramEdit.DisplayName = "Raise Negative Values"

                paramEdit.DataType = New GPBooleanType
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramEdit.Domain = domBoole

                paramvalues.Add(param)

                'set the return value
                Return paramvalues

            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Validates against the parameter schema, replaces either input with its configured layer when
    ''' its message is an error, and derives the properties of output parameter 5 from the raw DEM
    ''' once no errors remain.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) _
                             As IGPMessages Implements IGPFunction.Validate

        '' Make sure the member variables are populated.
        If m_parameters Is Nothing Then
            ' ParameterInfo also loads the configuration into m_apProgMgr and m_configNodeName,
            ' which the repair steps below use.
            m_parameters = Me.ParameterInfo
        End If
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilities
        End If

        Dim sMessage As String
        ' Messages come back one per parameter in schema order, so GetMessage(0) and GetMessage(1)
        ' refer to the raw DEM and the stream layer.
        Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Dim bChanged As Boolean

        Dim gpMessage As IGPMessage
        gpMessage = gpMessages.GetMessage(0)
        If gpMessage.IsError Then 'check in_rawdem_raster ie. #0
            Dim param0 As IGPParameter = CType(paramvalues.Element(0), IGPParameter)

            'NORMAL VALUE
            Dim value0 As IGPValue = m_gpUtilities.UnpackGPValue(param0)
            ' On error, the configured RawDEM layer overwrites whatever the parameter held.
            Dim pLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sMessage) 'Do not localize
            Dim val As IGPValue
            val = ApConfigGP.GPValueFromApLayer(sMessage, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(val, param0)
            bChanged = True
        End If

        gpMessage = gpMessages.GetMessage(1)
        If gpMessage.IsError Then 'check in_agreestream_features ie. #1
            Dim param1 As IGPParameter = CType(paramvalues.Element(1), IGPParameter)

            'NORMAL VALUE
            Dim value1 As IGPValue = m_gpUtilities.UnpackGPValue(param1)
            ' Same substitution for the stream input, using the layer configured as AgreeStream.
            Dim pLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sMessage) 'Do not localize
            Dim val As IGPValue
            val = ApConfigGP.GPValueFromApLayer(sMessage, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(val, param1)
            bChanged = True
        End If

        ' Validation runs again only after a substitution, so the returned messages describe the
        ' repaired values.
        If bChanged Then
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        'check the list of input layers
        If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            'rawdem_raster
            Dim param As IGPParameter
            Dim value As IGPValue
            ' Reached only when no message has error severity.
            param = CType(paramvalues.Element(0), IGPParameter)
            value = m_gpUtilities.UnpackGPValue(param) 'comes from

            If Not value.IsEmpty Then
                '27. raw dem raster
                'output agree layer is same dir as raw dem
                Dim value27 As IGPValue
                Dim param27 As IGPParameter
                param27 = CType(paramvalues.Element(5), IGPParameter)
                value27 = m_gpUtilities.UnpackGPValue(param27)
                ' The output's properties are derived from the raw DEM value and the environment,
                ' and the updated value is packed back into parameter 5.
                ApConfigGP.UpdateOutputProperties(envMgr, value, value27)
                m_gpUtilities.PackGPValue(value27, param27)

            End If

        End If

        Return gpMessages
    End Function

    ''' <summary>
    ''' Runs the reconditioning. Failures are reported through message, either as errors with code 2
    ''' or as the text of a caught exception, and the Finally block deletes the temporary stream
    ''' grid.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, _
                       ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, _
                       ByVal message As IGPMessages) Implements IGPFunction.Execute

        'Get the required Input parameters 
        Const inRawDem = 0
        ' Indexes mirror the Add order in ParameterInfo.
        Const inAgreeStreamLayer = 1
        Const inNumberBufferCells = 2
        Const inDropSmooth = 3
        Const inDropSharp = 4

        'Get the required Output parameters 
        Const outAgreeDemGrid = 5
        ' Index 6 is the optional boolean raise_negative parameter.
        Const outRaiseNegative = 6

        Dim bHasError As Boolean
        Dim gpMessages As IGPMessages
        Dim gpMessage As IGPMessage
        Dim sMessage As String
        Dim sLayerMessage As String
        Dim pTempDataset As IDataset = Nothing
        Try
            ' In this class m_parameters is filled only by Validate, so this schema comes from an
            ' earlier Validate call.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, _
                            paramvalues, False, False, envMgr)
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bHasError = True

            'when opening interactively
            gpMessage = gpMessages.GetMessage(inRawDem)
            ' Same repair as in Validate; here bHasError only marks that validation must be
            ' repeated.
            If gpMessage.IsError Then 'check in_rawdem_raster ie. #0
                Dim param_inRawDem As IGPParameter = CType(paramvalues.Element(0), IGPParameter)

                'NORMAL VALUE
                Dim value_inRawDem As IGPValue = m_gpUtilities.UnpackGPValue(param_inRawDem)
                Dim pLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sLayerMessage) 'Do not localize
                Dim val As IGPValue
                val = ApConfigGP.GPValueFromApLayer(sLayerMessage, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(val, param_inRawDem)
                bHasError = True
            End If

            gpMessage = gpMessages.GetMessage(inAgreeStreamLayer)
            If gpMessage.IsError Then 'check in_agreestream_features ie. #1
                Dim param_inAgreeStreamLyr As IGPParameter = CType(paramvalues.Element(1), IGPParameter)

                'NORMAL VALUE
                Dim value_inReachId As IGPValue = m_gpUtilities.UnpackGPValue(param_inAgreeStreamLyr)
                Dim pLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sLayerMessage) 'Do not localize
                Dim val As IGPValue
                val = ApConfigGP.GPValueFromApLayer(sLayerMessage, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(val, param_inAgreeStreamLyr)
                bHasError = True
            End If

            If bHasError Then
                'revalidate
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, _
                           paramvalues, False, False, envMgr)
            End If

            ' Reset so that it now records only errors left after the repair; an error remaining
            ' on parameter 0, 1 or 5 stops execution before any raster work.
            bHasError = False
            'check the list of input layers
            gpMessage = gpMessages.GetMessage(0) 'in_rawdem_raster
            If gpMessage.IsError Then
                message.AddError(2, "in_rawdem_raster not defined properly.")
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(1) 'in_agreestream_features
            If gpMessage.IsError Then
                message.AddError(2, "in_agreestream_features not defined properly.")
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(5) 'out_hydrodem_raster
            If gpMessage.IsError Then
                message.AddError(2, "out_hydrodem_raster not defined properly.")
                bHasError = True
            End If
            If bHasError Then Return

            'Get the input/output parameters
            Dim gpParam As IGPParameter
            Dim valueob As IGPValue

            Dim isInteger As Boolean = False

            gpParam = CType(paramvalues.Element(inRawDem), IGPParameter)
            Dim pInRawDemGrid As IGeoDataset
            valueob = m_gpUtilities.UnpackGPValue(gpParam)
            ' A raster that cannot be decoded is reported as an error and ends execution.
            Dim pRawDemRst As IRaster = m_gpUtilities.DecodeRaster(valueob)
            If pRawDemRst Is Nothing Then
                message.AddError(2, "Could not open rawdem dataset.")
                Return
            End If
            pInRawDemGrid = CType(pRawDemRst, IGeoDataset)
            Dim pInRawDemRasProp As IRasterProps = CType(pRawDemRst, IRasterProps)
            ' Recorded now so the final grid can be truncated to integers to match the input type.
            isInteger = pInRawDemRasProp.IsInteger

            gpParam = CType(paramvalues.Element(inAgreeStreamLayer), IGPParameter)
            Dim pInStreamValue As IGPValue
            pInStreamValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim pStreamFeatureClass As IFeatureClass
            Dim pStreamFeatureLayerFilter As IQueryFilter
            ' Fills the feature class and the filter by reference; only the feature class is
            ' rasterized below.
            m_gpUtilities.DecodeFeatureLayer(pInStreamValue, pStreamFeatureClass, pStreamFeatureLayerFilter)
            Dim pInStreamGeoDataset As IGeoDataset
            pInStreamGeoDataset = CType(pStreamFeatureClass, IGeoDataset)

            Dim pNumBufferCells, pZDropSmooth, pZDropSharp As IGPValue

            gpParam = CType(paramvalues.Element(inNumberBufferCells), IGPParameter)
            pNumBufferCells = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = CType(paramvalues.Element(inDropSmooth), IGPParameter)
            pZDropSmooth = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = CType(paramvalues.Element(inDropSharp), IGPParameter)
            pZDropSharp = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = CType(paramvalues.Element(outAgreeDemGrid), IGPParameter)
            Dim pOutAgreeDemGridParam As IGPParameter = gpParam
            Dim pOutAgreeDemGridValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutAgreeDemGridParam)

            gpParam = CType(paramvalues.Element(outRaiseNegative), IGPParameter)
            Dim pRaiseNegative As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            Dim pOutRasterAnalysisEnv As IRasterAnalysisEnvironment
            ' Sets up a default raster analysis environment based on the raw DEM before any map
            ' algebra runs.
            pOutRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(pInRawDemGrid, sMessage)

            Dim pRasterConversionOp As IConversionOp
            pRasterConversionOp = New RasterConversionOp

            ' Any dataset already at the temp path under this name is deleted first, so
            ' ToRasterDataset can create it.
            Dim sDataName As String = RasterHelper.GetTempBaseName()
            Dim lpDataset As IDataset
            lpDataset = m_gpUtilities.OpenDatasetFromLocation(Path.GetTempPath() & sDataName)
            If Not lpDataset Is Nothing Then
                If lpDataset.CanDelete Then lpDataset.Delete()
            End If
            Dim pTempWorkspace As IWorkspace = m_apProgMgr.pUtils.OpenRasterWorkspace(IO.Path.GetTempPath)

            Dim pNewRasterDataset As IRasterDataset
            ' The streams become a GRID in the system temp folder; cells crossed by a stream get
            ' values and all other cells are NoData, which the IsNull tests below depend on.
            pNewRasterDataset = pRasterConversionOp.ToRasterDataset(pInStreamGeoDataset, "GRID", pTempWorkspace, sDataName)
            Dim pNewRaster As IRaster
            pNewRaster = pNewRasterDataset.CreateDefaultRaster
            lpDataset = CType(pNewRasterDataset, IDataset)
            ' Kept so the Finally block can delete the temporary grid whether or not execution
            ' succeeds.
            pTempDataset = lpDataset

            Dim pRasterMakerOp As IRasterMakerOp
            pRasterMakerOp = New RasterMakerOp

            Dim pDeltaCell As Double
            pDeltaCell = RasterHelper.GetMeanCellSize(CType(pInRawDemGrid, IRaster), sMessage)

            Dim dbBufferDistance As Double
            ' Buffer width in map units is the cell count times the mean cell size, less half a
            ' cell; for example, 5 cells of 30 gives 150 - 15 = 135.
            dbBufferDistance = CDbl(pNumBufferCells.GetAsText) * pDeltaCell - pDeltaCell / 2

            message.AddMessage("Making buffer constant grid ..")
            message.AddMessage("Making buffer constant grid ..")

            Dim pInBufferConstGrid As IGeoDataset
            Dim pInZDropSmoothConstGrid As IGeoDataset
            Dim pInZDropSharpConstGrid As IGeoDataset
            ' Constant rasters let scalar values take part in the cell-by-cell operations below;
            ' False requests floating-point values.
            pInBufferConstGrid = pRasterMakerOp.MakeConstant(dbBufferDistance, False)

            message.AddMessage("Making smooth constant grid ..")
            pInZDropSmoothConstGrid = pRasterMakerOp.MakeConstant(CDbl(pZDropSmooth.GetAsText), False)

            message.AddMessage("Making sharp constant grid ..")
            pInZDropSharpConstGrid = pRasterMakerOp.MakeConstant(CDbl(pZDropSharp.GetAsText), False)

            Dim pNonDataGrid As IGeoDataset

            Dim pMathOpsNull As ILogicalOp
            pMathOpsNull = New RasterMathOps

            Dim pMathOps As IMathOp
            pMathOps = New RasterMathOps

            'RESULT values should not be 0...
            Dim oRasterStat As IRasterStatistics = RasterHelper.GetRasterStatistics(CType(pInRawDemGrid, IRaster), sMessage)
            ' The largest raw elevation decides whether the temporary upward shift below is
            ' applied.
            Dim dMaxZ As Double = oRasterStat.Maximum


            'Elevation represented only by 0 in an extensive area creates spikes in neighborhood
            'based calculations. We'll test and add 1 (+1 / -1 depending on +/- Z system but ideally should only be done on positive Z)
            Dim dAddHack As Double
            Dim bMinusHack As Boolean
            Dim pHackConstGrid As IGeoDataset
            ' When no cell is above zero, the DEM is shifted up by smooth + sharp + |max| + 1, so
            ' the highest cell ends at smooth + sharp + 1; for example, max -2, smooth 10 and
            ' sharp 1000 add 1013. The same grid is subtracted near the end.
            If dMaxZ <= 0.0 Then
                dAddHack = Math.Abs(dMaxZ) + 1.0
                bMinusHack = True
                pHackConstGrid = pMathOps.Plus(pInZDropSmoothConstGrid, pInZDropSharpConstGrid)
                pHackConstGrid = pMathOps.Plus(pHackConstGrid, pRasterMakerOp.MakeConstant(dAddHack, False))
                pInRawDemGrid = pMathOps.Plus(pInRawDemGrid, pHackConstGrid)
            End If

            ' True wherever the stream grid has no value, that is, off the streams.
            pNonDataGrid = pMathOpsNull.IsNull(CType(pNewRaster, IGeoDataset))

            Dim pConditionalOpsForSetNull As IConditionalOp
            pConditionalOpsForSetNull = New RasterConditionalOp

            'greater than the average cell size of the original DEM
            'to prevent holes from being introduced into the floodpath
            Dim pSmoothEProcessOp1 As IGeoDataset
            Dim pSmoothRasterMathCond As IGeoDataset
            ' Elevations lowered by the smooth drop; the SetNull that follows keeps them only on
            ' stream cells.
            pSmoothEProcessOp1 = pMathOps.Minus(pInRawDemGrid, pInZDropSmoothConstGrid) ' H
            message.AddMessage("Computing smooth drop/raise grid ..")
            pSmoothRasterMathCond = pConditionalOpsForSetNull.SetNull(pNonDataGrid, pSmoothEProcessOp1)
            Dim pDistanceOpForSmooth As IDistanceOp
            pDistanceOpForSmooth = New RasterDistanceOp
            message.AddMessage("Computing vector distance grid ..")
            Dim pInSmoothRasterEDist As IGeoDataset
            ' Distance from every cell to the nearest stream cell, computed before the values are
            ' truncated.
            pInSmoothRasterEDist = pDistanceOpForSmooth.EucDistance(CType(pSmoothRasterMathCond, IGeoDataset))
            ' The lowered stream values are truncated to integers, and EucAllocation then gives
            ' each cell the value of its nearest stream cell.
            pSmoothRasterMathCond = pMathOps.Int(pSmoothRasterMathCond)
            message.AddMessage("Computing vector allocation grid ..")
            Dim pInSmoothRasterEAlloc As IGeoDataset
            pInSmoothRasterEAlloc = pDistanceOpForSmooth.EucAllocation(CType(pSmoothRasterMathCond, IGeoDataset))

            ' True beyond the buffer width; Con with no false raster leaves cells inside the
            ' buffer as NoData, so pSmoothRasterCon holds truncated raw elevations only outside
            ' the buffer.
            pNonDataGrid = pMathOpsNull.GreaterThan(pInSmoothRasterEDist, pInBufferConstGrid)
            message.AddMessage("Computing elevation grid outside of the buffer ..")
            Dim pSmoothRasterCon As IGeoDataset
            pSmoothRasterCon = pConditionalOpsForSetNull.Con(pNonDataGrid, pInRawDemGrid)
            pSmoothRasterCon = pMathOps.Int(pSmoothRasterCon)

            'Newly added; For floatingnumbers #4.2 works but not #4
            '&&1321, 20070620
            message.AddMessage("Computing buffer distance grid ..")
            Dim pOutBufferDEuc As IGeoDataset
            ' For cells inside the buffer, these give the distance to the buffer edge and the
            ' nearest outside elevation.
            pOutBufferDEuc = pDistanceOpForSmooth.EucDistance(CType(pSmoothRasterCon, IGeoDataset))
            message.AddMessage("Computing buffer allocation grid ..")
            Dim pOutBufferEAlloc As IGeoDataset
            pOutBufferEAlloc = pDistanceOpForSmooth.EucAllocation(CType(pSmoothRasterCon, IGeoDataset))

            'make the grid
            Dim pDEMEuDenom As IGeoDataset 'prepare the grid
            pDEMEuDenom = pMathOps.Minus(pOutBufferEAlloc, pInSmoothRasterEAlloc) 'numerator
            Dim pBufferDisMinusEuc As IGeoDataset
            pBufferDisMinusEuc = pMathOps.Plus(pOutBufferDEuc, pInSmoothRasterEDist) 'denominator

            Dim pDEMFinal As IGeoDataset
            ' Interpolates linearly between the nearest lowered stream value A and the nearest
            ' outside value B, weighted by the distance to the stream d1 and the distance to the
            ' edge d2: A + (B - A) * d1 / (d1 + d2). For example, A 90, B 100, d1 30 and d2 90
            ' give 92.5.
            pDEMFinal = pMathOps.Plus(pInSmoothRasterEAlloc, _
                    pMathOps.Times(pMathOps.Divide(pDEMEuDenom, pBufferDisMinusEuc), _
                    pInSmoothRasterEDist))

            pNonDataGrid = pMathOpsNull.IsNull(pInRawDemGrid)
            message.AddMessage("Computing smooth elevation grid ..")
            ' Where the raw DEM is NoData the raw value, and so NoData, is kept; elsewhere the
            ' interpolated surface is used.
            pDEMFinal = pConditionalOpsForSetNull.Con(pNonDataGrid, _
                                        pInRawDemGrid, pDEMFinal)

            Dim pRasterMathIntAfterBufferZ As IGeoDataset
            pNonDataGrid = pMathOpsNull.IsNull(CType(pNewRaster, IGeoDataset))
            Dim pSharpEProcessOp1 As IGeoDataset
            message.AddMessage("Computing sharp drop/raise grid ..")
            ' The sharp drop is applied only on stream cells, because SetNull leaves NoData
            ' elsewhere; the following Con keeps the smooth surface off the streams.
            pSharpEProcessOp1 = pConditionalOpsForSetNull.SetNull(pNonDataGrid, _
                pMathOps.Minus(pDEMFinal, pInZDropSharpConstGrid)) ' H-HT
            message.AddMessage("Computing interpolated elevation grid ..")
            pRasterMathIntAfterBufferZ = pConditionalOpsForSetNull.Con(pNonDataGrid, _
                pDEMFinal, pSharpEProcessOp1)
            Dim pAgreeDem As IGeoDataset
            pAgreeDem = pRasterMathIntAfterBufferZ
            ' The earlier shift is removed from both grids, so the final Con combines values on
            ' the original scale.
            If bMinusHack = True Then
                pAgreeDem = pMathOps.Minus(pAgreeDem, pHackConstGrid)
                pInRawDemGrid = pMathOps.Minus(pInRawDemGrid, pHackConstGrid)
            End If

            pNonDataGrid = pMathOpsNull.IsNull(pSmoothRasterCon)
            ' Inside the buffer, where the outside grid is NoData, the reconditioned surface is
            ' used; beyond it the raw DEM is used, so cells outside the buffer keep their original
            ' values.
            pAgreeDem = pConditionalOpsForSetNull.Con(pNonDataGrid, pAgreeDem, pInRawDemGrid)


            'Determine if the Agree DEM should be raised to eliminate negative elevations
            Dim oMinStat As IRasterStatistics
            oMinStat = RasterHelper.GetRasterStatistics(CType(pAgreeDem, IRaster), sMessage)
            Dim dMinZ As Double
            dMinZ = oMinStat.Minimum

            ' Compares the boolean's text exactly with "true".
            If pRaiseNegative.GetAsText() = "true" Then
                If dMinZ < 0.0 Then
                    ' Int rounds down, so a minimum of -3.4 gives |-4 - 10| = 14 as the constant
                    ' added, leaving the lowest cell at 10.6.
                    dMinZ = Math.Abs(Microsoft.VisualBasic.Int(dMinZ) - 10)

                    'Use just simple 'raise'
                    message.AddMessage("Raising agree grid to eliminate negative values ..")
                    pRasterMathIntAfterBufferZ = pMathOps.Plus(pAgreeDem, pRasterMakerOp.MakeConstant(dMinZ, False))
                    pAgreeDem = pRasterMathIntAfterBufferZ
                    message.AddMessage("The Agree DEM was raised " & CStr(dMinZ + 10.0) & " vertical units.")
                    message.AddMessage("Remember to use the original DEM for parameter extraction!")
                End If

            Else
                ' This message is added whenever the option is not "true", without checking dMinZ.
                message.AddMessage("The resulting Agree DEM contains negative elevation values.")
            End If

            oMinStat = RasterHelper.GetRasterStatistics(CType(pAgreeDem, IRaster), sMessage)
            dMinZ = oMinStat.Minimum

            ' Integer input yields integer output; Int truncates the floating-point surface.
            If isInteger Then
                pAgreeDem = pMathOps.Int(pAgreeDem)
                message.AddMessage("The AgreeDEM will be generated as integer")
                message.AddMessage("You may lose some of the smoothening depending upon the buffer/drop ratio!")
            End If


            ' get the configuration information
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            ' The configuration is loaded again, replacing the state left by ParameterInfo;
            ' m_ahdName now holds the environment value without CheckAndCreateAHD.
            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
            'load config xml, default
            m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim sLocation As String
            sLocation = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)

            'OK
            Dim outputDataPath As String
            Dim outputdatasetName As String
            ' Splits the output value into a folder and a dataset name, with sLocation passed as
            ' the configured raster folder; if no folder comes back, the code falls back to that
            ' location and uses the value's text as the name.
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(pOutAgreeDemGridValue, outputDataPath, outputdatasetName, sLocation)
            If outputDataPath = "" Then
                'output to default raster location,
                outputDataPath = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
                outputdatasetName = pOutAgreeDemGridValue.GetAsText
            End If

            Dim bOverwriteOutput As Boolean = m_geoProcessor.OverwriteOutput
            ' Writes the map-algebra result under the output folder and name; replacing an
            ' existing grid follows the geoprocessor's OverwriteOutput setting.
            lpDataset = RasterHelper.MakePermanentGrid(CType(pAgreeDem, IRaster), _
                                    outputDataPath, _
                                    outputdatasetName, _
                                    bOverwriteOutput, sMessage)

            ' A non-empty sMessage at this point ends execution as an error, so neither the map
            ' nor the configuration is updated.
            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Return
            End If

            'add to map
            If m_gpUtilities.CanAddToMap Then
                ' The output value is rebuilt as a raster layer path, so it can be packed into the
                ' output parameter and added to the map.
                pOutAgreeDemGridValue = m_gpUtilities.CreateParameterValue(outputDataPath & "\" & outputdatasetName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutAgreeDemGridValue, pOutAgreeDemGridParam)
                m_gpUtilities.AddToMap(pOutAgreeDemGridValue, outputdatasetName, False, Nothing)
                pOutAgreeDemGridParam.Value.SetAsText(outputDataPath & "\" & outputdatasetName)
            End If


            ' Stores the chosen inputs and output under RawDEM, AgreeStream and AgreeDEM, the same
            ' tags ParameterInfo reads defaults from, then saves the node to the document file.
            If m_ahdName <> "" Then
                'save the parameter choice in xml
                ApConfigGP.UpdateApLayerNode(valueob, m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM")
                ApConfigGP.UpdateApLayerNode(pInStreamValue, m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream")

                'output AgreeDEMGrid
                ApConfigGP.UpdateApLayerNode(pOutAgreeDemGridValue, m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeDEM")
                'save xml
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            End If
        Catch ex As Exception
            ' The full exception text, including the stack trace, is reported as the error.
            message.AddError(2, ex.ToString)
        Finally
            Try
                ' Errors during deletion are swallowed, so a failed cleanup does not change the
                ' reported outcome.
                If Not pTempDataset Is Nothing AndAlso pTempDataset.CanDelete Then pTempDataset.Delete()
            Catch
            End Try
        End Try
    End Sub
#End Region

End Class
