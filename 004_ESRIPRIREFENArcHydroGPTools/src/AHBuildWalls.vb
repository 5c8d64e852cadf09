Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem.comID

''' <summary>
''' Summary description for BuildWalls. Tagname  "BuildWalls".
''' </summary>
<GuidAttribute("b4fab7e5-6fd0-4250-a613-7665f5567817")> _
<ProgIdAttribute("BuildWalls")> _
Public Class AHBuildWalls
    Implements IGPFunction2

    ''' <summary>
    ''' This must stay equal to the GuidAttribute on the class.
    ''' </summary>
    Public Const ClassId As String = "b4fab7e5-6fd0-4250-a613-7665f5567817"
    Public Const InterfaceId As String = "1694e047-3f46-4df6-b6d7-d694d7711dbf"
    Public Const EventsId As String = "0097a97a-a4ac-4fa7-b2e0-7b6fc4300a97"

    Private m_metaDataFile As String = "BuildWalls_archydro.xml"
    Private m_helpContextID As Long = 60030023
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()

    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    Private m_BreachLineBufferIndex As Integer
    Private m_BreachLineIndex As Integer
    Private m_ExternalWallIndex As Integer
    Private m_InternalWallIndex As Integer
    Private m_InnerWallBufferIndex As Integer
    Private m_InnerWallHeightIndex As Integer
    Private m_WallDEMIndex As Integer
    Private m_DEMIndex As Integer


    ''' <summary>
    ''' -9999 marks a tool not yet initialised from the project file. While m_iInitTool is nonzero,
    ''' ParameterInfo builds bare parameters without reading ArcHydroTools.xml and caches them.
    ''' UpdateParameters sets it to 0 on its first call. After that, every ParameterInfo call
    ''' rebuilds the list from the project file.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    Private m_parametersInit As IArray

#Region "GPFunction Members"
    ''' <summary>
    ''' reuturn the name of the tool
    ''' </summary>
    ''' <value></value>
    ''' <remarks>as shown in toolbox</remarks>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "BuildWalls"
        End Get
    End Property

    ''' <summary>
    ''' the name of tool 
    ''' </summary>
    ''' <value>System.String</value>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Build Walls"
        End Get
    End Property


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim aoGpFuncFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The lookup uses the same string that Name returns, and the two must match for the
            ' factory to resolve this tool.
            Return CType(aoGpFuncFactory.GetFunctionName("BuildWalls"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' test if tool is technically available
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function


    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Define the input parameters of the ArcHydro's Build walls tool
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_iInitTool = 0 Then
                    ' m_gpUtilities is created on this path, or in Validate when that runs before
                    ' ParameterInfo has run once with m_iInitTool at 0.
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    ' The progress manager already attached to the map is preferred, and
                    ' ArcHydroTools.xml is loaded from the application folder only if there is
                    ' none. m_ahProjName is refreshed only when the map supplies the manager.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = _
                            m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In uninitialised mode, the first list built is returned on every later call.
                    If m_parametersInit IsNot Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim paramDEM As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim paramWalledDEM As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim DefaultLayerPath As String

                Dim strTemp As String = ""
                Dim strTemp1 As String = ""
                Dim strTemp2 As String = ""
                If m_iInitTool = 0 Then
                    strTemp = m_apProgMgr.GetFunctionParam(m_configNodeName, ("BuildWalls"), "WallHeight", "", "")
                    strTemp1 = m_apProgMgr.GetFunctionParam(m_configNodeName, ("BuildWalls"), "WallBufferNumCells", "", "")
                    strTemp2 = m_apProgMgr.GetFunctionParam(m_configNodeName, ("BuildWalls"), "BreachLineBufferNumCells", "", "")
                End If
                ' Saved values are used only if they are numeric. Otherwise the wall height falls
                ' back to 500 and both buffers to 0 cells. CLng then rounds a fractional buffer,
                ' so "2.6" becomes 3.
                strTemp = IIf(IsNumeric(strTemp), strTemp, "500").ToString
                strTemp1 = IIf(IsNumeric(strTemp1), strTemp1, "0").ToString
                strTemp2 = IIf(IsNumeric(strTemp2), strTemp2, "0").ToString
                '4 parameters should be equal to the case that m_iIntTool<>0

                ' Get the DEM from the progress work file
                Dim apLayerIn As ApLayer
                If m_iInitTool = 0 Then
                    apLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", _
                                                            DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                                            esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    apLayerIn = New ApLayer
                    apLayerIn.TagName = "DEM"
                    apLayerIn.LayerType = ApLayer.ApLayerType.ApGridLayerType
                End If
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "Input_DEM_Raster", _
                 esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(paramDEM)
                ' Each index field must equal its parameter's position in paramArray, because
                ' Execute and UpdateParameters read values only through these fields. Reordering
                ' the Add calls without updating the fields sends values to the wrong parameters.
                m_DEMIndex = 0
                paramDEM = ApConfigGP.GetGPParameterDouble(CDbl(strTemp), 1, "Inner_Wall_Height__DEM_Z-Unit_", "Inner Wall Height (DEM Z-Unit)", _
                                                 esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                 ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, -999, m_iInitTool <> 0, 0)

                [paramArray].Add(paramDEM)
                m_InnerWallHeightIndex = 1

                paramDEM = ApConfigGP.GetGPParameterLong(CLng(strTemp1), 0, "Inner_Wall_Buffer__Number_of_Cells_", "Inner Wall Buffer (Number of Cells)", _
                                                 esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, True, m_iInitTool)
                [paramArray].Add(paramDEM)
                m_InnerWallBufferIndex = 2
                paramDEM = ApConfigGP.GetGPParameterLong(CLng(strTemp2), 0, "Breach_Line_Buffer__Number_of_Cells_", "Breachline Buffer (Number of Cells)", _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, True, m_iInitTool)

                [paramArray].Add(paramDEM)
                m_BreachLineBufferIndex = 3


                'Get the Walled DEM from the progress work file
                Dim apWalledDemOut As ApLayer
                If m_iInitTool = 0 Then
                    apWalledDemOut = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                        "WalledDEM", DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                        esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    apWalledDemOut = New ApLayer
                    apWalledDemOut.TagName = "WalledDEM"
                    apWalledDemOut.LayerType = ApLayer.ApLayerType.ApGridLayerType
                End If
                'DEM Output
                paramWalledDEM = ApConfigGP.GetGPParameterFromApLayer(DefaultLayerPath, apWalledDemOut, "Output_Walled_DEM_Raster", _
                    esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                        ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(paramWalledDEM)
                m_WallDEMIndex = 4

                'Built from External Wall Polygon

                ' Get the ExtWallPoly from the progress work file
                If m_iInitTool = 0 Then
                    apLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", _
                                                                DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                                                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    apLayerIn = New ApLayer
                    apLayerIn.TagName = "ExtWallPoly"
                    apLayerIn.LayerType = ApLayer.ApLayerType.ApAllFeatureClassType
                End If
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "Input_External_Wall_Polygon_Feature_Class", _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                ' The optional wall and breach-line inputs always start empty, whatever layer the
                ' project file names for them.
                paramDEM.Value = Nothing
                [paramArray].Add(paramDEM)
                m_ExternalWallIndex = 5

                ' Get the IntWallFeature from the progress work file
                If m_iInitTool = 0 Then
                    apLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntWallFeature", _
                                                                DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                                                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    apLayerIn = New ApLayer
                    apLayerIn.TagName = "IntWallFeature"
                    apLayerIn.LayerType = ApLayer.ApLayerType.ApAllFeatureClassType
                End If
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "Input_Internal_Wall_Feature_Class", _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                paramDEM.Value = Nothing
                [paramArray].Add(paramDEM)
                m_InternalWallIndex = 6

                ' Get the BreachLine from the progress work file
                If m_iInitTool = 0 Then
                    apLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BreachLine", _
                                                                DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                                                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    apLayerIn = New ApLayer
                    apLayerIn.TagName = "BreachLine"
                    apLayerIn.LayerType = ApLayer.ApLayerType.ApAllFeatureClassType
                End If
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "Input_Breach_Line_Raster_or_Feature_Class", _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                paramDEM.Value = Nothing
                ' This is assigned before the Add, but 7 is still the right position, because the
                ' breach line is the eighth parameter added.
                m_BreachLineIndex = 7
                [paramArray].Add(paramDEM)
                If Not m_iInitTool = 0 Then
                    m_parametersInit = [paramArray]
                End If

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            Finally
                ' Forcing a collection and waiting for finalizers releases the COM wrappers
                ' dropped while building the parameters before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' UpdateParameters runs before internal validation, so defaults and output
                ' properties are already in place when the values are checked.
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
            Dim message As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, message)
            Return message
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim sError As String = ""
            'Check the spatial analyst license first
            RasterHelper.CheckSpatialAnalystLicense(sError)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            Dim retMessage As IGPMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            Dim bUpdateParam As Boolean
            ' Any validation error forces a second validation, which then sees the DEM default if
            ' one was filled in.
            If retMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bUpdateParam = True
            End If
            'Ensure a correct ArcHydro Progress work (ArcHydroTools.xml) exists
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = _
                    m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim strTemp As String
            'If the DEM GPvalue is in default state then populate it from the progress work file
            If retMessage.GetMessage(0).IsError Then
                Dim paramDEM As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim gpvalueDEMLayerTmp As IGPValue = m_gpUtilities.UnpackGPValue(paramDEM)
                Dim DefaultLayerPath As String
                Dim apDemLayerInput As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", _
                                                                       DefaultLayerPath, True, ApLayer.ApLayerType.ApRasterLayerType, _
                                                                       esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Dim gpvalueDEMLayer As IGPValue = ApConfigGP.GPValueFromApLayer(DefaultLayerPath, apDemLayerInput, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalueDEMLayer, paramDEM)
                bUpdateParam = True
            End If
            If bUpdateParam Then
                retMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Execution stops here if errors remain after the DEM refill.
            If retMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddMessages(retMessage)
                Exit Sub
            End If

            'Get the values of the parameters  
            Dim gpDEM As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_DEMIndex), IGPParameter))
            Dim gpInnerWallHeight As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_InnerWallHeightIndex), IGPParameter))
            Dim gpInnerWallBuffer As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_InnerWallBufferIndex), IGPParameter))
            Dim gpBreachLineBuffer As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_BreachLineBufferIndex), IGPParameter))
            Dim pWalledDemParam As IGPParameter = CType(paramvalues.Element(Me.m_WallDEMIndex), IGPParameter)
            Dim gpWalledDEM As IGPValue = m_gpUtilities.UnpackGPValue(pWalledDemParam)
            Dim gpExtWallFeature As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_ExternalWallIndex), IGPParameter))
            Dim gpIntWallFeature As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_InternalWallIndex), IGPParameter))
            Dim gpBreachLine As IGPValue = m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(Me.m_BreachLineIndex), IGPParameter))

            Dim iDebugLevel As Integer = ApConfig.ProgDebugLevel
            ' Each tag is added once to both apLayerInputs and hsInput. Hashtable.Add throws on a
            ' repeated key, so any new input needs a tag of its own.
            Dim hsInput As New Hashtable
            Dim apLayerInputs As New ApLayers
            'Added input GPValues to hashtable
            Dim pApLayer As ApLayer
            pApLayer = apLayerInputs.Create("DEM", True)
            apLayerInputs.Add(pApLayer, pApLayer.TagName)
            hsInput.Add(pApLayer.TagName, gpDEM)

            pApLayer = apLayerInputs.Create("ExtWallPoly", True)
            apLayerInputs.Add(pApLayer, pApLayer.TagName)
            hsInput.Add(pApLayer.TagName, gpExtWallFeature)

            pApLayer = apLayerInputs.Create("IntWallFeature", True)
            apLayerInputs.Add(pApLayer, pApLayer.TagName)
            hsInput.Add(pApLayer.TagName, gpIntWallFeature)

            pApLayer = apLayerInputs.Create("BreachLine", True)
            apLayerInputs.Add(pApLayer, pApLayer.TagName)
            hsInput.Add(pApLayer.TagName, gpBreachLine)

            ' WalledDEM is the only entry created as an output, as a new grid layer.
            pApLayer = apLayerInputs.Create("WalledDEM", False, ApLayer.ApLayerType.ApGridLayerType, ApLayer.ApLayerCreation.ApShapefileorraster)
            apLayerInputs.Add(pApLayer, pApLayer.TagName)
            hsInput.Add(pApLayer.TagName, gpWalledDEM)

            'Convert GPValue collection to an ApLayer collection
            'initialize a GPValue collection for output from function
            Dim apLayerOutputs As ApLayers = ApConfigGP.GetApLayersByGPValueCollection( _
                m_apProgMgr, m_configNodeName, m_ahProjName, apLayerInputs, hsInput, sError, Nothing, "", False)
            Dim apLayerWalledDEMOut As ApLayer = apLayerOutputs.GetApLayerByTagName("WalledDEM")
            ' Any error from resolving the layers ends the run before BuildWalls is called.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            ' The buffer counts are passed as doubles parsed from the parameter text, even though
            ' their parameters are long integers.
            ArcHydroOp.BuildWalls(apLayerOutputs, CDbl(gpInnerWallHeight.GetAsText), CDbl(gpInnerWallBuffer.GetAsText), CDbl(gpBreachLineBuffer.GetAsText), trackcancel, message, sError)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            'added parameters to progress file
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight", gpInnerWallHeight.GetAsText, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells", gpInnerWallBuffer.GetAsText, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells", gpBreachLineBuffer.GetAsText, "")
            'Add output to map
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    ' An empty output value skips adding to the map. Otherwise the parameter is
                    ' repacked as a raster-layer value built from the dataset's full path, so the
                    ' map layer and the parameter both point at the written raster.
                    If Not gpWalledDEM.IsEmpty Then
                        pApLayer = apLayerOutputs.GetApLayerByTagName("WalledDEM")
                        gpWalledDEM = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        m_gpUtilities.PackGPValue(gpWalledDEM, pWalledDemParam)
                        m_gpUtilities.AddToMap(gpWalledDEM, pApLayer.Name, False, Nothing)
                        ApConfigGP.ApplySymbology(m_apProgMgr, apLayerWalledDEMOut)
                        pWalledDemParam.Value.SetAsText(pApLayer.FullDataPathFC)
                    End If
                End If
            End If      'can add to map

        Catch ex As Exception
            message.AddError(2, ex.ToString)
        End Try

    End Sub
