' Builds a stream link raster from a stream raster and a flow direction raster, optionally
' removing the links that fall inside a sink watershed or sink link raster, and stores it as a
' permanent grid. ParameterInfo reads the Arc Hydro document and project name from the
' geoprocessing environment, loads their configuration and builds five parameters from the
' configured layers. Validate and Execute share one pattern: validate internally, replace a
' failing stream or flow direction input with its configured layer, then validate again. Execute
' uses m_parameters, which only Validate fills. After writing the output, Execute records every
' layer used in the configuration and saves it back to the document file.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro.Common
Imports ESRI.PRIREFEN.ApHydro

<ComClass("47ce27e7-4b7e-47e2-95d4-8d2e929da277", "98508817-2aac-40f0-a532-89f6c23fed47", "f9abfbdc-f282-4749-8956-762e37f0997d"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHStreamSegmentation")> _
Public Class AHStreamSegmentation : Implements IGPFunction

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StreamSegmentation_archydro.xml"
    ''' <summary>
    ''' Held as Long but handed out as Integer by HelpContext; the value is within Integer range, so
    ''' the conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60030016
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' Supplies the "ahdocument" and "ahprojectname" environment values and the OverwriteOutput
    ''' setting used when writing the output grid.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and passed to every later internal
    ''' validation, including the ones in Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' The document name, project name, program manager and configuration node below are set
    ''' together in ParameterInfo and again in Execute, and are always used as a set in ApConfigGP
    ''' lookups.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String

    ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Name = "StreamSegmentation"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Stream Segmentation"
        End Get
    End Property

    ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim factoryIDName As IGPFunctionFactory = New AHGPFunctionFactory
            ' The name passed to the factory is the same as the one Name returns, so both resolve
            ' to this function.
            FullName = CType(factoryIDName.GetFunctionName("StreamSegmentation"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Returns True unconditionally, so this function performs no license check of its own.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        IsLicensed = True
    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied for this function.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each read reloads the configuration and builds a new array. Positions matter: 0 stream
    ''' raster, 1 flow direction, 2 output stream link, 3 sink watershed (optional), 4 sink link
    ''' (optional). Validate and Execute address parameters only by these indexes, so reordering
    ''' here breaks both.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
                ' The name returned here replaces the environment value and is the one used from
                ' here on.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' The returned node name identifies this document's settings in every later
                ' GetApLayer and UpdateApLayerNode call.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                ' then we have a valid name and config node
                'create array of parameters
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                'input stream grid (as a raster)
                Dim inputRasterParam As IGPParameterEdit
                'output stream grid (as raster)
                Dim outputRasterParam As IGPParameterEdit
                Dim apLayer As ApFramework9.ApLayer
                'Now we need to retrieve the information from the Framework         
                Dim gpName As String
                ' gpName comes back from the lookup. Input parameters are built with an empty
                ' name, and only the output parameter receives gpName as its default.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", gpName)
                inputRasterParam = _
                    ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inputRasterParam)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", gpName)
                inputRasterParam = _
                    ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inputRasterParam)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", gpName)
                ' The output's default name therefore comes from the configured StreamLink layer.
                outputRasterParam = _
                    ApConfigGP.GetGPParameterFromApLayer(gpName, apLayer, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outputRasterParam)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", gpName)
                ' Both sink inputs are optional, and Execute's branch on whether they are empty
                ' depends on that.
                inputRasterParam = _
                    ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_sink_watershed_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inputRasterParam)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", gpName)
                inputRasterParam = _
                    ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_sink_link_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inputRasterParam)

                ParameterInfo = [paramArray]
            Catch ex As Exception
                ' Any failure while reading the configuration is passed on to the caller with its
                ' cause.
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs as the user edits. It can change the first two values and the output value in
    ''' paramvalues when updateValues allows it.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If

        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilitiesClass
        End If

        ' Internally validate
        Dim updateParameters As Boolean = False
        ' Message i is read as the result for parameter i, so messages 0 and 1 below belong to the
        ' stream and flow direction inputs.
        Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate _
           (m_parameters, paramvalues, updateValues, True, envMgr)

        'if stream grid doesn't check out
        Dim gpMessage As IGPMessage = gpMessages.GetMessage(0)
        If gpMessage.IsError Then
            Dim valRaster As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim paramValue As IGPParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)

            valRaster = m_gpUtilities.UnpackGPValue(paramValue)
            'call the helper function with assumption 0
            Dim gpName As String
            Dim apLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", gpName)
            ' The configured StreamGrid layer replaces whatever invalid value the user supplied.
            valRaster = ApConfigGP.GPValueFromApLayer(gpName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

            ' Update the parameters
            m_gpUtilities.PackGPValue(valRaster, paramValue)
            ' Marks that a value was substituted, so validation is run again on the new values.
            updateParameters = True
        End If
        'if FlowDirectionGrid doesn't check out
        gpMessage = gpMessages.GetMessage(1)
        If gpMessage.IsError Then
            Dim valRaster As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim paramValue As IGPParameter = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)

            valRaster = m_gpUtilities.UnpackGPValue(paramValue)
            'call the helper function with assumption 0
            Dim gpName As String
            Dim apLayer As ApFramework9.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", gpName)
            ' The same fallback is applied to the flow direction input, using the FlowDirGrid
            ' layer.
            valRaster = ApConfigGP.GPValueFromApLayer(gpName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

            ' Update the parameters
            m_gpUtilities.PackGPValue(valRaster, paramValue)
            updateParameters = True
        End If
        If updateParameters = True Then
            ' Re-running makes the returned messages describe the substituted values rather than
            ' the rejected originals.
            gpMessages = m_gpUtilities.InternalValidate _
               (m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        ' Output properties are derived only when nothing is at error severity; warnings still
        ' allow it.
        If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim inRaster As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim valMask As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)

            inRaster = m_gpUtilities.UnpackGPValue(valMask)
            ' With an empty stream input there is nothing to derive the output from, so the output
            ' value is left as it is.
            If Not inRaster.IsEmpty Then

                ' Element 2 is the output stream link parameter, despite the variable's name.
                Dim cellSizeVal As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(paramvalues.Element(2), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                Dim outCellSize As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(cellSizeVal)

                ' Fills the output value from the environment and the input stream raster, then
                ' packs it back into the parameter so the tool shows it.
                ApConfigGP.UpdateOutputProperties(envMgr, inRaster, outCellSize)
                m_gpUtilities.PackGPValue(outCellSize, cellSizeVal)
            End If
        End If

        Return gpMessages

    End Function

    ''' <summary>
    ''' Repeats Validate's fallback, stops with errors if the required parameters are still invalid,
    ''' then computes, writes and records the result. All failures become messages, not exceptions.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Try
            ' Internally validate
            Dim updateParameters As Boolean = False
            ' The two False arguments make this validation report only and leave the values
            ' unchanged.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate _
              (m_parameters, paramvalues, False, False, envMgr)
            ' Any error at all, even on a parameter the code does not repair, causes a second
            ' validation below.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updateParameters = True
            End If

            'If the stream grid layer passed is not valid, check the default catalog
            Dim gpMessage As IGPMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                Dim valRaster As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim paramValue As IGPParameter = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)

                valRaster = m_gpUtilities.UnpackGPValue(paramValue)
                'call the helper function with assumption 0
                Dim apLayer As ApFramework9.ApLayer
                Dim gpName As String
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", gpName)
                valRaster = ApConfigGP.GPValueFromApLayer(gpName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Update the parameters
                m_gpUtilities.PackGPValue(valRaster, paramValue)
                updateParameters = True
            End If
            'if FlowDirectionGrid doesn't check out
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                Dim valRaster As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim paramValue As IGPParameter = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)

                valRaster = m_gpUtilities.UnpackGPValue(paramValue)
                'call the helper function with assumption 0
                Dim apLayer As ApFramework9.ApLayer
                Dim gpName As String
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", gpName)
                valRaster = ApConfigGP.GPValueFromApLayer(gpName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Update the parameters
                m_gpUtilities.PackGPValue(valRaster, paramValue)
                updateParameters = True
            End If
            'Check if the parameters were fixed. If not fixed, set error and get out with a message.
            If updateParameters = True Then
                gpMessages = m_gpUtilities.InternalValidate _
                    (m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused from here on to mean that a required parameter is still invalid.
            updateParameters = False
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                message.AddError(2, "in_stream_raster not defined properly.")
                updateParameters = True
            End If
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                updateParameters = True
            End If
            gpMessage = gpMessages.GetMessage(2)
            If gpMessage.IsError Then
                message.AddError(2, "out_link_raster not defined properly.")
                updateParameters = True
            End If
            ' Only the three required parameters stop the run here. The optional sink inputs are
            ' checked when they are decoded.
            If updateParameters Then
                Exit Sub
            End If
            Dim inStreamGridParam, inFlowDirGridParam, outStreamLinkParam, inSinkWatGridParam, inSinkLinkGridParam As IGPParameter
            Dim inStreamGridValue, inFlowDirGridValue, outStreamLinkValue, inSinkWatGridValue, inSinkLinkGridValue As IGPValue

            Dim bCheckWat As Boolean
            Dim bCheckLink As Boolean

            inStreamGridParam = paramvalues.Element(0)
            inStreamGridValue = m_gpUtilities.UnpackGPValue(inStreamGridParam)
            inFlowDirGridParam = paramvalues.Element(1)
            inFlowDirGridValue = m_gpUtilities.UnpackGPValue(inFlowDirGridParam)
            outStreamLinkParam = paramvalues.Element(2)
            outStreamLinkValue = m_gpUtilities.UnpackGPValue(outStreamLinkParam)
            inSinkWatGridParam = paramvalues.Element(3)
            inSinkWatGridValue = m_gpUtilities.UnpackGPValue(inSinkWatGridParam)
            inSinkLinkGridParam = paramvalues.Element(4)
            inSinkLinkGridValue = m_gpUtilities.UnpackGPValue(inSinkLinkGridParam)

            ' A Boolean starts as False, so bCheckWat ends up True only when no sink watershed
            ' raster was given. bCheckLink works the same way for the sink link raster.
            If inSinkWatGridValue Is Nothing Then
                bCheckWat = True
            ElseIf inSinkWatGridValue.IsEmpty Then
                bCheckWat = True
            End If

            If inSinkLinkGridValue Is Nothing Then
                bCheckLink = True
            ElseIf inSinkLinkGridValue.IsEmpty Then
                bCheckLink = True
            End If

            ' The configuration is loaded again here, after the fallbacks above have already used
            ' the copies loaded by ParameterInfo.
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' The configured raster folder is passed as the default location. The call below fills
            ' gdbName and rasterName from the output value.
            Dim strFilePath As String = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
            Dim gdbName As String
            Dim rasterName As String
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(outStreamLinkValue, gdbName, rasterName, strFilePath)

            Dim inFlowDirGrid As IRaster
            Dim inStreamGrid As IRaster
            Dim cellSize As String
            Dim rAEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
            ' A raster that cannot be decoded ends the run with an error message instead of an
            ' exception.
            inFlowDirGrid = m_gpUtilities.DecodeRaster(inFlowDirGridValue)

            If inFlowDirGrid Is Nothing Then
                message.AddError(2, "Could not open flow direction raster.")
                Exit Sub
            End If
            inStreamGrid = m_gpUtilities.DecodeRaster(inStreamGridValue)

            If inStreamGrid Is Nothing Then
                message.AddError(2, "Could not open stream raster.")
                Exit Sub
            End If
            'set spatial environment, i.e. mask, extent, etc.
            cellSize = ""
            rAEnv = ApHydro.RasterHelper.SetNewDefaultEnvironment(inFlowDirGrid, cellSize)

            Dim inHydroOp As IHydrologyOp = New RasterHydrologyOpClass
            ' Each stream segment between junctions receives its own value, taken from the stream
            ' and flow direction rasters.
            Dim inStreamLinkOut As IGeoDataset = inHydroOp.StreamLink(inStreamGrid, inFlowDirGrid)

            Dim pConOp As IConditionalOp = New RasterConditionalOpClass
            Dim pIsNull As IGeoDataset
            Dim pMathOps As ILogicalOp = New RasterMathOpsClass

            ' Three cases. With neither sink raster, links are left as they are. With only a sink
            ' link raster, it is the mask. With a sink watershed raster, that raster is the mask
            ' and any sink link raster is ignored.
            If bCheckWat = True Then
                If bCheckLink = False Then
                    'has input sink grid, is correct scenario
                    Dim inLinkGrid As IRaster = m_gpUtilities.DecodeRaster(inSinkLinkGridValue)
                    If inLinkGrid Is Nothing Then
                        message.AddError(2, "Could not open sink link raster.")
                        Exit Sub
                    End If

                    ' IsNull is true where the sink raster has no data. Con with no false input
                    ' keeps the link value there and gives NoData elsewhere. For example, a link
                    ' cell that lies in a sink cell with value 7 becomes NoData.
                    pIsNull = pMathOps.IsNull(inLinkGrid)

                    inStreamLinkOut = pConOp.Con(pIsNull, inStreamLinkOut)
                End If
            Else
                Dim inWatGrid As IRaster = m_gpUtilities.DecodeRaster(inSinkWatGridValue)
                If inWatGrid Is Nothing Then
                    message.AddError(2, "Could not open sink watershed raster.")
                    Exit Sub
                End If

                pIsNull = pMathOps.IsNull(inWatGrid)

                inStreamLinkOut = pConOp.Con(pIsNull, inStreamLinkOut)

            End If

            Dim outRasterDS As IRasterDataset
            Dim bOverWriteOutput As Boolean = m_geoProcessor.OverwriteOutput
            ' Writes the grid as gdbName\rasterName, replacing an existing grid only if the
            ' geoprocessor allows overwriting. cellSize comes back carrying error text.
            outRasterDS = ApHydro.RasterHelper.MakePermanentGrid(inStreamLinkOut, gdbName, rasterName, bOverWriteOutput, cellSize)

            ' A non-empty cellSize after the write is treated as a failure message and ends the
            ' run before the map or the configuration is touched.
            If cellSize <> "" Then
                message.AddError(2, cellSize)
                Exit Sub
            End If

            If m_gpUtilities.CanAddToMap Then
                ' The output is rebuilt as a raster layer value from the written path, so the map
                ' layer points at the grid that was actually written.
                outStreamLinkValue = m_gpUtilities.CreateParameterValue(gdbName & "\" & rasterName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outStreamLinkValue, outStreamLinkParam)
                m_gpUtilities.AddToMap(outStreamLinkValue, rasterName, False, Nothing)
                outStreamLinkParam.Value.SetAsText(gdbName & "\" & rasterName)
            End If

            'if project name is not empty, find the actual
            If Not m_ahdName = "" Then
                ApConfigGP.UpdateApLayerNode(inStreamGridValue, m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid")
                ApConfigGP.UpdateApLayerNode(inFlowDirGridValue, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid")
                ApConfigGP.UpdateApLayerNode(outStreamLinkValue, m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink")
                ApConfigGP.UpdateApLayerNode(inSinkLinkGridValue, m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink")
                ApConfigGP.UpdateApLayerNode(inSinkWatGridValue, m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed")
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
                outStreamLinkParam.Value.SetAsText(gdbName & "\" & rasterName)
            End If

        Catch ex As Exception
            ' The full exception text, with its stack, is reported as an error message instead of
            ' being rethrown, unlike in ParameterInfo.
            message.AddError(2, ex.ToString)

        End Try
    End Sub

End Class
