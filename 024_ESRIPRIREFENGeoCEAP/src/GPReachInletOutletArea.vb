' Computes, for each reach line, the drainage area at its start and end points by reading a
' flow-accumulation raster there and multiplying the cell count by the squared cell size. The
' results go into the INLETAREA and OUTLETAREA fields of the reach feature class. The class is a
' geoprocessing tool. ParameterInfo builds the three parameters and records their positions in the
' index fields. Validate and UpdateParameters keep the output parameter in step with the chosen
' reach input. Execute resolves the chosen inputs into ApLayers and hands them to
' ReachInletOutletAreaWk. The program manager, config node name and project name are shared state,
' which ParameterInfo and Execute each refresh from the current map or from ArcHydroTools.xml.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Public Class GPReachInletOutletArea
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Created lazily in ParameterInfo. UpdateParameters and Execute use it without creating it, so
    ''' ParameterInfo must run before either of them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces them with
    ''' the current parameter values. Validate fills it only while it is Nothing.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    Private m_metaDataFile As String = "ReachInletOutletArea_archydro.xml" ' Name of the metadata file
    Private m_helpContextID As Long = 60090003 ' Context ID for the help file

    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map; otherwise it keeps whatever value it
    ''' had before.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Returned by LoadXml when no program manager is found in the map, and passed back to
    ''' GetProgMgrInMap and the layer lookups on later calls.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, set by ParameterInfo: reach 0, flow accumulation 1, output
    ''' 2. UpdateParameters and Execute read values by these positions, so adding or reordering
    ''' parameters means updating these indices together.
    ''' </summary>
    Private m_flowAccIndex As Integer
    Private m_geoceapReachIndex As Integer
    Private m_outputIndex As Integer

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "ReachInletOutletArea"

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Reach Inlet/Outlet Area"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Cast ToolName object to IName
            Dim aFunFactory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP()
            ' The name passed to the factory is the same string that Name returns, so the factory
            ' hands back the entry for this tool.
            Return CType(aFunFactory.GetFunctionName("ReachInletOutletArea"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a program manager in the current map first. If none exists, a new one
                ' loads ArcHydroTools.xml from the application path, and the node name it returns
                ' becomes the config node for later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a program manager in the map, the project name is the map's element
                    ' name, which the layer lookups below use to find configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParameterArray As ESRI.ArcGIS.esriSystem.IArray
                pParameterArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pNewParam As IGPParameterEdit3 = New GPParameter
                Dim pDeParam As IGPParameterEdit3 = New GPParameter

                'Reach feature layer
                Dim pFL As ApLayer
                Dim pLayerName As String
                ' The reach parameter is built from the layer configured under the Reach tag for
                ' this project and node.
                pFL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Reach", pLayerName, True, ApLayer.ApLayerType.LT_ALL, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AH_NONE, ApLayer.ApHas.AH_NONE, Nothing)
                pNewParam = ApConfigGP.GetGPParameterFromApLayer("", pFL, "in_reach_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pNewParam)
                m_geoceapReachIndex = 0

                'FlowAcc grid layer
                pFL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", pLayerName, True, ApLayer.ApLayerType.LT_ALL, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AH_NONE, ApLayer.ApHas.AH_NONE, Nothing)
                pNewParam = ApConfigGP.GetGPParameterFromApLayer("", pFL, "in_flowaccumulation_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pNewParam)
                m_flowAccIndex = 1

                'Output FeatureClass
                pDeParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_reach_features", "Output Reach FeatureClass")
                pParameterArray.Add(pDeParam)
                m_outputIndex = 2

                ' If any step above throws, the exception is logged and the property returns
                ' Nothing.
                ParameterInfo = pParameterArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally
                ' Forces a collection and waits for pending finalizers, so the COM wrappers
                ' created while building the parameters are finalized before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' ParameterInfo is read only on the first call. That read also creates m_gpUtilities
            ' and sets the parameter indices that UpdateParameters relies on.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' InternalValidate checks the values against m_parameters. After UpdateParameters has
            ' run, m_parameters holds the current values rather than the original definitions.
            Dim aMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, aMessages)
            Validate = aMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A failure anywhere in validation is returned as a single error message carrying the
            ' exception text, instead of propagating to the caller.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            m_parameters = paramvalues

            Dim pApLayers As ApLayers
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim pApLayer As ApLayer
            Dim pApLayerInMap As ApLayer

            ' Describes the expected reach layer: tag Reach, with INLETAREA and OUTLETAREA fields
            ' both marked optional rather than required.
            pApLayers = New ApLayers
            pApLayer = pApLayers.Create("Reach", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("INLETAREA", ApField.ApFieldMustExist.AFME_OPTIONAL)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("OUTLETAREA", ApField.ApFieldMustExist.AFME_OPTIONAL)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue

            pParam = paramvalues.Element(m_geoceapReachIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            ' Nothing is updated until a reach value has been chosen. The configured Reach layer
            ' is then fetched and the parameter is updated with the field description. The
            ' parameter is unpacked again afterwards so that the output is derived from the
            ' updated value.
            If Not pGPValue.IsEmpty Then
                pApLayerInMap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.LT_ALL, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.AH_NONE, ApLayer.ApHas.AH_NONE, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pParam, pApLayer, pApLayerInMap)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)

                Dim outParam As IGPParameter
                Dim outGPValue As IGPValue
                outParam = paramvalues.Element(m_outputIndex)
                outGPValue = m_gpUtilities.UnpackGPValue(outParam)
                ' The output's properties are derived from the reach value and the environment.
                ' They are then packed back into the output parameter so the framework sees the
                ' change.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValue, outGPValue)
                m_gpUtilities.PackGPValue(outGPValue, outParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try

            ' Repeats the ParameterInfo lookup, so Execute works from the map's current program
            ' manager or from a freshly loaded configuration.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pDebug As Integer
            pDebug = ApConfigBasic.ProgDebugLevel

            ' Maps each layer tag to the value chosen for it, so GetApLayersByGPValueCollection
            ' can pair every ApLayer description with the user's input. Keys are tag names, and
            ' Hashtable.Add throws on a repeated key, so each tag may appear only once.
            Dim plistHashtable As New Hashtable
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue

            pParam = paramvalues.Element(m_geoceapReachIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = pApLayers.Create("Reach", False)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("INLETAREA", ApField.ApFieldMustExist.AFME_OPTIONAL)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("OUTLETAREA", ApField.ApFieldMustExist.AFME_OPTIONAL)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            plistHashtable.Add(pApLayer.TagName, pGPValue)

            pParam = paramvalues.Element(m_flowAccIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = pApLayers.Create("FlowAccGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            plistHashtable.Add(pApLayer.TagName, pGPValue)

            Dim pErrMessage As String
            Dim pApLayersOut As ApLayers
            ' Resolves each described layer against its value. A non-empty pErrMessage signals
            ' failure, and the tool reports it and stops before touching any data.
            pApLayersOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, plistHashtable, pErrMessage, Nothing, "", False)

            If pErrMessage <> "" Then
                message.AddError(2, pErrMessage)
                Exit Sub
            End If

            ' The returned status string is not used here. Failure is read from pErrMessage, which
            ' the worker sets on cancellation or exception.
            ReachInletOutletAreaWk(m_apProgMgr, pApLayersOut, ApConfigBasic.ProgDebugLevel, trackcancel, message, pErrMessage)

            If pErrMessage <> "" Then
                message.AddError(2, pErrMessage)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack trace, is added as the error message.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region

#Region "IGPFunction Members"
    ''' <summary>
    ''' Members without interface clauses that mirror the IGPFunction2 implementation by delegating
    ''' to it; they add no behaviour of their own.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        GetRenderer1 = Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ParameterInfo1 = ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            DialogCLSID1 = DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            DisplayName1 = DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            FullName1 = FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            HelpContext1 = HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            HelpFile1 = HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        IsLicensed1 = IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            MetadataFile1 = MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Name1 = Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Validate1 = Validate(paramvalues, updateValues, envMgr)

    End Function

