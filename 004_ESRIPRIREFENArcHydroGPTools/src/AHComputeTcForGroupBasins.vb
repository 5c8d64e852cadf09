' Defines a geoprocessing tool that resolves group basin, catchment, preferential link and longest
' flow path feature classes and passes them to ArcHydroOp.ComputeTcForGroupBasin, which fills a
' group longest flow path output. ParameterInfo builds five parameters from the Arc Hydro
' configuration and stores each one's position in an index field. UpdateParameters, Validate and
' Execute read values through those indices, so the order of the Add calls in ParameterInfo must
' match them. Execute reloads the configuration, describes the fields each layer needs, resolves
' the layers, runs the computation and, when allowed, adds the output to the map. Failures are
' logged and reported as geoprocessing messages, except in ParameterInfo, which rethrows.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports System.Data.OleDb
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can describe, validate and run the tool.
''' Instance fields carry the configuration manager and the parameter positions from ParameterInfo
''' into later calls on the same object.
''' </summary>
Public Class AHComputeTcForGroupBasins
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Class Members"
    ''' <summary>
    ''' Used only to read AddOutputsToMap in Execute, which decides, together with CanAddToMap,
    ''' whether the output is added to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo. Execute uses it without creating it, so ParameterInfo
    ''' (directly or through Validate) must have run on this instance before Execute.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo after the first Validate call. Each
    ''' UpdateParameters call replaces them with the values being edited.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ComputeTcGroupBasin_archydro.xml"
    ''' <summary>
    ''' The Long is narrowed to Integer by HelpContext. This value fits in the Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60060402

    ''' <summary>
    ''' Set only when no program manager is found in the map and the configuration is loaded from
    ''' the application path.
    ''' </summary>
    Private m_ahdName As String ' The name of AHD file
    ''' <summary>
    ''' Set only when the program manager comes from the map. Otherwise it keeps its previous value,
    ''' which is Nothing on a new instance. GetApLayer lookups pass it as the project key.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap, then overwritten with the node name returned by LoadXml when the
    ''' file is loaded directly.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions 0 to 4 of the parameter array, assigned in ParameterInfo in the same order as the
    ''' Add calls.
    ''' </summary>
    Private m_groupBasinIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_preflinkIndex As Integer
    Private m_longestFpIndex As Integer

    Private m_groupLongestFpIndex As Integer

    Public Sub New()

    End Sub
