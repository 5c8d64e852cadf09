' Registers a geoprocessing tool that takes a DEM, group junction and group basin features and
' sink polygons, and produces group sink polygons and a group flow direction raster by passing
' them to ArcHydroOp.GroupTerrainProcessing2. ParameterInfo loads the ArcHydroTools.xml
' configuration, from the open map when one is found and otherwise from the application path. It
' then builds six parameters and records each one's position in the index fields. Validate,
' UpdateParameters and Execute rely on those indexes and on the GP utilities object that
' ParameterInfo creates, so ParameterInfo must run first on an instance. Execute describes every
' layer with its required fields, resolves them through the configuration, runs the operation and
' can add both outputs to the map.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Public Class AHGroupTerrainProcessing
    Implements IGPFunction2

    ''' <summary>
    ''' Used only in Execute, where its AddOutputsToMap setting decides whether outputs are added to
    ''' the map.
    ''' </summary>
    Dim m_geoProcessor As GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass 'predefine geoprocessor
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate, UpdateParameters and Execute use it without a
    ''' Nothing check, so ParameterInfo must have run first.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo when it is Nothing. UpdateParameters replaces it with
    ''' whatever values array it receives.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_metaDataFile As String = "GroupTerrainProcessing_archydro.xml"
    Dim m_helpContextID As Long = 60080305

    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap on each lookup. It is assigned only from LoadXml, when no manager
    ''' is found in the map.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' The index fields default to 0 until ParameterInfo assigns them. The order is 0 DEM, 1 group
    ''' junction, 2 group basin, 3 sink poly, 4 group sink poly output, 5 group flow direction
    ''' output.
    ''' </summary>
    Dim m_demIndex As Integer
    Dim m_flowdirIndex As Integer
    Dim m_groupBasinIndex As Integer
    Dim m_groupJunctionIndex As Integer
    Dim m_sinkPolyIndex As Integer
    Dim m_groupSinkPolyIndex As Integer
    Dim m_groupDEMIndex As Integer
    Dim m_groupFdrIndex As Integer
    Dim m_innerwallHeigthIndex As Integer

