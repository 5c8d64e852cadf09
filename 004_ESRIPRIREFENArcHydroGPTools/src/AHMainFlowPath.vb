' Builds a main flow path polyline feature class from watershed, watershed point, drainage line
' and catchment features, a raw DEM, a flow direction grid, a flow accumulation grid and a
' cell-count threshold, as a geoprocessing tool. ParameterInfo defines the ten parameters in a
' fixed order and records each position in an index field. Validate calls ParameterInfo on first
' use, so UpdateParameters, and later Execute, can read parameter values by those indexes.
' UpdateParameters keeps the cell-count and area thresholds consistent using the flow accumulation
' grid's cell size. Execute pairs each parameter value with a layer description, resolves them
' through ApConfigGP, passes them to ExtractParams.MainFlowPath and can add the result to the map.
' Failures are logged through ApConfig.Write2Log, and Validate and Execute also report them as
' geoprocessing errors.
Imports System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ArcHydroGPTools.AheTraversalFunctions
Imports ESRI.PRIREFEN.ArcHydroGPTools.AheGeometricNetworkFunctions
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem.esriXMLSerializeData
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports System.Collections
Imports ESRI.PRIREFEN.ArcHydroGPTools.Utils.AHGPUtils
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

''' <summary>
''' Geoprocessing function that the toolbox registers under the name MainFlowPath. The instance
''' keeps the parameter indexes, the utilities object and the program manager between calls.
''' </summary>
Public Class AHMainFlowPath
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    'Class constructor
#Region "Class constructor"
    Public Sub New()
    End Sub
