' Registers a geoprocessing tool, exposed to COM, that passes a DEM raster and a stream feature
' layer to ArcHydroOp.BurnStreamSlope and returns a stream-slope raster and an edit-points feature
' class. ParameterInfo builds four parameters in a fixed order: 0 DEM, 1 Stream, 2 StrSlpDEM, 3
' EditPoints. Validate and Execute read parameters and validation messages by those same indices.
' When an input fails validation, both methods replace it with the layer named in the Arc Hydro
' configuration and validate again. The methods share the project manager, project name and
' configuration node fields. Execute uses m_gpUtilities and m_parameters, which are set only by
' earlier ParameterInfo and Validate calls, so those calls must come first.
Option Strict Off
Option Explicit On

Imports System
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports System.Collections
Imports ApFramework9


<ComClass("98d0a2e1-fbb2-4cc3-bf96-a673d81a13e2", "e894f775-46ca-4dfc-9db1-f2b75859187c", "84a1857b-9c0d-4291-a9d1-2bc6c217717d")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHBurnStreamSlope")> _
Public Class AHBurnStreamSlope
    Implements IGPFunction


    ''' <summary>
    ''' Step size passed to BurnStreamSlope when the StepSize setting in the configuration is empty
    ''' or not numeric.
    ''' </summary>
    Const defaultStepSize As Double = 0.75
    ''' <summary>
    ''' Start elevation used when the StartElevation setting is empty or not numeric; Execute reads
    ''' that setting under the AssignStreamSlope function node, not BurnStreamSlope.
    ''' </summary>
    Const DefaultStartElev As Integer = 10000


