' Wraps the Arc Hydro operation ArcHydroOp.AddLinearStructureToPreferentialLink as an ArcGIS
' geoprocessing tool. It reads three input feature classes (HydroEdge, SinkPoint, Catchment) and
' produces two outputs (PreferentialNode, PreferentialLink). ParameterInfo builds the five
' parameters from the Arc Hydro configuration and records each one's position in the index fields.
' Validate, UpdateParameters and Execute then rely on those indices, so ParameterInfo must have
' run first. Execute pairs every parameter value with an ApLayer describing its required fields,
' resolves them through ApConfigGP, runs the operation, and can add both outputs to the map with
' configured symbology.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp

''' <summary>
''' Geoprocessing function object; the framework calls ParameterInfo and Validate before Execute,
''' and all three share the fields below.
''' </summary>
Public Class AHAddLinearStructureToPreferentialLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Created with the instance; Execute reads only its AddOutputsToMap flag to decide whether the
    ''' outputs are added to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter schema returned by ParameterInfo; UpdateParameters replaces it with
    ''' the current values, and InternalValidate in Execute compares against whichever is stored.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Returned by MetadataFile; the name must match the metadata file shipped with the toolbox.
    ''' </summary>
    Private m_metaDataFile As String = "AddLinearStructureHydroEdgestoPreferentialLink_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext, which is declared Integer, so the value must stay within
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080101

    Private m_ahdName As String 'ArcHydroTools.xml - the names of xml files containing ArcHydro config information
    Private m_ahProjName As String 'name of the project in the Project panel
    Private m_apProgMgr As ApProgworkMgr 'program xml manager from ArcHydroTools.xml

    ''' <summary>
    ''' Set only when a new ApProgworkMgr loads the default XML; otherwise it keeps whatever value
    ''' it had when GetProgMgrInMap is called with it.
    ''' </summary>
    Private m_configNodeName As String 'name of the config node under progman. It can be "ArcGISProject${project guid}", if a project file is loaded from an ArcGIS project file
    '                                    or "Document${document root folder}", if data is loaded from opened ArcMap document
    Private m_sinkPointIndex As Integer
    ''' <summary>
    ''' These indices stay 0 until ParameterInfo assigns 0 to 4; Execute and UpdateParameters read
    ''' paramvalues by them rather than by fixed positions.
    ''' </summary>
    Private m_hydroEdgeIndex As Integer 'layer index
    Private m_catchmentIndex As Integer 'layer index
    Private m_linkIndex As Integer 'layer index
    Private m_nodeIndex As Integer 'layer index

    ''' <summary>
    ''' Nothing makes the framework use its default tool dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Add Linear Structure HydroEdges to Preferential Link"
        End Get
    End Property

    ''' <summary>
    ''' Runs the tool: loads the configuration, unpacks the five parameter values, describes each
    ''' layer's required fields, resolves the layers, runs the operation and optionally adds the
    ''' outputs to the map. Failures are reported as severity-2 errors in message rather than
    ''' thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Doubles as an error channel. Each helper that receives it leaves it empty on success or
        ' sets it to a message, and a non-empty value stops Execute.
        Dim outFCName As String

        Dim pSptRef As ISpatialReference = Nothing
        Try
            ' The returned severity is not used to stop execution; only the helper and operation
            ' results below can end it early.
            Dim retVal As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim severity As Integer = retVal.MaxSeverity

            ' Same configuration lookup as in ParameterInfo. An existing manager for the map
            ' supplies the project name; otherwise the default ArcHydroTools.xml under the
            ' application path is loaded and its config node name kept.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml" 'default configuration file definition
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            'get the parameter values

            Dim sinkPointGPPara As IGPParameter = paramvalues.Element(m_sinkPointIndex)
            ' The values are read by the indices assigned in ParameterInfo. SinkPoint sits at
            ' position 1 even though it is described first below.
            Dim sinkPointGPVal As IGPValue = m_gpUtilities.UnpackGPValue(sinkPointGPPara)
            Dim hydroEdgeGPPara As IGPParameter = paramvalues.Element(m_hydroEdgeIndex)
            Dim hydroEdgeGPVal As IGPValue = m_gpUtilities.UnpackGPValue(hydroEdgeGPPara)
            Dim catchmentGPPara As IGPParameter = paramvalues.Element(m_catchmentIndex)
            Dim catchmentGPVal As IGPValue = m_gpUtilities.UnpackGPValue(catchmentGPPara)
            Dim linkGPPara As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim linkGPVal As IGPValue = m_gpUtilities.UnpackGPValue(linkGPPara)
            Dim nodeGPPara As IGPParameter = paramvalues.Element(m_nodeIndex)
            Dim nodeGPVal As IGPValue = m_gpUtilities.UnpackGPValue(nodeGPPara)

            ' The HydroEdge input's spatial reference is passed to the layer resolution step; the
            ' Finally block releases it as a COM object.
            pSptRef = CType(hydroEdgeGPVal, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference
            ' Maps each layer TagName to its GP value. Hashtable.Add throws on a duplicate key, so
            ' every TagName added below must be distinct.
            Dim inputList As Hashtable = New Hashtable


            ' Each block below creates an ApLayer by TagName, registers the fields it must have,
            ' adds it to apLayers under its TagName and records the matching GP value in
            ' inputList.
            Dim apLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer

            'create apLayer instances
            pApLayer = apLayers.Create("SinkPoint", True) 'dataset TagName="SinkPoint"
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField
            ' Input layers require their fields with ApFieldMustExistInput, Catchment's HYDROID
            ' uses ApFieldMustExistOutput, and the two output layers use ApFieldMustExistAll.
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistInput) 'field IsID="true" TagName="HYDROID"
            pApFields.Add(pApField, pApField.TagName)
            apLayers.Add(pApLayer, pApLayer.TagName)
            inputList.Add(pApLayer.TagName, sinkPointGPVal)

            pApLayer = apLayers.Create("HydroEdge", True) 'dataset TagName="HydroEdge" 
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistInput) 'field IsMergeBy="always" IsMergeField="true" TagName="DRAINID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISPREFERRED", ApField.ApFieldMustExist.ApFieldMustExistInput) 'field IsOutput="true" TagName="ISPREFERRED"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.ApFieldMustExistInput) 'Field IsOutput="true" TagName="FTYPE"
            pApFields.Add(pApField, pApField.TagName)
            'create an apLayer instance from disk - default implementation
            apLayers.Add(pApLayer, pApLayer.TagName)
            inputList.Add(pApLayer.TagName, hydroEdgeGPVal)

            pApLayer = apLayers.Create("Catchment", True) 'dataset TagName="Catchment"
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistOutput) ' IsID="true" TagName="HYDROID"
            pApFields.Add(pApField, pApField.TagName)
            apLayers.Add(pApLayer, pApLayer.TagName)
            inputList.Add(pApLayer.TagName, catchmentGPVal)

            ' The outputs are created as OutputLayer with ApCreateLayerFromNone rather than opened
            ' from existing data like the inputs.
            pApLayer = apLayers.Create("PreferentialNode", False, ApLayer.ApLayerType.OutputLayer, ApLayer.ApLayerCreation.ApCreateLayerFromNone) 'dataset TagName="PreferentialNode" 
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAll) '  field IsID="true" TagName="HYDROID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SINKID", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="SINKID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="DRAINID"
            pApFields.Add(pApField, pApField.TagName)
            'create an apLayer instance from none - default implementation
            'add the apLayer into apLayers
            apLayers.Add(pApLayer, pApLayer.TagName)
            ' The node parameter value is paired with the PreferentialNode description even though
            ' the parameter is an output.
            inputList.Add(pApLayer.TagName, nodeGPVal)

            pApLayer = apLayers.Create("PreferentialLink", False, ApLayer.ApLayerType.OutputLayer, ApLayer.ApLayerCreation.ApCreateLayerFromNone)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="HYDROID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FNID", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="FNID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TNID", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="TNID"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID1", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="FEATUREID1"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID2", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="FEATUREID2"
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.ApFieldMustExistAll) 'Field TagName="ISFLIPPED"
            pApFields.Add(pApField, pApField.TagName)
            'create an apLayer instance from none - default implementation
            'add the apLayer into apLayers
            apLayers.Add(pApLayer, pApLayer.TagName)
            inputList.Add(pApLayer.TagName, linkGPVal)

            'update projections of in_features
            Dim outs As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, inputList, outFCName, pSptRef, "", False)
            ' An uninitialised VB String is Nothing, and Nothing <> "" is False in VB, so the tool
            ' continues if the helper never assigns outFCName.
            If outFCName <> "" Then
                message.AddError(2, outFCName)
                Return
            End If


            ' The operation works on the resolved layer set outs. It reports failure through
            ' outFCName, which is checked again just below.
            ArcHydroOp.AddLinearStructureToPreferentialLink(outs, ApConfigBasic.ProgDebugLevel, trackcancel, message, outFCName, False, False)
            If outFCName <> "" Then
                message.AddError(2, outFCName)
                Return
            End If


