' Exposes, as an ArcGIS geoprocessing tool, a conversion that turns a 3D polyline layer into a
' raster aligned with an input raster. ParameterInfo builds three parameters (input raster, 3D
' line features, output raster) and records their positions in the index fields. UpdateParameters
' and Validate fill empty values from configured defaults. Execute reads the values at those same
' indices, resolves them to layers through ApConfigGP, calls ApConfigGPT.Convert3DLine2Raster, and
' writes the output path back into the output parameter. m_iInitTool decides whether ParameterInfo
' queries the configuration or reuses a cached array, and the "1"-suffixed members forward to the
' plain ones.
#Region "Imports"
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.DalroNo

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoDatabaseUI
#End Region
''' <summary>
''' GP Function Wrapper for Function Convert3DLineToRaster
''' </summary>
<ComClass("e18ea8f5-116b-42e1-89a8-eaabd7c0825f", "0bfa6676-f269-4d80-bd0d-d99516fc9a21", "7c6ffaea-1be6-497d-8266-f4126203fe33")> _
Partial Public Class Ap3DLineToRaster
    Implements IGPFunction2

#Region "Class Constants"
    ''' <summary>
    ''' Metadata file name handed to the geoprocessing framework through MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "Convert3DLineToRaster_archydro.xml"
#End Region

#Region "Class member variables"
    ''' <summary>
    ''' Stored as Int64 but narrowed with CInt in HelpContext, so any value assigned here must fit
    ''' in an Integer.
    ''' </summary>
    Private m_helpContextID, m_lineID As Int64
#End Region

#Region " Class Constructor "
    ''' <summary>
    ''' Only the help context is set here; every other field gets its value from its initializer or
    ''' later from ParameterInfo and UpdateParameters.
    ''' </summary>
    Public Sub New()
        'get the helpcontext ID
        m_helpContextID = 60050001 'geohms
    End Sub
#End Region 'Constructor

#Region "Class member variables - IGPFunction2"
    'Declare lib variables
    Private m_geoProcessor As IGeoProcessor2 = New GeoProcessorClass()
#End Region 'Class member variables - IGPFunction2

    ''' <summary>
    ''' Positions of the three parameters in the parameter array. ParameterInfo adds them in this
    ''' order and reassigns the same numbers, and Execute reads paramvalues by them, so reordering
    ''' parameters means changing both places.
    ''' </summary>
    Private m_HydroDEMIndex As Integer = 0
    Private m_Line3DZMIndex As Integer = 1
    Private m_RasterWLIndex As Integer = 2
