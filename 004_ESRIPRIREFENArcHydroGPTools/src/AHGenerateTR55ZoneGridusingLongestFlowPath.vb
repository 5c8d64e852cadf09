' Builds and runs a geoprocessing tool that takes longest flow path features, an overland flow
' distance given as a number or a field, and optional hydro edge features, and writes a longest
' flow path TR55 feature class. ParameterInfo defines four parameters and records each one's
' position in the index fields. UpdateParameters and Execute read the value array through those
' indexes. Validate builds the definitions once, lets UpdateParameters derive the output's
' properties from the input, then runs the framework's internal validation. Execute checks the
' Spatial Analyst license, describes the layers and fields it needs, resolves them against the
' project, calls ArcHydroOp.DefineTR55ZonesforLongestFlowpath, and adds the result to the map.
' m_gpUtilities is created only in ParameterInfo, so ParameterInfo must run before Validate or
' Execute.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApHydro


Public Class AHGenerateTR55ZoneGridusingLongestFlowPath
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


    'geoprocessor
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily inside ParameterInfo. Validate, UpdateParameters and Execute dereference it
    ''' without creating it.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then replaced by UpdateParameters with
    ''' the live value array. Validate passes it to InternalValidate as the parameter definitions.
    ''' </summary>
    Dim m_parameters As IArray


    'metadata file name
    Dim m_metaDataFile As String = "DefineTR55ZonesforLongestFlowPath_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows this Long to the Integer the interface expects.
    ''' </summary>
    Dim m_helpContextID As Long = 60060406

    'name of the ArcHydroDefinition.xml and configure file
    Dim m_ahdName As String 'full path name +name

    ' arc hydro project name
    Dim m_ahProjName As String

    ' progress manager
    Dim m_apProgMgr As ApFramework.ApProgworkMgr


    ' configuration node name
    Dim m_configNodeName As String

    'parameter indexes
    Dim m_overlandDistIndex As Integer
    ''' <summary>
    ''' The four indexes are set in ParameterInfo to 0 through 3, matching the order of its Add
    ''' calls. UpdateParameters and Execute read paramvalues by them, so reordering the Adds means
    ''' updating these assignments too.
    ''' </summary>
    Dim m_hydroEdgeIndex As Integer
    Dim m_channelBufferIndex As Integer
    Dim m_lfpIndex As Integer
    Dim m_outlfptcIndex As Integer


    ''' <summary>
    ''' Public Sub construction 
    ''' </summary>
    Public Sub New()

    End Sub

    'Geoprocessing tool Display Name
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Define TR55 Zones for Longest Flow Path"
        End Get
    End Property

    'Geoprocessing tool Name
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must equal the string FullName passes to GetFunctionName, because the factory looks
            ' the tool up by this name.
            Name = "DefineTR55ZonesforLongestFlowPath"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pName As IName
            ' Looks up this tool's name object in the toolbox factory under the same string that
            ' Name returns.
            pName = CType(CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("DefineTR55ZonesforLongestFlowPath"), IName) ' Get the function name from the GPFunctionFactory
            Return pName
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing leaves every parameter with the framework's default rendering.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    'Geoprocessing tool HelpFile - the Help file that is displayed when the user presses F1
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    'Geoprocessing tool IsLicensed - whether the tool is licensed to run
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports licensed. The Spatial Analyst license is checked at the start of Execute
        ' instead.
        IsLicensed = True
    End Function

    'Geoprocessing tool MetadataFile - Tool metadata XML file. 
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    'Geoprocessing tool DialogCLSID - Optional, the CLSID of the tool dialog.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing makes the framework show its standard tool dialog.
            DialogCLSID = Nothing
        End Get
    End Property

    'Geoprocessing tool ParameterInfo - Parameter information array for the tool.
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Create the Array of parameters

            Dim pLfpLayer As ApFramework.ApLayer
            ' Shared by the three layer lookups below, so later lookups can overwrite the text an
            ' earlier lookup left.
            Dim sLFPErrorMessage As String
            ' Any exception is logged and swallowed, and the property then returns Nothing instead
            ' of an array.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                'initialize progress manager
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no progress manager in the current map, a new one loads ArcHydroTools.xml
                ' from the application path, and the node name it returns becomes
                ' m_configNodeName. Otherwise the project name is taken from the active map's
                ' element name. The first branch leaves m_ahProjName as it was.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    'load xml definition file
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array


                '2.in_longestflowpath_feature used in geoprocessing
                Dim pInLfpParam As IGPParameterEdit3 = New GPParameterClass
                Dim pOutLFPTR55Param As IGPParameterEdit3 = New GPParameterClass

                ' Finds the project layer tagged "LongestFlowPath" so the input parameter can be
                ' built from it.
                pLfpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", sLFPErrorMessage)

                ' The name "in_longestflowpath_features" is also the dependency named on the
                ' distance parameter. Renaming one requires renaming the other.
                pInLfpParam = ApConfigGP.GetGPParameterFromApLayer("", pLfpLayer, "in_longestflowpath_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArray.Add(pInLfpParam)
                ' The input features sit at position 0 because this is the first Add.
                m_lfpIndex = 0


                'Overland Flow Distance Paramter
                Dim pOverlandFlowDistDataType As IGPCompositeDataType = New GPCompositeDataTypeClass
                Dim pOverlandFlowDistDataDouble As IGPDataType = New GPDoubleTypeClass
                Dim pOverlandFlowDistDataField As IGPDataType = New FieldTypeClass
                pOverlandFlowDistDataType.AddDataType(pOverlandFlowDistDataDouble)
                pOverlandFlowDistDataType.AddDataType(pOverlandFlowDistDataField)

                Dim pOverlandFlowDomain As IGPCompositeDomain
                pOverlandFlowDomain = New GPCompositeDomainClass

                Dim pNumericDomain As IGPNumericDomain
                pNumericDomain = New GPNumericDomainClass
                ' Accepts any value from 0 upward, inclusive. No upper limit is set.
                pNumericDomain.LowLimit = 0
                pNumericDomain.LowLimitInclusive = True

                Dim pOverlandFlowFieldDomain As IGPFieldDomain
                pOverlandFlowFieldDomain = New GPFieldDomainClass
                ' When a field is chosen, only these four numeric field types qualify.
                pOverlandFlowFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pOverlandFlowFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pOverlandFlowFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pOverlandFlowFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)

                ' Each domain in the composite applies to its matching kind of value: the numeric
                ' range to a typed number, the field-type list to a chosen field.
                pOverlandFlowDomain.AddDomain(pNumericDomain)
                pOverlandFlowDomain.AddDomain(pOverlandFlowFieldDomain)

                Dim pOverlandFlowDistParam As IGPParameterEdit3 = New GPParameterClass
                pOverlandFlowDistParam.Name = "overland_flowdistance"
                pOverlandFlowDistParam.DisplayName = "Overland Flow Distance in Linear Units [value or field]"
                pOverlandFlowDistParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pOverlandFlowDistParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOverlandFlowDistParam.DataType = pOverlandFlowDistDataType

                Dim sOverlandFlowDist As String
                ' Reads the configured default distance from the GenerateTR55ZoneGrid function
                ' settings of the config node.
                sOverlandFlowDist = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateTR55ZoneGrid", "OverlandFlowDistance", "", "")
                ' IIf evaluates both branches. A non-numeric setting falls back to 300: "abc"
                ' becomes "300", while "250" stays "250".
                sOverlandFlowDist = IIf(IsNumeric(sOverlandFlowDist), sOverlandFlowDist, 300)

                Dim gOverlandFlowDistValue As IGPDouble
                gOverlandFlowDistValue = New GPDoubleClass
                gOverlandFlowDistValue.Value = sOverlandFlowDist
                pOverlandFlowDistParam.Value = gOverlandFlowDistValue
                pOverlandFlowDistParam.Domain = pOverlandFlowDomain
                ' Ties the field choices to the longest flow path input, so the field list shown
                ' comes from that layer.
                pOverlandFlowDistParam.AddDependency("in_longestflowpath_features")
                Dim pOverlandFlowDistUID As UID
                pOverlandFlowDistUID = New UIDClass()
                ' Assigns the custom input control for this parameter by its class ID.
                pOverlandFlowDistUID.Value = "{BEDF969C-20D2-4C41-96DA-32408CA72BF6}"
                pOverlandFlowDistParam.ControlCLSID = pOverlandFlowDistUID
                pParamArray.Add(pOverlandFlowDistParam)
                m_overlandDistIndex = 1

                '4. out_LongestFlowPathTR55 output in geoprocessing
                Dim pLfpOutTr55Layer As ApFramework.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathTR55", sLFPErrorMessage)
                ' The output parameter is built from the project layer tagged
                ' "LongestFlowPathTR55".
                pOutLFPTR55Param = ApConfigGP.GetGPParameterFromApLayer(sLFPErrorMessage, pLfpOutTr55Layer, "out_LongestFlowPathTR55_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArray.Add(pOutLFPTR55Param)
                ' The output sits at position 2, after the input and the distance.
                m_outlfptcIndex = 2


                'hydro edge feature class
                Dim pHydroEdgeLayer As ApFramework.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", sLFPErrorMessage)

                ' Reuses the input-parameter variable for the optional hydro edge parameter. The
                ' array already holds the earlier object, so it is not affected.
                pInLfpParam = ApConfigGP.GetGPParameterFromApLayer("", pHydroEdgeLayer, "in_hydroedge_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParamArray.Add(pInLfpParam)
                m_hydroEdgeIndex = 3


                ' Assigned only when every step above succeeds.
                ParameterInfo = pParamArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on success and on failure, forcing a collection and waiting for finalizers
                ' after the many COM objects created above.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    'Geoprocessing tool Validate - An opportunity to modify the behavior of the tool.
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Any exception becomes a single error message instead of propagating to the framework.
        Try

            ' Create the parameter array if necessary
            If m_parameters Is Nothing Then
                ' The definitions are built once per instance. Later calls use whatever
                ' m_parameters holds, which after UpdateParameters is the live value array.
                m_parameters = Me.ParameterInfo
            End If
            'Call the geoprocessor's InternalValidate Method
            If updateValues = True Then
                ' Runs before InternalValidate, so the output properties it derives are included
                ' in validation.
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim pEditMessages As IGPMessages
            ' Checks paramvalues against the stored definitions. The True argument asks for the
            ' tool's own validation as well.
            pEditMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'call UpdateMessages to perform toolspecific validation
            UpdateMessages(paramvalues, envMgr, pEditMessages)

            'return the tool messages
            Validate = pEditMessages


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Adds the exception text as an error with code 2, the code used for every error in
            ' this class.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    'Geoprocessing tool UpdateParameters - Modify the value of parameters before internal validation
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, Validate's InternalValidate call uses these values as its definitions.
            m_parameters = paramvalues

            ' 1. longest_flow_path layer :in_longestflowpath_features
            Dim pInLFPParam As IGPParameter = paramvalues.Element(m_lfpIndex)
            Dim pInLFPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInLFPParam)
            ' Output properties are derived only after the user has chosen longest flow path
            ' features.
            If Not pInLFPValue.IsEmpty() Then
                ' found longest flow path parameter, get its file path, get the folder and set output value
                pInLFPValue = m_gpUtilities.UnpackGPValue(pInLFPParam)
                Dim pOutLFPTR55Param As IGPParameter = paramvalues.Element(m_outlfptcIndex)
                Dim pOutLFPTR55Value As IGPValue = m_gpUtilities.UnpackGPValue(pOutLFPTR55Param)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pInLFPValue, pOutLFPTR55Value)
                m_gpUtilities.PackGPValue(pOutLFPTR55Value, pOutLFPTR55Param)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    'Geoprocessing tool UpdateMessages - An opportunity to modify the outcome of internal validation
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Reads the error flag only. The messages stay exactly as InternalValidate produced
            ' them.
            Dim b As Boolean = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    'Geoprocessing tool Execute - Execute method for the tool
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim msg As String
        Try
            'check for spatial analyst license
            RasterHelper.CheckSpatialAnalystLicense(msg)
            If (msg <> "") Then 'we got an error message
                message.AddError(2, msg)
                Return
            End If

            'initialize progress manager
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                'load xml definition file
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'set up debug mode
            Dim iDebugLevel As Integer = ApFramework.ApConfigBasic.ProgDebugLevel

            'get parameters
            Dim pStrmLnParam As IGPParameter = paramvalues.Element(m_lfpIndex)
            Dim pStrmLnVal As IGPValue = m_gpUtilities.UnpackGPValue(pStrmLnParam)

            Dim pOverlandFlowDistParam As IGPParameter = paramvalues.Element(m_overlandDistIndex)
            Dim pOverlandFlowDistVal As IGPValue = m_gpUtilities.UnpackGPValue(pOverlandFlowDistParam)

            Dim pHydroEdgeParam As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            Dim pHydroEdgeVal As IGPValue = m_gpUtilities.UnpackGPValue(pHydroEdgeParam)


            Dim pOutLFPTR55TCParam As IGPParameter = paramvalues.Element(m_outlfptcIndex)
            Dim pOutLFPTR55TCVal As IGPValue = m_gpUtilities.UnpackGPValue(pOutLFPTR55TCParam)

            'set data layers
            Dim hsVal As New Hashtable
            'longest flow path layer
            Dim lfpLayers As New ApFramework.ApLayers
            Dim lfplayer As ApFramework.ApLayer = lfpLayers.Create("LongestFlowPath", True)
            Dim lfpfields As ApFramework.ApFields = lfplayer.Fields
            Dim field As ApFramework.ApField = lfpfields.Create("DRAINID", ApFramework.ApField.ApFieldMustExist.esriApRequired)
            lfpfields.Add(field, field.TagName)
            lfpLayers.Add(lfplayer, lfplayer.TagName)
            hsVal.Add(lfplayer.TagName, pStrmLnVal)

            'hydro edge layer
            If Not pHydroEdgeVal.IsEmpty AndAlso pHydroEdgeVal.GetAsText <> "" Then
                Dim hydroEdgeLayer As ApFramework.ApLayer = lfpLayers.Create("HydroEdge", True)
                lfpfields = hydroEdgeLayer.Fields
                field = lfpfields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApFramework.ApField.ApFieldMustExist.esriApRequired)
                lfpfields.Add(field, field.TagName)
                field = lfpfields.Create("WETPERIFT", ApFramework.ApField.ApFieldMustExist.esriApRequired)
                lfpfields.Add(field, field.TagName)
                field = lfpfields.Create("CSAREAFT2", ApFramework.ApField.ApFieldMustExist.esriApRequired)
                lfpfields.Add(field, field.TagName)
                field = lfpfields.Create("MANNINGSN", ApFramework.ApField.ApFieldMustExist.esriApOptional)
                lfpfields.Add(field, field.TagName)
                lfpLayers.Add(hydroEdgeLayer, hydroEdgeLayer.TagName)
                hsVal.Add(hydroEdgeLayer.TagName, pHydroEdgeVal)
            End If
            'longest flow path tr55 layer
            lfplayer = lfpLayers.Create("LongestFlowPathTR55", False)
            lfplayer.CanCreate = ApFramework.ApLayer.ApLayerCreation.esriApYesDependOnFlag
            lfpfields = lfplayer.Fields
            field = lfpfields.Create("DRAINID", ApFramework.ApField.ApFieldMustExist.esriApOptional)
            lfpfields.Add(field, field.TagName)
            field = lfpfields.Create("TR55ZONE", ApFramework.ApField.ApFieldMustExist.esriApOptional)
            lfpfields.Add(field, field.TagName)
            If Not pHydroEdgeVal.IsEmpty AndAlso pHydroEdgeVal.GetAsText <> "" Then
                field = lfpfields.Create("WETPERIFT", ApFramework.ApField.ApFieldMustExist.esriApOptional)
                lfpfields.Add(field, field.TagName)
                field = lfpfields.Create("CSAREAFT2", ApFramework.ApField.ApFieldMustExist.esriApOptional)
                lfpfields.Add(field, field.TagName)
                field = lfpfields.Create("MANNINGSN", ApFramework.ApField.ApFieldMustExist.esriApOptional)
                lfpfields.Add(field, field.TagName)
            End If
            lfpLayers.Add(lfplayer, lfplayer.TagName)
            hsVal.Add(lfplayer.TagName, pOutLFPTR55TCVal)

            'get sr from longest flow path layer
            Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference
            ' The input value is cast to IDEGeoDataset to read its spatial reference, which the
            ' layer check uses for any layer it creates.
            sr = CType(pStrmLnVal, IDEGeoDataset).SpatialReference

            'check layers
            Dim tmpStr As String = ""
            ' Resolves the described layers against the project and the supplied values. A
            ' non-empty msg means at least one layer or required field could not be resolved.
            Dim ahlayers As ApFramework.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
                                                                                             m_configNodeName, _
                                                                                             m_ahProjName, _
                                                                                             lfpLayers, _
                                                                                             hsVal, msg, sr, tmpStr)

            'check && create messages && return if error
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            'execute,  set debug mode
            ApHydro.ArcHydroOp.DefineTR55ZonesforLongestFlowpath(ahlayers, pStrmLnVal.GetAsText, ApFramework.ApConfigBasic.ProgDebugLevel, trackcancel, message, pOverlandFlowDistVal.GetAsText, msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If

            'popup output 
            Dim pOutLFPTR55Layer As ApFramework.ApLayer = ahlayers.GetApLayerByTagName("LongestFlowPathTR55")

            Dim pGPValue As IGPValue
            ' Only when outputs can be added to the map is the output parameter repacked as a
            ' feature layer value at the created feature class path.
            If m_gpUtilities.CanAddToMap Then
                pGPValue = m_gpUtilities.CreateParameterValue(pOutLFPTR55Layer.FullDataPathFC, New GPFeatureLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pGPValue, pOutLFPTR55TCParam)
                ' The layer is added and symbolized only when the geoprocessor is set to add
                ' outputs to the map.
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pGPValue, pOutLFPTR55Layer.Name, False)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pOutLFPTR55Layer)
                End If
                ' Writes the path text into the parameter value as well, so the result reports the
                ' created feature class.
                pOutLFPTR55TCParam.Value.SetAsText(pOutLFPTR55Layer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Exceptions are logged and reported as an error containing the full exception text,
            ' including the stack trace.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub


End Class