#Region "IGPFunction2 Interface Member"
    ''' <summary>
    ''' Name of the function tool
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "GroupTerrainProcessing"
        End Get
    End Property

    ''' <summary>
    ''' Display name 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Group Terrain Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' The factory resolves the tool name through Me.Name, which is
            ' "GroupTerrainProcessing".
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        ' Returns Nothing for every parameter, so no custom renderer is supplied.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID 'implemented without a UI
        Get
            ' Returns Nothing, so no custom dialog class is named.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                If (m_gpUtilities Is Nothing) Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                Dim pGPParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                ' Looks for a configuration manager already attached to the current map before
                ' falling back to loading the XML file.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    ' LoadXml returns the configuration node name, which the later GetApLayer
                    ' calls use to find layer definitions.
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' The project name is taken from the map only on this branch. On the other
                    ' branch m_ahProjName keeps any earlier value.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pGPParam As IGPParameterEdit3
                Dim pGPParam2 As IGPParameterEdit3
                Dim pGPParam4 As IGPParameterEdit3

                Dim apLayerTest As ApLayer
                Dim tagName As String


                'Inputs:
                'DEM, GroupJunction, GroupBasins, SinkPoly

                'In Dem
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", tagName)

                ' Input parameters are built with an empty tag name. The outputs below pass the
                ' tagName variable that was also given to GetApLayer.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayerTest, "in_dem_raster")
                pGPParams.Add(pGPParam)
                ' Each index must match the order of the Add calls. Here the DEM is the first
                ' element, position 0.
                m_demIndex = 0

                'In GroupJunction
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupJunction", tagName)

                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayerTest, "in_groupjunction_features")
                pGPParams.Add(pGPParam)
                m_groupJunctionIndex = 1

                'In GroupBasins
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", tagName)

                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayerTest, "in_groupbasin_features")
                pGPParams.Add(pGPParam)
                m_groupBasinIndex = 2


                'SinkPoly
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", tagName)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayerTest, "in_sinkpoly_features")
                pGPParams.Add(pGPParam)
                m_sinkPolyIndex = 3


                'Outputs:
                'GroupSinkPoly, GroupFlowDirGrid

                'group SinkPoly
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupSinkPoly", tagName)

                ' Marked as an output, so the framework treats the value as a dataset to be
                ' created rather than read.
                pGPParam2 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayerTest, "out_groupsinkpoly_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pGPParams.Add(pGPParam2)
                m_groupSinkPolyIndex = 4

                'Group FlowDirGrid 
                apLayerTest = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupFlowDirGrid", tagName)

                pGPParam4 = ApConfigGP.GetGPParameterFromApLayer(tagName, apLayerTest, "out_groupfdr_raster", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pGPParams.Add(pGPParam4)
                ' The last parameter added, so the array holds six elements at indexes 0 to 5.
                m_groupFdrIndex = 5

                ' Assigning to the property name sets its return value. If an exception occurs
                ' before this line, the property returns Nothing after logging.
                ParameterInfo = pGPParams

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces a collection and waits for finalizers, so wrappers for the COM objects
                ' created above are finalized before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        ' The parameter validation is independent of current map or local variable, so we call Internal validate
        Try
            If (m_parameters Is Nothing) Then
                ' Fills the parameter definitions on first use. This call also creates
                ' m_gpUtilities, which is needed just below.
                m_parameters = Me.ParameterInfo
            End If

            ' Updating runs before InternalValidate, so validation sees the output properties
            ' derived from the DEM.
            If (updateValues = True) Then UpdateParameters(paramvalues, envMgr)

            ' InternalValidate checks the supplied values against m_parameters and returns the
            ' message set that Validate passes on.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, gpMessages)

            Validate = gpMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any failure becomes a single error with code 2 carrying the exception text, the same
            ' code Execute uses.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, _
                       ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters 'implements UpdateParameters (update environment) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues


            Dim apLayerTest As ApLayer
            Dim apLayerConfig As ApLayer
            Dim apLayers As New ApLayers


            'create apLayer
            apLayerTest = apLayers.Create("GroupSinkPoly", False)
            ' This descriptor mirrors the GroupSinkPoly layer built in Execute, with HYDROID and
            ' FEATUREID fields.
            Dim apFields As ApFields = apLayerTest.Fields
            Dim tmpApFld As ApField

            tmpApFld = apFields.Create("HYDROID", ApField.ApFieldMustExist.apFldTrue)
            apFields.Add(tmpApFld, tmpApFld.TagName)

            tmpApFld = apFields.Create("FEATUREID", ApField.ApFieldMustExist.apFldTrue)
            apFields.Add(tmpApFld, tmpApFld.TagName)
            apLayers.Add(apLayerTest, apLayerTest.TagName)

            Dim gpParameter As IGPParameter = CType(paramvalues.Element(m_groupSinkPolyIndex), IGPParameter)
            Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
            ' Field settings from the configured GroupSinkPoly layer are applied only when the
            ' user has entered an output path.
            If (Not gpVal.IsEmpty) Then
                apLayerConfig = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayerTest.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(gpParameter, apLayerTest, apLayerConfig)
            End If


            ' The DEM value is the source from which output properties are copied below.
            Dim gpParameter_Dem As IGPParameter = CType(paramvalues.Element(m_demIndex), IGPParameter)
            Dim gpVal_Dem As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_Dem)

            gpParameter = CType(paramvalues.Element(m_groupDEMIndex), IGPParameter)
            gpVal = m_gpUtilities.UnpackGPValue(gpParameter)
            If (m_groupDEMIndex <> m_demIndex AndAlso Not gpVal.IsEmpty) Then
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpVal_Dem, gpVal)
                Call m_gpUtilities.PackGPValue(gpVal, gpParameter)
            End If

            gpParameter = CType(paramvalues.Element(m_groupFdrIndex), IGPParameter)
            gpVal = m_gpUtilities.UnpackGPValue(gpParameter)
            ' When a flow direction output is set, its properties are taken from the DEM through
            ' the environment manager. The value is then packed back so the parameter shows the
            ' change.
            If (Not gpVal.IsEmpty) Then
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpVal_Dem, gpVal)
                Call m_gpUtilities.PackGPValue(gpVal, gpParameter)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, _
                              ByVal pEnvMgr As IGPEnvironmentManager, _
                              ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Leaves the messages produced by InternalValidate unchanged in every case.
            If Messages.IsError Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal paramvalues As IArray, _
                       ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, _
                       ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            'get config
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Repeats the configuration lookup from ParameterInfo, so Execute works against the
            ' manager and project name found at run time.
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim longVal As Long = ApConfigBasic.ProgDebugLevel

            'required
            'DEM, GroupJunction, GroupBasins, SinkPoly
            Dim gpParameter_Dem As IGPParameter = CType(paramvalues.Element(m_demIndex), IGPParameter)
            ' Each value is read through the index fields that ParameterInfo set, so a change to
            ' parameter order must be made in both places.
            Dim gpVal_Dem As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_Dem)

            Dim gpParameter_GroupBasins As IGPParameter = CType(paramvalues.Element(m_groupBasinIndex), IGPParameter)
            Dim gpVal_GroupBasins As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_GroupBasins)

            Dim gpParameter_GroupJunctions As IGPParameter = CType(paramvalues.Element(m_groupJunctionIndex), IGPParameter)
            Dim gpVal_GroupJunctions As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_GroupJunctions)

            Dim gpParameter_SinkPoly As IGPParameter = CType(paramvalues.Element(m_sinkPolyIndex), IGPParameter)
            Dim gpVal_SinkPoly As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_SinkPoly)

            'output GroupSinkPoly, GroupFlowDirGrid
            Dim gpParameter_GroupSinkPoly As IGPParameter = CType(paramvalues.Element(m_groupSinkPolyIndex), IGPParameter)
            Dim gpVal_GroupSinkPoly As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_GroupSinkPoly)

            Dim gpParameter_FlowDir As IGPParameter = CType(paramvalues.Element(m_groupFdrIndex), IGPParameter)
            Dim gpVal_FlowDir As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter_FlowDir)

            'layer tagnames
            'DEM
            'GroupBasins
            'GroupJunctions
            'SinkPoly
            'GroupSinkPoly
            Dim pApTagValue As Hashtable = New Hashtable

            ' Each layer follows the same steps: create a descriptor, add any required fields, add
            ' it under its tag name, and map that tag to the user's value in pApTagValue.
            Dim apLayers As New ApLayers

            Dim apLayer As ApLayer
            Dim apField As ApField

            'DEM
            apLayer = apLayers.Create("HydroDEM", True)
            apLayers.Add(apLayer, apLayer.TagName)
            ' Hashtable.Add throws if a key already exists. Each tag used here appears only once.
            pApTagValue.Add(apLayer.TagName, gpVal_Dem)

            'GroupBasin
            apLayer = apLayers.Create("GroupBasin", True)
            Dim apFields As ApFields = apLayer.Fields

            ' The group basin layer must supply an ISPITTED field. HYDROID and FTYPE are required
            ' on group junctions and HYDROID on sink polygons.
            apField = apFields.Create("ISPITTED", ApField.ApFieldMustExist.apFldRequire)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            pApTagValue.Add(apLayer.TagName, gpVal_GroupBasins)

            apLayer = apLayers.Create("GroupJunction", True)
            apFields = apLayer.Fields
            'required fields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.apFldRequire)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("FTYPE", ApField.ApFieldMustExist.apFldRequire)
            apFields.Add(apField, apField.TagName)

            apLayers.Add(apLayer, apLayer.TagName)
            pApTagValue.Add(apLayer.TagName, gpVal_GroupJunctions)

            apLayer = apLayers.Create("SinkPoly", True)

            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.apFldRequire)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            pApTagValue.Add(apLayer.TagName, gpVal_SinkPoly)

            'GroupSinkPoly
            apLayer = apLayers.Create("GroupSinkPoly", False, ApLayer.ApLayerType.apPolyFC, ApLayer.ApLayerCreation.apGPOutput)
            ' Declared as a polygon feature class created as tool output, unlike the inputs, which
            ' must already exist.
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.apFldTrue)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("FEATUREID", ApField.ApFieldMustExist.apFldTrue)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            pApTagValue.Add(apLayer.TagName, gpVal_GroupSinkPoly)


            'FlowDir Grid
            apLayer = apLayers.Create("GroupFlowDirGrid", False, ApLayer.ApLayerType.apGrid, ApLayer.ApLayerCreation.apRasterRequired)
            ' The flow direction output is declared as a raster grid, with no field list.
            apLayers.Add(apLayer, apLayer.TagName)
            pApTagValue.Add(apLayer.TagName, gpVal_FlowDir)

            ' The spatial reference comes from the group basins. If that value cannot be cast to
            ' IDEGeoDataset, the exception is logged and reported by the Catch block.
            Dim spatialRef As ISpatialReference = CType(gpVal_GroupBasins, IDEGeoDataset).SpatialReference
            Dim errMessage As String = ""
            Dim apApLayersOut As ApLayers

            ' Resolves every descriptor against the configuration and the supplied values. A
            ' non-empty errMessage signals failure, which is reported as an error, and the tool
            ' stops before any processing.
            apApLayersOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, pApTagValue, errMessage, spatialRef, "", False)
            If (errMessage <> "") Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            ' Runs the terrain processing on the resolved layers. Failure is reported through the
            ' same errMessage string, so it is checked again afterward.
            ArcHydroOp.GroupTerrainProcessing2(apApLayersOut, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMessage)
            If (errMessage <> "") Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            'Add output to ArcMap
            If (CBool(m_gpUtilities.CanAddToMap) = True) Then
                If (m_geoProcessor.AddOutputsToMap = True) Then
                    'GroupSinkPoly 
                    If (Not gpVal_GroupSinkPoly.IsEmpty) Then
                        apLayer = apApLayersOut.GetApLayerByTagName("GroupSinkPoly")
                        ' Builds a new feature layer value that points at the path actually
                        ' written, then packs it into the parameter so the tool reports that
                        ' location.
                        gpVal_GroupSinkPoly = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        Call m_gpUtilities.PackGPValue(gpVal_GroupSinkPoly, gpParameter_GroupSinkPoly)
                        Call m_gpUtilities.AddToMap(gpVal_GroupSinkPoly, apLayer.Name)

                        ApConfigGP.ApplySymbology(m_apProgMgr, apLayer)
                        gpParameter_GroupSinkPoly.Value.SetAsText(apLayer.FullDataPathFC)
                    End If

                    'Group Flow Grid
                    If (Not gpVal_FlowDir.IsEmpty) Then
                        apLayer = apApLayersOut.GetApLayerByTagName("GroupFlowDirGrid")
                        ' Uses the raster layer type with the layer's FullDataPathFC path, then
                        ' packs, adds and symbolizes the grid the same way as the sink polygons.
                        gpVal_FlowDir = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)

                        Call m_gpUtilities.PackGPValue(gpVal_FlowDir, gpParameter_FlowDir)
                        Call m_gpUtilities.AddToMap(gpVal_FlowDir, apLayer.Name)

                        ApConfigGP.ApplySymbology(m_apProgMgr, apLayer)
                        gpParameter_FlowDir.Value.SetAsText(apLayer.FullDataPathFC)
                    End If

                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' Unlike Validate, the full exception text, including the stack, is passed to the tool
            ' messages as well as the log.
            message.AddError(2, ex.ToString())
        End Try
    End Sub
#End Region

End Class
