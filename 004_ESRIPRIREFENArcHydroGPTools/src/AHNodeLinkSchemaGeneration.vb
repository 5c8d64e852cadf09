' Defines a geoprocessing tool that reads an optional polygon feature class and a required
' junction feature class and writes new link and node feature classes through
' ArcHydroOp.GenerateNodeLinkSchema. ParameterInfo builds the four parameters in a fixed order and
' records their positions in index fields, which Validate, UpdateParameters and Execute then use
' to find each value. Validate caches the parameter list by reading ParameterInfo, lets
' UpdateParameters copy output properties from the junction input, and passes the internal
' validation messages through UpdateMessages. Execute validates again and fills missing inputs
' from the ArcHydroTools.xml configuration. It then describes every layer with the fields it must
' have or create, resolves the layers against the junction's spatial reference, runs the
' generation and adds both outputs to the map. The configuration state (program manager, node
' name, project name) is reloaded each time ParameterInfo is read and again at the start of
' Execute.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem


''' <summary>
''' Arc Hydro: Node Link Schema Generation Geoprocessing Function.
''' </summary>
Public Class AHNodeLinkSchemaGeneration
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2 ' Use this version to allow updateParameter and updateMessage events

#Region "class member variables"

    ''' <summary>
    ''' Returned as is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "NodeLinkSchemaGeneration_archydro.xml"
    ''' <summary>
    ''' Held as a Long, but HelpContext narrows it to Integer with CInt.
    ''' </summary>
    Private m_helpContextID As Long = 60090002
    ''' <summary>
    ''' Only ParameterInfo creates this object, so Validate, UpdateParameters and Execute depend on
    ''' ParameterInfo having been read before they call it.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Parameter list that InternalValidate checks against; Validate first fills it from
    ''' ParameterInfo, and every UpdateParameters call replaces it with the current values.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Read only at the end of Execute, through AddOutputsToMap, to decide whether outputs go to
    ''' the map.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Full path of the configuration file, set only when no configuration is found in the current
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when the configuration comes from the map; otherwise it keeps its earlier value,
    ''' Nothing at first. It is passed to every GetApLayer lookup.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager for ArcHydroTools.xml, replaced on each ParameterInfo read and each Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap before anything assigns it; LoadXml supplies it when the file is
    ''' loaded from the application folder.
    ''' </summary>
    Private m_configNodeName As String

#End Region

#Region "GUID"

    Public Const ClassId As String = "7f27da18-7f41-4501-8b88-2459c9edacd2"
    Public Const InterfaceId As String = "92c480bf-d5fd-4939-a71e-2ee553650e1e"
    Public Const EventsId As String = "6488c392-809d-412f-964e-8f93082692dd"

#End Region

#Region "COM Registration Function(s)"

