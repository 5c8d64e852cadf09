' Runs a model named in the Arc Hydro configuration over every subfolder of a chosen global data
' folder. ParameterInfo finds or loads the Arc Hydro program manager and records the configuration
' file path and, when a manager is found in the map, the project name. Validate and Execute depend
' on those fields and on the parameter array ParameterInfo builds. For each subfolder holding the
' HydroDEM layer's dataset, Execute creates target locations, puts them into the model's
' arguments, and validates and runs the model. It then reopens the recorded configuration and
' project and, unless cancelled, sets the derived completion flag.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ApHydro
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ApUniqueIDMgr
Imports System.IO

<ComClass("d3fbedfb-6992-4dcf-8c6e-37b4b78584f4", "5bf8989a-caa7-4519-abd5-d5dabd1b7ff1", "8cc97da1-b5ea-45d5-b535-0b03a32626f5"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGlobalBatchProcessing")> _
Public Class AHGlobalBatchProcessing
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' Help topic ID, narrowed to Integer by HelpContext.
    ''' </summary>
    Public Sub New()
        Me.m_helpContextID = 60040002L
    End Sub


    ''' <summary>
    ''' Used by Validate and Execute for internal validation and for packing and unpacking parameter
    ''' values; ParameterInfo recreates it if it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities = New GPUtilities
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Set only by ParameterInfo; Execute reads the DEM layer and the model string through it, so
    ''' ParameterInfo must run before Execute.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it is ever assigned, and replaced by the node name from
    ''' LoadXml only when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Assigned only when a manager already exists in the map; otherwise it stays Nothing when
    ''' Execute reopens the configuration.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Filled on the first Validate call; Execute passes it to InternalValidate as it stands.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>The function name. Instance of GPFunctionName.
    ''' </summary>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name FullName asks the factory for.
            Return "BatchDendriticTerrainPrepro"
        End Get
    End Property

    ''' <summary>This IGPFunction method displays the user end tool name in the ArcToolbox.
    ''' </summary>
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Batch Dendritic Terrain Preprocessing"
        End Get
    End Property

    Private m_metaDataFile As String = "BatchDendriticTerrainPrepro_archydro.xml"

    ''' <summary>Read Only property ParameterInfo that contrains the information about all the input and ouput parameters.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' An existing manager in the map is reused, so the project name can be read from
                ' its current map.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    ' Without a manager in the map, a new one loads the configuration file from
                    ' the application folder.
                    Me.m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    Me.m_configNodeName = m_apProgMgr.LoadXml(Me.m_ahdName)
                Else
                    Me.m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim [paramArray] As IArray
                [paramArray] = New ArrayClass

                Dim strGlobalDataDirectory As IGPParameterEdit
                ' Element 0, the required folder that Execute unpacks as the root to scan.
                strGlobalDataDirectory = ApConfigGPNoAHD.GetGPParameterFolder("", "in_globaldata_location", "Input Global Data Location", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(strGlobalDataDirectory)

                Dim batchComplete As IGPParameterEdit
                ' Element 1, a derived Boolean that starts as False and is packed as True only by
                ' a run that is not cancelled.
                batchComplete = ApConfigGPNoAHD.GetGPParameterBoolean(Nothing, False, "out_globalbatch_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(batchComplete)

                Return [paramArray]
            Catch ex As Exception
                ' A failure is logged and Nothing is returned, so the tool then has no parameter
                ' list.
                ApConfig.Write2Log(ex.ToString)
                Return Nothing
            Finally
                ' Runs on both the success and the failure path of building the parameters.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>This Function provides tool level validation for parameters. dynamic validation for each parameter is not consistant with the validation for all the paramters. 
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Builds the parameter list once and reuses it for every later validation.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            Dim messages As IGPMessages = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Return messages
        Catch ex As Exception
            ' Any exception yields Nothing instead of a message set.
            Return Nothing
        End Try
    End Function

    ''' <summary>Function.Execute. 
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim bOutputsToMap As Boolean
        Dim geoProcessor As IGeoProcessor = Nothing
        Dim bCancelled As Boolean = False
        Try
            'check parameters
            Dim messages As IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            Dim IsError As Boolean = False
            ' The run stops on any error severity, but the custom message is added only when the
            ' first message is itself an error.
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then IsError = True
            Dim MSG As IGPMessage = messages.GetMessage(0)
            If MSG.IsError Then
                message.AddError(2, "input global data location not defined properly.")
            End If
            If IsError Then Return

            Dim pGPParamDirectory As IGPParameter
            pGPParamDirectory = CType(paramvalues.Element(0), IGPParameter)
            Dim inFolderGPValue As IGPValue
            inFolderGPValue = Me.m_gpUtilities.UnpackGPValue(pGPParamDirectory)

            Dim globalFolder As DirectoryInfo
            ' The folder path comes from the text form of parameter 0.
            globalFolder = New DirectoryInfo(inFolderGPValue.GetAsText)

            Dim curDEMLayer As ApFramework9.ApLayer
            ' Each subfolder is expected to contain a dataset named like this layer.
            curDEMLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "HydroDEM")
            message.AddMessage("Name of the grid used to setup the spatial references: " + curDEMLayer.Name)

            'get the model to use
            Const strBatchProcessingModelName As String = "BatchProcessingModelName"
            Dim auxModelString As String
            ' The setting is space separated: the first token is the model name and the rest are
            ' arguments that may hold %RASTERLOCATION% and %VECTORLOCATION%. Consecutive spaces
            ' give empty tokens, which become empty arguments.
            auxModelString = m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GlobalBatchTerrainProcessing", strBatchProcessingModelName, "")
            Dim auxModelStringArray() As String
            auxModelStringArray = auxModelString.Split(New Char() {CChar(" ")})

            Dim strModelName As String
            strModelName = auxModelStringArray(0) ' The first element in the model string is the name of the model
            message.AddMessage("Model used: " + strModelName)

            Dim hkLocalMachine As Microsoft.Win32.RegistryKey
            hkLocalMachine = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS", False)
            Dim strArcGISDir As String
            ' The toolbox path below is formed by direct concatenation, so InstallDir is taken to
            ' end with a separator.
            strArcGISDir = CType(hkLocalMachine.GetValue("InstallDir"), String)
            hkLocalMachine.Close()
            Dim strToolboxName As String
            strToolboxName = strArcGISDir + "ArcToolbox\Toolboxes\Arc Hydro Tools.tbx"

            geoProcessor = New GeoProcessor
            ' The caller's setting is saved and outputs are kept off the map during the batch. It
            ' is restored when the run ends, including on a cancel or an exception. A cancel ends
            ' the loop early, so the configuration is still reopened.
            bOutputsToMap = geoProcessor.AddOutputsToMap
            geoProcessor.AddOutputsToMap = False

            ''do the items in the dataframe
            Dim curFolder As DirectoryInfo
            Dim dataFrameFullName As String

            Dim parameterArray As IVariantArray
            Dim feedbackMsg As String
            Dim gpUtilities As IGPUtilities2
            gpUtilities = New GPUtilities
            ' Only direct subfolders are scanned; nested folders are not searched.
            For Each curFolder In globalFolder.GetDirectories()
                ' Cancel is checked once per folder before its work starts, so a model that is
                ' already running finishes first.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue() Then
                        message.AddMessage("Operation cancelled by the user!")
                        bCancelled = True
                        Exit For
                    End If
                End If
                ' For example, folder D:\global\tile1 and a layer named DEM give
                ' D:\global\tile1\DEM.
                dataFrameFullName = String.Concat(curFolder.FullName, "\", curDEMLayer.Name)

                ' A folder without the dataset gets a warning and is skipped, and the loop goes
                ' on.
                If Not gpUtilities.OpenDatasetFromLocation(dataFrameFullName) Is Nothing Then
                    parameterArray = New VarArray
                    parameterArray.Add(dataFrameFullName)
                    Dim gpTarget As IGeoProcessorResult
                    ' Outputs 0 and 1 of the target tool are read as the raster and vector
                    ' locations. An exception here is outside the inner Try, so it ends the whole
                    ' loop through the outer Catch.
                    gpTarget = geoProcessor.Execute("CreateTargetLocations_archydro", parameterArray, Nothing)
                    Dim rasterLocationGPValue As IGPValue
                    Dim vectorLocationGPValue As IGPValue
                    Dim rasterLocation As String
                    Dim vectorlocation As String
                    rasterLocationGPValue = gpTarget.GetOutput(0)
                    vectorLocationGPValue = gpTarget.GetOutput(1)
                    rasterLocation = rasterLocationGPValue.GetAsText()
                    vectorlocation = vectorLocationGPValue.GetAsText()

                    ' Execute the model
                    parameterArray = New VarArray
                    ' Starts at 1 to skip the model name. With tokens "M", "%RASTERLOCATION%\fdr"
                    ' and raster location C:\r, the single argument becomes C:\r\fdr.
                    For i As Integer = 1 To auxModelStringArray.Length - 1
                        feedbackMsg = auxModelStringArray(i)
                        feedbackMsg = feedbackMsg.Replace("%RASTERLOCATION%", rasterLocation)
                        feedbackMsg = feedbackMsg.Replace("%VECTORLOCATION%", vectorlocation)
                        parameterArray.Add(feedbackMsg)
                    Next i
                    ' A failure for one folder adds a warning and an error, and the loop continues
                    ' with the next folder.
                    Try
                        Dim valMessages As IGPMessages
                        valMessages = geoProcessor.Validate(strModelName, parameterArray, False)
                        ' A model that fails validation for a folder is reported as a plain
                        ' message, not an error, and is not executed.
                        If valMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                            message.AddMessage(auxModelString + " could not be validated!")
                        Else
                            ' Execute the model
                            gpTarget = geoProcessor.Execute(strModelName, parameterArray, Nothing)
                        End If
                    Catch ex As Exception
                        message.AddWarning("Error with model " + auxModelString + " for directory " + curFolder.Name + ".")
                        message.AddError(2, ex.ToString)
                    End Try
                Else
                    message.AddWarning(curDEMLayer.Name + " does not exist in directory " + curFolder.FullName + ". " + _
                                       curFolder.Name + " was not processed.")
                End If
            Next
            'reset the outputs to the geoprocessor
            geoProcessor.AddOutputsToMap = bOutputsToMap
            ' Reopens the configuration file and project captured when ParameterInfo ran. If no
            ' manager was found in the map, m_ahProjName was never set.
            message.AddMessage("Reset original Arc Hydro configuration " + m_ahdName + " and project " + m_ahProjName + ".")
            ' Runs after a completed or cancelled loop, but not after an exception reaches the
            ' outer Catch.
            parameterArray = New VarArray
            parameterArray.Add(Me.m_ahdName)
            parameterArray.Add(Me.m_ahProjName)
            geoProcessor.Execute("OpenArcHydroConfig_archydro", parameterArray, Nothing)
            ' The flag is set even when individual folders were skipped or their models failed.
            If Not bCancelled Then
                Dim completeValue As IGPBoolean = New GPBoolean
                completeValue.Value = True
                Me.m_gpUtilities.PackGPValue(CType(completeValue, IGPValue), CType(paramvalues.Element(1), IGPParameter))
            End If
        Catch ex As Exception
            ' Reaching here skips the reopen and leaves the completion flag False.
            message.AddError(2, ex.ToString)
        Finally
            ' The setting is restored only when the geoprocessor was already created; an exception
            ' before that leaves nothing to restore.
            If Not geoProcessor Is Nothing Then geoProcessor.AddOutputsToMap = bOutputsToMap
        End Try
    End Sub

    ''' <summary>This method is used for getting the Full name of our class factory. The class factory's full name is used to construct the GPFunctionName object.  The Description object is set by the class factory itself.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The factory builds the name from the same string as Name.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Dim fName As IName
            fName = CType(factoryName.GetFunctionName("BatchDendriticTerrainPrepro"), IName)
            Return fName
        End Get
    End Property


    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private m_helpContextID As Long
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed without any check.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property
End Class
