' Registers a geoprocessing tool that computes Green and Ampt excess rainfall. It turns
' subwatershed, soil, land-use and time-series tables into an output time-series table and can
' also export the result to an RAI folder. ParameterInfo builds the 19-entry parameter schema and
' records each entry's position in the index fields. Validate builds that schema on its first call
' and lets UpdateParameters fill the variable ID choices from the VariableDefinition table.
' Execute validates again, fills failing table inputs from the ArcHydroTools.xml configuration,
' and checks each table for its required fields before calling ArcHydroOp.GreenAmptExcessRainCalc.
' It then saves the coefficients back to the configuration, which ParameterInfo reads as defaults
' on the next run, so Validate must have run before Execute.
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' The three COM identifiers and the ProgId below are how COM clients create this class, so they
''' must stay fixed for existing registrations to keep resolving.
''' </summary>
<ComClass("f2c446a1-6d94-424a-a567-09c9fb6838df", "340a2733-e7e6-4a49-a4bb-c0805d9240c3", "7517fcfa-38ff-493b-a8de-934d395db10d")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptCalculation")> _
Public Class AHGreenAmptCalculation
    Implements IGPFunction2
    ''' <summary>
    ''' Created only inside ParameterInfo; Validate, Execute and UpdateParameters call it without a
    ''' null check, so ParameterInfo has to run before them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    Private m_progressDialogFactory As IGPProgressDialogFactory
    Private m_progressDialog2 As IGPDialog2
    ''' <summary>
    ''' Found from the open map by GetProgMgrInMap, or loaded from the application path's
    ''' ArcHydroTools.xml when no map manager exists; ParameterInfo and Execute both refresh it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Full path of the configuration file, set only when the file is loaded from the application
    ''' path; Execute uses its folder to place the default RAI directory.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Name of the map element in the active document; it stays unset when the program manager had
    ''' to be loaded from XML rather than found in the map.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apGlobName As String
    ''' <summary>
    ''' Returned by LoadXml and passed to every configuration lookup; on the very first call to
    ''' GetProgMgrInMap it has not been assigned yet.
    ''' </summary>
    Private m_configNodeName As String
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_geoProcessor As IGeoProcessor2
    ''' <summary>
    ''' First holds the schema from ParameterInfo; UpdateParameters then replaces it with the live
    ''' values array, and Execute validates against whichever is current.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Each index field is set in ParameterInfo to the position of its parameter in the array;
    ''' Execute reads elements by literal positions 0 to 18 instead, so a reorder must change both
    ''' places.
    ''' </summary>
    Private m_effPorosityIndex As Integer
    Private m_effSaturationIndex As Integer
    Private m_endTimeIndex As Integer
    Private m_exportRaiIndex As Integer
    Private m_hydraulicConductivityIndex As Integer
    Private m_raiPathIndex As Integer
    Private m_reportSLURPIndex As Integer
    Private m_designRainConstIndex As Integer
    Private m_startTimeIndex As Integer
    Private m_sluprIndex As Integer
    Private m_soilLUTIndex As Integer
    Private m_subwatershedIndex As Integer
    Private m_targetTSIndex As Integer
    Private m_TSTableIndex As Integer
    Private m_TSTypeTableIndex As Integer
    Private m_TSTypeRainfallIndex As Integer
    Private m_TSTypeExcessIndex As Integer
    Private m_timeStepIncrIndex As Integer
    Private m_LULookupIndex As Integer


    ''' <summary>
    ''' The GeoProcessor created here is used only for its AddOutputsToMap setting at the end of
    ''' Execute.
    ''' </summary>
    Public Sub New()
        m_metaDataFile = "ComputeGreenAmptExcessRain_archydro.xml"
        m_helpContextID = 60060202
        m_geoProcessor = New GeoProcessor

    End Sub


