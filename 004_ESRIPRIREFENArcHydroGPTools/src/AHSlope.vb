' Wraps a slope calculation as a geoprocessing tool. It declares three parameters (a raw DEM
' raster, an output slope raster, and an optional DEGREE/PERCENT_RISE measurement), validates
' them, and runs ArchydroOp.GenerateSlope. ParameterInfo builds the parameter list and records
' each parameter's position in index fields that Validate, UpdateParameters and Execute read back.
' The m_iInitTool flag switches ParameterInfo between placeholder layers cached in
' m_parametersInit and defaults looked up through the ApProgworkMgr configuration. The first
' UpdateParameters call clears that flag and copies the configured defaults into empty values,
' after which Execute resolves the DEM and slope values into ApLayers, generates the slope and can
' add it to the map.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApHydro
''' <summary>
''' Geoprocessing function whose state lives in the fields below and is shared across ParameterInfo,
''' Validate, UpdateParameters and Execute, so the order in which the framework calls them matters.
''' </summary>
Public Class AHSlope
    Implements IGPFunction2
#Region "class members"
    Public Const ClassId As String = "dc838648-e64e-4c9a-b0d0-f94b2653ec39"
    Public Const InterfaceId As String = "5450dacb-465f-4b72-89c2-27d438afe973"
    Public Const EventsId As String = "2bba7195-278e-4bf0-b2a4-39ec47866e3f"

    Private m_metaDataFile As String = "Slope_archydro.xml"
    Private m_helpContextID As Long = 60030021
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Holds the parameter definitions handed to InternalValidate; it comes from ParameterInfo on
    ''' the first Validate and is later replaced by the live values array in UpdateParameters.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Filled by LoadXml when no manager is found in the map, and passed back to GetProgMgrInMap
    ''' and GetApLayer on later calls.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Used only to read the AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' The three index fields are assigned in ParameterInfo and must match the order in which
    ''' parameters are added there (0, 1, 2).
    ''' </summary>
    Private m_DEMIndex As Integer
    Private m_SlopeIndex As Integer
    Private m_outputMeasurementIndex As Integer
    ''' <summary>
    ''' Any nonzero value selects the placeholder path in ParameterInfo; UpdateParameters sets it to
    ''' 0 once and it stays there.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cached placeholder parameter list, returned directly by later ParameterInfo calls while
    ''' m_iInitTool is still nonzero.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

#Region "IGPFunction2 Implementation"

#Region "Properties"

#Region "Name"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "Slope"
        End Get
    End Property
#End Region
#Region "DialogCLSID"
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

#End Region
#Region "DisplayName"
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Slope"
        End Get
    End Property
#End Region
#Region "FullName"
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Asks the tool factory for the function name registered under the same "Slope" string
            ' that Name returns.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName("Slope")
        End Get
    End Property
#End Region

#End Region

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

#Region "HelpContext"
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
#End Region
#Region "HelpFile"
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
#End Region