#End Region

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name

        '***** Provide the basic name of the tool *****
        Get
            Return "NodeLinkSchemaGeneration"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName

        '***** Provide the tool's display name here. *****
        Get
            Return "Node Link Schema Generation"
        End Get
    End Property

    ''' <summary>
    ''' Positions of the four parameters in the array ParameterInfo builds (0 poly, 1 junction, 2
    ''' link, 3 node). They stay 0 until ParameterInfo runs, so Execute and UpdateParameters give
    ''' correct results only after it has been read.
    ''' </summary>
    Dim m_SchemaPolyIndex As Integer
    Dim m_SchemaJunctionIndex As Integer
    Dim m_SchemaLinkIndex As Integer
    Dim m_SchemaNodeIndex As Integer

    ''' <summary>
    ''' A new array is built on every read, with defaults taken from configured layers. If any step
    ''' throws, the exception is logged and the property returns Nothing, because the final
    ''' assignment is never reached.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo

        '***** Define the tool parameters *****
        Get
            Try

                '--------------------------------------------------------------
                ' define local variables
                If m_gpUtilities Is Nothing Then
                    ' Created once and kept for the rest of the tool's life.
                    m_gpUtilities = New GPUtilitiesClass
                End If
                Dim sStatus As String = Nothing
                Dim tmpApLayer As ApLayer

                'get ArcHydroTools.xml document in the current map
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Two paths: with no configuration in the map, the file under ApConfig.AppPath is
                ' loaded; otherwise the project name is read from the map.
                If m_apProgMgr Is Nothing Then
                    'ArcHydroTools.xml does not exist in this map
                    'Initialize ArcHydroTools config document and get catchment layer
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    ' LoadXml's return value becomes the node name that every later GetApLayer
                    ' call uses.
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'ArcHydroTools.xml document exists, get ArcHydro group layer
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                '--------------- Generate parameterInfo and pass it as return value.-----------
                Dim tmpMarrayParameterInfo As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' These starting GPParameter objects are replaced below by the ones
                ' GetGPParameterFromApLayer returns.
                Dim tmpInParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim tmpOutParameter1 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                'SchemaPoly
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaPoly", sStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                ' Input parameters pass an empty status string, while the outputs below pass the
                ' sStatus that GetApLayer just filled. The poly input is optional, so the tool can
                ' run with junctions alone.
                tmpInParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_SchemaPoly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                tmpMarrayParameterInfo.Add(tmpInParameter)
                ' Each index is set right after Add, so it matches that parameter's position in
                ' the array.
                m_SchemaPolyIndex = 0

                'SchemaJunction
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaJunction", sStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                ' The junction input is required; its spatial reference and properties later drive
                ' both outputs.
                tmpInParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_SchemaJunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                tmpMarrayParameterInfo.Add(tmpInParameter)
                m_SchemaJunctionIndex = 1

                'SchemaLink
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaLink", sStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                ' Outputs are created with the Output direction, and Execute later fills them with
                ' the paths of newly created feature classes.
                tmpOutParameter1 = ApConfigGP.GetGPParameterFromApLayer(sStatus, tmpApLayer, "out_SchemaLink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                tmpMarrayParameterInfo.Add(tmpOutParameter1)
                m_SchemaLinkIndex = 2

                'SchemaNode
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaNode", sStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                tmpOutParameter1 = ApConfigGP.GetGPParameterFromApLayer(sStatus, tmpApLayer, "out_SchemaNode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                tmpMarrayParameterInfo.Add(tmpOutParameter1)
                m_SchemaNodeIndex = 3

                'pass out ParameterInfo
                ParameterInfo = tmpMarrayParameterInfo
            Catch ex As Exception
                ' Failures are written to the log instead of being raised to the geoprocessing
                ' framework.
                ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            Finally
                ' Runs in Finally, so it happens after both success and failure.
                GC.Collect()                'Force a garbage collection to ensure the ArcGIS object is released.
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns InternalValidate's messages after UpdateMessages has seen them. When updateValues is
    ''' set, UpdateParameters first makes paramvalues the new m_parameters, so validation compares
    ''' the values against themselves as the parameter list.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        '***** Validates parameters *****
        Try
            If m_parameters Is Nothing Then
                ' The first call reads ParameterInfo, which also creates m_gpUtilities and sets
                ' the index fields.
                m_parameters = ParameterInfo
            End If
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Get the Validated messages
            Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
            Validate = pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2, so the caller still gets a
            ' message collection.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    ''' <summary>
    ''' Runs in four stages: validate inputs, fill them from configuration where needed, describe
    ''' and resolve the layers, and generate the schema and add the outputs. Every error goes into
    ''' message with code 2, and the method returns without raising.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            ' Ensure that the inputs are valid. This code is crucial because some error conditions are bypassed
            ' and the ITool inputs are validated the ClassFactory (which performs additional error checking).
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bStopExecute As Boolean
            ' This flag only decides whether validation runs again after the fill-in below.
            If (pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bStopExecute = True
            End If

            'get ArcHydroTools.xml document in the current map
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                'ArcHydroTools.xml does not exist in this map
                'Initialize ArcHydroTools config document and get catchment layer
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'ArcHydroTools.xml document exists, get ArcHydro group layer
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '-------------------------------------------------------------------------------
            'COM object may not be created appropriately for some toolbox, 
            '   need to assign a value
            '-------------------------------------------------------------------------------
            Dim tmpApLayer As ApLayer
            Dim tmpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim tmpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim sInputStatus As String = Nothing

            'Enable setting non-required input and output if it is not defined in toolbox
            'Configure input non-required features
            If pMessages.GetMessage(0).IsError Then
                tmpParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(tmpParam)
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaPoly", sInputStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                tmpValue = ApConfigGP.GPValueFromApLayer(sInputStatus, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tmpValue, tmpParam)
                ' Forces a second validation so the filled value is checked.
                bStopExecute = True
            End If
            If pMessages.GetMessage(1).IsError Then
                tmpParam = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(tmpParam)
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SchemaJunction", sInputStatus, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                tmpValue = ApConfigGP.GPValueFromApLayer(sInputStatus, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tmpValue, tmpParam)
                bStopExecute = True
            End If
            If bStopExecute Then
                ' Replaces pMessages, so the checks below see the filled values and not the first
                ' result.
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so that only errors still present after the fill-in stop the run. For example,
            ' an empty junction input that the configuration fills with a valid layer leaves
            ' message 1 clean, and execution goes on.
            bStopExecute = False
            If (pMessages.GetMessage(0).IsError) Then
                message.AddError(2, "in_SchemaPoly_features not defined properly.")
                bStopExecute = True
            End If
            If (pMessages.GetMessage(1).IsError) Then
                message.AddError(2, "in_SchemaJunction_features not defined properly.")
                bStopExecute = True
            End If

            ' Returns with the error messages added above and creates nothing.
            If bStopExecute Then
                Return
            End If

            '-------------------------------------------------------------------------------
            'Prepare input for schema generation
            '-------------------------------------------------------------------------------
            'Unpack in_SchemaPoly_features
            Dim SchemaPolyParam As IGPParameter = paramvalues.Element(m_SchemaPolyIndex)
            ' Values are unpacked through the index fields set by ParameterInfo.
            Dim SchemaPolyValue As IGPValue = m_gpUtilities.UnpackGPValue(SchemaPolyParam)

            'Unpack in_SchemaJunction_features
            Dim SchemaJunctionParam As IGPParameter = paramvalues.Element(m_SchemaJunctionIndex)
            Dim SchemaJunctionValue As IGPValue = m_gpUtilities.UnpackGPValue(SchemaJunctionParam)

            'Unpack out_SchemaLink_features
            Dim SchemaLinkParam As IGPParameter = paramvalues.Element(m_SchemaLinkIndex)
            Dim SchemaLinkValue As IGPValue = m_gpUtilities.UnpackGPValue(SchemaLinkParam)

            'Unpack out_SchemaNode_features
            Dim SchemaNodeParam As IGPParameter = paramvalues.Element(m_SchemaNodeIndex)
            Dim SchemaNodeValue As IGPValue = m_gpUtilities.UnpackGPValue(SchemaNodeParam)

            Dim pSchemaSpatialRef As ISpatialReference
            'store spatial reference the junction feature class
            pSchemaSpatialRef = CType(SchemaJunctionValue, IDEGeoDataset).SpatialReference

            ' Maps each layer's tag name to its GP value, while SchemaLayers describes the fields
            ' each layer must have or create.
            Dim aSchemaParamsHashtable As Hashtable = New Hashtable
            'pass in the layer object of SchemaLink feature class.
            Dim SchemaLayers As ApLayers = New ApLayers

            Dim pApLayer As ApLayer
            ' An empty poly value leaves the SchemaPoly layer out of both collections, which keeps
            ' the optional input optional.
            If Not SchemaPolyValue.IsEmpty Then
                'Create ap layer for SchemaPoly
                pApLayer = SchemaLayers.Create("SchemaPoly", True)
                'Create and add fields to SchemaPolyapLayer
                With pApLayer.Fields
                    Dim pField As ApField
                    ' ApMustExist marks fields the input feature class must already contain.
                    pField = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                    .Add(pField, pField.TagName)
                    pField = .Create("JUNCTIONID", ApField.ApFieldMustExist.ApMustExist)
                    .Add(pField, pField.TagName)
                End With
                'add SchemaPoly layer to hash table
                SchemaLayers.Add(pApLayer, pApLayer.TagName)
                aSchemaParamsHashtable.Add(pApLayer.TagName, SchemaPolyValue)
            End If
            'Create ap layer for SchemaJunction
            pApLayer = SchemaLayers.Create("SchemaJunction", True)
            'Create and add fields to SchemaJunctionapLayer
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pField, pField.TagName)
                pField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pField, pField.TagName)
                ' SCHEMAROLE is ApOptional, so a junction class without it is still accepted.
                pField = .Create("SCHEMAROLE", ApField.ApFieldMustExist.ApOptional)
                .Add(pField, pField.TagName)
            End With
            'add SchemaJunction layer to hash table
            SchemaLayers.Add(pApLayer, pApLayer.TagName)
            aSchemaParamsHashtable.Add(pApLayer.TagName, SchemaJunctionValue)

            'Create ap layer for SchemaLink
            pApLayer = SchemaLayers.Create("SchemaLink", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApCreateNew)
            'Create and add fields to SchemaLinkapLayer
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
                pField = .Create("FROMNODEID", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
                pField = .Create("TONODEID", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
                pField = .Create("LINKTYPE", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
            End With
            'add SchemaLink layer to hash table
            SchemaLayers.Add(pApLayer, pApLayer.TagName)

            aSchemaParamsHashtable.Add(pApLayer.TagName, SchemaLinkValue)
            'Create ap layer for SchemaNode
            pApLayer = SchemaLayers.Create("SchemaNode", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApCreateNew)
            'Create and add fields to SchemaNodeapLayer
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
                pField = .Create("FEATUREID", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
                pField = .Create("SRCTYPE", ApField.ApFieldMustExist.ApMustCreate)
                .Add(pField, pField.TagName)
            End With
            'add SchemaNode layer to hash table
            SchemaLayers.Add(pApLayer, pApLayer.TagName)
            aSchemaParamsHashtable.Add(pApLayer.TagName, SchemaNodeValue)

            Dim pApLayers As ApLayers
            Dim sStatus As String
            ' Resolves the described layers from the GP values, using the junction's spatial
            ' reference. It returns the layers that GenerateNodeLinkSchema and the map step use.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, SchemaLayers, aSchemaParamsHashtable, sStatus, pSchemaSpatialRef, "", False)

            ' In VB string comparison a Nothing status equals "", so only a real message stops the
            ' run here.
            If sStatus <> "" Then
                message.AddError(2, sStatus)
                Exit Sub
            End If

            'Generate schema
            ArcHydroOp.GenerateNodeLinkSchema(pApLayers, 0, trackcancel, message, sStatus)

            If sStatus <> "" Then
                message.AddError(2, sStatus)
                Exit Sub
            End If

            ' When either the utilities or the geoprocessor refuse map output, the run ends here,
            ' and the outputs keep their unpacked values.
            If (Not m_gpUtilities.CanAddToMap) OrElse (Not m_geoProcessor.AddOutputsToMap) Then
                Return
            End If

            'Add SchemaLink layer to Arc Map
            tmpApLayer = (pApLayers.GetApLayerByTagName("SchemaLink"))
            ' The output parameter is rebuilt as a feature layer value pointing at the created
            ' feature class, then packed back and added to the map under the layer name.
            SchemaLinkValue = m_gpUtilities.CreateParameterValue(tmpApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(SchemaLinkValue, SchemaLinkParam)
            m_gpUtilities.AddToMap(SchemaLinkValue, tmpApLayer.Name, False, Nothing)
            SchemaLinkParam.Value.SetAsText(tmpApLayer.FullDataPathFC)
            ' Symbology is applied after AddToMap, once the layer is in the map.
            ApConfigGP.ApplySymbology(m_apProgMgr, tmpApLayer)

            'Add SchemaNode layer to Arc Map
            tmpApLayer = (pApLayers.GetApLayerByTagName("SchemaNode"))
            SchemaNodeValue = m_gpUtilities.CreateParameterValue(tmpApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(SchemaNodeValue, SchemaNodeParam)
            m_gpUtilities.AddToMap(SchemaNodeValue, tmpApLayer.Name, False, Nothing)
            SchemaNodeParam.Value.SetAsText(tmpApLayer.FullDataPathFC)
            ApConfigGP.ApplySymbology(m_apProgMgr, tmpApLayer)

        Catch ex As Exception
            ' Any exception is reported with its full text as a code 2 error, not rethrown.
            message.AddError(2, ex.ToString)
        End Try


    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim aoFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up the name object by the same tool name that Name returns.
            Return CType(aoFactory.GetFunctionName("NodeLinkSchemaGeneration"), IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Nothing here means the tool supplies no custom renderer for any parameter.
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' CInt raises an overflow if the Long value does not fit an Integer.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        ' The tool reports itself as licensed without checking anything.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Define the dialog name to show argument dialog for the function when not embedded in ModelBuilder.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing 'This function is shown in the toolbox but its dialog is shown as an embedded dialog in ModelBuilder
        End Get
    End Property

#Region "IGPFunction2 Members"

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function

    ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
    End Function

    ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the message collection to IGPMessage and reads IsError, discarding the result. Any
    ''' exception is logged rather than raised, so Validate still returns its messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Makes paramvalues the current parameter list. When the junction input has a value, it copies
    ''' output properties from it to the link and node outputs through UpdateOutputProperties and
    ''' packs each back into its parameter. An empty junction leaves both outputs unchanged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'store parameterinfo
            m_parameters = paramvalues

            Dim tmpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            'Get the value of geodatabase
            tmpParameter = paramvalues.Element(m_SchemaJunctionIndex)
            ' The junction value is the source of the output properties.
            Dim tmpSchemaJunctionValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(tmpParameter)
            If Not tmpSchemaJunctionValue.IsEmpty Then
                Dim tmpSchemaLinkValue As ESRI.ArcGIS.Geodatabase.IGPValue
                tmpParameter = paramvalues.Element(m_SchemaLinkIndex)
                tmpSchemaLinkValue = m_gpUtilities.UnpackGPValue(tmpParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, tmpSchemaJunctionValue, tmpSchemaLinkValue)
                ' Packing writes the changed value back, since the unpacked value is what was
                ' modified.
                m_gpUtilities.PackGPValue(tmpSchemaLinkValue, tmpParameter)

                Dim tmpSchemaNodeValue As ESRI.ArcGIS.Geodatabase.IGPValue
                tmpParameter = paramvalues.Element(m_SchemaNodeIndex)
                tmpSchemaNodeValue = m_gpUtilities.UnpackGPValue(tmpParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, tmpSchemaJunctionValue, tmpSchemaNodeValue)
                m_gpUtilities.PackGPValue(tmpSchemaNodeValue, tmpParameter)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try


    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    End Function

#End Region
End Class
