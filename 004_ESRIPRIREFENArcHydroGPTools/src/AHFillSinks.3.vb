' Implements a geoprocessing tool that fills sinks in a DEM raster and saves the result as a
' hydro-DEM grid, optionally leaving the sinks inside chosen deranged-polygon features unfilled.
' ParameterInfo loads the Arc Hydro document and builds five parameters in a fixed order: DEM,
' output hydro-DEM, fill threshold, deranged polygons and the IsSink switch. Validate and Execute
' read the parameters by those positions. Validate and Execute both swap a bad DEM or output value
' for the layer configured in the document and then validate again. Execute runs the fill, saves
' it, adds it to the map and writes the layers used back into the document. The document manager,
' configuration node and project name are shared fields set by ParameterInfo, so ParameterInfo
' must run before Validate or Execute use them.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

'Descr: Hydro Function FillSinks
''' <summary>
''' These COM GUIDs and the ProgId identify the registered tool. Changing them breaks existing
''' registrations and references.
''' </summary>
<ComClass("085c7ee2-7a10-403c-8657-7f3817a014c5", "e14d3cf9-17f0-4e13-822a-08b5c159ad6c", "52bc0c31-81e3-4284-93ab-97dff0c17643"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFillSinks")> _
Public Class AHFillSinks
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    'Privates
    Private m_gpUtilities As GPUtilities
    ''' <summary>
    ''' Supplies the "ahdocument" and "ahprojectname" environment values and the OverwriteOutput
    ''' setting.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Parameter definitions cached by Validate from ParameterInfo; Execute validates against them,
    ''' so Validate must have run first.
    ''' </summary>
    Private m_parameters As IArray
    Private m_ahdName As String
    ''' <summary>
    ''' Document manager created in ParameterInfo and created again in Execute before saving;
    ''' Validate uses whichever instance ParameterInfo left.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; every layer, parameter and raster-location lookup is keyed by
    ''' it.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahProjName As String

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FillSinks_archydro.xml"
    ''' <summary>
    ''' Kept as Long but narrowed with CInt when HelpContext returns it.
    ''' </summary>
    Private m_helpContextID As Long = 60030008


    ''' <summary>
    ''' Only the utilities and geoprocessor are made here; document state is loaded later by
    ''' ParameterInfo.
    ''' </summary>
    Public Sub New()
        m_gpUtilities = New GPUtilities
        m_geoProcessor = New GeoProcessor
    End Sub

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        'Descr: Returns the function name.
        Get
            ' The same "FillSinks" string is the factory key in FullName and the function key for
            ' the stored threshold in ParameterInfo.
            Name = "FillSinks"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        'Descr: Returns the display name.
        Get
            DisplayName = "Fill Sinks"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        'Descr: Returns the full name
        Get
            Dim pNameObject As ESRI.ArcGIS.esriSystem.IName
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            ' The function name object comes from the tool factory, looked up by the same string
            ' that Name returns.
            pFactory = New AHGPFunctionFactory
            pNameObject = pFactory.GetFunctionName("FillSinks")
            FullName = pNameObject
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing supplies no custom renderer for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'Descr: Returns the default renderer.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        'Descr: Returns the help context number.
        Get
            HelpContext = CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        'Descr: Returns the path to the tool's help file.
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always returns True, so no license check stops the tool.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'Descr: Returns a Boolean that determines whether or not the tool can be executed.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        'Descr: Returns the metadata file associated to each Geoprocessing operation
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        'Descr: Returns the dialog handler (none for this tool).
        Get
            ' Nothing means the tool supplies no custom dialog class.
            DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads the document and project names from the environment, makes sure the document exists,
    ''' loads it and builds the parameter array; any exception along the way makes the property
    ''' return Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        'Descr: Return the parameters for the tool.
        Get
            Try
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))

                ' CheckAndCreateAHD may return a different name, and that returned name is the one
                ' loaded and stored.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml returns the configuration node name that every later lookup in this
                ' class needs.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                'Hydro DEM
                Dim pApLayer As ApFramework9.ApLayer
                Dim pGPParam As IGPParameterEdit
                Dim strDescr As String
                Dim pParamArray As IArray

                ' The order of the Add calls below fixes the indexes 0 to 4 that Validate and
                ' Execute read.
                pParamArray = New ESRI.ArcGIS.esriSystem.Array


                ''new DEM as input parameter
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strDescr)
                ' Index 0: the required input DEM, defaulting to the document's "DEM" layer and
                ' passed an empty description.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArray.Add(pGPParam)

                'Hydro DEM
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strDescr)
                ' Index 1: the required output, defaulting to the document's "HydroDEM" layer with
                ' its configured description.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(strDescr, pApLayer, "out_hydrodem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArray.Add(pGPParam)

                Dim strValue As String
                Dim pGPDouble As IGPDouble
                Dim pNumericDomain As IGPNumericDomain

                ' Reads the stored default threshold for this function, with "" as the fallback
                ' when none is configured.
                strValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "FillSinks", "FillThreshold", "")

                pGPDouble = New ESRI.ArcGIS.Geoprocessing.GPDouble
                ' An empty stored FillThreshold leaves the value empty. CDbl throws on a non-numeric
                ' one, and the Catch below then returns Nothing, so the tool exposes no parameters at all.
                If strValue = "" Then
                    CType(pGPDouble, IGPValue).SetEmpty()
                Else
                    pGPDouble.Value = CDbl(strValue)
                End If

                pNumericDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
                ' With an inclusive low limit of 1, a threshold of 1 is accepted and 0.5 is
                ' rejected by validation.
                pNumericDomain.LowLimit = 1
                pNumericDomain.LowLimitInclusive = True


                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pGPParam
                    .Name = "fill_threshold"
                    .DisplayName = "Fill Threshold"
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPDouble
                    ' Optional; when left empty, Execute calls Fill with no limit.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = CType(pNumericDomain, IGPDomain)
                End With

                pParamArray.Add(pGPParam)


                ' Index 3: optional deranged polygons. The configured layer supplies the parameter
                ' definition only.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", strDescr)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(strDescr, pApLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The value is cleared, so no polygons are preselected and Execute takes the plain
                ' fill path unless the user picks some.
                pGPParam.Value = Nothing
                pParamArray.Add(pGPParam)

                Dim pDomain As IGPDomain
                ' Builds a Boolean domain whose true and false keywords are ISSINK_YES and
                ' ISSINK_NO.
                pDomain = ApConfigGP.ReturnBooleanDomain("ISSINK_YES", "ISSINK_NO")

                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                With pGPParam
                    .Name = "use_issinkfield"
                    .DisplayName = "Use IsSink field"
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = pDomain
                    ' Ties this switch to the deranged polygon parameter, because the IsSink field
                    ' is looked up on those features.
                    .AddDependency("in_deranged_poly_features")
                End With

                ' Index 4; Execute compares its text to "true" to decide whether to filter on
                ' IsSink.
                pParamArray.Add(pGPParam)


                ParameterInfo = pParamArray
            Catch ex As Exception
                ' Any failure while building parameters leaves the tool with no parameter array.
                ParameterInfo = Nothing

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard validation, replaces a bad DEM or output value with the configured layer
    ''' and validates again if it did. When no errors remain and a DEM is set, it derives the
    ''' output's properties from the input.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                             As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Calling ParameterInfo here also loads the document manager and node name that the
        ' default lookups below rely on.
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

        Dim pMessages As IGPMessages
        Dim pMessage As IGPMessage
        Dim pParam As IGPParameter
        Dim pOutputParam As IGPParameter
        Dim pGPValue As IGPValue
        Dim pApLayer As ApFramework9.ApLayer
        Dim strDescr As String
        Dim bSomethingChanged As Boolean
        Dim bHasData As Boolean


        ' Messages are indexed by parameter position, so message 0 belongs to the DEM and message
        ' 1 to the output.
        pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        pMessage = pMessages.GetMessage(0)
        If pMessage.IsError() Then 'the first parameter does not have proper values, set it to defaul.
            bSomethingChanged = True
            'now set it to default value
            pParam = paramvalues.Element(0)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strDescr)
            ' strDescr is passed in the state GetApLayer left it, and the default value is built
            ' from that layer.
            pGPValue = ApConfigGP.GPValueFromApLayer(strDescr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pGPValue, pParam)

        End If

        pMessage = pMessages.GetMessage(1)
        If pMessage.IsError() Then 'the second parameter does not have proper values, set it to defaul.
            bSomethingChanged = True
            'now set it to default value
            pParam = paramvalues.Element(1)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strDescr)
            pGPValue = ApConfigGP.GPValueFromApLayer(strDescr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pGPValue, pParam)

        End If

        If bSomethingChanged = True Then
            ' Validates again so the returned messages reflect the defaults just packed instead of
            ' the original errors.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If


        ' Output properties are derived only when no parameter is in error.
        If pMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim pInfcGPValue As IGPValue
            Dim pInfcParam As IGPParameter

            pInfcParam = paramvalues.Element(0)
            pInfcGPValue = m_gpUtilities.UnpackGPValue(pInfcParam)

            'check if it is empty
            If Not pInfcGPValue.IsEmpty Then
                Dim pOutputGPValue As IGPValue
                Dim pOutputParam3 As IGPParameter
                pOutputParam3 = paramvalues.Element(1)
                pOutputGPValue = m_gpUtilities.UnpackGPValue(pOutputParam3)

                'update output's location
                ApConfigGP.UpdateOutputProperties(envMgr, pInfcGPValue, pOutputGPValue)

                'update output
                m_gpUtilities.PackGPValue(pOutputGPValue, pOutputParam3)
            End If
        End If
        Validate = pMessages

    End Function


    ''' <summary>
    ''' Repeats the default substitution, reads all five parameters and fills the DEM, either
    ''' everywhere or outside the selected deranged polygons. It then saves the grid, adds it to the
    ''' map and records the layers in the document. Any exception becomes an error message.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim pMessages As IGPMessages
            Dim pApLayer As ApFramework9.ApLayer
            Dim bHasError As Boolean


            '1. check parameters
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If


            '2.
            Dim pEmptyMessage As IGPMessage
            Dim pParamSet3 As IGPParameter
            Dim pGpValue As IGPValue
            Dim pOutputGPValue As IGPValue
            Dim strDescr As String


            ' Same substitution as in Validate: a bad DEM is replaced with the document's "DEM"
            ' layer.
            pEmptyMessage = pMessages.GetMessage(0)
            If pEmptyMessage.IsError() Then 'the first parameter does not have proper values, set it to defaul.

                'need to set output 
                pParamSet3 = paramvalues.Element(0)
                pGpValue = m_gpUtilities.UnpackGPValue(pParamSet3)

                'set it to default value
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strDescr)
                pOutputGPValue = ApConfigGP.GPValueFromApLayer(strDescr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutputGPValue, pParamSet3)

                'do not execute if there is not a valid input: return 
                bHasError = True
            End If

            pEmptyMessage = pMessages.GetMessage(1)
            If pEmptyMessage.IsError() Then 'the second parameter does not have proper values, set it to defaul.

                'need to set output 
                pParamSet3 = paramvalues.Element(1)
                pGpValue = m_gpUtilities.UnpackGPValue(pParamSet3)

                'set it to default value
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strDescr)
                pOutputGPValue = ApConfigGP.GPValueFromApLayer(strDescr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutputGPValue, pParamSet3)

                'do not execute if there is not a valid input: return 
                bHasError = True
            End If

            If bHasError Then
                ' Validates again so the final check below sees the substituted defaults.
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Clears the flag so only the messages from the latest validation decide whether to
            ' stop.
            bHasError = False

            pEmptyMessage = pMessages.GetMessage(0)
            If pEmptyMessage.IsError() Then
                bHasError = True
                message.AddError(2, "in_dem_raster not defined properly.")

            End If

            pEmptyMessage = pMessages.GetMessage(1)
            If pEmptyMessage.IsError() Then
                bHasError = True
                message.AddError(2, "in_hydrodem_raster not defined properly.")

            End If

            ' Stops after reporting the errors; nothing is filled or saved.
            If bHasError Then Exit Sub

            Dim pDEMGpValue As IGPValue
            Dim pDEMSetParam As IGPParameter

            Dim pSinkCutFillGpValue As IGPValue
            Dim pHydroDEMSetParam As IGPParameter

            Dim pInDerangedPolyGpValue As IGPValue
            Dim pInDerangedPolyParam As IGPParameter


            Dim pInFillThresholdGpValue As IGPValue
            Dim pInFillThresholdParam As IGPParameter

            Dim pUseIsSinkGpValue As IGPValue
            Dim pUseIsSinkParam As IGPParameter


            pDEMSetParam = paramvalues.Element(0)
            pDEMGpValue = m_gpUtilities.UnpackGPValue(pDEMSetParam)

            pHydroDEMSetParam = paramvalues.Element(1)
            pSinkCutFillGpValue = m_gpUtilities.UnpackGPValue(pHydroDEMSetParam)

            ' The polygons are at index 3 and the threshold at index 2, matching the order of the
            ' Add calls in ParameterInfo.
            pInDerangedPolyParam = paramvalues.Element(3)
            pInDerangedPolyGpValue = m_gpUtilities.UnpackGPValue(pInDerangedPolyParam)

            pInFillThresholdParam = paramvalues.Element(2)
            pInFillThresholdGpValue = m_gpUtilities.UnpackGPValue(pInFillThresholdParam)

            pUseIsSinkParam = paramvalues.Element(4)
            pUseIsSinkGpValue = m_gpUtilities.UnpackGPValue(pUseIsSinkParam)

            'fill sink option
            Dim pdemgrd As IRaster
            Dim pdemGeoDataset As IGeoDataset


            'check to see if perform invalid cell first
            pdemgrd = m_gpUtilities.DecodeRaster((pDEMGpValue))
            If pdemgrd Is Nothing Then
                message.AddError(2, "Could not open dem raster.")
                Exit Sub
            End If

            pdemGeoDataset = pdemgrd
            Dim strInfo As String
            Dim rasterEnv As IRasterAnalysisEnvironment


            ' set analysis environment for DEM
            strInfo = ""
            ' Makes the DEM the default analysis environment. strInfo collects messages, and the
            ' final save also writes to it.
            rasterEnv = RasterHelper.SetNewDefaultEnvironment(pdemgrd, strInfo)

            Dim bUseIsSink As Boolean
            ' bUseIsSink ends up True only when no polygon value is given, and True selects the
            ' plain fill without any mask.
            If pInDerangedPolyGpValue Is Nothing Then
                bUseIsSink = True
            ElseIf pInDerangedPolyGpValue.IsEmpty Then
                bUseIsSink = True
            End If

            'fill sink without polygon feature
            Dim pFillRaster As IGeoDataset

            If bUseIsSink Then
                Dim pHydroOp As IHydrologyOp

                pHydroOp = New RasterHydrologyOp
                ' Empty threshold text fills every sink. Otherwise the text is converted with CDbl
                ' and passed as Fill's z limit, so only sinks no deeper than that value below
                ' their pour point are filled.
                If pInFillThresholdGpValue.GetAsText() = "" Then
                    pFillRaster = pHydroOp.Fill(pdemGeoDataset)
                Else
                    pFillRaster = pHydroOp.Fill(pdemGeoDataset, CDbl(pInFillThresholdGpValue.GetAsText()))
                End If

            Else
                'perform polygon fill
                Dim pFC As IFeatureClass
                Dim pQF As IQueryFilter

                ' Decodes the polygon value into its feature class and query filter; the filter is
                ' discarded two lines later.
                m_gpUtilities.DecodeFeatureLayer((pInDerangedPolyGpValue), pFC, pQF)

                'make a temp workspace
                Dim pTempWS As IWorkspace
                ' The system temp folder serves as the workspace for the selection set and the
                ' temporary mask raster.
                pTempWS = m_apProgMgr.pUtils.OpenRasterWorkspace(System.IO.Path.GetTempPath)
                ' With no filter, every feature is selected unless the IsSink filter below
                ' replaces it.
                pQF = Nothing


                'default is to use IsSink
                If pUseIsSinkGpValue.GetAsText = "true" Then
                    ' If the features have no IsSink field, the filter stays Nothing and every
                    ' polygon is used.
                    If pFC.FindField("IsSink") <> -1 Then
                        Dim pIsSinkQuery As IQueryFilter

                        pIsSinkQuery = New QueryFilter
                        pIsSinkQuery.WhereClause = "IsSink = 1"
                        pQF = pIsSinkQuery

                    End If

                End If


                'make selection set
                Dim pSelectionSet As ISelectionSet
                pSelectionSet = pFC.Select(pQF, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pTempWS)

                'make FD
                Dim pFD As IFeatureClassDescriptor
                pFD = New FeatureClassDescriptor
                ' Uses the OID field as the value field, so each selected polygon is rasterized
                ' with its object ID and cells outside the polygons become NoData.
                pFD.CreateFromSelectionSet(pSelectionSet, Nothing, pFC.OIDFieldName)

                'convert to raster mask
                Dim pConversion As IConversionOp
                Dim pRasterDataset2 As IRasterDataset
                pConversion = New RasterConversionOp

                'make a temp dataset
                Dim strTempRasterName As String
                ' GetTempFileName creates a file to get a unique name. The file is removed and only
                ' its base name is reused as the GRID dataset name in the temp folder.
                strTempRasterName = RasterHelper.GetTempBaseName()

                Dim pTempDataset As IDataset
                ' Removes any existing dataset with the same temp name before conversion creates
                ' it.
                pTempDataset = m_gpUtilities.OpenDatasetFromLocation(IO.Path.GetTempPath & strTempRasterName)
                If pTempDataset IsNot Nothing Then
                    If pTempDataset.CanDelete() Then
                        pTempDataset.Delete()
                    End If
                End If

                ' Rasterizes the selected polygons into a GRID in the temp workspace.
                pRasterDataset2 = pConversion.ToRasterDataset(pFD, "GRID", pTempWS, strTempRasterName)


                Dim pMaskRaster As IRaster
                pMaskRaster = pRasterDataset2.CreateDefaultRaster()

                'set environment 
                'make a mask out of only my IsSink = 1 polygons.
                Dim pMathematicOp As ILogicalOp
                Dim pTempGeoDataset As IGeoDataset
                Dim pNullGeoDataset As IGeoDataset
                Dim pConditionOp As IConditionalOp

                pMathematicOp = New RasterMathOps
                pConditionOp = New RasterConditionalOp

                'want to set all NoData in the mask to NoData in the overall grid.
                pTempGeoDataset = pMathematicOp.IsNull(pMaskRaster)
                pNullGeoDataset = pMathematicOp.BooleanNot(pTempGeoDataset)
                Dim pMaskRaster2 As IGeoDataset
                pMaskRaster2 = pConditionOp.SetNull(pNullGeoDataset, pdemgrd)

                'this is the density mask
                'make a permanent grid so that we could use the value to mask.
                RasterHelper.MakePermanentGrid(pMaskRaster2, System.IO.Path.GetTempPath(), "MaskGeo", True, strInfo)


                'assign to analysis environment
                rasterEnv.Mask = pMaskRaster2
                rasterEnv.SetAsNewDefaultEnvironment()

                'Fill Sink CutFill
                Dim pHydroOp As IHydrologyOp

                pHydroOp = New RasterHydrologyOp
                If pInFillThresholdGpValue.GetAsText() = "" Then
                    pFillRaster = pHydroOp.Fill(pdemGeoDataset)
                Else
                    pFillRaster = pHydroOp.Fill(pdemGeoDataset, CDbl(pInFillThresholdGpValue.GetAsText()))
                End If

                'now set mask to the original mask
                rasterEnv.Mask = pdemGeoDataset
                rasterEnv.SetAsNewDefaultEnvironment()

                'now use the IsSink=1 os the FillSink
                Dim con As IConditionalOp

                con = New RasterConditionalOp
                ' Where IsNull was 1 (outside the polygons) the filled value is taken, and
                ' elsewhere the original DEM. For example, a cell inside a polygon keeps its
                ' unfilled elevation.
                pFillRaster = con.Con(pTempGeoDataset, pFillRaster, pdemGeoDataset)

                ' Deleting the temporary polygon raster is best effort; any failure is ignored.
                Try
                    Dim pTempMaskDataset As IDataset = CType(pRasterDataset2, IDataset)
                    If pTempMaskDataset.CanDelete() Then
                        pTempMaskDataset.Delete()
                    End If
                Catch
                End Try


            End If

            'now save the file
            Dim pRasterProps As IRasterProps
            pRasterProps = pdemGeoDataset

            ' For an integer DEM, Int truncates the filled values so the output stays integer.
            If pRasterProps.IsInteger Then
                Dim math As IMathOp
                math = New RasterMathOps
                pFillRaster = math.Int(pFillRaster)
            End If


            'delete the original file
            If m_geoProcessor.OverwriteOutput = True Then
                If m_gpUtilities.Exists(pSinkCutFillGpValue) Then
                    m_gpUtilities.Delete(pSinkCutFillGpValue)
                End If
            End If

            Dim strOutWorkspace As String
            Dim strOutName As String

            ' Reloads the environment and document, so the output location and the saved layers
            ' come from the current document.
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))

            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            '7. save output
            Dim pRasterDataset As IRasterDataset
            Dim bOverwriteResult As Boolean
            'Get the raster workspace path
            Dim pRasterWorkspacePath As String
            ' The document's raster location is passed in as the workspace to use when the output
            ' value does not fix one.
            pRasterWorkspacePath = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(pSinkCutFillGpValue, strOutWorkspace, strOutName, pRasterWorkspacePath)

            bOverwriteResult = m_geoProcessor.OverwriteOutput

            ' Saves the filled raster as a permanent grid; any text left in strInfo is treated as
            ' a failure below.
            pRasterDataset = RasterHelper.MakePermanentGrid(pFillRaster, strOutWorkspace, strOutName, _
                                                                bOverwriteResult, strInfo)

            'check if all parameters are set up properly. if error, return
            If strInfo <> "" Then
                message.AddError(2, strInfo)
                Exit Sub
            End If

            '8. Add value to the map display
            If m_gpUtilities.CanAddToMap Then

                'need to send back a value to caller.
                pSinkCutFillGpValue = m_gpUtilities.CreateParameterValue(strOutWorkspace & "\" & strOutName, _
                                                                         New GPRasterLayerType, _
                                                                         esriGPParameterDirection.esriGPParameterDirectionOutput)
                'set tge output
                m_gpUtilities.PackGPValue(pSinkCutFillGpValue, pHydroDEMSetParam)


                'Add the output to the display

                m_gpUtilities.AddToMap(pSinkCutFillGpValue, strOutName, False, Nothing)

                ' Also sets the parameter's text to the same path.
                pHydroDEMSetParam.Value.SetAsText(strOutWorkspace & "\" & strOutName)


            End If

            '9.  Save to map.
            If m_ahdName <> "" Then
                'need to set the Project value in the AHD
                ApConfigGP.UpdateApLayerNode(pDEMGpValue, m_apProgMgr, m_configNodeName, m_ahProjName, "DEM")
                ApConfigGP.UpdateApLayerNode(pInDerangedPolyGpValue, m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly")
                ApConfigGP.UpdateApLayerNode(pSinkCutFillGpValue, m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM")

                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            End If

        Catch ex As Exception
            ' Any exception in the run is reported as an error carrying the full exception text.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

#End Region


End Class
