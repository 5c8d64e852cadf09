' Exposes Arc Hydro adjoint catchment processing as a geoprocessing tool with three parameters: a
' drainage line input, a catchment input and an output adjoint catchment feature class.
' ParameterInfo builds the parameter list in one of two modes, chosen by m_iInitTool. The first
' UpdateParameters call switches to the configuration-driven mode and copies its defaults into
' empty values. Validate runs the framework's InternalValidate against m_parameters. Execute
' depends on m_gpUtilities and m_parameters as left by those earlier calls. It turns the parameter
' values into ApLayer descriptors, resolves them through ApConfigGP, adds two helper layers, calls
' ApHydro.ArcHydroOp.AdjointCatchmentProcessing, and then publishes the output to the map.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The tool's registered name, help, metadata and parameter list all come from the members below,
''' and no custom dialog or renderer is supplied.
''' </summary>
Public Class AHAdjointCatchment  'Implements the IGPFunction2 Interface
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "Arguments class"

    ' Enum to define our parameters for ease of use.
    Private Enum Param
        ''' <summary>
        ''' The enum values are 0, 1 and 2. Execute uses them as indices into both paramvalues and
        ''' the validation messages, so their order must match the order in which ParameterInfo adds
        ''' the parameters.
        ''' </summary>
        Input_Drainage_Line_Feature_Class
        Input_Catchment_Feature_Class
        Output_Adjoint_Catchment_Feature_Class
    End Enum
#End Region

#Region "class members"

    ' Member variables.
    Dim m_metaDataFile As String
    ''' <summary>
    ''' Declared as Long but returned through the Integer HelpContext property. The value 60030001
    ''' set in New fits within Integer.
    ''' </summary>
    Dim m_helpContextID As Long
    ''' <summary>
    ''' Created lazily, either by ParameterInfo (configuration mode) or by Validate. Execute uses it
    ''' without creating it.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo. After the first UpdateParameters
    ''' call it holds the current parameter values instead, and Validate and Execute then validate
    ''' against those.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Consulted only for AddOutputsToMap at the end of Execute.
    ''' </summary>
    Dim m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path. It is set only when no Arc Hydro
    ''' manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used to look up configured layers. It is set only when a manager is found
    ''' in the map; otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Returned by LoadXml and passed back to GetProgMgrInMap and every ApConfigGP lookup, so a
    ''' node loaded once is reused on later calls.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' The three indices are assigned by ParameterInfo as 2, 0 and 1. They must agree with the
    ''' Param enum, because Execute mixes the two ways of indexing.
    ''' </summary>
    Private m_adjcatPolyIndex As Integer        'Output Adjoint Catchment feature layer parameter index
    Private m_drainageLineIndex As Integer      'Input Drainage Line feature layer parameter index
    Private m_catPolyIndex As Integer      'Input Catchment feature layer parameter index

    ''' <summary>
    ''' Fixed COM identifiers for the class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "66f154f2-5b95-4ff6-8fe0-c17555fedaa3"
    Public Const InterfaceId As String = "bd9e03fe-5655-4845-a3f6-4fba1041edd0"
    Public Const EventsId As String = "a36de374-03ac-468d-a2b3-9899fe482ae2"

    Public Sub New()

        ' The metadata file name and help context are fixed here and returned unchanged by
        ' MetadataFile and HelpContext.
        m_metaDataFile = "AdjointCatchment_archydro.xml"
        m_helpContextID = 60030001
        m_geoProcessor = New GeoProcessorClass

    End Sub

#End Region

