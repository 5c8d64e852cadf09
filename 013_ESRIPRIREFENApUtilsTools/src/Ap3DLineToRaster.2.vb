' Hands a Z- and M-enabled polyline layer and a reference raster to an Arc Hydro conversion
' routine and exposes the result as a geoprocessing tool with three parameters. ParameterInfo
' builds the input raster, 3D line and output raster parameters and records their positions in the
' index fields. UpdateParameters and Validate keep m_parameters current, and Execute validates
' against that copy before it runs. Execute resolves the parameter values into project layers,
' runs the conversion, then either computes band statistics or adds the raster to the map with
' statistics and a stretched color ramp. The m_iInitTool flag separates a first parameter build
' that ignores the project from later builds that read it.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Registers the class for COM with fixed class, interface and event identifiers; changing them
''' breaks existing registrations of the tool.
''' </summary>
<ComClass("e18ea8f5-116b-42e1-89a8-eaabd7c0825f", "0bfa6676-f269-4d80-bd0d-d99516fc9a21", "7c6ffaea-1be6-497d-8266-f4126203fe33")> _
Public Class Ap3DLineToRaster
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "Convert3DLineToRaster_archydro.xml"
    Private m_helpContextID As Long = 60050001

    ''' <summary>
    ''' Execute uses this geoprocessor only to read the AddOutputsToMap setting.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor2
    Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Which of these get set depends on the branch taken. A newly created manager fills m_ahdName
    ''' and m_configNodeName. A manager found in the map fills only m_ahProjName, so the other two
    ''' keep their earlier values.
    ''' </summary>
    Private m_ahdName, m_configNodeName, m_ahProjName As String

    ''' <summary>
    ''' The positions of the three parameters in the value array. ParameterInfo reassigns them in
    ''' the order it adds parameters, and Execute reads values by them.
    ''' </summary>
    Private m_HydroDEMIndex As Integer = 0
    Private m_Line3DZMIndex As Integer = 1
    Private m_RasterWLIndex As Integer = 2
    ''' <summary>
    ''' Any nonzero value means the project has not been consulted yet. The first UpdateParameters
    ''' call sets it to 0, and ParameterInfo then builds parameters from the project configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Convert 3D Line to Raster"
        End Get
    End Property
    ''' <summary>
    ''' Reports every failure through message rather than throwing. Before the outer Try, only
    ''' InternalValidate runs; everything after it is inside the Try.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Dim replace As Boolean
        'fist check the license
        Dim errMsg As String
        ' Validates against m_parameters, so Validate or UpdateParameters must already have filled
        ' it.
        Dim resultMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
        Try
            'check spatial analyst license 
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            If (resultMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                replace = True
            End If

            '
            'Get the arhydro project and program manager in the current mxd
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                'create a new progman and load the project if it has one
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' pGPParam is reused for all three unpacks. It ends up holding the output parameter,
            ' which the path assignment further down depends on.
            Dim pGPParam As IGPParameter
            Dim pGPVal As IGPValue
            Dim pDirGVal As IGPValue

            pGPParam = paramvalues.Element(m_HydroDEMIndex)
            pGPVal = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(m_Line3DZMIndex)
            pDirGVal = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim outDirGVal As IGPValue
            pGPParam = paramvalues.Element(m_RasterWLIndex)
            outDirGVal = m_gpUtilities.UnpackGPValue(pGPParam)

            '
            ' Create the ApLayers object from the output gp values
            '
            Dim apLyrs As ApLayers
            Dim apLyr As ApLayer

            ' Keyed by the same tag names as apLyrs, so the resolver can pair each layer
            ' specification with the value the user supplied.
            Dim GPValues As New Hashtable
            apLyrs = New ApLayers
            apLyr = apLyrs.Create("Raster", True, ApLayer.ApLayerType.EnumRasterLayer)
            apLyrs.Add(apLyr, apLyr.TagName)
            GPValues.Add(apLyr.TagName, pGPVal)

            ' The line input must be a polyline layer with Z and M values, is never created, and
            ' must carry the double fields FROMZ and TOZ.
            apLyr = apLyrs.Create("Line3D", True, ApLayer.ApLayerType.EnumFeatureLayer, ApLayer.ApLayerCreation.EnumNeverCreate, Nothing, esriGeometryType.esriGeometryPolyline)
            apLyr.HasZ = ApLayer.ApHas.EnumHasTrue
            apLyr.HasM = ApLayer.ApHas.EnumHasTrue
            apLyr.CanCreate = ApLayer.ApLayerCreation.EnumNeverCreate
            Dim apFlds As ApFields = apLyr.Fields
            Dim apFld As ApField
            apFld = apFlds.Create("FROMZ", ApField.ApFieldMustExist.EnumNeedTrue, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("TOZ", ApField.ApFieldMustExist.EnumNeedTrue, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)

            apLyrs.Add(apLyr, apLyr.TagName)
            GPValues.Add(apLyr.TagName, pDirGVal)

            ' The output raster specification is always created, unlike the two inputs.
            apLyr = apLyrs.Create("LineRaster", False, ApLayer.ApLayerType.EnumRasterLayer, ApLayer.ApLayerCreation.EnumAlwaysCreate)
            apLyrs.Add(apLyr, apLyr.TagName)
            GPValues.Add(apLyr.TagName, outDirGVal)


            Dim orgApLayers As ApLayers
            ' Resolves the three specifications against the project and the supplied values into
            ' concrete layers. Problems come back through errMsg instead of an exception.
            orgApLayers = ApConfigGP.GetApLayersByGPValueCollection( _
               m_apProgMgr, m_configNodeName, m_ahProjName, _
               apLyrs, _
               GPValues, errMsg, Nothing, "", False)

            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            Dim inDir As IRasterLayer
            Dim inFDR As IFeatureLayer
            Dim outDirRaster As ApLayer
            Dim outDir As IRaster

            ' These lookups depend on the tag names used when the specifications were created. If
            ' pLayer is not of the declared interface, the late-bound cast throws and the outer
            ' Catch reports it.
            inDir = orgApLayers.GetApLayerByTagName("Raster").pLayer
            inFDR = orgApLayers.GetApLayerByTagName("Line3D").pLayer
            outDirRaster = orgApLayers.GetApLayerByTagName("LineRaster")

            Dim pixelX, pixelY As Integer
            pixelX = 512
            pixelY = 512
            ' Output location and name are passed separately from the resolved output layer. Any
            ' error text comes back in errMsg, and the result is the written raster or Nothing.
            outDir = ApConfigGPT.Convert3DLine2Raster(inFDR, inDir, outDirRaster.FullDataPath, outDirRaster.Name, False, pixelX, pixelY, errMsg)
            message.AddMessage("Raster Processing Completed.")

            If (errMsg <> "") Then
                message.AddError(2, errMsg)
                Exit Sub
            End If


            If (outDir Is Nothing) Then
                message.AddWarning("Ouput line raster is nothing.")
                Exit Sub
            End If

            ' Forces a collection and runs pending finalizers so that released runtime wrappers
            ' let go of their COM objects before the raster is read or reopened below.
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' When outputs cannot go to the map, statistics are computed directly on the first
            ' band, and only if the band has none yet.
            If (m_gpUtilities.CanAddToMap = False) Then
                Dim pStatistics As IRasterStatistics


                'Create statistics if necessary
                message.AddMessage("Computing statistics...")
                Dim pRasterProps As IRasterProps
                Dim pRasterBandCol As IRasterBandCollection
                Dim pRasterBand As IRasterBand
                ' Both assignments are COM interface casts on the same raster object, allowed here
                ' by Option Strict Off.
                pRasterProps = outDir
                pRasterBandCol = pRasterProps
                pRasterBand = pRasterBandCol.Item(0)
                If Not pRasterBand Is Nothing Then
                    pStatistics = pRasterBand.Statistics
                    If (pStatistics Is Nothing) Then
                        pRasterBand.ComputeStatsAndHist()
                        pStatistics = pRasterBand.Statistics
                    End If
                End If
            End If

            ' pGPParam still refers to the output parameter element from the unpack steps above.
            ' Reordering those steps would write the path into an input parameter.
            pGPParam.Value.SetAsText(outDirRaster.FullDataPathFC)

            'add to the map
            If m_gpUtilities.CanAddToMap Then
                If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
                    ' Rebuilds the output value as a raster layer type so that packing it back and
                    ' adding it to the map yields a layer rather than a bare path.
                    outDirGVal = m_gpUtilities.CreateParameterValue(outDirRaster.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outDirGVal, pGPParam)
                    If m_geoProcessor.AddOutputsToMap Then
                        m_gpUtilities.AddToMap(outDirGVal, outDirRaster.Name, False, Nothing)


                        'calculate statitics for raster process
                        message.AddMessage("Computing raster statistics...")
                        ' Statistics run through a separate geoprocessor call on the reopened
                        ' dataset. A failure here is only reported as a message and does not stop
                        ' the renderer step.
                        Try
                            Dim pOutputRaster As IRasterDataset
                            pOutputRaster = m_gpUtilities.OpenRasterDatasetFromString(outDirRaster.FullDataPathFC)
                            Dim messages As IGeoProcessorResult
                            Dim vars As IVariantArray = New VarArray
                            Dim gp As IGeoProcessor = New GeoProcessor
                            vars.Add(pOutputRaster)
                            messages = gp.Execute("CalculateStatistics_management", vars, Nothing)
                        Catch ex As Exception
                            message.AddMessage("Calculate Statistics Error " & ex.Message)
                        End Try


                        Try
                            'apply the renderer
                            Dim depthLyr As IRasterLayer
                            Dim depthStream As IRasterLayer
                            ' The color ramp is taken from a template layer file under the
                            ' application path.
                            Dim depthLyrFN As String = ApConfig.AppPath() & "\lyrfiles\depth.lyr"
                            ' A missing or unreadable template leaves depthLyr as Nothing, which
                            ' skips the renderer step below.
                            Try
                                depthLyr = m_gpUtilities.OpenRasterLayerFromString(depthLyrFN)
                            Catch ex1 As Exception
                                depthLyr = Nothing
                            End Try

                            ' Finds the layer just added by its dataset name, using the shared
                            ' work manager's map rather than m_apProgMgr.
                            depthStream = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(ApConfigWork.apProgMgr.pMap, outDirRaster.Name, "")

                            If Not depthStream Is Nothing And Not depthLyr Is Nothing Then
                                ' Only a stretch color ramp template is copied. With any other
                                ' template the new layer keeps its renderer, but the table of
                                ' contents is still refreshed.
                                If TypeOf depthLyr.Renderer Is ESRI.ArcGIS.Carto.IRasterStretchColorRampRenderer Then
                                    Dim pSrcStretchRenderer = CType(depthLyr.Renderer, IRasterStretchColorRampRenderer)
                                    ' The new renderer is bound to the output raster and updated
                                    ' so that it reads the data before the band, ramp and stretch
                                    ' are set. The second Update applies those settings.
                                    Dim pStreamRender As IRasterStretchColorRampRenderer = New RasterStretchColorRampRenderer
                                    Dim pRasterRenderer As IRasterRenderer = pStreamRender
                                    Dim pStretch As IRasterStretch = pRasterRenderer
                                    pRasterRenderer.Raster = outDir
                                    pRasterRenderer.Update()
                                    pStreamRender.BandIndex = 0
                                    pStreamRender.ColorRamp = pSrcStretchRenderer.ColorRamp
                                    pStretch = pRasterRenderer
                                    ' A standard-deviation stretch with a parameter of 2 spans the
                                    ' mean plus or minus two standard deviations. For a mean of 10
                                    ' and a deviation of 3, the ramp runs from 4 to 16, and values
                                    ' outside that range take the end colors.
                                    pStretch.StretchType = esriRasterStretchTypesEnum.esriRasterStretch_StandardDeviations
                                    pStretch.StandardDeviationsParam = 2
                                    pRasterRenderer.Update()
                                    depthStream.Renderer = pRasterRenderer
                                End If

                                ApConfigWork.apProgMgr.pMxDoc.UpdateContents()
                                ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
                            End If
                        Catch ex As Exception
                            message.AddMessage("Stretch renderer error " & ex.Message)
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any unhandled error is reported as the full exception text, stack included.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the tool's function factory for the name matching Name. On failure it shows a message
    ''' box and returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim Factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As ESRI.ArcGIS.esriSystem.IName = Nothing
            'get the full name of the toolbox function
            Try
                pName = Factory.GetFunctionName("Convert3DLineToRaster")
            Catch ex As Exception
                pName = Nothing
                MsgBox("Convert3DLineToRaster FullName: " & ex.ToString)
            End Try

            Return pName
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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
    ''' Always reports licensed; the Spatial Analyst check happens only when Execute runs.
    ''' </summary>
    Public Function IsLicensed() As Boolean
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "Convert3DLineToRaster"
        End Get
    End Property
    ''' <summary>
    ''' Builds the three parameters in a fixed order and records each one's index. Before
    ''' initialization it builds default specifications once and caches them in m_parametersInit.
    ''' After initialization it reloads the project manager and rebuilds from the project
    ''' configuration on every call.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim paraArray As IArray = New ESRI.ArcGIS.esriSystem.Array
            Dim outParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim outParam2 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

            Try
                Dim apLyr As ApLayer
                Dim oldTagName As String
                If (m_iInitTool = 0) Then
                    'find the ApUtils Layers property in the current ArcGIS document
                    If (m_gpUtilities Is Nothing) Then m_gpUtilities = New GPUtilities

                    '
                    'Get the arhydro project and program manager in the current mxd
                    '
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If (m_apProgMgr Is Nothing) Then
                        'create a new progman and load the project if it has one
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                Else
                    ' In the uninitialized state a cached array is returned at once, so later
                    ' calls skip the build entirely.
                    If (m_parametersInit IsNot Nothing) Then Return m_parametersInit
                End If

                'input raster
                apLyr = Nothing
                ' The project is queried only after initialization. Otherwise apLyr stays Nothing
                ' and a default specification is built below.
                If (m_iInitTool = 0) Then _
                    apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                          "Raster", oldTagName _
                                          , True _
                                          , Prirefen.ApFramework.ApLayer.ApLayerType.EnumRasterLayer _
                                          , esriGeometryType.esriGeometryPoint _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasDontCare _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasDontCare _
                                          , Nothing)
                If (apLyr Is Nothing) Then
                    apLyr = New ApLayer
                    apLyr.Name = "Raster"
                    apLyr.LayerType = Prirefen.ApFramework.ApLayer.ApLayerType.EnumRasterLayer
                    apLyr.ShapeType = esriGeometryType.esriGeometryAny
                End If
                ' When a layer has no custom description, meaning it equals the tag name, a
                ' readable label replaces it.
                If (apLyr.TagName = apLyr.Desc) Then apLyr.Desc = "Raster"
                outParam = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_raster_raster" _
                                        , esriGPParameterDirection.esriGPParameterDirectionInput _
                                        , esriGPParameterType.esriGPParameterTypeRequired _
                                        , m_iInitTool)

                paraArray.Add(outParam)
                m_HydroDEMIndex = 0

                'input line features with z and m value
                apLyr = Nothing
                If (m_iInitTool = 0) Then _
                    apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                          "Line3D", oldTagName _
                                          , True _
                                          , Prirefen.ApFramework.ApLayer.ApLayerType.EnumFeatureLayer _
                                          , esriGeometryType.esriGeometryPolyline _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasTrue _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasTrue _
                                          , Nothing)
                If (apLyr Is Nothing) Then
                    apLyr = New ApLayer
                    apLyr.Name = "Line3D"
                    apLyr.LayerType = Prirefen.ApFramework.ApLayer.ApLayerType.EnumFeatureLayer
                    apLyr.ShapeType = esriGeometryType.esriGeometryPolyline
                End If
                If (apLyr.TagName = apLyr.Desc) Then apLyr.Desc = "3D Line"

                ' Z, M and never-create are forced on both the project layer and the default, so
                ' the line parameter always demands Z- and M-enabled polylines.
                apLyr.HasZ = ApLayer.ApHas.EnumHasTrue
                apLyr.HasM = ApLayer.ApHas.EnumHasTrue
                apLyr.CanCreate = ApLayer.ApLayerCreation.EnumNeverCreate

                outParam = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_line3d_features" _
                                           , esriGPParameterDirection.esriGPParameterDirectionInput _
                                           , esriGPParameterType.esriGPParameterTypeRequired _
                                           , m_iInitTool)

                paraArray.Add(outParam)
                m_Line3DZMIndex = 1

                'outputs ---------------------------------------------------
                oldTagName = ""
                'create the output
                apLyr = Nothing
                If (m_iInitTool = 0) Then _
                    apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                          "LineRaster", oldTagName _
                                          , True _
                                          , Prirefen.ApFramework.ApLayer.ApLayerType.EnumRasterLayer _
                                          , esriGeometryType.esriGeometryPoint _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasDontCare _
                                          , Prirefen.ApFramework.ApLayer.ApHas.EnumHasDontCare _
                                          , Nothing)
                If (apLyr Is Nothing) Then
                    apLyr = New ApLayer
                    apLyr.Name = "LineRaster"
                    apLyr.LayerType = Prirefen.ApFramework.ApLayer.ApLayerType.EnumRasterLayer
                    apLyr.ShapeType = esriGeometryType.esriGeometryAny
                End If
                If (apLyr.TagName = apLyr.Desc) Then apLyr.Desc = "Line Raster"

                outParam2 = ApConfigGP.GetGPParameterFromApLayer(oldTagName, apLyr, "out_lineraster_raster" _
                                            , esriGPParameterDirection.esriGPParameterDirectionOutput _
                                            , esriGPParameterType.esriGPParameterTypeRequired _
                                            , m_iInitTool)

                paraArray.Add(outParam2)
                m_RasterWLIndex = 2

                ' Only the uninitialized build is cached; initialized builds stay fresh.
                If (m_iInitTool <> 0) Then m_parametersInit = paraArray

            Catch ex As Exception
                ' Errors are logged and the partly filled array is still returned, so callers can
                ' receive fewer than three parameters.
                ApConfigBasic.write2Log(",- " & ex.ToString, False)
            Finally
                ' Forces a collection and runs pending finalizers after each build, whether or not
                ' it failed.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            Return paraArray
        End Get
    End Property
    ''' <summary>
    ''' Fills m_parameters from ParameterInfo on first use, lets UpdateParameters run when values
    ''' may be updated, then validates internally. An exception produces a message box and a single
    ''' error message in place of the validation result.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Validate = Nothing
        Try

            Dim pGPUtil As IGPUtilities = New GPUtilities


            'check if m_parameters is defined
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If (updateValues) Then UpdateParameters(paramvalues, envMgr)
            Validate = pGPUtil.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            MsgBox("Convert3DLineToRaster Validate: " & ex.ToString)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Members here that carry an Implements clause bind the interface methods to the public
    ''' methods above. Members without one are not bound to the interface; the interface properties
    ''' are implemented directly above.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

    End Sub

    ''' <summary>
    ''' On the first call it switches to the initialized state, rebuilds the parameters from the
    ''' project, and seeds empty incoming values with the project defaults. Every call then stores
    ''' the incoming values as m_parameters.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pGPValue, iGPValue As IGPValue
            If m_iInitTool <> 0 Then
                m_iInitTool = 0 'now initialization
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim iParamCnt As Integer = m_parameters.Count
                    Dim pGPParam As IGPParameter3
                    Dim pInitGPParam As IGPParameter
                    Dim iLoop As Integer
                    ' Seeding stops at the first value that already has text. For example, if
                    ' value 0 is empty and value 1 is filled, only value 0 gets a default and
                    ' value 2 is left untouched.
                    For iLoop = 0 To iParamCnt - 1
                        pGPParam = paramvalues.Element(iLoop)
                        iGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                        If iGPValue.GetAsText <> "" Then Exit For
                        pInitGPParam = m_parameters.Element(iLoop)
                        pGPValue = m_gpUtilities.UnpackGPValue(pInitGPParam)
                        iGPValue.SetAsText(pGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(iGPValue, pGPParam)
                    Next
                End If
            End If
            ' Later calls to Validate and Execute see the user's current values rather than the
            ' defaults.
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