#End Region
#Region "GPFunction2 members"
    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Nothing
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Nothing
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            'set the environments values to null, this should change with Arc9.3
            'at 9.3 the output will be set only if the environments are set for all layers
            'then this code is not necessary 
            If Not m_iInitTool = 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not (m_parameters Is Nothing) Then
                    Dim i As Integer
                    For i = 0 To m_parameters.Count - 1
                        Dim paramTmpVar As IGPParameter3 = CType(paramvalues.Element(i), IGPParameter3)
                        Dim gpvalueTmp As IGPValue = m_gpUtilities.UnpackGPValue(paramTmpVar)
                        ' Defaults are copied only into the leading run of empty values, and the
                        ' first nonempty value ends the loop. For example, if the DEM is empty and
                        ' the wall height reads 500, only the DEM receives a default.
                        If Not gpvalueTmp.GetAsText() = "" Then
                            Exit For
                        End If
                        Dim paramTmp As IGPParameter = CType(m_parameters.Element(i), IGPParameter)
                        Dim gpTmpValue As IGPValue = m_gpUtilities.UnpackGPValue(paramTmp)
                        gpvalueTmp.SetAsText(gpTmpValue.GetAsText())
                        m_gpUtilities.PackGPValue(gpvalueTmp, paramTmpVar)
                    Next i
                End If

            End If
            ' From here on m_parameters holds the caller's current values, so Validate and Execute
            ' check against them rather than against the freshly built list.
            m_parameters = paramvalues

            Dim paramDEM As IGPParameter = CType(paramvalues.Element(Me.m_DEMIndex), IGPParameter)
            Dim gpDEMValue As IGPValue = m_gpUtilities.UnpackGPValue(paramDEM)
            ' The output raster's properties are derived from the DEM, so they are left alone
            ' until a DEM is set.
            If Not gpDEMValue.IsEmpty Then

                Dim LakeTmpParam As IGPParameter = CType(paramvalues.Element(Me.m_WallDEMIndex), IGPParameter)
                Dim gpWalledDEM As IGPValue = m_gpUtilities.UnpackGPValue(LakeTmpParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpDEMValue, gpWalledDEM)
                m_gpUtilities.PackGPValue(gpWalledDEM, LakeTmpParam)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Nothing
    End Function
#End Region
End Class
