''' <summary>
''' Computes an SCS-style curve number for each soil and land-use polygon from a lookup table and
''' converts those values into a GRID raster, as an ArcGIS geoprocessing tool. ParameterInfo builds
''' four parameters (HydroDEM raster, SoilLUPoly features, CNLookUp table, output CN raster) and
''' records their positions in the index fields. Validate calls ParameterInfo once, then
''' UpdateParameters, InternalValidate and UpdateMessages. Execute maps each parameter value to a
''' tagged layer descriptor, resolves them through GetApLayersByGPValueCollection, runs
''' GenerateCNGridWk and adds the raster to the map. m_gpUtilities and the index fields are only set
''' by ParameterInfo, so it must run before Validate's later steps, UpdateParameters or Execute. The
''' members ending in 1 forward to the interface members.
''' </summary>
Public Class GPGenerateCNGrid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo and then used by Validate, UpdateParameters and Execute.
    ''' Those callers do not create it themselves.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate. UpdateParameters then replaces it with the
    ''' values being validated, so InternalValidate in Validate receives that array as its schema
    ''' argument.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "GenerateCNGrid_geohms.xml"
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property, so it is narrowed on
    ''' each read.
    ''' </summary>
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Set only when no manager is found in the map, to the config file under the application path.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    ''' <summary>
    ''' Empty when the manager was loaded from file; otherwise the name taken from the manager's
    ''' document and map. It is passed to every GetApLayer and GetApLayersByGPValueCollection call.
    ''' </summary>
    Private m_mapElementName As String
    Private m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap before it is ever assigned, so the first lookup receives
    ''' Nothing. It is replaced only in the branch that loads the config file.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the four parameters in the array built by ParameterInfo. UpdateParameters and
    ''' Execute read paramvalues.Element with them. Until ParameterInfo runs they are all 0, and
    ''' changing the Add order there requires changing these values.
    ''' </summary>
    Private m_hydrodemIndex As Integer
    Private m_cnLookupIndex As Integer
    Private m_soilLUPolyIndex As Integer
    Private m_cnGridIndex As Integer