#Region "IsLicensed"
    ''' <summary>
    ''' Always reports a license; the Spatial Analyst check is deferred to Execute, which stops with
    ''' an error message if it fails.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
#End Region

#Region "MetadataFile"
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
#End Region

#Region "ParameterInfo"
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            'Default parameters, to be used for Arc Hydro Tool Interface
            Try
                ' With the flag at 0, the configuration manager is fetched from the map or,
                ' failing that, loaded from ArcHydroTools.xml in the application folder; only the
                ' map path sets the project name.
                If m_iInitTool = 0 Then
                    If (m_gpUtilities Is Nothing) Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    m_apProgMgr = ApConfigGp.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In placeholder mode the first successful build is reused, so later calls
                    ' skip the rebuild.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim in_rawdem_raster As IGPParameterEdit3 = New GPParameterClass
                Dim out_slope_raster As IGPParameterEdit3 = New GPParameterClass

                Dim strDirName As String
                Dim oApLayer As ApLayer

                ' Either looks up the configured RawDEM layer or builds a bare data-layer
                ' placeholder carrying only the tag name, depending on the flag.
                If m_iInitTool = 0 Then
                    oApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strDirName, True, _
                        ApLayer.ApLayerType.EOT_ANY_LAYER, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.HAS_NONE, ApLayer.ApHas.HAS_NONE, Nothing)
                Else
                    oApLayer = New ApLayer
                    oApLayer.TagName = "RawDEM"
                    oApLayer.LayerType = ApLayer.ApLayerType.EOT_DATA_LAYER
                End If


                ' The input parameter is built with an empty directory, while the output parameter
                ' below uses strDirName as left by the GetApLayer calls.
                in_rawdem_raster = ApConfigGp.GetGPParameterFromApLayer("", oApLayer, _
                     "in_rawdem_raster", _
                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                     esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                parameters.Add(in_rawdem_raster)
                m_DEMIndex = 0


                If m_iInitTool = 0 Then
                    oApLayer = ApConfigGp.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WshSlope", strDirName, True, _
                        ApLayer.ApLayerType.EOT_ANY_LAYER, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.HAS_NONE, ApLayer.ApHas.HAS_NONE, Nothing)
                Else
                    oApLayer = New ApLayer
                    oApLayer.TagName = "WshSlope"
                    oApLayer.LayerType = ApLayer.ApLayerType.EOT_DATA_LAYER
                End If
                out_slope_raster = ApConfigGp.GetGPParameterFromApLayer(strDirName, oApLayer, _
                     "out_slope_raster", _
                     esriGPParameterDirection.esriGPParameterDirectionOutput, _
                     esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(out_slope_raster)
                m_SlopeIndex = 1


                ' The measurement is a string domain with two choices; the parameter is optional
                ' and defaults to PERCENT_RISE.
                Dim strOutPutMeasurement = ApConfigGp.ReturnStringDomain(New String() {"DEGREE", "PERCENT_RISE"})
                Dim output_measurement As IGPParameterEdit3 = _
                ApConfigGp.GetGPParameterStringDomain(strOutPutMeasurement, "PERCENT_RISE", "output_measurement", "Output measurement", _
                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                     esriGPParameterType.esriGPParameterTypeOptional)

                parameters.Add(output_measurement)
                m_outputMeasurementIndex = 2
                ' Only placeholder-mode lists are cached; configured lists are rebuilt on every
                ' call.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If
                Return parameters
            Catch ex As Exception
                'Write the error message into Log File
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally
                ' Forces a collection and waits for finalizers on every exit path, including the
                ' early cached return, so COM wrappers created while building parameters are
                ' finalized promptly.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
#End Region

#Region "Validate"
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
    ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            'Generally we call ValidateTool in Execute(), because we will need to know the name of 
            'target folder, target GDB and project name, also we called AddOutputsToMap in Execute(),
            'so there is no need for Arcobject to validate it once again

            If (m_parameters Is Nothing) Then
                ' On the first call the parameter definitions come from ParameterInfo. If it
                ' failed and returned Nothing, the next line throws, and Validate returns the error
                ' as a message after logging.
                m_parameters = ParameterInfo
            End If

            ' Parameter updates run before validation so InternalValidate sees the refreshed
            ' output properties.
            If (updateValues) Then

                UpdateParameters(paramvalues, envMgr)

            End If
            Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages receives the same messages object that Validate returns.
            UpdateMessages(paramvalues, envMgr, Validate)

        Catch ex As Exception
            'Write the error message into Log File
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Exceptions are logged and also returned as a single error message with code 2 rather
            ' than being raised.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function
#End Region

#Region "Execute"
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                      ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim pMessages As IGPMessages
            Dim strMsg As String = ""
            'Check out spatial analyst license
            RasterHelper.CheckSpatialAnalystLicense(strMsg)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            ' The first validation only decides whether the DEM needs a configured fallback;
            ' warnings do not count, only error severity does.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bReturnError As Boolean
            If (pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bReturnError = True
            End If

            '------------------------------------------------------------------------
            'Every public geoporcessing function should check its input parameters
            '-------------------------------------------------------------------------
            m_apProgMgr = ApConfigGp.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '1st parameter: Raw DEM
            If ((pMessages.GetMessage(m_DEMIndex)).IsError = True) Then

                Dim in_rawdem_raster As IGPParameter = paramvalues.Element(m_DEMIndex)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(in_rawdem_raster)

                Dim strPathFC As String
                Dim oApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strPathFC, True, _
                    ApLayer.ApLayerType.EOT_ANY_LAYER, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.HAS_NONE, ApLayer.ApHas.HAS_NONE, Nothing)
                Dim dataValue As IGPValue = ApConfigGP.GPValueFromApLayer(strPathFC, oApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(dataValue, in_rawdem_raster)
                bReturnError = True
            End If
            If (bReturnError = True) Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' The flag is reset so that the stop decision rests only on the DEM and slope
            ' messages; an error on the measurement parameter alone does not stop execution.
            bReturnError = False

            If ((pMessages.GetMessage(m_DEMIndex)).IsError = True) Then
                bReturnError = True
                message.AddError(2, "in_rawdem_raster not defined properly.")

            End If

            '2nd parameter: Slope
            If ((pMessages.GetMessage(m_SlopeIndex)).IsError = True) Then
                bReturnError = True
                message.AddError(2, "out_slope_raster not defined properly.")
            End If

            If (bReturnError = True) Then
                Exit Sub
            End If

            Dim in_rawdem_param As IGPParameter = paramvalues.Element(m_DEMIndex)
            Dim in_rawdem_value As IGPValue = m_gpUtilities.UnpackGPValue(in_rawdem_param)

            Dim out_slope_param As IGPParameter = paramvalues.Element(m_SlopeIndex)
            Dim out_slope_value As IGPValue = m_gpUtilities.UnpackGPValue(out_slope_param)


            ' Pairs each layer tag with the GP value supplied for it; RawDEM is an existing input
            ' and WshSlope is created new, and the two distinct tags keep Hashtable.Add from
            ' throwing.
            Dim htSrcLayerDirPair As New Hashtable
            Dim pWshDelinLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer = pWshDelinLayers.Create("RawDEM", True)
            pWshDelinLayers.Add(pApLayer, pApLayer.TagName)
            htSrcLayerDirPair.Add(pApLayer.TagName, in_rawdem_value)

            pApLayer = pWshDelinLayers.Create("WshSlope", False, ApLayer.ApLayerType.EOT_DATA_LAYER, ApLayer.ApLayerCreation.EOC_CREATE_NEW)
            pWshDelinLayers.Add(pApLayer, pApLayer.TagName)
            htSrcLayerDirPair.Add(pApLayer.TagName, out_slope_value)

            ' Resolves the tag-to-value pairs into configured layers; any message it reports
            ' aborts the run before the slope is generated.
            Dim pWshLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pWshDelinLayers, htSrcLayerDirPair, strMsg, Nothing, "", False)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If
            Dim strOutputMeasurement As String = ""
            Dim output_measurement_param As IGPParameter = paramvalues.Element(m_outputMeasurementIndex)
            Dim output_measurement_value As IGPValue = m_gpUtilities.UnpackGPValue(output_measurement_param)
            ' When the optional measurement has no value, an empty string is passed to
            ' GenerateSlope.
            If Not output_measurement_value Is Nothing Then
                strOutputMeasurement = output_measurement_value.GetAsText
            End If

            'create Slope from DEM
            ArchydroOp.GenerateSlope(pWshLayers, strOutputMeasurement, trackcancel, message, strMsg)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If
            'end creating Slope

            'Add output to map
            If (m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap) Then

                Dim pSlopeLayer As ApLayer = pWshLayers.GetApLayerByTagName("WshSlope")
                ' The output value is rebuilt as a raster layer from the path resolved in
                ' pSlopeLayer, packed back into the parameter, then added to the map under the
                ' layer's name.
                out_slope_value = m_gpUtilities.CreateParameterValue(pSlopeLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(out_slope_value, out_slope_param)
                m_gpUtilities.AddToMap(out_slope_value, pSlopeLayer.Name, False, Nothing)

                Call ApConfigGp.ApplySymbology(m_apProgMgr, pSlopeLayer)
                ' Writes the resolved path back as the parameter's text after symbology is
                ' applied.
                out_slope_param.Value.SetAsText(pSlopeLayer.FullDataPathFC)

            End If
            'end Adding output to map

        Catch ex As Exception
            ' Any exception is reported to the caller as an error message carrying the full
            ' exception text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#End Region

#Region "UpdateMessages"
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            ' Returns early when validation already produced an error; otherwise it only logs
            ' exceptions.
            If (Messages.IsError) Then
                Exit Sub
            End If



        Catch ex As Exception
            'Write the error message into Log File
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
#End Region

#Region "UpdateParameters"
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            'the code here is added for the situation when the settings
            'were saved in ArcHydro case,GP tool is then launched from
            ' View/GE tabs
            'It will help us to avoid validation error and
            ' turn off m_iInitTool in all other functions
            If m_iInitTool <> 0 Then
                ' Clearing the flag first makes the ParameterInfo call below take the configured
                ' path instead of the placeholder path.
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    For iPar As Integer = 0 To m_parameters.Count - 1
                        Dim pPar3 As IGPParameter3 = paramvalues.Element(iPar)
                        Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pPar3)
                        ' Configured defaults are copied position by position until the first
                        ' parameter that already has text, so values supplied by the caller stop
                        ' the copy there.
                        If pValue.GetAsText <> "" Then
                            Exit For
                        End If
                        Dim pPar1 As IGPParameter = m_parameters.Element(iPar)
                        Dim pVale1 As IGPValue = m_gpUtilities.UnpackGPValue(pPar1)
                        pValue.SetAsText(pVale1.GetAsText)
                        m_gpUtilities.PackGPValue(pValue, pPar3)

                    Next
                End If

            End If

            ' From here on, the live values array serves as the parameter definitions for the next
            ' InternalValidate call.
            m_parameters = paramvalues

            'Before executing this tool, you'd better run "Hydro Correct" tool at first 

            Dim in_rawdem_param As IGPParameter = paramvalues.Element(m_DEMIndex)
            Dim in_rawdem_value As IGPValue = m_gpUtilities.UnpackGPValue(in_rawdem_param)

            'Set the output slope properties
            If Not in_rawdem_value.IsEmpty() Then
                Dim out_slope_param As IGPParameter = paramvalues.Element(m_SlopeIndex)
                Dim out_slope_value As IGPValue = m_gpUtilities.UnpackGPValue(out_slope_param)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, in_rawdem_value, out_slope_value)
                m_gpUtilities.PackGPValue(out_slope_value, out_slope_param)
            End If

        Catch ex As Exception
            'Write the error message into Log File
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
#End Region

#End Region

End Class