#Region "IGPFunction Members"

    ''' <summary>
    ''' Parameter definitions, cached by Validate from ParameterInfo on its first call and reused as
    ''' the reference set by both InternalValidate calls in Execute.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Arc Hydro project manager, set both in ParameterInfo and at the start of Execute's layer
    ''' work; every configuration lookup goes through it.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Project name taken from the active map's element name; it is only set when a project manager
    ''' is found in the map.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration node name returned by LoadXml when no manager is found in the map; it is also
    ''' passed back into GetProgMgrInMap on later lookups.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String

    Private m_metaDataFile As String = "BurnStreamSlope_archydro.xml"


    Private m_displayName As String
    Private m_fullname As UID
    Private m_toolname As String
    Private m_dialogCLSID As UID
    Private m_cat As String
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property, which Option Strict Off
    ''' converts implicitly.
    ''' </summary>
    Private m_helpContextID As Long = 60030003

    ''' <summary>
    ''' Created lazily by ParameterInfo; Validate and Execute call it without checking for Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor
    Public Sub New()

        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    End Sub

    ''' <summary>
    ''' Must match the key that FullName passes to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements Geoprocessing.IGPFunction.Name
        Get
            Return "BurnStreamSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Burn Stream Slope"
        End Get
    End Property

    ''' <summary>
    ''' The order in which parameters are added fixes the indices used by Validate and Execute, so
    ''' reordering them here breaks both methods.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim outFileName As String

            Try
                Dim pLayer As ApLayer
                Dim pMathFunctionPrm As IGPParameterEdit
                Dim pGPParamEdit As IGPParameterEdit

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Get a project manager and the prj name from the Map name
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the map, the tool loads ArcHydroTools.xml from the
                ' application path and keeps the returned node name; m_ahProjName keeps whatever
                ' value it already had.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramArr As IArray
                paramArr = New ESRI.ArcGIS.esriSystem.Array

                'input:in_dem_raster
                pLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", outFileName, True)
                ' Input parameters get an empty default path, so the user or the Validate fallback
                ' must supply them.
                pMathFunctionPrm = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(pMathFunctionPrm)

                'input:in_stream_features
                pLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", outFileName, True)
                pMathFunctionPrm = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                paramArr.Add(pMathFunctionPrm)

                'output: out_streamslope_raster 

                pLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StrSlpDEM", outFileName, True)

                ' Outputs take outFileName, which GetApLayer fills in, as the default path for the
                ' StrSlpDEM raster.
                pGPParamEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(outFileName, pLayer, "out_streamslope_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(pGPParamEdit)

                'output: out_editpoints_features 
                pLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "EditPoints", outFileName, True)

                ' Same for the EditPoints output, using the path filled in by its own GetApLayer
                ' call.
                pGPParamEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(outFileName, pLayer, "out_editpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(pGPParamEdit)


                Return paramArr

            Catch ex As Exception
                ' Any failure while building the parameters is passed on to the caller.
                Throw
            Finally

                ' Runs after every call, on success or failure, forcing a full collection and
                ' waiting for pending finalizers before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates the parameters, fills missing inputs from the configuration, and copies
    ''' DEM-derived properties onto the output raster once no errors remain.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction.Validate
        Try
            Dim updateFlag As Boolean
            If Me.m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            Dim pGPMessages As IGPMessages
            ' Message i is read as the result for parameter i: message 0 for the DEM, message 1
            ' for the streams.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim gpMessage As IGPMessage
            gpMessage = pGPMessages.GetMessage(0)
            Dim ApLayer As ApLayer
            Dim tempGPParam As IGPParameter
            Dim tempGPV As IGPValue
            Dim tempGPVin As IGPValue
            Dim outFileName As String

            ' in_terrain_raster
            If gpMessage.IsError Then

                ' A failing DEM value is overwritten with the configured DEM layer; the value the
                ' user entered is unpacked but then discarded.
                tempGPParam = paramvalues.Element(0)
                tempGPVin = m_gpUtilities.UnpackGPValue(tempGPParam)
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", outFileName, True)
                tempGPV = ApConfigGPNoAHD.GPValueFromApLayer(outFileName, ApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tempGPV, tempGPParam)
                updateFlag = True
            End If

            gpMessage = pGPMessages.GetMessage(1)
            If gpMessage.IsError Then

                tempGPParam = paramvalues.Element(1)
                tempGPVin = m_gpUtilities.UnpackGPValue(tempGPParam)
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", outFileName, True)
                tempGPV = ApConfigGPNoAHD.GPValueFromApLayer(outFileName, ApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tempGPV, tempGPParam)
                updateFlag = True
            End If


            ' A second validation is needed so the returned messages reflect the replaced input
            ' values rather than the original errors.
            If updateFlag = True Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Output properties are updated only when no message reaches error severity; a warning
            ' still lets the update run.
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

                Dim pGPValueDem As IGPValue
                Dim pParamDem As IGPParameter
                pParamDem = paramvalues.Element(0)
                pGPValueDem = m_gpUtilities.UnpackGPValue(pParamDem)
                If Not pGPValueDem.IsEmpty Then

                    ' update output parameters
                    Dim pParamOutputRaster As IGPParameter
                    Dim pGPValueOutputRaster As IGPValue
                    pParamOutputRaster = paramvalues.Element(2)
                    pGPValueOutputRaster = m_gpUtilities.UnpackGPValue(pParamOutputRaster)

                    ' Properties of the output raster are derived from the DEM value and the
                    ' environment settings.
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pGPValueDem, pGPValueOutputRaster)

                    'update the output
                    m_gpUtilities.PackGPValue(pGPValueOutputRaster, pParamOutputRaster)
                End If
            End If


            Return pGPMessages

        Catch ex As Exception
            ' Any exception during validation is returned as an error message.
            Dim pErrMessages As IGPMessages = New GPMessages
            ' Turns the exception into a single error with code 2 and the full exception text, so
            ' the caller gets messages instead of an exception.
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try

    End Function

    ''' <summary>
    ''' Runs the tool: re-checks the inputs, maps each layer tag to its parameter value, resolves
    ''' the layers, reads the settings, runs the burn and optionally adds both outputs to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction.Execute
        Try
            Dim pGPMessages As IGPMessages
            ' Both validation flags are False, so this pass reports problems without updating
            ' parameter values.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim updateFlag As Boolean
            ' Any error, even on an output, forces the revalidation below; if only parameter 3
            ' fails, the flag is set, revalidation runs, and execution still continues because
            ' only messages 0 and 1 are checked afterwards.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updateFlag = True
            End If

            ' in_terrain_raster
            Dim gpMessage As IGPMessage
            Dim ApLayer As ApLayer
            Dim tempGPParam As IGPParameter
            Dim tempGPV As IGPValue
            Dim tempGPVin As IGPValue
            Dim outFileName As String


            gpMessage = pGPMessages.GetMessage(0)
            If gpMessage.IsError Then

                tempGPParam = paramvalues.Element(0)
                tempGPVin = m_gpUtilities.UnpackGPValue(tempGPParam)
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", outFileName, True)
                tempGPV = ApConfigGPNoAHD.GPValueFromApLayer(outFileName, ApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tempGPV, tempGPParam)
                updateFlag = True
            End If

            gpMessage = pGPMessages.GetMessage(1)
            If gpMessage.IsError Then

                tempGPParam = paramvalues.Element(1)
                tempGPVin = m_gpUtilities.UnpackGPValue(tempGPParam)
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", outFileName, True)
                tempGPV = ApConfigGPNoAHD.GPValueFromApLayer(outFileName, ApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(tempGPV, tempGPParam)
                updateFlag = True
            End If

            If updateFlag = True Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused to mean that an input is bad, and both inputs are checked before
            ' exiting so each failure is reported.
            updateFlag = False
            gpMessage = pGPMessages.GetMessage(0)
            If gpMessage.IsError Then

                message.AddError(2, "in_dem_raster not defined properly.")
                updateFlag = True
            End If

            gpMessage = pGPMessages.GetMessage(1)
            If gpMessage.IsError Then

                message.AddError(2, "in_stream_features not defined properly.")
                updateFlag = True
            End If
            If updateFlag = True Then Exit Sub


            ' Input
            Dim gpParamDem As IGPParameter
            Dim gpValueDem As IGPValue
            gpParamDem = paramvalues.Element(0)
            gpValueDem = m_gpUtilities.UnpackGPValue(gpParamDem)


            Dim gpParamStream As IGPParameter
            Dim gpValueStream As IGPValue
            gpParamStream = paramvalues.Element(1)
            gpValueStream = m_gpUtilities.UnpackGPValue(gpParamStream)

            Dim gpParamStrSlpDEM As IGPParameter
            Dim gpValueStrSlpDEM As IGPValue
            gpParamStrSlpDEM = paramvalues.Element(2)
            gpValueStrSlpDEM = m_gpUtilities.UnpackGPValue(gpParamStrSlpDEM)

            ' Output
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            gpParam = paramvalues.Element(3)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Repeats ParameterInfo's lookup so the manager, node name and project name are
            ' current for this run.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The dictionary maps each layer tag to its parameter value, and saveLayers describes
            ' the layers and fields to resolve; both are handed to GetApLayersByGPValueCollection
            ' together.
            Dim layerDictionary As New Hashtable
            Dim saveLayers As ApLayers = New ApLayers


            ApLayer = saveLayers.Create("DEM")
            saveLayers.Add(ApLayer, ApLayer.TagName)
            layerDictionary.Add(ApLayer.TagName, gpValueDem)

            ApLayer = saveLayers.Create("Stream")
            Dim ApFields As ApFields
            ApFields = ApLayer.Fields
            Dim ApField As ApField

            ' The stream layer is described with FROMELEV and TOELEV fields, created with the
            ' default existence mode, unlike the EditPoints fields below.
            ApField = ApFields.Create("FROMELEV")
            ApFields.Add(ApField, ApField.TagName)
            ApField = ApFields.Create("TOELEV")
            ApFields.Add(ApField, ApField.TagName)

            saveLayers.Add(ApLayer, ApLayer.TagName)
            layerDictionary.Add(ApLayer.TagName, gpValueStream)

            ' The slope raster is described with the ApCreate option.
            ApLayer = saveLayers.Create("StrSlpDEM", False, ApLayerType.ApRasterLayer, ApLayerCreation.ApCreate)
            saveLayers.Add(ApLayer, ApLayer.TagName)
            layerDictionary.Add(ApLayer.TagName, gpValueStrSlpDEM)

            ' EditPoints is described with ApOverwrite, and its ELEVOLD and ELEVNEW fields are
            ' created explicitly.
            ApLayer = saveLayers.Create("EditPoints", False, ApLayerType.ApFeatureLayer, ApLayerCreation.ApOverwrite)
            ApFields = ApLayer.Fields
            ApField = ApFields.Create("ELEVOLD", ApFieldMustExist.ApCreate)
            ApFields.Add(ApField, ApField.TagName)
            ApField = ApFields.Create("ELEVNEW", ApFieldMustExist.ApCreate)
            ApFields.Add(ApField, ApField.TagName)
            saveLayers.Add(ApLayer, ApLayer.TagName)
            layerDictionary.Add(ApLayer.TagName, gpValue)

            Dim errMessage As String

            Dim outAPLayers As ApLayers

            ' Any non-empty error text from resolving the layers stops the run with an error of
            ' code 2.
            outAPLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, saveLayers, layerDictionary, errMessage, Nothing)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            Dim stepSize As String
            ' The value is kept as a string, so an empty or non-numeric setting falls back to
            ' 0.75; for example "abc" fails IsNumeric and becomes 0.75.
            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "")
            stepSize = IIf(stepSize = "", defaultStepSize, stepSize)
            stepSize = IIf(IsNumeric(stepSize), stepSize, defaultStepSize)
            ' The number is normalized to the regional decimal separator before the CDbl
            ' conversion in the BurnStreamSlope call.
            stepSize = ApConfigGPNoAHD.ParseNumberWithRegionalSettingsDelimiter(stepSize)

            Dim startElev As String
            ' An empty setting becomes 10000; unlike the step size, this value does not pass
            ' through the regional-separator parser.
            startElev = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "")
            startElev = IIf(startElev = "", DefaultStartElev, startElev)
            startElev = IIf(IsNumeric(startElev), startElev, DefaultStartElev)

            Dim apRaster As Geodatabase.IRasterDataset
            ' The returned raster is not used further; success is judged only by whether
            ' errMessage stays empty.
            apRaster = ArcHydroOp.BurnStreamSlope(outAPLayers, CDbl(stepSize), CDbl(startElev), trackcancel, message, errMessage)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If

            'Add the st grid layer
            If m_gpUtilities.CanAddToMap Then
                Dim strFullPath As String
                Dim strOutWorkspace As String
                ApLayer = outAPLayers.GetApLayerByTagName("StrSlpDEM")
                strFullPath = ApConfigGPNoAHD.GetApLayerFullPath(ApLayer, strOutWorkspace)
                gpValueStrSlpDEM = m_gpUtilities.CreateParameterValue(strFullPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValueStrSlpDEM, gpParamStrSlpDEM)
                m_gpUtilities.AddToMap(gpValueStrSlpDEM, ApLayer.Name, False, Nothing)
                gpParamStrSlpDEM.Value.SetAsText(strFullPath)

                ' Same steps for EditPoints as a feature layer, written back into parameter 3.
                ApLayer = outAPLayers.GetApLayerByTagName("EditPoints")
                strFullPath = ApConfigGPNoAHD.GetApLayerFullPath(ApLayer, strOutWorkspace)
                gpValue = m_gpUtilities.CreateParameterValue(strFullPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                m_gpUtilities.AddToMap(gpValue, ApLayer.Name, False, Nothing)
                gpParam.Value.SetAsText(strFullPath)
            End If


        Catch ex As Exception
            ' Exceptions are not rethrown; they are reported as an error of code 2 with the full
            ' exception text.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public ReadOnly Property FullName() As esriSystem.IName Implements Geoprocessing.IGPFunction.FullName

        Get
            Dim factory As IGPFunctionFactory
            factory = New AHGPFunctionFactory
            ' The function name comes from the project's factory under the same key that Name
            ' returns.
            Return CType(factory.GetFunctionName("BurnStreamSlope"), IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function


    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'Return the filename of the XML metadata associated with this tool
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property
#End Region


End Class