#Region "IGPFunction2 Implementations"

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied for this tool.
            Return Nothing
        End Get

    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Convert 3D Line to Raster"
        End Get

    End Property
    ''' <summary>
    ''' Validates the inputs, checks the Spatial Analyst license, resolves the three parameters to
    ''' layers, rasterizes the 3D lines, and then either computes statistics or adds the result to
    ''' the map and styles it. Every failure inside the Try becomes an error of severity 2 rather
    ''' than an exception.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' Runs outside the Try, so an exception here reaches the caller. It validates against
        ' m_parameters, which UpdateParameters or Validate must already have set.
        Dim toolValiadteMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
        Dim strMess As String
        Try
            'a.	Check out the Spatial Analyst extension license
            RasterHelper.CheckSpatialAnalystLicense(strMess)
            ' strMess starts as Nothing, and in VB Nothing compares equal to "", so an untouched
            ' message lets execution continue.
            If strMess <> "" Then
                message.AddError(2, strMess)
                Return
            End If

            Dim gpSeverity As Integer = toolValiadteMsg.MaxSeverity
            Dim hasAhMap As Boolean = True

            Dim apLayerT As ApLayer
            Dim gpParamT, gpParam0, gpParam1, gpParam2 As IGPParameter
            Dim gpValueT, gpValue0, gpValue1, gpValue2 As IGPValue
            Dim apLayersT As ApLayers

            'add hydrodem first
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' When the map has no program manager yet, a new one loads the XML config from the
            ' application path and returns the config node name. Otherwise the project name is
            ' read from the map element, and on the new-instance path m_ahProjName keeps whatever
            ' value it already had.
            If m_apProgMgr Is Nothing Then
                ' create a new instance
                m_apProgMgr = New ApProgworkMgr
                'Get Config file
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ''''''''''''''' Initialize ApLayers

            Dim hydrodemName As String
            Dim line3dName As String
            Dim lineRasterDir As String

            ' Values are unpacked by the stored indices. The output parameter object is kept in
            ' gpParamT because its value is overwritten with the output path at the end.
            gpParam0 = paramvalues.Element(m_HydroDEMIndex)
            gpValue0 = m_gpUtilities.UnpackGPValue(gpParam0)
            gpParam1 = paramvalues.Element(m_Line3DZMIndex)
            gpValue1 = m_gpUtilities.UnpackGPValue(gpParam1)
            gpParamT = paramvalues.Element(m_RasterWLIndex)
            gpValue2 = m_gpUtilities.UnpackGPValue(gpParamT)

            ' Maps each layer tag name to the GP value the user supplied. ApConfigGP uses this map
            ' to bind the declared layers to real data.
            Dim layerPropertyDic As New Hashtable
            apLayersT = New ApLayers
            apLayerT = apLayersT.Create("Raster", True, ApLayer.ApLayerType.atRaster)
            apLayersT.Add(apLayerT, apLayerT.TagName)
            layerPropertyDic.Add(apLayerT.TagName, gpValue0)
            ' The line input must carry both Z and M values and have the FROMZ and TOZ double
            ' fields. The same Z/M flags are declared in ParameterInfo.
            apLayerT = apLayersT.Create("Line3D", True, ApLayer.ApLayerType.atPolyline, ApLayer.ApLayerCreation.acIsInputFromUser, Nothing, esriGeometryType.esriGeometryPolyline)
            apLayerT.HasZ = ApLayer.ApHas.ahYes
            apLayerT.HasM = ApLayer.ApHas.ahYes
            apLayerT.CanCreate = ApLayer.ApLayerCreation.acIsInputFromUser
            With apLayerT.Fields
                Dim apFieldT As ApField
                apFieldT = .Create("FROMZ", ApField.ApFieldMustExist.aeFldIsRequired, esriFieldType.esriFieldTypeDouble)
                .Add(apFieldT, apFieldT.TagName)
                apFieldT = .Create("TOZ", ApField.ApFieldMustExist.aeFldIsRequired, esriFieldType.esriFieldTypeDouble)
                .Add(apFieldT, apFieldT.TagName)
            End With
            apLayersT.Add(apLayerT, apLayerT.TagName)
            layerPropertyDic.Add(apLayerT.TagName, gpValue1)
            ' The output raster is declared as produced by this function rather than supplied by
            ' the user.
            apLayerT = apLayersT.Create("LineRaster", False, ApLayer.ApLayerType.atRaster, ApLayer.ApLayerCreation.acIsOutputFromFunction)
            apLayersT.Add(apLayerT, apLayerT.TagName)
            layerPropertyDic.Add(apLayerT.TagName, gpValue2)

            ' The resolved collection replaces the declared one. Any message from the resolution
            ' aborts before layers are read.
            apLayersT = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayersT, layerPropertyDic, strMess, Nothing, "", False)
            If strMess <> "" Then
                message.AddError(2, strMess)
                Return
            End If

            If strMess <> "" Then
                message.AddError(2, strMess)
                Return
            End If

            ' pLayer is assigned to IRasterLayer and IFeatureLayer by implicit conversion. A layer
            ' of another type raises an exception, which the outer Catch reports as an error.
            apLayerT = apLayersT.GetApLayerByTagName("Raster")
            Dim _dem As IRasterLayer = apLayerT.pLayer

            apLayerT = apLayersT.GetApLayerByTagName("Line3D")
            Dim _line3D As IFeatureLayer = apLayerT.pLayer

            Dim lineRaster As ApLayer = apLayersT.GetApLayerByTagName("LineRaster")

            ' The converter receives a fixed 512 by 512 column and row count.
            Dim nCol, nRow As Integer
            nCol = 512
            nRow = 512

            ''''''''''''''''''''''''''''''''''''''''

            Dim _lineRaster As IRaster = _
                     ApConfigGPT.Convert3DLine2Raster(_line3D, _dem, _
                                                      lineRaster.FullDataPath, lineRaster.Name, False, nCol, nRow, strMess)

            ' Logged before the error check, so this message appears even when the conversion
            ' reported a problem.
            message.AddMessage("Raster Processing Completed.")
            If strMess <> "" Then
                message.AddError(2, strMess)
                Return
            End If
            ' A Nothing result with no error message ends with a warning, and the output parameter
            ' is left unchanged.
            If _lineRaster Is Nothing Then
                message.AddWarning("Ouput line raster is nothing.")
                Return
            End If
            ' Runs a full collection and waits for pending finalizers before the output raster is
            ' used again.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()


            ' When the result cannot be added to the map, band statistics are computed only if the
            ' first band has none.
            If Not m_gpUtilities.CanAddToMap Then
                message.AddMessage("Computing statistics...")
                Dim rasterBand As IRasterBand = CType(_lineRaster, IRasterBandCollection).Item(0)
                If rasterBand IsNot Nothing Then
                    If rasterBand.Statistics Is Nothing Then
                        rasterBand.ComputeStatsAndHist()
                        Dim stats As IRasterStatistics = rasterBand.Statistics
                    End If
                End If
            End If


            ' The output parameter always receives the output path here, whether or not the map
            ' branch below runs.
            gpParamT.Value.SetAsText(lineRaster.FullDataPathFC)
            ' Map handling needs both the utilities' permission to add to the map and a program
            ' manager attached to the map.
            If m_gpUtilities.CanAddToMap AndAlso ApConfigGP.ApProgMgrInMap IsNot Nothing Then

                ' Builds a raster-layer output value from the output path and packs it into the
                ' output parameter so the map sees a layer, not just text.
                gpValue1 = m_gpUtilities.CreateParameterValue(lineRaster.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValue1, gpParamT)

                ' Honours the geoprocessor setting that controls whether outputs are added to the
                ' map.
                If m_geoProcessor.AddOutputsToMap = True Then
                    m_gpUtilities.AddToMap(gpValue1, lineRaster.Name, False, Nothing)

                    message.AddMessage("Computing raster statistics...")
                    ' Statistics are calculated by a separate geoprocessor. A failure is only
                    ' reported as a message, so the tool still succeeds.
                    Try
                        Dim SrcRaster As IRasterDataset = m_gpUtilities.OpenRasterDatasetFromString(lineRaster.FullDataPathFC)
                        Dim arrayT As New VarArrayClass
                        Dim gp As New GeoProcessorClass
                        arrayT.Add(SrcRaster)
                        gp.Execute("CalculateStatistics_management", arrayT, Nothing)
                    Catch expT As Exception
                        message.AddMessage("Calculate Statistics Error " + expT.Message)
                    End Try
                    ''''''''''''''''''''''''''''''''''''''''''''''' 
                    Try

                        Dim lyrFile As String = ApConfig.AppPath & "\lyrfiles\depth.lyr"
                        Dim rlcolor2 As IRasterLayer
                        Dim rlcolor As IRasterLayer
                        Dim exp2 As Exception

                        ' A missing or unreadable layer file yields Nothing, which skips the
                        ' styling below.
                        Try
                            rlcolor2 = m_gpUtilities.OpenRasterLayerFromString(lyrFile)
                        Catch exp2
                            rlcolor2 = Nothing
                        End Try
                        Dim iLayer, iLayerAnlys2, iLayerAnlys4 As Integer
                        ' Finds the layer just added to the map by its dataset name so its
                        ' renderer can be replaced.
                        rlcolor = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName( _
                                                                                ApConfigWork.apProgMgr.pMap, _
                                                                                lineRaster.Name, "")
                        ' Styling happens only when both the template layer and the added layer
                        ' were found.
                        If (rlcolor IsNot Nothing And rlcolor2 IsNot Nothing) Then
                            ' Only a stretch color ramp template is copied. For any other renderer
                            ' type the map contents are still refreshed.
                            If (TypeOf (rlcolor2.Renderer) Is IRasterStretchColorRampRenderer) Then
                                Dim rlStColorRamp2 As IRasterStretchColorRampRenderer = rlcolor2.Renderer
                                Dim strRstColorRampRenderer As New RasterStretchColorRampRenderer
                                Dim rlRenderer As IRasterRenderer = strRstColorRampRenderer
                                Dim rlRstretch As IRasterStretch = rlRenderer

                                ' A new stretch renderer is bound to the output raster, takes the
                                ' template's color ramp, and stretches by 2 standard deviations.
                                ' It is updated again after those settings change, and only then
                                ' assigned to the map layer.
                                rlRenderer.Raster = _lineRaster
                                rlRenderer.Update()
                                strRstColorRampRenderer.BandIndex = 0
                                strRstColorRampRenderer.ColorRamp = rlStColorRamp2.ColorRamp
                                With rlRstretch
                                    .StretchType = ESRI.ArcGIS.Carto.esriRasterStretchTypesEnum.esriRasterStretch_StandardDeviations
                                    .StandardDeviationsParam = 2.0#
                                End With

                                rlRenderer.Update()
                                rlcolor.Renderer = rlRenderer
                            End If

                            ' Refreshes the table of contents and redraws the active view so the
                            ' new renderer shows.
                            ApConfigWork.apProgMgr.pMxDoc.UpdateContents()
                            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
                        End If

                    Catch expT As Exception
                        message.AddMessage("Stretch renderer error " + expT.Message)
                    End Try
                End If
            End If

        Catch ex As Exception
            ' ex.ToString includes the stack trace in the tool's error output.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the function name through the tool's function factory using the same string
    ''' returned by Name. On failure it shows a message box and returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFunFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As IName = Nothing
            Try
                pName = pFunFactory.GetFunctionName("Convert3DLineToRaster")
            Catch ex As Exception
                pName = Nothing
                MsgBox("Convert3DLineToRaster FullName: " + ex.ToString)
            End Try
            Return pName
        End Get

    End Property
    ' A function that retrieves the renderer associated with this geoprocessing function
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        ' No custom renderer is provided for any parameter.
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' CInt throws if m_helpContextID exceeds the Integer range.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' Compiled help file that the help context ID refers to.
            Return "arc_hydro_toolbox.chm"
        End Get

    End Property
    ' Determines if this toolbox is licensed
    Public Function IsLicensed() As Boolean
        ' Always reports licensed. The Spatial Analyst check happens only inside Execute.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get

            Return m_metaDataFile

        End Get
    End Property
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get

            ' Must match the name passed to GetFunctionName in FullName.
            Return "Convert3DLineToRaster"


        End Get
    End Property
    ''' <summary>
    ''' Starts at -9999 and is set to 0 by the first UpdateParameters call. At 0, ParameterInfo
    ''' queries the configuration and never caches. At any other value it returns m_parametersInit
    ''' if set, otherwise it builds plain fallback parameters and caches them.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Builds the three tool parameters in index order: input raster, 3D line features and output
    ''' raster. Each comes from a configured ApLayer when available, otherwise from a minimal
    ''' ApLayer created here.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Const iElementSkeleton = 0

            Dim parameterArray As IArray = New ArrayClass
            Dim gpParamT As IGPParameterEdit3 = New GPParameter
            Dim gpParamT2 As IGPParameterEdit3 = New GPParameter
            Dim apLayerT As ApLayer
            Dim gpParameter As IGPParameter
            Dim strDefaultPath, str As String

            Try
                ' Config mode makes sure m_gpUtilities exists and locates or loads the program
                ' manager, using the same logic as Execute.
                If m_iInitTool = iElementSkeleton Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        ' create a new instance
                        m_apProgMgr = New ApProgworkMgr
                        'Get Config file
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit IsNot Nothing Then
                    ' Outside config mode a previously cached array is returned unchanged.
                    Return m_parametersInit
                End If

                'Add Hydro DEM
                apLayerT = Nothing
                If m_iInitTool = iElementSkeleton Then
                    apLayerT = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Raster", strDefaultPath, True, ApLayer.ApLayerType.atRaster, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ahIgnore, ApLayer.ApHas.ahIgnore, Nothing)
                End If
                ' Used when configuration is not consulted or the lookup returned nothing, so
                ' every parameter always gets an ApLayer.
                If apLayerT Is Nothing Then
                    apLayerT = New ApLayer
                    apLayerT.Name = "Raster"
                    apLayerT.LayerType = ApLayer.ApLayerType.atRaster
                    apLayerT.ShapeType = esriGeometryType.esriGeometryAny
                End If
                ' A description that merely repeats the tag name is replaced with a readable
                ' label.
                If apLayerT.TagName = apLayerT.Desc Then
                    apLayerT.Desc = "Raster"
                End If
                ' The parameter name passed here is the name the parameter is known by in the
                ' geoprocessing framework.
                gpParamT = ApConfigGP.GetGPParameterFromApLayer("", apLayerT, "in_raster_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(gpParamT)
                m_HydroDEMIndex = 0
                'Add 3D Line
                apLayerT = Nothing
                If m_iInitTool = iElementSkeleton Then
                    apLayerT = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", strDefaultPath, True, ApLayer.ApLayerType.atPolyline, esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.ahYes, ApLayer.ApHas.ahYes, Nothing)
                End If
                If apLayerT Is Nothing Then
                    apLayerT = New ApLayer
                    apLayerT.Name = "Line3D"
                    apLayerT.LayerType = ApLayer.ApLayerType.atPolyline
                    apLayerT.ShapeType = esriGeometryType.esriGeometryPolyline
                End If
                If apLayerT.TagName = apLayerT.Desc Then
                    apLayerT.Desc = "3D Line"
                End If
                ' Z, M and user-input creation are forced even on a configured layer, matching
                ' what Execute declares for Line3D.
                apLayerT.HasZ = ApLayer.ApHas.ahYes
                apLayerT.HasM = ApLayer.ApHas.ahYes
                apLayerT.CanCreate = ApLayer.ApLayerCreation.acIsInputFromUser
                gpParamT = ApConfigGP.GetGPParameterFromApLayer("", apLayerT, "in_line3d_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(gpParamT)
                m_Line3DZMIndex = 1


                'add output line raster
                str = ""
                apLayerT = Nothing
                If m_iInitTool = iElementSkeleton Then
                    ' str is reset to "" before this lookup and then passed as the first argument
                    ' when the output parameter is built.
                    apLayerT = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LineRaster", str, True, ApLayer.ApLayerType.atRaster, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ahIgnore, ApLayer.ApHas.ahIgnore, Nothing)
                End If
                If apLayerT Is Nothing Then
                    apLayerT = New ApLayer
                    apLayerT.Name = "LineRaster"
                    apLayerT.LayerType = ApLayer.ApLayerType.atRaster
                    apLayerT.ShapeType = esriGeometryType.esriGeometryAny
                End If
                If apLayerT.TagName = apLayerT.Desc Then
                    apLayerT.Desc = "Line Raster"
                End If
                gpParamT2 = ApConfigGP.GetGPParameterFromApLayer(str, apLayerT, "out_lineraster_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(gpParamT2)
                m_RasterWLIndex = 2
                ' Only fallback parameter sets are cached. A config-mode call rebuilds the array
                ' each time.
                If m_iInitTool <> iElementSkeleton Then m_parametersInit = parameterArray
            Catch ex As Exception
                ' Exceptions are logged and whatever parameters were added so far are still
                ' returned.
                ApConfigBasic.write2Log(",- " + ex.ToString, False)
            Finally
                ' A collection runs even when the property returns early from the cache.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return parameterArray
        End Get
    End Property
    ' Does the pre-execution validation
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                             As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Builds the parameters if needed, optionally fills defaults, and returns the framework's
        ' internal validation. If an exception occurs, it shows a message box and the function
        ' returns Nothing.
        Dim validateMsgs As IGPMessages = Nothing
        Try
            ' Initialize the output Parameters and exits if not validating
            Dim gpUtils As IGPUtilities = New GPUtilitiesClass
            ' Lazily fills m_parameters on first validation. UpdateParameters may then replace it
            ' with paramvalues.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' Update the parameter values
            If updateValues Then UpdateParameters(paramvalues, envMgr)


            ' Passes updateValues through and returns the resulting messages to the caller.
            validateMsgs = gpUtils.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Return validateMsgs

        Catch ex As Exception
            MsgBox("Convert3DLineToRaster Validate: " + ex.ToString)
        End Try
    End Function

#End Region 'IGPFunction2 Implementations

#Region "IApGPFunction implementations"
    ''' <summary>
    ''' These plain forwarding properties are not bound to the interface. The unsuffixed members
    ''' carry the Implements clauses instead.
    ''' </summary>
    ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                   Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' This is the interface's Execute entry point, and it delegates to the Execute sub above.
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return GetRenderer(pParam)
    End Function

    ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray

        Get
            ' Unlike ParameterInfo, this forwarder returns Nothing rather than the parameter
            ' array.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Bound to the interface, but adds no messages of its own.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                         Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    End Sub


    ''' <summary>
    ''' On the first call only, switches to config mode, rebuilds the parameters, and copies default
    ''' text into leading empty values. On every call it then keeps paramvalues as m_parameters.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                                 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            If m_iInitTool <> 0 Then
                Dim gpParam As IGPParameter
                Dim gpValue As IGPValue
                Dim i As Integer
                ' Set to 0 before calling ParameterInfo so that call queries the configuration
                ' instead of using the cache.
                m_iInitTool = 0

                m_parameters = Me.ParameterInfo
                If m_parameters IsNot Nothing Then
                    For i = 0 To m_parameters.Count - 1
                        Dim gpParamT As IGPParameter3 = paramvalues.Element(i)
                        gpValue = m_gpUtilities.UnpackGPValue(gpParamT)
                        ' Filling stops at the first value that already has text. For example,
                        ' with parameter 0 empty and parameter 1 set, only parameter 0 receives a
                        ' default and parameter 2 stays as it is.
                        If gpValue.GetAsText() = "" Then
                            gpParam = m_parameters.Element(i)
                            Dim gpValueT As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                            gpValue.SetAsText(gpValueT.GetAsText())
                            m_gpUtilities.PackGPValue(gpValue, gpParamT)
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Execute later validates against this array, so the user's current values become the
            ' reference set.
            m_parameters = paramvalues

        Catch ex As Exception
            ' Errors are logged instead of raised, so validation continues with whatever state was
            ' reached.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                                   As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' This is the interface's Validate entry point, and it delegates to Validate above.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region 'IApGPFunction implementations

End Class 'Ap3DLineToRaster