#End Region

    ''' <summary>
    ''' Walks every reach feature and identifies the flow-accumulation value under the curve's
    ''' FromPoint (inlet) and ToPoint (outlet). It stores each value multiplied by the cell area in
    ''' the matching field. Returns a status string. On cancellation or exception the same text is
    ''' also placed in exMessage, which is what Execute checks.
    ''' </summary>
    Public Function ReachInletOutletAreaWk(ByVal apProgMgr As ApProgworkMgr, _
                            ByVal apLayers As ApLayers, ByVal debug As Integer, _
                            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                            ByRef exMessage As String) As String

        Dim pGPUtils As IGPUtilities2
        pGPUtils = New GPUtilitiesClass
        Dim pFeatureCursor As IFeatureCursor
        Try

            Dim pRasterLayer As IRasterLayer
            Dim pApLayer As ApLayer
            pRasterLayer = apLayers.GetApLayerByTagName("FlowAccGrid").pLayer
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = pRasterLayer.Raster
            Dim pIdentify As IIdentify
            pIdentify = pRasterLayer
            Dim pArray As ESRI.ArcGIS.esriSystem.IArray
            'Get CellSize
            Dim acell As Double
            ' The square of the mean cell size is the area of one cell. For example, a 30-unit
            ' cell gives 900 square units per accumulated cell.
            acell = ApHydro.RasterHelper.GetMeanCellSize(pGeoDataset, exMessage)

            pApLayer = apLayers.GetApLayerByTagName("Reach")
            Dim pFeatureClass As IFeatureClass
            pFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indices must be resolved against this feature class before InletAreaAp and
            ' OutletAreaAp are read, because their Index values are used to write the feature
            ' values.
            pApLayer.Fields.UpdateFieldsIndex((pFeatureClass))
            Dim InletAreaAp, OutletAreaAp As ApField
            InletAreaAp = pApLayer.Fields.GetApFieldByTagName("INLETAREA")
            OutletAreaAp = pApLayer.Fields.GetApFieldByTagName("OUTLETAREA")

            ' All edits happen inside an edit session opened on the reach feature class. The
            ' cancel path, the normal end and the exception handler each close it.
            pGPUtils.SetupEditSession(pFeatureClass)
            Dim pCount As Long
            pCount = pFeatureClass.FeatureCount(Nothing)

            Dim pStepPog As ESRI.ArcGIS.esriSystem.IStepProgressor

            If Not trackcancel Is Nothing Then
                ' The track-cancel object doubles as the step progressor. When trackcancel is
                ' Nothing, progress reporting stays off.
                pStepPog = trackcancel
            End If

            If Not pStepPog Is Nothing Then
                pStepPog.MinRange = 0
                ' The progressor takes one step per feature, so the bar reaches its end after
                ' FeatureCount features.
                pStepPog.MaxRange = pCount
                pStepPog.StepValue = 1
                pStepPog.Message = "Computing Inlet/Outlet areas for reaches..."
                pStepPog.Position = 0
                pStepPog.Show()
            End If

            messages.AddMessage("Computing Inlet/Outlet areas for reaches...")

            ' A non-recycling cursor (second argument False) is used, so each returned feature is
            ' a separate object that can be edited and stored.
            pFeatureCursor = pFeatureClass.Search(Nothing, False)
            Dim pFeature As IFeature
            pFeature = pFeatureCursor.NextFeature
            Dim pCurve As ICurve
            Dim ccount As Long
            Do Until pFeature Is Nothing

                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked before each feature. This path closes the edit
                    ' session with the same argument as normal completion, unlike the exception
                    ' path, which passes True.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        ReachInletOutletAreaWk = exMessage
                        pGPUtils.CleanupEditSession(False)
                        Exit Function
                    End If
                End If

                Dim inletArea As Double
                Dim outletArea As Double

                ' The reach is read as a curve whose FromPoint is taken as the inlet and whose
                ' ToPoint is taken as the outlet, following the line's own direction.
                pCurve = pFeature.ShapeCopy
                inletArea = 0
                outletArea = 0

                ' Identify returns the raster value at the point as MapTip text, and only the
                ' first result is read. If Identify returns Nothing or the text is not numeric,
                ' the field is left as it was. For example, a MapTip of 250 with a 30-unit cell
                ' gives 250 × 30² = 225,000.
                pArray = pIdentify.Identify(pCurve.FromPoint)
                Dim strtemp As String
                If Not pArray Is Nothing Then
                    strtemp = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                    If IsNumeric(strtemp) Then
                        inletArea = CType(strtemp, Double) * (acell) ^ 2
                        pFeature.Value(InletAreaAp.Index) = inletArea
                        ' Each field is stored as soon as it is set, so a feature that receives
                        ' both values is stored twice.
                        pFeature.Store()
                    End If
                End If

                pArray = pIdentify.Identify(pCurve.ToPoint)
                If Not pArray Is Nothing Then
                    strtemp = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                    If IsNumeric(strtemp) Then
                        outletArea = CType(strtemp, Double) * (acell) ^ 2
                        pFeature.Value(OutletAreaAp.Index) = outletArea
                        pFeature.Store()
                    End If
                End If

                ccount = ccount + 1
                ' Every 1000 features the edit session is closed and reopened, which splits the
                ' edits into batches of 1000 features rather than one session for the whole class.
                If ccount = 1000 Then
                    pGPUtils.CleanupEditSession(False)
                    pGPUtils.SetupEditSession(pFeatureClass)
                    ccount = 0
                End If

                If Not pStepPog Is Nothing Then
                    pStepPog.Step()
                End If

                pFeature = pFeatureCursor.NextFeature
            Loop
            ' Closes the last session, which holds the features processed since the most recent
            ' 1000-feature restart.
            pGPUtils.CleanupEditSession(False)

            If Not pStepPog Is Nothing Then
                pStepPog.Hide()
            End If

            ReachInletOutletAreaWk = "Reach Inlet/Outlet area computed successfully!"

        Catch ex As Exception
            ' On any exception the edit session is closed with True, the opposite of the cancel
            ' and success paths. The exception text becomes both exMessage and the return value.
            pGPUtils.CleanupEditSession(True)

            exMessage = ex.ToString
            ReachInletOutletAreaWk = exMessage
        Finally
            'Release Com Object
            If Not pFeatureCursor Is Nothing Then
                ' The cursor is a COM object. Releasing it in Finally frees it on every exit path,
                ' including the Exit Function on cancellation.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try

    End Function

End Class
