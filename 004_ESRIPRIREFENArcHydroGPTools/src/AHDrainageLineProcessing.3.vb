' Turns a stream link raster and a flow direction raster into a drainage line feature class,
' registered as a geoprocessing tool. ParameterInfo reads the Arc Hydro document and project names
' from the geoprocessor environment and loads that document's configuration. It then builds three
' parameters from the configured StreamLink, FlowDirGrid and DrainageLine layers. Validate and
' Execute both replace any failing input with the value of its configured layer and then validate
' again. Execute converts the stream raster to lines, cleans up the features, adds and fills the
' HydroID and GridID fields, links each line downstream, and saves the updated layer settings back
' to the document.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Xml
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ApFramework9
Imports ESRI.PRIREFEN.ApHydro

<ComClass("0f51bbdd-c1ee-4342-ab91-cbbee6985578", "fa6f9793-7424-40b4-a1a9-f2d7d2834fdf", "5eda6352-37b5-4e8b-a7d3-c638779d19ad"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDrainageLineProcessing")> _
Public Class AHDrainageLineProcessing
    Implements IGPFunction

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DrainageLineProcessing_archydro.xml"
    ''' <summary>
    ''' Held as a Long but narrowed with CInt in HelpContext; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030007
    ''' <summary>
    ''' Set from the "ahdocument" environment value, possibly replaced by CheckAndCreateAHD, and
    ''' used as the file the configuration is loaded from and saved back to.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Created in ParameterInfo and created again in Execute; Validate's default-filling reads
    ''' layers through whichever instance was made last.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; every layer lookup and the final save are keyed on it.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Filled lazily on the first Validate call; Execute validates against it and does not build it
    ''' itself.
    ''' </summary>
    Private m_parameters As IArray
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor

#Region "IGPFunction Members"
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "DrainageLineProcessing"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Drainage Line Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim nameObject As IName

            Dim factory As New AHGPFunctionFactory
            ' Looks the function up by the same string that Name returns, so the two must stay
            ' identical.
            nameObject = (CType(factory, IGPFunctionFactory)).GetFunctionName("DrainageLineProcessing")
            Return nameObject
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Narrowed from the Long field; see its comment.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing 'Return no dialog
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Both environment values are read fresh on every call, so the parameters follow
                ' the current Arc Hydro document and project.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' The returned node name identifies the loaded configuration for all later
                ' GetApLayer calls.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim parameterArray As IArray = New ArrayClass
                Dim layerName As String = Nothing
                Dim streamLinkLayer As ApLayer
                Dim gpInStreamLink As IGPParameterEdit
                ' Each GetApLayer call receives layerName; only the output parameter passes it on
                ' as a default name, while the two inputs pass an empty string.
                streamLinkLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", layerName)
                gpInStreamLink = ApConfigGP.GetGPParameterFromApLayer("", streamLinkLayer, "in_link_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                ' Order is fixed: index 0 is the stream link raster, 1 the flow direction raster,
                ' 2 the output features; Validate and Execute read parameters by these indices.
                parameterArray.Add(gpInStreamLink)

                Dim flowDirLayer As ApLayer
                Dim gpInFlowDirection As IGPParameterEdit
                flowDirLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName)
                gpInFlowDirection = ApConfigGP.GetGPParameterFromApLayer("", flowDirLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(gpInFlowDirection)

                Dim drainageLineLayer As ApLayer
                Dim gpOutDrainageLine As IGPParameterEdit
                drainageLineLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", layerName)
                gpOutDrainageLine = ApConfigGP.GetGPParameterFromApLayer(layerName, drainageLineLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                parameterArray.Add(gpOutDrainageLine)
                Return parameterArray
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        ' Because m_parameters stays Nothing after a failed ParameterInfo, the next Validate call
        ' builds the parameters again.
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilitiesClass
        End If
        Dim updateParameters As Boolean = False
        ' Message i describes parameter i, so GetMessage(0) and GetMessage(1) below refer to the
        ' two input rasters.
        Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Dim gpMessage As IGPMessage
        Dim aoi As IGPValue
        Dim layerName As String = Nothing

        gpMessage = gpMessages.GetMessage(0)
        ' A failing stream link value is overwritten with the configured StreamLink layer, so the
        ' tool can fall back to the project's default input.
        If gpMessage.IsError Then
            Dim gpParam As IGPParameter
            gpParam = paramvalues.Element(0)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim streamLinkLayer As ApLayer
            streamLinkLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", layerName)
            ' layerName is the value returned by the GetApLayer call just above, so the default
            ' value names that layer.
            aoi = ApConfigGP.GPValueFromApLayer(layerName, streamLinkLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(aoi, gpParam)
            updateParameters = True

        End If
        gpMessage = gpMessages.GetMessage(1)
        ' Same fallback for the flow direction raster, using the FlowDirGrid layer.
        If gpMessage.IsError Then
            Dim gpParam As IGPParameter
            gpParam = paramvalues.Element(1)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim flowDirLayer As ApLayer
            flowDirLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName)
            aoi = ApConfigGP.GPValueFromApLayer(layerName, flowDirLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(aoi, gpParam)
            updateParameters = True

        End If
        ' Validation runs again only after a substitution, so the returned messages describe the
        ' values actually in place.
        If updateParameters Then
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        ' Output properties are derived only when nothing is in error and the stream link input
        ' has a value; otherwise the output is left as entered.
        If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim pGPParameter As IGPParameter = paramvalues.Element(0)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
            If Not pGPValue.IsEmpty Then
                Dim pOutParam As IGPParameter = paramvalues.Element(2)
                Dim pOutValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutParam)
                ' The output value is updated in place from the environment settings and then
                ' packed back into parameter 2.
                ApConfigGP.UpdateOutputProperties(envMgr, pOutValue, pOutValue)
                m_gpUtilities.PackGPValue(pOutValue, pOutParam)
            End If

        End If

        Return gpMessages
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            '' check if all the inputs have good values.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Any error at all, including one only on the output, causes the second validation
            ' below even when no input was replaced.
            Dim updateParameters As Boolean = False
            Dim gpMessage As IGPMessage
            Dim aoi As IGPValue
            Dim layerName As String = Nothing
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updateParameters = True
            End If

            ' Same default-layer fallback as in Validate, applied here because Execute can run
            ' without a matching Validate pass.
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                Dim gpParam As IGPParameter
                gpParam = paramvalues.Element(0)
                Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim streamLinkLayer As ApLayer
                streamLinkLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", layerName)
                aoi = ApConfigGP.GPValueFromApLayer(layerName, streamLinkLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aoi, gpParam)
                updateParameters = True

            End If
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                Dim gpParam As IGPParameter
                gpParam = paramvalues.Element(1)
                Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim flowDirLayer As ApLayer
                flowDirLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName)
                aoi = ApConfigGP.GPValueFromApLayer(layerName, flowDirLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aoi, gpParam)
                updateParameters = True

            End If
            If updateParameters Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            Dim IsRequired As Boolean = False

            ' Each parameter still in error after the fallback gets its own message, so the user
            ' sees every bad input at once before the tool stops.
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                message.AddError(2, "in_link_raster not defined properly.")
                IsRequired = True
            End If
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                IsRequired = True
            End If

            gpMessage = gpMessages.GetMessage(2)
            If gpMessage.IsError Then
                message.AddError(2, "out_drainageline_features not defined properly.")
                IsRequired = True
            End If

            If IsRequired Then
                Return
            End If
            '' executing code when things looks good.
            Dim streamlinkParam As IGPParameter = paramvalues.Element(0)
            Dim pStreamLinkValue As IGPValue = m_gpUtilities.UnpackGPValue(streamlinkParam)
            Dim flowDirectionParam As IGPParameter = paramvalues.Element(1)
            Dim pFlowDirectionValue As IGPValue = m_gpUtilities.UnpackGPValue(flowDirectionParam)
            Dim outDrainageLineParam As IGPParameter = paramvalues.Element(2)
            Dim outDrainageLineValue As IGPValue = m_gpUtilities.UnpackGPValue(outDrainageLineParam)

            ''  Preparing for execute
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

            ' The configuration is loaded again here so the layer changes saved at the end are
            ' written into the current document.
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim projLocation As String
            ' The project's vector location is handed to the path helper as the project location
            ' for the output.
            projLocation = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)
            Dim drainageLineFeatureLayer As ApLayer
            drainageLineFeatureLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", layerName)
            Dim outFCPath As String = Nothing
            Dim outFCName As String = Nothing
            ' Splits the output value into a workspace path and a feature class name; later steps
            ' join them back as outFCPath & "\" & outFCName.
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(outDrainageLineValue, outFCPath, outFCName, projLocation)

            ' The layer object and the stored configuration node are both pointed at the new
            ' output, with outFCName used for both name arguments; the node change is persisted by
            ' SaveNode2File near the end.
            ApConfigGP.UpdateApLayer(m_apProgMgr, drainageLineFeatureLayer, outFCName, outFCName, outFCPath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", outFCName, outFCName, outFCPath, "")

            ' An existing output is removed only when overwriting is enabled.
            If m_geoProcessor.OverwriteOutput AndAlso m_gpUtilities.Exists(outDrainageLineValue) Then
                m_gpUtilities.Delete(outDrainageLineValue)
            End If

            ' The caller's AddOutputsToMap setting is saved, forced on for the conversion, and
            ' restored right after it.
            Dim addOutputToMap As Boolean = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = True

            ' StreamToFeature_sa arguments in order: stream raster, flow direction raster, full
            ' output path, and NO_SIMPLIFY, which keeps the line shapes unsimplified.
            Dim aVarArray As IVariantArray = New VarArray
            aVarArray.Add(pStreamLinkValue.GetAsText)
            aVarArray.Add(pFlowDirectionValue.GetAsText)
            aVarArray.Add(outFCPath & "\" & outFCName)
            aVarArray.Add("NO_SIMPLIFY")

            m_geoProcessor.Execute("StreamToFeature_sa", aVarArray, trackcancel)
            m_geoProcessor.AddOutputsToMap = addOutputToMap

            Dim drainageLineFC As IFeatureClass = m_gpUtilities.OpenDatasetFromLocation(outFCPath & "\" & outFCName)
            Dim strMsg As String = ""
            ' Cleanup works on the GRID_CODE field that StreamToFeature_sa writes; a non-empty
            ' strMsg is treated as failure and stops the tool.
            ArcHydroOp.CleanUpStreamFeatures(drainageLineFC, "GRID_CODE", trackcancel, message, strMsg)

            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Return
            End If

            ' The GridID field's configured name is fetched here, and that name becomes the target
            ' field of CalculateField below.
            Dim gridCodeField As ApField = drainageLineFeatureLayer.Fields.GetApFieldByTagName("GridID")
            '' add HydroID and GridID fields.
            If Not ApConfigGP.AddFieldGP(drainageLineFeatureLayer, "HydroID", strMsg) Then
                message.AddError(2, strMsg)
                Return
            End If
            If Not ApConfigGP.AddFieldGP(drainageLineFeatureLayer, "GridID", strMsg) Then
                message.AddError(2, strMsg)
                Return
            End If
            '' assign hydroID to the drainagelines
            aVarArray = New VarArray
            aVarArray.Add(outFCPath & "\" & outFCName)
            ' Second argument for AssignHydroID_archydro is left empty.
            aVarArray.Add("")
            m_geoProcessor.Execute("AssignHydroID_archydro", aVarArray, trackcancel)
            '' assign GRID_CODE to GridID
            aVarArray = New VarArray
            aVarArray.Add(outFCPath & "\" & outFCName)
            aVarArray.Add(gridCodeField.Name)
            ' The bracketed expression copies each feature's GRID_CODE value into the GridID
            ' field.
            aVarArray.Add("[GRID_CODE]")
            m_geoProcessor.Execute("CalculateField_management", aVarArray, trackcancel)

            '' assign downstream drainage lines.
            aVarArray = New VarArray
            aVarArray.Add(outFCPath & "\" & outFCName)
            ' Runs last on the finished features, after HydroID and GridID have been filled.
            m_geoProcessor.Execute("FindNextDownstreamLine_archydro", aVarArray, trackcancel)

            ' Writes the configuration node, including the updated DrainageLine layer path, back
            ' to the Arc Hydro document.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ' The output parameter is set to the path actually written, which may differ from what
            ' was entered.
            outDrainageLineParam.Value.SetAsText(outFCPath & "\" & outFCName)

        Catch ex As Exception
            ' Any exception is reported with its full text as a tool error instead of being thrown
            ' to the caller.
            message.AddError(2, ex.ToString)
            Return
        Finally

        End Try
    End Sub

#End Region
End Class
