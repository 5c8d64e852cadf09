' Wraps the LevelDEM hydro operation as a geoprocessing tool. It takes a raw DEM raster, a lake
' feature class, an optional fill-elevation field and an optional offset, and writes an output
' raster. The framework calls ParameterInfo to build the five parameters and Validate (which calls
' UpdateParameters and UpdateMessages) while the dialog is edited, then calls Execute to run the
' tool. ParameterInfo records each parameter's position in index fields that the other methods
' read. The m_iInitTool flag switches it between a bare, cached parameter list and one filled from
' the configuration loaded through ApProgworkMgr. Execute refills missing inputs from that
' configuration, resolves the layers, derives the integer and Z factors, runs the operation and
' adds the output to the map when allowed.
Imports ESRI.PRIREFEN.WshpTools.ApExtension
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Public Class AHLevelDEM
    Implements IGPFunction2
    Private m_metaDataFile As String = "LevelDEM_archydro.xml"
    ' the metadata that appears as tips in the toolbox

    Private m_helpContextID As Long = 60030020 ' Use this to link to help --- this is the context id of your topic.

    ''' <summary>
    ''' Shared helper for unpacking, packing, validating, deleting and adding values to the map;
    ''' ParameterInfo recreates it if it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Parameters that validation runs against: ParameterInfo's result until UpdateParameters
    ''' replaces it with the live parameter array from the dialog.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Read only for its OverwriteOutput and AddOutputsToMap settings in Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass

    ''' <summary>
    ''' Path of the configuration XML, set only when no configuration is found in the map and it is
    ''' loaded from the application folder instead.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Project name taken from the map element when a configuration is found in the map; otherwise
    ''' it keeps its previous value and is passed as is to every layer lookup.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager reloaded by ParameterInfo in configured mode and by Execute;
    ''' UpdateParameters uses whichever instance was loaded last.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name passed to GetProgMgrInMap, replaced by the node returned from LoadXml when the XML
    ''' is loaded from disk.
    ''' </summary>
    Private m_configNodeName As String

#Region "properties"
    ''' <summary>
    ''' Positions in the parameter array, assigned by ParameterInfo as 0 through 4; Execute,
    ''' UpdateMessages and UpdateParameters index paramvalues with them, so ParameterInfo must have
    ''' run first or every one of them is still 0.
    ''' </summary>
    Private m_LakeIndex As Integer
    Private m_LevelDEMIndex As Integer
    Private m_RawDEMIndex As Integer
    Private m_LevelElevFieldIndex As Integer
    Private m_LevelElevOffsetIndex As Integer

    ''' <summary>
    ''' Mode flag: any nonzero value (initially -9999) makes ParameterInfo build bare parameters and
    ''' cache them; UpdateParameters sets it to 0 once, after which ParameterInfo rebuilds the
    ''' parameters from the configuration on each call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the bare parameter list, returned by ParameterInfo while m_iInitTool is nonzero.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

