' Wraps the Arc Hydro drainage-line operation as an ArcGIS geoprocessing tool that turns a stream
' link raster and a flow direction raster into a drainage line feature class. ParameterInfo
' defines three parameters at fixed positions 0, 1 and 2, and the index fields it sets are how
' Validate, UpdateParameters and Execute find each value again. The tool has two modes keyed by
' m_iInitTool. Before the first UpdateParameters call it builds bare placeholder layers and caches
' the array; after that it resolves layers from the Arc Hydro XML configuration and the current
' map. Execute validates the values, fills empty inputs from the configuration, collects
' everything into a tag-keyed layer set, runs ApHydro.ArcHydroOp.DrainageLineProcessing and can
' add the result to the map.
Imports ESRI.PRIREFEN.ArcHydro.Toolbox
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster

''' <summary>
''' Instances keep mutable state between framework calls, including the configuration manager, the
''' parameter arrays and the mode flag, so the order in which ParameterInfo, UpdateParameters,
''' Validate and Execute run changes what each one sees.
''' </summary>
Public Class AHDrainageLineProcessing
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


    Public Const ClassId As String = "0f51bbdd-c1ee-4342-ab91-cbbee6985578"
    Public Const InterfaceId As String = "fa6f9793-7424-40b4-a1a9-f2d7d2834fdf"
    Public Const EventsId As String = "5eda6352-37b5-4e8b-a7d3-c638779d19ad"

    Private m_metaDataFile As String = "DrainageLineProcessing_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; 60030007 is below
    ''' Integer.MaxValue (2147483647), so the narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60030007

    ''' <summary>
    ''' Created lazily by whichever of ParameterInfo, Validate or Execute runs first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions handed to InternalValidate. It is first filled from
    ''' ParameterInfo, and each UpdateParameters call then replaces it with the live values array.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Arc Hydro configuration manager. It is taken from the current map when one is found there;
    ''' otherwise it is loaded from ArcHydroTools.xml in the application folder.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is set from the return value of LoadXml. It is passed back into
    ''' GetProgMgrInMap and every GetApLayer lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Only assigned when the manager comes from the map. On the XML-file path it keeps whatever
    ''' value it had before.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Only its AddOutputsToMap setting is read, at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    Private m_drainageLineIndex As Integer
    Private m_flowdirIndex As Integer
    Private m_linkIndex As Integer

    ''' <summary>
    ''' -9999 means the tool has not been opened yet, and ParameterInfo returns placeholders.
    ''' UpdateParameters sets it to 0, after which parameters are resolved from the configuration.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Placeholder parameter array cached in the initial mode, so repeated ParameterInfo calls
    ''' return the same array until the mode switches.
    ''' </summary>
    Dim m_parametersInit As IArray


#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Specifies the unique name of this function
    ''' </summary>
    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the key passed to GetFunctionName in FullName, so the factory resolves
            ' this tool.
            Return "DrainageLineProcessing"
        End Get
    End Property

    ''' <summary>
    ''' Specifies the geoprocessing display name
    ''' </summary>
    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Drainage Line Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up this tool's name object through the toolbox's own function factory, using
            ' the same string that Name returns.
            Return DirectCast(factoryName.GetFunctionName("DrainageLineProcessing"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports a license unconditionally. The Spatial Analyst license is only checked when
        ' Execute starts.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the framework's default dialog in place.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paramVars As ESRI.ArcGIS.esriSystem.IArray
                Dim param As IGPParameterEdit3
                Dim paramStreamOutlets As IGPParameterEdit3
                Dim paramDrainageLine As IGPParameterEdit3
                Dim apLayer As ApFramework.ApLayer


                Dim sLayerName As String

                ' Configured mode: the configuration manager must be resolved before the
                ' GetApLayer lookups below can use it.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If

                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                    ' With no manager in the map, loads the XML configuration; LoadXml yields the
                    ' node name used in later lookups. With a manager found, the project name is
                    ' derived from the active map instead.
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApFramework.ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Initial mode: reuses the cached placeholder array when one exists. The
                    ' Finally block still runs on this early return.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If

                End If

                'get arguments
                paramVars = New ESRI.ArcGIS.esriSystem.ArrayClass
                param = New GPParameterClass
                paramStreamOutlets = New GPParameterClass

                If m_iInitTool = 0 Then
                    ' Looks up the configured StreamLink layer by tag; sLayerName is also passed
                    ' to the call.
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", sLayerName, True,
                                         ApFramework.ApLayer.ApLayerType.UnDefined,
                                         esriGeometryType.esriGeometryPoint,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         Nothing)
                Else
                    ' Placeholder layer carrying only the tag and a raster type, so a parameter
                    ' can be built without any configuration.
                    apLayer = New ApFramework.ApLayer
                    apLayer.TagName = "StreamLink"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.GridLayer
                End If
                ' Input parameters get an empty default name; m_iInitTool is passed through so the
                ' helper knows which mode it is building for.
                param = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "Input_Stream_Link_Raster",
                                                   esriGPParameterDirection.esriGPParameterDirectionInput,
                                                   esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                paramVars.Add(param)
                m_linkIndex = 0


                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sLayerName, True,
                                         ApFramework.ApLayer.ApLayerType.UnDefined,
                                         esriGeometryType.esriGeometryPoint,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         Nothing)
                Else
                    apLayer = New ApFramework.ApLayer
                    apLayer.TagName = "FlowDirGrid"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.GridLayer
                End If
                param = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "Input_Flow_Direction_Raster",
                                                   esriGPParameterDirection.esriGPParameterDirectionInput,
                                                   esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                paramVars.Add(param)
                m_flowdirIndex = 1

                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sLayerName, True,
                                         ApFramework.ApLayer.ApLayerType.UnDefined,
                                         esriGeometryType.esriGeometryPoint,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         ApFramework.ApLayer.ApHas.Defined,
                                         Nothing)
                Else
                    apLayer = New ApFramework.ApLayer
                    apLayer.TagName = "DrainageLine"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.LineLayer
                End If
                ' Unlike the inputs, the output parameter receives sLayerName from the
                ' DrainageLine lookup as its name argument.
                paramDrainageLine = ApConfigGP.GetGPParameterFromApLayer(sLayerName, apLayer, "Output_Drainage_Line_Feature_Class",
                                     esriGPParameterDirection.esriGPParameterDirectionOutput,
                                     esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                paramVars.Add(paramDrainageLine)
                m_drainageLineIndex = 2

                ' Only the placeholder array is cached. Configured arrays are rebuilt on every
                ' call so they reflect the current map.
                If m_iInitTool <> 0 Then
                    m_parametersInit = paramVars
                End If

                Return paramVars
            Catch ex As Exception
                ' On any exception the error is logged and the property falls through, returning
                ' Nothing.
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs on every exit, including the cached return: it forces a collection and
                ' blocks until pending finalizers have run.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Called by the framework while parameters are edited and before execution. It may update
    ''' values first, then validates them against m_parameters and returns one message per
    ''' parameter.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilitiesClass
            End If
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' When values may change, UpdateParameters runs before validation, which also performs
            ' the first-open switch to configured mode.
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim pGPMessages As IGPMessages
            ' InternalValidate yields messages in parameter order; UpdateMessages gets them before
            ' they are returned.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues,
                                                         updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Return pGPMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' Any failure is logged and reported as a single error message with code 2, so the
            ' framework always receives a messages object.
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            pErrMessages.AddError(2, ex.Message)
            Return pErrMessages
        End Try


    End Function

    ''' <summary>
    ''' Checks the license, validates the values and fills missing inputs from the configuration. It
    ''' then builds the layer collection, runs the drainage line operation and optionally adds the
    ''' output to the map. Failures are reported as error messages, and the spatial reference is
    ''' released in all cases.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim ipSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
        Try
            Dim strError As String

            ' The helper reports failure through strError; a non-empty string stops execution
            ' before any parameter work.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            Dim sResult As String
            Dim bOK As Boolean
            Dim paramParamValue As IGPParameter
            Dim apLayer As ApFramework.ApLayer
            Dim checkMsg As IGPMessages
            Dim ipGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim sLayerName As String

            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilitiesClass
            End If
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Here bOK means that a second validation pass is needed, because some parameter
            ' failed the first one.
            checkMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If checkMsg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bOK = True
            End If

            ' Resolves the configuration manager the same way ParameterInfo does, since Execute
            ' can run without a prior configured ParameterInfo call.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Message 0 belongs to the stream link parameter. If it failed, the configured
            ' StreamLink layer is packed into that parameter as a fallback value.
            If checkMsg.GetMessage(0).IsError Then
                paramParamValue = paramvalues.Element(m_linkIndex)
                m_gpUtilities.UnpackGPValue(paramParamValue)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", sLayerName, True,
                                     ApFramework.ApLayer.ApLayerType.UnDefined,
                                     esriGeometryType.esriGeometryPoint,
                                     ApFramework.ApLayer.ApHas.Defined,
                                     ApFramework.ApLayer.ApHas.Defined,
                                     Nothing)
                ipGPValue = ApConfigGP.GPValueFromApLayer(sLayerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(ipGPValue, paramParamValue)
                bOK = True
            End If

            ' Same fallback for the flow direction parameter (message 1) using the configured
            ' FlowDirGrid layer.
            If checkMsg.GetMessage(1).IsError Then
                paramParamValue = paramvalues.Element(m_flowdirIndex)
                m_gpUtilities.UnpackGPValue(paramParamValue)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sLayerName, True,
                                     ApFramework.ApLayer.ApLayerType.UnDefined,
                                     esriGeometryType.esriGeometryPoint,
                                     ApFramework.ApLayer.ApHas.Defined,
                                     ApFramework.ApLayer.ApHas.Defined,
                                     Nothing)
                ipGPValue = ApConfigGP.GPValueFromApLayer(sLayerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(ipGPValue, paramParamValue)
                bOK = True
            End If

            ' Revalidates so that the values packed above replace the earlier errors.
            If bOK = True Then
                checkMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues,
                                              False, False, envMgr)
            End If

            ' From here bOK means that at least one parameter is still invalid.
            bOK = False

            If checkMsg.GetMessage(0).IsError Then
                message.AddError(2, "Input_Stream_Link_Raster not defined properly.")
                bOK = True
            End If

            If checkMsg.GetMessage(1).IsError Then
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
                bOK = True
            End If

            ' The output parameter has no configuration fallback, so an invalid output is reported
            ' directly.
            If checkMsg.GetMessage(2).IsError Then
                message.AddError(2, "Output_Drainage_Line_Feature_Class not defined properly.")
                bOK = True
            End If

            ' All remaining errors are reported before stopping, rather than only the first one.
            If bOK = True Then
                Exit Sub
            End If

            paramParamValue = paramvalues.Element(m_linkIndex)
            ipGPValue = m_gpUtilities.UnpackGPValue(paramParamValue)
            ' The stream link raster's spatial reference is passed on to the layer resolution
            ' below and released in the Finally block.
            ipSpatialReference = DirectCast(ipGPValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            paramParamValue = paramvalues.Element(m_flowdirIndex)
            Dim ipFDRGPValue As IGPValue
            ipFDRGPValue = m_gpUtilities.UnpackGPValue(paramParamValue)

            ' After this line paramParamValue refers to the drainage line parameter. The output
            ' packing and SetAsText at the end of Execute depend on that.
            paramParamValue = paramvalues.Element(m_drainageLineIndex)
            Dim ipDLGPValue As IGPValue
            ipDLGPValue = m_gpUtilities.UnpackGPValue(paramParamValue)

            'create the input and output collection
            Dim htipLayerHashtable As New Hashtable
            ' Each layer tag is paired with its GP value in the hashtable, so
            ' GetApLayersByGPValueCollection can match collection entries to user values by tag.
            Dim apLayers As ApFramework.ApLayers
            apLayers = New ApFramework.ApLayers

            'stream link
            apLayer = apLayers.Create("StreamLink", True)
            apLayers.Add(apLayer, apLayer.TagName)
            ' Hashtable.Add throws on a duplicate key, so each tag may appear only once in the
            ' collection.
            htipLayerHashtable.Add(apLayer.TagName, ipGPValue)

            'flow direction
            apLayer = apLayers.Create("FlowDirGrid", True)
            apLayers.Add(apLayer, apLayer.TagName)
            htipLayerHashtable.Add(apLayer.TagName, ipFDRGPValue)

            'drainage line
            apLayer = apLayers.Create("DrainageLine", False,
                                                        ApFramework.ApLayer.ApLayerType.LineLayer,
                                                        ApFramework.ApLayer.ApLayerCreation.MustCreate)
            ' The output layer is created as a required new line layer, and its field list must
            ' include HYDROID and GRIDID.
            Dim ipdlFields As ApFramework.ApFields = apLayer.Fields
            Dim ipField As ApFramework.ApField
            'field
            ipField = ipdlFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.Yes)
            ipdlFields.Add(ipField, ipField.TagName)

            ipField = ipdlFields.Create("GRIDID", ApFramework.ApField.ApFieldMustExist.Yes)
            ipdlFields.Add(ipField, ipField.TagName)

            apLayers.Add(apLayer, apLayer.TagName)
            htipLayerHashtable.Add(apLayer.TagName, ipDLGPValue)

            'get the output collection with in/out layers
            Dim ipLayers As ApFramework.ApLayers
            ' Turns the tag-keyed collection and values into concrete layers; a non-empty sResult
            ' signals failure.
            ipLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr,
                                                      m_configNodeName,
                                                      m_ahProjName,
                                                      apLayers,
                                                      htipLayerHashtable,
                                                      sResult,
                                                      ipSpatialReference)

            If sResult <> "" Then
                message.AddError(2, sResult)
                Exit Sub
            End If

            'call ArcHydro
            ApHydro.ArcHydroOp.DrainageLineProcessing(ipLayers, trackcancel, message, sResult)

            ' The operation reports its own failure through sResult, which is turned into an error
            ' message here.
            If sResult <> "" Then
                message.AddError(2, sResult)
                Exit Sub
            End If

            ' The resolved output layer supplies the data path and name used for the map output.
            apLayer = ipLayers.GetApLayerByTagName("DrainageLine")

            ' The output goes to the map only when the framework allows it and the geoprocessor's
            ' AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    'create GP output
                    ipDLGPValue = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC,
                                                                  New GPFeatureLayerType,
                                                                  esriGPParameterDirection.esriGPParameterDirectionOutput)
                    ' Packs the new feature layer value into the drainage line parameter that
                    ' paramParamValue still refers to.
                    m_gpUtilities.PackGPValue(ipDLGPValue, paramParamValue)

                    'Add to map
                    m_gpUtilities.AddToMap(ipDLGPValue, apLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, apLayer)

                    ' Writes the feature class path back as the parameter's text.
                    paramParamValue.Value.SetAsText(apLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ' Reports the full exception text, including the stack trace, as the error message.
            message.AddError(2, ex.ToString)
        Finally
            If ipSpatialReference IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(ipSpatialReference)
                ipSpatialReference = Nothing
            End If
        End Try
    End Sub

#Region "IGPFunction Members"

    ''' <summary>
    ''' This member and the ones below it through Validate1, except UpdateMessages and
    ''' UpdateParameters, have no Implements clause and empty bodies, so each returns its type's
    ''' default value.
    ''' </summary>
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(paramvalues As IArray, ByVal TrackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

#End Region

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' The error check has an empty branch, so the messages from InternalValidate pass through
    ''' unchanged; exceptions are only logged.
    ''' </summary>
    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try

    End Sub
    'update output datasets additionally 
    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        ' Runs on tool open and on each parameter change. It switches to configured mode once,
        ' seeds empty values from the configured defaults, and passes the stream link value to the
        ' output.
        Try
            Dim paramParamValue As IGPParameter
            Dim tipFDRGPValue As IGPValue
            Dim ipDLGPValue As IGPValue
            Dim paramDLParamValue As IGPParameter
            Dim tipADRGPValue As IGPValue

            '#Region "called when the tool opens initially"
            If Not m_iInitTool = 0 Then
                ' First-open path: the mode flag changes before ParameterInfo runs, so the
                ' definitions come from the configuration instead of placeholders.
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Copies each configured default into the matching live parameter. The loop
                    ' stops at the first parameter that already has text, so later parameters keep
                    ' their current values. For example, if index 0 is empty and index 1 is set,
                    ' only index 0 is filled.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim gpParam2 As IGPParameter3
                        gpParam2 = paramvalues.Element(i)
                        Dim tmpGPValue As IGPValue
                        tmpGPValue = m_gpUtilities.UnpackGPValue(gpParam2)
                        If tmpGPValue.GetAsText <> "" Then
                            Exit For
                        End If
                        paramParamValue = m_parameters.Element(i)
                        tipADRGPValue = m_gpUtilities.UnpackGPValue(paramParamValue)
                        tmpGPValue.SetAsText(tipADRGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(tmpGPValue, gpParam2)
                    Next
                End If
            End If
            '#End Region

            '#Region "called when the tool opens or a change event happens"
            m_parameters = paramvalues
            ' m_parameters now refers to the live values. The stream link value, read by its
            ' index, controls whether the output is updated.
            paramParamValue = paramvalues.Element(m_linkIndex)
            tipFDRGPValue = m_gpUtilities.UnpackGPValue(paramParamValue)

            ' Only when a stream link value is present: the environment, the stream link value and
            ' the drainage line value go to UpdateOutputProperties, and the result is packed back
            ' into the output parameter.
            If Not tipFDRGPValue.IsEmpty Then
                paramDLParamValue = paramvalues.Element(m_drainageLineIndex)
                ipDLGPValue = m_gpUtilities.UnpackGPValue(paramDLParamValue)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, tipFDRGPValue, ipDLGPValue)
                m_gpUtilities.PackGPValue(ipDLGPValue, paramDLParamValue)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try


    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

End Class