#End Region
    ''' <summary>
    ''' Read only in Execute, where its AddOutputsToMap setting decides whether the output is added
    ''' to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate and UpdateParameters rely on it existing, which
    ''' holds because Validate reads ParameterInfo first whenever m_parameters is Nothing.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the definitions from ParameterInfo at first. UpdateParameters then replaces them with
    ''' the current values, and this array is what InternalValidate checks in Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray


#Region "IGPFunction2 Members"
    'Read-only properties

    Private m_metaDataFile As String = "MainFlowPath_archydro.xml" 'Name of the medata xml file.

    ''' <summary>
    ''' Stored as a Long but narrowed with CInt by HelpContext. The value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60100014
    'Shared variables defined here
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map. In every other case it stays Nothing
    ''' when it is passed to the layer lookups.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Resolved again in both ParameterInfo and Execute, so each of them works with the manager
    ''' found at that moment.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before anything assigns it. It is set from LoadXml only when no
    ''' manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String

    'Read-only properties of the function

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the string passed to GetFunctionName in FullName, because both identify
            ' this tool to the function factory.
            Return "MainFlowPath"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Main Flow Path"
        End Get
    End Property
    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName

        Get
            ' The toolbox's own factory builds the function name from the same string that Name
            ' returns.
            Dim gpFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return gpFunctionFactory.GetFunctionName("MainFlowPath")
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' Narrowing conversion of the stored Long help context.
            Return CInt(m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports the tool as always licensed. Execute checks for the Spatial Analyst license on
        ' its own before doing any work.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    'Read-write Properties

    Private m_watershedIndex As Integer
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo. Every index is assigned
    ''' right after its Add call, so reordering the Add calls without moving the assignments would
    ''' make UpdateParameters and Execute read the wrong values.
    ''' </summary>
    Private m_watershedPointIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_drainageLineIndex As Integer
    Private m_rawDEMIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_flowAccIndex As Integer
    Private m_cellsThresholdIndex As Integer
    Private m_areaThresholdIndex As Integer
    Private m_mainFlowPathIndex As Integer

    ''' <summary>
    ''' Builds the parameter definitions from the configured Arc Hydro layers. When an existing
    ''' program manager is found in the map, its project name is used to look up the layer each
    ''' parameter is tied to.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try
                ' Created only once per instance. Later calls reuse the same utilities object.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                'get prog mgr. this includes open a new empty MXD
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' When no manager is found in the map, a new one loads ArcHydroTools.xml from the
                ' application path and returns the configuration node name used by every later
                ' lookup.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is read from the current map's element name and scopes the
                    ' layer lookups below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' The order of the Add calls into this array defines the index fields.
                Dim pParamArray As IArray = New esriSystem.Array

                'hardwired
                Dim pParamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                'initialize a first parameter

                pParamEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pParam As IGPParameter3

                'define the dialog

                '-------Start to populate object:

                'Watershed 

                pParam = New GPParameter
                Dim strMsg As String
                ' Every lookup in this getter passes the same layer type, geometry and ApHas
                ' arguments and changes only the tag name. strMsg collects any message that the
                ' lookup produces.
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Watershed", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ' Input parameters pass an empty first argument. Only the output parameter at
                ' index 8 passes strMsg in its place.
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_watershed_features", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_watershedIndex = 0

                'WatershedPoint
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WatershedPoint", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_watershedpoint_features", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_watershedPointIndex = 1

                'DrainageLine
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageline_features", _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_drainageLineIndex = 2

                'Catchment
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_catchmentIndex = 3

                'RawDEM
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_rawdem_raster", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_rawDEMIndex = 4

                ''Flow Direction Grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_flowDirIndex = 5

                ''Flow Acc Grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_accumulation_raster", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                m_flowAccIndex = 6

                ' Required numeric threshold with a starting value of 0. UpdateParameters fills it
                ' from the flow accumulation grid or from the area threshold.
                pParamEdit = ApConfigGP.GetGPParameterDouble(0, 0, "number_cells", "Number of cells to define small stream threshold", _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, -999, True, 0)

                pParamArray.Add(pParamEdit)
                m_cellsThresholdIndex = 7


                'Main Flow Path
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "MainFlowPath", strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ' The output parameter takes strMsg, left over from the MainFlowPath lookup just
                ' above, as its first argument.
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer(strMsg, pApLayer, "out_mainflowpath_features", _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParamEdit)
                ' The output comes at index 8, between the required cells threshold and the
                ' optional area threshold, so the optional parameter stays last.
                m_mainFlowPathIndex = 8

                ' Optional counterpart of the cells threshold, expressed in square kilometres.
                ' UpdateParameters converts between the two.
                pParamEdit = ApConfigGP.GetGPParameterDouble(0, 0, "area_sqkm", "Area SqKm to define small stream threshold", _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                             ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)

                pParamArray.Add(pParamEdit)
                m_areaThresholdIndex = 9


                Return pParamArray
            Catch ex As Exception
                ' After logging, the getter returns Nothing. A caller then holds no parameter
                ' definitions, and the index fields keep whatever values were already assigned.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers on every exit, whether or not an
                ' exception occurred.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' Any exception is turned into a single error message instead of being thrown to the
        ' caller.
        Try
            ' Makes sure the definitions, the index fields and m_gpUtilities exist before
            ' UpdateParameters reads values by index.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' Values are rewritten only when the framework asks for updates.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            'Use the IGPUtilities to perform basic geoprocessing layer checks on values entered by the user 
            Dim editMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Check for additional update and messaging that cannot be handled by the basic geoprocessing layer check
            UpdateMessages(paramvalues, envMgr, editMessages)

            ' The messages from InternalValidate come back unchanged, because UpdateMessages adds
            ' nothing to them.
            Return editMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Severity-2 error built from the exception message.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ' Every failure is logged only. No message reaches the user, and the steps after the
        ' failing one are skipped.
        Try
            ' Replaces the stored definitions with the current values, so later InternalValidate
            ' calls check against these values.
            m_parameters = paramvalues

            'create apLayers and associate to the gp parameters
            Dim pApLayers As New ApLayers

            '-------Start to create tables for the output 
            Dim pApLayer As ApLayer
            Dim pApLayerNew As ApLayer, pApField As ApField

            ' Describes the output schema: HYDROID and DRAINID marked Must. It is used only to
            ' find the configured MainFlowPath layer by its tag name.
            pApLayerNew = pApLayers.Create("MainFlowPath", False)
            With pApLayerNew.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)

            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)

            'Main Flow Path output
            Dim pParam As IGPParameter = paramvalues.Element(m_mainFlowPathIndex)
            Dim pParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            ' Field and output properties are set only after the user has given an output.
            If Not pParamValue.IsEmpty Then
                pApLayerNew = pApLayers.GetApLayerByTagName("MainFlowPath")
                Dim strMsg As String = ""
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerNew.TagName, strMsg, True, _
                                                            ApLayer.ApLayerType.Undefined, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                            ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ' Attaches the fields of the configured MainFlowPath layer to the output
                ' parameter.
                ApConfigGP.UpdateGPParameterWithFields(pParam, pApLayer)

                Dim pParamWatershed As IGPParameter = paramvalues.Element(m_watershedIndex)
                Dim pParamValueWatershed As IGPValue = m_gpUtilities.UnpackGPValue(pParamWatershed)
                ' Output properties are derived from the watershed input through the environment
                ' manager, then packed back into the output parameter.
                If Not pParamValueWatershed.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pParamValueWatershed, pParamValue)
                    ''Call the function that will set the output oarameters property  
                    m_gpUtilities.PackGPValue(pParamValue, pParam)
                End If

            End If


            '-------Start to create tables for work

            'create work table with output

            Dim pParamCellsThreshold As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_cellsThresholdIndex)
            Dim pParamValueCellsThreshold As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParamCellsThreshold)
            ' CDbl throws on empty or non-numeric text. The Catch below then logs the error and
            ' the threshold synchronisation is skipped.
            Dim cellsThreshold As Double = CDbl(pParamValueCellsThreshold.GetAsText)

            Dim pParamAreaThreshold As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_areaThresholdIndex)
            Dim pParamValueAreaThreshold As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParamAreaThreshold)
            Dim areaThreshold As Double = CDbl(pParamValueAreaThreshold.GetAsText)

            ''use the number of cells in acc grid to create the threshold and show
            Dim pFlowAccGrid As IRaster
            Dim pParamFlowAccGrid As IGPParameter = paramvalues.Element(m_flowAccIndex)
            Dim pPararmFlowAccGridVariable As IGPValue = m_gpUtilities.UnpackGPValue(pParamFlowAccGrid)
            ' DecodeRaster gives Nothing when no raster is set. In that case both thresholds are
            ' left as entered.
            pFlowAccGrid = m_gpUtilities.DecodeRaster(pPararmFlowAccGridVariable)

            If Not pFlowAccGrid Is Nothing Then
                Dim pGeoDataset As IGeoDataset = pFlowAccGrid
                Dim strMsg As String
                Dim maxValue As Double, meancellsize As Double
                ' Mean cell size in the raster's linear units. The next call converts those units
                ' to metres.
                meancellsize = RasterHelper.GetMeanCellSize(pFlowAccGrid, strMsg)
                Dim mapunit_value As Double = GDBHelper.ReturnMetersPerLinearUnit(pGeoDataset, strMsg)
                Dim RasterStatistics As IRasterStatistics = RasterHelper.GetRasterStatistics(pFlowAccGrid, strMsg)
                If Not RasterStatistics Is Nothing Then
                    ' maxValue stays 0 when no statistics are available, so the default thresholds
                    ' below become 0.
                    maxValue = RasterStatistics.Maximum
                End If

                ' Cell area in square kilometres. For example, 30 unit cells with 1 metre per unit
                ' give (1*30)^2 = 900 m², which is 0.0009 km².
                Dim cell_area As Double = ((mapunit_value * meancellsize) ^ 2) / 1000000
                ' A zero or negative cell area leaves both thresholds untouched and avoids
                ' dividing by zero.
                If cell_area > 0 Then
                    ' An altered area takes precedence over an altered cell count. With 0.0009 km²
                    ' cells, 5 km² becomes 5 / 0.0009 = 5555.6, formatted as the whole number
                    ' "5556".
                    If pParamAreaThreshold.Altered Then
                        'convert to cells using cellsize
                        pParamValueCellsThreshold.SetAsText(Format(areaThreshold / cell_area, "0"))
                        m_gpUtilities.PackGPValue(pParamValueCellsThreshold, pParamCellsThreshold)
                    ElseIf pParamCellsThreshold.Altered Then
                        ' Converts cells to area. For example, 1000 cells at 0.0009 km² gives
                        ' "0.900000".
                        pParamValueAreaThreshold.SetAsText(Format(cellsThreshold * cell_area, "0.000000"))
                        m_gpUtilities.PackGPValue(pParamValueAreaThreshold, pParamAreaThreshold)
                    Else
                        ' When neither threshold was edited, both default to 1% of the largest
                        ' flow accumulation. For example, a maximum of 2,000,000 gives 20000
                        ' cells, which at 0.0009 km² is 18 km².
                        pParamValueCellsThreshold.SetAsText(CStr(CLng(maxValue * 0.01)))
                        m_gpUtilities.PackGPValue(pParamValueCellsThreshold, pParamCellsThreshold)

                        ' Uses the same CLng-rounded cell count as above, so the default area
                        ' matches the default cell count exactly.
                        pParamValueAreaThreshold.SetAsText(Format(CLng(maxValue * 0.01) * cell_area, "0.000000"))
                        m_gpUtilities.PackGPValue(pParamValueAreaThreshold, pParamAreaThreshold)
                    End If
                End If

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' No messages are added beyond those from InternalValidate.
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ' Runs the function
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Each helper returns its problems in strMsg. A non-empty value after a call is treated as
        ' failure: it is added as an error and Execute stops.
        Dim strMsg As String
        ' Declared outside the Try block so that the Finally block can release it.
        Dim pSpatialReference As ISpatialReference
        Try


            'check the requirments

            RasterHelper.CheckSpatialAnalystLicense(strMsg)
            ' Stops before any parameter is read when the Spatial Analyst license is not
            ' available.
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            Dim loErrorLevel As Long = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity


            'The main code goes here
            'create temporary layers, these layers can be used here as local layers
            'get workspace from dataset

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Same program manager resolution as in ParameterInfo: the one in the map is used,
            ' otherwise a new one loads ArcHydroTools.xml.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pProgDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            ''name the fields
            '-------Start to create tables for work



            Dim pParamWatershed As IGPParameter = paramvalues.Element(m_watershedIndex)
            ' Every value is read through the index fields set in ParameterInfo.
            Dim pParamValueWatershed As IGPValue = m_gpUtilities.UnpackGPValue(pParamWatershed)


            Dim pParamWatershedPoint As IGPParameter = paramvalues.Element(m_watershedPointIndex)
            Dim pParamValueWatershedPoint As IGPValue = m_gpUtilities.UnpackGPValue(pParamWatershedPoint)

            Dim pParamDrainageLine As IGPParameter = paramvalues.Element(m_drainageLineIndex)
            Dim pParamValueDrainageLine As IGPValue = m_gpUtilities.UnpackGPValue(pParamDrainageLine)



            Dim pParamCatchment As IGPParameter = paramvalues.Element(m_catchmentIndex)
            Dim pParamValueCatchment As IGPValue = m_gpUtilities.UnpackGPValue(pParamCatchment)

            Dim pParamRawDEM As IGPParameter = paramvalues.Element(m_rawDEMIndex)
            Dim pParamValueRawDEM As IGPValue = m_gpUtilities.UnpackGPValue(pParamRawDEM)

            Dim pParamFlowDirGrid As IGPParameter = paramvalues.Element(m_flowDirIndex)
            Dim pParamValueFlowDirGrid As IGPValue = m_gpUtilities.UnpackGPValue(pParamFlowDirGrid)

            pParamFlowDirGrid = paramvalues.Element(m_flowDirIndex)
            pParamValueFlowDirGrid = m_gpUtilities.UnpackGPValue(pParamFlowDirGrid)

            Dim pParamFlowAccGrid As IGPParameter = paramvalues.Element(m_flowAccIndex)
            Dim pParamValueFlowAccGrid As IGPValue = m_gpUtilities.UnpackGPValue(pParamFlowAccGrid)

            Dim pParamMainFlowPath As IGPParameter = paramvalues.Element(m_mainFlowPathIndex)
            Dim pParamValueMainFlowPath As IGPValue = m_gpUtilities.UnpackGPValue(pParamMainFlowPath)

            Dim pParamCellsThreshold As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_cellsThresholdIndex)
            ' Only the cell count is passed on. The area threshold matters only through the
            ' synchronisation done in UpdateParameters.
            Dim pCellsThreshold As Double = CDbl(m_gpUtilities.UnpackGPValue(pParamCellsThreshold).GetAsText)


            ''-------End of temporary Work Datasets

            '-------Start to stream processing

            'Create all sorts of Hyrdo Layers and associate to layers
            'input


            ''
            Dim pAhcApLayerHt As New Hashtable
            ' Layer descriptions and parameter values are keyed by the same tag names, so
            ' GetApLayersByGPValueCollection can pair them. Hashtable.Add throws if a tag is added
            ' twice.
            Dim pApLayers As New ApLayers

            ' Input feature layers are created with True and list their fields as Need. The output
            ' further down uses False and Must.
            Dim pApLayerNew As ApLayer = pApLayers.Create("Watershed", True)
            With pApLayerNew.Fields
                Dim pApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueWatershed)

            pApLayerNew = pApLayers.Create("WatershedPoint", True)
            With pApLayerNew.Fields
                Dim pApField As ApField = .Create("DRAINID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueWatershedPoint)

            ' The drainage line must provide the identifier, node and drainage area fields listed
            ' here.
            pApLayerNew = pApLayers.Create("DrainageLine", True)
            With pApLayerNew.Fields
                Dim pApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FROMNODE", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TONODE", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINAREA", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueDrainageLine)

            pApLayerNew = pApLayers.Create("Catchment", True)
            With pApLayerNew.Fields
                Dim pApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueCatchment)

            ' Raster inputs are registered without any fields.
            pApLayerNew = pApLayers.Create("RawDEM", True)
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueRawDEM)

            pApLayerNew = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueFlowDirGrid)


            pApLayerNew = pApLayers.Create("FlowAccGrid", True)
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueFlowAccGrid)

            ''input output
            pApLayerNew = pApLayers.Create("MainFlowPath", False, ApLayer.ApLayerType.shp_Polyline, _
                                            ApLayer.ApLayerCreation.OutPut)
            With pApLayerNew.Fields
                Dim pApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayerNew, pApLayerNew.TagName)
            pAhcApLayerHt.Add(pApLayerNew.TagName, pParamValueMainFlowPath)


            ''get spatial reference from the watershed
            pSpatialReference = CType(pParamValueWatershed, IDEGeoDataset).SpatialReference
            Dim strInfo As String = ""
            ' Replaces the descriptions with layers resolved against the given values and the
            ' spatial reference. A non-empty strMsg means the resolution failed.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pAhcApLayerHt, strMsg, pSpatialReference, strInfo, False)

            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If
            ''do the work
            Dim pProDebuglevel As Integer = ApConfigBasic.ProgDebugLevel

            ' The flow path computation itself is done here, using the resolved layers, the cell
            ' threshold, the debug level and the cancel tracker. Failures come back in strMsg.
            ExtractParams.MainFlowPath(pApLayers, pCellsThreshold, pProDebuglevel, trackcancel, message, strMsg)

            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            '=========================================================


            ''Add output to Map -- the Arc 9.0 way
            If m_gpUtilities.CanAddToMap = True Then
                If m_geoProcessor.AddOutputsToMap = True Then

                    pApLayerNew = pApLayers.GetApLayerByTagName("MainFlowPath")

                    ' A feature layer value is built from the created feature class path and
                    ' packed into the output parameter before it is added to the map under the
                    ' layer's name.
                    pParamValueMainFlowPath = m_gpUtilities.CreateParameterValue(pApLayerNew.FullDataPathFC, _
                                        New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, _
                                        ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pParamValueMainFlowPath, pParamMainFlowPath)
                    m_gpUtilities.AddToMap(pParamValueMainFlowPath, pApLayerNew.Name, False, Nothing)
                    ' Afterwards the output parameter's text holds the full feature class path.
                    pParamMainFlowPath.Value.SetAsText(pApLayerNew.FullDataPathFC)
                End If
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, not only its message, is reported as the error.
            message.AddError(2, ex.ToString)
        Finally
            If pSpatialReference IsNot Nothing Then
                ' The spatial reference is released on every exit path, including early returns
                ' and exceptions.
                ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If
        End Try
    End Sub
#End Region

End Class
