' Defines a geoprocessing tool that computes Green and Ampt excess rainfall for subwatersheds from
' soil, land use and precipitation polygons, two lookup tables and a rainfall time series.
' ParameterInfo builds nineteen parameters and records each one's array position in the index
' fields. Validate runs UpdateParameters when it is asked to update values, and then internal
' validation. UpdateParameters fills the rainfall and excess rainfall pickers from the variable
' definition table and refreshes the output table's field definitions. Execute validates again and
' refills any failing table or layer input from the Arc Hydro configuration. It then declares the
' fields each dataset needs, resolves the datasets and passes everything to
' ArcHydroOp.GreenAmptExcessRainCalc, saving the coefficients it used back to the configuration.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' The three identifiers passed to ComClass give the COM class, interface and event identities, and
''' ProgId is the name COM clients create the tool by; changing any of them breaks existing
''' registrations of the tool.
''' </summary>
<ComClass("f2c446a1-6d94-424a-a567-09c9fb6838df", "340a2733-e7e6-4a49-a4bb-c0805d9240c3", "7517fcfa-38ff-493b-a8de-934d395db10d"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptCalculation")> _
Public Class AHGreenAmptCalculation : Implements IGPFunction2

#Region "local variables"

    ''' <summary>
    ''' Shared by every instance of the tool, so whichever instance last runs ParameterInfo or
    ''' Execute decides which program manager all instances use.
    ''' </summary>
    Private Shared m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Full path of the configuration XML; it is set only when no manager is found in the map,
    ''' which is why Execute falls back to the application path when building the default RAI
    ''' folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Configuration node name returned by LoadXml and passed to every configuration lookup; it is
    ''' also the argument to GetProgMgrInMap, so the first lookup in a new instance passes Nothing.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeGreenAmptExcessRain_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which converts this Long to the Integer the interface requires.
    ''' </summary>
    Private m_helpContextID As Long = 60060202

    ''' <summary>
    ''' Created in the constructor and read only in Execute, where its AddOutputsToMap setting
    ''' decides whether the output table is added to the map.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor2
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it without a null check, so
    ''' ParameterInfo must have run on this instance before either of them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter array that InternalValidate checks values against; Validate fills it from
    ''' ParameterInfo on first use, and UpdateParameters replaces it with the incoming values.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Map element name of the active project, set only when a manager is found in the map;
    ''' otherwise it keeps its earlier value, which starts as Nothing.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' These positions must match the order of the Add calls in ParameterInfo (0 to 18); Execute
    ''' also reads elements by literal position, so reordering parameters means changing both
    ''' places.
    ''' </summary>
    Private m_subwatershedIndex As Integer
    Private m_sluprIndex As Integer
    Private m_soilLUTIndex As Integer
    Private m_LULookupIndex As Integer
    Private m_TSTableIndex As Integer
    Private m_TSTypeTableIndex As Integer
    ''' <summary>
    ''' The rainfall and excess rainfall parameters at these positions share one coded domain that
    ''' UpdateParameters builds from the variable definition table.
    ''' </summary>
    Private m_TSTypeRainfallIndex As Integer
    Private m_TSTypeExcessIndex As Integer
    Private m_startTimeIndex As Integer
    Private m_endTimeIndex As Integer
    Private m_designRainConstIndex As Integer
    Private m_effPorosityIndex As Integer
    Private m_hydraulicConductivityIndex As Integer
    Private m_effSaturationIndex As Integer
    ''' <summary>
    ''' Position 14 is the derived output table; UpdateParameters attaches the TSTARGET field
    ''' definitions to it and Execute writes the final table path into it.
    ''' </summary>
    Private m_targetTSIndex As Integer
    Private m_reportSLURPIndex As Integer
    Private m_timeStepIncrIndex As Integer
    Private m_exportRaiIndex As Integer
    Private m_raiPathIndex As Integer

