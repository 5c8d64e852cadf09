' Defines an Arc Hydro geoprocessing tool that burns a stream raster into a raw DEM and writes an
' AGREE DEM raster. ParameterInfo builds seven parameters in a fixed order and records each
' position in an index field. The framework then calls Validate, which runs UpdateParameters, the
' utility's InternalValidate and UpdateMessages in that order. Execute checks the Spatial Analyst
' license and fills missing inputs from the Arc Hydro configuration. It then maps the values to
' tagged layers, runs ArcHydroOp.DEMReconditioningGP and adds the output to the map. The members
' share m_iInitTool, m_parameters and the configuration fields, so what one call sets is read by
' later calls.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports System.Collections

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can list, validate and run the tool;
''' fields written in one framework call are read in later ones, so call order matters.
''' </summary>
Public Class AHDEMReconditioningfromStreamGrid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Public Const ClassId As String = "a299d83a-0dfe-404e-bafe-a1cacd0688c8"
    Public Const InterfaceId As String = "c3a3398f-af02-4c92-88ed-5ec11af0d841"
    Public Const EventsId As String = "b84ef5f5-1fd9-4409-84af-0b23d692bb91"

    Private m_metaDataFile As String = "DEMReconditioning_archydro.xml"

    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property, so the value must stay
    ''' within Integer range to convert without an overflow exception.
    ''' </summary>
    Private m_helpContextID As Long = 60030006


    ''' <summary>
    ''' Shared utility object used to unpack and pack parameter values, run internal validation and
    ''' add the output to the map; ParameterInfo recreates it if it has become Nothing.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities

    ''' <summary>
    ''' Parameter set that InternalValidate checks against; starts as Nothing, is filled from
    ''' ParameterInfo by Validate, and is replaced by the incoming values in UpdateParameters.
    ''' Execute reads it without filling it, so it relies on an earlier Validate call.
    ''' </summary>
    Dim m_parameters As IArray

    ''' <summary>
    ''' Arc Hydro program manager that supplies configured layers and default values; it is looked
    ''' up in the current map first and otherwise loaded from ArcHydroTools.xml.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Configuration node name returned by LoadXml and passed to every lookup of layers and
    ''' function parameters.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project name in layer lookups; it is only refreshed when the
    ''' program manager comes from the map.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Only read for its AddOutputsToMap setting in Execute.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Position fields are assigned 0 to 6 as ParameterInfo adds each parameter; Execute also uses
    ''' the literal message indexes 0, 1 and 5, which must stay equal to the raw DEM, stream and
    ''' output positions.
    ''' </summary>
    Private m_AgreeDEMIndex As Integer
    Private m_RaiseNegativeIndex As Integer
    Private m_SharpDropIndex As Integer
    Private m_SmoothDropIndex As Integer
    Private m_RawDemIndex As Integer
    Private m_AgreeStreamIndex As Integer

    Private m_StreamBufferIndex As Integer
    ''' <summary>
    ''' Mode switch for ParameterInfo: any nonzero value, including the starting -9999, builds
    ''' placeholder parameters without touching configuration, while 0, set by the first
    ''' UpdateParameters call, builds them from the Arc Hydro configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the placeholder parameter set, returned unchanged by later ParameterInfo calls
    ''' while m_iInitTool is still nonzero.
    ''' </summary>
    Dim m_parametersInit As IArray
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "DEMReconditioningfromStreamGrid"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "DEM Reconditioning from Stream Grid"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryManager As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()

            ' Looked up by the same string that Name returns, so the two names must stay identical
            ' for the factory to find this tool.
            Return factoryManager.GetFunctionName("DEMReconditioningfromStreamGrid")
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
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' In configuration mode, each call loads the program manager again and rebuilds
                ' the array; only placeholder mode returns a cached array.
                If (m_iInitTool = 0) Then

                    If (m_gpUtilities Is Nothing) Then
                        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                    End If
                    ' Prefers a program manager already attached to the map; when none exists, a
                    ' new one reads ArcHydroTools.xml from the application path and yields the
                    ' node name.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If (m_apProgMgr Is Nothing) Then

                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                ElseIf (Not (m_parametersInit Is Nothing)) Then
                    ' Placeholder mode after the first call: the cached array is returned, so the
                    ' first call's layer types and empty values persist until UpdateParameters
                    ' switches modes.
                    Return m_parametersInit
                End If
                Dim parameters As IArray = New Array
                Dim parameter As IGPParameterEdit3 = New GPParameter
                Dim returnLayer As IGPParameterEdit3 = New GPParameter
                Dim paramLayer As ApLayer
                Dim strParamVar As String
                Dim bufferValue As String
                Dim smoothDropValue As String
                Dim sharpDropValue As String
                ' The three defaults are read from the DEMReconditioning section of the
                ' configuration only in configuration mode; in placeholder mode the strings stay
                ' unassigned and are never used.
                If (m_iInitTool = 0) Then

                    bufferValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                               "StreamBufferNumCells", "", "")

                    smoothDropValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                               "SmoothDropRaise", "", "")

                    sharpDropValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", _
                                                                   "SharpDropRaise", "", "")

                End If

                If (m_iInitTool = 0) Then
                    ' strParamVar is handed to each GetApLayer call and is then passed to the
                    ' output parameter builder; the two inputs get an empty first argument
                    ' instead.
                    paramLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strParamVar, _
                                                            True, ApLayer.ApLayerType.RasterLayer, _
                                                            esriGeometryType.esriGeometryPoint, ApLayer.ApHas.non, _
                                                            ApLayer.ApHas.non, Nothing)

                Else
                    ' Placeholder layers carry only a tag name and a GRID layer type, enough for
                    ' GetGPParameterFromApLayer to shape the parameter before any configuration is
                    ' loaded.
                    paramLayer = New ApLayer
                    paramLayer.TagName = "RawDEM"
                    paramLayer.LayerType = ApLayer.ApLayerType.GRIDLayer
                End If
                ' The final argument passes the mode switch on, so the helper can tell whether it
                ' is building a placeholder or a configured parameter.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", paramLayer, "Input_Raw_DEM_Raster", _
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                  esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(parameter)
                m_RawDemIndex = 0

                If (m_iInitTool = 0) Then
                    paramLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strParamVar, _
                                                            True, ApLayer.ApLayerType.RasterLayer, _
                                                            esriGeometryType.esriGeometryPoint, ApLayer.ApHas.non, _
                                                            ApLayer.ApHas.non, Nothing)

                Else
                    paramLayer = New ApLayer
                    paramLayer.TagName = "StreamLink"
                    paramLayer.LayerType = ApLayer.ApLayerType.GRIDLayer
                End If
                parameter = ApConfigGP.GetGPParameterFromApLayer("", paramLayer, "Input_Stream_Raster_or_Feature_Class", _
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                  esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(parameter)
                m_AgreeStreamIndex = 1

                Dim value As IGPDouble
                Dim domain As IGPNumericDomain
                value = New GPDouble
                If (m_iInitTool = 0) Then
                    ' The configured string is converted implicitly to Double; text that cannot
                    ' convert, such as an empty string, throws, which the Catch below logs, and
                    ' the property then returns Nothing.
                    value.Value = bufferValue
                End If
                domain = New GPNumericDomain
                ' The buffer must be at least 1 cell with 1 itself allowed, so a value such as 0.5
                ' fails validation while 1 passes.
                domain.LowLimit = 1
                domain.LowLimitInclusive = True
                parameter = New GPParameter
                parameter.Name = "Number_of_Cells_for_Stream_Buffer"
                parameter.DisplayName = "Number of Cells for Stream Buffer"
                parameter.DataType = New GPDoubleType
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.Value = value
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameter.Domain = domain
                parameters.Add(parameter)
                m_StreamBufferIndex = 2

                ' The smooth and sharp drop parameters get no domain, so any Double, including
                ' zero or a negative value, passes validation.
                value = New GPDouble
                If (m_iInitTool = 0) Then
                    value.Value = smoothDropValue
                End If
                parameter = New GPParameter
                parameter.Name = "Smooth_Drop_in_Z_Units"
                parameter.DisplayName = "Smooth Drop in Z Units"
                parameter.DataType = New GPDoubleType
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.Value = value
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)
                m_SmoothDropIndex = 3

                value = New GPDouble
                If (m_iInitTool = 0) Then
                    value.Value = sharpDropValue
                End If
                parameter = New GPParameter
                parameter.Name = "Sharp_Drop_in_Z_Units"
                parameter.DisplayName = "Sharp Drop in Z Units"
                parameter.DataType = New GPDoubleType
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.Value = value
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)
                m_SharpDropIndex = 4

                If (m_iInitTool = 0) Then
                    paramLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeDEM", strParamVar, _
                                                        True, ApLayer.ApLayerType.RasterLayer, _
                                                        esriGeometryType.esriGeometryPoint, ApLayer.ApHas.non, _
                                                        ApLayer.ApHas.non, Nothing)

                Else
                    paramLayer = New ApLayer
                    paramLayer.TagName = "AgreeDEM"
                    paramLayer.LayerType = ApLayer.ApLayerType.GRIDLayer
                End If
                ' The output is the only parameter built with the output direction, and
                ' UpdateParameters later derives its properties from the raw DEM.
                returnLayer = ApConfigGP.GetGPParameterFromApLayer(strParamVar, paramLayer, "Output_AGREE_DEM_Raster", _
                                                              esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                              esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(returnLayer)
                m_AgreeDEMIndex = 5

                ' Optional Boolean that defaults to False, with NEGATIVE_YES and NEGATIVE_NO as
                ' its keywords.
                parameter = ApConfigGP.GetGPParameterBoolean _
                                (ApConfigGP.ReturnBooleanDomain("NEGATIVE_YES", "NEGATIVE_NO"), _
                                False, "Raise_Negative_Values", "Raise Negative Values", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                 esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(parameter)
                m_RaiseNegativeIndex = 6
                ' Only the placeholder array is cached; a configured array is rebuilt on each call
                ' so that it reflects the current map.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If


                Return parameters
            Catch ex As Exception
                ' Errors are logged rather than rethrown, so the getter returns Nothing; Validate
                ' would then hold Nothing in m_parameters.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Forces a full collection and waits for finalizers on every call, which releases
                ' COM objects created while the parameters were built.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                            ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                            As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            Dim inputMessages As IGPMessages
            ' Builds the reference parameter set only once, on the first Validate call.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo()
            End If

            ' UpdateParameters must run before InternalValidate so that defaults and output
            ' properties are already in paramvalues when they are checked.
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' The resulting messages line up with parameter positions, which UpdateMessages and
            ' Execute rely on when they read messages by index.
            inputMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, inputMessages)

            Return inputMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' On failure, a fresh message set carrying the exception text is returned in place of
            ' the validation results.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim strLicValidate As String
            ' The license helper reports a problem through strLicValidate; any non-empty text ends
            ' the run before validation or configuration loading.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strLicValidate)
            If strLicValidate <> "" Then
                message.AddError(2, strLicValidate)
                Exit Sub
            End If

            ' The first pass only decides whether a revalidation is needed: any error, even on a
            ' parameter the fallbacks do not touch, sets hasError.
            Dim inputMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hasError As Boolean
            If inputMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            ' Execute repeats the configuration lookup from ParameterInfo rather than relying on
            ' it, so configured layers are available even if ParameterInfo last ran in placeholder
            ' mode.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim parameter As IGPParameter
            Dim namedValue As IGPValue
            Dim paramLayer As ApLayer

            Dim paramvar As String
            ' Fallback for an invalid raw DEM: the configured RawDEM layer is converted to a value
            ' and packed into position 0 of paramvalues, so a run can proceed with the layer the
            ' configuration names.
            If inputMessages.GetMessage(0).IsError Then
                parameter = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(parameter)
                paramLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                                 m_configNodeName, m_ahProjName, "RawDEM", paramvar, _
                                                 True, ApLayer.ApLayerType.RasterLayer, _
                                                 esriGeometryType.esriGeometryPoint, _
                                                 ApLayer.ApHas.non, ApLayer.ApHas.non, Nothing)
                namedValue = ApConfigGP.GPValueFromApLayer(paramvar, paramLayer, _
                    esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(namedValue, parameter)
                hasError = True
            End If

            ' Same fallback for the stream input, using the configured StreamLink layer at
            ' position 1.
            If inputMessages.GetMessage(1).IsError Then
                parameter = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(parameter)
                paramLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                                 m_configNodeName, m_ahProjName, "StreamLink", paramvar, _
                                                 True, ApLayer.ApLayerType.RasterLayer, _
                                                 esriGeometryType.esriGeometryPoint, _
                                                 ApLayer.ApHas.non, ApLayer.ApHas.non, Nothing)
                namedValue = ApConfigGP.GPValueFromApLayer(paramvar, paramLayer, _
                    esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(namedValue, parameter)
                hasError = True
            End If

            If hasError Then
                ' Revalidates so that the checks below judge the values after any fallbacks, not
                ' the original ones.
                inputMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so that only the three required layers decide whether the run stops; errors on
            ' the numeric parameters or the option do not stop it here.
            hasError = False

            If inputMessages.GetMessage(0).IsError Then
                message.AddError(2, "Input_Raw_DEM_Raster not defined properly.")
                hasError = True
            End If
            If inputMessages.GetMessage(1).IsError Then
                message.AddError(2, "Input_Stream_Link_Raster not defined properly.")
                hasError = True
            End If
            If inputMessages.GetMessage(5).IsError Then
                message.AddError(2, "out_hydrodem_raster not defined properly.")
                hasError = True
            End If

            If hasError Then
                Exit Sub
            End If

            parameter = paramvalues.Element(m_RawDemIndex)
            Dim rawDem As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(m_AgreeStreamIndex)
            Dim agreeStreamLink As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(m_StreamBufferIndex)
            Dim streamBuff As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            Dim bufferCells As Double
            ' Non-numeric text leaves the Double at 0; for example "5" gives 5.0 cells, while
            ' "abc" gives 0.
            If (IsNumeric(streamBuff.GetAsText())) Then
                bufferCells = CDbl(streamBuff.GetAsText())
            End If

            parameter = paramvalues.Element(m_SmoothDropIndex)
            Dim smoothDrop As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            Dim smoothDropValue As Double
            If (IsNumeric(smoothDrop.GetAsText())) Then
                smoothDropValue = CDbl(smoothDrop.GetAsText())
            End If


            parameter = paramvalues.Element(m_SharpDropIndex)
            Dim sharpDrop As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            Dim sharpDropValue As Double
            If (IsNumeric(sharpDrop.GetAsText())) Then
                sharpDropValue = CDbl(sharpDrop.GetAsText())
            End If


            Dim returnParameter As IGPParameter = paramvalues.Element(m_AgreeDEMIndex)
            Dim agreeDem As IGPValue = m_gpUtilities.UnpackGPValue(returnParameter)

            parameter = paramvalues.Element(m_RaiseNegativeIndex)
            Dim raiseNegativeString As String = m_gpUtilities.UnpackGPValue(parameter).GetAsText()
            Dim raiseNegative As Boolean
            ' Only the exact text "true" turns the option on; any other text, including an empty
            ' value, leaves it off.
            If (raiseNegativeString = "true") Then
                raiseNegative = True
            Else
                raiseNegative = False
            End If

            Dim updateLayers As Boolean
            ' Layers and values are paired by tag name; the Hashtable rejects a repeated key, and
            ' each of the three tags here is distinct.
            Dim aoidValuesLocal As Hashtable = New Hashtable
            Dim apLayersLocal As ApLayers = New ApLayers()

            paramLayer = apLayersLocal.Create("RawDEM", True)
            apLayersLocal.Add(paramLayer, paramLayer.TagName)
            aoidValuesLocal.Add(paramLayer.TagName, rawDem)

            paramLayer = apLayersLocal.Create("StreamLink", True)
            apLayersLocal.Add(paramLayer, paramLayer.TagName)
            aoidValuesLocal.Add(paramLayer.TagName, agreeStreamLink)

            ' Unlike the two inputs, the output entry is created with False and a grid layer type
            ' and creation mode.
            paramLayer = apLayersLocal.Create("AgreeDEM", False, ApLayer.ApLayerType.GRIDLayer, ApLayer.ApLayerCreation.gridLayer)
            apLayersLocal.Add(paramLayer, paramLayer.TagName)
            aoidValuesLocal.Add(paramLayer.TagName, agreeDem)


            ' Resolves the three tagged GP values into configured ApLayers; strLicValidate is
            ' passed in again and checked afterwards, and a non-empty value is reported as an
            ' error and ends the run.
            Dim newLayersLocal As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                apLayersLocal, aoidValuesLocal, _
                                strLicValidate, Nothing, "", False)
            If (strLicValidate <> "") Then
                message.AddError(2, strLicValidate)
                Exit Sub
            End If

            ' Passed to the reconditioning call as its layer update flag.
            updateLayers = True

            ' Fetched before the operation runs; its path and name are used afterwards to build
            ' and display the output.
            Dim agreeDemGrid As ApLayer = newLayersLocal.GetApLayerByTagName("AgreeDEM")


            ' The test looks for ".GDB" anywhere in the upper-cased raw DEM path; for example,
            ' C:\Data\Basin.gdb\RawDEM gives a positive position and C:\Data\rawdem gives 0.
            If (InStr(UCase(newLayersLocal.GetApLayerByTagName("RawDEM").FullDataPathFC), ".GDB") > 0) Then
                ' Both drop values and the buffer size are passed as parsed above, so non-numeric
                ' entries arrive as 0.
                ArcHydroOp.DEMReconditioningGP(newLayersLocal, bufferCells, sharpDropValue, _
                smoothDropValue, raiseNegative, updateLayers, trackcancel, message, strLicValidate)
            Else
                ArcHydroOp.DEMReconditioningGP(newLayersLocal, bufferCells, sharpDropValue, _
                smoothDropValue, raiseNegative, updateLayers, trackcancel, message, strLicValidate)
            End If

            If (strLicValidate <> "") Then
                message.AddError(2, strLicValidate)
                Exit Sub
            End If

            ' When the output can go to a map, the return parameter is repacked as a raster layer
            ' value built from the output's data path.
            If (m_gpUtilities.CanAddToMap) Then
                agreeDem = m_gpUtilities.CreateParameterValue(agreeDemGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(agreeDem, returnParameter)
                ' Display and symbology follow the geoprocessor's add-outputs setting, but the
                ' return parameter text is set to the output path either way.
                If (m_geoProcessor.AddOutputsToMap) Then
                    m_gpUtilities.AddToMap(agreeDem, agreeDemGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, agreeDemGrid)
                End If
                returnParameter.Value.SetAsText(agreeDemGrid.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any exception becomes a single error message carrying its full text, including the
            ' stack trace, and is not rethrown.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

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

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim msg As IGPMessage = Messages
            If (msg.IsError) Then

            End If

        Catch ex As Exception
            ' Exceptions are only logged, so Validate still returns the validation messages it
            ' already holds.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim parameter2 As IGPParameter
            Dim namedValue As IGPValue
            ' The first call switches ParameterInfo to configuration mode and rebuilds the
            ' reference set with configured layers and default values.
            If (m_iInitTool <> 0) Then
                m_iInitTool = 0
                m_parameters = ParameterInfo()

                If Not (m_parameters Is Nothing) Then
                    Dim i As Integer = 0

                    ' Walks positions from 0 and copies each configured default into the caller's
                    ' empty values, stopping at the first value that already has text. For
                    ' example, if position 0 is empty and position 1 is filled, only position 0
                    ' receives its default.
                    For i = 0 To m_parameters.Count - 1
                        Dim Tmpparameter2 As IGPParameter3 = paramvalues.Element(i)
                        Dim TmpnamedValue As IGPValue = m_gpUtilities.UnpackGPValue(Tmpparameter2)
                        If (TmpnamedValue.GetAsText() <> "") Then
                            Exit For
                        End If
                        parameter2 = m_parameters.Element(i)
                        namedValue = m_gpUtilities.UnpackGPValue(parameter2)
                        TmpnamedValue.SetAsText(namedValue.GetAsText())
                        m_gpUtilities.PackGPValue(TmpnamedValue, Tmpparameter2)
                    Next

                End If

            End If

            ' From now on m_parameters is the caller's current value array, which InternalValidate
            ' then receives as the reference set.
            m_parameters = paramvalues

            parameter2 = paramvalues.Element(m_RawDemIndex)
            namedValue = m_gpUtilities.UnpackGPValue(parameter2)

            ' Once a raw DEM is set, the output's properties are derived from it through the
            ' environment manager and packed back, so the output follows the input.
            If Not (namedValue.IsEmpty()) Then
                Dim returnParameter As IGPParameter = paramvalues.Element(m_AgreeDEMIndex)
                Dim agreeDem As IGPValue = m_gpUtilities.UnpackGPValue(returnParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, namedValue, agreeDem)
                m_gpUtilities.PackGPValue(agreeDem, returnParameter)

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                            ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                            As ESRI.ArcGIS.Geodatabase.IGPMessages
    End Function

End Class