#Region "IGPFunction2 Members"
    ' Specifies a name for the toolbox. 
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get

            ' Must match the name passed to GetFunctionName in FullName, so the factory resolves
            ' this tool.
            Name = "AdjointCatchment"
        End Get
    End Property

    ' Specifies a localized name for the toolbox. 

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get

            DisplayName = "Adjoint Catchment Processing"
        End Get
    End Property
    ''' <summary>
    ''' Mode flag. It stays at -9999 (placeholder mode) until UpdateParameters first runs and sets
    ''' it to 0 (configuration mode). It is never changed back.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Placeholder-mode parameter list, built once and then returned on every later
    ''' placeholder-mode call.
    ''' </summary>
    Dim m_parametersInit As IArray
    ''' <summary>
    ''' In configuration mode each call rebuilds the list from configured layers, because caching
    ''' happens only in placeholder mode. On an exception the error is logged and the getter returns
    ''' Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try
                ' Configuration mode first finds an Arc Hydro manager already in the map or loads
                ' one from ArcHydroTools.xml. The GetApLayer calls below need it.
                If m_iInitTool = 0 Then
                    ' Do some once only initialization
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    ElseIf m_apProgMgr IsNot Nothing Then
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit IsNot Nothing Then
                    Return m_parametersInit
                End If
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                ' First parameter
                Dim drainParam As IGPParameterEdit3 = New GPParameterClass

                Dim layer As ApLayer
                ' Each GetApLayer call receives fcName. Only what it holds after the
                ' AdjointCatchment lookup is passed on, as the output parameter's default name.
                Dim fcName As String
                If m_iInitTool = 0 Then
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", fcName, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Else
                    ' Placeholder layers carry only a tag and LayerType None, so no configuration
                    ' or map lookup is needed.
                    layer = New ApLayer
                    layer.TagName = "DrainageLine"
                    layer.LayerType = ApLayer.ApLayerType.None
                End If
                ' The first argument is Nothing for both inputs; only the output parameter
                ' receives fcName.
                drainParam = ApConfigGP.GetGPParameterFromApLayer(Nothing, layer, "Input_Drainage_Line_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                           esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(drainParam)
                ' Index 0 corresponds to Param.Input_Drainage_Line_Feature_Class.
                m_drainageLineIndex = 0

                ' Second parameter
                Dim catParam As IGPParameterEdit3 = New GPParameterClass

                If m_iInitTool = 0 Then
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", fcName, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPolygon, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "Catchment"
                    layer.LayerType = ApLayer.ApLayerType.None
                End If
                catParam = ApConfigGP.GetGPParameterFromApLayer(Nothing, layer, "Input_Catchment_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                           esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(catParam)
                ' Index 1 corresponds to Param.Input_Catchment_Feature_Class.
                m_catPolyIndex = 1
                ' Add output feature class parameter.
                Dim adjcatPolyParam As IGPParameterEdit3 = New GPParameterClass

                If m_iInitTool = 0 Then
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", fcName, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPolygon, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "AdjointCatchment"
                    layer.LayerType = ApLayer.ApLayerType.None
                End If
                ' Direction Output distinguishes this parameter from the two inputs. fcName from
                ' the preceding lookup feeds its default.
                adjcatPolyParam = ApConfigGP.GetGPParameterFromApLayer(fcName, layer, "Output_Adjoint_Catchment_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                             esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(adjcatPolyParam)
                ' Index 2 corresponds to Param.Output_Adjoint_Catchment_Feature_Class.
                m_adjcatPolyIndex = 2

                ' Only the placeholder list is cached. In configuration mode the list is rebuilt
                ' so it reflects the current map and configuration.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If
                Return parameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs after every call, whether it succeeded or failed, forcing a full collection
                ' and waiting for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds parameters on first use, optionally lets UpdateParameters fill values, and then
    ''' returns the framework's validation messages. Any exception becomes a single error message
    ''' carrying the exception text.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' Initialize the out parameter
            If m_parameters Is Nothing Then
                ' Parameters are built lazily on the first validation. If anything in this
                ' method throws, the error is logged and returned as an error message.
                m_parameters = ParameterInfo
            End If
            ' Use the UpdateParameters method to set the original parameter values if required.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)

            ' Get the base validate result
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilitiesClass
            End If
            ' The final True argument, together with updateValues, is passed straight to the
            ' framework's InternalValidate.
            Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Use the UpdateMessages method to perform any more detailed validation.
            UpdateMessages(paramvalues, envMgr, validateMessages)

            Return validateMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Error code 2 is used for every error this class reports.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Validates, fills invalid inputs from the Arc Hydro configuration, builds layer descriptors,
    ''' resolves them, runs the processing and publishes the result. Every failure is reported
    ''' through message rather than thrown.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As _
      ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As _
      ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pSpatRef As ISpatialReference
        Try
            ' This first pass only decides whether an input needs replacing. Its result is
            ' rechecked after any substitution.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bHasError As Boolean
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If
            Dim parameter As IGPParameter
            Dim layer As ApLayer
            Dim fcName As String

            ' Create progWorkMgr 
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            ElseIf m_apProgMgr IsNot Nothing Then
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' If the drainage line value fails validation, it is replaced by the configured
            ' DrainageLine layer (a polyline feature layer) and packed back into the same
            ' parameter. Revalidation is then forced.
            If messages.GetMessage(Param.Input_Drainage_Line_Feature_Class).IsError Then
                parameter = paramvalues.Element(Param.Input_Drainage_Line_Feature_Class)
                m_gpUtilities.UnpackGPValue(parameter)
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", fcName, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(fcName, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bHasError = True
            End If
            ' Same substitution for the catchment input, using the configured Catchment polygon
            ' layer.
            If messages.GetMessage(Param.Input_Catchment_Feature_Class).IsError Then
                parameter = paramvalues.Element(Param.Input_Catchment_Feature_Class)
                m_gpUtilities.UnpackGPValue(parameter)
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", fcName, True, ApLayer.ApLayerType.FeatureLayer, esriGeometryType.esriGeometryPolygon, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(fcName, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bHasError = True
            End If
            If bHasError = True Then
                ' Revalidation happens only after a substitution, so the checks below see the
                ' repaired values.
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            '###handle errors
            bHasError = False
            If messages.GetMessage(Param.Input_Drainage_Line_Feature_Class).IsError Then
                message.AddError(2, "Input_Drainage_Line_features not defined properly.")
                bHasError = True
            End If
            If messages.GetMessage(Param.Input_Catchment_Feature_Class).IsError Then
                message.AddError(2, "Input_Catchment_Features not defined properly.")
                bHasError = True
            End If
            If bHasError = True Then
                Exit Sub
            End If
            ' Open input Drainage Line layers.
            Dim input As IGPValue
            ' Values are read by the index fields here, whereas the checks above used the Param
            ' enum. Both give 0, 1 and 2.
            parameter = paramvalues.Element(Me.m_drainageLineIndex)
            input = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(Me.m_catPolyIndex)
            Dim gpvCat As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            'Open output AdjointCatchment
            Dim AdjointCatchValue As IGPValue
            Dim outParameter As IGPParameter = paramvalues.Element(Me.m_adjcatPolyIndex)
            AdjointCatchValue = m_gpUtilities.UnpackGPValue(outParameter)
            'Get Spatial Reference
            pSpatRef = CType(gpvCat, IDEGeoDataset).SpatialReference
            'Create 
            Dim pInputTLayerNameHash As New Hashtable

            Dim pInputLayers As New ApLayers
            Dim apFld As ApField
            ' Fields created with no must-exist argument use Create's default. DRAINID is
            ' explicitly required as a double, and OMITUP is forced optional as an integer.
            Dim drainageLayer As ApLayer = pInputLayers.Create("DrainageLine")
            apFld = drainageLayer.Fields.Create("FROMNODE")
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("TONODE")
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("GRIDID")
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("HYDROID")
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("NEXTDOWNID")
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("DRAINID", ApField.ApFieldMustExist.iTRUE, esriFieldType.esriFieldTypeDouble)
            drainageLayer.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayer.Fields.Create("OMITUP", ApField.ApFieldMustExist.ForceOptional, esriFieldType.esriFieldTypeInteger)
            drainageLayer.Fields.Add(apFld, apFld.TagName)

            pInputLayers.Add(drainageLayer, drainageLayer.TagName)
            ' The tag is the key in both pInputLayers and the hash, so the two collections must
            ' use identical tags.
            pInputTLayerNameHash.Add(drainageLayer.TagName, input)

            Dim gcatLayer As ApLayer = pInputLayers.Create("Catchment")
            apFld = gcatLayer.Fields.Create("GRIDID")
            gcatLayer.Fields.Add(apFld, apFld.TagName)
            apFld = gcatLayer.Fields.Create("HYDROID")
            gcatLayer.Fields.Add(apFld, apFld.TagName)
            ' Unlike on the drainage line, NEXTDOWNID is optional on the catchment input.
            apFld = gcatLayer.Fields.Create("NEXTDOWNID", ApField.ApFieldMustExist.ForceOptional)
            gcatLayer.Fields.Add(apFld, apFld.TagName)
            apFld = gcatLayer.Fields.Create("OMITUP", ApField.ApFieldMustExist.ForceOptional, esriFieldType.esriFieldTypeInteger)
            gcatLayer.Fields.Add(apFld, apFld.TagName)

            pInputLayers.Add(gcatLayer, gcatLayer.TagName)
            pInputTLayerNameHash.Add(gcatLayer.TagName, gpvCat)

            ' The output descriptor uses CreateNewWorkspaceElseException. It carries GRIDID,
            ' HYDROID and DRAINID.
            Dim AdjointCatch_Layer As ApLayer = pInputLayers.Create("AdjointCatchment", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.CreateNewWorkspaceElseException)
            apFld = AdjointCatch_Layer.Fields.Create("GRIDID")
            AdjointCatch_Layer.Fields.Add(apFld, apFld.TagName)
            apFld = AdjointCatch_Layer.Fields.Create("HYDROID")
            AdjointCatch_Layer.Fields.Add(apFld, apFld.TagName)
            apFld = AdjointCatch_Layer.Fields.Create("DRAINID")
            AdjointCatch_Layer.Fields.Add(apFld, apFld.TagName)
            pInputLayers.Add(AdjointCatch_Layer, AdjointCatch_Layer.TagName)
            pInputTLayerNameHash.Add(AdjointCatch_Layer.TagName, AdjointCatchValue)

            Dim sMsg As String

            ' Resolves all three descriptors against their GP values and the catchment spatial
            ' reference. Any non-empty sMsg is reported and stops the run before processing.
            Dim pInputApLayers As ApLayers = _
              ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pInputLayers, pInputTLayerNameHash, sMsg, pSpatRef)
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            Dim catchmentLayer As ApLayer = pInputApLayers.GetApLayerByTagName("Catchment")
            ' Helper polygon layer named after the resolved catchment layer with "_FS" appended,
            ' for example Catchment becomes Catchment_FS. It is placed at the catchment's target
            ' location.
            Dim catchmentFs As ApLayer = pInputApLayers.Create("Catchment_FS", False, ApLayer.ApLayerType.SpecialFile, ApLayer.ApLayerCreation.CreateNewWorkspaceElseException, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, catchmentLayer.Name & "_FS")
            catchmentFs.TargetLocation = catchmentLayer.TargetLocation
            apFld = catchmentFs.Fields.Create("FEATUREID", ApField.ApFieldMustExist.iTRUE, esriFieldType.esriFieldTypeInteger)
            catchmentFs.Fields.Add(apFld, apFld.TagName)
            apFld = catchmentFs.Fields.Create("NEXTDOWNID", ApField.ApFieldMustExist.iTRUE, esriFieldType.esriFieldTypeInteger)
            catchmentFs.Fields.Add(apFld, apFld.TagName)
            ' When the generated name differs from the tag, the tag is temporarily set to the name
            ' for CreateFeatureLayerFromApLayer. It is then set back to "Catchment_FS" so the
            ' processing finds the layer under that key.
            If catchmentFs.Name <> catchmentFs.TagName Then
                Dim catchmentFsOldName As ApLayer = catchmentFs
                catchmentFsOldName.TagName = catchmentFs.Name
                ApConfigWork.apProgMgr.pUtils.CreateFeatureLayerFromApLayer(catchmentFsOldName, Nothing, "OID")
                catchmentFsOldName.TagName = "Catchment_FS"
                pInputApLayers.Add(catchmentFsOldName, catchmentFsOldName.TagName)
            Else
                ApConfigWork.apProgMgr.pUtils.CreateFeatureLayerFromApLayer(catchmentFs, Nothing, "OID")
                pInputApLayers.Add(catchmentFs, catchmentFs.TagName)
            End If
            Dim drainageLayerFs As ApLayer = drainageLayer
            ' The DrainageLine_FS descriptor is created with True as its second argument. It
            ' requires FEATUREID and NEXTDOWNID as integers. Unlike Catchment_FS, no feature layer
            ' is created for it here.
            drainageLayerFs = pInputApLayers.Create("DrainageLine_FS", True)
            apFld = drainageLayerFs.Fields.Create("FEATUREID", ApField.ApFieldMustExist.iTRUE, esriFieldType.esriFieldTypeInteger)
            drainageLayerFs.Fields.Add(apFld, apFld.TagName)
            apFld = drainageLayerFs.Fields.Create("NEXTDOWNID", ApField.ApFieldMustExist.iTRUE, esriFieldType.esriFieldTypeInteger)
            drainageLayerFs.Fields.Add(apFld, apFld.TagName)
            pInputApLayers.Add(drainageLayerFs, drainageLayerFs.TagName)


            ' Call AdjointCatchmentProcessing 
            ApHydro.ArcHydroOp.AdjointCatchmentProcessing(pInputApLayers, 0, trackcancel, message, sMsg, "")
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' If the output was added to the map, apply symbology.
            Dim outDrainLayer As ApLayer = pInputApLayers.GetApLayerByTagName("AdjointCatchment")
            ' When the framework can add outputs to the map, the output parameter is repacked as a
            ' feature layer value pointing at the resolved full data path.
            If m_gpUtilities.CanAddToMap Then
                ' Create a parameter value and assign it to the Result out parameter.
                AdjointCatchValue = m_gpUtilities.CreateParameterValue(outDrainLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(AdjointCatchValue, outParameter)

                ' Add output to Map if requested
                If m_geoProcessor.AddOutputsToMap Then

                    ' Add an output to the display. The name of the new layer is
                    '   specified by the last argument.
                    m_gpUtilities.AddToMap(AdjointCatchValue, outDrainLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, outDrainLayer)
                End If
                ' Runs inside the CanAddToMap branch whether or not the layer was added to the
                ' map.
                outParameter.Value.SetAsText(outDrainLayer.FullDataPathFC)
            End If

            ' Refresh Arc Hydro if it is present
            If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
                Dim apMxDoc As IMxDocument = m_apProgMgr.pMxDoc
                Dim ccv As IContentsView = apMxDoc.ContentsView(0)
                apMxDoc.CurrentContentsView = ccv
                apMxDoc.UpdateContents()
            End If

        Catch ex As Exception
            ' Full exception text, including the stack trace, becomes an error message, so the
            ' tool fails without throwing.
            message.AddError(2, ex.ToString)
        Finally
            ' The spatial reference is released even when Execute exits early or fails. It is
            ' still Nothing if the failure happened before it was read.
            If Not (pSpatRef Is Nothing) Then
                Marshal.ReleaseComObject(pSpatRef)
                pSpatRef = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A new factory is created on each access, and the function name is resolved by the same
    ''' string used in Name.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        ' Use the IGPFunctionFactory interface to create a name including the factory's name.
        Get
            Dim GpFuncFact As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = CType(GpFuncFact.GetFunctionName("AdjointCatchment"), IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves rendering of outputs to the framework's default.
    ''' </summary>
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' The tool reports itself licensed unconditionally.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the standard tool dialog is used.
    ''' </summary>
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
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

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter)

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property

    Function IsLicensed1() As Boolean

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
    ''' Validate's result is whatever InternalValidate produced. This method adds no messages and
    ''' only logs any exception, such as one raised by the cast.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            If CType(Messages, IGPMessage).IsError Then

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' On its first call it switches ParameterInfo to configuration mode and seeds empty values
    ''' with configured defaults. On every call it then derives the output's properties from the
    ''' catchment input. Exceptions are logged, never thrown.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim pParameter As IGPParameter
        Dim gpValue As IGPValue
        Dim outGpValue As IGPValue
        Try

            ' Runs once only, because m_iInitTool stays 0 afterwards and this block is skipped on
            ' later passes.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If m_parameters IsNot Nothing Then
                    ' Bind to the initial value on the first pass through this
                    '  method. Otherwise it will continue to bind to the current
                    '  value on each subsequent pass.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim pGPParameter As IGPParameter3 = paramvalues.Element(i)

                        ' Ensure the parameter doesn't already have a value
                        gpValue = m_gpUtilities.UnpackGPValue(pGPParameter)
                        ' Only empty values receive the configured default, so anything the user
                        ' has already entered is kept.
                        If gpValue.GetAsText = "" Then
                            pParameter = CType(m_parameters.Element(i), IGPParameter)
                            Dim inGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

                            ' Only perform this if the parameter has a prexisting value
                            gpValue.SetAsText(inGPValue.GetAsText)
                            m_gpUtilities.PackGPValue(gpValue, pGPParameter)
                        End If
                    Next
                End If
            End If
            ' From here on m_parameters refers to the current values rather than the definitions,
            ' and Validate and Execute validate against them.
            m_parameters = paramvalues
            '#1 get FeatureClass Extent
            Me.m_parameters = paramvalues
            pParameter = paramvalues.Element(Me.m_catPolyIndex)
            gpValue = m_gpUtilities.UnpackGPValue(pParameter)

            ' And evaluates both operands, so a Nothing value makes IsEmpty throw. The Catch below
            ' logs that, and the output is left unchanged.
            If ((gpValue Is Nothing) = False) And (gpValue.IsEmpty = False) Then
                Dim outputpParameter As IGPParameter = paramvalues.Element(Me.m_adjcatPolyIndex)
                outGpValue = m_gpUtilities.UnpackGPValue(outputpParameter)

                ' Output properties are derived from the catchment input together with the
                ' environment settings and then packed back into the output parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue, outGpValue)
                m_gpUtilities.PackGPValue(outGpValue, outputpParameter)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

#End Region

#Region "no longer used functions"
    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region
End Class
