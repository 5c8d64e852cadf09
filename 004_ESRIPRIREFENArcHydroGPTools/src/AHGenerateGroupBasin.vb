' Wraps the group-basin operation in ArcHydroOp as a geoprocessing tool with three input feature
' parameters (catchments, preferential links, sink points) and one output group-basin parameter.
' ParameterInfo builds the parameter array from configured layers and stores each parameter's
' position in the index fields; UpdateParameters and Execute read the values back through those
' positions. They also need the utilities object that ParameterInfo creates, so it must run before
' them. Validate triggers that when it has no parameters yet. UpdateParameters and Execute repeat
' the same per-layer field requirements. Execute resolves the four values into layers and passes
' them to the operation.
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class AHGenerateGroupBasin
    Implements IGPFunction2

#Region "class members"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Returned unchanged by MetadataFile; the name is resolved by the geoprocessing framework, not
    ''' by this class.
    ''' </summary>
    Private m_metaDataFile As String = "GenerateGroupBasin_archydro.xml"
    Private m_helpContextID As Long = 60080301

    ''' <summary>
    ''' Created lazily by ParameterInfo, and only there; Validate, UpdateParameters and Execute call
    ''' it without checking for Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the live values whenever
    ''' UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is already attached to the map; on the fresh-load path it
    ''' keeps any earlier value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it is ever assigned, then overwritten by LoadXml when no
    ''' manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo as catchment 0, link 1, sink
    ''' point 2 and group basin 3; they stay 0 until that property has run.
    ''' </summary>
    Private m_catchmentIndex As Integer
    Private m_linkIndex As Integer
    Private m_nodeIndex As Integer
    Private m_sinkPointIndex As Integer
    Private m_groupBasinIndex As Integer

#End Region

#Region "class constructor"

    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

