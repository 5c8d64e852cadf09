' Provides a geoprocessing tool that computes Green and Ampt excess rainfall by linking ArcGIS
' tool parameters to the layers configured in a project document and passing them to
' GreenAmptExcessRainCalc. ParameterInfo loads the document named by the ahdocument environment
' value and builds nineteen parameters, filling the six input tables and the output table from
' configured layers. Validate and Execute both run the framework's internal validation. For each
' of the first six inputs that fails, they put back the configured layer and validate again.
' Execute then binds each table to the fields it needs and runs the calculation. It saves the
' three coefficients and the RAI folder to the document and adds the output table to the map.
' m_gpUtilities is set only in ParameterInfo, and Validate is where m_parameters gets set, so
' Execute depends on one of them having run on the same instance first.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.ArcGIS.Carto

''' <summary>
''' The three GUIDs are the COM class, interface and event identities, and the ProgId is the
''' registered name; changing any of them means existing registrations and references no longer
''' point at this class.
''' </summary>
<ComClass("f2c446a1-6d94-424a-a567-09c9fb6838df", "340a2733-e7e6-4a49-a4bb-c0805d9240c3", "7517fcfa-38ff-493b-a8de-934d395db10d")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptCalculation")> _
Public Class AHGreenAmptCalculation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Created in the constructor and used only to read the ahdocument and ahprojectname
    ''' environment values in ParameterInfo and Execute.
    ''' </summary>
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
    ''' <summary>
    ''' Assigned only inside ParameterInfo, not in the constructor, so Validate and Execute get a
    ''' Nothing reference unless ParameterInfo has run on this instance first.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    Dim m_metaDataFile As String
    ''' <summary>
    ''' Held as Long but returned through an Integer property; 60060001 is below the Integer maximum
    ''' of 2147483647, so the narrowing conversion succeeds.
    ''' </summary>
    Dim m_helpContextID As Long
    ''' <summary>
    ''' Replaced with a new manager in ParameterInfo and again in Execute, each time loading the
    ''' project document, and released in Execute's Finally block, after which it is Nothing.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Path of the project document; it is loaded from, saved back to in Execute, and its folder is
    ''' the base of the default RAI export directory.
    ''' </summary>
    Dim m_ahdName As String
    Dim m_ahProjName As String
    ''' <summary>
    ''' Node name returned by LoadXml; every GetApLayer, GetFunctionParam and SetFunctionParam call
    ''' passes it so lookups and saves address the node that was loaded.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Cached parameter definitions that InternalValidate compares the incoming values against;
    ''' Validate fills it from ParameterInfo on first use and Execute reuses it as is.
    ''' </summary>
    Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray

    '************************************************************************
    Public Sub New()

        ' Only the file name is stored; MetadataFile returns it unchanged for the framework to
        ' resolve.
        m_metaDataFile = "ComputeGreenAmptExcessRain_archydro.xml"
        m_helpContextID = 60060001
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    End Sub


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must stay identical to the string passed to the factory in FullName, since the
            ' factory looks the function up by this name.
            Return "ComputeGreenAmptExcessRain"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Compute Green and Ampt Excess Rainfall"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' A new factory is created on every read, and the returned name object comes from the
            ' factory's lookup rather than from this instance.
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return pFactory.GetFunctionName("ComputeGreenAmptExcessRain")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing for every parameter leaves rendering of outputs to the framework's default
    ''' behaviour.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'No custom renderer is necessary for this tool.
        GetRenderer = Nothing
    End Function

    ''' <summary>
    ''' Paired with HelpFile so F1 opens the compiled help at topic 60060001.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            '  Specify the file name of the .chm or .html help that will launch with F1. 
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always True, so the tool is never disabled for licensing reasons.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing makes the framework show its standard tool dialog built from
            ' ParameterInfo.
            Return Nothing
        End Get
    End Property

    '---------------------------------------------------------------------
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Parameters are added in DisplayOrder, so a parameter's zero-based index in this
            ' array, and in the paramvalues array later, is its DisplayOrder minus one; for
            ' example, the output table with DisplayOrder 15 is element 14.
            Dim IParams As ESRI.ArcGIS.esriSystem.IArray

            Dim pSubwatershedFeatureClassParam, pSoilLUPrecipPolyFeatureClassParam, pSoilLookupTableParam, pLanduseLookupTableParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
            Dim pTimeSeriesTableParam, pTimeSeriesTypeTableParam, newGPParam, pSynTargetParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
            Dim pGPDomain As ESRI.ArcGIS.Geodatabase.IGPDomain

            Dim pApLayer As ApFramework9.ApLayer
            Dim pTSTARGETApLayer As ApFramework9.ApLayer
            Dim sAlfaCoeff, sBSSHGACoeff, sKSatCoeff As String
            Dim sErrMsg As String

            Try

                ' This is the only assignment of m_gpUtilities, which is why Validate calls
                ' ParameterInfo before touching the utilities on a fresh instance.
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
                m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
                ' The document name read from the environment is replaced by what
                ' CheckAndCreateAHD returns, and that path is what LoadXml and later lookups use.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml both loads the document into the new manager and returns the node name
                ' that all later configuration calls are keyed on.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                'Initialize the array to hold the parameter info
                IParams = New ESRI.ArcGIS.esriSystem.Array

                'get apLayer from ArcMap
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sErrMsg)

                ' Each input table parameter is built from the configured project layer so the
                ' dialog opens already pointing at it; the empty first argument differs from the
                ' output parameter, which passes sErrMsg.
                pSubwatershedFeatureClassParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pSubwatershedFeatureClassParam.Category = "Spatial Parameters"
                pSubwatershedFeatureClassParam.DisplayOrder = 1
                IParams.Add(pSubwatershedFeatureClassParam)

                'get apLayer from ArcMap
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sErrMsg)

                pSoilLUPrecipPolyFeatureClassParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_soil_landuse_precip_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pSoilLUPrecipPolyFeatureClassParam.Category = "Spatial Parameters"
                pSoilLUPrecipPolyFeatureClassParam.DisplayOrder = 2
                IParams.Add(pSoilLUPrecipPolyFeatureClassParam)

                'get apLayer from ArcMap
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sErrMsg)

                pSoilLookupTableParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pSoilLookupTableParam.Category = "Spatial Parameters"
                pSoilLookupTableParam.DisplayOrder = 3
                IParams.Add(pSoilLookupTableParam)

                'get apLayer from ArcMap
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sErrMsg)

                pLanduseLookupTableParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pLanduseLookupTableParam.Category = "Spatial Parameters"
                pLanduseLookupTableParam.DisplayOrder = 4
                IParams.Add(pLanduseLookupTableParam)

                'get apLayer from ArcMap
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sErrMsg)

                pTimeSeriesTableParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pTimeSeriesTableParam.Category = "Time Series Parameters"
                pTimeSeriesTableParam.DisplayOrder = 5
                IParams.Add(pTimeSeriesTableParam)

                ' The time series type table is the sixth input (index 5) and the last one that
                ' Validate and Execute repair from configuration when validation fails.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sErrMsg)

                pTimeSeriesTypeTableParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_tstype_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pTimeSeriesTypeTableParam.Category = "Time Series Parameters"
                pTimeSeriesTypeTableParam.DisplayOrder = 6
                IParams.Add(pTimeSeriesTypeTableParam)

                'rainfall tstypeID
                newGPParam = ApConfigGP.GetGPParameterLong(0, 1, "tstypeid_rainfall", "Rainfall TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                newGPParam.Category = "Time Series Parameters"
                newGPParam.DisplayOrder = 7
                IParams.Add(newGPParam)

                'excess rainfall tstypeID
                newGPParam = ApConfigGP.GetGPParameterLong(0, 1, "tstypeid_excess_rainfall", "Excess Rainfall TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                newGPParam.Category = "Time Series Parameters"
                newGPParam.DisplayOrder = 8
                IParams.Add(newGPParam)

                'time start
                newGPParam = ApConfigGP.GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                newGPParam.Category = "Time Series Parameters"
                newGPParam.DisplayOrder = 9
                IParams.Add(newGPParam)

                'time end
                newGPParam = ApConfigGP.GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                newGPParam.Category = "Time Series Parameters"
                newGPParam.DisplayOrder = 10
                IParams.Add(newGPParam)

                'design rain 
                newGPParam = ApConfigGP.GetGPParameterDouble(1, 1, "design_rain_constant", "Design Rain Constant", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999)
                newGPParam.DisplayOrder = 11
                newGPParam.Category = "Time Series Parameters"
                IParams.Add(newGPParam)

                'alfa
                sAlfaCoeff = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", "")
                ' Falls back to 0.9 when the saved EffectivePorosityCoefficient is missing or not
                ' numeric, for example when GetFunctionParam returns an empty string; a saved
                ' value such as "0.85" is kept as the default shown to the user.
                sAlfaCoeff = IIf(IsNumeric(sAlfaCoeff), sAlfaCoeff, 0.9)
                ' The saved or fallback coefficient becomes this parameter's default; Execute
                ' writes the user's final value back under the same key, so the next run opens
                ' with it.
                newGPParam = ApConfigGP.GetGPParameterDouble(sAlfaCoeff, 0, "effective_porosity", "Effective Porosity", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                newGPParam.Category = "Green and Ampt Coefficients"
                newGPParam.DisplayOrder = 12
                IParams.Add(newGPParam)

                'ksat
                sKSatCoeff = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", "")
                ' Same fallback rule for HydraulicConductivityCoefficient, with 0.5 used when the
                ' stored text is not numeric.
                sKSatCoeff = IIf(IsNumeric(sKSatCoeff), sKSatCoeff, 0.5)
                newGPParam = ApConfigGP.GetGPParameterDouble(sKSatCoeff, 0, "hydraulic_conductivity", "Hydraulic Conductivity", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                newGPParam.Category = "Green and Ampt Coefficients"
                newGPParam.DisplayOrder = 13
                IParams.Add(newGPParam)

                'bssha
                sBSSHGACoeff = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", "")
                ' Same fallback rule for EffectiveSaturationCoefficient, with 0.15 used when the
                ' stored text is not numeric.
                sBSSHGACoeff = IIf(IsNumeric(sBSSHGACoeff), sBSSHGACoeff, 0.15)
                newGPParam = ApConfigGP.GetGPParameterDouble(sBSSHGACoeff, 0, "effective_saturation", "Effective Saturation", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 1)
                newGPParam.Category = "Green and Ampt Coefficients"
                newGPParam.DisplayOrder = 14
                IParams.Add(newGPParam)

                'get apLayer from ArcMap
                pTSTARGETApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTARGET", sErrMsg)

                ' The only output-direction parameter; Validate refreshes its fields and Execute
                ' replaces its value with the produced table, both by reading element 14 of
                ' paramvalues.
                pSynTargetParam = ApConfigGP.GetGPParameterFromApLayer(sErrMsg, pTSTARGETApLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pSynTargetParam.Category = "Output Parameters"
                pSynTargetParam.DisplayOrder = 15
                IParams.Add(pSynTargetParam)

                'create boolean domain for SLURP export
                pGPDomain = ApConfigGP.ReturnBooleanDomain("REPORT_SLURP_YES", "REPORT_SLURP_NO")
                newGPParam = ApConfigGP.GetGPParameterBoolean(pGPDomain, False, "report_slurp", "Create Time Series for SLURP", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                newGPParam.Category = "Output Parameters"
                newGPParam.DisplayOrder = 16
                IParams.Add(newGPParam)

                'time increment
                newGPParam = ApConfigGP.GetGPParameterLong(1, 1, "output_timestep_increment", "Output Timestep Increment", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                newGPParam.DisplayOrder = 17
                newGPParam.Category = "Output Parameters"
                IParams.Add(newGPParam)

                'create boolean domain for exporting to RAI
                pGPDomain = ApConfigGP.ReturnBooleanDomain("EXPORT_RAI_YES", "EXPORT_RAI_NO")
                ' Optional like the SLURP flag; Execute enables RAI export only when the text is
                ' exactly "true".
                newGPParam = ApConfigGP.GetGPParameterBoolean(pGPDomain, False, "export_rai", "Export to RAI", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                newGPParam.Category = "Output Parameters"
                newGPParam.DisplayOrder = 18
                IParams.Add(newGPParam)
                'file location of rai export
                newGPParam = ApConfigGP.GetGPParameterFolder("", "rai_path", "RAI Path", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                newGPParam.Category = "Output Parameters"
                newGPParam.DisplayOrder = 19
                IParams.Add(newGPParam)

                ' The order of the Add calls above fixes the element indices that Validate and
                ' Execute read by number, so inserting or reordering a parameter means updating
                ' every Element call.
                Return IParams

            Catch ex As Exception
                ' Any exception while building returns Nothing instead of a partially filled
                ' array.
                Return Nothing
            End Try
        End Get

    End Property

    '---------------------------------------------------------------------
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Dim pApLayersColl As ApFramework9.ApLayers
        Dim pApLayer, pOutApLayer As ApFramework9.ApLayer
        Dim pPolygonApField As ApFramework9.ApField
        Dim pApFields As ApFramework9.ApFields

        Dim bChangedEnv As Boolean
        Dim pEditedGPParam, pOutGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim gpWrnMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim tmpGPValueSubwatershedFeatureClass, tmpGPValueSoilLUPrecipPolyFeatureClass, tmpGPValueSoilLookupFile, tmpGPValueLanduseLookupTable As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim tmpGPValueTimeSeriesTable, tmpGPValueTimeSeriesTypeTable, tmpGPValueSynTable As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim sErrMsg As String

        Try

            'Make sure all the parameters that are required are filled.
            If m_parameters Is Nothing Then
                ' Filling the cache here also runs ParameterInfo's creation of m_gpUtilities,
                ' which the next line needs on the first call to a new instance.
                m_parameters = ParameterInfo
            End If

            ' InternalValidate checks the values against the cached definitions and returns one
            ' message per parameter in the same order, so message k describes paramvalues element
            ' k.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Message 0 belongs to the subwatershed features; an error there means the user's
            ' value is unusable, so it is replaced by the configured layer.
            gpWrnMessage = gpMessages.GetMessage(0)
            If gpWrnMessage.IsError() Then

                pEditedGPParam = paramvalues.Element(0)
                ' The unpacked user value is overwritten two lines later and only the configured
                ' layer's value is packed back.
                tmpGPValueSubwatershedFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sErrMsg)

                ' GPValueFromApLayer turns the configured project layer into a value for this
                ' input, and PackGPValue stores it in the parameter the dialog shows.
                tmpGPValueSubwatershedFeatureClass = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSubwatershedFeatureClass, pEditedGPParam)
                ' Records that at least one value was replaced, so that the messages are
                ' recomputed against the new values.
                bChangedEnv = True
            End If
            ' The same repair is repeated for indices 1 to 5, each with the layer tag used for
            ' that parameter in ParameterInfo; indices 6 and above are not repaired.
            gpWrnMessage = gpMessages.GetMessage(1)
            If gpWrnMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(1)
                tmpGPValueSoilLUPrecipPolyFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sErrMsg)

                tmpGPValueSoilLUPrecipPolyFeatureClass = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSoilLUPrecipPolyFeatureClass, pEditedGPParam)
                bChangedEnv = True
            End If
            gpWrnMessage = gpMessages.GetMessage(2)
            If gpWrnMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(2)
                tmpGPValueSoilLookupFile = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sErrMsg)

                tmpGPValueSoilLookupFile = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSoilLookupFile, pEditedGPParam)
                bChangedEnv = True
            End If
            gpWrnMessage = gpMessages.GetMessage(3)
            If gpWrnMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(3)
                tmpGPValueLanduseLookupTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sErrMsg)

                tmpGPValueLanduseLookupTable = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueLanduseLookupTable, pEditedGPParam)
                bChangedEnv = True
            End If
            gpWrnMessage = gpMessages.GetMessage(4)
            If gpWrnMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(4)
                tmpGPValueTimeSeriesTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sErrMsg)

                tmpGPValueTimeSeriesTable = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueTimeSeriesTable, pEditedGPParam)
                bChangedEnv = True
            End If
            gpWrnMessage = gpMessages.GetMessage(5)
            If gpWrnMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(5)
                tmpGPValueTimeSeriesTypeTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sErrMsg)

                tmpGPValueTimeSeriesTypeTable = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueTimeSeriesTypeTable, pEditedGPParam)
                bChangedEnv = True
            End If

            ' Revalidating replaces the stale messages, so errors that the repair fixed disappear
            ' and errors that remain are still reported.
            If bChangedEnv Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Field setup for the output runs only when no message reaches error severity;
            ' warnings alone still allow it.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

                ' A temporary descriptor for the output layer lists the four time series fields,
                ' all marked as not required to exist, since the output table may not exist yet.
                pApLayersColl = New ApFramework9.ApLayers

                pApLayer = pApLayersColl.Create("TSTARGET", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                                ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                                esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                                False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)
                pApFields = pApLayer.Fields

                pPolygonApField = pApFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                pApFields.Add(pPolygonApField, pPolygonApField.TagName)

                pPolygonApField = pApFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                pApFields.Add(pPolygonApField, pPolygonApField.TagName)

                pPolygonApField = pApFields.Create("TSDATETIME", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                pApFields.Add(pPolygonApField, pPolygonApField.TagName)

                pPolygonApField = pApFields.Create("TSVALUE", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                pApFields.Add(pPolygonApField, pPolygonApField.TagName)

                ' The descriptor is registered in the collection under its tag so it can be read
                ' back by the same tag below.
                pApLayersColl.Add(pApLayer, pApLayer.TagName)

                pApLayer = pApLayersColl.GetApLayerByTagName("TSTARGET")
                ' Resolves the configured output layer by the descriptor's tag, passing an empty
                ' string where other lookups pass sErrMsg.
                pOutApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "")
                ' Element 14 is the output table parameter (DisplayOrder 15);
                ' UpdateGPParameterWithFields gives it the fields of the configured output layer.
                pOutGPParam = paramvalues.Element(14)
                tmpGPValueSynTable = m_gpUtilities.UnpackGPValue(pOutGPParam)
                ApConfigGP.UpdateGPParameterWithFields(pOutGPParam, pOutApLayer)

            End If

            ' Returned messages include any errors left after the repair, which keep the framework
            ' from running Execute.
            Return gpMessages

        Catch ex As Exception
            ' Any exception is reported as an error in the returned message list.
            If gpMessages Is Nothing Then gpMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
            ' Any exception becomes an error with code 2 carrying the exception message, and a new
            ' message list is created if the failure came before the first validation.
            gpMessages.AddError(2, ex.Message)
            Return gpMessages
        End Try

    End Function

    '---------------------------------------------------------------------
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pApLayer As ApFramework9.ApLayer
        Dim pApLayersColl, pUHResultApLayersColl As ApFramework9.ApLayers
        Dim pPolygonApField As ApFramework9.ApField
        Dim pApFields As ApFramework9.ApFields
        Dim pArgValueArray As System.Collections.Hashtable

        Dim slurpExport As Boolean
        Dim tmpGPValueReportSlurp As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim raiExport As Boolean
        Dim tmpGPValueTimeInterval As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim tstepInc As Integer
        Dim roundingConstant As Double
        Dim raiExportDir, roundConstant As String
        Dim tmpGPValueRaiExport, tmpGPValueRaiPath As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim iDebug As Integer

        Dim tmpGPValueAlfa, tmpGPValueBssHGA, tmpGPValueKsat As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim tmpGPValueSubwatershedFeatureClass, tmpGPValueSoilLUPrecipPolyFeatureClass, tmpGPValueSoilLookupFile, tmpGPValueLanduseLookupTable As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim tmpGPValueTimeSeriesTable, tmpGPValueTimeSeriesTypeTable, tmpGPValueSynTable As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim tmpGPValueTimeStartTime, tmpGPValueTimeEndTime, tmpGPValueDesignRainConstant As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim tmpGPValueRainfallTSTypeID, tmpGPValueExcessRainfallTSTypeID As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim pEditedGPParam, pSynTargetParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim sErrMsg, sLayerErrMsg As String
        Dim appStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim bHasError As Boolean

        Try

            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages

            'If the internal validation fails, then there is no need to execute
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' bHasError is set here for any error, and also by each repair below, so a second
            ' validation runs whenever either applies.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bHasError = True

            Dim gpMessage As ESRI.ArcGIS.Geodatabase.IGPMessage

            ' Same repair as in Validate for the six table inputs, except the lookup message goes
            ' into sLayerErrMsg so sErrMsg stays empty for the later layer resolution check.
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError() Then

                pEditedGPParam = paramvalues.Element(0)
                tmpGPValueSubwatershedFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sLayerErrMsg)

                tmpGPValueSubwatershedFeatureClass = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSubwatershedFeatureClass, pEditedGPParam)
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(1)
                tmpGPValueSoilLUPrecipPolyFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sLayerErrMsg)

                tmpGPValueSoilLUPrecipPolyFeatureClass = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSoilLUPrecipPolyFeatureClass, pEditedGPParam)
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(2)
            If gpMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(2)
                tmpGPValueSoilLookupFile = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sLayerErrMsg)

                tmpGPValueSoilLookupFile = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueSoilLookupFile, pEditedGPParam)
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(3)
            If gpMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(3)
                tmpGPValueLanduseLookupTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sLayerErrMsg)

                tmpGPValueLanduseLookupTable = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueLanduseLookupTable, pEditedGPParam)
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(4)
            If gpMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(4)
                tmpGPValueTimeSeriesTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sLayerErrMsg)

                tmpGPValueTimeSeriesTable = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueTimeSeriesTable, pEditedGPParam)
                bHasError = True
            End If
            gpMessage = gpMessages.GetMessage(5)
            If gpMessage.IsError() Then
                pEditedGPParam = paramvalues.Element(5)
                tmpGPValueTimeSeriesTypeTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sLayerErrMsg)

                tmpGPValueTimeSeriesTypeTable = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' Set the value of the input two parameters to the updated parameter
                m_gpUtilities.PackGPValue(tmpGPValueTimeSeriesTypeTable, pEditedGPParam)
                bHasError = True
            End If
            If bHasError Then
                ' After repairs, validation runs again, and the tool returns without computing if
                ' an error remains.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then Exit Sub

            ' All nineteen values are unpacked by index in ParameterInfo's order; the output
            ' parameter itself is kept in pSynTargetParam so its value can be replaced after the
            ' run.
            pEditedGPParam = paramvalues.Element(0)
            tmpGPValueSubwatershedFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(1)
            tmpGPValueSoilLUPrecipPolyFeatureClass = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(2)
            tmpGPValueSoilLookupFile = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(3)
            tmpGPValueLanduseLookupTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(4)
            tmpGPValueTimeSeriesTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(5)
            tmpGPValueTimeSeriesTypeTable = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(6)
            tmpGPValueRainfallTSTypeID = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(7)
            tmpGPValueExcessRainfallTSTypeID = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(8)
            tmpGPValueTimeStartTime = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(9)
            tmpGPValueTimeEndTime = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(10)
            tmpGPValueDesignRainConstant = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(11)
            tmpGPValueAlfa = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(12)
            tmpGPValueKsat = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(13)
            tmpGPValueBssHGA = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pSynTargetParam = paramvalues.Element(14)
            tmpGPValueSynTable = m_gpUtilities.UnpackGPValue(pSynTargetParam)
            pEditedGPParam = paramvalues.Element(15)
            tmpGPValueReportSlurp = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(16)
            tmpGPValueTimeInterval = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(17)
            tmpGPValueRaiExport = m_gpUtilities.UnpackGPValue(pEditedGPParam)
            pEditedGPParam = paramvalues.Element(18)
            tmpGPValueRaiPath = m_gpUtilities.UnpackGPValue(pEditedGPParam)

            ' The document name is read fresh from the environment and passed straight to LoadXml,
            ' without the CheckAndCreateAHD step ParameterInfo applies.
            m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
            m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)

            ' A new manager replaces any one left from ParameterInfo; it is the one released in
            ' Finally.
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' The manager's debug level is passed through to the calculation unchanged.
            iDebug = m_apProgMgr.iProgDebug

            'set args in list of parameters
            pArgValueArray = New System.Collections.Hashtable

            pApLayersColl = New ApFramework9.ApLayers
            ' Each descriptor lists the fields the calculation reads; fields marked F_MustExist
            ' are required in the chosen table, and F_DoesNotHaveToExist fields may be absent.
            pApLayer = pApLayersColl.Create("Subwatershed", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add HydroID field
            pPolygonApField = pApFields.Create("HydroID", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add Name field
            pPolygonApField = pApFields.Create("Name", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueSubwatershedFeatureClass)

            ' The combined soil, land use and precipitation polygons need HydroID, KeyFrom,
            ' PctFrom, SoilCode and LandUseCode. The six property fields are optional here but
            ' required in the soil and land use lookup tables that follow.
            pApLayer = pApLayersColl.Create("SoilLUPrecipPoly", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add HydroID field
            pPolygonApField = pApFields.Create("HydroID", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add KeyFrom field
            pPolygonApField = pApFields.Create("KeyFrom", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add PctFrom field
            pPolygonApField = pApFields.Create("PctFrom", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add SoilCode field
            pPolygonApField = pApFields.Create("SoilCode", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add LandUseCode field
            pPolygonApField = pApFields.Create("LandUseCode", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add PercentImp field
            pPolygonApField = pApFields.Create("PctImp", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add DCIA field
            pPolygonApField = pApFields.Create("DCIA", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add ksat field
            pPolygonApField = pApFields.Create("KSat", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add soil storage field
            pPolygonApField = pApFields.Create("SoilStorage", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add soil suction field
            pPolygonApField = pApFields.Create("SoilSuction", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add porosity field
            pPolygonApField = pApFields.Create("Porosity", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueSoilLUPrecipPolyFeatureClass)

            ' The soil lookup requires SoilCode plus the four soil properties (KSat, SoilStorage,
            ' SoilSuction, Porosity) that the polygon layer may lack.
            pApLayer = pApLayersColl.Create("SoilLookup", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add SoilCode field
            pPolygonApField = pApFields.Create("SoilCode", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add ksat field
            pPolygonApField = pApFields.Create("KSat", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add soil storage field
            pPolygonApField = pApFields.Create("SoilStorage", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add soil suction field
            pPolygonApField = pApFields.Create("SoilSuction", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add porosity field
            pPolygonApField = pApFields.Create("Porosity", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueSoilLookupFile)

            ' The land use lookup requires LandUseCode, PctImp and DCIA, the land use fields that
            ' are optional on the polygon layer.
            pApLayer = pApLayersColl.Create("LandUseLookup", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add LandUseCode field
            pPolygonApField = pApFields.Create("LandUseCode", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add PercentImp field
            pPolygonApField = pApFields.Create("PctImp", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add DCIA field
            pPolygonApField = pApFields.Create("DCIA", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueLanduseLookupTable)

            ' The input time series table requires identifier, type, date and value fields;
            ' TSDATETIME_DBL is optional.
            pApLayer = pApLayersColl.Create("TSTABLE", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add FeatureID field
            pPolygonApField = pApFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS type ID field
            pPolygonApField = pApFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS date time field
            pPolygonApField = pApFields.Create("TSDATETIME", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS value field
            pPolygonApField = pApFields.Create("TSVALUE", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS date time double field
            pPolygonApField = pApFields.Create("TSDATETIME_DBL", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueTimeSeriesTable)

            ' The type information table requires TSTYPEID, TSINTERVAL and DATATYPE.
            pApLayer = pApLayersColl.Create("TSTYPEINFO", True, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                        ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                        esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                        False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add TS type ID field
            pPolygonApField = pApFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS interval field
            pPolygonApField = pApFields.Create("TSINTERVAL", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add data type field
            pPolygonApField = pApFields.Create("DATATYPE", ApFramework9.ApFieldMustExist.F_MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueTimeSeriesTypeTable)


            ' The output descriptor passes False as the second argument, where every input passes
            ' True, and marks all four time series fields as optional.
            pApLayer = pApLayersColl.Create("TSTARGET", False, ApFramework9.ApLayerType.MP_FEATURE_LAYER, _
                                            ApFramework9.ApLayerCreation.T_GetExisting, Nothing, _
                                            esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                                            False, "", "", "", "", ApFramework9.ApHas.T_HasHISTO, ApFramework9.ApHas.T_HasHISTO, "", True)

            pApFields = pApLayer.Fields
            'add FeatureID field
            pPolygonApField = pApFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS type ID field
            pPolygonApField = pApFields.Create("TSTYPEID", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS date time field
            pPolygonApField = pApFields.Create("TSDATETIME", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)
            'add TS value field
            pPolygonApField = pApFields.Create("TSVALUE", ApFramework9.ApFieldMustExist.F_DoesNotHaveToExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pPolygonApField, pPolygonApField.TagName)

            pApLayersColl.Add(pApLayer, pApLayer.TagName)
            pArgValueArray.Add(pApLayer.TagName, tmpGPValueSynTable)

            ' Resolves every descriptor against the value the user chose for the same tag; any
            ' non-empty sErrMsg stops the run with that text as error code 2 before anything is
            ' computed or saved.
            pUHResultApLayersColl = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayersColl, pArgValueArray, sErrMsg)

            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If

            ' Only the exact text "true" enables SLURP output; an empty value or any other text,
            ' including a different letter case, leaves it off.
            If tmpGPValueReportSlurp.IsEmpty() Then
                slurpExport = False
            ElseIf tmpGPValueReportSlurp.GetAsText() = "true" Then
                slurpExport = True
            Else
                slurpExport = False
            End If

            If tmpGPValueRaiExport.IsEmpty() Then
                raiExport = False
            ElseIf tmpGPValueRaiExport.GetAsText() = "true" Then
                raiExport = True
            Else
                raiExport = False
            End If

            ' An empty increment means 1; otherwise the text is converted with CType, so "3" gives
            ' 3 and text that is not a number raises an exception that ends up as an error
            ' message.
            If tmpGPValueTimeInterval.IsEmpty() Then
                tstepInc = 1
            Else
                tstepInc = CType(tmpGPValueTimeInterval.GetAsText(), Integer)
            End If

            ' The design rain constant becomes roundingConstant, with 1 used when empty; this is
            ' separate from the configured RoundingConstant read below.
            If tmpGPValueDesignRainConstant.IsEmpty() Then
                roundingConstant = 1
            Else
                roundingConstant = CType(tmpGPValueDesignRainConstant.GetAsText(), Double)
            End If

            ' raiExportDir stays Nothing when RAI export is off, and that Nothing is what the
            ' calculation receives and what is saved as RAIDirectory.
            If raiExport Then
                If tmpGPValueRaiPath.GetAsText() = "" Then
                    ' With no path given, the folder is derived from the project document: a
                    ' document in folder D gives D\RAI, which is created if it does not exist yet.
                    Dim fi As FileInfo = New FileInfo(m_ahdName)
                    Dim ahDir As DirectoryInfo = New DirectoryInfo(fi.Directory.FullName + "\RAI")
                    If Not ahDir.Exists Then
                        ahDir.Create()
                    End If
                    raiExportDir = ahDir.FullName
                Else
                    raiExportDir = tmpGPValueRaiPath.GetAsText()
                End If
            End If

            ' Reads the saved RoundingConstant; when it is missing or not numeric, 3 is used, and
            ' the result is converted to Integer for the calculation.
            roundConstant = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RoundingConstant", "")
            roundConstant = IIf(IsNumeric(roundConstant), roundConstant, 3)

            'get statusbar
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then appStatusBar = ApConfigGP.ApProgMgrInMap.pStatusBar

            ' Coefficients and type IDs are converted from their text values here, so a text value
            ' that does not convert raises an exception instead of reaching the calculation;
            ' errors come back through sErrMsg.
            GreenAmptExcessRainCalc(pUHResultApLayersColl, _
                                       CType(tmpGPValueAlfa.GetAsText(), Double), CType(tmpGPValueKsat.GetAsText(), Double), _
                                       CType(tmpGPValueBssHGA.GetAsText(), Double), tmpGPValueTimeStartTime.GetAsText(), _
                                       tmpGPValueTimeEndTime.GetAsText(), CType(tmpGPValueRainfallTSTypeID.GetAsText(), Integer), _
                                       CType(tmpGPValueExcessRainfallTSTypeID.GetAsText(), Integer), slurpExport, tstepInc, roundingConstant, _
                                       CType(roundConstant, Integer), raiExportDir, iDebug, trackcancel, message, sErrMsg, appStatusBar)

            ' Settings are saved only when the calculation reports no error, so a failed run
            ' leaves the stored coefficients unchanged.
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If

            'save input parameters in Confignode file
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", _
                                          tmpGPValueAlfa.GetAsText(), "")

            ' The effective porosity, hydraulic conductivity and effective saturation values saved
            ' under these keys are the ones ParameterInfo reads back as defaults.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", _
                                         tmpGPValueKsat.GetAsText(), "")

            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", _
                                         tmpGPValueBssHGA.GetAsText(), "")

            ' Saves the folder actually used, the created default, the user's path, or Nothing
            ' when export was off.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", _
                                       raiExportDir, "")

            'save input parameters in Confignode file
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ' When ApProgMgrInMap is present, the same four values are also set on that
                ' manager, so it holds the same settings as the one saved to file.
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectivePorosityCoefficient", _
                                                            tmpGPValueAlfa.GetAsText(), "")

                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "HydraulicConductivityCoefficient", _
                                                             tmpGPValueKsat.GetAsText(), "")

                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "EffectiveSaturationCoefficient", _
                                                             tmpGPValueBssHGA.GetAsText(), "")

                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory", _
                                                                      raiExportDir, "")
            End If

            ' Writes the updated configuration node back to the project document; without this
            ' step the SetFunctionParam changes on m_apProgMgr are not persisted.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            'put results on the map, table view/datasource
            If m_gpUtilities.CanAddToMap AndAlso Not tmpGPValueSynTable.IsEmpty Then

                pApLayer = pUHResultApLayersColl.GetApLayerByTagName("TSTARGET")
                'get parameter 14 to populate the results
                tmpGPValueSynTable = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation + "\" + pApLayer.Name, New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                ' Packing the new value into the output parameter makes the framework report the
                ' produced table rather than the value the user typed.
                m_gpUtilities.PackGPValue(tmpGPValueSynTable, pSynTargetParam)
                m_gpUtilities.AddToMap(tmpGPValueSynTable, pApLayer.Name, False, Nothing)

                ' The parameter's text is also set to the same L\N path after the table is added
                ' to the map.
                pSynTargetParam.Value.SetAsText(pApLayer.TargetLocation + "\" + pApLayer.Name)

            End If


        Catch ex As Exception
            ' Unexpected exceptions are reported with their full ToString text, including the
            ' stack trace, as error code 2.
            message.AddError(2, ex.ToString())

        Finally
            If Not m_apProgMgr Is Nothing Then
                ' The manager is released in Finally so the COM object is freed on success, early
                ' exit and failure, and the field is cleared afterwards.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try

    End Sub

End Class
