' Exports Green and Ampt infiltration inputs for subbasins to an XML file for ICPR, as a
' geoprocessing tool. ParameterInfo builds seven parameters: four input layers or tables resolved
' from the map's Arc Hydro configuration, a RAI folder, the output XML path and a derived
' completion flag. Validate and Execute share one fallback: when internal validation flags any of
' the first four inputs, the configured layer for that slot is packed in and validation runs
' again. Execute then checks the inputs against required fields and records the RAI and output
' folders in the configuration. It copies RAI files, exports the geodatabase to a temporary XML,
' appends the configuration's ApFunctions node to it, and transforms the result into the final
' file. Validate fills m_parameters from ParameterInfo on first use, and Execute uses
' m_gpUtilities and m_parameters as left by those earlier calls.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.Enums

''' <summary>
''' Summary description for AHExportToICPRGASubbasin.
''' </summary>
<ComClass("33028ea9-5ad4-4a7c-84ec-6afdd0e8d618", "572619d8-c7c4-4798-ab89-aa64d8841e5c", "27ec9c28-f47b-452a-bd52-bc01502dfba6"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHExportToICPRGASubbasin")> _
Public Class AHExportToICPRGASubbasin
    Implements IGPFunction

#Region "GPFunction Members"

    ''' <summary>
    ''' Map element name from GetMapElementName; it scopes every GetApLayer lookup and is passed to
    ''' the export.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration node read by every GetFunctionParam, SetFunctionParam and GetApLayer call; it
    ''' is assigned only when Execute has to load ArcHydroTools.xml itself.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Program manager found in the map; ParameterInfo and Execute fetch it again on each call
    ''' instead of relying on an earlier value.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when Execute loads the configuration directly.
    ''' </summary>
    Private m_ahdName As String
    Private m_metaDataFile As String = "ExportToICPRGAParams_archydro.xml"
    ''' <summary>
    ''' Narrowed with CInt by HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60060004
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it without creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter schema cached from the first ParameterInfo call and passed to every
    ''' InternalValidate call as the reference.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass()

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must match the name FullName passes to the function factory, or the tool's name
            ' lookup breaks.
            Return "ExportToICPRGAParams"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Export to ICPR Green and Ampt Parameters"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim sTemp As String
            Try
                Dim pInputs As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim pParam As IGPParameterEdit
                Dim pParamArr As IGPParameterEdit

                ' Created here so that Validate and Execute find it set once the schema has been
                ' built.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If

                ' Without a configured program manager in the map, the empty array is returned and
                ' the tool has no parameters.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then Return pInputs
                ' The project name comes from the map element's name and is used to pick each
                ' default layer below.
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                'for Subbasin Layer
                Dim pApLayer As ApFramework9.ApLayer
                ' Parameter order is fixed: 0 subbasin, 1 soil/land use/precipitation polygons, 2
                ' soil lookup, 3 land use lookup, 4 RAI folder, 5 output XML, 6 completion flag.
                ' Validate and Execute address them only by these indices.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sTemp, True)
                'Add parameters (set parameter schema or defaults)
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParam)

                'for SoilLUPrecipPoly layer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sTemp, True)
                'Add parameters
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_soil_landuse_precip_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParam)

                'for SoilLookup 
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sTemp, True)
                'Add parameters
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParam)

                ''for landuselookup 
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sTemp, True)
                'Add parameters
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParam)

                ' The RAI folder default is read from the GreenAmptCalculation setting
                ' RAIDirectorySCurve; Execute writes the chosen folder back to the same key, so
                ' the next run opens with it.
                Dim rai_path As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", "")
                pParam = ApConfigGPNoAHD.GetGPParameterFolder(rai_path, "rai_path", "RAI Path - Green and Ampt Parameters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParam)

                ''''set output point location for export to ICPR
                Dim Outputsxmlpath As String = m_apProgMgr.GetRasterLocation(m_configNodeName, "") & "\" & m_ahProjName & "_ExportICPRGAParams.xml"

                ''file type
                Dim pFirstdomain As IGPFileDomain = New GPFileDomainClass()
                ' Restricts the output file parameter to the xml extension.
                pFirstdomain.AddType("xml")
                ' Default output is the configured raster location plus the project name, e.g.
                ' project Basin1 gives "<raster location>\Basin1_ExportICPRGAParams.xml".
                pParamArr = ApConfigGPNoAHD.GetGPParameterFile(pFirstdomain, Outputsxmlpath, "icprexport_xmlpath", "Export Location for ICPR XML - Green and Ampt Parameters", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pInputs.Add(pParamArr)

                'Add output parameters(set parameter schema or defaults)
                pParamArr = ApConfigGPNoAHD.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                ' Derived output at index 6; Execute sets it to True only after every step has
                ' succeeded.
                pInputs.Add(pParamArr)

                Return pInputs
            Catch ex As Exception
                ' Any failure while building returns Nothing rather than a partly filled array.
                Return Nothing
            Finally
                ' Runs on both paths, so finalizers of objects dropped while building, including
                ' COM wrappers, run before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs internal validation, and for each of the first four inputs that comes back with an
    ''' error it substitutes the layer configured for that slot. It validates once more only if
    ''' something was substituted.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            Dim sTemp As String
            Dim bNeedCallInternalValidate As Boolean

            ' The schema is built once and reused on later validations.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            '
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr) 'Call base implementation
            '
            Dim pMsg As IGPMessage = pGPMessages.GetMessage(0) ' subbasin featureboundary
            ' Message indices match parameter indices, so an error at 0 means the subbasin value
            ' is missing or invalid and the configured Subwatershed layer is packed into that
            ' parameter instead.
            If pMsg.IsError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(0)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                ' The flag defers re-validation until all four inputs are handled, so
                ' InternalValidate runs at most twice per call.
                bNeedCallInternalValidate = True
            End If

            ' Same substitution for the soil/land use/precipitation polygons, using the
            ' SoilLUPrecipPoly layer.
            pMsg = pGPMessages.GetMessage(1) ' in_soil_landuse_precip_features
            If pMsg.IsError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(1)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            ' Same substitution for the soil lookup table.
            pMsg = pGPMessages.GetMessage(2) ' SoilLookup
            If pMsg.IsError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(2)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            ' Same substitution for the land use lookup table.
            pMsg = pGPMessages.GetMessage(3) ' LandUse
            If pMsg.IsError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(3)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            If bNeedCallInternalValidate Then
                ' The second pass makes the returned messages reflect the substituted values;
                ' without substitution the first pass's messages are returned.
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            Return pGPMessages
        Catch ex As Exception
            ' An exception yields Nothing instead of messages.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the same default-layer fallback as Validate, then stops if the subbasin input is
    ''' still invalid. Otherwise it checks the inputs against required fields, copies RAI files,
    ''' exports and transforms to the chosen XML, and finally sets the completion flag. Every
    ''' failure after the fallback is reported through message and ends the run early.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            ' Validation here neither updates values nor applies the extra check that Validate
            ' requests with True, True.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr) 'Call base implementation to check if values exist at each parameter
            Dim pMsg As IGPMessage = pGPMessages.GetMessage(0) ' subbasin featureboundary
            Dim sTemp As String
            Dim bNeedCallInternalValidate As Boolean
            Dim pGPParam As IGPParameter
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(0)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            pMsg = pGPMessages.GetMessage(1) '  - in_soil_landuse_precip_features
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(1)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            pMsg = pGPMessages.GetMessage(2) ' SoilLookup
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(2)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            pMsg = pGPMessages.GetMessage(3) ' LandUse
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(3)
                Dim pOrgVariant As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", sTemp, True)
                Dim pGPValueFDNew As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueFDNew, pGPParam)
                bNeedCallInternalValidate = True
            End If

            If bNeedCallInternalValidate Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            Dim bParamError As Boolean
            bParamError = False

            pMsg = pGPMessages.GetMessage(0) ' subbasin featureboundary
            ' Only the subbasin message is checked after substitution; an error here ends the run
            ' before any file is written.
            If pMsg.IsError Then
                message.AddError(2, "in_soil_landuse_features not defined properly.")
                bParamError = True
            End If


            If bParamError Then
                Return

            End If

            '''''VARIABLES''''
            Dim inputSubbasin As IGPValue

            Dim inputSoilLUPrecip As IGPValue
            Dim inputSoilLookup As IGPValue
            Dim inputLandUseLookup As IGPValue

            ' Inputs are unpacked by their fixed indices and matched to required layers below.
            pGPParam = paramvalues.Element(0)
            inputSubbasin = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = paramvalues.Element(1)
            inputSoilLUPrecip = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = paramvalues.Element(2)
            inputSoilLookup = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = paramvalues.Element(3)
            inputLandUseLookup = m_gpUtilities.UnpackGPValue(pGPParam)



            ' The manager is fetched again because Execute may run without ParameterInfo on this
            ' instance. If the map holds none, the configuration is loaded from the application
            ' path and the node name returned by LoadXml is used. Otherwise the project name is
            ' refreshed from the map.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr()
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            ' Maps each required layer's tag name to the user's value for it;
            ' GetApLayersByGPValueCollection pairs pApLayers with these values by that tag.
            Dim fcHt As System.Collections.Hashtable = New System.Collections.Hashtable
            Dim pApLayers As ApFramework9.ApLayers
            pApLayers = New ApFramework9.ApLayers
            Dim pFHOutApLayer As ApFramework9.ApLayer

            Dim pApFields As ApFramework9.ApFields
            Dim pApField As ApFramework9.ApField
            '''INPUTS DEFINED TO BE INPUT INTO XML LATER


            '' SUBBASIN 
            ''''Create Output files
            pFHOutApLayer = pApLayers.Create("Subwatershed", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            pApFields = pFHOutApLayer.Fields

            pApField = pApFields.Create("HYDROID", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("NAME", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString, , , , , , )
            pApFields.Add(pApField, pApField.TagName)

            ' Adding to pApLayers and fcHt under the same TagName keeps the two collections
            ' matched; Hashtable.Add throws on a repeated key, so each tag may appear only once.
            pApLayers.Add(pFHOutApLayer, pFHOutApLayer.TagName)
            fcHt.Add(pFHOutApLayer.TagName, inputSubbasin)

            ''SoilLUPrecipPoly
            pFHOutApLayer = pApLayers.Create("SoilLUPrecipPoly", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            pApFields = pFHOutApLayer.Fields

            'HYDROID
            pApField = pApFields.Create("HYDROID", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'KEYFROM
            pApField = pApFields.Create("KEYFROM", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'SOILCODE
            pApField = pApFields.Create("SOILCODE", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'LANDUSECODE
            pApField = pApFields.Create("LANDUSECODE", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pFHOutApLayer, pFHOutApLayer.TagName)
            fcHt.Add(pFHOutApLayer.TagName, inputSoilLUPrecip)

            ''SoilLookup
            pFHOutApLayer = pApLayers.Create("SoilLookup", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            pApFields = pFHOutApLayer.Fields

            'SOILCODE
            pApField = pApFields.Create("SOILCODE", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'KSAT
            pApField = pApFields.Create("KSAT", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'SOILSTORAGE
            pApField = pApFields.Create("SOILSTORAGE", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'SOILSUCTION
            pApField = pApFields.Create("SOILSUCTION", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'POROSITY
            pApField = pApFields.Create("POROSITY", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pFHOutApLayer, pFHOutApLayer.TagName)
            fcHt.Add(pFHOutApLayer.TagName, inputSoilLookup)

            ''LandUseLookup
            pFHOutApLayer = pApLayers.Create("LandUseLookup", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            pApFields = pFHOutApLayer.Fields

            'LANDUSECODE
            pApField = pApFields.Create("LANDUSECODE", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'PCTIMP
            pApField = pApFields.Create("PCTIMP", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            'DCIA
            pApField = pApFields.Create("DCIA", ApFramework9.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pFHOutApLayer, pFHOutApLayer.TagName)
            fcHt.Add(pFHOutApLayer.TagName, inputLandUseLookup)


            Dim sWarn As String

            ''' GET THE PARAMETER FROM MAP
            Dim pApLayersOut As ApFramework9.ApLayers
            ' Resolves each required layer against the user's values; any warning text is treated
            ' as an error and ends the run.
            pApLayersOut = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, fcHt, sWarn, Nothing)
            If sWarn <> "" Then
                message.AddError(2, sWarn)
                Return
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pGPParam = paramvalues.Element(4)
            Dim inputRaiPath As IGPValue
            inputRaiPath = m_gpUtilities.UnpackGPValue(pGPParam)
            ' The RAI folder is taken as text and stored back in the configuration before anything
            ' is copied.
            Dim RAIPath As String = inputRaiPath.GetAsText()
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", RAIPath, "")

            Dim VXmlPath As IGPValue
            pGPParam = paramvalues.Element(5)
            VXmlPath = m_gpUtilities.UnpackGPValue(pGPParam)
            ' FileInfo is used only to split off the folder; that folder receives the temporary
            ' export, the RAI subfolder and the final file.
            Dim m_XMLout As New System.IO.FileInfo(VXmlPath.GetAsText())
            Dim XmlFileFolderpath As String = m_XMLout.DirectoryName

            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", XmlFileFolderpath, "")

            ' RAI files are copied only when the chosen folder exists; otherwise this step is
            ' skipped without a message. For an output of "<folder>\basin.xml" the copies go to
            ' "<folder>\RAI", which is created if needed, with "rai" as the filter argument.
            If IO.Directory.Exists(RAIPath) Then
                Dim newRAIPath As String = XmlFileFolderpath + "\RAI"
                message.AddMessage("Copying RAI files to output location " & newRAIPath & "...")
                If Not IO.Directory.Exists(newRAIPath) Then IO.Directory.CreateDirectory(newRAIPath)
                ApConfigGPNoAHD.CopyFiles(RAIPath, newRAIPath, "rai")

            End If

            'Export the AHGDB table to XML
            Dim XMLFileName1 As String = "GIS2ICPRTmpFileGAParams.xml"

            Dim strExportToXMLControlFilePath As String
            ' The control file setting is appended directly to the application path, so it must be
            ' stored in a form that concatenates into a valid path.
            strExportToXMLControlFilePath = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAParams", "")
            strExportToXMLControlFilePath = ApConfigBasic.getAppPath & strExportToXMLControlFilePath
            message.AddMessage("Exporting to XML...")

            ' Writes the temporary export, GIS2ICPRTmpFileGAParams.xml, into the output folder; a
            ' warning ends the run before the transform.
            ApHydro.ArcHydroOp.ExportGDBToXML(m_apProgMgr, XmlFileFolderpath, XMLFileName1, strExportToXMLControlFilePath, m_configNodeName, m_ahProjName, m_apProgMgr.iProgDebug, trackcancel, message, sWarn)

            If sWarn <> "" Then
                message.AddError(2, sWarn)
                Return
            End If

            ' The full path is built only now because the export takes the folder and the file
            ' name separately.
            XMLFileName1 = XmlFileFolderpath & "\" & XMLFileName1

            Dim inputXMLDocument As MSXML2.DOMDocument = New MSXML2.DOMDocument

            'Add the xml structure(schema of function)
            inputXMLDocument.load(XMLFileName1)
            ' Finds the ApFunctions node in the configuration document for this node name; it
            ' holds the function settings, including those written by the SetFunctionParam calls
            ' above.
            Dim nodeFun As MSXML2.IXMLDOMNode = m_apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & m_configNodeName & "/ProgParams/ApFunctions")
            ' A deep clone is appended because appendChild would otherwise move the node out of
            ' the configuration document.
            Dim nodeFunClone As MSXML2.IXMLDOMNode = nodeFun.cloneNode(True)
            ' The last child is taken as the root element, since a processing instruction can come
            ' before it as the first child.
            Dim nodeRoot As MSXML2.IXMLDOMNode = inputXMLDocument.lastChild
            nodeRoot.appendChild(nodeFunClone)
            ' Saved over the temporary file so the transform reads the export together with the
            ' appended settings.
            inputXMLDocument.save(XMLFileName1)

            ' The final result goes to the full path the user chose, not to the temporary file
            ' name.
            Dim XMLFileName2 As String = m_XMLout.FullName
            Dim strTransformXMLFilePath As String
            strTransformXMLFilePath = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAParams", "")
            strTransformXMLFilePath = ApConfigBasic.getAppPath & strTransformXMLFilePath
            message.AddMessage("Transforming XML...")
            ' The stylesheet path comes from GWIS2ICPRXMLGAParams, again appended to the
            ' application path.
            ApHydro.ArcHydroOp.TransformXML(m_apProgMgr, XMLFileName1, XMLFileName2, strTransformXMLFilePath, m_apProgMgr.iProgDebug, trackcancel, message, sWarn)

            'If Error show error msg
            If sWarn <> "" Then
                message.AddError(2, sWarn)
                Return
            End If

            ' Reached only when no step above returned early, so True marks a complete export.
            Dim outval As IGPParameter = paramvalues.Element(6)
            outval.Value.SetAsText("True")

        Catch ex As Exception
            ' Exceptions become an error message carrying the full exception text instead of
            ' leaving the method.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' Looks the tool up in the factory by the same name Name returns.
            Dim pFnFac As IGPFunctionFactory = New AHGPFunctionFactory()
            Return CType(pFnFac.GetFunctionName("ExportToICPRGAParams"), IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Nothing leaves parameter display to the default renderer.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' CInt is needed because the field is declared Long while the interface expects
            ' Integer; the stored value fits.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool is always reported as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile

        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing means the standard tool dialog is used.
            Return Nothing
        End Get
    End Property

#End Region

End Class
