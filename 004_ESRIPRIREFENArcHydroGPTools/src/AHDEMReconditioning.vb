' Defines a geoprocessing tool that passes a raw DEM, a stream raster or feature class, a stream
' buffer width in cells, smooth and sharp drop values and a raise-negative flag to
' DEMReconditioningGP, which writes an output DEM raster. ParameterInfo builds seven parameters in
' a fixed order and stores each position in an index field that Validate, UpdateParameters and
' Execute read later. While m_iInitTool holds its starting sentinel, ParameterInfo builds a
' skeleton without reading configuration and caches it. The first UpdateParameters call then
' switches to configuration-backed defaults and seeds empty dialog slots from them. Execute
' validates the values, falls back to configured layers for bad inputs, resolves the layers
' through the project manager, runs the reconditioning and can add the result to the map.
#Region "Imports"
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
#End Region
''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM callers reach this tool
''' only through the interfaces it implements, such as IGPFunction2.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class AHDEMReconditioning
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "class members"
    ''' <summary>
    ''' Fixed identifiers exposed as public constants; nothing in this class reads them.
    ''' </summary>
    Public Const ClassId As String = "6bab2e99-7447-4e08-a1e9-5d336887ebf6"
    Public Const InterfaceId As String = "114f14f2-fcc6-427c-ba37-988cd28a6ad6"
    Public Const EventsId As String = "4628a739-0140-4833-b6d1-b943611a2580"

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DEMReconditioning_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which is typed Integer, so the value must stay within Int32 range;
    ''' 60030006 is well below 2147483647.
    ''' </summary>
    Private m_helpContextID As Long = 60030006
    ''' <summary>
    ''' Created eagerly; ParameterInfo recreates it on its configuration pass if it has become
    ''' Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Holds ParameterInfo's array after the first Validate, then the latest dialog values after
    ''' each UpdateParameters; Execute validates against whatever it holds at that point.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Project manager found in the current map or loaded from ArcHydroTools.xml; ParameterInfo
    ''' (configuration pass) and Execute both reassign it before using it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it is first assigned, so the first lookup receives Nothing;
    ''' it is set from LoadXml only when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Assigned only when a manager is found in the map; on the LoadXml path it keeps its previous
    ''' value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only for its AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' The seven index fields are assigned in ParameterInfo as 0 through 6 and stay 0 until
    ''' ParameterInfo has run once.
    ''' </summary>
    Private m_AgreeDEMIndex As Integer
    Private m_RaiseNegativeIndex As Integer
    Private m_SharpDropIndex As Integer
    Private m_SmoothDropIndex As Integer
    Private m_RawDemIndex As Integer
    Private m_AgreeStreamIndex As Integer
    Private m_StreamBufferIndex As Integer
    ''' <summary>
    ''' -9999 marks the skeleton pass. UpdateParameters sets it to 0 once and nothing sets it back,
    ''' so every later ParameterInfo call reads configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Skeleton parameter array cached on the first non-configuration pass and returned unchanged
    ''' on repeated calls until the switch to 0.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

    ''' <summary>
    ''' FullName passes this string to the function factory, so changing it changes which function
    ''' name the factory resolves.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DEMReconditioning"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName

        Get
            Return "DEM Reconditioning"
        End Get

    End Property

    ''' <summary>
    ''' Builds the name object through AHGPFunctionFactory rather than constructing it here, so it
    ''' comes from the same factory that lists the tool.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return pFactory.GetFunctionName(Me.Name)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Overloads ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked at the start of Execute
    ''' instead.
    ''' </summary>
    Public Overloads Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile

        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework to use its standard tool dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' ParameterInfo property - contains a lists of parameters that will be displayed in the tool dialog box
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            ' Any exception is logged and the property then falls off the end of the Get, which in
            ' VB returns Nothing.
            Try
                ' Configuration pass: locates or loads the project manager before any parameter
                ' defaults are read from it.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    ' Looks for a manager already attached to the open map document before falling
                    ' back to loading the XML file from the application folder.
                    m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' When a manager exists in the map, the project name is taken from the map
                        ' element so later GetApLayer calls resolve layers for this map.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Skeleton pass: repeat calls return the same cached array, so the dialog
                    ' keeps working on the same parameter objects.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If
                ' Setup
                Dim parameters As IArray = New ArrayClass
                Dim pGPParameter As IGPParameterEdit3 = New GPParameterClass
                Dim pGPOutParameter As IGPParameterEdit3 = New GPParameterClass
                Dim strConfigKey As String

                Dim streamBufferCells As String
                Dim sharpDropRaise As String
                Dim smoothDropRaise As String
                ' Configuration defaults are read only on the configuration pass; on the skeleton
                ' pass these strings stay Nothing and the three numeric values are left unset.
                If m_iInitTool = 0 Then
                    streamBufferCells = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                    "StreamBufferNumCells", "", "")
                    smoothDropRaise = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                  "SmoothDropRaise", "", "")
                    sharpDropRaise = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                  "SharpDropRaise", "", "")
                End If
                ' Input Raw DEM Raster
                Dim pApLayer As ApLayer
                ' On the configuration pass the layer comes from the project configuration;
                ' otherwise a bare ApLayer carries only the tag and layer type.
                If m_iInitTool = 0 Then
                    pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strConfigKey, True, _
                                          ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                          ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "RawDEM"
                    pApLayer.LayerType = ApLayer.ApLayerType.ParentLayer
                End If
                ' The two input parameters receive an empty configuration key, while the output
                ' parameter later receives strConfigKey.
                pGPParameter = GetGPParameterFromApLayer("", pApLayer, "Input_Raw_DEM_Raster", _
                                                         ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                         ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, _
                                                         m_iInitTool)
                parameters.Add(pGPParameter)
                ' Position 0; Execute also reads validation message 0 directly, so this order must
                ' match.
                m_RawDemIndex = 0
                ' Input Stream Raster Layer
                If m_iInitTool = 0 Then
                    pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", strConfigKey, True, _
                                          ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                          ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "AgreeStream"
                    pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer
                End If
                pGPParameter = GetGPParameterFromApLayer("", pApLayer, "Input_Stream_Raster_or_Feature_Class", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired, _
                                                             m_iInitTool)
                parameters.Add(pGPParameter)
                m_AgreeStreamIndex = 1

                ' Number Cells for Stream Buffer
                Dim pGPDouble As IGPDouble = New GPDouble
                If m_iInitTool = 0 Then
                    ' The configuration string is converted implicitly to Double; text that cannot
                    ' be converted throws, and the property logs it and returns Nothing.
                    pGPDouble.Value = streamBufferCells
                End If
                Dim pGPNumDomain As IGPNumericDomain = New GPNumericDomain
                ' Inclusive lower bound of 1: a buffer of 1 passes validation, while 0.5 or 0 is
                ' rejected. Only this numeric parameter has a domain.
                pGPNumDomain.LowLimit = 1
                pGPNumDomain.LowLimitInclusive = True
                pGPParameter = New GPParameterClass
                pGPParameter.Name = "Number_of_Cells_for_Stream_Buffer"
                pGPParameter.DisplayName = "Number of Cells for Stream Buffer"
                pGPParameter.DataType = New GPDoubleTypeClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.Value = pGPDouble
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pGPParameter.Domain = pGPNumDomain
                parameters.Add(pGPParameter)
                m_StreamBufferIndex = 2

                ' Smooth Drop
                pGPDouble = New GPDouble
                If m_iInitTool = 0 Then
                    pGPDouble.Value = smoothDropRaise
                End If
                ' Unlike the buffer, the smooth drop has no domain, so any double, including zero
                ' or a negative value, passes validation.
                pGPParameter = New GPParameterClass
                pGPParameter.Name = "Smooth_Drop_in_Z_Units"
                pGPParameter.DisplayName = "Smooth Drop in Z Units"
                pGPParameter.DataType = New GPDoubleTypeClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.Value = pGPDouble
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(pGPParameter)
                m_SmoothDropIndex = 3

                ' Sharp Drop
                pGPDouble = New GPDouble
                If m_iInitTool = 0 Then
                    pGPDouble.Value = sharpDropRaise
                End If
                ' The sharp drop also has no domain; its configured default is read from
                ' SharpDropRaise on the configuration pass.
                pGPParameter = New GPParameterClass
                pGPParameter.Name = "Sharp_Drop_in_Z_Units"
                pGPParameter.DisplayName = "Sharp Drop in Z Units"
                pGPParameter.DataType = New GPDoubleTypeClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.Value = pGPDouble
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(pGPParameter)
                m_SharpDropIndex = 4

                ' Output HydroDEM Raster Layer
                If m_iInitTool = 0 Then
                    pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeDEM", strConfigKey, True, _
                                          ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                          ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "AgreeDEM"
                    pApLayer.LayerType = ApLayer.ApLayerType.ParentLayer
                End If
                ' The output parameter is built with strConfigKey as left after the preceding
                ' GetApLayer calls, not with an empty key like the inputs.
                pGPOutParameter = GetGPParameterFromApLayer(strConfigKey, pApLayer, "Output_AGREE_DEM_Raster", _
                                       esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                       esriGPParameterType.esriGPParameterTypeRequired, _
                                                             m_iInitTool)
                parameters.Add(pGPOutParameter)
                m_AgreeDEMIndex = 5

                ' Raise Negative
                pGPParameter = GetGPParameterBoolean(ReturnBooleanDomain("NEGATIVE_YES", "NEGATIVE_NO"), False, _
                                      "Raise_Negative_Values", "Raise Negative Values", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(pGPParameter)
                m_RaiseNegativeIndex = 6

                ' Only the skeleton array is cached; configuration-pass arrays are rebuilt on
                ' every call so they pick up current configuration values.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If
                Return parameters
            Catch ex As Exception
                Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every exit, including the cached return, forcing a collection and
                ' waiting for finalizers so objects created during the build are finalized before
                ' control returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sets up the reference parameters on first use, optionally refreshes derived values, and then
    ''' lets the framework's InternalValidate produce one message per parameter.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            'set the parameters the first time through. We do this to retain the parameter values 
            'in the dialogue.
            If m_parameters Is Nothing Then
                ' On the very first call this yields the skeleton array because m_iInitTool still
                ' holds its sentinel.
                m_parameters = ParameterInfo
            End If

            ' add some dynamic update messages
            If updateValues Then

                ' do some dynamic updates here based on changes in parameters.
                UpdateParameters(paramvalues, envMgr)

            End If

            Dim messages As IGPMessages
            ' Validation compares paramvalues against m_parameters, which UpdateParameters has
            ' just replaced with the current values when updateValues is True.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' add some dynamic messages
            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A failure here returns a fresh message set holding the exception message as an error
            ' with code 2, so the caller still receives messages.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Runs the tool: checks the license, validates, repairs bad inputs from configuration, reads
    ''' all seven values by index, resolves layers, calls DEMReconditioningGP and optionally adds
    ''' the output to the map. Errors are reported through message rather than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim strExtStatus As String
            ' Any text returned in strExtStatus is added as an error and ends the run before
            ' anything else happens.
            RasterHelper.CheckSpatialAnalystLicense(strExtStatus)
            If strExtStatus <> "" Then
                message.AddError(2, strExtStatus)
                Exit Sub
            End If
            ' Validates without updating values so that the messages reflect the values exactly as
            ' submitted.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bValError As Boolean
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then _
                bValError = True
            ' For address the issue for ArcGIS 10.3
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            Dim pParam As IGPParameter
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim strConfigKey1 As String
            Dim pApLayer As ApLayer
            ' Message 0 belongs to the raw DEM parameter; when it is invalid, the layer configured
            ' under RawDEM is packed into the parameter and a second validation is forced.
            If messages.GetMessage(0).IsError Then
                pParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pParam)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strConfigKey1, True, _
                                      ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                      ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Dim pGPValue As IGPValue = GPValueFromApLayer(strConfigKey1, pApLayer, _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bValError = True
            End If
            ' Message 1 belongs to the stream parameter and is repaired the same way from the
            ' AgreeStream configuration.
            If messages.GetMessage(1).IsError Then
                pParam = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(pParam)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", strConfigKey1, True, _
                                      ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                      ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Dim pGPValue As IGPValue = GPValueFromApLayer(strConfigKey1, pApLayer, _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bValError = True
            End If
            ' Revalidates after any substitution so the checks below see the repaired values.
            If bValError Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            Dim bMissing As Boolean = False
            ' Only positions 0, 1 and 5 (raw DEM, stream input and output) stop the run here; all
            ' three errors are reported before exiting.
            If messages.GetMessage(0).IsError Then
                message.AddError(2, "Input_Raw_DEM_Raster not defined properly.")
                bMissing = True
            End If
            If messages.GetMessage(1).IsError Then
                message.AddError(2, "Input_Stream_Raster_or_Features not defined properly.")
                bMissing = True
            End If
            If messages.GetMessage(5).IsError Then
                message.AddError(2, "out_hydrodem_raster not defined properly.")
                bMissing = True
            End If
            If bMissing Then Exit Sub
            ' get paramters
            pParam = paramvalues.Element(m_RawDemIndex)
            Dim pRawDEMValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_AgreeStreamIndex)
            Dim pAgreeStreamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_StreamBufferIndex)
            Dim pStreamBufferValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim streamBuffer As Double
            ' Non-numeric text leaves the Double at 0: "2.5" gives 2.5, while "" or "abc" gives 0.
            ' The drop values below follow the same rule.
            If IsNumeric(pStreamBufferValue.GetAsText) Then
                streamBuffer = CDbl(pStreamBufferValue.GetAsText)
            End If

            pParam = paramvalues.Element(m_SmoothDropIndex)
            Dim pSmoothDropValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim smoothDrop As Double
            If IsNumeric(pSmoothDropValue.GetAsText) Then
                smoothDrop = CDbl(pSmoothDropValue.GetAsText)
            End If

            pParam = paramvalues.Element(m_SharpDropIndex)
            Dim pSharpDropValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim sharpDrop As Double
            If IsNumeric(pSharpDropValue.GetAsText) Then
                sharpDrop = CDbl(pSharpDropValue.GetAsText)
            End If


            Dim pAgreeDEMParam As IGPParameter = paramvalues.Element(m_AgreeDEMIndex)
            Dim pAgreeDEMValue As IGPValue = m_gpUtilities.UnpackGPValue(pAgreeDEMParam)


            ' Raise Negative
            pParam = paramvalues.Element(m_RaiseNegativeIndex)
            Dim pRaiseNegative As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim bDoNegative As Boolean
            ' Exact, case-sensitive comparison: only the text "true" enables raising negative
            ' values; anything else, including "True", leaves it off.
            If pRaiseNegative.GetAsText = "true" Then
                bDoNegative = True
            Else
                bDoNegative = False
            End If


            ' Maps each layer tag to its unpacked value; Hashtable.Add throws on a duplicate key,
            ' and each tag is added only once.
            Dim htParamID As New System.Collections.Hashtable
            Dim apLayersIn As New ApLayers
            pApLayer = apLayersIn.Create("RawDEM", True)
            apLayersIn.Add(pApLayer, pApLayer.TagName)
            htParamID.Add(pApLayer.TagName, pRawDEMValue)

            pApLayer = apLayersIn.Create("AgreeStream", True)
            apLayersIn.Add(pApLayer, pApLayer.TagName)
            htParamID.Add(pApLayer.TagName, pAgreeStreamValue)

            ' The output layer is created as a derived parent layer, unlike the two inputs, which
            ' are created with only a tag and True.
            pApLayer = apLayersIn.Create("AgreeDEM", False, _
                                         ApLayer.ApLayerType.ParentLayer, _
                                         ApLayer.ApLayerCreation.Derived)
            apLayersIn.Add(pApLayer, pApLayer.TagName)
            htParamID.Add(pApLayer.TagName, pAgreeDEMValue)


            ' Turns the tag-to-value table into resolved layers with data paths; a problem is
            ' reported through strExtStatus and ends the run.
            Dim apLayersOut As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                         apLayersIn, htParamID, strExtStatus, Nothing, "", False)
            If strExtStatus <> "" Then
                message.AddError(2, strExtStatus)
                Exit Sub
            End If

            Dim bDEMis2D As Boolean
            Dim pOutApLayer As ApLayer
            ' The output layer is fetched before processing because its path and name are needed
            ' afterwards to add the result to the map.
            pOutApLayer = apLayersOut.GetApLayerByTagName("AgreeDEM")
            ' The path is upper-cased so that the ".GDB" test matches file geodatabase paths in
            ' any letter case.
            Dim strFullDataPathFC As String = UCase(apLayersOut.GetApLayerByTagName("RawDEM").FullDataPathFC)

            bDEMis2D = False
            If InStr(strFullDataPathFC, ".GDB") > 0 Then
                DEMReconditioningGP(apLayersOut, streamBuffer, sharpDrop, smoothDrop, _
                                     bDoNegative, bDEMis2D, _
                                     trackcancel, message, strExtStatus)
            Else
                DEMReconditioningGP(apLayersOut, streamBuffer, sharpDrop, smoothDrop, _
                                     bDoNegative, bDEMis2D, _
                                     trackcancel, message, strExtStatus)

            End If


            ' DEMReconditioningGP reports failure through strExtStatus, which ends the run before
            ' any map output is attempted.
            If strExtStatus <> "" Then
                message.AddError(2, strExtStatus)
                Exit Sub
            End If
            ' The output is added only when the utilities allow map access and the geoprocessor's
            ' AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    ' Rebuilds the output value as a raster layer from the resolved path, so the
                    ' layer added to the map points at the file actually written.
                    pAgreeDEMValue = m_gpUtilities.CreateParameterValue(pOutApLayer.FullDataPathFC, New GPRasterLayerType, _
                                                       ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pAgreeDEMValue, pAgreeDEMParam)
                    m_gpUtilities.AddToMap(pAgreeDEMValue, pOutApLayer.Name, False, Nothing)
                    ApplySymbology(m_apProgMgr, pOutApLayer)
                    ' Sets the parameter text back to the full data path after the layer has been
                    ' added and symbolized.
                    pAgreeDEMParam.Value.SetAsText(pOutApLayer.FullDataPathFC)
                End If

            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, is reported as a tool error
            ' instead of being rethrown.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If Messages.IsError Then
            End If
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' On its first call this switches ParameterInfo to configuration defaults and seeds the dialog
    ''' from them. On every call it takes the current values as the reference set and derives the
    ''' output properties from the raw DEM.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' One-time switch: after this, m_iInitTool stays 0 and this block never runs again for
            ' this instance.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' copy the last initialization layers into the dialog
                    ' for the first time. We copy the .Value to .parent but
                    ' leave the .Value name empty.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim pParam3 As IGPParameter3 = paramvalues.Element(i)
                        Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam3)
                        ' Seeding stops at the first slot that already has text. If slot 0 is
                        ' empty and slot 1 is filled, only slot 0 gets a default and slots 2 to 6
                        ' are left as they are.
                        If pGPValue.GetAsText <> "" Then Exit For
                        Dim pParamInit As IGPParameter = m_parameters.Element(i)
                        Dim pGPValueInit As IGPValue = m_gpUtilities.UnpackGPValue(pParamInit)
                        pGPValue.SetAsText(pGPValueInit.GetAsText)
                        m_gpUtilities.PackGPValue(pGPValue, pParam3)
                    Next
                End If
            End If

            ' From here on m_parameters points at the live dialog values, which Validate then uses
            ' as the reference for InternalValidate.
            m_parameters = paramvalues

            Dim pParam As IGPParameter
            'Figure out the name of the output file from the input file
            pParam = paramvalues.Element(m_RawDemIndex)
            Dim pRawDEM As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            ' Output properties are derived only once a raw DEM is chosen; with an empty input the
            ' output value is left untouched.
            If Not pRawDEM.IsEmpty Then

                Dim pAgreeDEMParam As IGPParameter = paramvalues.Element(m_AgreeDEMIndex)
                Dim pAgreeDEMValue As IGPValue = m_gpUtilities.UnpackGPValue(pAgreeDEMParam)

                ' Fills the output value from the environment and the raw DEM value, then packs it
                ' back so the dialog shows the derived output.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pRawDEM, pAgreeDEMValue)

                m_gpUtilities.PackGPValue(pAgreeDEMValue, pAgreeDEMParam)


            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

#Region "unused IGPFunction2 routines"

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Overloads Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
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

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

End Class