#End Region
    ''' <summary>
    ''' Only the geoprocessor is created here; the utilities object and the program manager are set
    ''' up later by ParameterInfo.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessorClass()

    End Sub

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Must equal the name FullName asks the function factory for, or the tool cannot be resolved
    ''' by name.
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
    ''' Builds a new factory on every call and asks it for the name object registered as
    ''' ComputeGreenAmptExcessRain, so the factory must list that exact name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory

            Return factoryIn.GetFunctionName("ComputeGreenAmptExcessRain")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing supplies no custom renderer for any parameter.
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
    ''' Reports the tool as licensed unconditionally, so no licence check gates running it.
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
    ''' Returning Nothing means no custom dialog class is supplied for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each read rebuilds all nineteen parameters, with defaults taken from the configuration
    ''' layers and from coefficients stored by earlier runs, and sets every index field to the
    ''' position of the parameter just added.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The utilities object is kept for the lifetime of the instance, and Validate,
                ' Execute and UpdateParameters all depend on it existing.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                ' Prefers a program manager already attached to the open map; when there is none,
                ' a fresh manager loads ArcHydroTools.xml from the application path and supplies
                ' the configuration node name.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name comes from the map element only when the manager was found
                    ' in the map; after a fresh XML load it keeps its previous value.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit3 = New GPParameter
                ' The derived output parameter is kept in its own variable because it is built
                ' differently from the input parameters.
                Dim pDerivedParam As IGPParameterEdit3 = New GPParameter
                Dim pApL As ApLayer
                ' Handed to every GetApLayer lookup; whatever it holds after the TSTARGET lookup
                ' becomes the starting value of the derived output parameter, while every input
                ' parameter starts from an empty string.
                Dim pEnumDataFile As String
                ' Input subwatershed feature class 
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "Subwatershed", pEnumDataFile, True, ApLayer.ApLayerType.EnumFeatureLayer, _
                         esriGeometryType.esriGeometryPolygon)
                ' Builds a required input parameter whose default comes from the configured
                ' Subwatershed polygon layer; the same pattern repeats for each table and layer
                ' input that follows.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_subwatershed_features", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                ' Category groups the parameters in the tool dialog, and DisplayOrder sets their
                ' order within it, counting from 1 while the array index counts from 0.
                pParam.Category = "Spatial Parameters"
                pParam.DisplayOrder = 1
                parameterArray.Add(pParam)
                ' Index 0; Execute reads this element literally as paramvalues.Element(0).
                m_subwatershedIndex = 0
                ' Input Soil/Land Use/Precipitation layer
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "SoilLUPrecipPoly", pEnumDataFile, True, ApLayer.ApLayerType.EnumFeatureLayer, _
                         esriGeometryType.esriGeometryPolygon)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_soil_landuse_precip_features", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Spatial Parameters"
                pParam.DisplayOrder = 2
                parameterArray.Add(pParam)
                ' Index 1; Execute later declares eleven fields for this layer, including the soil
                ' and land use codes that link it to the two lookup tables.
                m_sluprIndex = 1
                ' Soil Lookup Table
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "SoilLookup", pEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_soil_lookup_table", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Spatial Parameters"
                pParam.DisplayOrder = 3
                parameterArray.Add(pParam)
                m_soilLUTIndex = 2
                ' Land Use Lookup Table
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "LandUseLookup", pEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_landuse_lookup_table", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Spatial Parameters"
                pParam.DisplayOrder = 4
                parameterArray.Add(pParam)
                m_LULookupIndex = 3
                ' Time Series Table
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "TSTABLE", pEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_timeseries_table", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 5
                parameterArray.Add(pParam)
                ' Index 4 is the rainfall time series table that Execute later declares with
                ' FEATUREID, VARID, TSTIME and TSVALUE.
                m_TSTableIndex = 4
                ' Time Series Variable Definition Table
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "VariableDefinition", pEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApL, "in_variabledefinition_table", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 6
                parameterArray.Add(pParam)
                ' Index 5; UpdateParameters reads VARNAME and HYDROID from this table to build the
                ' variable pickers.
                m_TSTypeTableIndex = 5
                ' tsvarid_rainfall
                Dim pGPDomain As IGPDomain = ApConfigGP.ReturnStringDomain(New String() {ApHydro.ConstStrNoTSSelected})
                ' Rainfall and excess rainfall use the same domain object, so both pickers always
                ' offer the same choices.
                pParam = ApConfigGP.GetGPParameterStringDomain(pGPDomain, "", "tsvarid_rainfall", "Rainfall Time Series Variable ID", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 7
                parameterArray.Add(pParam)
                m_TSTypeRainfallIndex = 6
                ' tsvarid_excess_rainfall
                pParam = ApConfigGP.GetGPParameterStringDomain(pGPDomain, "", "tsvarid_excess_rainfall", "Excess Rainfall Time Series Variable ID", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 8
                parameterArray.Add(pParam)
                m_TSTypeExcessIndex = 7
                ' start_time
                pParam = ApConfigGP.GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", _
                                   esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                ' Start and end times are required dates that Execute passes to the calculation as
                ' their text form.
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 9
                parameterArray.Add(pParam)
                m_startTimeIndex = 8
                ' end_time
                pParam = ApConfigGP.GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", _
                                   esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParam.Category = "Time Series Parameters"
                pParam.DisplayOrder = 10
                parameterArray.Add(pParam)
                m_endTimeIndex = 9
                ' design_rain_constant
                pParam = ApConfigGP.GetGPParameterDouble(1.0, 1.0, "design_rain_constant", "Design Rain Constant", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeRequired, -999.0, True, ApLayer.ApHas.ApHas_NotImportant)
                ' The default design rain constant is 1.0, the same value Execute substitutes when
                ' this parameter arrives empty.
                pParam.DisplayOrder = 11
                pParam.Category = "Time Series Parameters"
                parameterArray.Add(pParam)
                m_designRainConstIndex = 10
                ' effective_porosity
                Dim tmpValue As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", "")
                tmpValue = IIf(IsNumeric(tmpValue), tmpValue, 0.9)
                ' The checked configuration text, or the 0.9 fallback, is passed as this
                ' parameter's default value.
                pParam = ApConfigGP.GetGPParameterDouble(tmpValue, 0.0, "effective_porosity", "Effective Porosity", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeRequired, 1.0, True, ApLayer.ApHas.ApHas_NotImportant)
                pParam.Category = "Green and Ampt Coefficients"
                pParam.DisplayOrder = 12
                parameterArray.Add(pParam)
                m_effPorosityIndex = 11
                ' hydraulic conductivity
                tmpValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", "")
                ' Same fallback rule as porosity: a non-numeric stored value becomes 0.5.
                tmpValue = IIf(IsNumeric(tmpValue), tmpValue, 0.5)
                pParam = ApConfigGP.GetGPParameterDouble(tmpValue, 0.0, "hydraulic_conductivity", "Hydraulic Conductivity", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeRequired, 1.0, True, ApLayer.ApHas.ApHas_NotImportant)
                pParam.Category = "Green and Ampt Coefficients"
                pParam.DisplayOrder = 13
                parameterArray.Add(pParam)
                m_hydraulicConductivityIndex = 12
                ' effective saturation
                tmpValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", "")
                ' Same fallback rule as porosity: a non-numeric stored value becomes 0.15.
                tmpValue = IIf(IsNumeric(tmpValue), tmpValue, 0.15)

                pParam = ApConfigGP.GetGPParameterDouble(tmpValue, 0.0, "effective_saturation", "Effective Saturation", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeRequired, 1.0, True, ApLayer.ApHas.ApHas_NotImportant)
                pParam.Category = "Green and Ampt Coefficients"
                pParam.DisplayOrder = 14
                parameterArray.Add(pParam)
                m_effSaturationIndex = 13
                ' Output Time Series Table
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "TSTARGET", pEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                ' The output table is a derived parameter, so the user does not enter it; its
                ' starting value is whatever pEnumDataFile holds after the TSTARGET lookup.
                pDerivedParam = ApConfigGP.GetGPParameterFromApLayer(pEnumDataFile, pApL, "out_timeseries_table", _
                                            esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                pDerivedParam.Category = "Output Parameters"
                pDerivedParam.DisplayOrder = 15
                parameterArray.Add(pDerivedParam)
                m_targetTSIndex = 14
                ' report_slurp_data
                pGPDomain = ApConfigGP.ReturnBooleanDomain("REPORT_SLURP_YES", "REPORT_SLURP_NO")

                ' Optional switch with default False; Execute treats it as true only when its text
                ' is exactly "true".
                pParam = ApConfigGP.GetGPParameterBoolean(pGPDomain, False, "report_slurp", "Create Time Series for SLURP", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParam.Category = "Output Parameters"
                pParam.DisplayOrder = 16
                parameterArray.Add(pParam)
                m_reportSLURPIndex = 15
                ' output_timestep_increment
                pParam = ApConfigGP.GetGPParameterLong(1, 1.0, "output_timestep_increment", "Output Timestep Increment", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, True, ApLayer.ApHas.ApHas_NotImportant)
                ' Optional increment with default 1; Execute also uses 1 when the value arrives
                ' empty.
                pParam.DisplayOrder = 17
                pParam.Category = "Output Parameters"
                parameterArray.Add(pParam)
                m_timeStepIncrIndex = 16
                ' export rai 
                pGPDomain = ApConfigGP.ReturnBooleanDomain("EXPORT_RAI_YES", "EXPORT_RAI_NO")

                ' Optional switch with default False; the RAI folder below is used only when this
                ' switch is true.
                pParam = ApConfigGP.GetGPParameterBoolean(pGPDomain, False, "export_rai", "Export to RAI", _
                                            esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParam.Category = "Output Parameters"
                pParam.DisplayOrder = 18
                parameterArray.Add(pParam)
                m_exportRaiIndex = 17
                ' rai path 
                pParam = ApConfigGP.GetGPParameterFolder("", "rai_path", "RAI Path", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeOptional)
                ' An empty folder here makes Execute use a RAI folder next to the configuration
                ' file.
                pParam.Category = "Output Parameters"
                pParam.DisplayOrder = 19
                parameterArray.Add(pParam)
                m_raiPathIndex = 18
                ' The caller receives a new array on each read, so changes made to one returned
                ' array do not carry over to the next call.
                Return parameterArray
            Catch ex As Exception
                ' The exception is logged and the property then ends without a Return, so the
                ' caller receives Nothing.
                ApConfig.Write2Log(ex.ToString, False)
            Finally
                ' Runs after every call, successful or not, forcing a collection and waiting for
                ' finalizers so that the COM wrappers created while building parameters are
                ' finalized before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' On the first call it builds the parameter schema. It runs UpdateParameters when asked to
    ''' update values, and validates against the schema. It returns the messages, or Nothing if an
    ''' exception was logged.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Only the first call reads ParameterInfo; afterwards m_parameters holds whatever
            ' UpdateParameters last stored in it.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues = True Then
                ' Parameter updates must come before validation so that the rebuilt variable
                ' domain and the output field definitions are what get checked.
                Call UpdateParameters(paramvalues, envMgr)
            End If
            ' The first flag passes on whether values may be updated, and the result holds one
            ' message per parameter, in parameter order.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Messages pass through UpdateMessages and are returned as InternalValidate produced
            ' them.
            Call UpdateMessages(paramvalues, envMgr, msgs)

            Return msgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Validates the values, refills failing inputs with configured defaults and validates again.
    ''' It declares and resolves all datasets, converts the optional values and runs the excess
    ''' rainfall calculation. On success it saves the coefficients and adds the output to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Checks the values without changing them; each message index matches a parameter
            ' index, which the default-filling checks below depend on.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hasChanged As Boolean
            ' Any existing error sets hasChanged, so the values are validated again below even if
            ' none of the default fills applies.
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasChanged = True
            End If

            ' Execute may run on an instance whose ParameterInfo ran against another map state, so
            ' the manager, node name and project name are resolved again here in the same way.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim pParam As IGPParameter
            Dim pApL As ApLayer
            Dim sEnumDataFile As String
            Dim pGPValue As IGPValue
            ' prepare default paramaters if not valid or delivered from UI
            If msgs.GetMessage(m_subwatershedIndex).IsError Then
                pParam = paramvalues.Element(0)
                ' The unpacked value is discarded; only the parameter object itself is reused.
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "Subwatershed", sEnumDataFile, True, ApLayer.ApLayerType.EnumFeatureLayer, _
                         esriGeometryType.esriGeometryPolygon)
                ' Builds a value from the configured Subwatershed layer, replacing whatever
                ' invalid value the user supplied.
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Writing the value back into paramvalues makes it visible to the second
                ' validation and to the unpacking below.
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            ' Same refill as for the subwatersheds, using the configured SoilLUPrecipPoly polygon
            ' layer.
            If msgs.GetMessage(m_sluprIndex).IsError Then
                pParam = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "SoilLUPrecipPoly", sEnumDataFile, True, ApLayer.ApLayerType.EnumFeatureLayer, _
                         esriGeometryType.esriGeometryPolygon)
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            ' Same refill using the configured SoilLookup table; the three table refills after it
            ' follow the same pattern.
            If msgs.GetMessage(m_soilLUTIndex).IsError Then
                pParam = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "SoilLookup", sEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            If msgs.GetMessage(m_LULookupIndex).IsError Then
                pParam = paramvalues.Element(3)
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "LandUseLookup", sEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            If msgs.GetMessage(m_TSTableIndex).IsError Then
                pParam = paramvalues.Element(4)
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "TSTABLE", sEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            If msgs.GetMessage(m_TSTypeTableIndex).IsError Then
                pParam = paramvalues.Element(5)
                m_gpUtilities.UnpackGPValue(pParam)
                ' Populate default value here
                pApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "VariableDefinition", sEnumDataFile, True, ApLayer.ApLayerType.EnumTable, _
                         Nothing, ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sEnumDataFile, pApL, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                hasChanged = True
            End If
            ' we do not set defaults for the coefficients
            If (hasChanged = True) Then
                ' Validation runs again only when a default was filled in or the first validation
                ' reported an error, so the final decision uses the refilled values.
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Stops with a single generic error if any parameter is still invalid after the
            ' refills, without running the calculation.
            If (msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                message.AddError(CInt(2), "One or more parameters are not valid.")
                Exit Sub
            End If

            ' prepare parameter values
            Dim pGPVInSubwatershed As IGPValue
            Dim pGPVInSluSoil As IGPValue
            Dim pGPVInSoilLU As IGPValue
            Dim pGPVInLULU As IGPValue
            Dim pGPVInTSTIME As IGPValue
            Dim pGPVInTSTYPE As IGPValue
            Dim pGPVInTStypeRainfall As IGPValue
            Dim pGPVInTStypeExcess As IGPValue
            Dim pGPVInStartTime As IGPValue
            Dim pGPVInEndTime As IGPValue
            Dim pGPVInDesignRainConst As IGPValue
            Dim pGPVInEffPorosity As IGPValue
            Dim pGPVInHydraulicConductivity As IGPValue
            Dim pGPVInEffSaturation As IGPValue
            Dim pGPVOutTS As IGPValue
            Dim pParamOutTS As IGPParameter
            Dim pGPVInReportSLURP As IGPValue
            Dim pGPVInTimestepIncr As IGPValue
            Dim pGPVInExportRai As IGPValue
            Dim pGPVInRaiFileDirectory As IGPValue

            ' Elements are read by literal position 0 to 18, which must match the index fields set
            ' in ParameterInfo.
            pParam = paramvalues.Element(0)
            pGPVInSubwatershed = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(1)
            pGPVInSluSoil = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(2)
            pGPVInSoilLU = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(3)
            pGPVInLULU = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(4)
            pGPVInTSTIME = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(5)
            pGPVInTSTYPE = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(6)
            pGPVInTStypeRainfall = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(7)
            pGPVInTStypeExcess = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(8)
            pGPVInStartTime = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(9)
            pGPVInEndTime = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(10)
            pGPVInDesignRainConst = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(11)
            pGPVInEffPorosity = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(12)
            pGPVInHydraulicConductivity = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(13)
            pGPVInEffSaturation = m_gpUtilities.UnpackGPValue(pParam)
            ' The output parameter object is kept as well as its value, because the final table
            ' path is written back into it after the run.
            pParamOutTS = paramvalues.Element(14)
            pGPVOutTS = m_gpUtilities.UnpackGPValue(pParamOutTS)
            pParam = paramvalues.Element(15)
            pGPVInReportSLURP = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(16)
            pGPVInTimestepIncr = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(17)
            pGPVInExportRai = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(18)
            pGPVInRaiFileDirectory = m_gpUtilities.UnpackGPValue(pParam)

            ' The program debug level is read once here and passed through to the calculation.
            Dim pptDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' create apLayers
            Dim pHshGPValue2Layer As New Hashtable
            ' The hashtable maps each layer's tag name to the value the user chose, so
            ' GetApLayersByGPValueCollection can bind every declared layer to its actual dataset.
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApF As ApField


            ' subwatershed
            pApLayer = pApLayers.Create("Subwatershed", True)
            ' The subwatershed layer is looked up with HYDROID and NAME; every field is added
            ' under its own tag name, which is the key the field is found by later.
            With pApLayer.Fields
                'HydroID
                pApF = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'Name
                pApF = .Create("NAME", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
            End With
            ' The tag name used here must match the key added to the hashtable on the next line,
            ' so that the layer and its value pair up.
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInSubwatershed)
            ' 1st soil lu table
            pApLayer = pApLayers.Create("SoilLUPrecipPoly", True)
            ' Five fields (HYDROID, KEYFROM, PCTFROM, SOILCODE, LANDUSECODE) are flagged
            ' ApMustExist. The six parameter fields after them are flagged ApShouldExist on this
            ' layer, although the lookup tables below flag each of those six ApMustExist.
            With pApLayer.Fields
                'HydroID
                pApF = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'KEYFROM
                pApF = .Create("KEYFROM", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'PCTFROM
                pApF = .Create("PCTFROM", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'SOILCODE
                pApF = .Create("SOILCODE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'LANDUSECODE
                pApF = .Create("LANDUSECODE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)

                'PCTIMP
                pApF = .Create("PCTIMP", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'DCIA
                pApF = .Create("DCIA", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'KSAT
                pApF = .Create("KSAT", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'SOILSTORAGE
                pApF = .Create("SOILSTORAGE", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'SOILSUCTION
                pApF = .Create("SOILSUCTION", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'POROSITY
                pApF = .Create("POROSITY", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)

            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInSluSoil)
            ' soil lookup table
            pApLayer = pApLayers.Create("SoilLookup", True)
            ' The soil lookup is keyed by SOILCODE, the same field name the polygon layer
            ' declares, and it must carry all four soil parameters.
            With pApLayer.Fields
                'SOILCODE
                pApF = .Create("SOILCODE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'KSAT
                pApF = .Create("KSAT", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)

                pApF = .Create("SOILSTORAGE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                pApF = .Create("SOILSUCTION", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                pApF = .Create("POROSITY", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInSoilLU)
            ' LU lookup 
            pApLayer = pApLayers.Create("LandUseLookup", True)
            ' The land use lookup is keyed by LANDUSECODE, the same field name the polygon layer
            ' declares, and it must carry PCTIMP and DCIA.
            With pApLayer.Fields
                pApF = .Create("LANDUSECODE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                pApF = .Create("PCTIMP", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                pApF = .Create("DCIA", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInLULU)
            ' Enumerate TimeSeries tables
            pApLayer = pApLayers.Create("TSTABLE", True)
            ' The time series table needs FEATUREID, VARID, TSTIME and TSVALUE; TSTIME_DBL is the
            ' only field flagged ApShouldExist rather than ApMustExist.
            With pApLayer.Fields
                'FeatureID
                pApF = .Create("FEATUREID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'VARID
                pApF = .Create("VARID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'Time Series
                pApF = .Create("TSTIME", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'Time Series Value
                pApF = .Create("TSVALUE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'Time Series In double
                pApF = .Create("TSTIME_DBL", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInTSTIME)

            ' Enumerate Time Series types
            pApLayer = pApLayers.Create("VariableDefinition", True)
            ' These four fields are flagged ApMustExist for the run itself, while the variable
            ' pickers in UpdateParameters read VARNAME and HYDROID from the same table.
            With pApLayer.Fields
                'HYDROID
                pApF = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'TIMESTEP
                pApF = .Create("TIMESTEP", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'TIMEUNITS
                pApF = .Create("TIMEUNITS", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
                'DATATYPE
                pApF = .Create("DATATYPE", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApF, pApF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVInTSTYPE)
            ' Output Layer here
            pApLayer = pApLayers.Create("TSTARGET", False)
            ' The output layer is created with False, where the inputs here and TSTARGET in
            ' UpdateParameters use True, and all four of its fields are flagged ApShouldExist.
            With pApLayer.Fields
                'FeatureID
                pApF = .Create("FEATUREID", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'VARID
                pApF = .Create("VARID", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'Time Series
                pApF = .Create("TSTIME", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
                'Time Series Value
                pApF = .Create("TSVALUE", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pApF, pApF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHshGPValue2Layer.Add(pApLayer.TagName, pGPVOutTS)

            Dim pMsg As String
            ' Replaces the collection with the one resolved against the chosen datasets; a
            ' non-empty pMsg reports the failure and stops the run before any calculation.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHshGPValue2Layer, pMsg, Nothing)
            If pMsg <> "" Then
                message.AddError(2, pMsg)
                Exit Sub
            End If
            ' unpack paraneters including default ones
            Dim boolReportSLURP As Boolean
            Dim boolExportRai As Boolean
            Dim integerIncrTimestep As Integer
            Dim doubleDesignRainConst As Double
            Dim sRgSettingsEffectivePorosityCoefficient As String
            Dim sRgSettingsHydraulicConductivityCoefficient As String
            Dim sRgSettingsEffectiveSaturationCoefficient As String
            Dim stringRaiFileDirectory As String
            ' Only the exact text "true" turns the switch on; an empty value or any other text
            ' leaves it off.
            If pGPVInReportSLURP.IsEmpty Then
                boolReportSLURP = False
            ElseIf (pGPVInReportSLURP.GetAsText = "true") Then
                boolReportSLURP = True
            Else
                boolReportSLURP = False
            End If
            If pGPVInExportRai.IsEmpty Then
                boolExportRai = False
            ElseIf (pGPVInExportRai.GetAsText = "true") Then
                boolExportRai = True
            Else
                boolExportRai = False
            End If

            ' An empty value gives 1; otherwise the text is converted to Integer, so "2" gives an
            ' increment of 2.
            If pGPVInTimestepIncr.IsEmpty Then
                integerIncrTimestep = 1
            Else
                integerIncrTimestep = pGPVInTimestepIncr.GetAsText
            End If
            ' An empty value gives 1; otherwise the text is converted to Double, e.g. "1.5" gives
            ' 1.5 under a culture that uses a dot as the decimal separator.
            If pGPVInDesignRainConst.IsEmpty Then
                doubleDesignRainConst = 1
            Else
                doubleDesignRainConst = pGPVInDesignRainConst.GetAsText
            End If
            ' The RAI folder is set only when export is switched on; otherwise
            ' stringRaiFileDirectory stays Nothing and is still passed to the calculation and
            ' saved below.
            If boolExportRai Then
                ' With no folder given, exports go to a "RAI" folder next to the config file,
                ' which is created if absent. For m_ahdName "<app>\ArcHydroTools.xml" that folder
                ' is "<app>\RAI". When m_ahdName is unset, the config file in the application
                ' path is used.
                If (pGPVInRaiFileDirectory.GetAsText = "") Then
                    If m_ahdName Is Nothing Then m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    Dim pFInfoAhd As New FileInfo(m_ahdName)
                    Dim pDInfoRai As New DirectoryInfo(pFInfoAhd.Directory.FullName + "\RAI")
                    If (pDInfoRai.Exists = False) Then pDInfoRai.Create()
                    stringRaiFileDirectory = pDInfoRai.FullName
                Else
                    ' A folder given by the user is passed on as entered, without checking that it
                    ' exists.
                    stringRaiFileDirectory = pGPVInRaiFileDirectory.GetAsText
                End If
            End If
            Dim stringRoundingConstant As String
            ' Reads an optional rounding constant from the same configuration node; e.g. "2" is
            ' kept, while an empty or non-numeric entry becomes 3.
            stringRoundingConstant = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RoundingConstant", "")
            stringRoundingConstant = IIf(IsNumeric(stringRoundingConstant), stringRoundingConstant, 3)
            Dim apMStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
            ' A status bar is passed only when a program manager exists in the map; otherwise
            ' Nothing is passed.
            If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
                apMStatusBar = ApConfigGP.ApProgMgrInMap.pStatusBar
            End If
            ' Each coefficient's text is normalised for the regional decimal separator, and the
            ' normalised text is both passed to the calculation and saved afterwards.
            sRgSettingsEffectivePorosityCoefficient = pGPVInEffPorosity.GetAsText
            sRgSettingsEffectivePorosityCoefficient = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sRgSettingsEffectivePorosityCoefficient)
            sRgSettingsHydraulicConductivityCoefficient = pGPVInHydraulicConductivity.GetAsText
            sRgSettingsHydraulicConductivityCoefficient = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sRgSettingsHydraulicConductivityCoefficient)
            sRgSettingsEffectiveSaturationCoefficient = pGPVInEffSaturation.GetAsText
            sRgSettingsEffectiveSaturationCoefficient = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sRgSettingsEffectiveSaturationCoefficient)
            ' The design constant goes through the same separator parsing, and the result is
            ' converted back to Double on assignment.
            doubleDesignRainConst = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(doubleDesignRainConst)

            ' All work on the datasets happens in this call; pMsg carries back an error text, and
            ' trackcancel and message let it report progress and support cancellation.
            Call ArcHydroOp.GreenAmptExcessRainCalc(pApLayers, _
                                                    sRgSettingsEffectivePorosityCoefficient, _
                                                    sRgSettingsHydraulicConductivityCoefficient, _
                                                    sRgSettingsEffectiveSaturationCoefficient, _
                                                    pGPVInStartTime.GetAsText(), _
                                                    pGPVInEndTime.GetAsText(), _
                                                    pGPVInTStypeRainfall.GetAsText(), _
                                                    pGPVInTStypeExcess.GetAsText(), _
                                                    boolReportSLURP, _
                                                    integerIncrTimestep, _
                                                    doubleDesignRainConst, _
                                                    stringRoundingConstant, _
                                                    stringRaiFileDirectory, _
                                                    pptDebugLevel, _
                                                    trackcancel, _
                                                    message, _
                                                    pMsg, apMStatusBar)
            ' A non-empty message from the calculation stops the run before anything is saved or
            ' added to the map.
            If pMsg <> "" Then
                message.AddError(2, pMsg)
                Exit Sub
            End If
            ' Save used environment
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", sRgSettingsEffectivePorosityCoefficient)
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", sRgSettingsHydraulicConductivityCoefficient)
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", sRgSettingsEffectiveSaturationCoefficient)
            ' The RAI directory is saved even when export was off, in which case the value passed
            ' is Nothing.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", stringRaiFileDirectory)

            ' Add output to the map
            If m_gpUtilities.CanAddToMap = True Then
                If m_geoProcessor.AddOutputsToMap Then

                    If Not pGPVOutTS.IsEmpty Then
                        pApLayer = pApLayers.GetApLayerByTagName("TSTARGET")
                        ' The value is rebuilt from the resolved TSTARGET table path, so the map
                        ' and the output parameter point at the dataset that was actually written.
                        pGPVOutTS = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPTableViewTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(pGPVOutTS, pParamOutTS)

                        m_gpUtilities.AddToMap(pGPVOutTS, pApLayer.Name, False, Nothing)
                        ' The output parameter is left holding the full table path for the caller.
                        pParamOutTS.Value.SetAsText(pApLayer.FullDataPathFC)
                    End If

                End If
            End If
        Catch ex As Exception
            ' Any exception ends the run as a single error message with code 2 that holds the full
            ' exception text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region

#Region "IGPFunction Members"

    ''' <summary>
    ''' The IGPFunction members have empty bodies and so return their type's default value (Nothing,
    ''' 0 or False) or do nothing; all working logic is in the IGPFunction2 members above.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

        End Get
    End Property


    ''' <summary>
    ''' Leaves the validation messages as they are: the only call reads IsError through a cast to
    ''' IGPMessage and discards the result, and any exception from that cast is logged rather than
    ''' raised.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the incoming values as the validation schema and rebuilds the two variable pickers
    ''' whenever the variable definition table has changed. It then attaches the TSTARGET field
    ''' definitions to the output parameter. Exceptions are logged, and the cursor is released on
    ''' every path.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim pSF As ApField
        Dim pParam As IGPParameter
        Dim pApLayer As ApLayer
        Dim pApL As ApLayer
        Dim vCursor As ICursor
        Try
            ' From here on Validate checks values against this array instead of the one built by
            ' ParameterInfo.
            m_parameters = paramvalues
            ' try to populate the GP Domain in tstype
            Dim pGPV As IGPValue
            ' Reads the variable definition table parameter, position 5, as the source for the
            ' pickers.
            pParam = paramvalues.Element(m_TSTypeTableIndex)
            pGPV = m_gpUtilities.UnpackGPValue(pParam)

            ' The pickers are rebuilt only while the table parameter has not yet been validated,
            ' which happens after the user picks or changes the table.
            If Not pParam.HasBeenValidated Then
                Dim pGPVRainfall As IGPValue
                Dim pGPVExcessRainfall As IGPValue
                Dim pGPParameterEdit1 As IGPParameterEdit3
                Dim pGPParameterEdit2 As IGPParameterEdit3

                ' Both picker parameters are unpacked so they can get the new domain and a new
                ' first value together.
                pGPParameterEdit1 = paramvalues.Element(m_TSTypeRainfallIndex)
                pGPVRainfall = m_gpUtilities.UnpackGPValue(pGPParameterEdit1)
                pGPParameterEdit2 = paramvalues.Element(m_TSTypeExcessIndex)
                pGPVExcessRainfall = m_gpUtilities.UnpackGPValue(pGPParameterEdit2)

                ' A new empty domain is built each time, so codes from an earlier table do not
                ' carry over.
                Dim pGPCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomainClass()
                Try
                    Dim pTable As ITable
                    Dim pRow As IRow
                    Dim pDEName As Object
                    Dim pDEID As Object
                    Dim vIndexName As Integer
                    Dim vIndexID As Integer
                    Dim pQueryFilter As IQueryFilter

                    pQueryFilter = Nothing
                    ' Resolves the table view to a table; when it cannot be decoded, pTable stays
                    ' Nothing and no codes are added.
                    m_gpUtilities.DecodeTableView(pGPV, pTable, pQueryFilter)

                    If Not pTable Is Nothing Then
                        vIndexName = pTable.FindField("VARNAME")
                        vIndexID = pTable.FindField("HYDROID")
                        ' Both positions must be greater than zero; FindField gives -1 for a
                        ' missing field, so the scan runs only when both VARNAME and HYDROID are
                        ' found after the first field position.
                        If (vIndexID > 0) And (vIndexName > 0) Then

                            ' A non-recycling cursor over all rows; each row's HYDROID becomes a
                            ' code in the domain.
                            vCursor = pTable.Search(Nothing, False)
                            pRow = vCursor.NextRow
                            While Not pRow Is Nothing
                                pDEName = pRow.Value(vIndexName)
                                pDEID = pRow.Value(vIndexID)
                                ' Rows with a null name or id are skipped; e.g. HYDROID 12 with
                                ' VARNAME "Rainfall" adds code 12 labelled "12-Rainfall".
                                If Not IsDBNull(pDEName) And Not IsDBNull(pDEID) Then
                                    'add to the domain
                                    pGPCodedValueDomain.AddStringCode(pDEID, pDEID & "-" & pDEName)

                                End If
                                pRow = vCursor.NextRow

                            End While
                        End If
                    End If

                    ' The cursor is released as soon as the scan ends; the Finally block releases
                    ' it again only if an exception left it set.
                    If Not vCursor Is Nothing Then
                        Marshal.ReleaseComObject(vCursor)
                        vCursor = Nothing
                    End If
                Catch ex As Exception

                End Try

                ' With at least one code, both pickers get the domain and both are set to its
                ' first code; with none they keep the placeholder domain from ParameterInfo.
                If (pGPCodedValueDomain.CodeCount > 0) Then
                    pGPParameterEdit1.Domain = pGPCodedValueDomain
                    ' Setting both pickers to the same first code means the user must change at
                    ' least one of them to pick different rainfall and excess variables.
                    pGPVRainfall.SetAsText(pGPCodedValueDomain.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(pGPVRainfall, pGPParameterEdit1)
                    pGPParameterEdit2.Domain = pGPCodedValueDomain
                    pGPVExcessRainfall.SetAsText(pGPCodedValueDomain.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(pGPVExcessRainfall, pGPParameterEdit2)

                End If

            End If
            ' Enumerate the output table
            ' and populate the output time series
            Dim pApLayers As New ApLayers
            ' Output Layer here
            pApLayer = pApLayers.Create("TSTARGET", True)
            ' These are the four TSTARGET fields, all flagged ApShouldExist, matching the field
            ' list Execute uses for the output table.
            With pApLayer.Fields
                'FeatureID
                pSF = .Create("FEATUREID", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pSF, pSF.TagName)
                'VARID
                pSF = .Create("VARID", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pSF, pSF.TagName)
                'Time Series
                pSF = .Create("TSTIME", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pSF, pSF.TagName)
                'Time Series Value
                pSF = .Create("TSVALUE", ApField.ApFieldMustExist.ApShouldExist)
                .Add(pSF, pSF.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The output time series table parameter (index 14) is updated with the TSTARGET field
            ' definitions, which are the same four fields the output table declares in Execute.
            pParam = paramvalues.Element(m_targetTSIndex)
            pApL = pApLayers.GetApLayerByTagName("TSTARGET")
            ' Looks up the configured TSTARGET table by tag name with an empty data file argument;
            ' the configured layer and the declared fields are then merged into the output
            ' parameter.
            pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
            pApL.TagName, "", True, ApLayer.ApLayerType.EnumTable, Nothing, _
            ApLayer.ApHas.ApHas_NotImportant, ApLayer.ApHas.ApHas_NotImportant)
            ApConfigGP.UpdateGPParameterWithFields(pParam, pApL, pApLayer)


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        Finally
            ' Releases the cursor if an exception stopped the scan before the release above.
            If Not vCursor Is Nothing Then
                Marshal.ReleaseComObject(vCursor)
                vCursor = Nothing
            End If

        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

    End Function

#End Region
End Class
