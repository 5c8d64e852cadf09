' Geoprocessing tool that builds flow path features from batch points, a flow direction grid,
' catchments and drainage lines. ParameterInfo defines five parameters in a fixed order and
' records each position in an index field. Validate, UpdateParameters and Execute then read
' parameter values through those indexes and use the utilities object that ParameterInfo creates,
' so ParameterInfo has to run before them. Execute checks the Spatial Analyst license and finds or
' loads the project manager. It pairs each layer spec with its parameter value by tag name,
' resolves them into ApLayers and hands them to ArcHydroOp.GenerateFlowPath. Errors are logged and
' returned as messages, not thrown.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class AHGenerateFlowPath
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Used only to read the AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate, UpdateParameters and Execute call it with no null
    ''' check, so they depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' First filled from ParameterInfo in Validate, then replaced by the current value array
    ''' whenever UpdateParameters runs. Execute passes it to InternalValidate.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "GenerateFlowPath_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60110001
    ''' <summary>
    ''' Set only when the manager is not found in the map and the configuration is loaded from the
    ''' application path.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the map, from that map's element name. Layer lookups use
    ''' it to choose the project's defaults.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before its first assignment, so the first lookup gets Nothing. It
    ''' is set from LoadXml when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The five index fields hold positions 0 to 4 in the parameter array, assigned in
    ''' ParameterInfo in the same order the parameters are added.
    ''' </summary>
    Private m_batchpointIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_drainagelineIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_FlowPathIndex As Integer
#Region "IGPFunction2 Implementations"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name passed to the function factory in FullName.
            Return "GenerateFlowPath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate Flow Path"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Looks up the tool's name object through the toolbox factory, under the same string
            ' that Name returns.
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName("GenerateFlowPath")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer; the framework uses its default display.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        ' Reports licensed unconditionally. The Spatial Analyst license is checked at the start of
        ' Execute instead.
        Return True

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing makes the framework use its standard tool dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim sMessage As String
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                ' Tries to reuse the manager attached to the current map. If there is none, a new
                ' manager loads the configuration file from the application path and the project
                ' name is left unchanged.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim pLayer As ApLayer
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name comes from the map element name and is passed to every
                    ' GetApLayer call below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim pParentParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParentParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' Input Batch point feature class (require)
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", sMessage, True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                ' Each parameter takes its default from the configured layer for its tag. The
                ' output parameter is the only one that also receives the message text from the
                ' lookups.
                pParameter = GetGPParameterFromApLayer("", pLayer, "in_batchpoint_features", _
                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                  esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pParameter)
                ' Indexes must follow the Add order. Inserting or reordering a parameter means
                ' updating every index assignment after it.
                m_batchpointIndex = 0

                ' Input Flow Direction grid required
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sMessage, True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                pParameter = GetGPParameterFromApLayer("", pLayer, "in_flow_direction_raster", _
                                                       esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                       esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pParameter)
                m_flowDirIndex = 1

                'Input Catchment Polygon feature class (require)
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", sMessage, True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                pParameter = GetGPParameterFromApLayer("", pLayer, "in_catchment_features", _
                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                  esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pParameter)
                m_catchmentIndex = 2

                ' Input Drainage Line feature class (require)
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sMessage, True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                pParameter = GetGPParameterFromApLayer("", pLayer, "in_drainageline_features", _
                                                  esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                  esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pParameter)
                m_drainagelineIndex = 3

                'Output Flow Path feature class
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowPath", sMessage, True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                ' The output flow path parameter receives sMessage, the text left by the preceding
                ' GetApLayer calls.
                pParameter = GetGPParameterFromApLayer(sMessage, pLayer, "out_flowpath_features", _
                                                  esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                  esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pParameter)
                m_FlowPathIndex = 4

                ' If anything above throws, the Catch logs the error and the property returns
                ' Nothing. Validate then keeps m_parameters as Nothing and rebuilds it on its next
                ' call.
                Return parameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces collection after every build, successful or not, so COM objects from the
                ' layer lookups are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The parameter definitions are built only once and reused on later validations.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If updateValues Then
                ' Runs before InternalValidate so the output schema and properties are already
                ' updated when the values are checked.
                UpdateParameters(paramvalues, envMgr)
            End If
            ' The final True argument asks the utilities to include their own standard checks
            ' along with the definition checks.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Returns an error message of code 2 instead of throwing, so the dialog shows the
            ' failure.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs


        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, later Validate and Execute calls use this value array as m_parameters.
            m_parameters = paramvalues
            Dim pParameter, pParentParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim InputGPValue, OutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue


            ' Builds a local spec for the FlowPath layer with HYDROID and FEATUREID marked exist.
            ' These are the same fields Execute declares for the output.
            Dim Layers As New ApLayers
            Dim pLayer As ApLayer = Layers.Create("FlowPath", False)

            ' Set fields for flowpath
            Dim fds As ApFields = pLayer.Fields()
            Dim pField As ApField
            pField = fds.Create("HYDROID", ApField.ApFieldMustExist.exist)
            fds.Add(pField, pField.TagName)
            pField = fds.Create("FEATUREID", ApField.ApFieldMustExist.exist)
            fds.Add(pField, pField.TagName)
            Layers.Add(pLayer, pLayer.TagName)

            pParentParameter = CType(paramvalues.Element(m_FlowPathIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            OutputGPValue = m_gpUtilities.UnpackGPValue(pParentParameter)
            ' Schema and properties are only set after the user has named an output; an empty
            ' output is left as it is.
            If Not OutputGPValue.IsEmpty Then
                pLayer = Layers.GetApLayerByTagName("FlowPath")
                ' Resolves the configured FlowPath layer so its fields can be copied onto the
                ' output parameter's schema.
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", True, _
                                    ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                UpdateGPParameterWithFields(pParentParameter, pLayer)

                pParameter = CType(paramvalues.Element(m_batchpointIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                InputGPValue = m_gpUtilities.UnpackGPValue(pParameter)
                ' Output properties are derived from the batch point input, so they wait until
                ' that input is set. The result is then packed back into the parameter so the
                ' dialog sees it.
                If Not InputGPValue.IsEmpty Then

                    UpdateOutputProperties(pEnvMgr, InputGPValue, OutputGPValue)
                    m_gpUtilities.PackGPValue(OutputGPValue, pParentParameter)
                End If

            End If


        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the messages from InternalValidate as they are.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)


        End Try

    End Sub


    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages _
                       ) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Spatial reference of the batch point input. It is released in Finally on every exit
        ' path.
        Dim ws As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim sMessage As String
        Try
            ' The check leaves sMessage non-empty when Spatial Analyst is unavailable, and the
            ' tool stops before reading any parameters.
            RasterHelper.CheckSpatialAnalystLicense(sMessage)
            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Return
            End If
            Dim severity As Long
            severity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            ' Resolves the manager the same way ParameterInfo does, so layer resolution below uses
            ' the current map's project when there is one.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim pInputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pgp As ESRI.ArcGIS.Geoprocessing.IGPParameter
            ' Values are read by the indexes ParameterInfo assigned. A mismatch here would hand a
            ' layer to the wrong role.
            pgp = CType(paramvalues.Element(m_batchpointIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pInputGPValue = m_gpUtilities.UnpackGPValue(pgp)

            pgp = CType(paramvalues.Element(m_flowDirIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pFlowDirGV As ESRI.ArcGIS.Geodatabase.IGPValue
            pFlowDirGV = m_gpUtilities.UnpackGPValue(pgp)

            pgp = CType(paramvalues.Element(m_catchmentIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pCatchmentGV As ESRI.ArcGIS.Geodatabase.IGPValue
            pCatchmentGV = m_gpUtilities.UnpackGPValue(pgp)

            pgp = CType(paramvalues.Element(m_drainagelineIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pDrainageLineGV As ESRI.ArcGIS.Geodatabase.IGPValue
            pDrainageLineGV = m_gpUtilities.UnpackGPValue(pgp)

            pgp = CType(paramvalues.Element(m_FlowPathIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pOutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            pOutputGPValue = m_gpUtilities.UnpackGPValue(pgp)

            ' Maps each layer tag name to its parameter value. GetApLayersByGPValueCollection
            ' pairs these with the Layers specs by tag. Hashtable.Add throws on a repeated tag.
            Dim hash As Hashtable
            hash = New Hashtable

            Dim Layers As New ApLayers
            ' Input layers are created with True and must carry HYDROID, marked must.
            Dim pLayer As ApLayer = Layers.Create("BatchPoint", True)
            Dim pField As ApField
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.must)
                .Add(pField, pField.TagName)
            End With
            Layers.Add(pLayer, pLayer.TagName)
            hash.Add(pLayer.TagName, pInputGPValue)

            ' The flow direction grid is registered with no required fields.
            pLayer = Layers.Create("FlowDirGrid", True)
            Layers.Add(pLayer, pLayer.TagName)
            hash.Add(pLayer.TagName, pFlowDirGV)

            pLayer = Layers.Create("Catchment", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.must)
                .Add(pField, pField.TagName)
            End With
            Layers.Add(pLayer, pLayer.TagName)
            hash.Add(pLayer.TagName, pCatchmentGV)

            ' Drainage lines must supply HYDROID, DRAINID and NEXTDOWNID, all marked must.
            pLayer = Layers.Create("DrainageLine", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.must)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.must)
                .Add(pField, pField.TagName)
                pField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.must)
                .Add(pField, pField.TagName)
            End With
            Layers.Add(pLayer, pLayer.TagName)
            hash.Add(pLayer.TagName, pDrainageLineGV)

            ' Flow Path
            pLayer = Layers.Create("FlowPath", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.None)
            Dim fds As ApFields = pLayer.Fields()
            pField = fds.Create("HYDROID", ApField.ApFieldMustExist.exist)
            fds.Add(pField, pField.TagName)
            pField = fds.Create("FEATUREID", ApField.ApFieldMustExist.exist)
            fds.Add(pField, pField.TagName)
            Layers.Add(pLayer, pLayer.TagName)
            hash.Add(pLayer.TagName, pOutputGPValue)

            ' Taken from the batch point input. The cast throws if that value is not a dataset
            ' value, and the Catch turns this into an error message.
            ws = CType(pInputGPValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference
            ' Turns the specs and values into resolved layers. A non-empty sMessage means
            ' resolution failed, and the tool stops before generating anything.
            Dim aGPLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, Layers, hash, sMessage, ws, "", False)
            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Return
            End If
            Dim iDebug As Integer = ApConfigBasic.ProgDebugLevel

            ' Does the flow path generation on the resolved layers and reports failure through
            ' sMessage. Cancellation and progress go through trackcancel and message.
            ArcHydroOp.GenerateFlowPath(aGPLayers, iDebug, trackcancel, message, sMessage)
            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Return
            End If
            ' The output is added to the map only when a map is available and the geoprocessor
            ' setting allows it.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                pLayer = aGPLayers.GetApLayerByTagName("FlowPath")
                ' Rebuilds the output value from the resolved layer's full data path, which can
                ' differ from the text the user entered.
                pOutputGPValue = m_gpUtilities.CreateParameterValue(pLayer.FullDataPathFC, _
                    New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutputGPValue, pgp)
                m_gpUtilities.AddToMap(pOutputGPValue, pLayer.Name, False, Nothing)
                ' Writes the path back into the parameter so its value matches the layer that was
                ' added.
                pgp.Value.SetAsText(pLayer.FullDataPathFC)
            End If

        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack, goes into the tool messages as well as
            ' the log.
            message.AddError(2, ex.ToString)

        Finally
            If Not ws Is Nothing Then
                ' Releases the COM spatial reference right away instead of waiting for the runtime
                ' to collect it.
                Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                ws = Nothing
            End If
        End Try


    End Sub

#End Region

#Region "IGPFunction2 Members noImplementations"

    ''' <summary>
    ''' Private and not called by anything in this class.
    ''' </summary>
    Private Function GetRenderer_NoImp(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

#End Region
End Class
