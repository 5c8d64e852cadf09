Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports System.Xml
Imports ESRI.ArcGIS.Catalog
Imports System.IO
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApHydro

<ComClass("3a8acbd2-a8db-40e1-b939-cb4eac86d7c9", "629d618f-197e-4d90-b7d5-af699b6c6eeb", "5355f1df-8585-4822-af21-d59d62aaabfb"), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHStreamDefinition")> _
Public Class AHStreamDefinition
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Private globals"
    Private m_metaDataFile As String = "StreamDefinition_archydro.xml"
    Private m_helpContextID As Long = 60030015
    Private m_parameters As IArray
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass

    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String

    'Arc Hydro Configuration
    Private m_ahdName As String
    Private m_ahProjName As String

#End Region

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "StreamDefinition"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Stream Definition"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim nameFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            nameFactory = New AHGPFunctionFactory
            Return nameFactory.GetFunctionName("StreamDefinition")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        '
        ' No renderer is provided by this for this custom DEM tool.
        '
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The stored help context ID fits in an Integer, so this conversion does not overflow.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'Return Arc Hydro License
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                'get arc hydro configuration settings
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

                'check to see the ahd file is named and exists.  Otherwise creates a new ahd with the name specified.
                m_ahdName = CheckAndCreateAHD(m_ahdName)

                '***PREPARE XML FOR PROCESSING***
                'open the ahd file and expose it to the function
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pApLayer As ApFramework9.ApLayer
                Dim paramValueStr As String
                Dim pLayerNameStr As String
                Dim pGPParameter As IGPParameterEdit

                'flow accumulation raster and layer name
                pApLayer = GetApLayer(m_apProgMgr, _
                                      m_configNodeName, _
                                      m_ahProjName, _
                                      "FlowAccGrid", _
                                      pLayerNameStr)
                ' The input parameter gets an empty layer name, and only the output takes its name
                ' from the project document.
                pGPParameter = GetGPParameterFromApLayer("", pApLayer, "in_flow_accumulation_raster", _
                                                               esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired)

                ' The parameter order is fixed: 0 is flow accumulation, 1 is the number of cells,
                ' and 2 is the output stream raster. Validate and Execute read parameters and
                ' messages by these positions.
                paramArr.Add(pGPParameter)

                'get threshold number of cells
                paramValueStr = m_apProgMgr.GetFunctionParam(AHConfigNodeName, _
                                                              "StreamDefinition", _
                                                              "ThresholdNumCells", _
                                                              "")

                ' An empty or non-numeric stored threshold falls back to 5000 cells. For example,
                ' "abc" becomes 5000 and "2500" is kept.
                paramValueStr = IIf(paramValueStr = "", 5000, paramValueStr)
                paramValueStr = IIf(IsNumeric(paramValueStr), paramValueStr, 5000)

                Dim pGPDouble As IGPDouble
                pGPDouble = New GPDoubleClass()
                pGPDouble.Value = CType(paramValueStr, Double)

                'Add a domain to it
                Dim pGPNumericDomain As IGPNumericDomain
                pGPNumericDomain = New GPNumericDomainClass
                ' The domain sets only a lower limit, so values of 1 cell or more are accepted
                ' with no upper bound.
                pGPNumericDomain.LowLimit = 1.0
                pGPNumericDomain.LowLimitInclusive = True

                'create a new GPParameter object
                pGPParameter = New GPParameterClass()

                With pGPParameter
                    .Name = "number_cells"
                    .DisplayName = "Number of cells to define stream"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPDouble
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPNumericDomain
                End With
                paramArr.Add(pGPParameter)

                'stream raster and layer name
                pApLayer = GetApLayer(m_apProgMgr, _
                                      m_configNodeName, _
                                      m_ahProjName, _
                                      "StreamGrid", _
                                      pLayerNameStr)
                pGPParameter = GetGPParameterFromApLayer(pLayerNameStr, pApLayer, "out_stream_raster", _
                                                               esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired)

                paramArr.Add(pGPParameter)

                Return paramArr

            Catch ex As Exception
                ' Any failure while reading the project document or building parameters is passed
                ' on to the caller with its cause.
                Throw
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'make sure the parameters are initialized
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass()

        'Validate input arguments
        Dim gpMessages As IGPMessages
        gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Dim fromScratch As Boolean
        Dim pGPMessage As IGPMessage
        ' Message 0 belongs to the first parameter. Only a flow accumulation error causes that
        ' parameter to be refilled from the FlowAccGrid layer in the project document.
        pGPMessage = gpMessages.GetMessage(0)
        Dim pGPParam As IGPParameter
        Dim rasterGPVal As IGPValue
        Dim pApLayer As ApFramework9.ApLayer
        Dim valStr As String
        Dim pGPVal As IGPValue

        If pGPMessage.IsError() Then
            'only write from scratch if flow accumulation errors out
            pGPParam = paramvalues.Element(0)
            rasterGPVal = m_gpUtilities.UnpackGPValue(pGPParam)

            pApLayer = GetApLayer(m_apProgMgr, _
                                          m_configNodeName, _
                                          m_ahProjName, _
                                          "FlowAccGrid", _
                                          valStr)
            pGPVal = GPValueFromApLayer(valStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pGPVal, pGPParam)
            fromScratch = True
        End If

        ' Validation is run again so the returned messages reflect the refilled flow accumulation
        ' value rather than the earlier error.
        If fromScratch = True Then
            'revalidate since we overwrote a parameter
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        '***If no errors, do the calculations and write output
        If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            'update the ouput hydrolayer name parameter
            Dim pRasterGPVal As IGPValue

            Dim pGPParam1 As IGPParameter
            pGPParam1 = paramvalues.Element(0)
            pRasterGPVal = m_gpUtilities.UnpackGPValue(pGPParam1)

            ' The output properties are derived from the input raster, so they are left untouched
            ' until a flow accumulation value is set.
            If pRasterGPVal.IsEmpty = False Then
                Dim rasterFileGPVal As IGPValue
                Dim pGPParam2 As IGPParameter
                pGPParam2 = paramvalues.Element(2)
                rasterFileGPVal = m_gpUtilities.UnpackGPValue(pGPParam2)

                UpdateOutputProperties(envMgr, pRasterGPVal, rasterFileGPVal)
                m_gpUtilities.PackGPValue(rasterFileGPVal, pGPParam2)

            End If
        End If

        Return gpMessages

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            'Validate input arguments
            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim errFlag As Boolean

            ' This flag only decides whether to revalidate. It is cleared before the per-parameter
            ' checks below.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then errFlag = True
            Dim pGPMessage As IGPMessage
            Dim pGPParam As IGPParameter
            Dim rasterGPVal As IGPValue
            Dim pApLayer As ApFramework9.ApLayer
            Dim valStr As String
            Dim pGPVal As IGPValue
            pGPMessage = gpMessages.GetMessage(0)
            If pGPMessage.IsError() Then
                'only write from scratch if flow accumulation errors out
                pGPParam = paramvalues.Element(0)
                rasterGPVal = m_gpUtilities.UnpackGPValue(pGPParam)

                pApLayer = GetApLayer(m_apProgMgr, _
                                              m_configNodeName, _
                                              m_ahProjName, _
                                              "FlowAccGrid", _
                                              valStr)
                pGPVal = GPValueFromApLayer(valStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPVal, pGPParam)
                errFlag = True
            End If

            If errFlag = True Then
                'revalidate since we overwrote a parameter
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'reset the error flag
            errFlag = False

            'check for input errors flow accumulation
            pGPMessage = gpMessages.GetMessage(0)
            ' Messages 0, 1 and 2 follow the parameter order. All three are checked before
            ' returning, so every faulty parameter gets its own error.
            If pGPMessage.IsError() Then
                'add error message and return
                message.AddError(2, "in_flow_accumulation_raster not defined properly.")
                errFlag = True
            End If

            'check for input errors number cells
            pGPMessage = gpMessages.GetMessage(1)
            If pGPMessage.IsError() Then
                'add error message and return
                errFlag = True
                message.AddError(2, "number_cells not defined properly.")
                errFlag = True
            End If

            'check for output error stream raster
            pGPMessage = gpMessages.GetMessage(2)
            If pGPMessage.IsError() Then
                'add error message and return
                errFlag = True
                message.AddError(2, "out_stream_raster not defined properly.")
            End If

            If errFlag = True Then Return  'errors with input or output

            'Get the input parameters
            'Get the parameters
            Dim pInFlowAccGPParam, pInNumCellsGPParam As IGPParameter
            Dim pInFlowAccGPVal, pInNumCellsGPVal As IGPValue

            pInFlowAccGPParam = paramvalues.Element(0)
            pInFlowAccGPVal = m_gpUtilities.UnpackGPValue(pInFlowAccGPParam)

            pInNumCellsGPParam = paramvalues.Element(1)
            pInNumCellsGPVal = m_gpUtilities.UnpackGPValue(pInNumCellsGPParam)
            ' The threshold is read back from the value text and used directly as the constant
            ' cell count.
            Dim numCells As Double = CDbl(pInNumCellsGPVal.GetAsText)

            'Get output
            Dim pOutStreamGPParam As IGPParameter
            Dim pOutStreamGPVal As IGPValue

            pOutStreamGPParam = paramvalues.Element(2)
            pOutStreamGPVal = m_gpUtilities.UnpackGPValue(pOutStreamGPParam)

            'Open the flow accumulation raster
            Dim FlowAccRaster As IRaster
            FlowAccRaster = m_gpUtilities.DecodeRaster(pInFlowAccGPVal)
            ' Without a readable input raster there is nothing to build the environment or the
            ' condition from, so execution stops here.
            If FlowAccRaster Is Nothing Then
                message.AddError(2, "Could not open fowAcc dataset.")
                Return
            End If

            'call helper function to set the output, cell size, and extent environments
            Dim pGeoDS As IGeoDataset
            pGeoDS = CType(FlowAccRaster, IGeoDataset)
            Dim errStr As String
            errStr = ""
            Dim rasterAnalysisEnvironment As IRasterAnalysisEnvironment
            rasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(pGeoDS, errStr)

            'define the stream based on flow accumulation
            Dim rasterMakerOp As IRasterMakerOp
            rasterMakerOp = New RasterMakerOp
            Dim numCellsRaster As IGeoDataset
            ' The constant rasters take their extent and cell size from the analysis environment,
            ' so the default environment must be set from the flow accumulation raster before this
            ' call.
            numCellsRaster = rasterMakerOp.MakeConstant(numCells, True)

            Dim rasterMathOps As IMathOp
            Dim rasterCondtionalOps As IConditionalOp
            Dim rasterLogicalOps As ILogicalOp

            rasterLogicalOps = New RasterMathOps

            'define the condition to not be stream (no stream if < threshold)
            Dim notStreamCond As IGeoDataset
            ' Condition is true where the threshold exceeds flow accumulation. With a threshold of
            ' 5000, a cell at 4999 is true (not stream), and cells at 5000 or more are false and
            ' become stream.
            notStreamCond = rasterLogicalOps.GreaterThan(numCellsRaster, pGeoDS)

            'return 1 if stream
            Dim oneConst As IGeoDataset
            oneConst = rasterMakerOp.MakeConstant(1, True)

            'NoData if not stream, 1 if stream
            rasterCondtionalOps = New RasterConditionalOp
            Dim streamBinary As IGeoDataset
            ' SetNull gives NoData where the condition is true and 1 elsewhere. The output
            ' therefore has 1 on stream cells and NoData everywhere else, never 0.
            streamBinary = rasterCondtionalOps.SetNull(notStreamCond, oneConst)

            rasterMathOps = New RasterMathOps
            ' The constants were made as floating point, so the stream value is converted to an
            ' integer raster before it is saved.
            streamBinary = rasterMathOps.Int(streamBinary)

            'check for overwrite
            Dim overwriteStream As Boolean = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted only when the geoprocessor allows overwriting.
            ' Otherwise the same flag goes to MakePermanentGrid as false.
            If overwriteStream Then
                If m_gpUtilities.Exists(pOutStreamGPVal) Then
                    m_gpUtilities.Delete(pOutStreamGPVal)
                End If
            End If

            'Make the permanent raster dataset and add a description
            'create the output dataset in the gdb
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = CheckAndCreateAHD(m_ahdName)

            '***PREPARE XML FOR PROCESSING***
            'open the ahd file and expose it to the function
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            'get the location of the output hydrolayer
            Dim outValPath As String
            ' This raster location from the project document is handed on as the fallback when the
            ' output value does not fully give a path.
            outValPath = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)

            'determine the output path and name from the output value
            Dim outPath As String
            Dim outName As String
            GetOutputDataPathAndNameFromGPValue(pOutStreamGPVal, outPath, outName, outValPath)

            Dim newRasterDS As ESRI.ArcGIS.Geodatabase.IRasterDataset
            newRasterDS = RasterHelper.MakePermanentGrid(streamBinary, outPath, outName, overwriteStream, errStr)
            ' A non-empty error string means the permanent grid was not written, so the project
            ' document is not updated.
            If errStr <> "" Then
                message.AddError(2, errStr)
                Return
            End If

            'create a value for the output
            'check to see whether can add to map then add it
            If m_gpUtilities.CanAddToMap Then
                'create a new gp value
                pOutStreamGPVal = m_gpUtilities.CreateParameterValue(outPath & "\" & outName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                'pack the value into the paramvalues
                m_gpUtilities.PackGPValue(pOutStreamGPVal, pOutStreamGPParam)

                'add the raster to the table of contents
                m_gpUtilities.AddToMap(pOutStreamGPVal, outName, False, Nothing)

                'Need to set the workspace in order to return the correct value
                pOutStreamGPParam.Value.SetAsText(outPath & "\" & outName)
            End If

            '*update the xml with names for output
            'update the ahd
            If m_ahdName <> "" Then
                ' Both the input and output layer entries are written back, so the next run of
                ' ParameterInfo offers these layers as defaults.
                UpdateApLayerNode(pInFlowAccGPVal, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid")
                UpdateApLayerNode(pOutStreamGPVal, m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid")
                'save the ahd file 
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            End If

        Catch ex As Exception
            ' Any exception is reported as a geoprocessing error instead of escaping from Execute.
            message.AddError(2, ex.ToString())
        Finally
        End Try

    End Sub

#End Region

End Class
