' Runs a geoprocessing tool that connects HydroJunction points to HydroEdge lines by handing
' configured layers to ArcHydroOp.ConnectHydroJunctions, with drainage area, drainage boundary,
' boundary drainage line, DrainConn table and flow direction raster as further inputs.
' ParameterInfo builds nine parameters (seven inputs resolved from the Arc Hydro configuration,
' then two derived outputs) and records each one's position in the index fields. Validate,
' UpdateParameters and Execute read those index fields and the utilities object that ParameterInfo
' creates, so ParameterInfo has to have run on the same instance first. Execute checks the Spatial
' Analyst license and loads the configuration. It then describes each input as an ApLayer with
' required and optional fields, resolves those layers, reads the junction type table, runs the
' operation and re-adds the edited HydroEdge and HydroJunction layers to the map.
#Region "Imports"
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
#End Region
''' <summary>
''' The geoprocessing framework uses this IGPFunction2 implementation to read tool metadata, build
''' the dialog from ParameterInfo, validate entered values and finally call Execute.
''' </summary>
Public Class AHConnectHydroJunctions : Implements IGPFunction2
#Region "Class Member Variables"
    ''' <summary>
    ''' Used only in Execute, to read the AddOutputsToMap setting before re-adding the edited
    ''' layers.
    ''' </summary>
    Dim m_geoProcessor As Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute dereference it
    ''' without creating it themselves.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters overwrites it with
    ''' the values array it is given; Validate hands whatever it holds to InternalValidate.
    ''' </summary>
    Dim m_parameters As esriSystem.IArray
    Dim m_metaDataFile As String
    Dim m_helpContextID As Long
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager is attached to the map and
    ''' the file is loaded from the application path.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Map element name used to look up map-specific configuration; it is set only when a program
    ''' manager is found in the map and otherwise keeps its previous value.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Program manager that holds the loaded Arc Hydro configuration; ParameterInfo and Execute
    ''' both refresh it.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and, on the fallback path, replaced by the node name that LoadXml
    ''' returns.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' This index field and the nine that follow store positions in the parameter array, assigned
    ''' as ParameterInfo adds each parameter: inputs occupy 0 to 6 and the derived outputs 7 and 8.
    ''' Reordering the Add calls without updating these values would make every later Element lookup
    ''' read the wrong parameter.
    ''' </summary>
    Dim m_hydroJunctionIndex As Integer
    Dim m_hydroEdgeIndex As Integer
    Dim m_drainageLineIndex As Integer
    Dim m_drainageAreaIndex As Integer
    Dim m_flowDirIndex As Integer
    Dim m_drainageBoundaryIndex As Integer
    Dim m_boundaryDrainageLineIndex As Integer
    Dim m_drainConnIndex As Integer
    Dim m_outputEdgeIndex As Integer
    Dim m_outputJunctionIndex As Integer
#End Region
    ''' <summary>
    ''' Sets only the geoprocessor, metadata file name and help context; utilities and configuration
    ''' are loaded later in ParameterInfo and Execute.
    ''' </summary>
    Sub New()
        m_geoProcessor = New Geoprocessing.GeoProcessor()
        m_metaDataFile = "ConnectHydroJunctions_archydro.xml"
        m_helpContextID = 60080108
    End Sub

    ''' <summary>
    ''' FullName asks the function factory for this same string, so the two must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ConnectHydroJunctions"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Connect HydroJunctions"
        End Get
    End Property

    Public ReadOnly Property FullName() As esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Resolves the tool's name object through the project's function factory by tool name
            ' rather than building one here.
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(functionFactory.GetFunctionName("ConnectHydroJunctions"), esriSystem.IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter rendering to the framework defaults.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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

    ''' <summary>
    ''' Returns True in every case; the Spatial Analyst license is checked at the start of Execute
    ''' instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the framework shows its standard generated dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list in a fixed order, taking each input's default from the layer that
    ''' the configuration maps to a tag name, and sets the index fields the other methods rely on.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                'Create a parameter array
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Tries first to reuse the program manager attached to the current map; if none is
                ' found, a new manager loads ArcHydroTools.xml from the application folder.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The map element name lets GetApLayer pick layers configured for this
                    ' particular map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                ' Declared once and passed to every GetGPParameterFromApLayer call below.
                Dim constrElemIndex As Integer
                Dim [paramArray] As esriSystem.IArray = New esriSystem.Array
                Dim parameter1 As Geoprocessing.IGPParameterEdit3
                Dim parameter2 As Geoprocessing.IGPParameterEdit3

                parameter1 = New GPParameter
                parameter2 = New GPParameter

                Dim inputLayer As ApLayer
                Dim variableName As String
                ' GetApLayer looks up the configured layer for the tag "HydroJunction";
                ' GetGPParameterFromApLayer then turns it into a required input parameter whose
                ' default is that layer. Each of the next six inputs follows the same two-step
                ' pattern with a different tag.
                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_hydrojunction_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                ' The first Add puts the parameter at position 0, so the index matches where
                ' Validate and Execute will find it.
                m_hydroJunctionIndex = 0

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_hydroedge_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_hydroEdgeIndex = 1

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_drainage_area_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_drainageAreaIndex = 2

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_drainageboundary_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_drainageBoundaryIndex = 3

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BoundaryDrainageLine", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_boundarydrainageline_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_boundaryDrainageLineIndex = 4

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainConn", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                ' DrainConn is exposed as a table parameter but is resolved through the same layer
                ' lookup as the feature inputs.
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_drainageconn_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_drainConnIndex = 5

                inputLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", variableName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                ' The flow direction raster is the last input, at position 6; the outputs follow
                ' it.
                parameter1 = ApConfigGP.GetGPParameterFromApLayer("", inputLayer, "in_flowdir_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, constrElemIndex)
                [paramArray].Add(parameter1)
                m_flowDirIndex = 6

                ' A derived output gets no value from the user; UpdateParameters copies the
                ' matching input's description into it.
                parameter2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_hydroedge_features", "Output HydroEdge Features")
                [paramArray].Add(parameter2)
                m_outputEdgeIndex = 7

                ' Position 8 receives the junction output that UpdateParameters fills from the
                ' HydroJunction input at position 0.
                parameter2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_hydrojunction_features", "Output HydroJunction Features")
                [paramArray].Add(parameter2)
                m_outputJunctionIndex = 8

                Return [paramArray]
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the property ends without returning an
                ' array.
                ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
            Finally
                ' Forces a collection and waits for pending finalizers on every read, so runtime
                ' wrappers for COM objects created here are finalized before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the messages from InternalValidate. If an exception occurs, it is logged and
    ''' returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Fetches the definitions lazily, which also sets the index fields and utilities if
            ' ParameterInfo has not yet been read.
            If Me.m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Derived outputs and field lists are refreshed only when the framework asks for
            ' values to be updated.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' revalidate
            Dim internalValidate As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, internalValidate)
            Return internalValidate
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
            ' On failure a new message list is returned with a single error, code 2 and the
            ' exception text, so the dialog still receives a result.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' For each of the HydroJunction and HydroEdge inputs that has a value, applies a field
    ''' template and the configured layer to it and copies its description to the matching derived
    ''' output.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, Validate passes this values array to InternalValidate in place of the
            ' ParameterInfo definitions.
            m_parameters = paramvalues
            Dim tmpApLayers As New ApLayers
            'Create output feature parameters
            Dim tmpApLayer As ApLayer = tmpApLayers.Create("HydroJunction", True)
            Dim layerFields As ApFields = tmpApLayer.Fields
            Dim tmpField As ApField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ENABLED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ANCILLARYROLE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("SCHEMAROLE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("JUNCTION_TYPE_DESC", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ISPREFERRED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)

            Dim param As Geoprocessing.IGPParameter
            Dim paramout As Geoprocessing.IGPParameter
            param = CType(paramvalues.Element(m_hydroJunctionIndex), Geoprocessing.IGPParameter)
            ' Skipped while the user has not chosen a junction input, leaving the output parameter
            ' untouched.
            If Not m_gpUtilities.UnpackGPValue(param).IsEmpty Then
                ' Looks up the configured layer under the template's tag name so its settings can
                ' be merged with the template.
                Dim configLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tmpApLayer.TagName, "", True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                ' UpdateGPParameterWithFields applies the template fields and configured layer to
                ' the input parameter.
                ApConfigGP.UpdateGPParameterWithFields(param, tmpApLayer, configLayer)
                paramout = CType(paramvalues.Element(m_outputJunctionIndex), Geoprocessing.IGPParameter)
                ' Copies the input's data element onto the derived output at position 8, so later
                ' tools see the same schema as the junction input.
                ApConfigGP.UpdateOutputDETableWithInput(param, paramout)
            End If

            ' Edge template of optional fields, including the DRAINID, FLOWDIR and EDGETYPE fields
            ' that Execute also lists for HydroEdge.
            tmpApLayer = tmpApLayers.Create("HydroEdge", True)
            layerFields = tmpApLayer.Fields
            tmpField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("DRAINID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ENABLED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FLOWDIR", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("HYDROEDGE_TYPE_DESC", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("HYDROEDGE_PLACEMENT_TXT", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ISPREFERRED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("EDGETYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call tmpApLayers.Add(tmpApLayer, tmpApLayer.TagName)

            ' Same sequence as for junctions, with the result written to the output at position 7.
            param = CType(paramvalues.Element(m_hydroEdgeIndex), Geoprocessing.IGPParameter)
            If Not m_gpUtilities.UnpackGPValue(param).IsEmpty Then
                Dim configLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tmpApLayer.TagName, "", True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasNone, ApLayer.ApHas.hasNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(param, tmpApLayer, configLayer)
                paramout = CType(paramvalues.Element(m_outputEdgeIndex), Geoprocessing.IGPParameter)
                ApConfigGP.UpdateOutputDETableWithInput(param, paramout)
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Validate calls this after InternalValidate and passes it the same message object; exceptions
    ''' are logged and the messages are left as they were.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
        End Try
    End Sub

#Region "Execute"
    ''' <summary>
    ''' Resolves seven inputs, runs the junction connection and, where the framework allows it,
    ''' re-adds the edited layers to the map; every failure becomes an error message, not an
    ''' exception.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Declared outside the Try so the Finally block can release it on every exit path.
        Dim pSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Try

            Dim sErrorMsg As String
            ' CheckSpatialAnalystLicense reports a missing license through sErrorMsg; a non-empty
            ' message stops the run before any data is opened.
            Call RasterHelper.CheckSpatialAnalystLicense(sErrorMsg)
            If sErrorMsg <> "" Then
                message.AddError(2, sErrorMsg)
                Exit Sub
            End If

            'initialize some variables
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The configured debug level is read once and passed to the operation.
            Dim progDebugLevel As Int32 = ApConfig.ProgDebugLevel

            ' Each input is fetched by the position ParameterInfo recorded and unpacked to its
            ' underlying value, which resolves layers and variables to the data they hold.
            Dim hydroJunctionParameteer As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_hydroJunctionIndex), Geoprocessing.IGPParameter)
            Dim hydroJunctionBaseValue As IGPValue = m_gpUtilities.UnpackGPValue(hydroJunctionParameteer)
            Dim hydroEdgeParameteer As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_hydroEdgeIndex), Geoprocessing.IGPParameter)
            Dim hydroEdgeBaseValue As IGPValue = m_gpUtilities.UnpackGPValue(hydroEdgeParameteer)

            Dim drainAreaParameter As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_drainageAreaIndex), Geoprocessing.IGPParameter)
            Dim drainAreaValue As IGPValue = m_gpUtilities.UnpackGPValue(drainAreaParameter)

            Dim drainboundParameter As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_drainageBoundaryIndex), Geoprocessing.IGPParameter)
            Dim drainboundValue As IGPValue = m_gpUtilities.UnpackGPValue(drainboundParameter)

            Dim boundaryDrainLineParameter As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_boundaryDrainageLineIndex), Geoprocessing.IGPParameter)
            Dim boundaryDrainLineValue As IGPValue = m_gpUtilities.UnpackGPValue(boundaryDrainLineParameter)

            Dim drainconnParameter As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_drainConnIndex), Geoprocessing.IGPParameter)
            Dim drainConnValue As IGPValue = m_gpUtilities.UnpackGPValue(drainconnParameter)

            Dim flowDirParameter As Geoprocessing.IGPParameter = CType(paramvalues.Element(m_flowDirIndex), Geoprocessing.IGPParameter)
            Dim flowDirValue As IGPValue = m_gpUtilities.UnpackGPValue(flowDirParameter)

            ' The HydroEdge input's spatial reference is passed to the layer resolution below; the
            ' cast requires that input to be a geodataset element, and otherwise the Catch reports
            ' the failure.
            pSpatRef = CType(hydroEdgeBaseValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference


            ' Maps each tag name to its input value so GetApLayersByGPValueCollection can pair
            ' each template with its data.
            Dim GPValueCollection As Hashtable = New Hashtable
            Dim TmpApLayers As ApLayers = New ApLayers

            ' mustExist fields (HYDROID, HYDRAULIC_TYPE_DESC, JUNCTION_PLACEMENT_DESC) have to be
            ' present in the input, while mayExist fields such as INCLUDECONNECT_DESC and
            ' CONNECTDONE may be absent.
            Dim TmpApLayer As ApLayer = TmpApLayers.Create("HydroJunction", True)
            Dim layerFields As ApFields = TmpApLayer.Fields
            Dim tmpField As ApField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("INCLUDECONNECT_DESC", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("CONNECTDONE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            ' Hashtable.Add throws on a repeated key, so each tag name can be registered only
            ' once.
            GPValueCollection.Add(TmpApLayer.TagName, hydroJunctionBaseValue)

            TmpApLayer = TmpApLayers.Create("HydroEdge", True)
            layerFields = TmpApLayer.Fields
            tmpField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("DRAINID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FLOWDIR", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("EDGETYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ENABLED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("ISPREFERRED", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, hydroEdgeBaseValue)

            ' DrainageArea needs HYDROID and JUNCTIONID.
            TmpApLayer = TmpApLayers.Create("DrainageArea", True)
            layerFields = TmpApLayer.Fields
            tmpField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("JUNCTIONID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, drainAreaValue)

            ' DrainageBoundary needs only HYDROID.
            TmpApLayer = TmpApLayers.Create("DrainageBoundary", True)
            layerFields = TmpApLayer.Fields
            tmpField = layerFields.Create("HYDROID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, drainboundValue)

            ' BoundaryDrainageLine needs DRAINID and LINKID; FTYPE is optional.
            TmpApLayer = TmpApLayers.Create("BoundaryDrainageLine", True)
            layerFields = TmpApLayer.Fields
            tmpField = layerFields.Create("DRAINID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("LINKID", ApField.ApFieldMustExist.mustExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, boundaryDrainLineValue)

            ' Every DrainConn field is optional, so a table without them still passes resolution.
            TmpApLayer = TmpApLayers.Create("DrainConn", True)
            layerFields = TmpApLayer.Fields
            tmpField = layerFields.Create("FEATUREID", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FEATUREID1", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("FEATUREID2", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            tmpField = layerFields.Create("CONNECTTYPE", ApField.ApFieldMustExist.mayExist)
            Call layerFields.Add(tmpField, tmpField.TagName)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, drainConnValue)

            ' The flow direction raster gets no field list; only its value is registered.
            TmpApLayer = TmpApLayers.Create("FlowDirGrid", True)
            Call TmpApLayers.Add(TmpApLayer, TmpApLayer.TagName)
            GPValueCollection.Add(TmpApLayer.TagName, flowDirValue)


            ' Replaces the templates with resolved layers checked against the field rules above;
            ' failures come back through sErrorMsg and end the run with an error.
            TmpApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, TmpApLayers, GPValueCollection, sErrorMsg, pSpatRef, "", False)
            If sErrorMsg <> "" Then
                message.AddError(2, sErrorMsg)
                Exit Sub
            End If
            ' Records the Selectable state of both layers before the operation so it can be set
            ' again when the layers are re-added.
            TmpApLayer = TmpApLayers.GetApLayerByTagName("HydroEdge")
            Dim tmpFeatureLayer As IFeatureLayer = CType(TmpApLayer.pLayer, IFeatureLayer)
            Dim origSelectable2 As Boolean = tmpFeatureLayer.Selectable
            TmpApLayer = TmpApLayers.GetApLayerByTagName("HydroJunction")
            Dim tmpFeatureLayer1 As IFeatureLayer = CType(TmpApLayer.pLayer, IFeatureLayer)
            Dim origSelectable As Boolean = tmpFeatureLayer1.Selectable

            Dim functionArgs As New Hashtable
            ' Reads the JunctionTypes parameter node of the ConnectJunctions function from the
            ' configuration.
            Dim costNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "ConnectJunctions", "JunctionTypes", "", "")
            If costNode Is Nothing Then
                ' Without that node, five hydraulic types are each mapped to the connection method
                ' "BridgeType", and the user is warned.
                message.AddWarning("Could not find the ApFunction(ConnectJunctions)>JunctionTypes node in the XML. Using default hydraulic types: BRID, CULV, DAM, LEV, CS.")
                functionArgs.Add("BRID", "BridgeType")
                functionArgs.Add("CULV", "BridgeType")
                functionArgs.Add("DAM", "BridgeType")
                functionArgs.Add("LEV", "BridgeType")
                functionArgs.Add("CS", "BridgeType")
            Else
                ' Each child adds its Name attribute as key and its ConnectionMethod attribute as
                ' value; for example, Name="CULV" with ConnectionMethod="BridgeType" adds the
                ' entry CULV to BridgeType. A repeated Name makes Hashtable.Add throw, and a
                ' missing attribute makes the Value read throw; both end in the Catch below.
                For i As Integer = 0 To costNode.ChildNodes.Count - 1
                    Dim curNode As System.Xml.XmlNode = costNode.ChildNodes.Item(i)
                    functionArgs.Add(curNode.Attributes.GetNamedItem("Name").Value, curNode.Attributes.GetNamedItem("ConnectionMethod").Value)
                Next
            End If

            ' The operation returns informational text and signals failure through sErrorMsg,
            ' which is checked first so an error stops the run before any layer is re-added.
            Dim sMsg As String = ArcHydroOp.ConnectHydroJunctions(TmpApLayers, functionArgs, progDebugLevel, trackcancel, message, sErrorMsg)
            If sErrorMsg <> "" Then
                message.AddError(2, sErrorMsg)
                Exit Sub
            End If
            If sMsg <> "" Then
                message.AddMessage(sMsg)
            End If
            ' Defaults to the original values, used when outputs are not added to the map.
            Dim updatedHydroJunctionBaseValue As IGPValue = hydroJunctionBaseValue
            Dim updatedHydroEdgeBaseValue As IGPValue = hydroEdgeBaseValue
            ' Re-adds layers only when the utilities can add to the map and the geoprocessor's
            ' AddOutputsToMap setting is on.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap = True Then
                If Not hydroEdgeBaseValue.IsEmpty Then
                    TmpApLayer = TmpApLayers.GetApLayerByTagName("HydroEdge")
                    tmpFeatureLayer = CType(TmpApLayer.pLayer, IFeatureLayer)
                    ' Selectable is set back only when it was True before the run.
                    If origSelectable2 = True Then tmpFeatureLayer.Selectable = origSelectable2
                    ' Builds a new feature layer value from the resolved layer's full feature
                    ' class path, packs it back into the input parameter and adds it to the map
                    ' under the layer's name.
                    updatedHydroEdgeBaseValue = m_gpUtilities.CreateParameterValue(TmpApLayer.FullDataPathFC, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionInput)
                    m_gpUtilities.PackGPValue(updatedHydroEdgeBaseValue, hydroEdgeParameteer)
                    m_gpUtilities.AddToMap(updatedHydroEdgeBaseValue, TmpApLayer.Name, False, Nothing)
                End If
                If Not hydroJunctionBaseValue.IsEmpty Then
                    TmpApLayer = TmpApLayers.GetApLayerByTagName("HydroJunction")
                    tmpFeatureLayer1 = CType(TmpApLayer.pLayer, IFeatureLayer)
                    ' Same re-add sequence for junctions, using the Selectable state recorded
                    ' before the operation.
                    If origSelectable = True Then tmpFeatureLayer1.Selectable = origSelectable
                    updatedHydroJunctionBaseValue = m_gpUtilities.CreateParameterValue(TmpApLayer.FullDataPathFC, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionInput)
                    m_gpUtilities.PackGPValue(updatedHydroJunctionBaseValue, hydroJunctionParameteer)
                    m_gpUtilities.AddToMap(updatedHydroJunctionBaseValue, TmpApLayer.Name, False, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Logs the exception and reports its full text as an error, code 2, to the
            ' geoprocessing messages.
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            If Not pSpatRef Is Nothing Then
                ' Releases the COM spatial reference obtained from the HydroEdge input on every
                ' exit path, including early exits.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatRef)
                pSpatRef = Nothing
            End If

        End Try

    End Sub
#End Region

End Class