#Region "Check to see if output polygon will be created or added as layer"
            ' Outputs are added only when both the utilities and the geoprocessor allow adding to
            ' the map; otherwise the parameters keep their original values.
            If m_gpUtilities.CanAddToMap = True AndAlso m_geoProcessor.AddOutputsToMap = True Then
                pApLayer = outs.GetApLayerByTagName("PreferentialNode")
                ' A new output value is built from the resolved layer's full data path and packed
                ' into the original parameter, so the tool result points at the data actually
                ' written.
                nodeGPVal = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(nodeGPVal, nodeGPPara) ' change the output parameter to nodeGPVal
                ' AddToMap is called before ApplySymbology, so the symbology step runs after the
                ' layer has been added.
                m_gpUtilities.AddToMap(nodeGPVal, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                ' Also sets the parameter text to the same full path, keeping the displayed value
                ' in step with the packed value.
                nodeGPPara.Value.SetAsText(pApLayer.FullDataPathFC)

                pApLayer = outs.GetApLayerByTagName("PreferentialLink")
                linkGPVal = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(linkGPVal, linkGPPara) ' change the output parameter to linkGPVal
                m_gpUtilities.AddToMap(linkGPVal, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                linkGPPara.Value.SetAsText(pApLayer.FullDataPathFC)
            End If
#End Region


        Catch ex As Exception
            ' Any exception is logged and turned into a severity-2 error carrying the full
            ' exception text, so Execute itself never throws.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on success, early Return and exception alike; the guard covers failures before
            ' the spatial reference was read.
            If Not pSptRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSptRef)
                pSptRef = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks the function name up through the toolbox factory; the string must match the one
    ''' returned by Name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pGPFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return pGPFunctionFactory.GetFunctionName("AddLinearStructureHydroEdgesToPreferentialLink")
        End Get
    End Property

    ''' <summary>
    ''' Nothing leaves renderers to the framework default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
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

    ''' <summary>
    ''' Always reports the tool as licensed; no license check is done here.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "AddLinearStructureHydroEdgesToPreferentialLink"
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's five parameters in order and stores each position in its index field. On
    ''' exception it logs and returns Nothing, because the Get ends without a Return.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created lazily here, so Validate and Execute depend on ParameterInfo having run
                ' before they use m_gpUtilities.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                '*** for Arc Hydro Tools 
                'check if progMgr has been loaded for the current map
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a manager for the current map, the default configuration file is loaded
                ' and its config node name becomes m_configNodeName; m_ahProjName is set only in
                ' the other branch.
                If m_apProgMgr Is Nothing Then
                    'create an instance of ProgWorkMgr
                    m_apProgMgr = New ApProgworkMgr
                    'define input xml file
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml" 'default configuration file definition
                    'load the xml file to progrmgr and get the config node name
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParameterEdit As IGPParameterEdit3
                Dim pDerivedParameterEdit As IGPParameterEdit3
                Dim catalogPath As String

                ' Parameter order here fixes the positions the index fields record: 0 HydroEdge, 1
                ' SinkPoint, 2 Catchment, 3 PreferentialNode, 4 PreferentialLink.
                Dim gpParameters As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim currentApLayer As ApLayer


                '0 input HydroEdge 
                pParameterEdit = New GPParameter
                pDerivedParameterEdit = New GPParameter
                ' Each layer is looked up in the configuration by TagName under the current node
                ' and project, then turned into a GP parameter with a fixed parameter name.
                currentApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", catalogPath, True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                'create a gp parameter from Ap layer - default implementation
                pParameterEdit = ApConfigGP.GetGPParameterFromApLayer("", currentApLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                gpParameters.Add(pParameterEdit)
                ' Each index is assigned right after its parameter is added, so it equals that
                ' parameter's position in gpParameters.
                m_hydroEdgeIndex = 0

                '1 input SinkPoint 
                currentApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", catalogPath, True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                'create a gp parameter from Ap layer - default implementation
                pParameterEdit = ApConfigGP.GetGPParameterFromApLayer("", currentApLayer, "in_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                gpParameters.Add(pParameterEdit)
                m_sinkPointIndex = 1

                '2 input catchment 
                currentApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", catalogPath, True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                'create a gp parameter from Ap layer - default implementation
                pParameterEdit = ApConfigGP.GetGPParameterFromApLayer("", currentApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                gpParameters.Add(pParameterEdit)
                m_catchmentIndex = 2

                '3 output from given base name using input layer itself fully qualified
                currentApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialNode", catalogPath, True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                'create a gp parameter from output at base path - default implementation
                pDerivedParameterEdit = ApConfigGP.GetGPParameterFromApLayer(catalogPath, currentApLayer, "out_preferentialnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                ' Unlike the inputs, which pass an empty string, the output parameters receive
                ' catalogPath as their base path.
                gpParameters.Add(pDerivedParameterEdit)
                m_nodeIndex = 3

                '4 output from given base name using input layer itself fully qualified
                currentApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", catalogPath, True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                'create a gp parameter from output at base path - default implementation
                pDerivedParameterEdit = ApConfigGP.GetGPParameterFromApLayer(catalogPath, currentApLayer, "out_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                gpParameters.Add(pDerivedParameterEdit)
                m_linkIndex = 4

                ' The returned array becomes m_parameters when Validate finds it Nothing.
                Return gpParameters

            Catch ex As Exception
                ' Errors are only logged; the caller receives Nothing instead of a parameter
                ' array.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a full collection and waits for pending finalizers each time the property
                ' is read, whether building succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Sequence: ensure the schema exists, update dependent parameters when asked, run the
    ''' framework's internal validation, then pass its messages to UpdateMessages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' On the first call this builds the parameters, which also creates m_gpUtilities and
            ' sets the index fields used further down.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo
            End If
            ' UpdateParameters replaces m_parameters with paramvalues, so InternalValidate below
            ' then compares the values against themselves.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim retVal As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, retVal)
            Return retVal
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' On failure a fresh message set with one severity-2 error is returned instead of the
            ' internal validation results.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' For each of the two outputs that already has a value, applies the PreferentialNode or
    ''' PreferentialLink field list together with its configured layer to the parameter. Empty
    ''' outputs are left untouched, and errors are only logged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            ' This overwrites the schema stored from ParameterInfo with the current values.
            m_parameters = paramvalues

            Dim apLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pConfigApLayer As ApLayer
            Dim outPosFCGPPara As IGPParameter
            Dim outPosFCGPVal As IGPValue
            Dim outFlippedFCGPPara As IGPParameter
            Dim outFlippedFCGPVal As IGPValue

            Dim pApFields As ApFields
            Dim pApField As ApField
            ' Repeats the PreferentialNode field list from Execute; both copies must change
            ' together to stay consistent.
            pApLayer = apLayers.Create("PreferentialNode", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SINKID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)

            ' m_nodeIndex must already be set by ParameterInfo; before that it is 0 and would read
            ' the HydroEdge parameter.
            outPosFCGPPara = paramvalues.Element(m_nodeIndex)
            outPosFCGPVal = m_gpUtilities.UnpackGPValue(outPosFCGPPara)
            ' The configuration lookup is keyed by the same TagName, so the parameter's fields
            ' come from the configured layer matching this description.
            If outPosFCGPVal.IsEmpty = False Then
                pConfigApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)

                Call ApConfigGP.UpdateGPParameterWithFields(outPosFCGPPara, pApLayer, pConfigApLayer)
            End If

            pApLayer = apLayers.Create("PreferentialLink", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FNID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TNID", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID1", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID2", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISFLIPPED", ApField.ApFieldMustExist.ApFieldMustExistAll)
            pApFields.Add(pApField, pApField.TagName)

            ' Reads the PreferentialLink parameter at index 4, using the same pattern as the node
            ' output above.
            outFlippedFCGPPara = paramvalues.Element(m_linkIndex)

            outFlippedFCGPVal = m_gpUtilities.UnpackGPValue(outFlippedFCGPPara)

            ' An empty link output skips the configuration lookup, so its parameter keeps the
            ' fields it already had.
            If outFlippedFCGPVal.IsEmpty = False Then

                pConfigApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.UndefinedLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                Call ApConfigGP.UpdateGPParameterWithFields(outFlippedFCGPPara, pApLayer, pConfigApLayer)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Called from Validate with the InternalValidate results.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Only reads IsError and adds nothing, so the messages reach the framework unchanged;
            ' an exception is only logged.
            Dim bError As Boolean = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

End Class
