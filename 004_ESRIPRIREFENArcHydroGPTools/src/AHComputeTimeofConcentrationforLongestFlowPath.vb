' Computes time of concentration for longest flow paths by gathering three feature-class inputs
' and six raster inputs and passing them to
' ArcHydroOp.ComputeTimeofConcentrationforLongestFlowPath. ParameterInfo builds the twelve
' parameters and records each one's position in the index fields, and Validate, UpdateParameters
' and Execute read parameters only through those indices. The indices and m_gpUtilities are set
' only in ParameterInfo, so it must run on the same instance before the other methods.
' ParameterInfo and Execute share one configuration step: they use a program manager found in the
' map, or they load ArcHydroTools.xml from the application path when none is found. Execute pairs
' a field template for each layer tag with the user's value for that tag, resolves the pairs into
' configured layers and reports every failure through the message set.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Collections
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The geoprocessing framework calls these members. ParameterInfo defines the parameters, Validate
''' and UpdateParameters run while the tool dialog is being edited, and Execute runs once the user
''' starts the tool.
''' </summary>
Public Class AHComputeTimeofConcentrationforLongestFlowPath
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class member variables"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' This is created lazily in ParameterInfo. Validate, UpdateParameters and Execute dereference
    ''' it without a null check, so they depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo on its first call. UpdateParameters then replaces it
    ''' with the incoming values, so later InternalValidate calls receive those values as the
    ''' parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ComputeTimeofConcentrationforLongestFlowPath_archydro.xml"
    ''' <summary>
    ''' HelpContext returns this Int64 as an Integer. 60060407 is below Integer.MaxValue
    ''' (2,147,483,647), so the conversion succeeds, but a larger ID would overflow.
    ''' </summary>
    Private m_helpContextID As Int64 = 60060407  'note this could be generated using ArcHydro tools CHM help file and the CHM2ContextID.xls
    ''' <summary>
    ''' This holds the full path of the XML that is loaded when no program manager exists in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' This is set only when a program manager is found in the map. In stand-alone mode it keeps
    ''' its earlier value, which is Nothing on a new instance, and that value is passed to every
    ''' GetApLayer lookup.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' In stand-alone mode this is set from the return value of LoadXml, and it is passed with
    ''' every layer lookup.
    ''' </summary>
    Private m_configNodeName As String


    ''' <summary>
    ''' These are positions in the array that ParameterInfo builds. Inputs take positions 0 to 8 and
    ''' derived outputs take 9 to 11, and each value must match the order of the Add calls.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_TR55ZoneIndex As Integer
    Private m_outlongestFpIndex As Integer
    Private m_outlongestFpTcIndex As Integer
    Private m_longestFpIndex As Integer
    Private m_longestFpTcIndex As Integer

    Private m_demIndex As Integer
    Private m_rain2YrIndex As Integer
    Private m_manningsNIndex As Integer
    Private m_surfaceIndex As Integer
    Private m_slopeIndex As Integer
    Private m_fdrIndex As Integer
    Private m_outdaIndex As Integer

#End Region

#Region "IGPFunction2 Implementations"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "ComputeTimeofConcentrationforLongestFlowPath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Compute Time of Concentration for Longest Flow Path"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory lookup uses the same string that Name returns, so the two must be
            ' changed together or FullName will not resolve this function.
            Return CType(factory.GetFunctionName("ComputeTimeofConcentrationforLongestFlowPath"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'or return your own custom CHM file
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' This always reports a license. The Spatial Analyst license is checked at the start of
    ''' Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework to use its standard parameter dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If (m_gpUtilities Is Nothing) Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()

                'check to see if we are running in the productionmgr environment or a stand-alone tool
                'get the project name and configure nodename
                Dim LayerName As String
                ' The program manager found in the map takes priority. Only when none is found is
                ' a new manager created and the XML loaded from the application path, and the same
                ' logic is repeated at the start of Execute.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    Me.m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(Me.m_ahdName)
                Else
                    ' The project name comes from the active map's element name, so later layer
                    ' lookups resolve against that map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

                Dim oneParameter As IGPParameterEdit3 = New GPParameterClass()
                Dim gpParamNew As IGPParameter

                ' This variable is reused for the drainage-area parameter and for every raster
                ' parameter below. Each value is added to the array before the variable is
                ' overwritten.
                Dim drainageAreaParameter As IGPParameterEdit3 = New GPParameterClass()

                Dim apLayer As ApLayer

                ' Each input is looked up by its configuration tag. The index field set after each
                ' Add equals the number of earlier Adds; for example, DrainageArea is the third
                ' Add, so its index is 2.
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", LayerName, True)
                gpParamNew = GetGPParameterFromApLayer("", apLayer, "in_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(gpParamNew)
                m_longestFpIndex = 0

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathTR55", LayerName, True)
                gpParamNew = GetGPParameterFromApLayer("", apLayer, "in_longestflowpathTR55_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(gpParamNew)
                m_longestFpTcIndex = 1

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_drainagearea_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_drainageAreaIndex = 2


                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_demIndex = 3

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_fdrIndex = 4

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Slopefpf", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_slopefpf_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_slopeIndex = 5

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Rain2YrInch", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_rain2YrInch_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_rain2YrIndex = 6

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ManNGrid", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_manningsn_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_manningsNIndex = 7

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SurfaceGrid", LayerName, True)
                drainageAreaParameter = GetGPParameterFromApLayer("", apLayer, "in_surface_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(drainageAreaParameter)
                m_surfaceIndex = 8

                'output
                gpParamNew = GetGPParameterDerivedFeatureTypeClass("out_longestflowpath_features", "Output Longest Flow Path Feature Class")
                ' The three outputs are derived parameters. UpdateParameters fills each one from
                ' its matching input through UpdateOutputDETableWithInput.
                [paramArray].Add(gpParamNew)
                m_outlongestFpIndex = 9

                gpParamNew = GetGPParameterDerivedFeatureTypeClass("out_drainagearea_features", "Output Drainage Area Feature Class")
                [paramArray].Add(gpParamNew)
                m_outdaIndex = 10

                gpParamNew = GetGPParameterDerivedFeatureTypeClass("out_longestflowpathTR55_features", "Output Longest Flow Path TR55 Feature Class")
                [paramArray].Add(gpParamNew)
                m_outlongestFpTcIndex = 11

                Return [paramArray]
                'done
            Catch ex As Exception
                ' On failure the error is logged and passed on to the caller.
                Write2Log(ex.ToString)
                ' Rethrowing keeps the original exception for the framework after it has been
                ' written to the log.
                Throw
            Finally
                ' This runs on both success and failure, forcing a collection and waiting for
                ' finalizers so the COM wrappers created while building the parameters can be
                ' released.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The first validation builds the parameter definitions, which also sets the indices
            ' and m_gpUtilities needed below.
            If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo
            ' Parameters are updated before InternalValidate, so the derived outputs and field
            ' lists already reflect the current inputs when they are checked.
            If updateValues Then Call UpdateParameters(paramvalues, envMgr)

            ' The final True argument together with updateValues controls what InternalValidate
            ' adds to the message set. UpdateMessages then receives that same set.
            Dim gpMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, gpMessage)

            Return gpMessage
        Catch ex As Exception
            ' An exception is logged and returned as an error in the message set.
            Write2Log(ex.ToString)
            ' A failure does not throw to the framework. It returns a new message set holding a
            ' single error with code 2 and the exception text.
            Dim errMessages As IGPMessages = New GPMessagesClass()
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
    ''' <summary>
    ''' For each of the three feature inputs, this builds a field template, refreshes the
    ''' parameter's fields when a value is present, and then derives the matching output.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            ' These templates list the fields the dialog requires: TC on DrainageArea and
            ' LongestFlowPath, and TC plus five other required fields and two optional fields on
            ' LongestFlowPathTR55.
            Dim pLayers As New ApLayers
            Dim pLayer As ApLayer
            pLayer = pLayers.Create("DrainageArea", True)
            With pLayer.Fields
                Dim pfld As ApField
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)

            Dim parameter As IGPParameter = CType(paramvalues.Element(m_drainageAreaIndex), IGPParameter)
            ' The configured layer is looked up only when the user has entered a value, so an
            ' empty input leaves the parameter's fields unchanged.
            If (Not m_gpUtilities.UnpackGPValue(parameter).IsEmpty) Then
                Dim layer As ApLayer
                layer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", True)
                UpdateGPParameterWithFields(parameter, pLayer, layer)
            End If

            Dim outputPerameter As IGPParameter = CType(paramvalues.Element(m_outdaIndex), IGPParameter)
            ' The output is derived from the input even when that input is empty.
            UpdateOutputDETableWithInput(parameter, outputPerameter)


            ' Unlike DrainageArea, this template and the TR55 template are created with False as
            ' the second argument.
            pLayer = pLayers.Create("LongestFlowPath", False)
            With pLayer.Fields
                Dim pfld As ApField
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)

            parameter = CType(paramvalues.Element(m_longestFpIndex), IGPParameter)
            If (Not m_gpUtilities.UnpackGPValue(parameter).IsEmpty) Then
                Dim layer As ApLayer
                layer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", True)
                UpdateGPParameterWithFields(parameter, pLayer, layer)
            End If

            outputPerameter = CType(paramvalues.Element(m_outlongestFpIndex), IGPParameter)
            UpdateOutputDETableWithInput(parameter, outputPerameter)

            pLayer = pLayers.Create("LongestFlowPathTR55", False)
            With pLayer.Fields
                Dim pfld As ApField
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("MANNINGSN", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("RAIN2YR", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("SLP", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("ELEVUP", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("ELEVDS", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                ' WETPERIFT and CSAREAFT2 are the only optional fields. The six fields above them
                ' must be present.
                pfld = .Create("WETPERIFT", ApField.ApFieldMustExist.Optional)
                .Add(pfld, pfld.TagName)
                pfld = .Create("CSAREAFT2", ApField.ApFieldMustExist.Optional)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)

            parameter = CType(paramvalues.Element(m_longestFpTcIndex), IGPParameter)
            If (Not m_gpUtilities.UnpackGPValue(parameter).IsEmpty) Then
                Dim layer As ApLayer
                layer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", True)
                UpdateGPParameterWithFields(parameter, pLayer, layer)
            End If

            outputPerameter = CType(paramvalues.Element(m_outlongestFpTcIndex), IGPParameter)
            UpdateOutputDETableWithInput(parameter, outputPerameter)

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so Validate still goes on to InternalValidate
            ' and returns its messages.
            Write2Log(ex.ToString)
        End Try
    End Sub
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            Write2Log(ex.ToString)
        End Try
    End Sub
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pSpatRef As ISpatialReference
        Try
            Dim sErr As String
            ' The license check runs before any configuration is loaded. A non-empty error string
            ' adds one error and ends Execute without touching the inputs.
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            If sErr <> "" Then
                message.AddError(2, sErr)
                Return
            End If

            'check to see if we are running in the productionmgr environment or a stand-alone tool
            'get the project name and configure nodename
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' This repeats the configuration step from ParameterInfo, because Execute may run on
            ' an instance whose earlier state cannot be relied on.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                Me.m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(Me.m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim i As Integer = 0

            'Now you may begin your actual processing
            'First get parameter values from the user
            ' Drainage Area Input Feature
            Dim drainageAreaFeatureParameter As IGPParameter = CType(paramvalues.Element(m_drainageAreaIndex), IGPParameter)
            ' Each value is read at the position stored by ParameterInfo. If the parameter order
            ' changes there, these reads pick up the wrong inputs.
            Dim drainageAreaFeatureGPValue As IGPValue = m_gpUtilities.UnpackGPValue(drainageAreaFeatureParameter)

            Dim demParameter As IGPParameter = CType(paramvalues.Element(m_demIndex), IGPParameter)
            Dim demGPValue As IGPValue = m_gpUtilities.UnpackGPValue(demParameter)

            Dim fdrParameter As IGPParameter = CType(paramvalues.Element(m_fdrIndex), IGPParameter)
            Dim fdrGPValue As IGPValue = m_gpUtilities.UnpackGPValue(fdrParameter)

            Dim sloperParameter As IGPParameter = CType(paramvalues.Element(m_slopeIndex), IGPParameter)
            Dim sloperGPValue As IGPValue = m_gpUtilities.UnpackGPValue(sloperParameter)

            Dim rainParameter As IGPParameter = CType(paramvalues.Element(m_rain2YrIndex), IGPParameter)
            Dim rainGPValue As IGPValue = m_gpUtilities.UnpackGPValue(rainParameter)

            Dim mannParameter As IGPParameter = CType(paramvalues.Element(m_manningsNIndex), IGPParameter)
            Dim mannGPValue As IGPValue = m_gpUtilities.UnpackGPValue(mannParameter)

            Dim surfaceParameter As IGPParameter = CType(paramvalues.Element(m_surfaceIndex), IGPParameter)
            Dim surfaceGPValue As IGPValue = m_gpUtilities.UnpackGPValue(surfaceParameter)

            Dim lfpFtParameter As IGPParameter = CType(paramvalues.Element(m_longestFpIndex), IGPParameter)
            Dim lfpFtGPValue As IGPValue = m_gpUtilities.UnpackGPValue(lfpFtParameter)

            Dim lfpFtTCParameter As IGPParameter = CType(paramvalues.Element(m_longestFpTcIndex), IGPParameter)
            Dim lfpFtTCGPValue As IGPValue = m_gpUtilities.UnpackGPValue(lfpFtTCParameter)

            ' Keys are the same tag names used in pLayers, which pairs each template with the
            ' user's value. Hashtable.Add throws on a duplicate key, so each tag may appear only
            ' once.
            Dim gpvalues As New Hashtable
            'Create a temp layer structure
            Dim pLayers As New ApLayers
            Dim pLayer As ApLayer
            pLayer = pLayers.Create("DrainageArea", True)
            With pLayer.Fields
                Dim pfld As ApField
                ' These templates are stricter than the ones in UpdateParameters: DrainageArea
                ' also lists HYDROID, marked Input, and LongestFlowPath is created with True and
                ' adds HYDROID and DRAINID.
                pfld = .Create("HYDROID", ApField.ApFieldMustExist.Input)
                .Add(pfld, pfld.TagName)
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, drainageAreaFeatureGPValue)

            pLayer = pLayers.Create("LongestFlowPath", True)
            With pLayer.Fields
                Dim pfld As ApField
                pfld = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("DRAINID", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, lfpFtGPValue)

            pLayer = pLayers.Create("LongestFlowPathTR55", True)
            With pLayer.Fields
                Dim pfld As ApField
                ' DRAINID and TR55ZONE are marked Input, while TC and the flow parameters are
                ' marked Required, matching the field roles used in UpdateParameters.
                pfld = .Create("DRAINID", ApField.ApFieldMustExist.Input)
                .Add(pfld, pfld.TagName)
                pfld = .Create("TR55ZONE", ApField.ApFieldMustExist.Input)
                .Add(pfld, pfld.TagName)
                pfld = .Create("TC", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("MANNINGSN", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("RAIN2YR", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("SLP", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("ELEVUP", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("ELEVDS", ApField.ApFieldMustExist.Required)
                .Add(pfld, pfld.TagName)
                pfld = .Create("WETPERIFT", ApField.ApFieldMustExist.Optional)
                .Add(pfld, pfld.TagName)
                pfld = .Create("CSAREAFT2", ApField.ApFieldMustExist.Optional)
                .Add(pfld, pfld.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, lfpFtTCGPValue)

            ' The six raster inputs get templates with no fields, so only their tag and value are
            ' passed on.
            pLayer = pLayers.Create("DEM", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, demGPValue)

            pLayer = pLayers.Create("FlowDirGrid", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, fdrGPValue)

            pLayer = pLayers.Create("Slopefpf", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, sloperGPValue)

            pLayer = pLayers.Create("Rain2YrInch", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, rainGPValue)

            pLayer = pLayers.Create("ManNGrid", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, mannGPValue)

            pLayer = pLayers.Create("SurfaceGrid", True)
            pLayers.Add(pLayer, pLayer.TagName)
            gpvalues.Add(pLayer.TagName, surfaceGPValue)

            ' The spatial reference is taken from the drainage-area input and applied when the
            ' layers are resolved. A value that is not an IDEGeoDataset throws here and is
            ' reported by the Catch below.
            pSpatRef = CType(drainageAreaFeatureGPValue, IDEGeoDataset).SpatialReference

            Dim cnt As Integer
            Dim aplayers As ApLayers
            ' Errors from resolving the layers come back through sErr. That string is empty at
            ' this point because the license check succeeded.
            aplayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, gpvalues, sErr, pSpatRef)

            If sErr <> "" Then
                message.AddError(2, sErr)
                Return
            End If

            ' The longest-flow-path input is passed a second time as text, alongside the resolved
            ' layer collection. Cancellation and progress go through trackcancel and message.
            ArcHydroOp.ComputeTimeofConcentrationforLongestFlowPath(aplayers, lfpFtGPValue.GetAsText, ApConfigBasic.ProgDebugLevel, trackcancel, message, sErr)

            ' Any error text becomes one error message, and Execute returns whether or not it
            ' failed.
            If sErr <> "" Then message.AddError(2, sErr)
            Return


        Catch ex As Exception
            Write2Log(ex.ToString)
            ' The full exception text, not just Message, is added as the error shown to the user.
            message.AddError(2, ex.ToString)
        Finally
            ' The spatial reference is released whether Execute succeeds, fails or returns early.
            ' It stays Nothing on returns that happen before it is read, so the check avoids
            ' releasing a null reference.
            If pSpatRef IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatRef)
                pSpatRef = Nothing
            End If
        End Try

    End Sub
#End Region
End Class
