' Reconditions a raw DEM so it agrees with a stream network. Stream features are rasterized, cells
' within a set number of cells of a stream are lowered along a linear slope by the smooth drop,
' and stream cells are lowered further by the sharp drop. The result is saved as a new grid and
' added to the map. ParameterInfo defines seven parameters with defaults from the Arc Hydro XML
' configuration, Validate fills in missing inputs from configured layers and shapes the output,
' and Execute repeats that defaulting, resolves the layers and runs the raster algebra. All three
' share the program manager, config node and project name held in fields, and every step addresses
' parameters by their position in the array ParameterInfo builds.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.GISXDE  
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun 
Imports ESRI.PRIREFEN.GISXDE.Utils  

''' <summary>
''' Registers the class for COM with the three identifiers declared below; the Guid value is the
''' same string as ClassId, so the two must change together.
''' </summary>
<Guid("6bab2e99-7447-4e08-a1e9-5d336887ebf6"), _
ClassInterface(ClassInterfaceType.None), _
ComClass(AHDEMReconditioning.ClassId, AHDEMReconditioning.InterfaceId, AHDEMReconditioning.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDEMReconditioning")> _
Public Class AHDEMReconditioning
    Implements IGPFunction
#Region "COM GUIDs"
    Public Const ClassId As String = "6bab2e99-7447-4e08-a1e9-5d336887ebf6"
    Public Const InterfaceId As String = "114f14f2-fcc6-427c-ba37-988cd28a6ad6"
    Public Const EventsId As String = "4628a739-0140-4833-b6d1-b943611a2580"

#End Region

#Region "class member variables"
    ''' <summary>
    ''' Name of the metadata XML returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DEMReconditioning_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext, which narrows this Long to Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030006
    Private m_gpUtilities As IGPUtilities = New GPUtilities 'Needed for the Local Raster parameters.
    ''' <summary>
    ''' Used only in Execute, to read the OverwriteOutput setting before the permanent grid is
    ''' written.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Parameter definitions cached from ParameterInfo by Validate and reused by Execute. The order
    ''' fixed there (0 raw DEM, 1 streams, 2 buffer cells, 3 smooth drop, 4 sharp drop, 5 output, 6
    ''' raise flag) governs every index used later.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Arc Hydro program manager, taken from the open map or created from the XML config;
    ''' ParameterInfo and Execute both refresh it, and Validate uses whatever they left.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Config node, project name and config file path; they are passed to every ApConfigGPNoAHD
    ''' lookup of the RawDEM, AgreeStream and AgreeDEM tags.
    ''' </summary>
    Private m_configNodeName, m_ahProjName, m_ahdName As String
#End Region

    ''' <summary>
    ''' Must match the string FullName passes to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DEMReconditioning"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "DEM Reconditioning"
        End Get
    End Property
    ''' <summary>
    ''' Builds the function name through AHGPFunctionFactory, using the same "DEMReconditioning"
    ''' string that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFactory.GetFunctionName("DEMReconditioning"), IName)

        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Seven parameters in fixed order: the raw DEM and stream layers, three numeric values, the
    ''' output raster and the optional raise flag. Layer defaults and numeric defaults both come
    ''' from the configuration.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Dim cellNumStr As String
            Dim apLayer As ApFramework9.ApLayer
            Dim pGPLongConstant As IGPDouble
            Dim pGPNumericDomain As IGPNumericDomain
            Dim pparam, pGPParamFlowDirection As IGPParameterEdit
            Dim parameterArray As IArray
            Try
                Dim sFlowDirection As String

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Prefers a program manager tied to the current map. When there is none, a fresh
                ' one loads ArcHydroTools.xml from the application path, and the returned node
                ' name becomes the config node for all later lookups.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If Not m_apProgMgr Is Nothing Then
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                Else
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    'make confignode here
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                End If
                parameterArray = New ESRI.ArcGIS.esriSystem.Array

                ' Defaults for the three numeric parameters come back as strings from the
                ' DEMReconditioning section of the configuration. They are converted with CDbl
                ' below, and a value that cannot be converted throws, which the Catch turns into a
                ' Nothing result.
                cellNumStr = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "StreamBufferNumCells", "")
                Dim zDropSmooth As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "SmoothDropRaise", "")
                Dim zDropSharp As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "DEMReconditioning", "SharpDropRaise", "")
                'in_rawdem_raster
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sFlowDirection, True)
                ' The configured RawDEM layer becomes the required input raster; the two layer
                ' inputs are added first so they sit at indexes 0 and 1.
                pparam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(pparam)

                'in_agreestream_features
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sFlowDirection, True)
                pparam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_agreestream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(pparam)


                'buffer_cell_num
                pGPLongConstant = New GPDouble
                pGPLongConstant.Value = CDbl(cellNumStr)
                ' create a numeric domain
                pGPNumericDomain = New GPNumericDomain
                pGPNumericDomain.LowLimit = 1
                pGPNumericDomain.LowLimitInclusive = True
                'Create the input parameter.
                pparam = New GPParameter
                With pparam
                    .Name = "number_cells_buffer"
                    .DisplayName = "Number of Cells for Stream Buffer"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPLongConstant
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPNumericDomain
                End With
                parameterArray.Add(pparam)

                'zdrop_smooth
                pGPLongConstant = New GPDouble
                pGPLongConstant.Value = CDbl(zDropSmooth)
                pparam = New GPParameter
                With pparam
                    .Name = "zdrop_smooth"
                    .DisplayName = "Smooth Drop in Z Units"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPLongConstant
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPNumericDomain
                End With
                parameterArray.Add(pparam)

                'zdrop_sharp
                pGPLongConstant = New GPDouble
                pGPLongConstant.Value = CDbl(zDropSharp)
                pparam = New GPParameter
                With pparam
                    .Name = "zdrop_sharp"
                    .DisplayName = "Sharp Drop in Z Units"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPLongConstant
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPNumericDomain
                End With
                parameterArray.Add(pparam)

                'out_agreedem_raster
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeDEM", sFlowDirection, True)
                ' Only the output parameter receives sFlowDirection, which GetApLayer may fill. It
                ' lands at index 5, the index Validate and Execute use for the output.
                pGPParamFlowDirection = ApConfigGPNoAHD.GetGPParameterFromApLayer(sFlowDirection, apLayer, "out_agreedem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(pGPParamFlowDirection)

                'raise the z values of the DEM if necessary...
                Dim pDomainRaise As IGPDomain = ApConfigGPNoAHD.ReturnBooleanDomain("NEGATIVE_YES", "NEGATIVE_NO")
                pparam = New GPParameter
                With pparam
                    .Name = "raise_negative"
                    .DisplayName = "Raise Negative Values"
                    .DataType = New GPBooleanType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = pDomainRaise
                End With
                parameterArray.Add(pparam)

                Return parameterArray
            Catch ex As Exception
                Return Nothing
            Finally
                ' Runs on success and on failure alike, forcing a collection and waiting for
                ' finalizers each time the property is read.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Runs the standard internal validation and replaces an invalid raw DEM or stream input with
    ''' the layer configured for it. If anything changed it validates again, and when no error
    ''' remains it derives the output raster's properties from the raw DEM.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' ParameterInfo is built only on the first call; later calls reuse the cached definitions.
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

        ' The validate function gets called as a user edits values on the UI.
        Dim apLayer As ApFramework9.ApLayer
        Dim returnMessage As IGPMessage
        Dim gpValue As IGPValue
        Dim DoSelect As Boolean
        Dim gpParam As IGPParameter
        Dim pvalue As IGPValue
        Dim sFlowDirection As String
        ' Messages come back one per parameter in definition order, so GetMessage(0) and
        ' GetMessage(1) refer to the raw DEM and stream inputs.
        Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        'set the default value if the file was not yet defined for the in_agreestream_features
        'properties need to be updated because it is used in the validation to derive the proper cell sizes.
        returnMessage = messages.GetMessage(0) 'in_rawdem_raster
        ' An error here typically appears while no raster has been chosen yet; the configured
        ' RawDEM layer is then packed in as a default.
        If (returnMessage.IsError()) Then

            gpParam = paramvalues.Element(0)
            pvalue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sFlowDirection, True)
            gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sFlowDirection, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, gpParam)
            DoSelect = True 'if one of the files was not available then find the layer in the map
        End If
        returnMessage = messages.GetMessage(1) 'in_agreestream_features
        If (returnMessage.IsError()) Then
            gpParam = paramvalues.Element(1)
            pvalue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sFlowDirection, True)
            gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sFlowDirection, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

            m_gpUtilities.PackGPValue(gpValue, gpParam)
            DoSelect = True
        End If
        ' A second pass makes the returned messages reflect the defaults just packed in; it is
        ' skipped when both inputs were valid.
        If DoSelect Then
            'revalidate since the value is changed
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        End If

        'if no errors then set the output properties based on the input raster
        If messages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            ' Entered only when the highest severity is below error, so warnings still let the
            ' output be updated.
            Dim outputParamValue As IGPValue
            Dim outputParam As IGPParameter
            Dim inputParamValue As IGPValue
            Dim inputParam As IGPParameter = paramvalues.Element(0)
            inputParamValue = m_gpUtilities.UnpackGPValue(inputParam)
            'update output depends onthe in_rawdem_raster and in_agreestream_features
            If Not inputParamValue.IsEmpty Then
                ' With an empty raw DEM there is nothing to derive from, so the output keeps its
                ' current properties.
                outputParam = paramvalues.Element(5)
                outputParamValue = m_gpUtilities.UnpackGPValue(outputParam)
                ' UpdateOutputProperties receives the environment, the raw DEM value and the
                ' output value. The changed output value is then packed back into parameter 5 so
                ' the dialog shows it.
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, inputParamValue, outputParamValue)
                m_gpUtilities.PackGPValue(outputParamValue, outputParam)
            End If
        End If
        Return messages
    End Function

    ''' <summary>
    ''' Validates and defaults the inputs as Validate does, then resolves them to map layers. It
    ''' builds the reconditioned DEM with Spatial Analyst raster operators, writes one permanent
    ''' grid and adds it to the map. Problems are reported through message with an early return, and
    ''' exceptions are caught below rather than passed to the caller.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' This validation pass neither updates values nor checks the output.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim returnMessage As IGPMessage
            Dim gpValue As IGPValue
            Dim pvalue As IGPValue
            Dim apLayer As ApFramework9.ApLayer
            Dim gpParam As IGPParameter
            Dim errorFound As Boolean
            Dim rawDemGPValue As IGPValue
            Dim streamBufferNum As IGPValue
            Dim smoothZDrop As IGPValue
            Dim sharpZDrop As IGPValue
            Dim agreeDemGPValue As IGPValue
            Dim agreeDemParam As IGPParameter
            Dim raiseNegative As IGPValue
            Dim sFlowDirection As String

            Dim pRasterDataset As IRasterDataset
            Dim raster As IRaster

            Dim rawDemRasterLayer As IRasterLayer
            Dim rawDEMRasterGeodataset, agreeDEMGeodataset, hillGeodataset As IGeoDataset
            Dim rasterConversionOpp As IConversionOp

            Dim streamFeatureClassLayer As IFeatureLayer
            Dim streamWorkspaceGipValue As IGPValue
            Dim streamFeatureClass As IFeatureClass
            Dim numberCells As Double

            ' At this stage errorFound only means that a revalidation is needed; it is reset below
            ' before the real checks.
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                errorFound = True
            End If
            'set the default value if the input was not yet defined
            returnMessage = messages.GetMessage(0) 'in_rawdem_raster
            If (returnMessage.IsError()) Then
                gpParam = paramvalues.Element(0)
                pvalue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sFlowDirection, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sFlowDirection, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                errorFound = True
            End If
            returnMessage = messages.GetMessage(1) 'in_agreestream_features
            If (returnMessage.IsError()) Then
                gpParam = paramvalues.Element(1)
                pvalue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AgreeStream", sFlowDirection, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sFlowDirection, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                errorFound = True
            End If
            If errorFound Then
                'revalidate since the value is changed
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here errorFound means a parameter is still invalid after the defaults were
            ' tried; any of the three checks stops the run before any data is read.
            errorFound = False
            returnMessage = messages.GetMessage(0)
            If (returnMessage.IsError()) Then
                message.AddError(2, "in_rawdem_raster not defined properly.")
                errorFound = True
            End If
            returnMessage = messages.GetMessage(1)
            If (returnMessage.IsError()) Then
                message.AddError(2, "in_agreestream_features not defined properly.")
                errorFound = True
            End If
            ' Index 5 is the output raster parameter.
            returnMessage = messages.GetMessage(5)
            If (returnMessage.IsError()) Then
                message.AddError(2, "out_hydrodem_raster not defined properly.")
                errorFound = True
            End If
            If errorFound Then
                Return
            End If

            ' Values are unpacked by position, and the indexes must follow the order in
            ' ParameterInfo.
            gpParam = paramvalues.Element(0) 'in_rawdem_raster
            rawDemGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(1) 'in_agreestream_features
            streamWorkspaceGipValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(2) 'number_cells_buffer
            streamBufferNum = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(3) 'zdrop_smooth
            smoothZDrop = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(4) 'zdrop_sharp
            sharpZDrop = m_gpUtilities.UnpackGPValue(gpParam)

            agreeDemParam = paramvalues.Element(5) 'out_agreedem_raster
            agreeDemGPValue = m_gpUtilities.UnpackGPValue(agreeDemParam)

            gpParam = paramvalues.Element(6) 'raise_negative
            raiseNegative = m_gpUtilities.UnpackGPValue(gpParam)


            'initialize the ArcHydro Tools and Framework
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Refreshes the program manager and project name the same way ParameterInfo does, so
            ' the layer lookup below works against the current map.
            If Not m_apProgMgr Is Nothing Then
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            Else
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                'make confignode here
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            End If

            ' Keys are the ApLayer tag names and values are the unpacked GP values; the helper
            ' below matches the two up by tag.
            Dim agreeCollectionWSM As New Hashtable 'Stores the input RasterLayers and there variables. We will read these from the Hasmap instead of the Layer.

            'agreedem
            Dim aoDEMRawDemLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers 'Creates an ApLayers Object (not to be mixed up with ArcGis ILayers)
            ' The two inputs are created as existing layers and AgreeDEM as a new raster layer.
            ' Each is registered in both the collection and the hashtable under the same tag.
            Dim alRaw As ApFramework9.ApLayer = aoDEMRawDemLayers.Create("RawDEM", True)
            aoDEMRawDemLayers.Add(alRaw, alRaw.TagName) 'Adds the ApLayer to the ApLayers Collection based on it's TagName
            agreeCollectionWSM.Add(alRaw.TagName, rawDemGPValue)

            'in_agreestream_features
            alRaw = aoDEMRawDemLayers.Create("AgreeStream", True)
            aoDEMRawDemLayers.Add(alRaw, alRaw.TagName) 'Adds the ApLayer to the ApLayers Collection based on it's TagName
            agreeCollectionWSM.Add(alRaw.TagName, streamWorkspaceGipValue)

            alRaw = aoDEMRawDemLayers.Create("AgreeDEM", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apCreateNew)
            aoDEMRawDemLayers.Add(alRaw, alRaw.TagName) 'Adds the ApLayer to the ApLayers Collection based on it's TagName
            agreeCollectionWSM.Add(alRaw.TagName, agreeDemGPValue)

            Dim spatialReference As ISpatialReference
            ' GetApLayersByGPValueCollection resolves every tagged ApLayer against the map or the
            ' given GP values; a non-empty sMessages signals failure and is reported as a single
            ' error.
            Dim sMessages As String

            'using return from gpValueCollection hashtable, the input datasets can be located and values assigned.
            Dim outputApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aoDEMRawDemLayers, agreeCollectionWSM, sMessages, spatialReference)
            'outputApLayers holds objects which have the true names in the map.
            'sMessages must be checked for contents.
            If sMessages <> "" Then
                message.AddError(2, sMessages)
                Return

            End If
            ' The resolved pLayer is used as a raster layer, and its Raster serves as the
            ' geodataset for all the raster math.
            Dim rawDEMLayer As ApFramework9.ApLayer = outputApLayers.GetApLayerByTagName("RawDEM")
            rawDemRasterLayer = rawDEMLayer.pLayer '
            rawDEMRasterGeodataset = rawDemRasterLayer.Raster


            Dim streamMR As ApFramework9.ApLayer = outputApLayers.GetApLayerByTagName("AgreeStream")
            streamFeatureClassLayer = streamMR.pLayer
            streamFeatureClass = streamFeatureClassLayer.FeatureClass
            ' The stream feature class is needed only as the source for the rasterization below.
            hillGeodataset = streamFeatureClass 'This is an input WS, thus the more general IGeoDataset interface can be used

            Dim agreeDEMFullPath As String
            Dim agreeDEMWorkspacePath As String
            Dim agreeDEMLODWSMD As ApFramework9.ApLayer = outputApLayers.GetApLayerByTagName("AgreeDEM")
            Dim pOutputRasterProps As IRasterProps
            pOutputRasterProps = rawDEMRasterGeodataset
            ' Recorded before any offset is added, so the final output type follows the input DEM.
            Dim outputIntRaster As Boolean = pOutputRasterProps.IsInteger

            ' Also returns the workspace folder through agreeDEMWorkspacePath, which
            ' MakePermanentGrid writes into.
            agreeDEMFullPath = ApConfigGPNoAHD.GetApLayerFullPath(agreeDEMLODWSMD, agreeDEMWorkspacePath)

            '*****Setting the default environment parameters based on the raster layer's properties = the mask layer *****

            Dim rasterAnalysisEnv As IRasterAnalysisEnvironment
            ' Called before any raster operator in this method; sMessages is overwritten here.
            rasterAnalysisEnv = ESRI.PRIREFEN.ApHydro.RasterHelper.SetNewDefaultEnvironment(rawDEMRasterGeodataset, sMessages)

            'Hydro Processing
            ' first define the rasterConversionOpp
            rasterConversionOpp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
            Dim rasterFeatureGeodataset As ESRI.ArcGIS.Geodatabase.IDataset
            ' GetTempFileName creates an empty file with a unique name. Its base name is reused
            ' for the stream GRID in the temp folder, and any dataset already at that location is
            ' deleted first so the conversion can write there.
            Dim tempFilePath As String = System.IO.Path.GetTempFileName
            Dim randomName As String = System.IO.Path.GetFileNameWithoutExtension(tempFilePath)
            rasterFeatureGeodataset = m_gpUtilities.OpenDatasetFromLocation(System.IO.Path.GetTempPath & randomName)
            If Not rasterFeatureGeodataset Is Nothing Then
                If rasterFeatureGeodataset.CanDelete Then rasterFeatureGeodataset.Delete()
            End If
            Dim rasterWs As ESRI.ArcGIS.Geodatabase.IWorkspace

            rasterWs = m_apProgMgr.pUtils.OpenRasterWorkspace(IO.Path.GetTempPath)
            ' Rasterizes the stream features into a GRID. In 'raster', stream cells carry values
            ' and all other cells are NoData, which the IsNull tests below rely on.
            pRasterDataset = rasterConversionOpp.ToRasterDataset(hillGeodataset, "GRID", rasterWs, randomName)
            raster = pRasterDataset.CreateDefaultRaster
            rasterFeatureGeodataset = pRasterDataset

            Dim pRasterMakerOp As IRasterMakerOp = New RasterMakerOp

            'Reduce the width of the mask by 1/2 cell along one side since 'EucAllocation' allocates all mask cells to a source 
            '(even if the source is at a border corner)
            Dim meanCellSize As Double = ESRI.PRIREFEN.ApHydro.RasterHelper.GetMeanCellSize(rawDEMRasterGeodataset, sMessages)
            ' Buffer width in map units, shortened by half a cell. Example: 5 cells at a mean cell
            ' size of 10 gives 5 × 10 − 5 = 45. GetAsText returns a string, which VB converts for
            ' the multiplication.
            numberCells = (streamBufferNum.GetAsText * meanCellSize) - (meanCellSize / 2)
            'Create a constant buffer raster
            message.AddMessage("Making buffer constant grid ..")

            message.AddMessage("Making buffer constant grid ..")
            ' Constant rasters let the scalar parameters take part in cell-by-cell raster
            ' operations.
            Dim bufferConstRasterGeodataset As IGeoDataset = pRasterMakerOp.MakeConstant(numberCells, False)


            message.AddMessage("Making smooth constant grid ..")
            Dim smoothConstRasterGeodataset As IGeoDataset = pRasterMakerOp.MakeConstant(smoothZDrop.GetAsText, False)


            message.AddMessage("Making sharp constant grid ..")
            Dim sharpConstRasterGeodataset As IGeoDataset = pRasterMakerOp.MakeConstant(sharpZDrop.GetAsText, False)

            Dim rasterLogicalOps As ILogicalOp = New RasterMathOps
            Dim rasterMathOps As IMathOp = New RasterMathOps
            ' The minimum is taken from the raw DEM before any offset is applied.
            Dim pRasterStats As IRasterStatistics = ESRI.PRIREFEN.ApHydro.RasterHelper.GetRasterStatistics(rawDEMRasterGeodataset, sMessages)

            Dim rawZmin As Double = pRasterStats.Minimum
            Dim flaggedNegatives As Boolean = False
            Dim offsetRasterGeodataset As IGeoDataset
            ' When the DEM reaches zero or below, it is lifted so that even a cell lowered by both
            ' drops stays at 1 or more. Example: a minimum of −3.2 with smooth 10 and sharp 100
            ' gives rawZmin 4.2 and an offset of 114.2; the lowest cell becomes 111, and 1 after
            ' both drops.
            If rawZmin <= 0 Then
                flaggedNegatives = True ' identifies the Raw DEM as heavily flooded or below MSL
                rawZmin = Math.Abs(rawZmin) + 1.0
                offsetRasterGeodataset = rasterMathOps.Plus(smoothConstRasterGeodataset, sharpConstRasterGeodataset)        ' add smooth and sharp as the total buffer creating depression
                offsetRasterGeodataset = rasterMathOps.Plus(offsetRasterGeodataset, pRasterMakerOp.MakeConstant(rawZmin, False))             'add rawZmin to allow subsequent grids to be INT without negatives caused by INT processing


                rawDEMRasterGeodataset = rasterMathOps.Plus(rawDEMRasterGeodataset, offsetRasterGeodataset)           ' force rawDEM above Zero for all cells
            End If

            ' True off the streams, so SetNull keeps rawDEM minus the smooth drop only on stream
            ' cells.
            Dim rasterMathOpsIsNull As IGeoDataset = rasterLogicalOps.IsNull(raster)
            Dim rasterConditionalOp As IConditionalOp = New RasterConditionalOp
            Dim rastersmoothMinusShow = rasterMathOps.Minus(rawDEMRasterGeodataset, smoothConstRasterGeodataset)
            message.AddMessage("Computing smooth drop/raise grid ..")
            Dim tmpGeoDataset As IGeoDataset = rasterConditionalOp.SetNull(rasterMathOpsIsNull, rastersmoothMinusShow)

            'Use the distance operator to create a horizontal distant grid and an allocation grid
            Dim pRasterDistanceOp As IDistanceOp = New RasterDistanceOp
            message.AddMessage("Computing vector distance grid ..")
            ' Distance from every cell to its nearest stream cell; it serves both as the buffer
            ' test and as the weight of the interpolation.
            Dim streamDistanceLimit As IGeoDataset = pRasterDistanceOp.EucDistance(tmpGeoDataset, , )

            ' Truncated to integer before allocation; each cell then receives the dropped
            ' elevation of its nearest stream cell.
            tmpGeoDataset = rasterMathOps.Int(tmpGeoDataset)
            message.AddMessage("Computing vector allocation grid ..")
            Dim streamZAllocation As IGeoDataset = pRasterDistanceOp.EucAllocation(tmpGeoDataset)



            'Create the buffer
            rasterMathOpsIsNull = rasterLogicalOps.GreaterThan(streamDistanceLimit, bufferConstRasterGeodataset)
            message.AddMessage("Computing elevation grid outside of the buffer ..")
            ' GreaterThan marks cells farther from a stream than the buffer width. Con keeps their
            ' DEM value and leaves the buffer and stream cells as NoData, and the result is
            ' truncated to integer.
            Dim bufferConRasterGeodataset As IGeoDataset = rasterConditionalOp.Con(rasterMathOpsIsNull, rawDEMRasterGeodataset)
            bufferConRasterGeodataset = rasterMathOps.Int(bufferConRasterGeodataset)


            'Use the distance operator to create a horizontal distant grid and an allocation grid
            '...it creates a distance grid for cells within the Buffer Mask with a value equals to the distance between Stream and DEM
            '...also, it creates an allocation grid for cells within the Buffer Mask with a value equals to the cell value of the nearest Raw DEM
            message.AddMessage("Computing buffer distance grid ..")
            ' For cells inside the buffer, these give the distance to the buffer edge and the
            ' integer DEM value of the nearest cell outside it.
            Dim bufferDistance As IGeoDataset = pRasterDistanceOp.EucDistance(bufferConRasterGeodataset, , )
            message.AddMessage("Computing buffer allocation grid ..")
            Dim bufferZAllocation As IGeoDataset = pRasterDistanceOp.EucAllocation(bufferConRasterGeodataset)


            'Compute a new DEM
            tmpGeoDataset = rasterMathOps.Minus(bufferZAllocation, streamZAllocation)
            Dim bufferZone = rasterMathOps.Plus(bufferDistance, streamDistanceLimit)

            'Compute the interpolated elevation grid
            Dim bufferInterploatedRasterGeodataset As IGeoDataset = rasterMathOps.Plus(streamZAllocation, rasterMathOps.Times(rasterMathOps.Divide(tmpGeoDataset, bufferZone), streamDistanceLimit))

            'Create the smooth elevation grid
            ' Need to set cells not in buffer zone to NoData
            rasterMathOpsIsNull = rasterLogicalOps.IsNull(rawDEMRasterGeodataset)

            message.AddMessage("Computing smooth elevation grid ..")
            ' Keeps NoData wherever the DEM has NoData and takes the interpolated value everywhere
            ' else.
            Dim smoothConRasterGeodataset As IGeoDataset = rasterConditionalOp.Con(rasterMathOpsIsNull, rawDEMRasterGeodataset, bufferInterploatedRasterGeodataset)

            'Create the sharp drop/raise grids - a cell in the buffer should stay as a buffer and cannot be a depression
            rasterMathOpsIsNull = rasterLogicalOps.IsNull(raster)
            message.AddMessage("Computing sharp drop/raise grid ..")
            ' Stream cells get the smooth surface minus the sharp drop; all other cells are
            ' NoData.
            Dim sharpZRasterGeodataset As IGeoDataset = rasterConditionalOp.SetNull(rasterMathOpsIsNull, rasterMathOps.Minus(smoothConRasterGeodataset, sharpConstRasterGeodataset))


            message.AddMessage("Computing interpolated elevation grid ..")
            ' Off the streams the smooth surface is used and on them the sharp one, so stream
            ' cells end up lowered by both drops.
            agreeDEMGeodataset = rasterConditionalOp.Con(rasterMathOpsIsNull, smoothConRasterGeodataset, sharpZRasterGeodataset)

            ' The same offset is subtracted from both grids, so the raw DEM used below returns to
            ' its original values and the result keeps real elevations.
            If flaggedNegatives Then
                agreeDEMGeodataset = rasterMathOps.Minus(agreeDEMGeodataset, offsetRasterGeodataset)
                rawDEMRasterGeodataset = rasterMathOps.Minus(rawDEMRasterGeodataset, offsetRasterGeodataset)        ' remove 'excess' that was added above to avoid negatives
            End If


            ' NoData in bufferConRasterGeodataset marks the buffer. Those cells take the
            ' reconditioned values, and cells outside the buffer take the raw DEM unchanged.
            rasterMathOpsIsNull = rasterLogicalOps.IsNull(bufferConRasterGeodataset)
            agreeDEMGeodataset = rasterConditionalOp.Con(rasterMathOpsIsNull, agreeDEMGeodataset, rawDEMRasterGeodataset)


            'find min of AgreeDEM
            pRasterStats = ESRI.PRIREFEN.ApHydro.RasterHelper.GetRasterStatistics(agreeDEMGeodataset, sMessages)
            ' The raise below runs only when raise_negative reads exactly "true"; any other text,
            ' including an unset optional value, takes the Else branch.
            Dim AgreeZmin As Double = pRasterStats.Minimum

            ' Check whether to raise or not negative values.
            If raiseNegative.GetAsText = "true" Then
                ' change raster values if AgreeDEM Zmin is less than zero
                If AgreeZmin < 0 Then
                    ' VB's Int rounds toward negative infinity, so the lift is a whole number at
                    ' least 10 above the minimum's magnitude. Example: −3.2 gives Int −4, and −4 −
                    ' 10 = −14, for a lift of 14 and a new minimum of 10.8.
                    AgreeZmin = Math.Abs(Int(AgreeZmin) - 10) 'Since AgreeZmin is less than zero the result is a positive number with some excess.
                    'Compute the agree dem
                    message.AddMessage("Raising agree grid to eliminate negative values ..")
                    Dim agreeAdd = rasterMathOps.Plus(agreeDEMGeodataset, pRasterMakerOp.MakeConstant(AgreeZmin, False))

                    agreeDEMGeodataset = agreeAdd
                    message.AddMessage("The Agree DEM was raised " & AgreeZmin & " vertical units.")
                    message.AddMessage("Remember to use the original DEM for parameter extraction!")
                End If
            Else
                message.AddMessage("The resulting Agree DEM contains negative elevation values.")
            End If


            pRasterStats = ESRI.PRIREFEN.ApHydro.RasterHelper.GetRasterStatistics(agreeDEMGeodataset, sMessages)
            AgreeZmin = pRasterStats.Minimum

            'convert to Int if was int grid

            If outputIntRaster = True Then
                ' Uses the integer flag recorded from the original DEM, so an integer input yields
                ' an integer output.
                agreeDEMGeodataset = rasterMathOps.Int(agreeDEMGeodataset)
                message.AddMessage("The AgreeDEM will be generated as integer")
                message.AddMessage("You may lose some of the smoothening depending upon the buffer/drop ratio!")
            End If

            'Get a permanent raster
            Dim bUserSelectedOverWrite As Boolean = m_geoProcessor.OverwriteOutput
            ' OverwriteOutput from a fresh GeoProcessor decides whether MakePermanentGrid may
            ' replace an existing grid; the grid is named after the AgreeDEM layer. The temporary
            ' stream grid and file are removed before sMessages is checked, so that cleanup runs
            ' even when the save reports an error.
            pRasterDataset = ESRI.PRIREFEN.ApHydro.RasterHelper.MakePermanentGrid(agreeDEMGeodataset, agreeDEMWorkspacePath, agreeDEMLODWSMD.Name, bUserSelectedOverWrite, sMessages)
            If rasterFeatureGeodataset.CanDelete Then rasterFeatureGeodataset.Delete()
            System.IO.File.Delete(tempFilePath)
            If sMessages <> "" Then
                message.AddError(2, sMessages)
                Return
            End If

            'add_output_rasters_to_map
            If (m_gpUtilities.CanAddToMap()) Then

                'set the output value and add the raster to the map.
                agreeDemGPValue = m_gpUtilities.CreateParameterValue(agreeDEMFullPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                ' The output value is rebuilt from the full path as a raster layer, packed into
                ' parameter 5 and added to the map under the AgreeDEM layer name. Without
                ' CanAddToMap the grid is still saved, but the parameter is not updated.
                m_gpUtilities.PackGPValue(agreeDemGPValue, agreeDemParam)
                m_gpUtilities.AddToMap(agreeDemGPValue, agreeDEMLODWSMD.Name, False, Nothing)
                agreeDemParam.Value.SetAsText(agreeDEMFullPath)


            End If
        Catch ex As Exception
            ' Any exception ends the run and is reported as one error carrying the full exception
            ' text, including its stack trace.
            message.AddError(2, ex.ToString)
        Finally

        End Try

    End Sub

End Class
