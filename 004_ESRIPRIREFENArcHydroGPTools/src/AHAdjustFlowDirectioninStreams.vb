' Wraps an Arc Hydro stream flow-direction adjustment as a geoprocessing tool with three raster
' parameters: a flow direction raster, a stream flow direction raster, and an output adjusted flow
' direction raster. ParameterInfo builds the parameter array in one of two modes chosen by
' m_iInitTool. While it is -9999 the array is generic and cached. Once UpdateParameters sets it to
' 0, the array is built from the Arc Hydro configuration. Validate and UpdateParameters fill
' defaults and derive output properties. Execute checks the Spatial Analyst license, maps each
' parameter value to a tagged ApLayer, and passes the collection to
' ArcHydroOp.AdjustFlowDirectioninStreams; the index fields it relies on are set only by
' ParameterInfo.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE

''' <summary>
''' Implements IGPFunction2, so the geoprocessing framework drives the tool through ParameterInfo,
''' Validate, UpdateParameters and Execute.
''' </summary>
Public Class AHAdjustFlowDirectioninStreams
    Implements IGPFunction2

    Dim m_metaDataFile As String = "AdjustFlowDirectionInStreams_archydro.xml" 'name of the medata file'
    Dim m_helpContextID As Long = 60030022 'the help topic ID in the help file.'
    ''' <summary>
    ''' Created with the instance; ParameterInfo recreates it only if it has become Nothing.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' First holds the array from ParameterInfo, then is replaced by the live paramvalues array in
    ''' UpdateParameters; Execute validates against whichever it holds.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Read only for its AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Dim m_geoProcessor As GeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath, set only when no program manager is
    ''' found in the map.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Map element name taken from the program manager's map; passed to every configured layer
    ''' lookup.
    ''' </summary>
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and overwritten by the node name that LoadXml returns when the
    ''' file is loaded directly.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' These three indexes are 0, 1 and 2, matching the order of the Add calls in ParameterInfo;
    ''' they stay 0 until ParameterInfo has run.
    ''' </summary>
    Dim m_flowDirIndex As Integer        'required
    Dim m_strfdrIndex As Integer        'required
    Dim m_streamSlopeFdrIndex As Integer        'output
    ''' <summary>
    ''' -9999 selects the generic, cached parameter definition; 0 selects the configuration-driven
    ''' one; the value is also passed to GetGPParameterFromApLayer.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache returned by later ParameterInfo calls for as long as m_iInitTool is nonzero.
    ''' </summary>
    Dim m_parametersInit As IArray

    Public Const ClassId As String = "07f90d9a-9a7c-4376-ac55-61e825ddb9d1"
    Public Const InterfaceId As String = "b9ce21e4-8c46-4043-880a-2822a67016d2"
    Public Const EventsId As String = "540ce13d-a98a-4723-800d-c157e40b2e12"


    ''' <summary>
    ''' FullName passes this value to AHGPFunctionFactory.GetFunctionName.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "AdjustFlowDirectionInStreams"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Adjust Flow Direction in Streams"
        End Get
    End Property

    ''' <summary>
    ''' Builds flow direction, stream flow direction and adjusted output parameters in that order;
    ''' the mode decides whether layer defaults come from the configuration or from bare placeholder
    ''' layers.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' In configuration mode, finds the program manager attached to the map; failing
                ' that, it loads ArcHydroTools.xml itself and keeps the returned node name.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If

                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr()
                        m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In generic mode a previously built array is returned unchanged, so the
                    ' parameters are built once.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim streamlineFC As IGPParameterEdit3 = New GPParameterClass()
                Dim flowDirGrid As IGPParameterEdit3 = New GPParameterClass()
                Dim flowDirPath As String
                Dim layer As ApLayer

                '**** input flowDirRaster ****'
                If (m_iInitTool = 0) Then
                    ' Looks up the configured FlowDirGrid layer; flowDirPath is passed to each
                    ' lookup and later handed to the output parameter.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                  "FlowDirGrid", flowDirPath, True, ApLayer.ApLayerType.LyrTypeUndefined, _
                  esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNone, ApLayer.ApHas.HasNone, Nothing)
                Else
                    ' Generic mode uses a placeholder layer carrying only the tag and the D8 flow
                    ' direction raster type, with no configuration access.
                    layer = New ApLayer
                    layer.TagName = "FlowDirGrid"
                    layer.LayerType = ApLayer.ApLayerType.LyrTypeRasterD8FDR
                End If
                ' Inputs receive an empty path as the first argument, unlike the output parameter
                ' below.
                flowDirGrid = ApConfigGP.GetGPParameterFromApLayer("", layer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(flowDirGrid)
                m_flowDirIndex = 0

                '**** input_stream_flowdir_raster ****'
                If (m_iInitTool = 0) Then
                    ' Same configured lookup as above, for the StreamFlowDir tag.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                          "StreamFlowDir", flowDirPath, True, ApLayer.ApLayerType.LyrTypeUndefined, _
                          esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNone, ApLayer.ApHas.HasNone, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "StreamFlowDir"
                    layer.LayerType = ApLayer.ApLayerType.LyrTypeRasterD8FDR
                End If
                streamlineFC = ApConfigGP.GetGPParameterFromApLayer("", layer, "Input_Stream_Flow_Direction_Raster", _
                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(streamlineFC)
                m_strfdrIndex = 1


                '******  output_stream_slope_flowdir_raster  *******
                If (m_iInitTool = 0) Then
                    ' Configured lookup for the FdrStrAdj tag that names the tool's output.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                          "FdrStrAdj", flowDirPath, True, ApLayer.ApLayerType.LyrTypeUndefined, _
                          esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNone, ApLayer.ApHas.HasNone, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "FdrStrAdj"
                    layer.LayerType = ApLayer.ApLayerType.LyrTypeRasterD8FDR
                End If

                ' The output parameter gets flowDirPath instead of an empty string; in generic
                ' mode flowDirPath is never assigned and is still Nothing.
                streamlineFC = ApConfigGP.GetGPParameterFromApLayer(flowDirPath, layer, _
                    "Output_Stream_Adjusted_Flow_Direction_Raster", _
                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                        esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(streamlineFC)
                m_streamSlopeFdrIndex = 2

                ' Only the generic array is cached; the configuration-driven array is rebuilt on
                ' every call.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If
                Return parameters

            Catch exc As Exception
                ' After logging, the property falls through and returns Nothing.
                ApConfig.Write2Log(exc.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection after every call, including the early return of the cached
                ' array.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' On the first call m_parameters is filled from ParameterInfo; with updateValues,
    ''' UpdateParameters runs first and may switch modes and replace m_parameters before
    ''' InternalValidate checks the values.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
            ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, Validate)
        Catch exc As Exception
            ApConfig.Write2Log(exc.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Failures come back as a single error message instead of an exception.
            errMsgs.AddError(2, exc.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        'first check the license for the Spatial Analyst extension
        Dim errMessage As String = ""
        Try
            ' The license check comes first; a non-empty errMessage ends the run before any
            ' parameter is read.
            RasterHelper.CheckSpatialAnalystLicense(errMessage)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim errFlag As Boolean
            ' At this stage errFlag only means some parameter failed, and decides whether a second
            ' validation is needed.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then errFlag = True

            ' Resolves the program manager and project name as ParameterInfo does, since the
            ' fallback lookups below need them.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' When the flow direction input fails validation, the configured FlowDirGrid layer is
            ' packed into its place instead.
            If gpMessages.GetMessage(m_flowDirIndex).IsError = True Then
                Dim gpParam As IGPParameter = paramvalues.Element(m_flowDirIndex)
                Dim m_ouValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim ouFolder As String
                Dim layer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                          "FlowDirGrid", ouFolder, True, ApLayer.ApLayerType.LyrTypeUndefined, _
                          esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNone, ApLayer.ApHas.HasNone, Nothing)
                m_ouValue = ApConfigGP.GPValueFromApLayer(ouFolder, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(m_ouValue, gpParam)
                errFlag = True
            End If
            ' Same fallback for the stream flow direction input, using the StreamFlowDir layer.
            If gpMessages.GetMessage(m_strfdrIndex).IsError = True Then
                Dim gpParam As IGPParameter = paramvalues.Element(m_strfdrIndex)
                Dim m_ouValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim ouFolder As String
                Dim layer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "StreamFlowDir", ouFolder, True, ApLayer.ApLayerType.LyrTypeUndefined, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.HasNone, ApLayer.ApHas.HasNone, Nothing)
                m_ouValue = ApConfigGP.GPValueFromApLayer(ouFolder, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(m_ouValue, gpParam)
                errFlag = True
            End If

            ' Revalidates only after a substitution, so the checks below see the substituted
            ' values.
            If errFlag Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' From here on errFlag means an input is still invalid after the fallback.
            errFlag = False

            If gpMessages.GetMessage(m_flowDirIndex).IsError = True Then
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
                errFlag = True
            End If

            If gpMessages.GetMessage(m_strfdrIndex).IsError = True Then
                message.AddError(2, "Input_Stream_Flow_Direction_Raster not defined properly.")
                errFlag = True
            End If

            If errFlag Then Return

            Dim parFlowDirGrid As IGPParameter = paramvalues.Element(m_flowDirIndex)
            Dim ouFlowDirGrid As IGPValue = m_gpUtilities.UnpackGPValue(parFlowDirGrid)

            Dim parStrFDR As IGPParameter = paramvalues.Element(m_strfdrIndex)
            Dim ouStrFDR As IGPValue = m_gpUtilities.UnpackGPValue(parStrFDR)


            Dim parStreamSlopeFdrGrid As IGPParameter = paramvalues.Element(m_streamSlopeFdrIndex)
            Dim ouStreamSlopeFdrGrid As IGPValue = m_gpUtilities.UnpackGPValue(parStreamSlopeFdrGrid)

            ' Maps each layer tag to its parameter value; Hashtable.Add throws on a repeated key,
            ' so the three tags must differ.
            Dim tableGPValue As Hashtable = New Hashtable
            Dim layers As ApLayers = New ApLayers()

            ' The two inputs are created with True; the output is created with False, a D8 flow
            ' direction type and CreationNew.
            Dim lyr As ApLayer = layers.Create("FlowDirGrid", True)
            layers.Add(lyr, lyr.TagName)
            tableGPValue.Add(lyr.TagName, ouFlowDirGrid)

            lyr = layers.Create("StreamFlowDir", True)
            layers.Add(lyr, lyr.TagName)
            tableGPValue.Add(lyr.TagName, ouStrFDR)

            lyr = layers.Create("FdrStrAdj", False, ApLayer.ApLayerType.LyrTypeRasterD8FDR, ApLayer.ApLayerCreation.CreationNew)
            layers.Add(lyr, lyr.TagName)
            tableGPValue.Add(lyr.TagName, ouStreamSlopeFdrGrid)

            ' The spatial reference comes from the flow direction input; a value that does not
            ' implement IDEGeoDataset raises an InvalidCastException, which the outer Catch
            ' reports.
            Dim spRef As ISpatialReference = CType(ouFlowDirGrid, IDEGeoDataset).SpatialReference
            ' Resolves the tagged layers against the configuration and returns a new collection;
            ' problems come back through errMessage rather than an exception.
            layers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, tableGPValue, errMessage, spRef, "", False)

            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Return
            End If

            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Return
            End If

            'Call the main function to do the calculation.'
            Dim progDebugLevel As Integer = m_apProgMgr.GetProgDebug(m_configNodeName, "")
            ' Sets the shared debug level before the main call so that call sees the configured
            ' value.
            ApConfigBasic.ProgDebugLevel = progDebugLevel
            ' Errors from the adjustment come back in errMessage; progress and cancel go through
            ' trackcancel and message.
            ArcHydroOp.AdjustFlowDirectioninStreams(layers, progDebugLevel, trackcancel, message, errMessage)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            ' The output value is rebuilt as a raster layer from the FdrStrAdj layer's
            ' FullDataPathFC and packed back into the output parameter.
            If m_gpUtilities.CanAddToMap Then
                lyr = layers.GetApLayerByTagName("FdrStrAdj")
                ouStreamSlopeFdrGrid = m_gpUtilities.CreateParameterValue(lyr.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(ouStreamSlopeFdrGrid, parStreamSlopeFdrGrid)
                ' The layer is added and symbolized only when the geoprocessor's AddOutputsToMap
                ' setting is on.
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(ouStreamSlopeFdrGrid, lyr.Name, False, Nothing)
                    Call ApConfigGP.ApplySymbology(m_apProgMgr, lyr)
                End If
                ' The parameter text is set to the output path whether or not the layer was added.
                parStreamSlopeFdrGrid.Value.SetAsText(lyr.FullDataPathFC)

            End If
        Catch exc As Exception
            ' Any exception becomes an error message with the full exception text.
            message.AddError(2, exc.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Opens the folder at pathName through the raster workspace factory and returns it as
    ''' IRasterWorkspace2; the factory raises an error if the folder cannot be opened.
    ''' </summary>
    Public Function createRasterWorkspace(ByVal pathName As String) As IRasterWorkspace2
        Dim workspaceFactory As IWorkspaceFactory = CType(New RasterWorkspaceFactoryClass(), IWorkspaceFactory)
        Dim workspace As IWorkspace = workspaceFactory.OpenFromFile(pathName, 0)
        Return CType(workspace, IRasterWorkspace2)
    End Function

    ''' <summary>
    ''' Builds a new AHGPFunctionFactory on every call and asks it for the name object matching
    ''' Name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName(Me.Name)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked only when Execute runs.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing supplies no custom dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Non-interface entry point that forwards directly to Execute.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, _
                    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Forwards to IsLicensed, so it also always returns True.
    ''' </summary>
    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    ''' <summary>
    ''' Reads Messages.IsError and leaves the messages unchanged; any exception is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Messages.IsError()
        Catch exc As Exception
            ApConfig.Write2Log(exc.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The first call switches to configuration mode and rebuilds the parameters. It then copies
    ''' configured default text into empty values from the start of the array, stopping at the first
    ''' value that already has text. For example, with parameter 0 empty and parameter 1 set, only
    ''' parameter 0 gets a default and parameter 2 is left as it is.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            Dim gpParameter As IGPParameter
            Dim dvalue As IGPValue

            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim i As Integer
                    For i = 0 To m_parameters.Count - 1
                        Dim param As IGPParameter3 = paramvalues.Element(i)
                        Dim inValue As IGPValue = m_gpUtilities.UnpackGPValue(param)
                        If inValue.GetAsText <> "" Then Exit For
                        gpParameter = m_parameters.Element(i)
                        Dim dValue2 As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                        inValue.SetAsText(dValue2.GetAsText())
                        m_gpUtilities.PackGPValue(inValue, param)
                    Next
                End If

            End If
            ' From here on m_parameters is the live value array, so later validation checks
            ' against it.
            m_parameters = paramvalues
            gpParameter = paramvalues.Element(m_flowDirIndex) 'Input_Flow_Direction_Raster'
            dvalue = m_gpUtilities.UnpackGPValue(gpParameter)
            ' Output properties are derived from the flow direction input only when that input is
            ' not empty, then packed into the output parameter.
            If Not dvalue.IsEmpty Then
                Dim gpparam1 As IGPParameter = paramvalues.Element(m_streamSlopeFdrIndex)
                Dim dvalue1 As IGPValue = m_gpUtilities.UnpackGPValue(gpparam1)
                Call ApConfigGP.UpdateOutputProperties(pEnvMgr, dvalue, dvalue1)
                m_gpUtilities.PackGPValue(dvalue1, gpparam1)
            End If

        Catch exc As Exception
            ApConfig.Write2Log(exc.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Non-interface entry point that forwards directly to Validate.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
