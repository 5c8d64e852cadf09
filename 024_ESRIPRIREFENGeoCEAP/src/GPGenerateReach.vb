' Defines a geoprocessing tool that builds at most one reach line per subwatershed polygon and
' writes it to an output reach feature class. ArcGIS reads ParameterInfo to get five parameters:
' subwatershed polygons, drainage lines, flow direction raster, flow accumulation raster and
' output reaches. It stores each parameter's position in index fields that Validate,
' UpdateParameters and Execute read later. Execute resolves the project configuration, maps each
' parameter value to a tagged layer description and passes the resolved layers to GenerateReachWk.
' GenerateReachWk empties the output table, then derives a line for each subwatershed from its
' intersecting drainage lines. Failures come back to Execute through the exMessage ByRef string,
' not the return value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoanalyst

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

''' <summary>
''' Geoprocessing function object. ParameterInfo must run before Validate or Execute, because it
''' creates m_gpUtilities and sets the five index fields those methods depend on.
''' </summary>
Public Class GPGenerateReach
    Implements IGPFunction2

    ''' <summary>
    ''' Created lazily in ParameterInfo and reused by Validate, UpdateParameters and Execute to pack
    ''' and unpack parameter values.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array used for internal validation. It is first filled from
    ''' ParameterInfo, and UpdateParameters then overwrites it with the live values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "GenerateReach_archydro.xml"
    Private m_helpContextID As Long = 60090003

    ''' <summary>
    ''' Configuration state: the config file path, the map-derived project name and the node name
    ''' returned by LoadXml. ParameterInfo fills these, and Execute refills them. m_ahProjName is
    ''' only set when a map document is found.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo, fixed at 0 through 4. They
    ''' stay 0 until that property has run.
    ''' </summary>
    Private m_subwatershedIndex As Integer
    Private m_drainageLineIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_geoceapReachIndex As Integer
    Private m_flowAccIndex As Integer

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "GenerateReach"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Generate Reach"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the tool's name object through the factory, using the same "GenerateReach" key that
    ''' the Name property returns.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP

            Return CType(factory.GetFunctionName("GenerateReach"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            ' Any exception is logged, and the getter then falls through without a Return, so
            ' callers receive Nothing instead of a parameter array.
            Try
                ' Created only here, so Validate and Execute rely on this property having been
                ' read first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                Dim pParameters As IArray

                ''''''''''''I created these parameters by hand for lack of a tool to help'''''''''''
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                'If can't find active ArcMap doc, then assume AHTB and load the xml...
                If m_apProgMgr Is Nothing Then
                    ' Fallback when no configuration is found in an open map: load the tool's XML
                    ' from the application path. In this case m_ahProjName is left as it was.
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map present, the project name is taken from the map element so later
                    ' layer lookups can be scoped to it.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                pParameters = New ESRI.ArcGIS.esriSystem.Array

                Dim pParam As IGPParameterEdit3 = New GPParameterClass
                Dim pDepParam As IGPParameterEdit3 = New GPParameterClass
                Dim pApLayer As ApLayer
                Dim outName As String

                'Get Layers and set to output layer name
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", outName, True, ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                ' Each input layer is looked up by its configuration tag and turned into a
                ' required input parameter. Adding them in this order is what makes the index
                ' fields below correct.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pParam)
                ' Must match this parameter's position in pParameters. If parameters are
                ' reordered, these constants must change with them.
                m_subwatershedIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", outName, True, ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pParam)
                m_drainageLineIndex = 1

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", outName, True, ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flowdirection_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pParam)
                m_flowDirIndex = 2

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", outName, True, ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flowaccumulation_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pParam)
                m_flowAccIndex = 3

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Reach", outName, True, ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                ' Only the output parameter receives outName, the default layer name that
                ' GetApLayer returned for the "Reach" tag.
                pDepParam = ApConfigGP.GetGPParameterFromApLayer(outName, pApLayer, "out_reach_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameters.Add(pDepParam)
                m_geoceapReachIndex = 4

                Return pParameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces collection and finalizer execution so COM objects created while building
                ' the parameters are released before the tool continues.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Checks parameter values for the dialog or tool call. When updateValues is set, the output
    ''' schema is refreshed before internal validation runs, so validation sees the updated output.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' Builds the parameter definitions on first use. This also creates m_gpUtilities,
            ' which the next lines need.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo

            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMessages)

            Return validateMessages
        Catch ex As Exception
            ' On any failure, logs it and returns a fresh message set containing a single error
            ' with code 2 that carries the exception message.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Describes the output reach schema as a "Reach" layer that needs HYDROID and DRAINID, added
    ''' if missing. It then applies that schema to the output parameter once the output has a value.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored parameter array with the live values, so later internal
            ' validation works on these values.
            m_parameters = paramvalues
            Dim pApLayers As New ApLayers
            Dim curApLayer As ApLayer

            curApLayer = pApLayers.Create("Reach", False)
            Dim curApFields As ApFields = curApLayer.Fields
            Dim curApField As ApField
            curApField = curApFields.Create("HYDROID", ApField.ApFieldMustExist.AddIfNotExist)
            curApFields.Add(curApField, curApField.TagName)
            curApField = curApFields.Create("DRAINID", ApField.ApFieldMustExist.AddIfNotExist)
            curApFields.Add(curApField, curApField.TagName)
            pApLayers.Add(curApLayer, curApLayer.TagName)

            ' Reads the output parameter by its stored index. If the output is still empty,
            ' nothing is changed.
            Dim pOutputParam As IGPParameter = CType(paramvalues.Element(m_geoceapReachIndex), IGPParameter)
            Dim pGpValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutputParam)
            If Not pGpValue.IsEmpty Then
                Dim apOutputLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                                     m_ahProjName, curApLayer.TagName, "", True, _
                                                                     ApLayer.ApLayerType.ApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, _
                                                                     ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                ' Pushes the required fields onto the output parameter's schema, using the
                ' configured output layer as a reference.
                ApConfigGP.UpdateGPParameterWithFields(pOutputParam, curApLayer, apOutputLayer)

                Dim pInputLayer As IGPParameter = CType(paramvalues.Element(m_drainageLineIndex), IGPParameter)
                Dim inValue As IGPValue = m_gpUtilities.UnpackGPValue(pInputLayer)
                ' Only when the drainage line input is also set are output properties derived from
                ' it through the environment manager. The value is then packed back into the
                ' output parameter.
                If Not inValue.IsEmpty Then
                    inValue = m_gpUtilities.UnpackGPValue(pInputLayer)
                    pGpValue = m_gpUtilities.UnpackGPValue(pOutputParam)
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, pGpValue)
                    m_gpUtilities.PackGPValue(pGpValue, pOutputParam)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Inspects the message set after validation. It reads the error state, and any failure is only
    ''' logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim hasError As Boolean = CType(Messages, IGPMessage).IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the tool. It resolves configuration, builds a tag-to-value map for all five parameters,
    ''' resolves them into layers and calls GenerateReachWk. Every failure is reported as an error
    ''' with code 2.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            ' Configuration is resolved again here with the same map-or-XML fallback as
            ' ParameterInfo, so m_apProgMgr and the name fields reflect the current environment at
            ' run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'If can't find active ArcMap doc, then assume AHTB and load the xml...
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            ' Keys are the layer tag names and values are the unpacked GP values. Hashtable.Add
            ' throws on a duplicate key, so each tag may appear only once.
            Dim nameObjDic As Hashtable = New Hashtable

            Dim allApLayers As ApLayers = New ApLayers
            Dim pGPValue As IGPValue
            Dim curApLayer As ApLayer
            Dim pStrLyrName_GpVal As String

            Dim pGPParam As IGPParameter = CType(paramvalues.Element(m_subwatershedIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            ' The subwatershed layer must already have a HYDROID field, because GenerateReachWk
            ' copies it into each reach's DRAINID.
            curApLayer = allApLayers.Create("Subwatershed", True)
            Dim curApFields As ApFields = curApLayer.Fields
            Dim curApField As ApField
            curApField = curApFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            curApFields.Add(curApField, curApField.TagName)
            allApLayers.Add(curApLayer, curApLayer.TagName)
            nameObjDic.Add(curApLayer.TagName, pGPValue)

            pGPParam = CType(paramvalues.Element(m_drainageLineIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            ' The drainage line and both grid layers carry no field requirements; only their
            ' geometry or raster content is used.
            curApLayer = allApLayers.Create("DrainageLine", True)
            allApLayers.Add(curApLayer, curApLayer.TagName)
            nameObjDic.Add(curApLayer.TagName, pGPValue)

            pGPParam = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            curApLayer = allApLayers.Create("FlowDirGrid", True)
            allApLayers.Add(curApLayer, curApLayer.TagName)
            nameObjDic.Add(curApLayer.TagName, pGPValue)

            pGPParam = CType(paramvalues.Element(m_flowAccIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            curApLayer = allApLayers.Create("FlowAccGrid", True)
            allApLayers.Add(curApLayer, curApLayer.TagName)
            nameObjDic.Add(curApLayer.TagName, pGPValue)

            pGPParam = CType(paramvalues.Element(m_geoceapReachIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            ' The output layer description matches the one in UpdateParameters, so the HYDROID and
            ' DRAINID fields are added if they are absent.
            curApLayer = allApLayers.Create("Reach", False)
            curApFields = curApLayer.Fields
            curApField = curApFields.Create("HYDROID", ApField.ApFieldMustExist.AddIfNotExist)
            curApFields.Add(curApField, curApField.TagName)
            curApField = curApFields.Create("DRAINID", ApField.ApFieldMustExist.AddIfNotExist)
            curApFields.Add(curApField, curApField.TagName)
            allApLayers.Add(curApLayer, curApLayer.TagName)
            nameObjDic.Add(curApLayer.TagName, pGPValue)

            ' Resolves every tagged description against its GP value. Any lookup problem comes
            ' back as text in pStrLyrName_GpVal instead of as an exception.
            Dim foundApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                                                 m_ahProjName, allApLayers, nameObjDic, pStrLyrName_GpVal, _
                                                                                 Nothing, "", False)

            ' A non-empty message from layer resolution stops the run before any data is touched.
            If pStrLyrName_GpVal <> "" Then
                message.AddError(2, pStrLyrName_GpVal)
                Exit Sub
            End If

            ' The function's return string is not used here. Only text left in pStrLyrName_GpVal,
            ' through the ByRef exMessage, is reported as an error.
            GenerateReachWk(m_apProgMgr, foundApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, pStrLyrName_GpVal)
            If pStrLyrName_GpVal <> "" Then
                message.AddError(2, pStrLyrName_GpVal)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack trace, goes both to the log and to the
            ' tool's messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#Region "IGPFUNCTION2"
    ''' <summary>
    ''' Members with a "1" suffix carry no Implements clause and only delegate to the interface
    ''' members above, returning the same results.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            Return FullName
        End Get
    End Property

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

    Public Function IsLicensed1() As Boolean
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

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

    ''' <summary>
    ''' Replaces every feature in the reach class with one line per subwatershed. A subwatershed
    ''' crossed by one drainage line copies that line. With several lines, seed points are picked
    ''' and a path is traced over the flow direction grid, and the longest path is clipped to the
    ''' polygon. Subwatersheds with no drainage line produce nothing. Returns a success string, or
    ''' the error text, which it also places in exMessage.
    ''' </summary>
    Public Function GenerateReachWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, _
                                    ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                    ByRef messages As IGPMessages, ByRef exMessage As String) As String

        ' A separate utilities instance that opens and closes the edit sessions around the
        ' inserts.
        Dim gpUtils As IGPUtilities2 = New GPUtilitiesClass
        Dim pFtrCur As IFeatureCursor = Nothing
        Dim pClpFeatCur As IFeatureCursor = Nothing
        Dim pReaFeatCur As IFeatureCursor = Nothing
        Dim pReaFeatBuf As IFeatureBuffer = Nothing
        Dim pReaFeatCurIns As IFeatureCursor = Nothing
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment = Nothing

        Try
            Dim pSubLayer As ApLayer = apLayers.GetApLayerByTagName("Subwatershed")
            Dim pSubFC As IFeatureClass = CType(pSubLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed against the actual table before any index property is
            ' read in the loop.
            pSubLayer.Fields.UpdateFieldsIndex(CType(pSubFC, ITable))

            Dim pFeat As IFeature
            Dim pClpFeat As IFeature

            Dim pSubHydroIdFld As ApField = pSubLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim pLineLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            Dim pLineFC As IFeatureClass = CType(pLineLayer.pLayer, IFeatureLayer).FeatureClass
            pLineLayer.Fields.UpdateFieldsIndex(CType(pLineFC, ITable))

            ' The flow direction raster drives the analysis environment and the cost path trace.
            ' The flow accumulation layer is only identified at single points.
            Dim pFlowdirGrid As IGeoDataset = CType(CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster, IGeoDataset)

            Dim ptFlowAccGridLayer As IRasterLayer = CType(apLayers.GetApLayerByTagName("FlowAccGrid").pLayer, IRasterLayer)
            Dim ptFlowAccGrid As IGeoDataset = CType(ptFlowAccGridLayer.Raster, IGeoDataset)
            Dim ptIdentify As IIdentify = CType(ptFlowAccGridLayer, IIdentify)
            Dim idArray As IArray

            ' The mean cell size sets the buffer radius around line start points and the inset
            ' along entering lines. For example, with 30-unit cells the buffer is 30 and the inset
            ' is 3.
            Dim cellSize As Double = RasterHelper.GetMeanCellSize(CType(ptFlowAccGrid, IRaster), exMessage)

            Dim pRelOpPoly As IRelationalOperator
            Dim pRelOpPolyLine As IRelationalOperator
            Dim pMiniLine As ICurve
            Dim pLyrBufferPoly As IGeometry
            Dim pDownStrMultiPt As IPointCollection
            Dim pUpStrMultiPt As IPointCollection
            Dim pDownStrLineEndMultiPt As IPointCollection
            Dim pPolyline As IGeometryCollection
            Dim pLongLine As ICurve
            Dim pCurve As ICurve
            Dim pClpMergePolyline As IGeometry

            ' Sets the raster analysis defaults from the flow direction grid. Finally resets them
            ' whether the run succeeds or fails.
            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(pFlowdirGrid, exMessage, Nothing)

            Dim pDisOp As IDistanceOp = New RasterDistanceOp

            Dim pReaLayer As ApLayer = apLayers.GetApLayerByTagName("Reach")
            Dim pReaFC As IFeatureClass = CType(pReaLayer.pLayer, IFeatureLayer).FeatureClass
            pReaLayer.Fields.UpdateFieldsIndex(CType(pReaFC, ITable))

            Dim pReaHydroIdFld As ApField = pReaLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim pReaDrainIdFld As ApField = pReaLayer.Fields.GetApFieldByTagName("DRAINID")

            Dim pDataset As IDataset = CType(pReaFC, IDataset)
            Dim pUIDGen As New ApUIDGen
            ' The unique ID tables must exist in the reach workspace before GetUniqueIDs is called
            ' in the loop.
            apProgMgr.CreateUniqueIdTables(pDataset.Workspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME", "")

            If pUIDGen Is Nothing Then
                pUIDGen = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen", ""), ApUIDGen)
            End If

            If pUIDGen Is Nothing Then
                exMessage = "ApUniqueIDMgr not found..."
                messages.AddWarning(exMessage)
                Return exMessage
            End If

            ' The table is cleared before the edit session and insert cursor are opened.
            Dim pClearReaTbl As ITable = CType(pReaFC, ITable)
            Try
                ' Every run replaces all existing reaches. A failure here stops the run, so new
                ' reaches are not added to those already in the table.
                pClearReaTbl.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                exMessage = ex.ToString
                Return exMessage
            End Try

            ' Inserts go through a buffered insert cursor inside an edit session. The buffer is
            ' reused for every feature, and only the fields set below change each time.
            gpUtils.SetupEditSession(CType(pReaFC, IClass))
            pReaFeatBuf = pReaFC.CreateFeatureBuffer
            pReaFeatCurIns = pReaFC.Insert(True)

            ' The total subwatershed count sets the progress range, so the bar advances one step
            ' per polygon, including polygons with no drainage line.
            Dim pPolyCount As Long = pSubFC.FeatureCount(Nothing)

            Dim pStepPro As IStepProgressor = Nothing
            If trackcancel IsNot Nothing Then pStepPro = CType(trackcancel, IStepProgressor)

            If pStepPro IsNot Nothing Then
                pStepPro.MinRange = 0
                pStepPro.MaxRange = CType(pPolyCount, Integer)
                pStepPro.StepValue = 1
                pStepPro.Message = "Creating GeoCEAP Reaches for subwatersheds..."
                pStepPro.Position = 0
                pStepPro.Show()
            End If

            messages.AddMessage("Creating GeoCEAP Reaches for subwatersheds...")

            pFtrCur = pSubFC.Search(Nothing, False)
            pFeat = pFtrCur.NextFeature
            Dim pCreatCount As Long = 0

            'for each subwatershed
            Do While Not pFeat Is Nothing
                ' On cancel, the edit session is closed with True, as on the exception path,
                ' whereas normal completion passes False. Inserts already flushed in an earlier
                ' batch were committed by that batch's session close.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        gpUtils.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                Dim pMaxTip As Double = 0
                Dim pSpatialFilterLineCount As Long

                'get the overlapping drainagelines, in ideal cases, just 1 line segment overlaps the polygon
                If pClpFeatCur IsNot Nothing Then
                    Marshal.ReleaseComObject(pClpFeatCur)
                    pClpFeatCur = Nothing
                End If
                ' Finds every drainage line that intersects this subwatershed. The previous
                ' polygon's cursor is released first, so only one query cursor is open at a time.
                pClpFeatCur = GDBHelper.SpatialQuery(pLineFC, pFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, pSpatialFilterLineCount, exMessage)
                pClpFeat = pClpFeatCur.NextFeature

                If pSpatialFilterLineCount = 0 Then
                    messages.AddMessage("No drainage line found for subwatershed with OBJECTID = " & CType(pFeat.OID, String))
                Else
                    ' With a single intersecting line, its whole shape becomes the reach
                    ' unchanged, without clipping or tracing.
                    If pSpatialFilterLineCount = 1 Then
                        pClpMergePolyline = pClpFeat.ShapeCopy
                    Else
                        'convert the subwatershed area to polyline
                        Dim pSubPoly As IPolygon = CType(pFeat.ShapeCopy, IPolygon)
                        ' The polygon boundary as a polyline, used to test whether a line starts
                        ' at the edge of the subwatershed.
                        Dim pSubPolyline As IPolyline = CType(GDBHelper.PolygonToPolyline(pSubPoly, exMessage), IPolyline)

                        'for the multiple line case, search for the points that intersect with the polygon line
                        pRelOpPoly = CType(pFeat.ShapeCopy, IRelationalOperator)
                        ' Separate relational operators for the filled polygon (containment) and
                        ' for its boundary (edge contact).
                        pRelOpPolyLine = CType(pSubPolyline, IRelationalOperator)

                        ' Three point sets are used: downstream holds the final seeds for the path
                        ' trace, upstream holds line starts inside the polygon, and the line-end
                        ' set records the entry points of lines crossing in from the edge.
                        pDownStrMultiPt = New Multipoint
                        pUpStrMultiPt = New Multipoint
                        pDownStrLineEndMultiPt = New Multipoint

                        Do While Not pClpFeat Is Nothing
                            pMiniLine = CType(pClpFeat.ShapeCopy, ICurve)
                            ' A circle of one cell size around the line's start point, so a start
                            ' that lies within one cell of the boundary still counts as touching
                            ' it.
                            pLyrBufferPoly = CType(pMiniLine.FromPoint, ITopologicalOperator).Buffer(cellSize)

                            ' A line whose start touches the boundary and whose end lies inside
                            ' the polygon enters the subwatershed from its edge.
                            If Not pRelOpPolyLine.Disjoint(pLyrBufferPoly) Then
                                If pRelOpPoly.Contains(CType(pMiniLine.ToPoint, IGeometry)) Then
                                    Dim assLineBuffer As ICurve
                                    ' Moves a tenth of a cell into the line so the sampled point
                                    ' sits inside the polygon, off the boundary. With 30-unit
                                    ' cells the point is 3 units from the start.
                                    pMiniLine.GetSubcurve(cellSize / 10, pMiniLine.Length, False, assLineBuffer)
                                    pDownStrLineEndMultiPt.AddPoint(assLineBuffer.FromPoint)

                                    ' Samples flow accumulation at the entry point through the
                                    ' raster layer's identify. Only the first identify result is
                                    ' read.
                                    idArray = ptIdentify.Identify(assLineBuffer.FromPoint)
                                    If Not idArray Is Nothing Then
                                        Dim pTip As Object = (CType(idArray.Element(0), IRasterIdentifyObj)).MapTip
                                        If IsNumeric(pTip) Then
                                            ' Keeps the entry point with the largest numeric
                                            ' accumulation. pMaxTip starts at 0, so a value must
                                            ' be positive to be chosen. For example, with entries
                                            ' at 120 and 450, the point at 450 wins.
                                            If pTip > pMaxTip Then
                                                pMaxTip = pTip
                                                pClpMergePolyline = assLineBuffer.FromPoint
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                'only a from point connected to the outlet of previous identified reach
                                If pRelOpPoly.Contains(pMiniLine.FromPoint) Then
                                    ' A line that starts inside the polygon without touching its
                                    ' edge is kept as a possible upstream start for tracing.
                                    pUpStrMultiPt.AddPoint(pMiniLine.FromPoint)
                                End If
                            End If

                            pClpFeat = pClpFeatCur.NextFeature
                        Loop
                        ' Only the multi-line case releases this cursor here. In the single-line
                        ' case it is released before the next query or in Finally.
                        If pClpFeatCur IsNot Nothing Then
                            ' Released as soon as the lines are read, so the cursor is not held
                            ' open during the raster tracing below.
                            Marshal.ReleaseComObject(pClpFeatCur)
                            pClpFeatCur = Nothing
                        End If

                        'find the intersect point with the biggest flow accumulation
                        If pDownStrLineEndMultiPt.PointCount > 0 Then
                            ' When lines enter from the edge, only the single highest-accumulation
                            ' entry point seeds the trace. If none had a positive numeric value,
                            ' no seed is added and no reach is written.
                            If Not pClpMergePolyline Is Nothing Then
                                pDownStrMultiPt.AddPoint(CType(pClpMergePolyline, IPoint))
                            End If
                        Else
                            ' When no line enters from the edge, every interior start point
                            ' becomes a seed instead.
                            For i As Long = 0 To pUpStrMultiPt.PointCount - 1
                                Dim lkline As IPoint = pUpStrMultiPt.Point(CType(i, Int32))
                                pDownStrMultiPt.AddPoint(lkline)
                            Next i
                        End If

                        ' Without seeds no path is traced, and pClpMergePolyline stays Nothing, so
                        ' the subwatershed gets no reach. Otherwise the cost path is traced from
                        ' the seeds with the flow direction grid passed as both the cost distance
                        ' and back-link rasters.
                        If pDownStrMultiPt.PointCount > 0 Then
                        'use the distance operator
                        pPolyline = pDisOp.CostPathAsPolyline(pDownStrMultiPt, pFlowdirGrid, pFlowdirGrid)

                        'retain and identify the longest line
                        For id As Long = 0 To pPolyline.GeometryCount - 1
                            ' Keeps the longest part of the traced result. The first part
                            ' initialises the comparison, and a later part replaces it only if it
                            ' is strictly longer.
                            Dim pGeom As IGeometry = pPolyline.Geometry(CType(id, Int32))
                            pCurve = CType(pGeom, ICurve)
                            If id = 0 Then
                                pLongLine = pCurve
                            Else
                                If pCurve.Length > pLongLine.Length Then
                                    pLongLine = pCurve
                                End If
                            End If
                        Next

                        ' Clips the longest traced path to the subwatershed polygon with a
                        ' one-dimensional intersect, so the result is a polyline inside the
                        ' polygon.
                        pClpMergePolyline = CType(CType(pFeat.ShapeCopy, ITopologicalOperator).Intersect(CType(pLongLine, IGeometry), esriGeometryDimension.esriGeometry1Dimension), IGeometry)
                        End If
                    End If

                    ' Writes a reach only when a geometry was produced. It is linked to its
                    ' subwatershed by storing the subwatershed's HYDROID as DRAINID.
                    If Not pClpMergePolyline Is Nothing Then
                        pReaFeatBuf.Shape = pClpMergePolyline
                        pReaFeatBuf.Value(pReaDrainIdFld.index) = pFeat.Value(pSubHydroIdFld.index)

                        Dim retFldVal() As Double = Nothing
                        ' Requests one new ID for the reach table and stores the first element of
                        ' the returned array as HYDROID.
                        pUIDGen.GetUniqueIDs(pDataset.Name, CType(pReaFC, ITable), 1, retFldVal, "HYDROID", "", "")
                        pReaFeatBuf.Value(pReaHydroIdFld.index) = retFldVal(0)

                        pReaFeatCurIns.InsertFeature(pReaFeatBuf)

                        pCreatCount = pCreatCount + 1
                        ' Every 1000 inserts, the cursor is flushed and the edit session closed
                        ' and reopened. This commits work in batches, and the counter restarts at
                        ' 0.
                        If pCreatCount = 1000 Then
                            pReaFeatCurIns.Flush()
                            gpUtils.CleanupEditSession(False)
                            gpUtils.SetupEditSession(CType(pReaFC, IClass))
                            pCreatCount = 0
                        End If
                    End If

                    ' Clears the per-polygon geometry references so the next subwatershed starts
                    ' without leftover seeds, paths or results.
                    pMiniLine = Nothing
                    pUpStrMultiPt = Nothing
                    pDownStrMultiPt = Nothing
                    pDownStrLineEndMultiPt = Nothing
                    pLongLine = Nothing
                    pCurve = Nothing
                    pPolyline = Nothing
                    pClpMergePolyline = Nothing
                    pRelOpPoly = Nothing
                    pRelOpPolyLine = Nothing
                    pLyrBufferPoly = Nothing
                End If

                ' Advances progress once per subwatershed, whether or not a reach was written.
                If Not pStepPro Is Nothing Then pStepPro.Step()

                pFeat = pFtrCur.NextFeature

            Loop

            ' Flushes the last partial batch, those after the final multiple of 1000, and closes
            ' the edit session normally.
            pReaFeatCurIns.Flush()
            gpUtils.CleanupEditSession(False)

            If Not pStepPro Is Nothing Then pStepPro.Hide()

            If Not pFtrCur Is Nothing Then
                Marshal.ReleaseComObject(pFtrCur)
                pFtrCur = Nothing
            End If

            Return "GeoCEAP reaches generated successfully!"

        Catch ex As Exception
            ' On failure, the edit session is closed with True and the exception text is both
            ' stored in exMessage and returned.
            gpUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage

        Finally
            ' Releases every COM cursor and buffer still held, on success, failure and cancel
            ' alike. Each is set to Nothing so a second release cannot occur.
            If pClpFeatCur IsNot Nothing Then
                Marshal.ReleaseComObject(pClpFeatCur)
                pClpFeatCur = Nothing
            End If

            If pFtrCur IsNot Nothing Then
                Marshal.ReleaseComObject(pFtrCur)
                pFtrCur = Nothing
            End If

            If pReaFeatCurIns IsNot Nothing Then
                Marshal.ReleaseComObject(pReaFeatCurIns)
                pReaFeatCurIns = Nothing
            End If

            If pReaFeatBuf IsNot Nothing Then
                Marshal.ReleaseComObject(pReaFeatBuf)
                pReaFeatBuf = Nothing
            End If

            ' Resets the raster analysis environment configured at the start of the run.
            If pRasterAnalysisEnv IsNot Nothing Then
                pRasterAnalysisEnv.Reset()
                pRasterAnalysisEnv = Nothing
            End If
        End Try

    End Function

End Class
