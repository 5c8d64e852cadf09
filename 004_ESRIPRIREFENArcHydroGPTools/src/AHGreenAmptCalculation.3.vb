' Defines a geoprocessing function that computes Green and Ampt excess rainfall time series from
' subwatershed, soil/land-use/precipitation polygons, two lookup tables and time series tables.
' ParameterInfo builds nineteen parameters whose positions (0 to 18) are the indexes Validate and
' Execute read, filling defaults from the Arc Hydro configuration. Validate and Execute both swap
' any failing layer input among the first six for the layer configured under that tag, then
' validate again. Execute maps each input to a field schema, resolves them into ApLayers, runs
' ArcHydroOp.GreenAmptExcessRainCalc and writes the coefficients back to the configuration.
' ParameterInfo must run first, because it creates m_gpUtilities and the program manager state
' that the other two rely on.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGPNoAHD
Imports System.IO
Imports System.Runtime.InteropServices
Imports ApFramework9
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' ComClass supplies the COM class, interface and event identifiers, and ProgId gives the
''' registered name under which this function is exposed to COM callers.
''' </summary>
<ComClass("f2c446a1-6d94-424a-a567-09c9fb6838df", "340a2733-e7e6-4a49-a4bb-c0805d9240c3", "7517fcfa-38ff-493b-a8de-934d395db10d"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptCalculation")> _
Public Class AHGreenAmptCalculation
    Implements IGPFunction

#Region "Class Constructor"
    ''' <summary>
    ''' Only fixed values are set here; configuration loading is deferred to ParameterInfo and
    ''' Execute, which both look up the program manager each time they run.
    ''' </summary>
    Public Sub New()
        m_metaDataFile = "ComputeGreenAmptExcessRain_archydro.xml"
        m_helpContextID = 60060001

        'Create an instance of the geoprocessor.
        m_geoProcessor = New GeoProcessorClass
    End Sub
#End Region

#Region "Private Properties"
    ''' <summary>
    ''' Esri Geoprocessor object
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    'create the geoprocessing object
    Private m_geoProcessor As GeoProcessorClass
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it without checking, so they
    ''' depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities

    Private m_metaDataFile As String 'Set in constructor
    Private m_helpContextID As Long 'Set in constructor
    ''' <summary>
    ''' Cached from ParameterInfo on the first Validate call and reused by Execute as the parameter
    ''' definitions for InternalValidate.
    ''' </summary>
    Private m_parameters As IArray

    'ArcHydroConfiguration Settings
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Configuration node key passed to every GetApLayer, GetFunctionParam and SetFunctionParam
    ''' call; it is assigned from LoadXml when no program manager is attached to the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Assigned only when a program manager is found in the map; on the XML-only path it keeps
    ''' whatever value it already had.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Path of ArcHydroTools.xml under the application folder; Execute uses its directory to place
    ''' the default RAI output folder.
    ''' </summary>
    Private m_ahdName As String

#End Region

#Region "IGPFunction Interface Implementations"

    ''' <summary>
    ''' Indicate the internal Name of the GP tool
    ''' </summary>
    ''' <remarks>Short Name - no spaces</remarks>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' The same string is passed to the function factory in FullName, so both must change
            ' together.
            Return "ComputeGreenAmptExcessRain"
        End Get
    End Property


    ''' <summary>
    ''' Indicate the name displayed in the ArcToolbox
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Compute Green and Ampt Excess Rainfall"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Indicate the Fully qualified name of the object.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim aFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up this tool's name object through the package factory using the same string
            ' that Name returns.
            Return aFactory.GetFunctionName("ComputeGreenAmptExcessRain")
        End Get
    End Property

    ''' <summary>
    ''' Reserved for future use
    ''' </summary>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' The HelpContext number
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Returns the help topic number assigned in the constructor.
            Return m_helpContextID
        End Get
    End Property

    ''' <summary>
    ''' The HelpFile name
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Returns True unconditionally, so no license condition ever disables the tool.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any exception makes the property return Nothing instead of a partial parameter list,
            ' and the Finally block forces a collection after every call, whether it succeeded or
            ' failed.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' A program manager already attached to the open map is preferred; otherwise one
                ' is built from ArcHydroTools.xml, and its returned node name becomes the
                ' configuration key for all lookups below.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-attached manager, the project name comes from the map element,
                    ' and GetApLayer uses it to find the configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim hydroLayer As ApLayer
                Dim fldName As String
                Dim params As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim gpParam As IGPParameterEdit

                'Input Parameters
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", fldName, True)
                ' Input parameters pass an empty field name; only the output table parameter
                ' passes the fldName returned by its own layer lookup.
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Spatial Parameters"
                ' Validate and Execute address parameters by their position in params, so the
                ' order of Add calls fixes the indexes; each display order is one more than its
                ' index, so 1 here is Element(0).
                gpParam.DisplayOrder = 1
                params.Add(gpParam)

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", fldName, True)
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_soil_landuse_precip_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Spatial Parameters"
                gpParam.DisplayOrder = 2
                params.Add(gpParam)

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", fldName, True)
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Spatial Parameters"
                gpParam.DisplayOrder = 3
                params.Add(gpParam)

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", fldName, True)
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Spatial Parameters"
                gpParam.DisplayOrder = 4
                params.Add(gpParam)

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", fldName, True)
                ' The time series table at index 4 and the type info table at index 5 are the last
                ' two layer inputs that Validate and Execute replace when they fail.
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 5
                params.Add(gpParam)

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", fldName, True)
                gpParam = GetGPParameterFromApLayer("", hydroLayer, "in_tstype_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 6
                params.Add(gpParam)

                ' Index 6; Execute passes its text to the calculation as the time series type ID
                ' for the rainfall input.
                gpParam = GetGPParameterLong(0, 1, "tstypeid_rainfall", "Rainfall TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 7
                params.Add(gpParam)

                ' Index 7; Execute passes its text to the calculation as the time series type ID
                ' for the excess rainfall output.
                gpParam = GetGPParameterLong(0, 1, "tstypeid_excess_rainfall", "Excess Rainfall TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 8
                params.Add(gpParam)

                ' Start and end times at indexes 8 and 9 reach the calculation only as the text of
                ' their GP values.
                gpParam = GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 9
                params.Add(gpParam)

                gpParam = GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Time Series Parameters"
                gpParam.DisplayOrder = 10
                params.Add(gpParam)

                ' Index 10; if it arrives empty, Execute substitutes 1 before calling the
                ' calculation.
                gpParam = GetGPParameterDouble(1, 1, "design_rain_constant", "Design Rain Constant", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999)
                gpParam.DisplayOrder = 11
                gpParam.Category = "Time Series Parameters"
                params.Add(gpParam)

                'Green and Ampt Coefficients
                Dim defaultValue As String
                ' The stored configuration value becomes the default; Execute saves the
                ' coefficient after a successful run, so the last value used becomes the next
                ' default.
                defaultValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", "")
                ' A non-numeric or missing entry falls back to a built-in value; for example a
                ' stored "0.35" stays 0.35, while an empty string gives 0.9.
                defaultValue = IIf(IsNumeric(defaultValue), defaultValue, 0.9)
                gpParam = GetGPParameterDouble(defaultValue, 0, "effective_porosity", "Effective Porosity", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                gpParam.Category = "Green and Ampt Coefficients"
                gpParam.DisplayOrder = 12
                params.Add(gpParam)

                defaultValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", "")
                ' Same fallback rule as porosity, with 0.5 used when the stored hydraulic
                ' conductivity entry is not numeric.
                defaultValue = IIf(IsNumeric(defaultValue), defaultValue, 0.5)
                gpParam = GetGPParameterDouble(defaultValue, 0, "hydraulic_conductivity", "Hydraulic Conductivity", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                gpParam.Category = "Green and Ampt Coefficients"
                gpParam.DisplayOrder = 13
                params.Add(gpParam)

                defaultValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", "")
                ' Same fallback rule, with 0.15 used when the stored effective saturation entry is
                ' not numeric.
                defaultValue = IIf(IsNumeric(defaultValue), defaultValue, 0.15)
                gpParam = GetGPParameterDouble(defaultValue, 0, "effective_saturation", "Effective Saturation", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                gpParam.Category = "Green and Ampt Coefficients"
                gpParam.DisplayOrder = 14
                params.Add(gpParam)

                'Output Parameters

                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTARGET", fldName, True)
                ' Index 14 is the output table; unlike the inputs, it receives the field name
                ' returned by the TSTARGET lookup, and Validate later refreshes its fields.
                gpParam = GetGPParameterFromApLayer(fldName, hydroLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.Category = "Output Parameters"
                gpParam.DisplayOrder = 15
                params.Add(gpParam)

                ' The domain maps the two keywords to true and false; Execute compares the value
                ' text with "true" to decide.
                Dim gpDomain As IGPDomain = ReturnBooleanDomain("REPORT_SLURP_YES", "REPORT_SLURP_NO")
                gpParam = GetGPParameterBoolean(gpDomain, False, "report_slurp", "Create Time Series for SLURP", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                gpParam.Category = "Output Parameters"
                gpParam.DisplayOrder = 16
                params.Add(gpParam)

                ' Index 16; an empty value is treated as an increment of 1 in Execute.
                gpParam = GetGPParameterLong(1, 1, "output_timestep_increment", "Output Timestep Increment", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                gpParam.DisplayOrder = 17
                gpParam.Category = "Output Parameters"
                params.Add(gpParam)

                gpDomain = ReturnBooleanDomain("EXPORT_RAI_YES", "EXPORT_RAI_NO")
                gpParam = GetGPParameterBoolean(gpDomain, False, "export_rai", "Export to RAI", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                gpParam.Category = "Output Parameters"
                gpParam.DisplayOrder = 18
                params.Add(gpParam)

                ' Index 18; if it is left empty while RAI export is on, Execute creates an RAI
                ' folder beside the configuration file.
                gpParam = GetGPParameterFolder("", "rai_path", "RAI Path", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                gpParam.Category = "Output Parameters"
                gpParam.DisplayOrder = 19
                params.Add(gpParam)

                ' A new array is built on every call; Validate keeps only the first one it
                ' receives.
                Return params
            Catch ex As Exception
                Return Nothing
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' The tool framework calls this to check and correct parameter values; it returns the
    ''' validation messages, or Nothing if an exception occurs.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try

            Dim updatedParam As Boolean = False
            ' Caches the definitions once so later validations compare against the same parameter
            ' set.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' Messages are read by position below, with message i paired with paramvalues element
            ' i, which matches the order built in ParameterInfo.
            Dim updateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Update Subwatershed parameter
            Dim updateMessage As IGPMessage = updateMessages.GetMessage(0)
            ' When validation flags the subwatershed input, for example because a required value
            ' is empty, the layer configured under the Subwatershed tag is packed into that
            ' parameter instead.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(0)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", fldName, True)
                ' Builds a GP value from the configured layer so it can replace the user's value
                ' in place.
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                ' Marks that a value changed, so validation is repeated with the substituted
                ' value.
                updatedParam = True
            End If

            'Update SoilLUPrecipPoly parameter
            updateMessage = updateMessages.GetMessage(1)
            ' Same substitution for index 1, using the layer configured under the SoilLUPrecipPoly
            ' tag.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(1)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", fldName, True)
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                updatedParam = True
            End If

            'Update SoilLookup parameter
            updateMessage = updateMessages.GetMessage(2)
            ' Same substitution for index 2, using the SoilLookup tag.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(2)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", fldName, True)
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                updatedParam = True
            End If

            'Update LandUseLookup parameter
            updateMessage = updateMessages.GetMessage(3)
            ' Same substitution for index 3, using the LandUseLookup tag.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(3)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", fldName, True)
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                updatedParam = True
            End If

            'Update TSTABLE parameter
            updateMessage = updateMessages.GetMessage(4)
            ' Same substitution for index 4, using the TSTABLE tag.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(4)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", fldName, True)
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                updatedParam = True
            End If

            'Update TSTYPEINFO parameter
            updateMessage = updateMessages.GetMessage(5)
            ' Same substitution for index 5, using the TSTYPEINFO tag; the remaining parameters
            ' are never replaced.
            If updateMessage.IsError() Then
                Dim parm As IGPParameter = paramvalues.Element(5)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parm)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", fldName, True)
                Dim gpValue As IGPValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parm)
                updatedParam = True
            End If

            If updatedParam Then
                ' Validating again refreshes the messages, so the returned result describes the
                ' substituted values rather than the original errors.
                updateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' The output table is refreshed only when no message reaches error severity.
            If updateMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim layers As ApLayers = New ApLayers

                ' Builds an in-memory TSTARGET description with four optional string fields, the
                ' same schema Execute uses for its output.
                Dim tsTargetLayer As ApLayer = layers.Create("TSTARGET", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
                Dim tsTargetLayerFields As ApFields = tsTargetLayer.Fields
                Dim tsTargetLayerField As ApField = tsTargetLayerFields.Create("FEATUREID", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
                tsTargetLayerFields.Add(tsTargetLayerField)
                tsTargetLayerField = tsTargetLayerFields.Create("TSTYPEID", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
                tsTargetLayerFields.Add(tsTargetLayerField)
                tsTargetLayerField = tsTargetLayerFields.Create("TSDATETIME", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
                tsTargetLayerFields.Add(tsTargetLayerField)
                tsTargetLayerField = tsTargetLayerFields.Create("TSVALUE", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
                tsTargetLayerFields.Add(tsTargetLayerField)
                layers.Add(tsTargetLayer)

                tsTargetLayer = layers.GetApLayerByTagName("TSTARGET")
                ' Only the tag name of the in-memory layer is passed on; the configured TSTARGET
                ' layer is resolved from the current configuration and project name.
                Dim tsTarget As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tsTargetLayer.TagName, "", True)

                'Updating output table parameter with the target fields
                Dim gpValue As IGPValue
                ' Index 14 is the output table parameter defined in ParameterInfo.
                Dim parm As IGPParameter = paramvalues.Element(14)
                gpValue = m_gpUtilities.UnpackGPValue(parm)
                ' Fills the output parameter with the fields of the configured target layer.
                UpdateGPParameterWithFields(parm, tsTarget)
            End If

            ' Returns either the first or the repeated validation result, depending on whether any
            ' parameter was replaced.
            Return updateMessages

        Catch ex As Exception
            ' An exception yields Nothing instead of a message set.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the tool: it repeats Validate's substitution, unpacks all nineteen values, resolves
    ''' them against field schemas, runs the calculation, persists the coefficients and adds the
    ''' output table to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Try
            ' Validates without updating values, using the definitions Validate cached in
            ' m_parameters.
            Dim updateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim inRAIPath As String
            Dim gpValue As IGPValue
            Dim statusBar As IStatusBar

            Dim updatedParam As Boolean
            ' An overall error forces a second validation later, even if none of the first six
            ' messages is individually an error.
            If updateMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updatedParam = True
            End If

            'Update Subwatershed parameter
            Dim updateMessage As IGPMessage = updateMessages.GetMessage(0)
            ' Same substitution as Validate for index 0, using the layer configured under the
            ' Subwatershed tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(0)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            'Update SoilLUPrecipPoly parameter
            updateMessage = updateMessages.GetMessage(1)
            ' Substitution for index 1 with the SoilLUPrecipPoly tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(1)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            'Update SoilLookup parameter
            updateMessage = updateMessages.GetMessage(2)
            ' Substitution for index 2 with the SoilLookup tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(2)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            'Update LandUseLookup parameter
            updateMessage = updateMessages.GetMessage(3)
            ' Substitution for index 3 with the LandUseLookup tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(3)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            'Update TSTABLE parameter
            updateMessage = updateMessages.GetMessage(4)
            ' Substitution for index 4 with the TSTABLE tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(4)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            'Update TSTYPEINFO parameter
            updateMessage = updateMessages.GetMessage(5)
            ' Substitution for index 5 with the TSTYPEINFO tag.
            If updateMessage.IsError() Then
                Dim parmTemp As IGPParameter = paramvalues.Element(5)
                Dim gpValueTemp As IGPValue = m_gpUtilities.UnpackGPValue(parmTemp)

                Dim hydroLayer As ApLayer
                Dim fldName As String
                hydroLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", fldName, True)
                gpValue = GPValueFromApLayer(fldName, hydroLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parmTemp)
                updatedParam = True
            End If

            If updatedParam Then
                ' Revalidates so the error check below sees the substituted values.
                updateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            If updateMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' An error still present after substitution skips the whole run; control passes
                ' through the empty Finally and the Sub returns.
                Exit Try
            End If

            'Input Parameters
            Dim param As IGPParameter

            ' Values are unpacked by position 0 through 18, in the same order ParameterInfo added
            ' them.
            param = paramvalues.Element(0)
            Dim subwatershedFeaturesValue As IGPValue
            subwatershedFeaturesValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(1)
            Dim soilLandUsePrecipValue As IGPValue
            soilLandUsePrecipValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(2)
            Dim soilTableValue As IGPValue
            soilTableValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(3)
            Dim landUseTableValue As IGPValue
            landUseTableValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(4)
            Dim timeSeriesTableValue As IGPValue
            timeSeriesTableValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(5)
            Dim tsTypeInfoTableValue As IGPValue
            tsTypeInfoTableValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(6)
            Dim inTsTypeIDRainfallValue As IGPValue
            inTsTypeIDRainfallValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(7)
            Dim inTsTypeIDExcessRainValue As IGPValue
            inTsTypeIDExcessRainValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(8)
            Dim inStartTimeValue As IGPValue
            inStartTimeValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(9)
            Dim inEndTimeValue As IGPValue
            inEndTimeValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(10)
            Dim inDesignRainConstantValue As IGPValue
            inDesignRainConstantValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(11)
            Dim coefEffectivePorosityValue As IGPValue
            coefEffectivePorosityValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(12)
            Dim coefHydraulicConductivityValue As IGPValue
            coefHydraulicConductivityValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(13)
            Dim coefEffectiveSaturationValue As IGPValue
            coefEffectiveSaturationValue = m_gpUtilities.UnpackGPValue(param)

            Dim tsTargetParam As IGPParameter
            ' The parameter object itself is kept, because the output value is packed back into it
            ' after the run.
            tsTargetParam = paramvalues.Element(14)
            Dim TsTargetValue As IGPValue
            TsTargetValue = m_gpUtilities.UnpackGPValue(tsTargetParam)

            param = paramvalues.Element(15)
            Dim inReportSLURPValue As IGPValue
            inReportSLURPValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(16)
            Dim inPrintTimestepIncrementValue As IGPValue
            inPrintTimestepIncrementValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(17)
            Dim inExportRAIValue As IGPValue
            inExportRAIValue = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(18)
            Dim inRAIPathValue As IGPValue
            inRAIPathValue = m_gpUtilities.UnpackGPValue(param)

            'Connect to ArcMap application
            m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
            ' Repeats ParameterInfo's connection logic so that layer lookups and saved settings
            ' use the current map, or the XML configuration when no map manager exists.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Debug level from the program manager, passed on to the calculation.
            Dim iProgDebug As Integer = m_apProgMgr.iProgDebug

            ' Maps each layer tag name to the user's GP value; GetApLayersByGPValueCollection
            ' pairs each schema below with its value through this key.
            Dim dictLayerValues As Hashtable = New Hashtable

            'Set up subwatershed feature
            Dim layers As ApLayers = New ApLayers

            ' Schema for the subwatershed input; HYDROID and NAME are both flagged ApRequired.
            Dim subwatershedLayer As ApLayer = layers.Create("Subwatershed", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim subwatershedFields As ApFields = subwatershedLayer.Fields
            Dim subwatershedField As ApField = subwatershedFields.Create("HYDROID", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            subwatershedFields.Add(subwatershedField)
            subwatershedField = subwatershedFields.Create("NAME", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            subwatershedFields.Add(subwatershedField)
            layers.Add(subwatershedLayer)
            dictLayerValues.Add(subwatershedLayer.TagName, subwatershedFeaturesValue)

            ' HYDROID, KEYFROM, PCTFROM, SOILCODE and LANDUSECODE are flagged required; the six
            ' optional fields repeat names that the two lookup tables below carry as required.
            Dim soilLUPrecipLayer As ApLayer = layers.Create("SoilLUPrecipPoly", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim soilLUPrecipFields As ApFields = soilLUPrecipLayer.Fields
            Dim soilLUPrecipField As ApField = soilLUPrecipFields.Create("HYDROID", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("KEYFROM", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("PCTFROM", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("SOILCODE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("LANDUSECODE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("PCTIMP", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("DCIA", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("KSAT", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("SOILSTORAGE", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("SOILSUCTION", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            soilLUPrecipField = soilLUPrecipFields.Create("POROSITY", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLUPrecipFields.Add(soilLUPrecipField)
            layers.Add(soilLUPrecipLayer)
            dictLayerValues.Add(soilLUPrecipLayer.TagName, soilLandUsePrecipValue)

            ' Lookup table keyed by SOILCODE, the same field name the polygon schema carries, with
            ' KSAT, SOILSTORAGE, SOILSUCTION and POROSITY all required.
            Dim soilLookupTableLayer As ApLayer = layers.Create("SoilLookup", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim soilLookupTableFields As ApFields = soilLookupTableLayer.Fields
            Dim soilLookupTableField As ApField = soilLookupTableFields.Create("SOILCODE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLookupTableFields.Add(soilLookupTableField)
            soilLookupTableField = soilLookupTableFields.Create("KSAT", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLookupTableFields.Add(soilLookupTableField)
            soilLookupTableField = soilLookupTableFields.Create("SOILSTORAGE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLookupTableFields.Add(soilLookupTableField)
            soilLookupTableField = soilLookupTableFields.Create("SOILSUCTION", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLookupTableFields.Add(soilLookupTableField)
            soilLookupTableField = soilLookupTableFields.Create("POROSITY", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            soilLookupTableFields.Add(soilLookupTableField)
            layers.Add(soilLookupTableLayer)
            dictLayerValues.Add(soilLookupTableLayer.TagName, soilTableValue)

            ' Lookup table keyed by LANDUSECODE, with PCTIMP and DCIA required.
            Dim landUseLookupTableLayer As ApLayer = layers.Create("LandUseLookup", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim landUseLookupTableFields As ApFields = landUseLookupTableLayer.Fields
            Dim landUseLookupTableField As ApField = landUseLookupTableFields.Create("LANDUSECODE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            landUseLookupTableFields.Add(landUseLookupTableField)
            landUseLookupTableField = landUseLookupTableFields.Create("PCTIMP", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            landUseLookupTableFields.Add(landUseLookupTableField)
            landUseLookupTableField = landUseLookupTableFields.Create("DCIA", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            landUseLookupTableFields.Add(landUseLookupTableField)
            layers.Add(landUseLookupTableLayer)
            dictLayerValues.Add(landUseLookupTableLayer.TagName, landUseTableValue)

            ' Time series input; FEATUREID, TSTYPEID, TSDATETIME and TSVALUE are required, while
            ' TSDATETIME_DBL is optional.
            Dim timeSeriesTableLayer As ApLayer = layers.Create("TSTABLE", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim timeSeriesTableFields As ApFields = timeSeriesTableLayer.Fields
            Dim timeSeriesTableField As ApField = timeSeriesTableFields.Create("FEATUREID", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            timeSeriesTableFields.Add(timeSeriesTableField)
            timeSeriesTableField = timeSeriesTableFields.Create("TSTYPEID", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            timeSeriesTableFields.Add(timeSeriesTableField)
            timeSeriesTableField = timeSeriesTableFields.Create("TSDATETIME", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            timeSeriesTableFields.Add(timeSeriesTableField)
            timeSeriesTableField = timeSeriesTableFields.Create("TSVALUE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            timeSeriesTableFields.Add(timeSeriesTableField)
            timeSeriesTableField = timeSeriesTableFields.Create("TSDATETIME_DBL", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            timeSeriesTableFields.Add(timeSeriesTableField)
            layers.Add(timeSeriesTableLayer)
            dictLayerValues.Add(timeSeriesTableLayer.TagName, timeSeriesTableValue)

            ' Type info table; TSTYPEID, TSINTERVAL and DATATYPE are all required.
            Dim tsTypeInfoTableLayer As ApLayer = layers.Create("TSTYPEINFO", True, ApLayerType.ApInMemory, ApLayerCreation.ApReplace, Nothing, esriGeometryType.esriGeometryPoint)
            Dim tsTypeInfoTableFields As ApFields = tsTypeInfoTableLayer.Fields
            Dim tsTypeInfoTableField As ApField = tsTypeInfoTableFields.Create("TSTYPEID", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTypeInfoTableFields.Add(tsTypeInfoTableField)
            tsTypeInfoTableField = tsTypeInfoTableFields.Create("TSINTERVAL", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTypeInfoTableFields.Add(tsTypeInfoTableField)
            tsTypeInfoTableField = tsTypeInfoTableFields.Create("DATATYPE", ApFieldMustExist.ApRequired, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTypeInfoTableFields.Add(tsTypeInfoTableField)
            layers.Add(tsTypeInfoTableLayer)
            dictLayerValues.Add(tsTypeInfoTableLayer.TagName, tsTypeInfoTableValue)

            ' Unlike the inputs, the target is created as a table with ApCreateNew and False as
            ' the second argument; all four of its fields are optional.
            Dim tsTargetLayer As ApLayer = layers.Create("TSTARGET", False, ApLayerType.ApTable, ApLayerCreation.ApCreateNew, Nothing, esriGeometryType.esriGeometryPoint)
            Dim tsTargetLayerFields As ApFields = tsTargetLayer.Fields
            Dim tsTargetLayerField As ApField = tsTargetLayerFields.Create("FEATUREID", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTargetLayerFields.Add(tsTargetLayerField)
            tsTargetLayerField = tsTargetLayerFields.Create("TSTYPEID", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTargetLayerFields.Add(tsTargetLayerField)
            tsTargetLayerField = tsTargetLayerFields.Create("TSDATETIME", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTargetLayerFields.Add(tsTargetLayerField)
            tsTargetLayerField = tsTargetLayerFields.Create("TSVALUE", ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing)
            tsTargetLayerFields.Add(tsTargetLayerField)
            layers.Add(tsTargetLayer)
            dictLayerValues.Add(tsTargetLayer.TagName, TsTargetValue)

            Dim errMessage As String = ""
            Dim resultLayers As ApLayers
            ' Resolves every schema against its GP value; on failure errMessage is filled instead
            ' of an exception being thrown.
            resultLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, dictLayerValues, errMessage, Nothing)

            ' Any resolution error is reported with code 2, and the calculation is skipped.
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Try
            End If

            Dim boolReportSLURP As Boolean
            ' Only the exact text "true" turns the option on; "false" or an empty value leaves it
            ' False.
            If Not inReportSLURPValue.IsEmpty Then
                If inReportSLURPValue.GetAsText = "true" Then
                    boolReportSLURP = True
                Else
                    boolReportSLURP = False
                End If
            Else : boolReportSLURP = False
            End If

            Dim boolExportRAI As Boolean
            ' No else branch is needed, because an unset Boolean is already False, so an empty
            ' value means no RAI export.
            If Not inExportRAIValue.IsEmpty Then
                If inExportRAIValue.GetAsText = "true" Then
                    boolExportRAI = True
                Else
                    boolExportRAI = False
                End If
            End If

            Dim intPrintTimestepIncrement As Integer
            If inPrintTimestepIncrementValue.IsEmpty Then
                intPrintTimestepIncrement = 1
            Else
                ' The text is converted implicitly to Integer; for example "3" becomes 3, and
                ' non-numeric text would throw into the outer Catch.
                intPrintTimestepIncrement = inPrintTimestepIncrementValue.GetAsText
            End If

            Dim inDesignRainConstantSingle As Double
            If inDesignRainConstantValue.IsEmpty Then
                inDesignRainConstantSingle = 1
            Else
                ' Converted implicitly from text; an empty value was already mapped to 1 above.
                inDesignRainConstantSingle = inDesignRainConstantValue.GetAsText
            End If

            If boolExportRAI Then
                ' With export on and no path given, an RAI folder is created beside
                ' ArcHydroTools.xml if it does not exist yet. With export off, inRAIPath stays
                ' Nothing and is still passed on and saved.
                If inRAIPathValue.GetAsText = "" Then
                    Dim fi As FileInfo = New FileInfo(m_ahdName)
                    Dim di As DirectoryInfo = New DirectoryInfo(fi.Directory.FullName + "\" + "RAI")
                    If Not di.Exists Then
                        di.Create()
                    End If
                    inRAIPath = di.FullName
                Else
                    inRAIPath = inRAIPathValue.GetAsText
                End If
            End If

            Dim defaultValue As String
            defaultValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RoundingConstant", "")
            ' The rounding constant comes from the configuration, with 3 used when the stored
            ' value is not numeric.
            defaultValue = IIf(IsNumeric(defaultValue), defaultValue, 3)

            ' statusBar stays Nothing unless ApProgMgrInMap is set, and the calculation receives
            ' that Nothing.
            If Not ApProgMgrInMap Is Nothing Then
                statusBar = m_apProgMgr.pStatusBar
            End If

            Dim gValue As String = coefEffectivePorosityValue.GetAsText
            ' Each coefficient's text passes through ParseNumberWithRegionalSettingsDelimiter; the
            ' processed strings are both used in the calculation and saved to the configuration.
            gValue = ParseNumberWithRegionalSettingsDelimiter(gValue)
            Dim kValue As String = coefHydraulicConductivityValue.GetAsText
            kValue = ParseNumberWithRegionalSettingsDelimiter(kValue)
            Dim sValue As String = coefEffectiveSaturationValue.GetAsText
            sValue = ParseNumberWithRegionalSettingsDelimiter(sValue)
            ' The Double is passed through the same parser, and the result is assigned back to the
            ' Double.
            inDesignRainConstantSingle = ParseNumberWithRegionalSettingsDelimiter(inDesignRainConstantSingle)

            ' Runs the calculation on the resolved layers; failures come back through errMessage,
            ' and progress and cancellation go through trackcancel, message and statusBar.
            ArcHydroOp.GreenAmptExcessRainCalc(resultLayers, gValue, kValue, sValue, _
                                       inStartTimeValue.GetAsText, inEndTimeValue.GetAsText, _
                                       inTsTypeIDRainfallValue.GetAsText, inTsTypeIDExcessRainValue.GetAsText, _
                                       boolReportSLURP, intPrintTimestepIncrement, inDesignRainConstantSingle, _
                                       defaultValue, inRAIPath, iProgDebug, trackcancel, message, errMessage, statusBar)

            ' A calculation error is reported with code 2, and the settings are not saved.
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Try
            End If

            ' Saving after a successful run makes these values the defaults ParameterInfo offers
            ' next time.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", gValue, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", kValue, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", sValue, "")
            ' Stores the RAI folder that was used, which is Nothing when export was off.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", inRAIPath, "")

            'Adding output to map
            If m_gpUtilities.CanAddToMap AndAlso Not TsTargetValue.IsEmpty Then
                Dim tsTarget As ApLayer = resultLayers.GetApLayerByTagName("TSTARGET")
                ' Rebuilds the output value as a table view from the target's location and name,
                ' so the parameter points at the table that was actually written.
                TsTargetValue = m_gpUtilities.CreateParameterValue(tsTarget.TargetLocation & "\" & tsTarget.Name, New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(TsTargetValue, tsTargetParam)
                ' Adds the table to the map under its own name and writes the same full path back
                ' into the parameter text.
                m_gpUtilities.AddToMap(TsTargetValue, tsTarget.Name, False, Nothing)
                tsTargetParam.Value.SetAsText((tsTarget.TargetLocation & "\" & tsTarget.Name))
            End If

        Catch ex As Exception
            ' Any unexpected exception is reported as a code 2 error with its full text, and the
            ' Finally block does nothing more.
            message.AddError(2, ex.ToString)
        Finally
        End Try

    End Sub

#End Region

End Class