#Region "Interface ArcGIS"

    ''' <summary>
    ''' COM identifiers used to register this class.
    ''' </summary>
    Public Const ClassId As String = "e5a25fe4-588b-4e1e-9fbf-13d31b2948d4"
    Public Const InterfaceId As String = "b3c6dc4b-316f-4584-9995-5927d3501e1c"
    Public Const EventsId As String = "aea990fa-eebc-4749-8df1-bae035e4dfae"


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "LevelDEM"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Level DEM"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the function name through the tool factory, using the same "LevelDEM" key that Name
    ''' returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factoryName.GetFunctionName("LevelDEM"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' Reports licensed unconditionally; the Spatial Analyst license is checked at the start of
    ''' Execute instead, where a failure becomes an error message.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Builds the five parameters in a fixed order and records their positions. With m_iInitTool
    ''' nonzero it returns the cached list if there is one; otherwise each input is built from an
    ''' ApLayer that carries only a tag and a layer type. With m_iInitTool at 0 it loads the
    ''' configuration first and builds each input from the configured layer for its tag, so defaults
    ''' come from the project. On an exception the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_iInitTool = 0 Then
                    'Pick up map document and project name
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    ' Looks for a configuration already held by the map; if there is none, a new
                    ' manager loads ArcHydroTools.xml from the application path and the node name
                    ' it returns replaces m_configNodeName.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The map's element name serves as the project name used to pick the
                        ' project's layers from the configuration.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pInputRaw As IGPParameterEdit3 = New GPParameter
                Dim pOutPara As IGPParameterEdit3 = New GPParameter
                Dim sOutputName As String
                If m_iInitTool = 0 Then
                    Dim pApLayer As ApLayer
                    ' The two input parameters pass an empty string as their first argument; only
                    ' the output parameter below is given whatever sOutputName holds after the
                    ' LevelDEM lookup.
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sOutputName, True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                    pInputRaw = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Raw_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                Else
                    ' Bare mode sets only the tag and layer type, so no configuration is needed to
                    ' describe the parameter.
                    Dim pSinkApLayer As New ApLayer
                    pSinkApLayer.TagName = "RawDEM"
                    pSinkApLayer.LayerType = ApLayer.ApLayerType.apSinkRaster
                    pInputRaw = ApConfigGP.GetGPParameterFromApLayer("", pSinkApLayer, "Input_Raw_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                End If

                parameterArray.Add(pInputRaw)
                m_RawDEMIndex = 0
                Dim pInputFeature As IGPParameterEdit3

                If m_iInitTool = 0 Then
                    Dim pApLayer As ApLayer
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", sOutputName, True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                    pInputFeature = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Lake_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                Else
                    Dim pSinksApLayer As New ApLayer
                    pSinksApLayer.TagName = "Lake"
                    pSinksApLayer.LayerType = ApLayer.ApLayerType.apSinksPolygon
                    pInputFeature = ApConfigGP.GetGPParameterFromApLayer("", pSinksApLayer, "Input_Lake_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                End If

                parameterArray.Add(pInputFeature)
                m_LakeIndex = 1

                Dim pOuputRaster As IGPParameterEdit3
                If m_iInitTool = 0 Then
                    Dim pSinkDEMApLayer As ApLayer
                    pSinkDEMApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LevelDEM", sOutputName, True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                    pOuputRaster = ApConfigGP.GetGPParameterFromApLayer(sOutputName, pSinkDEMApLayer, "Output_Level_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                Else
                    Dim pSinkDemApLayer As New ApLayer
                    pSinkDemApLayer.TagName = "LevelDEM"
                    pSinkDemApLayer.LayerType = ApLayer.ApLayerType.apSinkRaster
                    pOuputRaster = ApConfigGP.GetGPParameterFromApLayer(sOutputName, pSinkDemApLayer, "Output_Level_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                End If
                parameterArray.Add(pOuputRaster)
                m_LevelDEMIndex = 2

                Dim pPara As IGPParameterEdit3
                ' Optional numeric field whose candidate fields come from the lake parameter
                ' through the dependency on Input_Lake_Feature_Class; that name must stay in step
                ' with the lake parameter's name.
                pPara = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "Input Fill_Elevation_Field__Linear_Unit_", "Input Fill Elevation Field (Linear Unit)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pPara.AddDependency("Input_Lake_Feature_Class")
                parameterArray.Add(pPara)
                m_LevelElevFieldIndex = 3
                ' Optional offset, default 0 with Double.MinValue as its lower bound; Execute
                ' falls back to 0 whenever the offset is empty or not numeric.
                pPara = ApConfigGP.GetGPParameterDouble(0, Double.MinValue, "Fill_Elevation_Offset_in_Linear_Unit", "Fill Elevation Offset in Linear Unit", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999, True, m_iInitTool)
                parameterArray.Add(pPara)
                m_LevelElevOffsetIndex = 4

                ' Only the bare list is cached; configured lists are rebuilt on each call so they
                ' follow the current map and configuration.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameterArray
                End If

                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers whether the build succeeded or
                ' failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Called while the dialog is edited. It builds m_parameters on first use and lets
    ''' UpdateParameters fill defaults and derived values when updateValues is set. It then
    ''' validates and lets UpdateMessages clear a field error on the result.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' UpdateParameters runs before InternalValidate because it replaces m_parameters with
            ' paramvalues, so validation checks the updated values.
            If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

            ' m_gpUtilities is created with the function, so no earlier call is needed. Any
            ' exception is logged and returned as an error message.
            Dim result As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Me.UpdateMessages(paramvalues, envMgr, result)
            Return result
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the tool in order: license check, validation, refill of missing inputs from the
    ''' configuration, revalidation, resolution of all layers, factor derivation, deletion of an
    ''' existing output when overwriting, the LevelDEM operation, and finally adding the result to
    ''' the map. Every failure is reported through message and ends the run without raising.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim strErr As String

            ' CheckSpatialAnalystLicense reports a problem by leaving text in strErr; any
            ' non-empty text stops the run before the parameters are read.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Return
            End If

            ' Validates without updating values; any error-level message forces the second
            ' validation further down, even when no input gets refilled.
            Dim checkMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bUpdated As Boolean = False
            If (checkMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bUpdated = True
            End If

            ' Pick up map document and project name
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' The configuration is reloaded here so that layer lookups use the map's current
            ' state, with the same fallback to the XML in the application path as in
            ' ParameterInfo.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim sLayerMsg As String

            ' Message 0 belongs to the raw DEM parameter; when it is in error, the parameter is
            ' refilled with the RawDEM layer from the configuration. Positions 0 and 1 are used
            ' directly here and match m_RawDEMIndex and m_LakeIndex.
            If checkMessages.GetMessage(0).IsError Then
                Dim pParam As IGPParameter
                Dim pValue As IGPValue

                pParam = paramvalues.Element(0)
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim pPrjApLayer As ApLayer
                pPrjApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sLayerMsg, True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sLayerMsg, pPrjApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValue, pParam)
                bUpdated = True
            End If
            ' Same refill for the lake parameter at position 1, using the Lake layer from the
            ' configuration.
            If checkMessages.GetMessage(1).IsError Then
                Dim pParam As IGPParameter
                Dim pValue As IGPValue

                ' Pick up existing lake
                pParam = paramvalues.Element(1)
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim pLakeApLayer As ApLayer
                pLakeApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", sLayerMsg, True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sLayerMsg, pLakeApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValue, pParam)
                bUpdated = True
            End If
            ' Revalidates so that the checks below see the refilled values.
            If bUpdated Then
                checkMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Check to see if everything is kosher given the palayers passed in.
            ' If not abort
            bUpdated = False
            ' Only the two input parameters are checked here; if both are still in error, both
            ' messages are added before the run stops.
            If (checkMessages.GetMessage(0).IsError = True) Then
                message.AddError(2, "Input_Raw_DEM_Raster not defined properly.")
                bUpdated = True
            End If
            If (checkMessages.GetMessage(1).IsError = True) Then
                message.AddError(2, "Input_Lake_Features not defined properly.")
                bUpdated = True
            End If
            ' should abort if not successful

            If bUpdated Then
                Return
            End If


            Dim pGPPara As IGPParameter = paramvalues.Element(m_RawDEMIndex)
            Dim pRawDEM As IGPValue = m_gpUtilities.UnpackGPValue(pGPPara)
            pGPPara = paramvalues.Element(m_LakeIndex)
            Dim pInputFeature As IGPValue = m_gpUtilities.UnpackGPValue(pGPPara)
            Dim pGPParaLevelDEM As IGPParameter = paramvalues.Element(m_LevelDEMIndex)
            Dim pSinkDEM As IGPValue = m_gpUtilities.UnpackGPValue(pGPParaLevelDEM)
            pGPPara = paramvalues.Element(m_LevelElevFieldIndex)
            Dim pLevelElevField As IGPValue = m_gpUtilities.UnpackGPValue(pGPPara)
            pGPPara = paramvalues.Element(m_LevelElevOffsetIndex)
            Dim pLevelElevOffset As IGPValue = m_gpUtilities.UnpackGPValue(pGPPara)
            Dim dFromElevOffset As Double = 0
            ' Offset example: an empty value gives 0, the text "2.5" gives 2.5, and "abc" is not
            ' numeric and also gives 0.
            If Not pLevelElevOffset.IsEmpty Then
                If IsNumeric(pLevelElevOffset.GetAsText) Then
                    dFromElevOffset = CType(pLevelElevOffset.GetAsText, Double)
                End If
            End If
            Dim sFromElevField As String

            ' A missing field value becomes an empty string, which below means that no
            ' fill-elevation field was chosen.
            If pLevelElevField Is Nothing Then
                sFromElevField = ""
            Else
                sFromElevField = pLevelElevField.GetAsText()
            End If

            Dim tmpProgLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim htbParaName2GPVal As Hashtable
            Dim pLayersAll As ApLayers
            Dim pLyrs As ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields

            Dim pApField As ApField
            Dim sErrMsg As String

            ' Maps each layer tag to the GP value the user supplied, so that
            ' GetApLayersByGPValueCollection can resolve each tag in pLayersAll to a real layer.
            htbParaName2GPVal = New Hashtable

            pLayersAll = New ApLayers

            pApLayer = pLayersAll.Create("RawDEM", True)
            pLayersAll.Add(pApLayer, pApLayer.TagName)
            htbParaName2GPVal.Add(pApLayer.TagName, pRawDEM)


            pApLayer = pLayersAll.Create("Lake", True)
            pApFields = pApLayer.Fields
            ' LEVELELEV is always added to the lake layer description, and FILLELEV only when no
            ' fill-elevation field was chosen; for example, with field "ELEV" chosen, only
            ' LEVELELEV is added.
            If sFromElevField = "" Then
                pApField = pApFields.Create("FILLELEV", ApField.ApFieldMustExist.apFMExNew)
                pApFields.Add(pApField, pApField.TagName)
            End If
            pApField = pApFields.Create("LEVELELEV", ApField.ApFieldMustExist.apFMExNew)
            pApFields.Add(pApField, pApField.TagName)
            pLayersAll.Add(pApLayer, pApLayer.TagName)
            htbParaName2GPVal.Add(pApLayer.TagName, pInputFeature)

            ' The output layer is described with False as the second Create argument, unlike the
            ' two inputs, and gets no fields.
            pApLayer = pLayersAll.Create("LevelDEM", False)
            pApFields = pApLayer.Fields
            pLayersAll.Add(pApLayer, pApLayer.TagName)
            htbParaName2GPVal.Add(pApLayer.TagName, pSinkDEM)

            ' Resolves all three tags at once; a non-empty sErrMsg stops the run with that text as
            ' an error.
            pLyrs = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayersAll, htbParaName2GPVal, sErrMsg, Nothing, "", False)

            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            Dim sSinkElevFactor As String

            ' Integer factor read as text from the SinkEvaluation settings; an empty or
            ' non-numeric setting falls back to 1000, so "" or "x" become "1000" while "500" is
            ' kept.
            sSinkElevFactor = m_apProgMgr.GetFunctionParam(m_configNodeName, "SinkEvaluation", "IntegerFactor")
            sSinkElevFactor = IIf(sSinkElevFactor = "", 1000, sSinkElevFactor)
            sSinkElevFactor = IIf(IsNumeric(sSinkElevFactor), sSinkElevFactor, 1000)
            Dim dZElevFactor As Double

            ' The Z factor is derived from the raster behind the resolved RawDEM layer; if that
            ' reports an error, the text is shown with a warning and the run continues with a
            ' factor of 1.
            dZElevFactor = ApHydro.GDBHelper.ReturnZUnitFactorGP(CType(pLyrs.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer).Raster, message, sErrMsg)
            If sErrMsg <> "" Then
                message.AddMessage(sErrMsg)
                message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                dZElevFactor = 1
            End If

            ' When overwriting is on, an existing output is deleted first so the operation can
            ' recreate it.
            If (m_geoProcessor.OverwriteOutput = True) Then
                If m_gpUtilities.Exists(pSinkDEM) Then m_gpUtilities.Delete(pSinkDEM)
            End If

            ' Runs the operation with the resolved layers, both factors, the chosen field (empty
            ' when none), the offset and the cancel tracker; errors come back through sErrMsg and
            ' end the run.
            ApHydro.ArcHydroOp.LevelDEM(pLyrs, sSinkElevFactor, sFromElevField, dZElevFactor, dFromElevOffset, ApConfigBasic.ProgDebugLevel, trackcancel, message, sErrMsg)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If
            ' The output parameter is repointed to a raster layer value at the written path only
            ' when the output can be added to the map; otherwise it keeps the value the user
            ' entered.
            If m_gpUtilities.CanAddToMap Then
                'assign the raster to DEM
                pApLayer = pLyrs.GetApLayerByTagName("LevelDEM")
                pSinkDEM = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                                New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                'set the created value to gp parameter --out as output
                m_gpUtilities.PackGPValue(pSinkDEM, pGPParaLevelDEM)
                ' The layer is added under its configured name with the configured symbology only
                ' when the add-outputs setting is on; the parameter text is set to the path in
                ' either case.
                If m_geoProcessor.AddOutputsToMap = True Then
                    m_gpUtilities.AddToMap(pSinkDEM, pApLayer.Name, False)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                pGPParaLevelDEM.Value.SetAsText(pApLayer.FullDataPathFC)
            End If


        Catch ex As Exception
            ' The full exception text is reported as an error, so a failed run reaches the
            ' framework only through messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the message on the fill-elevation field parameter when it is an error with code 840
    ''' and the field value is empty or has blank text, so that the error does not stand when this
    ''' optional field is left empty. Other messages are untouched, and exceptions are only logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMessage As IGPMessage
            Dim pParam As IGPParameter
            Dim pValue As IGPValue

            pMessage = Messages.GetMessage(m_LevelElevFieldIndex)
            If pMessage.IsError Then
                If pMessage.ErrorCode = 840 Then
                    pParam = paramvalues.Element(m_LevelElevFieldIndex)
                    pValue = m_gpUtilities.UnpackGPValue(pParam)
                    If pValue.IsEmpty Then
                        Messages.ReplaceMessage(m_LevelElevFieldIndex, "")
                    ElseIf pValue.GetAsText = "" Then
                        Messages.ReplaceMessage(m_LevelElevFieldIndex, "")
                    End If
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Called from Validate when values may be updated. On its first call it switches the tool to
    ''' configured mode and prefills the dialog. On every call it adopts paramvalues as
    ''' m_parameters, derives output properties from the raw DEM and refreshes the lake parameter's
    ''' fields.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            Dim pOutParam As IGPParameter
            Dim pOutParamValue As IGPValue

            ' First-call step: once m_iInitTool is 0, ParameterInfo rebuilds the parameters from
            ' the configuration, and their texts are copied into empty dialog values in order.
            If m_iInitTool <> 0 Then
                'Set the internal tool flag
                m_iInitTool = 0

                'Set the internal m_parameters
                m_parameters = ParameterInfo

                'Update the internal parameters
                Dim pGPParam As IGPParameter3
                Dim pGPValue As IGPValue
                If Not m_parameters Is Nothing Then
                    ' The copy stops at the first value that already has text. If the raw DEM at
                    ' position 0 is already set, nothing is prefilled; if only the output at
                    ' position 2 is set, the two inputs are prefilled and the rest are left alone.
                    For i As Integer = 0 To m_parameters.Count - 1
                        pGPParam = CType(paramvalues.Element(i), IGPParameter3)
                        pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                        If pGPValue.GetAsText <> "" Then
                            Exit For
                        Else
                            pParam = m_parameters.Element(i)
                            pValue = m_gpUtilities.UnpackGPValue(pParam)
                            pGPValue.SetAsText(pValue.GetAsText)
                            m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                        End If
                    Next i
                End If
            End If

            'Set the internal m_parameters
            m_parameters = paramvalues

            ' Output properties are derived from the raw DEM and the environment only once a raw
            ' DEM is set, and the output value is repacked so the change reaches the dialog.
            Dim pPrjRaw As IGPValue
            pParam = paramvalues.Element(m_RawDEMIndex)
            pPrjRaw = m_gpUtilities.UnpackGPValue(pParam)

            If Not pPrjRaw.IsEmpty Then
                pOutParam = paramvalues.Element(m_LevelDEMIndex)
                pOutParamValue = m_gpUtilities.UnpackGPValue(pOutParam)

                ApConfigGP.UpdateOutputProperties(pEnvMgr, pPrjRaw, pOutParamValue)

                m_gpUtilities.PackGPValue(pOutParamValue, pOutParam)
            End If

            'Pick up the existing filled sinks
            Dim pLake As IGPValue
            ' With a lake chosen, a layer description that includes LEVELELEV is built and paired
            ' with the configured Lake layer, and UpdateGPParameterWithFields updates the lake
            ' parameter from the two.
            Dim pLakeApLayer As ApLayer
            pParam = paramvalues.Element(m_LakeIndex)
            pLake = m_gpUtilities.UnpackGPValue(pParam)
            If Not pLake.IsEmpty Then
                Dim pLayers As New ApLayers
                Dim pApLayer As ApLayer
                Dim pApFields As ApFields

                Dim pApField As ApField

                pApLayer = pLayers.Create("Lake", True)
                pApFields = pApLayer.Fields
                pApField = pApFields.Create("LEVELELEV", ApField.ApFieldMustExist.apFMExNew)
                pApFields.Add(pApField, pApField.TagName)
                pLayers.Add(pApLayer, pApLayer.TagName)
                pApLayer = pLayers.GetApLayerByTagName("Lake")

                ' This lookup relies on m_apProgMgr, m_configNodeName and m_ahProjName as left by
                ' the last ParameterInfo or Execute call.
                pLakeApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.apUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)

                ApConfigGP.UpdateGPParameterWithFields(pParam, pApLayer, pLakeApLayer)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Interface ESRI"
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function


    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region
End Class