#End Region

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Looks the name up through the tool factory with the same string that Name returns, so the
    ''' two must stay in step.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim pFactory As IGPFunctionFactory
            pFactory = New AHGPFunctionFactory

            FullName = pFactory.GetFunctionName("GenerateGroupBasin")
        End Get


    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

#End Region

#Region "class function"
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Generate Group Basin"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "GenerateGroupBasin"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property


    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        IsLicensed = True
    End Function

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the four parameters afresh on every read. If anything throws, the error is logged and
    ''' the property returns Nothing, since no value was assigned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefers a program manager already attached to the current map. Otherwise it
                ' loads ArcHydroTools.xml from the application folder and keeps the config node
                ' name that LoadXml reports.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim parameters As IArray
                parameters = New ESRI.ArcGIS.esriSystem.Array
                Dim paramFC As IGPParameterEdit3
                paramFC = New GPParameter
                Dim paramTable As IGPParameterEdit3
                paramTable = New GPParameter

                Dim ahLayer As ApLayer
                Dim as_layer As String
                ' Each input parameter is built from the configured layer for its tag, with an
                ' empty default name and the required, input direction.
                ahLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", as_layer, True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                paramFC = ApConfigGP.GetGPParameterFromApLayer("", ahLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(paramFC)
                Me.m_catchmentIndex = 0

                ahLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", as_layer, True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                paramFC = ApConfigGP.GetGPParameterFromApLayer("", ahLayer, "in_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(paramFC)
                Me.m_linkIndex = 1

                ahLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", as_layer, True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                paramFC = ApConfigGP.GetGPParameterFromApLayer("", ahLayer, "in_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(paramFC)
                Me.m_sinkPointIndex = 2

                ' as_layer goes to GetApLayer on every call but is handed to
                ' GetGPParameterFromApLayer only for this output parameter; the three inputs get
                ' an empty string there.
                ahLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", as_layer, True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                paramTable = ApConfigGP.GetGPParameterFromApLayer(as_layer, ahLayer, "out_groupbasin_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(paramTable)
                Me.m_groupBasinIndex = 3

                ' Parameter order must match the index fields set above, because every later
                ' lookup uses paramvalues.Element with those indexes.
                ParameterInfo = parameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers so the COM wrappers created while
                ' building parameters are finalized before the property returns, including after
                ' an exception.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ' handles changes in the parameters' value.
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Dim gpMessages As IGPMessages

        Try
            ' The first Validate call pulls ParameterInfo, which also creates m_gpUtilities used
            ' just below.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' UpdateParameters sets m_parameters to paramvalues. After that, InternalValidate
            ' receives the same array as both the parameter definitions and the values.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Validate = gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' On failure the tool still returns a message set: one error with code 2 carrying the
            ' exception message, so the dialog shows it instead of getting Nothing.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    'Modify or update parameters before revalidating.
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            ' Field requirements are declared per layer tag and matched against the configured
            ' layer with the same tag. They must agree with the declarations in Execute.
            m_parameters = paramvalues
            Dim ahLayers As ApLayers
            ahLayers = New ApLayers
            Dim gp_param As IGPParameter
            Dim gp_value As IGPValue
            Dim ahLayer As ApLayer
            Dim foundLayer As ApLayer

            ' Catchments must carry HYDROID and GROUPID with ApWholeFieldMe, while ISTERMINAL is
            ' declared with ApIgnoreMe.
            ahLayer = ahLayers.Create("Catchment", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("GROUPID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISTERMINAL", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)


            gp_param = paramvalues.Element(Me.m_catchmentIndex)
            gp_value = m_gpUtilities.UnpackGPValue(gp_param)
            ' Only a parameter that already has a value is adjusted. An empty one is left
            ' untouched, so opening the dialog with no inputs changes nothing.
            If gp_value.IsEmpty = False Then
                foundLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, m_ahProjName, ahLayer.TagName, "", True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim gp_param2 As IGPParameter = gp_param
                ' Uses the configured layer found for the same tag together with the declared
                ' fields to update the parameter in place, through the alias gp_param2, which
                ' points to the same object.
                ApConfigGP.UpdateGPParameterWithFields(gp_param2, ahLayer, foundLayer)
                gp_value = gp_param2.Value
            End If


            ' Preferential links must carry FEATUREID1, FEATUREID2, FNID and TNID, all with
            ' ApWholeFieldMe.
            ahLayer = ahLayers.Create("PreferentialLink", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("FEATUREID1", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("FEATUREID2", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("FNID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("TNID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)

            gp_param = paramvalues.Element(Me.m_linkIndex)
            gp_value = m_gpUtilities.UnpackGPValue(gp_param)
            If gp_value.IsEmpty = False Then
                foundLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, m_ahProjName, ahLayer.TagName, "", True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim gp_param2 As IGPParameter = gp_param
                ApConfigGP.UpdateGPParameterWithFields(gp_param2, ahLayer, foundLayer)
                gp_value = gp_param2.Value
            End If

            ahLayer = ahLayers.Create("SinkPoint", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISTERMINAL", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)

            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)

            gp_param = paramvalues.Element(Me.m_sinkPointIndex)
            gp_value = m_gpUtilities.UnpackGPValue(gp_param)
            If gp_value.IsEmpty = False Then
                foundLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, m_ahProjName, ahLayer.TagName, "", True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim gp_param2 As IGPParameter = gp_param
                ApConfigGP.UpdateGPParameterWithFields(gp_param2, ahLayer, foundLayer)
                gp_value = gp_param2.Value
            End If

            ' The output layer is declared differently from the inputs: not marked required, an
            ' edit layer, and with delayed creation, and both of its fields use ApIgnoreMe.
            ahLayer = ahLayers.Create("GroupBasin", False, ApLayer.ApLayerType.EditLayer, ApLayer.ApLayerCreation.Delayed)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISPITTED", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)

            gp_param = paramvalues.Element(Me.m_groupBasinIndex)
            ' Same rule as the inputs: the output parameter is updated only when it already holds
            ' a value.
            If m_gpUtilities.UnpackGPValue(gp_param).IsEmpty = False Then
                foundLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, m_ahProjName, ahLayer.TagName, "", True, ApLayer.ApLayerType.BaseApLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(gp_param, ahLayer, foundLayer)
            End If

        Catch ex As Exception
            ' Failures here are only logged; no message reaches the user, and the values keep
            ' whatever updates were applied before the exception.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'Modify the messages created by internal validation or change them before returning 
    '  them to the user
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' The messages are passed back as InternalValidate produced them; nothing is added or
            ' changed.
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the four parameter values, declares the fields each layer needs, resolves the values
    ''' into layers, and runs GenerateGroupBasin. Errors from resolution or from the operation
    ''' become error messages with code 2.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim spref As ISpatialReference
        Dim pLayers As ApLayers
        Dim errorMsg As String
        Try

            ' Repeats the manager lookup from ParameterInfo so the config node and project names
            ' used for resolution below come from the current map or the loaded file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = String.Concat(ApConfig.AppPath(), "ArcHydroTools.xml")
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim g_debug As Integer = ApConfigBasic.ProgDebugLevel

            Dim gp_param As IGPParameter

            ' Values are read by the stored indexes, so the sink point is read from position 2 and
            ' the link from position 1 regardless of the order in this method.
            gp_param = paramvalues.Element(Me.m_catchmentIndex)
            Dim gp_val_catchment As IGPValue
            gp_val_catchment = Me.m_gpUtilities.UnpackGPValue(gp_param)

            gp_param = paramvalues.Element(Me.m_sinkPointIndex)
            Dim gp_val_sink As IGPValue
            gp_val_sink = Me.m_gpUtilities.UnpackGPValue(gp_param)

            gp_param = paramvalues.Element(Me.m_linkIndex)
            Dim gp_val_link As IGPValue
            gp_val_link = Me.m_gpUtilities.UnpackGPValue(gp_param)

            gp_param = paramvalues.Element(Me.m_groupBasinIndex)
            Dim gp_val_groupbasin As IGPValue
            gp_val_groupbasin = Me.m_gpUtilities.UnpackGPValue(gp_param)

            ' Maps each layer tag to its unpacked value. The Hashtable is keyed by tag, so
            ' insertion order does not matter, but adding the same tag twice would throw.
            Dim gpValCol As Hashtable
            gpValCol = New Hashtable

            Dim ahLayers As ApLayers
            ahLayers = New ApLayers
            Dim ahLayer As ApLayer

            ahLayer = ahLayers.Create("Catchment", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("GROUPID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISTERMINAL", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)
            ' Pairs the catchment value with the Catchment tag; GetApLayersByGPValueCollection
            ' matches declared layers to values through these keys.
            gpValCol.Add(ahLayer.TagName, gp_val_catchment)

            ahLayer = ahLayers.Create("SinkPoint", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISTERMINAL", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)

            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)
            gpValCol.Add(ahLayer.TagName, gp_val_sink)

            ahLayer = ahLayers.Create("PreferentialLink", True)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("FEATUREID1", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("FEATUREID2", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("FNID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("TNID", ApField.ApFieldMustExist.ApWholeFieldMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)
            gpValCol.Add(ahLayer.TagName, gp_val_link)

            ahLayer = ahLayers.Create("GroupBasin", False, ApLayer.ApLayerType.EditLayer, ApLayer.ApLayerCreation.Delayed)
            With ahLayer.Fields
                Dim ahField As ApField
                ahField = .Create("HYDROID", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
                ahField = .Create("ISPITTED", ApField.ApFieldMustExist.ApIgnoreMe)
                .Add(ahField, ahField.TagName)
            End With
            ahLayers.Add(ahLayer, ahLayer.TagName)
            gpValCol.Add(ahLayer.TagName, gp_val_groupbasin)

            ' The output spatial reference comes from the catchment input. If that value is not a
            ' dataset, the cast throws and the Catch block reports the error.
            spref = CType(gp_val_catchment, IDEGeoDataset).SpatialReference

            ' errorMsg is the failure channel here. Any text in it means the inputs could not be
            ' resolved into the declared layers.
            pLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, Me.m_configNodeName, m_ahProjName, ahLayers, gpValCol, errorMsg, spref, "", False)

            ' Stops before the operation when resolution failed, so GenerateGroupBasin never runs
            ' with incomplete layers.
            If errorMsg <> "" Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If
            ' Runs the operation with the current debug level and the cancel tracker; it reports
            ' its own failure through errorMsg, which is checked again below.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.GenerateGroupBasin(pLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, errorMsg)

            If errorMsg <> "" Then
                message.AddError(2, errorMsg)
            End If
            Exit Sub

        Catch ex As Exception
            ' Unexpected exceptions are logged and also reported to the user with the full
            ' exception text, not just the message.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally
            If spref IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(spref)
                spref = Nothing
            End If
        End Try

    End Sub
#End Region

End Class