#Region "properties and initial methods"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "GenerateCNGrid"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Generate CN Grid"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new factory on each read and asks it for the function name registered under Name.
    ''' The factory must therefore know exactly the string Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim geoHMSFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return geoHMSFactory.GetFunctionName(Me.Name)
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing leaves the rendering of outputs to the geoprocessing framework's default.
    ''' </summary>
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made, so the tool always reports itself as available.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing here means the standard geoprocessing dialog is used for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the whole parameter array on every read and redoes the project-manager lookup,
    ''' overwriting the manager, config and map-element fields each time. Defaults for each
    ''' parameter come from the layer configured under its tag. If anything throws, the error is
    ''' only logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created once and kept, because the other members reuse this instance rather than
                ' creating their own.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If
                'get project manager

                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                ' When no manager is attached to the map, LoadXml on the application-path config
                ' supplies the node name that all later GetApLayer calls use.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ESRI.PRIREFEN.ApFramework.ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    ' With a manager from the map, the element name is derived from its document,
                    ' map name and map object.
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Parameters are added in a fixed order, and each index field below is set to the
                ' position just used.
                Dim pParameters As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array

                'input hydrodem rasters

                Dim pInputParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New _
                    ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pOutCNGridParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = _
                    New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim apLayertemp As ESRI.PRIREFEN.ApFramework.ApLayer
                ' Handed to GetApLayer in each lookup, but passed on to GetGPParameterFromApLayer
                ' only for the output parameter. The three inputs get an empty string there.
                Dim datasetName As String = ""

                ' The arguments after the tag name are the same in all four lookups in this
                ' property; only the tag and the parameter built from the result differ.
                apLayertemp = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "HydroDEM", datasetName, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.LAYER_ANY, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, Nothing)
                pInputParameter = GetGPParameterFromApLayer("", apLayertemp, "in_hydrodem_rasters", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInputParameter)
                ' 0 because the HydroDEM parameter was the first one added.
                m_hydrodemIndex = 0


                'input SoilLUPoly
                apLayertemp = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "SoilLUPoly", datasetName, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.LAYER_ANY, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, Nothing)
                pInputParameter = GetGPParameterFromApLayer("", apLayertemp, "in_soilLUpoly_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInputParameter)

                ' Second Add, so index 1.
                m_soilLUPolyIndex = 1
                'input CNLookUp
                apLayertemp = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "CNLookUp", datasetName, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.LAYER_ANY, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, Nothing)
                pInputParameter = GetGPParameterFromApLayer("", apLayertemp, "in_cnlookup_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInputParameter)
                ' Third Add, so index 2.
                m_cnLookupIndex = 2

                'output cn grid 
                apLayertemp = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "CNGrid", datasetName, True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.LAYER_ANY, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, Nothing)
                ' The only parameter built with the output direction. It is required like the
                ' inputs.
                pOutCNGridParameter = GetGPParameterFromApLayer(datasetName, apLayertemp, "out_cn_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)

                pParameters.Add(pOutCNGridParameter)

                ' Last Add, so index 3. Execute and UpdateParameters read the output value from
                ' this slot.
                m_cnGridIndex = 3

                ' Assigned only after all four parameters are built, so a failure at any step
                ' returns Nothing rather than a partial array.
                ParameterInfo = pParameters

            Catch ex As Exception
                Write2Log(ex.ToString, False, -1, True, "")
            Finally
                ' Forces collection and finalizers after each build, releasing the COM wrappers
                ' created by the layer lookups.
                GC.Collect()
                GC.WaitForPendingFinalizers()


            End Try

        End Get
    End Property

    ''' <summary>
    ''' On failure, it logs the exception and returns a new message set holding one error (code 2)
    ''' with the exception text. The dialog then shows the problem instead of receiving an
    ''' exception.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            'Initialize the Parameters
            If m_parameters Is Nothing Then
                ' The first call also creates m_gpUtilities inside ParameterInfo. Without this,
                ' InternalValidate below would be called on Nothing.
                m_parameters = ParameterInfo 'Initialize the Parameter array (ParameterInfo is an internal GP function that Initializes the Parameter array)
            End If
            'Update parameters
            If updateValues = True Then
                ' Runs only when the framework asks for values to be updated. Otherwise the values
                ' are validated as given.
                UpdateParameters(paramvalues, envMgr)
            End If
            'Perform Validation (Checks the ParameterInfo schema and the initial Parameter values for conformance)
            Dim pGPMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Checks the supplied values against the parameter definitions in m_parameters and
            ' produces the messages returned to the caller.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'Update messages
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Validate = pGPMessages
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "")
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
    ''' <summary>
    ''' Adds a SoilLUPoly descriptor that requires a CN field to the soil parameter once it has a
    ''' value. Once the HydroDEM has a value, it also derives the output raster's properties from
    ''' it. Exceptions are logged and swallowed, so validation continues with whatever was already
    ''' changed.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim soilLUPolyAPLayers As ESRI.PRIREFEN.ApFramework.ApLayers = New ESRI.PRIREFEN.ApFramework.ApLayers
            Dim apLayerSoilLUPoly As ESRI.PRIREFEN.ApFramework.ApLayer = soilLUPolyAPLayers.Create("SoilLUPoly", True)
            Dim apFieldsSoilLUPoly As ESRI.PRIREFEN.ApFramework.ApFields = apLayerSoilLUPoly.Fields
            Dim apfieldtempSoilLU As ESRI.PRIREFEN.ApFramework.ApField
            ' Marked WhileGP, the same flag Execute gives CN. The fields Execute only reads are
            ' marked ReadOnly.
            apfieldtempSoilLU = apFieldsSoilLUPoly.Create("CN", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.WhileGP)
            apFieldsSoilLUPoly.Add(apfieldtempSoilLU, apfieldtempSoilLU.TagName)
            soilLUPolyAPLayers.Add(apLayerSoilLUPoly, apLayerSoilLUPoly.TagName)


            Dim pInputSoilLUPolyParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_soilLUPolyIndex)

            Dim pInputSoilLUPolyGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pInputSoilLUPolyParameter)

            ' Skipped for an empty value, so no layer lookup is made before the user has chosen a
            ' soil layer.
            If Not pInputSoilLUPolyGPValue.IsEmpty Then

                ' Looks up the configured SoilLUPoly layer with an empty dataset name and the same
                ' remaining arguments as in ParameterInfo.
                Dim soilLUPoly As ESRI.PRIREFEN.ApFramework.ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayerSoilLUPoly.TagName, "", True, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.LAYER_ANY, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.AP_FEAT_NO, Nothing)

                ' Combines the parameter, the CN-field descriptor and the configured layer to
                ' update the parameter's field information.
                UpdateGPParameterWithFields(pInputSoilLUPolyParameter, apLayerSoilLUPoly, soilLUPoly)

            End If

            Dim pInputHydroDEMParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_hydrodemIndex)

            Dim pInputHydroDEMGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pInputHydroDEMParameter)

            ' The output properties depend only on the HydroDEM value, so nothing is derived until
            ' it is set.
            If Not pInputHydroDEMGPValue.IsEmpty Then

                pInputHydroDEMGPValue = m_gpUtilities.UnpackGPValue(pInputHydroDEMParameter)
                Dim pOutCNGridParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_cnGridIndex)
                Dim pOutCNGridGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pOutCNGridParameter)
                ' Fills the unpacked output value from the environment settings and the HydroDEM
                ' value.
                UpdateOutputProperties(pEnvMgr, pInputHydroDEMGPValue, pOutCNGridGPValue)
                ' Packs the changed value back into the output parameter. Without this the change
                ' would stay in the unpacked copy only.
                m_gpUtilities.PackGPValue(pOutCNGridGPValue, pOutCNGridParameter)
            End If
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub
    ''' <summary>
    ''' Receives the messages InternalValidate produced in Validate. Any exception here, including a
    ''' failed cast to IGPMessage, is logged and not passed on, so Validate still returns those
    ''' messages.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim iGPMessage As ESRI.ArcGIS.Geodatabase.IGPMessage = Messages

            If iGPMessage.IsError Then

            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "")
        End Try

    End Sub
    ''' <summary>
    ''' Redoes the manager lookup, then builds one descriptor per tag with the fields
    ''' GenerateCNGridWk needs and maps each tag to the user's value. After resolving these into
    ''' layers, it computes the grid. Errors from resolving or computing are added as code-2
    ''' messages and end the run early; unexpected exceptions are logged and reported with their
    ''' full text.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try


            ' This is the same manager lookup as in ParameterInfo. Without a manager from the map,
            ' BrinoDor.xml is loaded from the application path and the map element name is left
            ' empty.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then

                m_apProgMgr = New ESRI.PRIREFEN.ApFramework.ApProgworkMgr

                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"

                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)

                m_mapElementName = ""

            Else

                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If
            Dim loglevel As Integer
            loglevel = ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel
            ' Shared error channel: GetApLayersByGPValueCollection and GenerateCNGridWk fill it on
            ' failure, and any non-empty value stops the run.
            Dim exMessage As String = ""


            ' Maps each layer tag to the value the user gave for it. The same TagName is used as
            ' the key here and in apLayers, so both stay paired.
            Dim ht As Hashtable
            ht = New Hashtable
            Dim apLayers As ESRI.PRIREFEN.ApFramework.ApLayers
            apLayers = New ESRI.PRIREFEN.ApFramework.ApLayers
            Dim apLayer As ESRI.PRIREFEN.ApFramework.ApLayer
            ' No fields are required for HydroDEM, because only its raster is used later.
            apLayer = apLayers.Create("HydroDEM", True)
            apLayers.Add(apLayer, apLayer.TagName)
            Dim pInputHydroDEMParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_hydrodemIndex)

            ' Unpacking gives the actual value behind the parameter, which is what the layer
            ' resolution works with.
            Dim pInputHydroDEMParameterVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pInputHydroDEMParameter)

            ht.Add(apLayer.TagName, pInputHydroDEMParameterVal)

            ' GenerateCNGridWk reads the fields declared here by these exact tag names, so
            ' renaming one here breaks the index lookups there.
            apLayer = apLayers.Create("SoilLUPoly", True)
            Dim apFields As ESRI.PRIREFEN.ApFramework.ApFields = apLayer.Fields
            Dim apFieldtemp As ESRI.PRIREFEN.ApFramework.ApField = apFields.Create("LANDUSE", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)

            apFieldtemp = apFields.Create("PCTA", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)
            apFieldtemp = apFields.Create("PCTB", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)
            apFieldtemp = apFields.Create("PCTC", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)
            apFieldtemp = apFields.Create("PCTD", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)
            apFieldtemp = apFields.Create("CN", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.WhileGP)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)



            apLayers.Add(apLayer, apLayer.TagName)


            Dim pInputSoilLUParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_soilLUPolyIndex)

            Dim pInputSoilLUParameterVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pInputSoilLUParameter)

            ht.Add(apLayer.TagName, pInputSoilLUParameterVal)


            ' The lookup table must supply A to D curve numbers per soil group and the LUVALUE key
            ' that is matched against LANDUSE.
            apLayer = apLayers.Create("CNLookUp", True)
            apFields = apLayer.Fields
            apFieldtemp = apFields.Create("A", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)

            apFieldtemp = apFields.Create("B", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)


            apFieldtemp = apFields.Create("C", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)

            apFieldtemp = apFields.Create("D", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)

            apFieldtemp = apFields.Create("LUVALUE", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ReadOnly)
            apFields.Add(apFieldtemp, apFieldtemp.TagName)

            apLayers.Add(apLayer, apLayer.TagName)



            Dim pInputCNLookUpTableParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_cnLookupIndex)


            Dim pInputCNLookUpTableParameterVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pInputCNLookUpTableParameter)

            ht.Add(apLayer.TagName, pInputCNLookUpTableParameterVal)


            ' Unlike the three input descriptors, the output is created with False as the second
            ' argument.
            apLayer = apLayers.Create("CNGrid", False)
            apLayers.Add(apLayer, apLayer.TagName)

            Dim pOutCNParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_cnGridIndex)

            Dim pOutCNParameterVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pOutCNParameter)

            ht.Add(apLayer.TagName, pOutCNParameterVal)

            ' Replaces apLayers with the resolved collection. On a problem, exMessage is filled
            ' instead of an exception being thrown.
            apLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apLayers, ht, exMessage, Nothing, "")

            ' Stops before any feature is edited when a layer could not be resolved.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            ' The returned text is ignored; success or failure is judged only by exMessage.
            GenerateCNGridWk(apLayers, ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)

                Exit Sub
            End If

            ' Runs only when the framework allows adding outputs and an output was given. The
            ' value is rebuilt as a raster layer from the path the grid was written to, so the
            ' parameter shows the written location.
            If m_gpUtilities.CanAddToMap AndAlso Not pOutCNParameterVal.IsEmpty Then
                apLayer = apLayers.GetApLayerByTagName("CNGrid")
                pOutCNParameterVal = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerTypeClass, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutCNParameterVal, pOutCNParameter)
                m_gpUtilities.AddToMap(pOutCNParameterVal, apLayer.Name, False, Nothing)
                ' Sets the parameter text to the same path the new value was built from.
                pOutCNParameter.Value.SetAsText(apLayer.FullDataPathFC)

            End If



        Catch ex As Exception
            ' The full exception text is both logged and returned as an error message.
            Write2Log(ex.ToString, False, -1, True, "")
            message.AddError(2, ex.ToString)

        End Try
    End Sub