#Region "Function Members"


    ''' <summary>
    ''' This string must equal the name FullName asks the function factory for, or the factory
    ''' lookup will not find this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ComputeGreenAmptExcessRain"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Green and Ampt Excess Rainfall"
        End Get

    End Property

    ''' <summary>
    ''' Resolves the tool's name object through the project's function factory, using the same
    ''' string that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFucFact As IGPFunctionFactory = New AHGPFunctionFactory
            Return pFucFact.GetFunctionName("ComputeGreenAmptExcessRain")
        End Get

    End Property

    ''' <summary>
    ''' The body is empty, so the function returns Nothing and no custom renderer is supplied for
    ''' any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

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
    ''' No license check is made; the tool always reports itself as licensed.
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
    ''' Returning Nothing means no custom dialog class is named for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Every call builds a new array, reassigns all index fields, and reloads the program manager.
    ''' A failure is logged and the getter then returns Nothing, so Validate leaves m_parameters
    ''' unset and tries again on its next call.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim pParamArray As IArray

            Try
                ' Created lazily here because this getter is the first member the framework calls
                ' that needs the utilities.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                ' A manager already attached to the map takes priority; the XML file in the
                ' application path is loaded only when none exists.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Records the current map's element name so the configuration lookups below
                    ' resolve layers for that map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pLayer As ApLayer
                Dim pGPParam As IGPParameterEdit3
                pParamArray = New ESRI.ArcGIS.esriSystem.Array
                pGPParam = New GPParameter
                Dim pOutGPParam As IGPParameterEdit3 = New GPParameter
                Dim sHydroID As String 'this is the Layer definition Hydroid 

                Dim sDefaultDouble As String

                'input variables

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sHydroID, _
                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                ' Input parameters pass an empty ID, while only the output parameter passes
                ' sHydroID.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Spatial Parameters"
                pGPParam.DisplayOrder = 1
                pParamArray.Add(pGPParam)
                ' Each index equals the number of entries in the array before its Add, so
                ' positions 0 to 18 follow the order of the Add calls.
                m_subwatershedIndex = 0

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sHydroID, _
                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_soil_landuse_precip_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Spatial Parameters"
                pGPParam.DisplayOrder = 2
                pParamArray.Add(pGPParam)
                m_sluprIndex = 1

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sHydroID, _
                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Spatial Parameters"
                pGPParam.DisplayOrder = 3
                pParamArray.Add(pGPParam)
                m_soilLUTIndex = 2

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sHydroID, _
                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Spatial Parameters"
                pGPParam.DisplayOrder = 4
                pParamArray.Add(pGPParam)
                m_LULookupIndex = 3

                ' The time-series input and the variable-definition table start the "Time Series
                ' Parameters" group; UpdateParameters reads variable codes from the second of
                ' them.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sHydroID, _
                                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 5
                pParamArray.Add(pGPParam)
                m_TSTableIndex = 4

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "VariableDefinition", sHydroID, _
                                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_variabledefinition_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 6
                pParamArray.Add(pGPParam)
                m_TSTypeTableIndex = 5

                ' Both variable ID parameters start with the same one-entry string domain;
                ' UpdateParameters replaces it with HYDROID codes from the VariableDefinition
                ' table once that table is chosen.
                Dim pDomain As IGPDomain
                Dim sArray(0) As String
                sArray(0) = ""
                pDomain = ApConfigGP.ReturnStringDomain(sArray)
                pGPParam = ApConfigGP.GetGPParameterStringDomain(pDomain, "", "tsvarid_rainfall", "Rainfall Time Series Variable ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 7
                pParamArray.Add(pGPParam)
                m_TSTypeRainfallIndex = 6

                ' Shares pDomain with the rainfall variable parameter, so both offer the same list
                ' of codes.
                pGPParam = ApConfigGP.GetGPParameterStringDomain(pDomain, "", "tsvarid_excess_rainfall", "Excess Rainfall Time Series Variable ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 8
                pParamArray.Add(pGPParam)
                m_TSTypeExcessIndex = 7

                ' Execute hands both dates to the calculation as text through GetAsText; the label
                ' gives the expected order of month, day and year.
                pGPParam = ApConfigGP.GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", _
                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 9
                pParamArray.Add(pGPParam)
                m_startTimeIndex = 8

                pGPParam = ApConfigGP.GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", _
                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.Category = "Time Series Parameters"
                pGPParam.DisplayOrder = 10
                pParamArray.Add(pGPParam)
                m_endTimeIndex = 9

                ' The default of 1 matches the value Execute falls back to when this parameter is
                ' empty.
                pGPParam = ApConfigGP.GetGPParameterDouble(1.0, 1.0, "design_rain_constant", "Design Rain Constant", _
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                    -999, True)
                pGPParam.DisplayOrder = 11
                pGPParam.Category = "Time Series Parameters"
                pParamArray.Add(pGPParam)
                m_designRainConstIndex = 10


                ' A default comes from the configuration when it holds a number; for example,
                ' "0.42" stays 0.42, while a missing or non-numeric entry gives 0.9. Execute
                ' writes the last-used value back under the same key.
                sDefaultDouble = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", "")
                sDefaultDouble = IIf(IsNumeric(sDefaultDouble), sDefaultDouble, 0.9)
                pGPParam = ApConfigGP.GetGPParameterDouble(CDbl(sDefaultDouble), 0, "effective_porosity", "Effective Porosity", _
                              esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                              1, True)
                pGPParam.Category = "Green and Ampt Coefficients"
                pGPParam.DisplayOrder = 12
                pParamArray.Add(pGPParam)
                m_effPorosityIndex = 11


                ' Uses the same configuration fallback as porosity, with 0.5 when the stored text
                ' is not numeric.
                sDefaultDouble = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", "")
                sDefaultDouble = IIf(IsNumeric(sDefaultDouble), sDefaultDouble, 0.5)
                pGPParam = ApConfigGP.GetGPParameterDouble(CDbl(sDefaultDouble), 0, "hydraulic_conductivity", "Hydraulic Conductivity", _
                                             esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                                             1, True)
                pGPParam.Category = "Green and Ampt Coefficients"
                pGPParam.DisplayOrder = 13
                pParamArray.Add(pGPParam)
                m_hydraulicConductivityIndex = 12

                ' Uses the same fallback pattern again, with 0.15 as the built-in default.
                sDefaultDouble = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", "")
                sDefaultDouble = IIf(IsNumeric(sDefaultDouble), sDefaultDouble, 0.15)
                pGPParam = ApConfigGP.GetGPParameterDouble(CDbl(sDefaultDouble), 0, "effective_saturation", "Effective Saturation", _
                                             esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, _
                                             1, True)
                pGPParam.Category = "Green and Ampt Coefficients"
                pGPParam.DisplayOrder = 14
                pParamArray.Add(pGPParam)
                m_effSaturationIndex = 13

                'output
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTARGET", sHydroID, _
                                    True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                ' The only parameter built with sHydroID and with output direction; Execute
                ' repacks it with the resolved table path after the run.
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(sHydroID, pLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pOutGPParam.Category = "Output Parameters"
                pOutGPParam.DisplayOrder = 15
                pParamArray.Add(pOutGPParam)
                m_targetTSIndex = 14

                ' Execute turns this on only when the value's text is exactly "true"; an empty
                ' value or any other text leaves it off.
                pDomain = ApConfigGP.ReturnBooleanDomain("REPORT_SLURP_YES", "REPORT_SLURP_NO")
                pGPParam = ApConfigGP.GetGPParameterBoolean(pDomain, False, "report_slurp", "Create Time Series for SLURP", _
                                             esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pGPParam.Category = "Output Parameters"
                pGPParam.DisplayOrder = 16
                pParamArray.Add(pGPParam)
                m_reportSLURPIndex = 15


                ' Optional, with a default of 1; Execute also uses 1 when the value is empty.
                pGPParam = ApConfigGP.GetGPParameterLong(1, 1, "output_timestep_increment", "Output Timestep Increment", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, True, 0)
                pGPParam.DisplayOrder = 17
                pGPParam.Category = "Output Parameters"
                pParamArray.Add(pGPParam)
                m_timeStepIncrIndex = 16

                ' Parsed like the SLURP flag; when it is on, Execute requires a folder, either the
                ' one given or a generated default.
                pDomain = ApConfigGP.ReturnBooleanDomain("EXPORT_RAI_YES", "EXPORT_RAI_NO")
                pGPParam = ApConfigGP.GetGPParameterBoolean(pDomain, False, "export_rai", "Export to RAI", _
                                             esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pGPParam.Category = "Output Parameters"
                pGPParam.DisplayOrder = 18
                pParamArray.Add(pGPParam)
                m_exportRaiIndex = 17

                ' Left empty, this folder is replaced in Execute by an "RAI" folder next to the
                ' configuration file.
                pGPParam = ApConfigGP.GetGPParameterFolder("", "rai_path", "RAI Path", _
                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pGPParam.Category = "Output Parameters"
                pGPParam.DisplayOrder = 19
                pParamArray.Add(pGPParam)
                m_raiPathIndex = 18

                Return pParamArray

            Catch ex As Exception
                ' The catch block has no Return, so after the log entry the getter returns
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection so the COM wrappers created while building the parameters
                ' are released before control goes back to the framework.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
    ''' <summary>
    ''' The parameter schema is built on the first call. When updateValues is set, UpdateParameters
    ''' refreshes the variable domains before InternalValidate runs, so validation checks against
    ''' the current codes. After an exception the function returns it as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' Only the first call builds the schema; later calls keep whatever UpdateParameters
            ' stored.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' Both flags passed as True let InternalValidate update values and check the
            ' parameters against the schema.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Return pGPMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Severity code 2 is used for every error this class reports, both here and in
            ' Execute.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try
    End Function

    ''' <summary>
    ''' Validates the values, replaces failing table inputs with their configured tables, and checks
    ''' that every table has its required fields. It then reads the options, runs the Green and Ampt
    ''' calculation, saves the coefficients, and adds the output table to the map. Any exception
    ''' ends the run with its full text added as an error message.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Passing False for both flags checks the values without changing them; m_parameters
            ' must already hold what Validate left there.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bDidValidate As Boolean
            ' An error here forces the second validation below, even if none of the six table
            ' inputs is replaced.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bDidValidate = True
            End If

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pGPMessage As IGPMessage
            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pLayer As ApLayer
            Dim pNewGPValue As IGPValue
            Dim sHydroID As String

            ' Message positions follow parameter positions, so message 0 belongs to the
            ' Subwatershed input. On an error, the value from the layer configured under the same
            ' tag is packed into that parameter.
            pGPMessage = pGPMessages.GetMessage(0)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(0)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", _
                    sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                ' The configured layer is turned into an input value and written over whatever the
                ' user supplied at element 0.
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If
            ' The same substitution for the SoilLUPrecipPoly input at position 1.
            pGPMessage = pGPMessages.GetMessage(1)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(1)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", _
                    sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If
            ' The same substitution for the SoilLookup input at position 2.
            pGPMessage = pGPMessages.GetMessage(2)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(2)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", _
                   sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                   ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If
            ' The same substitution for the LandUseLookup input at position 3.
            pGPMessage = pGPMessages.GetMessage(3)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(3)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", _
                   sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                   ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If
            ' The same substitution for the time-series input table at position 4.
            pGPMessage = pGPMessages.GetMessage(4)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(4)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", _
                   sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                   ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If
            ' The same substitution for the VariableDefinition input at position 5; the variable
            ' ID parameters are not refreshed here.
            pGPMessage = pGPMessages.GetMessage(5)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(5)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "VariableDefinition", _
                   sHydroID, True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                   ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sHydroID, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pNewGPValue, pGPParam)
                bDidValidate = True

            End If

            ' Validates again so that substituted tables are checked; any error left over stops
            ' the run before any table is read or written.
            If bDidValidate Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddMessages(pGPMessages)
                Exit Sub

            End If
            Dim pInputLayer As IGPValue

            Dim pStringParam As IGPParameter
            Dim pTargetTableParam As IGPParameter
            Dim p_StrValue As IGPValue
            Dim pTargetTable As IGPValue

            ' Values are read in the order ParameterInfo added them; for example, element 14 is
            ' the output table and element 17 is the RAI flag.
            pStringParam = paramvalues.Element(0)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pSubwatershedVal As IGPValue = pInputLayer
            pStringParam = paramvalues.Element(1)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pSLUPVal As IGPValue = pInputLayer
            pStringParam = paramvalues.Element(2)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pSoilLUTVal As IGPValue = pInputLayer

            pStringParam = paramvalues.Element(3)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pLandUseLUTVal As IGPValue = pInputLayer
            pStringParam = paramvalues.Element(4)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pTimeSeriesVal As IGPValue = pInputLayer

            pStringParam = paramvalues.Element(5)
            pInputLayer = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pVariableDefinitionVal As IGPValue = pInputLayer

            pStringParam = paramvalues.Element(6)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pTSTypeRainfallVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(7)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pTSTypeExcessVal As IGPValue = p_StrValue


            pStringParam = paramvalues.Element(8)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pStartTimeVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(9)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pEndTimeVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(10)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pDesignRainConstVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(11)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pEffPorosityVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(12)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pHydraulicConductivityVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(13)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pEffSaturationVal As IGPValue = p_StrValue

            ' The parameter object is kept as well as its value, because the end of Execute packs
            ' a new value back into it.
            pTargetTableParam = paramvalues.Element(14)
            pTargetTable = m_gpUtilities.UnpackGPValue(pTargetTableParam)

            pStringParam = paramvalues.Element(15)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pReportSLURPVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(16)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pTimeStepIncrVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(17)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pExportRAIVal As IGPValue = p_StrValue

            pStringParam = paramvalues.Element(18)
            p_StrValue = m_gpUtilities.UnpackGPValue(pStringParam)
            Dim pRaiPathVal As IGPValue = p_StrValue


            Dim pLayers As ApLayers
            Dim pFields As ApFields
            Dim pField As ApField
            Dim pTargetTableLayer As ApLayer

            Dim lDebugLevel As Integer
            ' The program-wide debug level is passed through to the calculation unchanged.
            lDebugLevel = ApConfigBasic.ProgDebugLevel

            ' Maps each layer tag to the value the user chose; GetApLayersByGPValueCollection uses
            ' these pairs to bind each field specification to a real table. Hashtable.Add throws
            ' on a repeated key, so each tag can appear only once.
            Dim pHydroIDs As Hashtable
            pHydroIDs = New Hashtable
            pLayers = New ApLayers


            ' The subwatershed table must supply HYDROID and NAME.
            pLayer = pLayers.Create("Subwatershed")
            pFields = pLayer.Fields
            pField = pFields.Create("HYDROID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NAME")
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pSubwatershedVal)

            ' The five fields created without an optional flag must already exist in the
            ' SoilLUPrecipPoly table.
            pLayer = pLayers.Create("SoilLUPrecipPoly")
            pFields = pLayer.Fields
            pField = pFields.Create("HYDROID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KEYFROM")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("PCTFROM")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SOILCODE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("LANDUSECODE")
            pFields.Add(pField, pField.TagName)
            ' optional fields to be created or modified by the program
            pField = pFields.Create("PCTIMP", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DCIA", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KSAT", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SOILSTORAGE", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SOILSUCTION", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("POROSITY", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)

            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pSLUPVal)

            ' The lookup's field names match the soil fields listed for SoilLUPrecipPoly, and all
            ' five are required here.
            pLayer = pLayers.Create("SoilLookup")
            pFields = pLayer.Fields
            pField = pFields.Create("SOILCODE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KSAT")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SOILSTORAGE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SOILSUCTION")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("POROSITY")
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pSoilLUTVal)

            ' The land-use lookup must supply LANDUSECODE, PCTIMP and DCIA, the same names listed
            ' as fields of SoilLUPrecipPoly.
            pLayer = pLayers.Create("LandUseLookup")
            pFields = pLayer.Fields
            pField = pFields.Create("LANDUSECODE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("PCTIMP")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DCIA")
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pLandUseLUTVal)

            ' Every time-series field is required except TSTIME_DBL.
            pLayer = pLayers.Create("TSTABLE")
            pFields = pLayer.Fields
            pField = pFields.Create("FEATUREID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("VARID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTIME")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSVALUE")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTIME_DBL", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)

            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pTimeSeriesVal)

            ' These four fields are required, but UpdateParameters also reads VARNAME from this
            ' table to label the variable codes.
            pLayer = pLayers.Create("VariableDefinition")
            pFields = pLayer.Fields
            pField = pFields.Create("HYDROID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TIMESTEP")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TIMEUNITS")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DATATYPE")
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pVariableDefinitionVal)

            ' Every field of the output table is marked optional, unlike those of the input
            ' tables.
            pLayer = pLayers.Create("TSTARGET", False)
            pFields = pLayer.Fields
            pField = pFields.Create("FEATUREID", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("VARID", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTIME", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSVALUE", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            pHydroIDs.Add(pLayer.TagName, pTargetTable)




            Dim pLayerList As ApLayers
            Dim sError As String
            ' Checks all seven specifications against the chosen tables at once; a non-empty
            ' sError describes the first problem and stops the run.
            pLayerList = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, pHydroIDs, sError)

            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If


            ' Carries the "Create Time Series for SLURP" choice into the calculation.
            Dim bEffectivePorosity As Boolean
            If pReportSLURPVal.IsEmpty Then
                bEffectivePorosity = False
            ElseIf pReportSLURPVal.GetAsText = "true" Then
                bEffectivePorosity = True
            Else
                bEffectivePorosity = False
            End If

            Dim bExportRAI As Boolean
            If pExportRAIVal.IsEmpty Then
                bExportRAI = False
            ElseIf pExportRAIVal.GetAsText = "true" Then
                bExportRAI = True
            Else
                bExportRAI = False
            End If
            ' The text is converted implicitly; for example, "3" gives 3, and an empty value gives
            ' 1.
            Dim lTimeStepIncr As Integer
            If pTimeStepIncrVal.IsEmpty Then
                lTimeStepIncr = 1
            Else
                lTimeStepIncr = pTimeStepIncrVal.GetAsText
            End If
            Dim dDesignRain As Double
            If pDesignRainConstVal.IsEmpty Then
                dDesignRain = 1
            Else
                ' Reads the number with ParseNumberWithRegionalSettingsDelimiter so that a value
                ' written with either decimal separator is understood.
                dDesignRain = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(pDesignRainConstVal.GetAsText)
            End If
            ' Left unset when export is off, and that unset value is both passed to the
            ' calculation and saved as RAIDirectory.
            Dim sRaiPath As String
            Dim pInfo As IO.FileInfo

            ' With export on and no path given, the folder "RAI" beside the config file is used
            ' and created if missing, e.g. "<dir>\ArcHydroTools.xml" gives "<dir>\RAI". When m_ahdName
            ' is unset, the config file in the application path is used.
            If bExportRAI Then
                If pRaiPathVal.GetAsText = "" Then
                    If m_ahdName Is Nothing Then m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    pInfo = New IO.FileInfo(m_ahdName)
                    Dim pDirInfo As IO.DirectoryInfo = New IO.DirectoryInfo(pInfo.Directory.FullName & "\RAI")
                    If Not pDirInfo.Exists Then
                        pDirInfo.Create()
                    End If

                    sRaiPath = pDirInfo.FullName
                Else
                    sRaiPath = pRaiPathVal.GetAsText
                End If
            End If
            ' A non-numeric or missing configuration entry gives a rounding constant of 3; a
            ' stored "2" stays 2.
            Dim round_constant As String
            round_constant = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RoundingConstant")
            round_constant = IIf(IsNumeric(round_constant), round_constant, 3)
            Dim pProg As IStatusBar
            ' A status bar is passed only when a program manager is attached to the map; otherwise
            ' pProg stays Nothing.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pProg = ApConfigGP.ApProgMgrInMap.pUtils.pStatusBar
            End If

            Dim sEffPorosityCoeff As String
            Dim sHydraulicConductivityCoeff As String
            Dim sEffSaturationCoeff As String
            ' The coefficients are normalised with the regional delimiter but kept as strings,
            ' both for the calculation and for saving to the configuration.
            sEffPorosityCoeff = pEffPorosityVal.GetAsText
            sEffPorosityCoeff = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sEffPorosityCoeff)
            sHydraulicConductivityCoeff = pHydraulicConductivityVal.GetAsText
            sHydraulicConductivityCoeff = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sHydraulicConductivityCoeff)
            sEffSaturationCoeff = pEffSaturationVal.GetAsText
            sEffSaturationCoeff = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sEffSaturationCoeff)

            dDesignRain = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(dDesignRain)

            ' The start and end times and both variable IDs go in as text, while the flags,
            ' increment and design rain go in as typed values. sError comes back set when the
            ' calculation fails.
            ArcHydroOp.GreenAmptExcessRainCalc(pLayerList, sEffPorosityCoeff, sHydraulicConductivityCoeff, sEffSaturationCoeff, pStartTimeVal.GetAsText, pEndTimeVal.GetAsText, _
               pTSTypeRainfallVal.GetAsText, pTSTypeExcessVal.GetAsText, bEffectivePorosity, lTimeStepIncr, dDesignRain, round_constant, sRaiPath, lDebugLevel, trackcancel, message, sError, pProg)

            ' A reported calculation error skips saving the coefficients and adding the output to
            ' the map.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub

            End If

            ' Put in config file
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", sEffPorosityCoeff)
            ' The saved values become ParameterInfo's defaults; for example, a run with hydraulic
            ' conductivity 0.3 makes 0.3 the next default.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", sHydraulicConductivityCoeff)
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", sEffSaturationCoeff)
            ' Stores the RAI folder actually used; with export off, the unset sRaiPath is stored.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", sRaiPath)


            ' The output is added to the map only when utilities allow it, the geoprocessor is set
            ' to add outputs, and a target table was given.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    If Not pTargetTable.IsEmpty Then

                        pTargetTableLayer = pLayerList.GetApLayerByTagName("TSTARGET")

                        ' A new value is built from the resolved layer's data path, so the
                        ' parameter and the map layer point at the table that was actually
                        ' written.
                        pTargetTable = m_gpUtilities.CreateParameterValue(pTargetTableLayer.FullDataPathFC, New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(pTargetTable, pTargetTableParam)
                        m_gpUtilities.AddToMap(pTargetTable, pTargetTableLayer.Name, False)
                        ' Also sets the parameter's text to the same path, which keeps the value
                        ' and its displayed text in step.
                        pTargetTableParam.Value.SetAsText(pTargetTableLayer.FullDataPathFC)

                    End If
                End If
            End If


        Catch ex As Exception
            ' Errors here are reported to the caller with the full exception text rather than
            ' written to the log.
            message.AddError(2, ex.ToString)

        Finally
        End Try
    End Sub

#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' Adds no messages of its own and returns early on errors; any exception is written to the log
    ''' rather than passed back to Validate.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            'If there are any errors or warnings on params, then exit 
            Dim pMessage As IGPMessage

            pMessage = Messages
            If pMessage.IsError Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' This method stores the live values array in m_parameters, so the later InternalValidate call
    ''' checks that array. It then rebuilds the variable domains when needed and applies the
    ''' TSTARGET config fields to the parameter at m_targetTSIndex.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        ' Declared outside the Try block so that the Finally block can release the cursor even
        ' after an exception.
        Dim pCursor As ICursor
        Try
            Dim pTSTypeRainfall As IGPValue
            Dim pTSTypeRainfallEdit As IGPParameterEdit3

            Dim pTSTypeExcess As IGPValue
            Dim pTSTypeExcessEdit As IGPParameterEdit3
            Dim pUniqueValues As IGPCodedValueDomain
            Dim pLayer As ApLayer


            Dim pTSTypeTable As IGPValue
            Dim pTSTypePar As IGPParameter3
            Dim pITable As ITable
            Dim pQfilter As IQueryFilter
            Dim pGPUtilities As IGPUtilities2

            m_parameters = paramvalues
            pTSTypePar = paramvalues.Element(m_TSTypeTableIndex)
            pTSTypeTable = m_gpUtilities.UnpackGPValue(pTSTypePar)

            ' Domains are rebuilt only while the VariableDefinition parameter is unvalidated, so
            ' choosing a new table refreshes the codes, while other edits keep the user's
            ' selections.
            If Not pTSTypePar.HasBeenValidated Then

                pTSTypeRainfallEdit = paramvalues.Element(m_TSTypeRainfallIndex)

                pTSTypeRainfall = m_gpUtilities.UnpackGPValue(pTSTypeRainfallEdit)


                pTSTypeExcessEdit = paramvalues.Element(m_TSTypeExcessIndex)
                pTSTypeExcess = m_gpUtilities.UnpackGPValue(pTSTypeExcessEdit)
                ' A new domain is built on each refresh; if no rows qualify, it stays empty and
                ' the existing domains are kept.
                pUniqueValues = New GPCodedValueDomain

                Try

                    pGPUtilities = m_gpUtilities

                    ' Resolves the chosen table view to a table; the search below passes no
                    ' filter, so every row is read.
                    pGPUtilities.DecodeTableView(pTSTypeTable, pITable, pQfilter)

                    If Not pITable Is Nothing Then

                        Dim pRow As IRow
                        Dim iID As Integer, iDescription As Integer

                        Dim sID As Object
                        Dim sDescription As Object

                        iDescription = pITable.FindField("VARNAME")
                        iID = pITable.FindField("HYDROID")
                        ' Both VARNAME and HYDROID must be found; otherwise no codes are added.
                        If iID > 0 And iDescription > 0 Then

                            pCursor = pITable.Search(Nothing, False)
                            pRow = pCursor.NextRow

                            Do Until pRow Is Nothing
                                sDescription = pRow.Value(iDescription)
                                sID = pRow.Value(iID)
                                If Not IsDBNull(sDescription) And Not IsDBNull(sID) Then
                                    ' HYDROID is the code and "ID-VARNAME" the label; for example,
                                    ' HYDROID 12 with VARNAME "Rainfall" is listed as
                                    ' "12-Rainfall". Rows with a null in either field are skipped.
                                    pUniqueValues.AddStringCode(sID, sID & "-" & sDescription)
                                End If
                                pRow = pCursor.NextRow

                            Loop

                        End If

                    End If

                    ' The cursor is released as soon as the scan ends; the Finally block covers
                    ' the paths that leave early.
                    If Not pCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                Catch ex As Exception

                End Try
                ' Both variable parameters get the same domain and are set to its first code; for
                ' example, with codes 12 and 15 both start at 12, and the excess variable must
                ' then be changed by hand.
                If pUniqueValues.CodeCount > 0 Then
                    pTSTypeRainfallEdit.Domain = pUniqueValues
                    pTSTypeRainfall.SetAsText(pUniqueValues.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(pTSTypeRainfall, pTSTypeRainfallEdit)

                    pTSTypeExcessEdit.Domain = pUniqueValues
                    pTSTypeExcess.SetAsText(pUniqueValues.Value(0).GetAsText)

                    m_gpUtilities.PackGPValue(pTSTypeExcess, pTSTypeExcessEdit)
                End If
            End If
            ' This mirrors the TSTARGET specification in Execute, with all four time-series fields
            ' optional.
            Dim pLayers As ApLayers

            pLayers = New ApLayers

            pLayer = pLayers.Create("TSTARGET")

            Dim pFields As ApFields
            Dim pField As ApField

            pFields = pLayer.Fields

            pField = pFields.Create("FEATUREID", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("VARID", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSTIME", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TSVALUE", ApField.ApFieldMustExist.ApFieldOptional)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)

            Dim pTargetTablePar As IGPParameter
            pTargetTablePar = paramvalues.Element(m_targetTSIndex)

            pLayer = pLayers.GetApLayerByTagName("TSTARGET")

            Dim pTmpLayer As ApLayer
            ' Fetches the configured TSTARGET layer with an empty ID, the same way the input
            ' parameters were built.
            pTmpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", _
                                True, ApLayer.ApLayerType.ApLayerTypeTable, esriGeometryType.esriGeometryPoint, _
                                ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare)

            ' Passes both the field specification and the configured layer, so the output
            ' parameter carries the configured TSTARGET field settings.
            ApConfigGP.UpdateGPParameterWithFields(pTargetTablePar, pLayer, pTmpLayer)


            Exit Sub

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)

        Finally
            ' Releases the cursor when an exception interrupted the scan before the inner release
            ' could run.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function


#End Region

End Class