#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the string FullName passes to the function factory, so the framework
            ' resolves this tool by the same name.
            Return "ComputeTcGroupBasin"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Time of Concentration for Group Basin"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim aoGpFunFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Asks the factory for the function name using the same literal that Name returns.
            Return aoGpFunFactory.GetFunctionName("ComputeTcGroupBasin")
        End Get
    End Property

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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made, so the tool is always reported as available.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to use its default dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Every call reloads the configuration and rebuilds all five parameters from scratch.
            ' The indices are also reassigned each time.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                Dim tmpLongName As String
                ' Reuses the Arc Hydro program manager attached to the current map when one
                ' exists. Otherwise a new manager loads ArcHydroTools.xml from the application
                ' folder.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The map element name serves as the project key for the GetApLayer lookups
                    ' below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' In_groupbasin_features
                Dim in_groupBasinfeatures As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim inParam_groupbasin As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' Looks up the configured layer by its tag so the parameter can be built from the
                ' layer's settings.
                Dim pApGroubasinLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "GroupBasin", tmpLongName)
                ' Input parameters get an empty first argument. Only the output parameter below
                ' passes tmpLongName and an explicit output direction.
                in_groupBasinfeatures = ApConfigGP.GetGPParameterFromApLayer("", pApGroubasinLayer, "in_groupbasin_features")
                parameters.Add(in_groupBasinfeatures)
                ' The first Add lands at position 0. Each index assignment follows its Add so that
                ' index and position stay equal.
                m_groupBasinIndex = 0

                ' in_catchmentfeatures
                Dim pApCatchLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "Catchment", tmpLongName)
                Dim in_catchmentfeatures As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApCatchLayer, "in_catchment_features")
                parameters.Add(in_catchmentfeatures)
                m_catchmentIndex = 1

                ' in_preferentiallink_features
                Dim pApPrefLinkLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "PreferentialLink", tmpLongName)
                Dim in_preferentiallink_features As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApPrefLinkLayer, "in_preferentiallink_features")
                parameters.Add(in_preferentiallink_features)
                m_preflinkIndex = 2

                ' in_longestflowpath_features
                Dim pApLongestFpLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "LongestFlowPath", tmpLongName)
                Dim in_longestflowpath_features As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLongestFpLayer, "in_longestflowpath_features")
                parameters.Add(in_longestflowpath_features)
                m_longestFpIndex = 3

                ' out_grouplongestflowpath_features 
                Dim pApGroupLongestFpLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "GroupLongestFlowPath", tmpLongName)

                ' The only parameter declared as output. Execute later repacks this parameter with
                ' the path of the produced feature class.
                Dim out_grouplongestflowpath As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer(tmpLongName, pApGroupLongestFpLayer, "out_grouplongestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                parameters.Add(out_grouplongestflowpath)
                m_groupLongestFpIndex = 4


                ' If anything above throws, the exception is logged and rethrown.
                Return parameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
                Throw
            Finally
                ' Runs on success and on failure alike. It forces collection and waits for
                ' finalizers so COM wrappers created while building parameters are finalized
                ' before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Builds the parameter definitions on the first call, which also creates m_gpUtilities
            ' for InternalValidate below.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues = True Then
                ' Field checks run before the framework's internal validation, so InternalValidate
                ' sees the values after UpdateParameters has adjusted them.
                UpdateParameters(paramvalues, envMgr)
            End If
            ' If any step throws, the exception is logged and Validate returns it as an error message.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessages
            ' The exception does not reach the framework. It becomes a new message collection
            ' holding a single error with the exception text.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, Element lookups by index read the values being edited rather than the
            ' original definitions.
            m_parameters = paramvalues
            Dim pApLayers As New ApLayers
            ' Check parameters
            Dim gpParam As IGPParameter
            ' in_groupbasin_features
            Dim apLayer As ApLayer = pApLayers.Create("GroupBasin", True)
            With apLayer
                With .Fields
                    Dim apField As ApField = .Create("TC", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            gpParam = m_parameters.Element(m_groupBasinIndex)
            ' Parameters without a value are skipped, so an empty input does not trigger a field
            ' lookup against the configuration.
            If Not m_gpUtilities.UnpackGPValue(gpParam).IsEmpty Then
                ApConfigGP.UpdateGPParameterWithFields(gpParam, apLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        apLayer.TagName))
            End If
            ' The output layer is created with False, unlike the input. Its HYDROID, DRAINID and
            ' TC fields are all optional, so they can be created if they are absent.
            apLayer = pApLayers.Create("GroupLongestFlowPath", False)
            With apLayer
                With .Fields
                    Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                    apField = .Create("DRAINID", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                    apField = .Create("TC", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            gpParam = m_parameters.Element(m_groupLongestFpIndex)
            If Not m_gpUtilities.UnpackGPValue(gpParam).IsEmpty Then
                ApConfigGP.UpdateGPParameterWithFields(gpParam, apLayer, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        apLayer.TagName))
            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so Validate goes on to InternalValidate even if the
            ' field update fails.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Treats the message collection as a single message to check its overall error state.
            ' Both branches return without adding messages.
            Dim message As IGPMessage = Messages
            If message.IsError() Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim pEPSGUnit As ISpatialReference = Nothing
        Try
            'open the ArcHydroTools.xml
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim gpParam As IGPParameter

            ' Reads each value through the indices set by ParameterInfo. A different parameter
            ' order would pair values with the wrong layers.
            gpParam = paramvalues.Element(m_groupBasinIndex)
            Dim in_groupBasinfeaturesVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(m_catchmentIndex)
            Dim in_catchmentfeaturesval As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(m_preflinkIndex)
            Dim in_preferentiallink_featuresval As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(m_longestFpIndex)
            Dim in_longestflowpath As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(m_groupLongestFpIndex)
            Dim out_grouplongestflowpath As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Maps each layer tag to its geoprocessing value so the lookup below can pair each
            ' layer description with its data. Hashtable.Add throws on a repeated tag, so each tag
            ' appears once.
            Dim pAoTbls As Hashtable = New Hashtable

            Dim pApLayers As New ApLayers

            ' input groupbasin
            Dim apLayer As ApLayer = pApLayers.Create("GroupBasin", True)
            With apLayer
                With .Fields
                    ' Required fields must already exist in the input. OptionalCreate fields, such
                    ' as TC here, may be added when missing.
                    Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("TC", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With

            pAoTbls.Add(apLayer.TagName, in_groupBasinfeaturesVal)

            ' input catchment
            apLayer = pApLayers.Create("Catchment", True)
            With apLayer
                With .Fields
                    Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    ' Every catchment field is required: identifier, TC, terminal flag and group
                    ' identifier all must already be present.
                    apField = .Create("TC", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("ISTERMINAL", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("GROUPID", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            pAoTbls.Add(apLayer.TagName, in_catchmentfeaturesval)

            ' input preferentiallink
            apLayer = pApLayers.Create("PreferentialLink", True)
            With apLayer
                With .Fields
                    ' Every preferential link field is required: both feature identifiers and the
                    ' concentrated, pipe and channel travel times.
                    Dim apField As ApField = .Create("FEATUREID1", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("FEATUREID2", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("TT_CONCENTRATED", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("TT_PIPE", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                    apField = .Create("TT_CHANNEL", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                End With

                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            pAoTbls.Add(apLayer.TagName, in_preferentiallink_featuresval)

            ' input longestflowpath
            apLayer = pApLayers.Create("LongestFlowPath", True)
            With apLayer
                With .Fields
                    Dim apField As ApField = .Create("DRAINID", ApField.ApFieldMustExist.Required)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            pAoTbls.Add(apLayer.TagName, in_longestflowpath)

            ' output GroupLongestFlowPath
            apLayer = pApLayers.Create("GroupLongestFlowPath", False)
            With apLayer
                With .Fields
                    Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                    apField = .Create("DRAINID", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                    apField = .Create("TC", ApField.ApFieldMustExist.OptionalCreate)
                    .Add(apField, apField.TagName)
                End With
                pApLayers.Add(apLayer, apLayer.TagName)
            End With
            pAoTbls.Add(apLayer.TagName, out_grouplongestflowpath)

            ' The group basin value supplies the spatial reference for the layer lookup. If the
            ' value does not support IDEGeoDataset, CType throws and the catch turns that into an
            ' error message.
            pEPSGUnit = CType(in_groupBasinfeaturesVal, IDEGeoDataset).SpatialReference

            'Return of open apLayers
            Dim pRstrSQL As String = ""
            Dim retMsg As String = ""
            ' A non-empty retMsg signals failure. apLayers2 holds the resolved layers keyed by the
            ' same tags used above.
            Dim apLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                pApLayers, pAoTbls, retMsg, pEPSGUnit, pRstrSQL)

            ' Stops before the computation, so no output is produced when any layer fails to
            ' resolve.
            If retMsg <> "" Then
                message.AddError(2, retMsg)
                Return
            End If

            ' The same non-empty-retMsg convention applies. A failed computation skips adding the
            ' output to the map.
            ArcHydroOp.ComputeTcForGroupBasin(apLayers2, ApConfigBasic.ProgDebugLevel, trackcancel, message, retMsg)
            If retMsg <> "" Then
                message.AddError(2, retMsg)
                Return
            End If

            ' The output is added only when the framework allows it, the geoprocessor setting asks
            ' for it, and the output parameter has a value.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                If Not out_grouplongestflowpath.IsEmpty Then
                    apLayer = apLayers2.GetApLayerByTagName("GroupLongestFlowPath")
                    ' gpParam still refers to the output parameter read last above. The new value
                    ' is built from the feature class path and packed back into that parameter.
                    out_grouplongestflowpath = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(out_grouplongestflowpath, gpParam)
                    m_gpUtilities.AddToMap(out_grouplongestflowpath, apLayer.Name)

                    ' symbolize this layer
                    ApConfigGP.ApplySymbology(Me.m_apProgMgr, apLayer)

                    ' symbolize output
                    gpParam.Value.SetAsText(apLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every path, including early returns, to release the COM spatial reference
            ' obtained from the group basin value.
            If pEPSGUnit IsNot Nothing Then
                Marshal.ReleaseComObject(pEPSGUnit)
                pEPSGUnit = Nothing
            End If
        End Try
    End Sub

#End Region

#Region "IGPFunction Members"



    ''' <summary>
    ''' Each private member in this region forwards to the IGPFunction2 member of the same base name
    ''' and adds no behavior of its own.
    ''' </summary>
    Private Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Delegates directly to Execute, with the same parameters, messages and cancellation tracker.
    ''' </summary>
    Private Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Private ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Private Function IsLicensed1() As Boolean
        Return Me.IsLicensed()
    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' Delegates to Validate, so it has the same lazy parameter build and the same error-to-message
    ''' handling.
    ''' </summary>
    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
