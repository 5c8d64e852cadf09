Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
''' <summary>
''' Combine LINKS and STREAMs
''' </summary>
''' <remarks></remarks>
<ClassInterface(ClassInterfaceType.None), Guid("1736d3fa-bc57-4a59-bc7c-4d256b2825b7")> _
Public Class AHCombineStreamLinkAndSinkLink
    Implements IGPFunction2
    Private m_metaDataFile As String = "CombineStreamLinkAndSinkLink_archydro.xml"
    ''' <summary>
    ''' Stored as Long but narrowed to Integer by HelpContext; 60030017 is well inside the Int32
    ''' range, so the conversion cannot overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60030017
    ''' <summary>
    ''' Created lazily in ParameterInfo (configuration mode) or in Validate; Execute uses it without
    ''' a check, so it relies on Validate having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter array passed to InternalValidate as the reference set; first filled from
    ''' ParameterInfo, then replaced by the live paramvalues in UpdateParameters.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Used only to read AddOutputsToMap at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager for the Arc Hydro configuration, taken from the current map when one exists,
    ''' otherwise loaded from ArcHydroTools.xml; ParameterInfo and Execute both reset it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and overwritten with the return value of LoadXml when no manager
    ''' is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    'input parameters
    Private m_streamLinkIndex As Integer
    ''' <summary>
    ''' Positions are assigned in ParameterInfo and must match the order of the Add calls there;
    ''' UpdateParameters and Execute read paramvalues by these indexes.
    ''' </summary>
    Private m_sinkLinkIndex As Integer
    Private m_drainagelineIndex As Integer
    'output parameters
    Private m_linkIndex As Integer
    'intial tool
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Array built by the first ParameterInfo call while m_iInitTool is still -9999; later calls in
    ''' that mode return this same object instead of rebuilding.
    ''' </summary>
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray

    Public Const ClassId As String = "1736d3fa-bc57-4a59-bc7c-4d256b2825b7"
    Public Const InterfaceId As String = "914c7e3f-af3c-488f-8d47-912aa35078d2"
    Public Const EventsId As String = "be4feb40-b047-40f1-b960-cd3d13d1ed13"

#Region "Arc Hydro Help Interface"
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' Narrowing conversion of the Long field; safe for the current constant.
            Return CType(m_helpContextID, Integer)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked instead at the start of
    ''' Execute, which adds an error and stops when it is missing.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public Function IsLicensed1() As Boolean
        Return False
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CombineStreamLinkAndSinkLink"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks the tool up in the factory by the same string that Name returns, so the two
            ' must stay identical.
            Return CType(CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("CombineStreamLinkAndSinkLink"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            'here we can have the tool name like taudem 5.0 etc
            Return "Combine Stream Link and Sink Link"
        End Get
    End Property
    ''' <summary>
    ''' Builds the parameter array; in placeholder mode it returns the cached array when one exists,
    ''' and on any exception it logs and returns Nothing, which UpdateParameters checks for.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray
                Dim outParam As IGPParameterEdit3
                Dim inParam As IGPParameterEdit3
                Dim apLayer As ApLayer
                Dim outTagsAhGpVariableFullPath As String

                ' Zero means UpdateParameters has run its one-time initialization, so real
                ' configuration lookups are used; any other value means placeholder mode.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    ' Tries the manager stored with the current map; if absent, a new manager
                    ' loads ArcHydroTools.xml from the application path and its LoadXml result
                    ' becomes the configuration node name.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The project name is set only in this branch; after a fresh XML load it
                        ' keeps whatever value it had before.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                [paramArray] = New ESRI.ArcGIS.esriSystem.Array
                inParam = New GPParameter

                outParam = New GPParameter


                'input stream link raster
                If m_iInitTool = 0 Then
                    ' Configuration lookup of the layer tagged StreamLink; the same call pattern
                    ' is repeated for each tag below.
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "StreamLink", outTagsAhGpVariableFullPath, True, ApLayer.ApLayerType.AhUnknown, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                Else
                    ' Placeholder layer carrying only a tag and a raster-file type, enough for
                    ' GetGPParameterFromApLayer to build a typed parameter without reading
                    ' configuration.
                    apLayer = New ApLayer
                    apLayer.TagName = "StreamLink"
                    apLayer.LayerType = ApLayer.ApLayerType.AhRasterFile
                End If
                ' Input parameters get an empty default path string; only the output parameter
                ' receives outTagsAhGpVariableFullPath.
                inParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "Input_Stream_Link_Raster",
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                m_iInitTool)
                [paramArray].Add(inParam)
                ' Execute also reads positions 0 and 1 literally when checking validation
                ' messages, so reordering these parameters would break that check as well.
                m_streamLinkIndex = 0


                'input sink link raster
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "SinkLink", outTagsAhGpVariableFullPath, True, ApLayer.ApLayerType.AhUnknown, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                Else
                    apLayer = New ApLayer
                    apLayer.TagName = "SinkLink"
                    apLayer.LayerType = ApLayer.ApLayerType.AhRasterFile
                End If
                inParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "Input_Sink_Link_Raster", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                m_iInitTool)
                [paramArray].Add(inParam)
                m_sinkLinkIndex = 1

                'output link raster
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "LinkGrid", outTagsAhGpVariableFullPath, True, ApLayer.ApLayerType.AhUnknown, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                Else
                    apLayer = New ApLayer
                    apLayer.TagName = "LinkGrid"
                    apLayer.LayerType = ApLayer.ApLayerType.AhRasterFile
                End If
                ' The path variable passed here is the one left by the LinkGrid lookup just above,
                ' since it is the most recent GetApLayer call.
                outParam = ApConfigGP.GetGPParameterFromApLayer(outTagsAhGpVariableFullPath, apLayer, "Output_Link_Raster",
                esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, _
                m_iInitTool)
                [paramArray].Add(outParam)
                m_linkIndex = 2

                'input drainage line feature class
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "DrainageLine", outTagsAhGpVariableFullPath, True, ApLayer.ApLayerType.AhUnknown, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                Else
                    apLayer = New ApLayer
                    apLayer.TagName = "DrainageLine"
                    apLayer.LayerType = ApLayer.ApLayerType.AhFc
                End If
                ' Drainage line is the only optional parameter and is typed as a feature class
                ' rather than a raster.
                inParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "Input_Drainage_Line_Feature_Class", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, _
                m_iInitTool)

                ' Cleared so the optional input starts empty even when configuration supplies a
                ' layer for it.
                inParam.Value = Nothing 'Do not give it a value
                [paramArray].Add(inParam)
                m_drainagelineIndex = 3


                ' Only placeholder mode caches; in configuration mode each call rebuilds the array
                ' from the current configuration.
                If m_iInitTool <> 0 Then
                    m_parametersInit = [paramArray]
                End If
                Return [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every exit, including the early return of the cached array, forcing a
                ' full collection and waiting for finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' On the first call m_iInitTool is still -9999, so this builds and caches the
            ' placeholder parameters.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Defaults are filled before internal validation, so validation sees the updated
            ' values.
            If (updateValues = True) Then UpdateParameters(paramvalues, envMgr)

            Dim ms As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Requires m_gpUtilities, which is created here when no update has yet caused
            ' ParameterInfo to create it.
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
            ' Checks the user values against m_parameters; the resulting messages are then passed
            ' to UpdateMessages and returned to the caller.
            ms = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, ms)
            Return ms
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception is returned as a single error message with code 2 rather than
            ' propagated.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Nothing
    End Function

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If (Messages.IsError()) Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim paramOut As IGPParameter
            Dim paramvalue As IGPValue

            ' Runs once per tool instance: switching the flag to 0 puts ParameterInfo into
            ' configuration mode for the call on the next line and for any later calls.
            If m_iInitTool <> 0 Then 'make sure we do this only once after tool starts
                m_iInitTool = 0
                'initialize and populate default path, filename and output spatial unit fc from
                'the first found spatial unit fc is updated
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim i As Integer
                    ' Copies configuration defaults into empty user values in order, stopping at
                    ' the first value that already has text. For example, if parameter 0 is empty
                    ' and parameter 1 has text, only parameter 0 gets a default and parameters 2
                    ' and 3 stay as they are.
                    For i = 0 To m_parameters.Count - 1
                        ' Assumes paramvalues has at least as many elements as m_parameters.
                        Dim ipParam As ESRI.ArcGIS.Geoprocessing.IGPParameter3 = paramvalues.Element(i)
                        Dim ipGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
                        ipGPValue = m_gpUtilities.UnpackGPValue(ipParam)
                        If ipGPValue.GetAsText() <> "" Then 'exit since we have reloaded the values
                            Exit For
                        Else
                            paramOut = m_parameters.Element(i)
                            paramvalue = m_gpUtilities.UnpackGPValue(paramOut)
                            ' Default text comes from the configuration-built parameter at the
                            ' same index and is packed back into the user parameter.
                            ipGPValue.SetAsText(paramvalue.GetAsText)
                            m_gpUtilities.PackGPValue(ipGPValue, ipParam)
                        End If
                    Next
                End If
            End If

            Dim outParamIndice As Integer
            ' From here on the live values are the reference set for later InternalValidate calls.
            m_parameters = paramvalues

            'SL
            paramOut = paramvalues.Element(m_streamLinkIndex)
            paramvalue = m_gpUtilities.UnpackGPValue(paramOut)
            ' Only the stream link drives the output settings; a change to the sink link or
            ' drainage line does not update the output here.
            If Not paramvalue.IsEmpty Then

                'update the output link raster based on the stream link raster
                Dim outParamFC As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim outValueFC As IGPValue
                'set up output, which is link raster
                outParamIndice = m_linkIndex
                outParamFC = paramvalues.Element(outParamIndice)
                outValueFC = m_gpUtilities.UnpackGPValue(outParamFC)
                ' Derives the output link raster properties from the environment and the stream
                ' link value, then the modified value is packed back into the output parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, paramvalue, outValueFC)

                'pack it back 
                m_gpUtilities.PackGPValue(outValueFC, outParamFC)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim errMsg As String

        Try
            'check first on spatial analyst
            Call RasterHelper.CheckSpatialAnalystLicense(errMsg)
            ' A missing Spatial Analyst license stops the tool before any validation or data
            ' access.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            Dim ms As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Validation without updating values; any remaining error marks the run for a second
            ' validation pass.
            ms = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)  'internal validate and check if error condition remained, fix it.
            Dim retry As Boolean 'see if there are retriable errors
            If (ms.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError) Then
                retry = True
            End If
            ' Repeats the ParameterInfo manager lookup so the configuration name and project name
            ' used by the lookups below reflect the current map.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim hydPar As IGPParameter
            Dim hydValue As IGPValue
            Dim apLayer As ApLayer

            'input
            Dim outParamFCTag As String

            'path function of gptoolbox or dialog, only function of dialog at 9.2
            If (ms.GetMessage(0).IsError = True) Then
                ' When the stream link failed validation, it is replaced by the configured
                ' StreamLink layer; only the two inputs are refilled this way, not the output or
                ' drainage line.
                hydPar = paramvalues.Element(0)
                hydValue = m_gpUtilities.UnpackGPValue(hydPar)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                "StreamLink", outParamFCTag, True, ApLayer.ApLayerType.AhUnknown, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                ' Builds the replacement value from the path returned by GetApLayer, then packs it
                ' into the user parameter.
                hydValue = ApConfigGP.GPValueFromApLayer(outParamFCTag, apLayer, _
                esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(hydValue, hydPar)
                retry = True
            End If
            If (ms.GetMessage(1).IsError = True) Then
                hydPar = paramvalues.Element(1)
                hydValue = m_gpUtilities.UnpackGPValue(hydPar)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                "SinkLink", outParamFCTag, True, ApLayer.ApLayerType.AhUnknown, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                hydValue = ApConfigGP.GPValueFromApLayer(outParamFCTag, apLayer, _
                esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(hydValue, hydPar)
                retry = True
            End If

            'do a retry if we have updated inputs
            If (retry = True) Then
                ' Revalidates only when an error was found or an input was refilled, so the checks
                ' below see the refilled values.
                ms = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'check if we have validation errors
            retry = False
            ' After the second pass only stream and sink link errors abort the run; errors on the
            ' output or drainage line are not checked here.
            If (ms.GetMessage(0).IsError = True) Then
                message.AddError(2, "Input_Stream_Link_Raster not defined properly.")
                retry = True
            End If
            If (ms.GetMessage(1).IsError = True) Then
                message.AddError(2, "Input_Sink_Link_Raster not defined properly.")
                retry = True
            End If

            If retry Then
                Exit Sub
            End If

            'hydValue from input
            Dim pParam As IGPParameter = paramvalues.Element(m_streamLinkIndex)
            Dim streamLinkValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_sinkLinkIndex)
            Dim sinkLinkValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            Dim linkParam As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim linkGridValue As IGPValue = m_gpUtilities.UnpackGPValue(linkParam)

            pParam = paramvalues.Element(m_drainagelineIndex)
            Dim drainagelineFCValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            'this function only takes ApLayers as inputs, so here we just prepare ApLayers
            'by getting full path of the hydValue.
            Dim hPara As Hashtable
            ' Maps each tag to its GP value; the ApLayers collection uses the same tags as keys,
            ' so GetApLayersByGPValueCollection can pair each layer with its value.
            hPara = New Hashtable
            Dim apLayers As New ApLayers
            apLayer = apLayers.Create("StreamLink")
            apLayers.Add(apLayer, apLayer.TagName)
            hPara.Add(apLayer.TagName, streamLinkValue)

            apLayer = apLayers.Create("SinkLink")
            apLayers.Add(apLayer, apLayer.TagName)
            hPara.Add(apLayer.TagName, sinkLinkValue)

            Dim field As ApField, pFields As ApFields
            ' The LinkGrid layer is created with False as a second argument, unlike the other
            ' tags, and no fields are added to it.
            apLayer = apLayers.Create("LinkGrid", False)
            pFields = apLayer.Fields
            apLayers.Add(apLayer, apLayer.TagName)
            hPara.Add(apLayer.TagName, linkGridValue)

            apLayer = apLayers.Create("DrainageLine")
            pFields = apLayer.Fields
            ' The drainage line layer must have an integer GRIDID field, marked required.
            field = pFields.Create("GRIDID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            pFields.Add(field, field.Name)
            apLayers.Add(apLayer, apLayer.TagName)
            hPara.Add(apLayer.TagName, drainagelineFCValue)

            'get full path and full pathed fc object class pair for each
            Dim pAhLayers As ApLayers
            ' errMsg is still empty after the license check passed; any text set by this call
            ' aborts before the operation runs.
            pAhLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
            apLayers, hPara, errMsg, Nothing, "")

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' Performs the combination on the resolved layers, reporting progress and cancellation
            ' through trackcancel and message, and errors through errMsg.
            ArcHydroOp.CombineStreamLinkAndSinkLink(pAhLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)

            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' The result is added to the map only when both the utilities and the geoprocessor
            ' settings allow it.
            If (m_gpUtilities.CanAddToMap = True AndAlso m_geoProcessor.AddOutputsToMap = True) Then
                apLayer = pAhLayers.GetApLayerByTagName("LinkGrid")
                ' Rebuilds the output value from the resolved full data path and packs it back, so
                ' the tool output points at the raster actually written.
                linkGridValue = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(linkGridValue, linkParam)
                m_gpUtilities.AddToMap(linkGridValue, apLayer.Name)
                ApConfigGP.ApplySymbology(m_apProgMgr, apLayer) 'apply symbology

                ' Sets the same path text directly on the parameter value after the layer is added
                ' and symbolized.
                linkParam.Value.SetAsText(apLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Unexpected exceptions become an error message containing the full exception text, so
            ' Execute itself never throws.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

#End Region

End Class
