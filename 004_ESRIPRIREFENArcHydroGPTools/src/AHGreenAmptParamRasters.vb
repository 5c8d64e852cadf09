' Implements a geoprocessing tool that takes a soil/land-use polygon layer, a soil lookup table, a
' land-use lookup table and an optional DEM, and writes up to six output rasters tagged DCIAGrid,
' PctImpGrid, KSatGrid, SStGrid, SSuGrid and PorosityGrid. ParameterInfo builds ten parameters
' whose defaults come from the Arc Hydro XML configuration. Validate runs the framework's internal
' validation and, when asked, UpdateParameters. Execute checks the Spatial Analyst license,
' replaces invalid inputs with configured defaults, resolves every layer, calls
' ArcHydroOp.GreenAmptRasters and adds each requested output to the map. The members share
' m_gpUtilities, m_parameters and the configuration fields, so ParameterInfo must be read before
' Validate or Execute uses them.
#Region "Imports "

Imports System.Collections.Generic

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

#End Region

''' <summary>
''' State set by one IGPFunction2 member is read by the others through the fields below, so the
''' class expects the same instance to serve the tool from parameter setup through execution.
''' </summary>
Public Class AHGreenAmptParamRasters
    Implements IGPFunction2

#Region "class CreateGreenAmptParameterRasters member variables"
    Public Const ClassId As String = "ecf4ce3f-1475-46ee-a29e-53a431e13846"
    Public Const InterfaceId As String = "6655d266-33d9-4fc8-b172-8c43ba96db04"
    Public Const EventsId As String = "59488713-f0fa-4711-8ac5-c771a925f2a3"

    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateGreenAmptParamRasters_archydro.xml"
    ''' <summary>
    ''' Held as a Long but narrowed with CInt in HelpContext, so a value outside the Integer range
    ''' would raise an overflow there.
    ''' </summary>
    Private m_helpContextID As Long = 60060204
    ''' <summary>
    ''' Created lazily only inside ParameterInfo. Validate, Execute and UpdateParameters call it
    ''' without a null check, so ParameterInfo has to run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate. It is replaced by the live paramvalues
    ''' array whenever UpdateParameters runs, and Execute validates against whichever array it last
    ''' held.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Only read in Execute, for its AddOutputsToMap setting, which decides whether finished
    ''' rasters are added to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Full path of the configuration XML. Set only when no configuration manager was found in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager that supplies default layers and symbology. It is looked up again in
    ''' both ParameterInfo and Execute rather than cached between them.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml. It is passed back to GetProgMgrInMap, so the first lookup
    ''' runs with it still empty.
    ''' </summary>
    Private m_configNodeName As String

    'parameters
    Private m_soilLanduseIndex As Integer
    ''' <summary>
    ''' Each index field records the position that ParameterInfo gives a parameter. Execute and
    ''' UpdateParameters index paramvalues with the same literal numbers (0 to 9), so reordering
    ''' parameters means changing those literals as well.
    ''' </summary>
    Private m_ssuRasterIndex As Integer
    Private m_porosityRasterIndex As Integer
    Private m_ksatRasterIndex As Integer
    Private m_pctImpRasterIndex As Integer
    Private m_dciaRasterIndex As Integer
    Private m_landuseLUTIndex As Integer
    Private m_soilLUTIndex As Integer
    Private m_sstRasterIndex As Integer
    Private m_demIndex As Integer

