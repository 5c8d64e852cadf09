' Registers a geoprocessing tool that runs Arc Hydro flow accumulation, turning one flow direction
' raster into one flow accumulation raster. ParameterInfo builds the two parameters: at first as
' bare raster placeholders cached in m_parametersInit, and later, once UpdateParameters sets
' m_iInitTool to 0, from the Arc Hydro configuration of the current map or from ArcHydroTools.xml.
' Validate passes through UpdateParameters and InternalValidate. Execute checks the Spatial
' Analyst license, revalidates, resolves both layers, calls ArcHydroOp.FlowAccumulation and can
' add the result to the map. Position 0 is the input and position 1 is the output throughout.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro

Public Class AHFlowAccumulation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ' Registered com interfaces to define mapping between vb.net classes and Com


    Public Const ClassId As String = "3dd09737-7d1a-497f-a694-b7e32cd26a91"
    Public Const InterfaceId As String = "3db7db3a-91c8-4657-aa0a-e3e39cdd3ab0"
    Public Const EventsId As String = "eec16877-57f2-4c69-91cf-d774b398e899"

    ''' <summary>
    ''' File name handed to the framework through MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FlowAccumulation_archydro.xml"
    Private m_helpContextID As Long = 60030009
    Private m_gpUtilities As IGPUtilities2 = New GPUtilities
    ''' <summary>
    ''' Parameter array that InternalValidate checks against. It starts as the ParameterInfo result,
    ''' and from the first UpdateParameters call on it is the live paramvalues array.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Arc Hydro program manager. It is taken from the map if one is attached there; otherwise it
    ''' is built from ArcHydroTools.xml. Both ParameterInfo and Execute set it.
    ''' </summary>
    Private m_apProgMgr As PRIREFEN.ApFramework.ApProgworkMgr

    ''' <summary>
    ''' Configuration node name returned by LoadXml. It is passed to every ApConfigGP lookup
    ''' together with m_ahProjName.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Used only to read AddOutputsToMap when Execute decides whether to show the output.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Positions of the input and output parameters. ParameterInfo sets them to 0 and 1 to match
    ''' its Add order, and UpdateParameters reads them.
    ''' </summary>
    Private m_FlowDirIndex As Integer
    Private m_FlowAccIndex As Integer

    'initial the tool status
    Private m_iInitTool As Integer = -9999
    'keep the initial parameters
    Private m_parametersInit As IArray
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "FlowAccumulation"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Flow Accumulation"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The function name is resolved through the toolbox factory, so it must match the
            ' string returned by Name.
            Dim nameFact As IGPFunctionFactory = New AHGPFunctionFactory

            Return CType(nameFact.GetFunctionName("FlowAccumulation"), IName)

        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim parameters As IArray, parameter As IGPParameterEdit3

            Dim FlowDirGridLayer As PRIREFEN.ApFramework.ApLayer
            Dim FlowAccGridLayer As PRIREFEN.ApFramework.ApLayer

            Dim workspace As String

            Try


                'get program manager
                If m_iInitTool = 0 Then

                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities

                    End If
                    ' Looks up a program manager already bound to the map. If none is found, a new
                    ' one loads ArcHydroTools.xml from the application path, and the configuration
                    ' node name comes from LoadXml. On that path m_ahProjName keeps whatever value
                    ' it had before.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New PRIREFEN.ApFramework.ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                Else
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit

                    End If

                End If


                '##### handle others ####
                parameters = New Array
                parameter = New GPParameter
                If m_iInitTool = 0 Then

                    ' Gets the configured FlowDirGrid layer for this project. Placeholder mode
                    ' instead builds an empty raster layer with the same tag, so the parameter
                    ' type stays the same in both modes.
                    FlowDirGridLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", workspace)

                Else
                    FlowDirGridLayer = New PRIREFEN.ApFramework.ApLayer
                    FlowDirGridLayer.TagName = "FlowDirGrid"
                    FlowDirGridLayer.LayerType = PRIREFEN.ApFramework.ApLayer.ApLayerType.Raster

                End If
                ' The input parameter is built with an empty workspace. Only the output parameter
                ' below receives the workspace variable left after the layer lookups.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", FlowDirGridLayer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                parameters.Add(parameter)
                m_FlowDirIndex = 0

                If m_iInitTool = 0 Then
                    FlowAccGridLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", workspace)

                Else
                    FlowAccGridLayer = New PRIREFEN.ApFramework.ApLayer
                    FlowAccGridLayer.TagName = "FlowAccGrid"
                    FlowAccGridLayer.LayerType = PRIREFEN.ApFramework.ApLayer.ApLayerType.Raster

                End If

                parameter = ApConfigGP.GetGPParameterFromApLayer(workspace, FlowAccGridLayer, "Output_Flow_Accumulation_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)


                parameters.Add(parameter)
                m_FlowAccIndex = 1

                ' Only the placeholder array is cached. Configuration-based arrays are rebuilt on
                ' every call.
                If Not (m_iInitTool = 0) Then
                    m_parametersInit = parameters

                End If


                Return parameters
            Catch ex As Exception
                ' After logging, the property returns Nothing. Callers such as UpdateParameters
                ' check for Nothing before using the result.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every exit, including the early return of the cached array, and forces a
                ' collection plus pending finalizers after each call.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try


        End Get

    End Property


    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            ' On the first Validate, ParameterInfo is still in placeholder mode unless
            ' UpdateParameters has already run.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo

            End If

            ' UpdateParameters runs before InternalValidate so that loaded defaults and derived
            ' output properties are checked in this same pass.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            Dim errorMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, errorMessage)
            ' This is set only on success. If an exception occurs, it is logged and the function
            ' returns it as an error message.
            Validate = errorMessage


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any exception is turned into a single error message instead of being thrown back to
            ' the framework.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try


    End Function
    ' Function: Execute (Inherited from IGeoProcessorFunction)
    '
    '
    ' Purpose: This function executes the task, taking the parameter array of input values
    '   and returning the parameter array of export values.
    ' Arguments:
    '   paramvalues (IArray): array of IGPValues containing the parameter values for this
    '       execution of the tool. (This array is identical to the object returned in
    '       ParameterInfo)
    '   TrackCancel (ITrackCancel): CancelTracker object which allows users to cancel
    '       operations.
    '   envMgr (IGeoProcessorEnvironment): object containing the environment settings
    '       From the geoprocessing dialog box.
    '   
    Public Sub Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim strMessage As String
        Dim GPVaulesLayer As PRIREFEN.ApFramework.ApLayer
        Dim ChangeGP As Boolean
        Dim idxParameter As IGPParameter
        Dim idxLayer As PRIREFEN.ApFramework.ApLayer
        Dim idxValue As IGPValue
        Dim idxWorkspace As String

        Dim errorMessages As IGPMessages

        Try

            'check extension
            RasterHelper.CheckSpatialAnalystLicense(strMessage)
            ' An empty strMessage means the license is available. Any text aborts the run before
            ' configuration is loaded.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            'check the params
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' A validation error only flags a second validation pass here. Which parameter failed
            ' is decided further down.
            If errorMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ChangeGP = True
            End If

            ' Reloads the program manager in the same way as ParameterInfo, so Execute works even
            ' if ParameterInfo never ran in configuration mode.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New PRIREFEN.ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            'try to cover the list errors. 
            If errorMessages.GetMessage(0).IsError = True AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter)).IsEmpty Then

                idxParameter = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(idxParameter)
                idxLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", idxWorkspace)
                idxValue = ApConfigGP.GPValueFromApLayer(idxWorkspace, idxLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(idxValue, idxParameter)

                ChangeGP = True
            End If

            ' Revalidates so that the filled-in input, or the earlier errors, are reflected in
            ' errorMessages before the per-parameter check.
            If ChangeGP = True Then
                'change GP(s)
                errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'recalculate result
            ChangeGP = False
            ' Both parameters are checked before exiting, so the user sees every bad parameter in
            ' one run.
            If errorMessages.GetMessage(0).IsError = True Then
                ChangeGP = True
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
            End If
            If errorMessages.GetMessage(1).IsError = True Then
                ChangeGP = True
                message.AddError(2, "out_flow_accumulation_raster not defined properly.")
            End If

            If ChangeGP = True Then
                Exit Sub
            End If


            '#######build valuetable for data layers ########
            'the input grids, and out put grid are always pute in the outputworkspace folder
            Dim flowDirGV As IGPValue
            Dim parameter As IGPParameter
            Dim flowDirLayer As PRIREFEN.ApFramework.ApLayer
            parameter = paramvalues.Element(0)
            flowDirGV = m_gpUtilities.UnpackGPValue(parameter)

            Dim flowAccGV As IGPValue
            parameter = paramvalues.Element(1)
            flowAccGV = m_gpUtilities.UnpackGPValue(parameter)


            Dim applayers As PRIREFEN.ApFramework.ApLayers
            Dim workspaceGPValues As Hashtable
            workspaceGPValues = New Hashtable
            applayers = New PRIREFEN.ApFramework.ApLayers
            flowDirLayer = applayers.Create("FlowDirGrid", True)
            applayers.Add(flowDirLayer, flowDirLayer.TagName)
            ' The hashtable keys are layer tag names. Each tag must match the key under which the
            ' layer was added to applayers, so the two can be paired up.
            workspaceGPValues.Add(flowDirLayer.TagName, flowDirGV)

            flowDirLayer = applayers.Create("FlowAccGrid", False, PRIREFEN.ApFramework.ApLayer.ApLayerType.Raster, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.OnDemand)
            applayers.Add(flowDirLayer, flowDirLayer.TagName)
            workspaceGPValues.Add(flowDirLayer.TagName, flowAccGV)

            Dim layersOutput As PRIREFEN.ApFramework.ApLayers
            ' Resolves the tagged layers against the user's values and the project configuration.
            ' Failure is reported through strMessage, which must still be empty after the license
            ' check to get here.
            layersOutput = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, applayers, workspaceGPValues, strMessage)

            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            ' The operation writes any failure into strMessage. It also receives TrackCancel and
            ' message for cancel and progress handling.
            ArcHydroOp.FlowAccumulation(layersOutput, TrackCancel, message, strMessage)

            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If


            'check it out to see if want to add data to map
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then

                    GPVaulesLayer = layersOutput.GetApLayerByTagName("FlowAccGrid")
                    ' Builds a raster layer value from the resolved output path. `parameter` still
                    ' refers to element 1, so the packed value replaces the output parameter.
                    flowAccGV = m_gpUtilities.CreateParameterValue(GPVaulesLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                    m_gpUtilities.PackGPValue(flowAccGV, parameter)
                    'add result to map
                    m_gpUtilities.AddToMap(flowAccGV, GPVaulesLayer.Name)
                    'apply symbol

                    ApConfigGP.ApplySymbology(m_apProgMgr, GPVaulesLayer)

                    ' The output parameter text is set to the full data path of the layer that was
                    ' added.
                    parameter.Value.SetAsText(GPVaulesLayer.FullDataPathFC)
                End If

            End If



        Catch ex As Exception
            message.AddError(2, ex.ToString())

        End Try





    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            ' Messages from InternalValidate are returned unchanged. Only exceptions are logged.
            If Messages.IsError = True Then
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)

        End Try


    End Sub


    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim parameter As IGPParameter, GPVaules As IGPValue
            Dim idx As Integer
            ' Runs only on the first call. Setting m_iInitTool to 0 before calling ParameterInfo
            ' makes it read the configured layers instead of the placeholders.
            If m_iInitTool <> 0 Then
                'only fill the initial parameter first time. the m_iInitTool will be changed to 0 in the initial tool. Otherwise the listindex will be disapear. 
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim gpParam As IGPParameter3, targetGPValue As IGPValue
                    idx = 0
                    ' Copies configured defaults in parameter order and stops at the first
                    ' parameter that already has text. Example: input empty and output set, so
                    ' only the input gets its default; input already set, so nothing is copied.
                    For idx = 0 To m_parameters.Count - 1

                        gpParam = paramvalues.Element(idx)
                        targetGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                        If targetGPValue.GetAsText <> "" Then
                            'if the old parameter have value
                            Exit For
                        End If

                        parameter = m_parameters.Element(idx)
                        GPVaules = m_gpUtilities.UnpackGPValue(parameter)
                        targetGPValue.SetAsText(GPVaules.GetAsText)
                        m_gpUtilities.PackGPValue(targetGPValue, gpParam)
                    Next

                End If
            End If

            ' From here on, Validate and Execute validate against the live values, and
            ' ParameterInfo is not consulted again for m_parameters.
            m_parameters = paramvalues



            parameter = paramvalues.Element(m_FlowDirIndex)
            GPVaules = m_gpUtilities.UnpackGPValue(parameter)
            ' Once an input flow direction value exists, ApConfigGP.UpdateOutputProperties derives
            ' the output's properties from the environment and that input. They are then packed
            ' back into the output parameter.
            If Not GPVaules.IsEmpty Then
                Dim targetParameter As IGPParameter = paramvalues.Element(m_FlowAccIndex)
                Dim targetGPValue As IGPValue
                targetGPValue = m_gpUtilities.UnpackGPValue(targetParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, GPVaules, targetGPValue)
                m_gpUtilities.PackGPValue(targetGPValue, targetParameter)

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try


    End Sub

End Class
