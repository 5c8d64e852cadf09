' Runs the Arc Hydro drainage boundary smoothing as a geoprocessing tool. The tool has three
' parameters: input drainage boundary features, a smoothing tolerance, and an output feature class
' for the smoothed boundaries. ParameterInfo builds these parameters from the Arc Hydro XML
' configuration, records their array positions and creates the GP utilities object; Validate and
' Execute rely on both, so ParameterInfo must run first. Validate fills in derived output
' properties through UpdateParameters and then runs internal validation. Execute resolves the
' configuration again, maps layer tags to the parameter values, runs the smoothing operation and
' can add the result to the map.
Imports ESRI.PRIREFEN
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Public Class AHDrainageBoundarySmoothing
    Implements IGPFunction2

#Region " class Memebers "

    ''' <summary>
    ''' Execute reads only its AddOutputsToMap setting, to decide whether the result is added to the
    ''' map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass


    ''' <summary>
    ''' Only ParameterInfo creates this object, and Validate and Execute use it directly. Validate
    ''' triggers ParameterInfo when m_parameters is still Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' ParameterInfo fills this on the first Validate. UpdateParameters then replaces it with the
    ''' incoming values, and Execute passes it to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "DrainageBoundarySmoothing_archydro.xml"
    Private m_helpContextID As Long = 60080204

    ''' <summary>
    ''' Set only when no program manager is found in the map, to the configuration file path under
    ''' the application folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Refreshed only when the manager comes from the map, so the fallback path keeps any earlier
    ''' value.
    ''' </summary>
    Private m_ahProjName As String


    ''' <summary>
    ''' Resolved again in both ParameterInfo and Execute, so each call uses the map state current at
    ''' that moment.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr

    ''' <summary>
    ''' Filled by LoadXml on the fallback path and passed to GetProgMgrInMap on later calls.
    ''' </summary>
    Private m_configNodeName As String

    Private m_drainageAreaIndex As Integer
    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo in the order of the Add calls:
    ''' boundary 0, tolerance 1, smoothed output 2. UpdateParameters and Execute index paramvalues
    ''' with them.
    ''' </summary>
    Private m_drainageBoundaryIndex As Integer
    Private m_smoothDrainagBoundaryIndex As Integer
    Private m_smoothingToleranceIndex As Integer



#End Region

#Region "IGPFunction Implementation"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name passed to the factory in FullName, so that the function name
            ' resolves back to this tool.
            Return "DrainageBoundarySmoothing"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Drainage Boundary Smoothing"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory

            ' The factory looks the tool up by the same string that Name returns.
            factory = New AHGPFunctionFactory
            Return factory.GetFunctionName("DrainageBoundarySmoothing")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returns Nothing, so no custom renderer is supplied for any parameter.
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

    ' Dialog does not exist for this tool
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ' Properties
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Prefers a program manager bound to the current map. Without one, it loads the
                ' configuration file directly and leaves the project name unchanged.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                Dim lyrClsName As String

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' The map element name selects the project section used when GetApLayer looks
                    ' up configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Create the parameters
                Dim [paramArray] As IArray = New ArrayClass

                Dim inputDrainageBoundaryParameter As IGPParameterEdit3 = New GPParameterClass
                Dim inputSmoothingToleranceParameter As IGPParameterEdit3

                Dim outputSmoothDrainageBoundaryParameter As IGPParameterEdit3 = New GPParameterClass

                Dim lyrApLayer As ApFramework.ApLayer

                ' first parameter, input drainage Boundary features
                lyrApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            "DrainageBoundary", lyrClsName, True, ApFramework.ApLayer.ApLayerType.ApplyType, esriGeometryType.esriGeometryPoint, _
                                            ApFramework.ApLayer.ApHas.ApNone, ApFramework.ApLayer.ApHas.ApNone, Nothing)
                ' Builds the input parameter from the configured "DrainageBoundary" layer. It
                ' passes an empty class name, while the output parameter passes lyrClsName.
                inputDrainageBoundaryParameter = ApConfigGP.GetGPParameterFromApLayer("", lyrApLayer, "in_drainageboundary_features", _
                                                          esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, False)


                [paramArray].Add(inputDrainageBoundaryParameter)
                ' UpdateParameters and Execute read the input with this index, which must equal
                ' the position where it was just added.
                m_drainageBoundaryIndex = 0


                ' smoothing tolerance
                inputSmoothingToleranceParameter = ApConfigGP.GetGPParameterLinearUnit(esriUnits.esriUnknownUnits, 0, "smoothing_tolerance", " Smoothing Tolerance", _
                                          esriGPParameterDirection.esriGPParameterDirectionInput, _
                                          esriGPParameterType.esriGPParameterTypeRequired)
                ' The tolerance is a linear unit that starts at 0 in unknown units; it is
                ' required.
                [paramArray].Add(inputSmoothingToleranceParameter)

                ' Links the tolerance to the input by parameter name, so the string must match the
                ' name given to the input parameter.
                inputSmoothingToleranceParameter.AddDependency("in_drainageboundary_features")
                m_smoothingToleranceIndex = 1

                ' output Smoothing Drainage Boundary parameters

                lyrApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            "DrainageBoundarySmooth", lyrClsName, True, ApFramework.ApLayer.ApLayerType.ApplyType, esriGeometryType.esriGeometryPoint, _
                                            ApFramework.ApLayer.ApHas.ApNone, ApFramework.ApLayer.ApHas.ApNone, Nothing)
                ' The output is built from the configured "DrainageBoundarySmooth" layer and
                ' marked as a required output.
                outputSmoothDrainageBoundaryParameter = ApConfigGP.GetGPParameterFromApLayer(lyrClsName, lyrApLayer, "out_smoothdrainageboundary_features", _
                                                              esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, False)

                [paramArray].Add(outputSmoothDrainageBoundaryParameter)
                m_smoothDrainagBoundaryIndex = 2

                ' The order of the three Add calls fixes the index fields. Reordering them without
                ' updating those fields would make later lookups read the wrong parameter.
                Return [paramArray]

            Catch ex As Exception
                ' On failure the exception is logged and the Get falls through, which returns
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers on every call, whether or not
                ' building the parameters succeeded.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Builds the parameter definitions lazily on the first validation, which also creates
            ' m_gpUtilities.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            If updateValues Then
                ' Runs before internal validation so that output properties derived from the input
                ' are in place when they are checked.
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            Dim gpSevrity As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                                                              updateValues, _
                                                                              True, _
                                                                              envMgr)
            ' UpdateMessages gets the messages from internal validation before they are returned
            ' to the caller.
            Me.UpdateMessages(paramvalues, envMgr, gpSevrity)
            Return gpSevrity

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any exception becomes a fresh message set holding a single error with code 2 and the
            ' exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        'this function/method code is called when there is a change in the parameters 
        'in the UI.
        Try

            'set to the GPtool members
            m_parameters = paramvalues

            'Get the drainage boundary parameter 
            Dim inputDrainageBoundaryParam As IGPParameter = paramvalues.Element(m_drainageBoundaryIndex)
            ' The input boundary value is unpacked first, because the output properties are
            ' derived from it.
            Dim inputDrainageBoundaryValue As IGPValue = m_gpUtilities.UnpackGPValue(inputDrainageBoundaryParam)

            ' While no input is chosen, the output parameter is left untouched.
            If (inputDrainageBoundaryValue.IsEmpty()) Then
                Return
            End If

            'get the output parameter value
            Dim outputPrecipParam As IGPParameter = paramvalues.Element(m_smoothDrainagBoundaryIndex)
            ' Takes the output value at the smoothed-boundary index. UpdateOutputProperties then
            ' adjusts it from the input value and the environment, and PackGPValue writes it back
            ' into the parameter.
            Dim outputPrecipValue As IGPValue = m_gpUtilities.UnpackGPValue(outputPrecipParam)

            'update output using the pEnvMgr object
            ApConfigGP.UpdateOutputProperties(pEnvMgr, inputDrainageBoundaryValue, outputPrecipValue)

            'pack the output value back into the parameter
            m_gpUtilities.PackGPValue(outputPrecipValue, outputPrecipParam)


        Catch ex As Exception
            ' Errors are only logged, so validation still proceeds with the parameters as they
            ' stand.
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            'You can access each of the parameters and validate them individually
            'if the severity is already a warning or error there is no need to go on.
            Dim Severity As Integer = Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

        Try
            ' Validates again without updating values, using m_parameters as the parameter
            ' definitions.
            Dim gpSevrity As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                                               False, _
                                                               False, _
                                                               envMgr)

            Dim maxSev As Integer = gpSevrity.MaxSeverity


            ' Uses the same map-or-file fallback as ParameterInfo, because Execute may run without
            ' that configuration state being current.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            Dim Debuglevel As Integer = ApFramework.ApConfigBasic.ProgDebugLevel

            ' The input drainage boundary feature class
            Dim gpParameterInDB As IGPParameter
            gpParameterInDB = paramvalues.Element(m_drainageBoundaryIndex)
            Dim gpValueInDB As IGPValue
            gpValueInDB = m_gpUtilities.UnpackGPValue(gpParameterInDB)

            ' the output smooth drainage boundary gp value
            Dim gpParameterSmoothDB As IGPParameter
            gpParameterSmoothDB = paramvalues.Element(m_smoothDrainagBoundaryIndex)
            Dim gpValueOutputSmoothDB As IGPValue
            gpValueOutputSmoothDB = m_gpUtilities.UnpackGPValue(gpParameterSmoothDB)

            ' The input's spatial reference is passed on to GetApLayersByGPValueCollection when
            ' the layers are resolved.
            Dim spRef As ISpatialReference = (CType(gpValueInDB, IDEGeoDataset)).SpatialReference

            ' Maps each layer tag name to its GP value. The keys must equal the tags added to
            ' apFCMask so that each tag is matched to its value.
            Dim aFCHashtable As New Hashtable

            Dim apFCMask As New ApFramework.ApLayers
            Dim apFC As ApFramework.ApLayer

            ' Describes the input layer for the tag "DrainageBoundary", which must carry a HYDROID
            ' field.
            apFC = apFCMask.Create("DrainageBoundary", True)
            Dim apFields As ApFramework.ApFields = apFC.Fields
            Dim apFld As ApFramework.ApField
            ' feature class ID
            apFld = apFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.ApRequired)
            apFields.Add(apFld, apFld.TagName)
            apFCMask.Add(apFC, apFC.TagName)

            aFCHashtable.Add(apFC.TagName, gpValueInDB)

            ' The ouput drainage boundary feature class
            apFC = apFCMask.Create("DrainageBoundarySmooth", False, ApFramework.ApLayer.ApLayerType.ApFeatureClass, ApFramework.ApLayer.ApLayerCreation.ApFromParent)
            ' The output layer is created from its parent and must carry a FEATUREID field.
            apFields = apFC.Fields
            ' feature class ID
            apFld = apFields.Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.ApRequired)
            apFields.Add(apFld, apFld.TagName)

            apFCMask.Add(apFC, apFC.TagName)

            aFCHashtable.Add(apFC.TagName, gpValueOutputSmoothDB)

            Dim tagFeaBase As String
            ' tagFeaBase comes back holding error text. Empty means every tagged layer was
            ' resolved into apFeaLayers.
            Dim apFeaLayers As ApFramework.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                            m_ahProjName, apFCMask, aFCHashtable, tagFeaBase, spRef, "")

            ' Any resolution error is reported with code 2, and the tool stops before smoothing.
            If tagFeaBase <> "" Then
                message.AddError(2, tagFeaBase)
                Return
            End If

            ' from the smoothing tolerance parameter
            Dim gpParameterSmoothingTolerance As IGPParameter
            Dim gpValueSmoothingTolerance As IGPValue
            gpParameterSmoothingTolerance = paramvalues.Element(m_smoothingToleranceIndex)

            ' The tolerance is unpacked only while its parameter is enabled.
            If (gpParameterSmoothingTolerance.Enabled = True) Then
                gpValueSmoothingTolerance = m_gpUtilities.UnpackGPValue(gpParameterSmoothingTolerance)
            End If

            ' Runs the smoothing on the resolved layers with the algorithm name "PAEK" and the
            ' tolerance as text. It passes trackcancel and message, and reports failure through
            ' tagFeaBase.
            ApHydro.ArcHydroOp.DrainageBoundarySmoothing(apFeaLayers, ApFramework.ApConfigBasic.ProgDebugLevel, _
                                     "PAEK", gpValueSmoothingTolerance.GetAsText, _
                                     trackcancel, message, tagFeaBase)

            ' A non-empty tagFeaBase after smoothing is reported as an error, and the map step is
            ' skipped.
            If tagFeaBase <> "" Then
                message.AddError(2, tagFeaBase)
                Return
            End If

            ' If the application allows add data, add the output to the application.
            If m_gpUtilities.CanAddToMap AndAlso _
                m_geoProcessor.AddOutputsToMap Then

                ' Looks up the output by its tag, wraps its data path as a feature layer value,
                ' packs that into the output parameter and adds it to the map under the layer
                ' name.
                apFC = apFeaLayers.GetApLayerByTagName("DrainageBoundarySmooth")

                gpValueOutputSmoothDB = m_gpUtilities.CreateParameterValue(apFC.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(gpValueOutputSmoothDB, gpParameterSmoothDB)
                m_gpUtilities.AddToMap(gpValueOutputSmoothDB, apFC.Name, False, Nothing)
                gpParameterSmoothDB.Value.SetAsText(apFC.FullDataPathFC)
            End If
        Catch ex As Exception
            ' Exceptions are logged and also reported to the caller as an error with code 2 and
            ' the full exception text.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try


    End Sub
#End Region
End Class