#End Region

    ''' <summary>
    ''' Must match the name AHGPFunctionFactory knows, because FullName asks the factory for the
    ''' function by this string.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CreateGreenAmptParamRasters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Create Green and Ampt Parameter Rasters"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' A new factory is built on each read, and the name object comes from its lookup of
            ' Name.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            Return factory.GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing leaves output rendering to the framework's default.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext

        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed. The Spatial Analyst license is only checked at the start of
    ''' Execute, so a missing license surfaces as an execution error rather than at validation time.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means the framework's standard dialog is used instead of a custom one.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Keeps one utilities object across calls, because the other members reuse it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                ' Prefers a configuration manager already attached to the open map. If there is
                ' none, it loads the XML from the application folder and keeps the returned node
                ' name for later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is only refreshed when a manager exists in the map. On the
                    ' LoadXml path it keeps whatever value it had before, which may be Nothing.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramAry As IArray = New ArrayClass
                Dim in_soil_landuse_features As IGPParameterEdit3 = New GPParameter

                Dim pLayer As ApLayer
                Dim paramName As String
                ' Each parameter is seeded from the configured layer with the matching tag. The
                ' input parameters pass an empty first argument to GetGPParameterFromApLayer,
                ' while the output parameters pass paramName.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ' Soil/land-use polygons are a required input at position 0.
                in_soil_landuse_features = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_soil_landuse_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramAry.Add(in_soil_landuse_features)
                m_soilLanduseIndex = 0


                ' The variable in_soil_landuse_features is reused for every input parameter; each
                ' Add stores the current object before the next assignment replaces it.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                in_soil_landuse_features = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramAry.Add(in_soil_landuse_features)
                m_soilLUTIndex = 1

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                in_soil_landuse_features = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramAry.Add(in_soil_landuse_features)
                m_landuseLUTIndex = 2

                'dcia grid
                Dim paramValue As IGPParameterEdit3 = New GPParameter
                ' The six output rasters (positions 3 to 8) are all optional, so Execute only
                ' produces and maps those left non-empty.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_dcia_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_dciaRasterIndex = 3

                'pct impervious grid
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_pctimp_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_pctImpRasterIndex = 4

                'ksat grid
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_ksat_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_ksatRasterIndex = 5

                'sst grid
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_sst_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_sstRasterIndex = 6

                'ssu grid
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_ssu_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_ssuRasterIndex = 7

                'porosity grid
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                paramValue = ApConfigGP.GetGPParameterFromApLayer(paramName, pLayer, "out_porosity_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                paramAry.Add(paramValue)
                m_porosityRasterIndex = 8

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ' The DEM is optional. Its configured default is cleared on the next line, so it
                ' always starts empty even when the configuration names a DEM layer.
                in_soil_landuse_features = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                in_soil_landuse_features.Value = Nothing
                paramAry.Add(in_soil_landuse_features)
                m_demIndex = 9

                ' Returns ten parameters in the fixed order 0 to 9 that Execute and
                ' UpdateParameters rely on.
                Return paramAry
            Catch ex As Exception
                ' On any exception the error is logged and the property falls through to return
                ' Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after every read, success or failure, forcing a full garbage collection and
                ' waiting for finalizers, so each read of this property bears that cost.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues _
            As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter definitions are fetched once and cached. Later calls reuse the cached
            ' array unless UpdateParameters has replaced it.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters runs before InternalValidate so that derived output properties are
            ' already in place when validation checks them.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' Validates the user's values against m_parameters. updateValues is passed through,
            ' with True as the fourth argument.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                    paramvalues, updateValues, True, envMgr)
            ' Gets the chance to adjust the messages before they return to the framework.
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A failed validation is turned into a single error message with code 2, so the
            ' framework still receives a messages object rather than an exception.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
        Return Nothing

    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            Dim retStr As String

            ' retStr comes back non-empty when the license is unavailable. VB treats a Nothing
            ' string as equal to "", so an untouched retStr passes the check on the next line.
            RasterHelper.CheckSpatialAnalystLicense(retStr)
            If retStr <> "" Then
                message.AddError(2, retStr)
                Exit Sub
            End If

            ' Validation runs here without updating values. The message at each position is then
            ' read as belonging to the parameter at the same position.
            Dim eMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bErrFound As Boolean = False
            ' An error anywhere forces a second validation later, even if none of the four default
            ' substitutions below applies.
            If eMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bErrFound = True
            End If

            ' Repeats the configuration lookup from ParameterInfo so that the default layers below
            ' come from the current map or XML.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' When a required input fails validation, the layer configured for its tag is packed
            ' into that parameter in place of the user's value. For example, an invalid soil
            ' lookup table at message 1 is replaced by the configured SoilLookup layer, and the
            ' values are validated again.
            If eMessages.GetMessage(0).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim pLayerTmp As ApLayer
                Dim paramName As String
                pLayerTmp = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(paramName, pLayerTmp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bErrFound = True
            End If
            If eMessages.GetMessage(1).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim pLayerTmp As ApLayer
                Dim paramName As String
                pLayerTmp = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(paramName, pLayerTmp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bErrFound = True
            End If
            If eMessages.GetMessage(2).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim pLayerTmp As ApLayer
                Dim paramName As String
                pLayerTmp = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(paramName, pLayerTmp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bErrFound = True
            End If
            ' The DEM at position 9 gets the same substitution as the three required inputs. The
            ' outputs at positions 3 to 8 get no substitution.
            If eMessages.GetMessage(9).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(9)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim pLayerTmp As ApLayer
                Dim paramName As String
                pLayerTmp = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", paramName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                Dim gpValue As IGPValue = ApConfigGP.GPValueFromApLayer(paramName, pLayerTmp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, parameter)
                bErrFound = True
            End If

            If bErrFound Then
                ' Validation is repeated after substitution so that defaults which resolve
                ' correctly clear the earlier errors.
                eMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Any error still present is copied into the tool's messages, one entry per failing
            ' parameter, and execution stops before any raster work.
            If eMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                For i As Integer = 0 To eMessages.Count - 1
                    If eMessages.GetMessage(i).IsError Then
                        message.AddError(2, eMessages.GetMessage(i).Description)
                    End If
                Next
                Exit Sub
            End If

            'read input and output values
            Dim inSoilLuPolyValue As IGPValue
            Dim inSoilLookupValue As IGPValue
            Dim inLulcLookupValue As IGPValue

            Dim outDciaRasterValue As IGPValue
            Dim outPctImpRasterValue As IGPValue
            Dim outKsatRasterValue As IGPValue
            Dim outSStorageRasterValue As IGPValue
            Dim outSSuctionRasterValue As IGPValue
            Dim outPorosityRasterValue As IGPValue

            ' Each IGPParameter is kept in its own variable because the output parameters 3 to 8
            ' are repacked with final paths after the rasters are built.
            Dim parameter1 As IGPParameter = paramvalues.Element(0)
            inSoilLuPolyValue = m_gpUtilities.UnpackGPValue(parameter1)
            parameter1 = paramvalues.Element(1)
            inSoilLookupValue = m_gpUtilities.UnpackGPValue(parameter1)
            parameter1 = paramvalues.Element(2)
            inLulcLookupValue = m_gpUtilities.UnpackGPValue(parameter1)

            Dim parameter3 As IGPParameter = paramvalues.Element(3)
            outDciaRasterValue = m_gpUtilities.UnpackGPValue(parameter3)
            Dim parameter4 As IGPParameter = paramvalues.Element(4)
            outPctImpRasterValue = m_gpUtilities.UnpackGPValue(parameter4)
            Dim parameter5 As IGPParameter = paramvalues.Element(5)
            outKsatRasterValue = m_gpUtilities.UnpackGPValue(parameter5)
            Dim parameter6 As IGPParameter = paramvalues.Element(6)
            outSStorageRasterValue = m_gpUtilities.UnpackGPValue(parameter6)
            Dim parameter7 As IGPParameter = paramvalues.Element(7)
            outSSuctionRasterValue = m_gpUtilities.UnpackGPValue(parameter7)
            Dim parameter8 As IGPParameter = paramvalues.Element(8)
            outPorosityRasterValue = m_gpUtilities.UnpackGPValue(parameter8)

            Dim parameter2 As IGPParameter = paramvalues.Element(9)
            Dim inDemValue = m_gpUtilities.UnpackGPValue(parameter2)

            ' Maps each layer tag to the GP value the user supplied.
            ' GetApLayersByGPValueCollection pairs it with the ApLayers templates by tag.
            ' Hashtable.Add throws on a repeated key, so every tag added here must be distinct.
            Dim pTouchedLayers As New Hashtable

            'get a list of ApLayers with gpvalues unpacked above
            Dim aplayers As New ApLayers
            ' Templates for the inputs are created with True and list the fields marked Required.
            ' The polygon layer needs SOILCODE and LANDUSECODE.
            Dim ApLayerSoilLupoly As ApLayer = aplayers.Create("SoilLUPoly", True)
            With ApLayerSoilLupoly.Fields
                Dim field As ApField
                field = .Create("SOILCODE", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("LANDUSECODE", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
            End With
            aplayers.Add(ApLayerSoilLupoly, ApLayerSoilLupoly.TagName)
            pTouchedLayers.Add(ApLayerSoilLupoly.TagName, inSoilLuPolyValue)

            ' The soil lookup template requires SOILCODE plus the four fields KSAT, SOILSTORAGE,
            ' SOILSUCTION and POROSITY.
            Dim ApLayerSoilLookup As ApLayer = aplayers.Create("SoilLookup", True)
            With ApLayerSoilLookup.Fields
                Dim field As ApField
                field = .Create("SOILCODE", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("KSAT", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("SOILSTORAGE", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("SOILSUCTION", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("POROSITY", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
            End With
            aplayers.Add(ApLayerSoilLookup, ApLayerSoilLookup.TagName)
            pTouchedLayers.Add(ApLayerSoilLookup.TagName, inSoilLookupValue)

            ' The land-use lookup template requires LANDUSECODE, PCTIMP and DCIA.
            Dim ApLayerLuLookup As ApLayer = aplayers.Create("LandUseLookup", True)
            With ApLayerLuLookup.Fields
                Dim field As ApField
                field = .Create("LANDUSECODE", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("PCTIMP", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
                field = .Create("DCIA", ApField.ApFieldMustExist.Required)
                .Add(field, field.TagName)
            End With
            aplayers.Add(ApLayerLuLookup, ApLayerLuLookup.TagName)
            pTouchedLayers.Add(ApLayerLuLookup.TagName, inLulcLookupValue)

            ' The DEM template declares no fields.
            Dim ApLayerDem As ApLayer = aplayers.Create("DEM", True)
            aplayers.Add(ApLayerDem, ApLayerDem.TagName)
            pTouchedLayers.Add(ApLayerDem.TagName, inDemValue)

            'add all other layers that are populated
            Dim ApLayerKsatGrid As ApLayer = aplayers.Create("KSatGrid", False)
            aplayers.Add(ApLayerKsatGrid, ApLayerKsatGrid.TagName)
            pTouchedLayers.Add(ApLayerKsatGrid.TagName, outKsatRasterValue)

            ' The variable ApLayerSSuGrid holds the SStGrid tag and is paired with
            ' outSStorageRasterValue. ApLayerSSstGrid holds SSuGrid and is paired with the suction
            ' value.
            Dim ApLayerSSuGrid As ApLayer = aplayers.Create("SStGrid", False)
            aplayers.Add(ApLayerSSuGrid, ApLayerSSuGrid.TagName)
            pTouchedLayers.Add(ApLayerSSuGrid.TagName, outSStorageRasterValue)

            Dim ApLayerSSstGrid As ApLayer = aplayers.Create("SSuGrid", False)
            aplayers.Add(ApLayerSSstGrid, ApLayerSSstGrid.TagName)
            pTouchedLayers.Add(ApLayerSSstGrid.TagName, outSSuctionRasterValue)

            Dim ApLayerPorosityGrid As ApLayer = aplayers.Create("PorosityGrid", False)
            aplayers.Add(ApLayerPorosityGrid, ApLayerPorosityGrid.TagName)
            pTouchedLayers.Add(ApLayerPorosityGrid.TagName, outPorosityRasterValue)

            Dim ApLayerDciaGrid As ApLayer = aplayers.Create("DCIAGrid", False)
            aplayers.Add(ApLayerDciaGrid, ApLayerDciaGrid.TagName)
            pTouchedLayers.Add(ApLayerDciaGrid.TagName, outDciaRasterValue)

            Dim ApLayerPctImpGrid As ApLayer = aplayers.Create("PctImpGrid", False)
            aplayers.Add(ApLayerPctImpGrid, ApLayerPctImpGrid.TagName)
            pTouchedLayers.Add(ApLayerPctImpGrid.TagName, outPctImpRasterValue)

            Dim pApLayers As ApLayers
            ' Resolves the templates against the user's values and the configuration into concrete
            ' layers. A non-empty retStr reports the problem and ends the run.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aplayers, pTouchedLayers, retStr, Nothing, "", False)
            'check for error
            If retStr <> "" Then
                message.AddError(2, retStr)
                Exit Sub
            End If

            ' Builds the rasters from the resolved layers. A message returned in retStr becomes an
            ' error and skips adding outputs to the map.
            ArcHydroOp.GreenAmptRasters(pApLayers, 0, trackcancel, message, retStr)
            If retStr <> "" Then
                message.AddError(2, retStr)
                Exit Sub
            End If

            ' Outputs are added only when both the utilities allow map changes and the
            ' geoprocessor's AddOutputsToMap setting is on. Otherwise the rasters are created but
            ' the parameters keep their unpacked values.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                'process ksat grid value
                If Not outKsatRasterValue.IsEmpty Then
                    ApLayerKsatGrid = pApLayers.GetApLayerByTagName("KSatGrid")
                    outKsatRasterValue = m_gpUtilities.CreateParameterValue(ApLayerKsatGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outKsatRasterValue, parameter5)
                    m_gpUtilities.AddToMap(outKsatRasterValue, ApLayerKsatGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerKsatGrid)
                    ' Writes the final path into the parameter text so the tool's reported output
                    ' matches the raster actually written.
                    parameter5.Value.SetAsText(ApLayerKsatGrid.FullDataPathFC)

                End If

                'process sst grid value

                If Not outSStorageRasterValue.IsEmpty Then
                    ApLayerSSuGrid = pApLayers.GetApLayerByTagName("SStGrid")
                    outSStorageRasterValue = m_gpUtilities.CreateParameterValue(ApLayerSSuGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outSStorageRasterValue, parameter6)
                    m_gpUtilities.AddToMap(outSStorageRasterValue, ApLayerSSuGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerSSuGrid)
                    parameter6.Value.SetAsText(ApLayerSSuGrid.FullDataPathFC)

                End If

                'process ssu grid value

                If Not outSSuctionRasterValue.IsEmpty Then
                    ApLayerSSstGrid = pApLayers.GetApLayerByTagName("SSuGrid")
                    outSSuctionRasterValue = m_gpUtilities.CreateParameterValue(ApLayerSSstGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outSSuctionRasterValue, parameter7)
                    m_gpUtilities.AddToMap(outSSuctionRasterValue, ApLayerSSstGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerSSstGrid)
                    parameter7.Value.SetAsText(ApLayerSSstGrid.FullDataPathFC)

                End If

                'process porosity value
                If Not outPorosityRasterValue.IsEmpty Then
                    ApLayerPorosityGrid = pApLayers.GetApLayerByTagName("PorosityGrid")
                    outPorosityRasterValue = m_gpUtilities.CreateParameterValue(ApLayerPorosityGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outPorosityRasterValue, parameter8)
                    m_gpUtilities.AddToMap(outPorosityRasterValue, ApLayerPorosityGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerPorosityGrid)
                    parameter8.Value.SetAsText(ApLayerPorosityGrid.FullDataPathFC)

                End If

                'process pct impervious grid value
                If Not outPctImpRasterValue.IsEmpty Then
                    ApLayerPctImpGrid = pApLayers.GetApLayerByTagName("PctImpGrid")
                    outPctImpRasterValue = m_gpUtilities.CreateParameterValue(ApLayerPctImpGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outPctImpRasterValue, parameter4)
                    m_gpUtilities.AddToMap(outPctImpRasterValue, ApLayerPctImpGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerPctImpGrid)
                    parameter4.Value.SetAsText(ApLayerPctImpGrid.FullDataPathFC)

                End If

                'process dcia grid value
                If Not outDciaRasterValue.IsEmpty Then
                    ApLayerDciaGrid = pApLayers.GetApLayerByTagName("DCIAGrid")
                    outDciaRasterValue = m_gpUtilities.CreateParameterValue(ApLayerDciaGrid.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outDciaRasterValue, parameter3)
                    m_gpUtilities.AddToMap(outDciaRasterValue, ApLayerDciaGrid.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, ApLayerDciaGrid)
                    parameter3.Value.SetAsText(ApLayerDciaGrid.FullDataPathFC)

                End If


            End If
        Catch ex As Exception
            ' Any unexpected exception, including a duplicate Hashtable key, is reported as a
            ' single error with the full exception text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Private ReadOnly Property DialogCLSID1() As UID
        Get
        End Get
    End Property

    Private ReadOnly Property DisplayName2() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, _
    ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _


    End Sub

    Private ReadOnly Property FullName2() As IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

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

    Private ReadOnly Property ParameterInfo1() As IArray
        Get
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Only reads the error state into a local, so the messages from InternalValidate go
            ' back to the framework unchanged.
            Dim bIsError = Messages.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the cached parameter definitions with the live values. Later Validate and
            ' Execute calls validate against this array.
            m_parameters = paramvalues

            Dim parameter As IGPParameter
            Dim inValue As IGPValue

            parameter = paramvalues.Element(0)
            ' Output properties are only derived when the polygon input at position 0 has a value.
            ' With it empty, nothing below changes.
            inValue = m_gpUtilities.UnpackGPValue(parameter)

            If Not inValue.IsEmpty Then
                Dim outValue As IGPValue
                'populate filenames
                parameter = paramvalues.Element(3)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

                'populate filenames
                parameter = paramvalues.Element(4)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

                'populate filenames
                parameter = paramvalues.Element(5)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

                'populate filenames
                parameter = paramvalues.Element(6)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

                'populate filenames
                parameter = paramvalues.Element(7)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

                'populate filenames
                parameter = paramvalues.Element(8)
                outValue = m_gpUtilities.UnpackGPValue(parameter)
                If Not outValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                    m_gpUtilities.PackGPValue(outValue, parameter)
                End If

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function
End Class
