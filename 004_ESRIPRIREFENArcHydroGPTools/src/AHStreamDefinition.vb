' Defines a geoprocessing tool that builds a stream raster from a flow accumulation raster, using
' a cell-count threshold that can also be entered as an area in square kilometres. ParameterInfo
' builds four parameters and records their positions in the index fields, which UpdateParameters
' and Execute then use to read the value array. m_iInitTool starts at -9999, so the first
' parameter build uses placeholder layers and caches them. The first UpdateParameters call sets it
' to 0, rebuilds the parameters from the Arc Hydro project configuration and seeds the empty
' values. UpdateParameters also keeps the two thresholds in step and stores the raster's meters
' per linear unit, which Execute checks before running ArcHydroOp.StreamDefinition and adding the
' result to the map.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.XDETools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ArcMapUI

Public Class AHStreamDefinition
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    '--create the Geoprocessor object that allows us to execute the GPTools 
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

    '--the Geoprocessing utilities allow us to manage GP values _ 
    '  get information about parameters and other functionalities
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    ''' <summary>
    ''' Holds the ParameterInfo array until UpdateParameters replaces it with the live value array,
    ''' and Execute passes whichever is current to InternalValidate as the parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "StreamDefinition_archydro.xml"
    Private m_helpContextID As Long = 60030015
    Private m_ahdName As String  'ArcHydroTools.xml path
    Private m_ahProjName As String 'the Arc Hydro project name in the Arc Map
    Private m_apProgMgr As ApProgworkMgr   'ArcHydroTools.xml Progress Work Manager
    Private m_configNodeName As String 'the project NodeName in the ArcHydroTools.xml
    ''' <summary>
    ''' The four index fields are set only when ParameterInfo runs and must match the order of its
    ''' Add calls: 0 flow accumulation, 1 cell count, 2 stream output, 3 area. Until then they all
    ''' read 0.
    ''' </summary>
    Private m_flowAccIndex As Integer
    Private m_streamIndex As Integer
    Private m_cellsThresholdIndex As Integer
    Private m_areaThresholdIndex As Integer
    ''' <summary>
    ''' Any non-zero value makes ParameterInfo build placeholder layers and cache the array; 0 makes
    ''' it resolve layers from the project configuration on every call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    Private m_parametersInit As IArray
    ''' <summary>
    ''' Set by UpdateParameters from the flow accumulation raster. A positive value enables the
    ''' cell/area conversion, and a negative value disables the area parameter and is rejected by
    ''' Execute when the cell count is 0.
    ''' </summary>
    Private m_metersPerLinearUnit As Double = 0

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            '--name of the tool
            Return "StreamDefinition"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            '--display name for the tool
            Return "Stream Definition"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            '--use the IGPFunctionFactory to get the IName 
            Dim pGPFunctionFactory2 As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()
            ' The factory is asked for the same name string that Name returns, so both must stay
            ' identical.
            Return pGPFunctionFactory2.GetFunctionName("StreamDefinition")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        '--we have no renderers for the output for this tool
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            '--enter the help context id from the chm file for this tool 
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports a license; the Spatial Analyst license is checked at the start of Execute
        ' instead.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            '--prepare metadata file for this tool
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            '--we don't have an optional dialog for this tool 
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' In configured mode the project manager already loaded in the map is reused.
                ' Otherwise a new one loads ArcHydroTools.xml from the application path, and the
                ' node name it returns becomes m_configNodeName for the layer lookups below.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                    End If
                    m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The project name comes from the map element, so GetApLayer reads the
                        ' defaults of the project tied to the current map.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In placeholder mode a second call returns the cached array, so callers get
                    ' the same parameter objects each time.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If
                '--define the Array
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                '--flowAcc
                Dim flowAcc As IGPParameter = New GPParameterClass
                Dim flowAccPath As String
                Dim flowAccLayer As ApLayer
                ' In configured mode the layer and its path are looked up in the project by the
                ' tag "FlowAccGrid". Otherwise the layer is only a raster layer carrying the tag.
                If m_iInitTool = 0 Then
                    flowAccLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", flowAccPath, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Else
                    flowAccLayer = New ApLayer
                    flowAccLayer.TagName = "FlowAccGrid"
                    flowAccLayer.LayerType = ApLayer.ApLayerType.RasterLayer
                End If
                ' The input parameter is built with an empty path, while the stream output below
                ' receives streamGridPath.
                flowAcc = GetGPParameterFromApLayer("", flowAccLayer, "Input_Flow_Accumulation_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(flowAcc)
                ' UpdateParameters and Execute index paramvalues by these fields, so moving an Add
                ' call means updating its index.
                m_flowAccIndex = 0
                '--cellsThreshold
                Dim cellsThreshold As IGPParameter
                ' The cell count starts at 0, which UpdateParameters treats as unset and replaces
                ' with 1% of the raster maximum.
                cellsThreshold = GetGPParameterDouble(0, 0, "Number_of_cells_to_define_stream", "Number of cells to define stream", _
                  esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                  -999, True, m_iInitTool)
                parameterArray.Add(cellsThreshold)
                m_cellsThresholdIndex = 1

                '--streamGrid
                Dim streamGrid As IGPParameter = New GPParameterClass
                Dim streamGridPath As String
                Dim streamGridLayer As ApLayer
                If m_iInitTool = 0 Then
                    streamGridLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", streamGridPath, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Else
                    streamGridLayer = New ApLayer
                    streamGridLayer.TagName = "StreamGrid"
                    streamGridLayer.LayerType = ApLayer.ApLayerType.RasterLayer
                End If
                streamGrid = GetGPParameterFromApLayer(streamGridPath, streamGridLayer, "Output_Stream_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(streamGrid)
                m_streamIndex = 2
                '--areaThreshold
                Dim areaThreshold As IGPParameter
                ' The area is optional because it is only a second view of the cell count, derived
                ' through the raster's cell size and units.
                areaThreshold = GetGPParameterDouble(0, 0, "Area_Sqkm_to_define_stream", "Area Sqkm to define stream", _
                  esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, _
                  -999, True, m_iInitTool)
                parameterArray.Add(areaThreshold)
                m_areaThresholdIndex = 3

                ' Only the placeholder array is cached; configured mode rebuilds the array so that
                ' project defaults are read fresh.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = parameterArray
                End If
                Return parameterArray
            Catch ex As Exception
                ' After an exception the getter falls through and returns Nothing; Validate would
                ' then keep m_parameters as Nothing.
                Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' The finally block forces a full collection and waits for finalizers after every
                ' build, whether it succeeded or not.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The index fields are only valid after ParameterInfo has run, so it is called here
            ' before any value is read by index.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Derived values are written before InternalValidate, so the returned messages reflect
            ' the adjusted thresholds.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' An exception is turned into a single error message, so the dialog still receives a
            ' messages object.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pGPParam As IGPParameter
            Dim pParam As IGPValue
            Dim pOutPutParam As IGPValue

            ' On the first call the tool switches to configured mode and copies project default
            ' text into the values in order. It stops at the first value that already has text.
            ' For example, if the user already chose a flow accumulation raster at index 0,
            ' nothing is copied.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If (m_parameters Is Nothing) = False Then
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim pParam3 As IGPParameter3 = CType(paramvalues.Element(i), IGPParameter3)
                        Dim v As IGPValue = m_gpUtilities.UnpackGPValue(pParam3)
                        If v.GetAsText() <> "" Then Exit For
                        pGPParam = CType(m_parameters.Element(i), IGPParameter)
                        pParam = m_gpUtilities.UnpackGPValue(pGPParam)
                        v.SetAsText(pParam.GetAsText())
                        m_gpUtilities.PackGPValue(v, pParam3)
                    Next
                End If
            End If

            ' From here on m_parameters refers to the live values, which Execute later validates
            ' against.
            m_parameters = paramvalues
            pGPParam = CType(paramvalues.Element(m_flowAccIndex), IGPParameter)
            pParam = m_gpUtilities.UnpackGPValue(pGPParam)
            ' The output stream parameter's properties are derived from the input, so they are
            ' only updated when an input is present.
            If (pParam.IsEmpty = False) Then
                pGPParam = CType(paramvalues.Element(m_streamIndex), IGPParameter)
                pOutPutParam = m_gpUtilities.UnpackGPValue(pGPParam)
                UpdateOutputProperties(pEnvMgr, pParam, pOutPutParam)
                m_gpUtilities.PackGPValue(pOutPutParam, pGPParam)
            End If

            Dim thresholdCells As Double = 0
            pGPParam = CType(paramvalues.Element(m_cellsThresholdIndex), IGPParameter)
            pParam = m_gpUtilities.UnpackGPValue(pGPParam)
            ' Text that is not numeric leaves thresholdCells at 0, which the branches below treat
            ' as "no cell count yet".
            If IsNumeric(pParam.GetAsText()) Then _
                thresholdCells = pParam.GetAsText()

            Dim pGPParamAreaCr As IGPParameter = CType(paramvalues.Element(m_areaThresholdIndex), IGPParameter)
            Dim pParamAreaCr As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamAreaCr)
            Dim thresholdArea As Double
            If pParamAreaCr IsNot Nothing Then
                If IsNumeric(pParamAreaCr.GetAsText()) Then _
                    thresholdArea = pParamAreaCr.GetAsText()
            End If

            Dim pGPParamFlowAcc As IGPParameter = CType(paramvalues.Element(m_flowAccIndex), IGPParameter)
            Dim pParamFlowAcc As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamFlowAcc)
            ' Without a decodable flow accumulation raster, no threshold is derived or defaulted.
            Dim pRaster = m_gpUtilities.DecodeRaster(pParamFlowAcc)
            Dim strMessage As String
            If (pRaster IsNot Nothing) Then
                Dim pGeoDS As IGeoDataset = CType(pRaster, IGeoDataset)
                Dim origCellSize = RasterHelper.GetMeanCellSize(pRaster, strMessage)
                m_metersPerLinearUnit = GDBHelper.ReturnMetersPerLinearUnit(pGeoDS, strMessage)

                If pGPParamAreaCr IsNot Nothing Then
                    ' The area parameter stays enabled for zero or positive units and is disabled
                    ' when the unit value is negative.
                    CType(pGPParamAreaCr, IGPParameterEdit3).Enabled = (m_metersPerLinearUnit >= 0)
                End If

                ' If no statistics are available, paramFAGrMaxValue stays 0 and every default
                ' threshold derived from it is 0.
                Dim paramFAGrRstStd = RasterHelper.GetRasterStatistics(pRaster, strMessage)
                Dim paramFAGrMaxValue As Double
                If paramFAGrRstStd IsNot Nothing Then
                    paramFAGrMaxValue = paramFAGrRstStd.Maximum
                End If

                ' areaConversion is the square kilometres covered by one cell: a 30-unit cell with
                ' 1 meter per unit gives (1*30)^2/1000000 = 0.0009.
                If m_metersPerLinearUnit > 0 Then
                    Dim areaConversion = Math.Pow((m_metersPerLinearUnit *
                        origCellSize), 2) / 1000000
                    If areaConversion > 0 Then
                        ' Priority: an edited area wins, then an edited cell count, then a zero
                        ' cell count, then a newly chosen raster. An area of 0.9 gives 0.9/0.0009
                        ' = 1000 cells after rounding to a whole number. If the area rounds to 0
                        ' cells, the cell count is left unchanged.
                        If pGPParamAreaCr.Altered AndAlso Not pGPParamAreaCr.HasBeenValidated Then
                            If CDbl(Format(thresholdArea / areaConversion, "0")) > 0 Then
                                pParam.SetAsText(Format(thresholdArea / areaConversion, "0"))
                                m_gpUtilities.PackGPValue(pParam, pGPParam)
                            End If
                        ElseIf pGPParam.Altered AndAlso Not pGPParam.HasBeenValidated Then
                            If pParamAreaCr IsNot Nothing Then
                                pParamAreaCr.SetAsText(Format(thresholdCells * areaConversion, "0.000000"))
                                m_gpUtilities.PackGPValue(pParamAreaCr, pGPParamAreaCr)
                            End If
                        ElseIf thresholdCells = 0 Then
                            ' The default is 1% of the maximum flow accumulation, rounded to a
                            ' whole number. A maximum of 250000 gives 2500 cells and, at 0.0009,
                            ' an area of "2.250000".
                            Dim init_threshold As Long = CType(paramFAGrMaxValue * 0.01, Long)
                            pParam.SetAsText(init_threshold)
                            m_gpUtilities.PackGPValue(pParam, pGPParam)
                            pParamAreaCr.SetAsText(Format(init_threshold * areaConversion, "0.000000"))
                            m_gpUtilities.PackGPValue(pParamAreaCr, pGPParamAreaCr)
                        ElseIf pGPParamFlowAcc.Altered AndAlso Not pGPParamFlowAcc.HasBeenValidated Then
                            Dim init_threshold As Long = CType(paramFAGrMaxValue * 0.01, Long)
                            pParam.SetAsText(init_threshold)
                            m_gpUtilities.PackGPValue(pParam, pGPParam)
                            pParamAreaCr.SetAsText(Format(init_threshold * areaConversion, "0.000000"))
                            m_gpUtilities.PackGPValue(pParamAreaCr, pGPParamAreaCr)
                        End If
                    End If
                Else
                    ' Without a positive unit, no area can be derived, so the area text is cleared
                    ' and only the cell count is maintained by the same 1% rule.
                    pParamAreaCr.SetAsText("")
                    m_gpUtilities.PackGPValue(pParamAreaCr, pGPParamAreaCr)
                    If thresholdCells = 0 Then
                        Dim init_threshold As Long = CType(paramFAGrMaxValue * 0.01, Long)
                        pParam.SetAsText(init_threshold)
                        m_gpUtilities.PackGPValue(pParam, pGPParam)
                    ElseIf pGPParamFlowAcc.Altered AndAlso Not pGPParamFlowAcc.HasBeenValidated Then
                        Dim init_threshold As Long = CType(paramFAGrMaxValue * 0.01, Long)
                        pParam.SetAsText(init_threshold)
                        m_gpUtilities.PackGPValue(pParam, pGPParam)
                    End If
                End If
            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, _
        ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            Dim strMessage As String = ""
            ' A non-empty message from the license check means Spatial Analyst is unavailable, and
            ' the tool stops before doing any work.
            RasterHelper.CheckSpatialAnalystLicense(strMessage)
            If (strMessage <> "") Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            Dim bHasError As Boolean = False

            Dim pMessages As IGPMessages
            ' Validation here does not update values, so the thresholds stay exactly as entered or
            ' derived in UpdateParameters.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            If (pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bHasError = True
            End If
            ' The project manager is resolved again at run time, in the same way as in
            ' ParameterInfo, because Execute needs it for the layer lookups and for symbology.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            ' If the flow accumulation value is invalid, the project's configured FlowAccGrid
            ' layer is packed into the parameter instead. Validation is then repeated to see
            ' whether that fallback is accepted.
            If (pMessages.GetMessage(m_flowAccIndex).IsError) Then
                Dim pGPParamFlowAcc As IGPParameter = CType(paramvalues.Element(m_flowAccIndex), IGPParameter)
                Dim pParamFlowAcc As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamFlowAcc)
                Dim flowAccPath As String
                Dim flowAccLayer As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", flowAccPath, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                Dim pGPValue As IGPValue = GPValueFromApLayer(flowAccPath, flowAccLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParamFlowAcc)
                bHasError = True
            End If

            If bHasError Then pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' The flag is reset after revalidation, so only the final messages below decide
            ' whether Execute stops.
            bHasError = False
            If (pMessages.GetMessage(m_flowAccIndex).IsError) Then
                message.AddError(2, "Input_Flow_Accumulation_Raster not defined properly.")
                bHasError = True
            End If

            ' The optional area parameter is not checked; only the cell count reaches the
            ' operation.
            If (pMessages.GetMessage(m_cellsThresholdIndex).IsError) Then
                bHasError = True
                message.AddError(2, "Number_of_cells_to_define_stream not defined properly.")
                bHasError = True
            End If

            If (pMessages.GetMessage(m_streamIndex).IsError) Then
                bHasError = True
                message.AddError(2, "Output_Stream_Raster not defined properly.")
            End If

            If (bHasError = True) Then
                Exit Sub
            End If

            Dim pGPParam0 As IGPParameter = CType(paramvalues.Element(m_flowAccIndex), IGPParameter)
            Dim pParam0 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam0)

            Dim pGPParam As IGPParameter = CType(paramvalues.Element(m_cellsThresholdIndex), IGPParameter)
            Dim pParam As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            ' The cell count text is converted implicitly to Double, and this value alone is
            ' passed to StreamDefinition.
            Dim areaCells As Double = pParam.GetAsText()

            ' The unit value comes from the last UpdateParameters run on this instance; a negative
            ' value with a zero cell count is refused.
            If areaCells = 0 AndAlso m_metersPerLinearUnit < 0 Then
                message.AddError(2, "Number of cells greater than 0" & _
                    " is needed for a non-projected dataset.")
                Exit Sub
            End If

            Dim pGPParam2 As IGPParameter = CType(paramvalues.Element(m_streamIndex), IGPParameter)
            Dim pParam2 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam2)

            ' aoInput maps each tag name to its GP value, and ProcLayers describes the layers:
            ' FlowAccGrid as an input and StreamGrid as a new raster layer.
            ' GetApLayersByGPValueCollection resolves both against the project, and any message
            ' aborts the run.
            Dim aoInput As New Hashtable
            Dim ProcLayers As New ApLayers
            Dim pApLayer As ApLayer


            pApLayer = ProcLayers.Create("FlowAccGrid", True)
            ProcLayers.Add(pApLayer, pApLayer.TagName)
            aoInput.Add(pApLayer.TagName, pParam0)

            pApLayer = ProcLayers.Create("StreamGrid", False, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.NewLayer)
            ProcLayers.Add(pApLayer, pApLayer.TagName)
            aoInput.Add(pApLayer.TagName, pParam2)
            Dim pApLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ProcLayers, aoInput, strMessage, Nothing, "", False)
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If
            '--delete the output if it exists
            If (m_geoProcessor.OverwriteOutput = True) Then
                If m_gpUtilities.Exists(pParam2) Then
                    m_gpUtilities.Delete(pParam2)
                End If
            End If

            ' The stream definition itself runs here; it reports failure through strMessage, which
            ' is turned into a tool error.
            ArcHydroOp.StreamDefinition(pApLayers, areaCells, trackcancel, message, strMessage)

            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            ' The output layer is fetched by tag after the run, so its path and name are the ones
            ' the operation actually used.
            Dim streamApLayer As ApLayer = pApLayers.GetApLayerByTagName("StreamGrid")

            If Me.m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                ' The output parameter is repacked as a raster layer value at the produced path,
                ' so the map layer and the parameter text both point at the created raster before
                ' symbology is applied.
                pParam2 = m_gpUtilities.CreateParameterValue(streamApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pParam2, pGPParam2)
                m_gpUtilities.AddToMap(pParam2, streamApLayer.Name, False, Nothing)
                ApplySymbology(m_apProgMgr, streamApLayer)
                pGPParam2.Value.SetAsText(streamApLayer.FullDataPathFC)
            End If
        Catch ex As Exception
            ' Any exception during execution is reported to the caller as an error with its full
            ' text rather than written to the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region

End Class