#End Region
#Region "duplicate to remove in a later version"
    ''' <summary>
    ''' Returns Nothing like GetRenderer. Every other member in this region forwards to the
    ''' interface member of the same name without the 1 suffix, so results and side effects are the
    ''' same.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

        GetRenderer1 = Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            'call internal ParameterInfo
            ParameterInfo1 = ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            'call internal DialogCLSID
            DialogCLSID1 = DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            'call internal DisplayName
            DisplayName1 = DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Runs the complete Execute, including the manager lookup and map output.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        'call internal Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            'call internal FullName
            FullName1 = FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            'call internal HelpContext
            HelpContext1 = HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            'call internal HelpFile
            HelpFile1 = HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        'call internal IsLicensed
        IsLicensed1 = IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            'call internal MetadataFile
            MetadataFile1 = MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            'call internal Name
            Name1 = Name
        End Get
    End Property

    ''' <summary>
    ''' Has the same side effects as Validate, including the first-call ParameterInfo build.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        'Call Internal Validate
        Validate1 = Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

#Region "Code Can be moved form ModHydroNew"


    ''' <summary>
    ''' Expects resolved layers tagged SoilLUPoly, CNLookUp, HydroDEM and CNGrid. It loads the
    ''' lookup table into a hashtable keyed by LUVALUE text and writes a weighted CN to each polygon
    ''' in the selection, or to all polygons when nothing is selected. Then it rasterizes that same
    ''' set into a GRID. It returns a status text; on cancel or failure exMessage is also set, and
    ''' that is what callers check.
    ''' </summary>
    Public Function GenerateCNGridWk(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String


        Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        ' A separate utilities instance, used here for the edit session around the CN updates.
        gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        ' Declared outside the Try so the Finally block can release whichever cursor is still
        ' open.
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try

            ' Counts features handled since the edit session was last reopened.
            Dim cpointer As Long
            Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor

            'field indexes in the soil and land use layer
            Dim lPCTA As Long  'field index for percentage of soil group A
            Dim lPCTB As Long  'field index for percentage of soil group B
            Dim lPCTC As Long  'field index for percentage of soil group C
            Dim lPCTD As Long  'field index for percentage of soil group D
            Dim lLU As Long  'field index for land use
            Dim lCN As Long  'field index for curve number

            'field indexes in the cn lookup table
            Dim lA As Long  'field index for A curve number
            Dim lB As Long  'field index for B curve number
            Dim lC1 As Long  'field index for C curve number
            Dim lD As Long  'field index for D curve number

            Dim pSFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer 'soil layer in feature layer
            Dim pSFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass  'soil layer
            Dim pAPSV As ESRI.PRIREFEN.ApFramework.ApLayer 'used for accessing generic information for the layer
            Dim pAPCNGrid As ESRI.PRIREFEN.ApFramework.ApLayer 'used for accessing generic information for the layer
            Dim pAPCNTable As ESRI.PRIREFEN.ApFramework.ApLayer 'used for accessing generic information for the layer
            Dim pRasterDS As ESRI.ArcGIS.Geodatabase.IRasterDataset


            Dim dPCTCP250 As Double
            Dim dPCTDP250 As Double
            Dim dPCTAP250 As Double
            Dim dPCTBP250 As Double
            Dim dSumP250 As Double
            Dim dCNP As Double
            Dim sluAp As Double 'as super for sml LU
            Dim sluBp As Double
            Dim sluCp As Double
            Dim sluDp As Double


            Dim ht As Hashtable ' Hash table stores information for Landuse
            Dim htLU As Hashtable ' Hashtable for storing values
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
            Dim lLUIndex As Long

            Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
            Dim pOutRaster As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pRasterOp As ESRI.ArcGIS.GeoAnalyst.IConversionOp
            Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
            Dim pRasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment 'analysis env
            Dim sLUValue As String
            Dim objLanduse As Object

            Dim apLayer As ESRI.PRIREFEN.ApFramework.ApLayer
            ' UpdateFieldsIndex fills each descriptor field's index from the actual feature class.
            ' The GetApFieldByTagName(...).index reads below depend on it.
            pAPSV = apLayers.GetApLayerByTagName("SoilLUPoly")
            pSFeatureLayer = pAPSV.pLayer
            pSFeatureClass = pSFeatureLayer.FeatureClass
            pAPSV.Fields.UpdateFieldsIndex(pSFeatureClass)


            pAPCNTable = apLayers.GetApLayerByTagName("CNLookUp")
            pTable = pAPCNTable.pTable
            pAPCNTable.Fields.UpdateFieldsIndex(pTable)


            apLayer = apLayers.GetApLayerByTagName("HydroDEM")

            ' The HydroDEM raster is used only as the dataset that sets the analysis environment
            ' before conversion.
            pRasterLayer = apLayer.pLayer
            pGeoDS = pRasterLayer.Raster

            pAPCNGrid = apLayers.GetApLayerByTagName("CNGrid")


            'input parameters to be computed
            lPCTA = pAPSV.Fields.GetApFieldByTagName("PCTA").index
            lPCTB = pAPSV.Fields.GetApFieldByTagName("PCTB").index
            lPCTC = pAPSV.Fields.GetApFieldByTagName("PCTC").index
            lPCTD = pAPSV.Fields.GetApFieldByTagName("PCTD").index
            lLU = pAPSV.Fields.GetApFieldByTagName("LANDUSE").index
            lCN = pAPSV.Fields.GetApFieldByTagName("CN").index

            lLUIndex = pAPCNTable.Fields.GetApFieldByTagName("LUVALUE").index

            'a, b, c and d value access
            lA = pAPCNTable.Fields.GetApFieldByTagName("A").index
            lB = pAPCNTable.Fields.GetApFieldByTagName("B").index
            lC1 = pAPCNTable.Fields.GetApFieldByTagName("C").index
            lD = pAPCNTable.Fields.GetApFieldByTagName("D").index

            Dim httemp As Hashtable

            ht = New Hashtable 'Hash table stores information for landuse
            ' Reads every row of the lookup table.
            pCursor = pTable.Search(Nothing, False) 'cursor points to each row of the table
            pRow = pCursor.NextRow  'initialize the comman cursor
            Do Until pRow Is Nothing 'loop through entire table
                ' Each row gets its own small table of the four soil-group curve numbers, stored
                ' under the row's land-use key.
                httemp = New Hashtable
                httemp.Add("A", pRow.Value(lA))
                httemp.Add("B", pRow.Value(lB))
                httemp.Add("C", pRow.Value(lC1))
                httemp.Add("D", pRow.Value(lD))

                objLanduse = pRow.Value(lLUIndex)

                ' Rows with a null LUVALUE are skipped. A repeated LUVALUE makes ht.Add throw,
                ' which ends the whole run in the Catch block.
                If Not IsDBNull(objLanduse) Then
                    sLUValue = objLanduse
                    ht.Add(sLUValue, httemp)
                End If
                pRow = pCursor.NextRow
            Loop
            ' Released explicitly so the table cursor is not held during the edits that follow.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing


            pFeatureSelection = pSFeatureLayer
            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim lSelectionSetCount As Long

            ' With a selection on the layer, only those polygons are updated and rasterized. With
            ' none, every feature is selected, since both the loop and the conversion use this one
            ' set.
            pSelectionSet = pFeatureSelection.SelectionSet
            lSelectionSetCount = pSelectionSet.Count
            If lSelectionSetCount = 0 Then
                pSelectionSet = pSFeatureClass.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            ' Recounted because the set may have just been replaced. The progress range uses this
            ' count.
            lSelectionSetCount = pSelectionSet.Count
            Dim pICursor As ESRI.ArcGIS.Geodatabase.ICursor
            pICursor = pFeatureCursor
            ' Search fills the passed cursor variable, which is then used as a feature cursor.
            pSelectionSet.Search(Nothing, False, pICursor)
            pFeatureCursor = pICursor

            ' The edit session must be open before the first Store in the loop.
            gpUtilities.SetupEditSession(pSFeatureClass)
            If Not (trackcancel Is Nothing) Then
                ' One progress step per feature, from 0 up to the feature count.
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = lSelectionSetCount
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Computing  curve number.."
                pStepProgressor.Position = 0
                'reset the progress bar to zero and display it
                pStepProgressor.Show()
            End If
            messages.AddMessage("Computing  curve number..")
            'Compute curve number

            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature

            pFeature = pFeatureCursor.NextFeature 'start the while loop to culculate

            Do Until pFeature Is Nothing

                If Not (trackcancel Is Nothing) Then
                    ' On cancel, the progress bar is hidden and the edit session is closed. The
                    ' function then returns before any raster is produced.
                    If Not trackcancel.Continue Then

                        'user cancels
                        exMessage = "Operation cancelled by the user!"
                        If Not (pStepProgressor Is Nothing) Then
                            pStepProgressor.Hide()
                        End If
                        gpUtilities.CleanupEditSession(False)
                        GenerateCNGridWk = exMessage
                        Exit Function
                    End If
                End If

                objLanduse = pFeature.Value(lLU)

                ' A null land use, or one not found among the lookup keys, leaves that polygon's
                ' CN as it was.
                If Not IsDBNull(objLanduse) Then
                    sLUValue = objLanduse
                    ' Keys are compared as the text each value converts to, so LANDUSE must
                    ' convert to exactly the same text as the matching LUVALUE.
                    If ht.ContainsKey(sLUValue) = True Then

                        htLU = ht(sLUValue)
                        ' The lookup values are converted to Double here. A null A to D value in
                        ' the table makes the conversion throw and ends the run in the Catch
                        ' block.
                        sluAp = htLU("A")
                        sluBp = htLU("B")
                        sluCp = htLU("C")
                        sluDp = htLU("D")



                        ' Null soil-group shares on a matched feature also fail this conversion.
                        dPCTAP250 = pFeature.Value(lPCTA)
                        dPCTBP250 = pFeature.Value(lPCTB)
                        dPCTCP250 = pFeature.Value(lPCTC)
                        dPCTDP250 = pFeature.Value(lPCTD)

                        ' Each soil group's curve number is weighted by its share, and the total
                        ' is divided by the sum of the shares, so the shares need not add up to
                        ' 100. Example: PCTA 20, PCTB 30, PCTC 50, PCTD 0 with A 49, B 69, C 79, D
                        ' 84 gives (980 + 2070 + 3950 + 0) / 100 = 70. Shares of 0.2, 0.3, 0.5 and
                        ' 0 give the same 70. If all four shares are zero the division would be
                        ' 0 / 0, so the polygon is left untouched instead.
                        dSumP250 = dPCTAP250 + dPCTBP250 + dPCTCP250 + dPCTDP250

                        If dSumP250 <> 0 Then
                            'weight the curve numbers by the soil group percentages
                            dCNP = (dPCTAP250 * sluAp + dPCTBP250 * sluBp + dPCTCP250 * sluCp + dPCTDP250 * sluDp) / dSumP250


                            'update CN
                            pFeature.Value(lCN) = dCNP
                            ' Writes the new CN inside the current edit session.
                            pFeature.Store()
                        End If

                    End If
                End If
                ' Every 5000 features the edit session is closed and reopened. For example, 12000
                ' features restart it after 5000 and 10000, and the last 2000 are closed after the
                ' loop.
                cpointer = cpointer + 1
                If cpointer = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(pSFeatureClass)
                    cpointer = 0
                End If

                If Not (pStepProgressor Is Nothing) Then

                    ' Steps once per feature, whether or not its CN was written.
                    pStepProgressor.Step()
                End If
                pFeature = pFeatureCursor.NextFeature

            Loop
            If Not (pStepProgressor Is Nothing) Then
                pStepProgressor.Hide()
            End If

            ' The session is closed before the CN field is rasterized below.
            gpUtilities.CleanupEditSession(False)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing

            ' The raster analysis environment is set from the HydroDEM dataset before the
            ' conversion.
            pRasterAnalysisEnv = ESRI.PRIREFEN.ApHydro.RasterHelper.SetNewDefaultEnvironment(pGeoDS, exMessage, Nothing)

            Dim pFeatureClassDescriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor


            Dim pAPUtil As ESRI.PRIREFEN.ApFramework.ApUtilsGen
            pAPUtil = New ESRI.PRIREFEN.ApFramework.ApUtilsGen

            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
            ' The output workspace is TargetLocation\TargetDataset, and the grid is looked for and
            ' written there under the CNGrid layer's Name.
            pWorkspace = pAPUtil.OpenRasterWorkspace(pAPCNGrid.TargetLocation & "\" & pAPCNGrid.TargetDataset)
            pOutRaster = gpUtilities.OpenDatasetFromLocation(pWorkspace.PathName & "\" & pAPCNGrid.Name)

            'check if output file exist
            If Not (pOutRaster Is Nothing) Then
                If pOutRaster.CanDelete Then
                    pOutRaster.Delete()
                End If
            End If
            pRasterOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
            pFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
            ' Uses the same selection set as the CN loop and the actual name of the CN field as
            ' the cell value.
            pFeatureClassDescriptor.CreateFromSelectionSet(pSelectionSet, Nothing, pAPSV.Fields.GetApFieldByTagName("CN").Name)
            ' Writes the GRID into the workspace under the CNGrid name. Execute then adds it to
            ' the map using FullDataPathFC.
            pRasterDS = pRasterOp.ToRasterDataset(pFeatureClassDescriptor, "GRID", pWorkspace, pAPCNGrid.Name)


            ' exMessage is left unchanged on success, which is how Execute knows to continue.
            GenerateCNGridWk = "Generating curve number completed successfully!"

            Exit Function
        Catch ex As System.Exception

            ' This path closes the session with True, unlike the cancel and normal paths.
            ' exMessage carries the full exception text back to Execute.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            GenerateCNGridWk = exMessage

            Exit Function
        Finally
            ' Releases cursors still held after an early exit or exception. The normal path has
            ' already released them and set them to Nothing, so they are not released twice.
            If Not (pFeatureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)

                pFeatureCursor = Nothing
            End If
            If Not (pCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

                pCursor = Nothing
            End If
        End Try

    End Function

#End Region

End Class
