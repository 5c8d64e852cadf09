' Runs one Arc Hydro geoprocessing model over every subfolder of a chosen global data folder, as a
' tool exposed to the ArcGIS geoprocessing framework. ParameterInfo loads the Arc Hydro
' configuration and records the configuration file and project, and Validate checks inputs against
' those parameters. Execute then walks the subfolders. For each subfolder holding the configured
' HydroDEM grid, it creates target locations, substitutes them into the configured model arguments
' and runs the model. Afterwards it reopens the recorded configuration and project, so
' ParameterInfo must have run before Execute.
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.IO
Imports Microsoft.Win32
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry

Public Class AHGlobalBatchProcessing
    Implements IGPFunction2

    'private variables
    Private m_gpUtilities As GPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    Private m_metaDataFile As String = "BatchDendriticTerrainPrepro_archydro.xml"
    Private m_helpContextID As Long = 60040002
    ''' <summary>
    ''' Parameter definitions cached by Validate on first use; Execute validates against this same
    ''' cached array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node key: it is passed in to look up a manager in the map, and it is replaced
    ''' by the value LoadXml returns when a new manager is built.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Project name in the map; it is set only when a manager already exists in the map, and
    ''' Execute passes it back to OpenArcHydroConfig_archydro.
    ''' </summary>
    Private m_ahProjName As String

    ' Function Guids
    Public Const ClassId As String = "d3fbedfb-6992-4dcf-8c6e-37b4b78584f4"
    Public Const InterfaceId As String = "5bf8989a-caa7-4519-abd5-d5dabd1b7ff1"
    Public Const EventsId As String = "8cc97da1-b5ea-45d5-b535-0b03a32626f5"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "BatchDendriticTerrainPrepro"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Batch Dendritic Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Prefers the Arc Hydro manager already attached to the map. Only when none exists
                ' is ArcHydroTools.xml loaded from the application path into a fresh manager.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = String.Concat(ApConfig.AppPath(), "ArcHydroTools.xml")
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahdName = String.Concat(ApConfig.AppPath(), "ArcHydroTools.xml")
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray
                Dim inputGlobalDBLocation As Geoprocessing.IGPParameterEdit3
                Dim outputComplete As Geoprocessing.IGPParameterEdit3

                [paramArray] = New ESRI.ArcGIS.esriSystem.Array
                inputGlobalDBLocation = New GPParameter
                outputComplete = New GPParameter

                ' The first parameter is a required input folder, read as text in Execute. The
                ' second is a derived Boolean output that Execute never sets explicitly.
                inputGlobalDBLocation = ApConfigGP.GetGPParameterFolder("", "in_globaldata_location", _
                    "Input Global Data Location", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inputGlobalDBLocation)

                outputComplete = ApConfigGP.GetGPParameterBoolean(Nothing, False, _
                    "out_globalbatch_complete", "Output Complete", _
                    esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(outputComplete)

                Return [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            Finally
                ' Forces a full collection and waits for finalizers each time the property is
                ' read, so wrappers for COM objects created here can be released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo reloads configuration on each read, so it is read once here and reused
            ' on later validations.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            Return m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            ' Any exception becomes a single error message with code 2 instead of propagating to
            ' the framework.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim returnErrors As Boolean
            Dim paramIn As IGPParameter
            Dim paramValue As IGPValue
            Dim globalDataLocation As String
            Dim globalDataDirectoryInfo As DirectoryInfo
            Dim layerStatus As String = Nothing

            returnErrors = False

            ' Validates without updating values. Any error-severity message stops execution, but
            ' the specific folder error is added only when the first message is itself an error.
            Dim checkArguments As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If checkArguments.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                returnErrors = True
            End If
            If checkArguments.GetMessage(0).IsError Then
                message.AddError(2, "input global data location not defined properly.")
            End If

            If returnErrors Then
                Exit Sub
            End If

            paramIn = paramvalues.Element(0)   'Input Global Data Location
            paramValue = m_gpUtilities.UnpackGPValue(paramIn)
            globalDataLocation = paramValue.GetAsText()
            globalDataDirectoryInfo = New DirectoryInfo(globalDataLocation)

            ' Fetches the configured HydroDEM layer. Only its Name is used later, as the file name
            ' looked for inside every subfolder.
            Dim checkLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", layerStatus, True, _
                ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
            message.AddMessage("Name of the grid used to setup the spatial references: " & checkLayer.Name)

            ' The configured string holds the model tool name followed by space-separated
            ' arguments. For example, "MyModel a b" yields model "MyModel" and arguments "a" and
            ' "b", so no argument may contain a space.
            Dim batchProcessingModelName As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalBatchTerrainProcessing", "BatchProcessingModelName", "", "")
            Dim batchModelVB() As String = batchProcessingModelName.Split(" "c)
            Dim batchProcessingModel As String = batchModelVB(0)
            message.AddMessage("Model used: " & batchProcessingModel)

            Dim ahToolboxName As String
            Using arcGISKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS", False)
                ahToolboxName = CStr(arcGISKey.GetValue("InstallDir")) & "ArcToolbox\Toolboxes\Arc Hydro Tools.tbx"
            End Using

            'Execute the geoprocessing model 
            Dim batchGeoProcessor As IGeoProcessor = New GeoProcessor

            'disable add outputs to map
            Dim addOutputsToMapSetting As Boolean = batchGeoProcessor.AddOutputsToMap
            ' Outputs of each model run are kept out of the map during the batch; the saved
            ' setting is restored in the Finally block.
            batchGeoProcessor.AddOutputsToMap = False

            Dim obGPUtilities2 As IGPUtilities2 = New GPUtilities
            Dim projectLayerName As String
            Try
            ' Only immediate subfolders are scanned, not nested ones. Each is processed
            ' independently, so one failing folder does not stop the rest.
            For Each subInfo As DirectoryInfo In globalDataDirectoryInfo.GetDirectories()

                'check for cancel event
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked once per folder, before any work for it. Exit Sub
                    ' still runs the Finally block, so settings and configuration are restored.
                    If Not trackcancel.Continue Then
                        message.AddMessage("Operation cancelled by the user!")
                        Exit Sub
                    End If
                End If

                ' Builds the expected grid path, e.g. folder C:\G\A and layer name HydroDEM give
                ' C:\G\A\HydroDEM. A folder is processed only if that dataset opens.
                projectLayerName = String.Concat(subInfo.FullName, "\", checkLayer.Name)
                'go through each directory to check if there is a project layer
                If Not obGPUtilities2.OpenDatasetFromLocation(projectLayerName) Is Nothing Then

                    Dim param As IVariantArray = New VarArray
                    'add the location name 
                    param.Add(projectLayerName)

                    ' CreateTargetLocations_archydro is given the grid path, and its first two
                    ' outputs are taken as the raster and vector locations for this folder.
                    Dim gpResult As IGeoProcessorResult = batchGeoProcessor.Execute("CreateTargetLocations_archydro", param, Nothing)
                    Dim rasterLocation As String = gpResult.GetOutput(0).GetAsText()
                    Dim vectorLocation As String = gpResult.GetOutput(1).GetAsText()

                    'construct the parameters
                    param = New VarArray

                    Dim paramText As String
                    Dim paramIndex As Integer = 1
                    ' Rebuilds the argument list from token 1 onward, replacing the raster and
                    ' vector placeholder keys with this folder's locations, so each folder's
                    ' outputs go to its own targets.
                    For paramIndex = 1 To batchModelVB.Length - 1
                        paramText = batchModelVB(paramIndex)
                        paramText = paramText.Replace(ApConfigWork.K_RasterLocation, rasterLocation)
                        paramText = paramText.Replace(ApConfigWork.K_VectorLocation, vectorLocation)
                        param.Add(paramText)
                    Next

                    Try
                        ' Validating first lets a bad argument set produce a message rather than
                        ' an exception, and the loop then moves on to the next folder.
                        Dim checkMessages As IGPMessages = batchGeoProcessor.Validate(batchProcessingModel, param, False)
                        If checkMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                            message.AddMessage(batchProcessingModelName & " could not be validated!")
                        Else
                            batchGeoProcessor.Execute(batchProcessingModel, param, Nothing)
                        End If
                    Catch ex As Exception
                        message.AddWarning("Error with model " & batchProcessingModelName & " for directory " & _
                                    subInfo.Name & ".")
                        message.AddError(2, ex.ToString())
                    End Try

                Else
                    ' Folders without the grid are skipped with a warning naming the folder.
                    message.AddWarning(checkLayer.Name & " does not exist in directory " & subInfo.FullName & _
                                       ". " & subInfo.Name & " was not processed.")
                End If

            Next

            Finally
            'reset geoprocessor 
            batchGeoProcessor.AddOutputsToMap = addOutputsToMapSetting

            ' Runs whether the loop ends normally, is cancelled or throws. It reopens the
            ' configuration file and project recorded by ParameterInfo so the session ends on that
            ' setup.
            message.AddMessage("Reset original Arc Hydro configuration " & m_ahdName & " and project " & m_ahProjName & ".")
            'execute the OpenArcHydroConfig_archydro tool
            Dim param2 As IVariantArray = New VarArray
            param2.Add(m_ahdName)
            param2.Add(m_ahProjName)
            batchGeoProcessor.Execute("OpenArcHydroConfig_archydro", param2, Nothing)
            End Try

        Catch ex As Exception
            ' Failures outside the per-folder handling, including in the Finally block, are
            ' reported as one error with the full exception text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks the function up through the factory by the same string Name returns, so the
            ' two must stay identical.
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryIn.GetFunctionName("BatchDendriticTerrainPrepro")
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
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

    ''' <summary>
    ''' Always reports the tool as licensed; no license check is made here.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' No custom dialog class is given for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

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

    ''' <summary>
    ''' Left empty, so the only message handling comes from Validate.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

    End Sub

    ''' <summary>
    ''' Left empty, so parameter values are never adjusted while the user edits them.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
End Class
