' Builds polylines carrying Z and M values in an output feature class, handing the geometry work
' to ApConfigGPT.Make3DLine together with the input lines, the TSVALUE field of point features, an
' optional raster and the HYDROID and NEXTDOWNID field names. ParameterInfo declares six
' parameters, and the order in which it adds them fixes the index fields that Execute and
' UpdateParameters read. m_iInitTool switches ParameterInfo between a cached placeholder build and
' a build from the Arc Hydro configuration. Validate calls UpdateParameters, whose first call sets
' m_iInitTool to 0, rebuilds the parameters with configuration lookups, creates m_gpUtilities and
' copies defaults into empty leading values. Execute loads the configuration again, resolves the
' four layers through ApLayer templates, empties the output feature class and builds the lines. It
' then adds the output to the map with the returned feature IDs selected.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The class GUID is repeated as the first ComClass ID, so both must change together if the tool's
''' COM identity changes.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<Guid("1d37c484-9761-4983-8cde-04c2dc948980")> _
<ComClass("1d37c484-9761-4983-8cde-04c2dc948980", "e3ccf44e-1605-457b-94ae-06b3624e50e9", "304051de-faa6-442a-b120-569b7ba52957")> _
Public Class Ap2DTo3DLine
    Implements IGPFunction2

#Region "Class Constants"
    Dim m_metaDataFile As String = "PointTSValueto3DLine_archydro.xml" 'Should provide a valid xml file.
    ''' <summary>
    ''' Returned through HelpContext as an Integer; 60050002 lies within Integer range, so the
    ''' narrowing keeps the value.
    ''' </summary>
    Dim m_helpContextID As Long = 60050002
    Dim m_geoProcessor As IGeoProcessor = New GeoProcessor
    ''' <summary>
    ''' These are the positions of the parameters in every parameter array. ParameterInfo reassigns
    ''' the first four to these same values. The last two are never reassigned, so they depend on
    ''' WaterLevelOPType and WaterLevelCheck being added fifth and sixth.
    ''' </summary>
    Dim m_PointZIndex As Integer = 0
    Dim m_Line2DIndex As Integer = 1
    Dim m_HydroDEMIndex As Integer = 2
    Dim m_Line3DZMIndex As Integer = 3
    Dim m_waterLevelOpType As Integer = 4
    Dim m_TransferWaterLevel As Integer = 5
#End Region

#Region "Class Implementation"
    ''' <summary>
    ''' Holds -9999 until UpdateParameters first runs, and 0 after that. While it is non-zero,
    ''' ParameterInfo builds placeholder parameters once and caches them. At 0, ParameterInfo looks
    ''' the layers up in the configuration and creates m_gpUtilities.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' This is the parameter set that InternalValidate compares against. It starts as the output of
    ''' ParameterInfo and is replaced by the caller's array in UpdateParameters and Execute.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Caches the placeholder array that ParameterInfo builds while m_iInitTool is non-zero; later
    ''' calls in that state return it as it is.
    ''' </summary>
    Dim m_parametersInit As IArray
    ''' <summary>
    ''' Created only in the m_iInitTool = 0 branch of ParameterInfo, so Validate and Execute rely on
    ''' UpdateParameters having run before them.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities3
    ''' <summary>
    ''' m_configNodeName comes from LoadXml when the configuration is read from ArcHydroTools.xml.
    ''' m_ahProjName is set only when a program manager is found in the map. Both are passed to the
    ''' ApConfigGP lookups.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_configNodeName As String
    Dim m_ahdName As String
    Dim m_ahProjName As String
#End Region

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' The getter is empty, so it returns Nothing.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Point TSValue to 3D Line"
        End Get
    End Property

    ''' <summary>
    ''' Any failure in the body, including a failed cast of an input value, lands in the outer Catch
    ''' and is reported as an error message rather than thrown. Each Exit Try below ends the run
    ''' right after its error has been added.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bMakeVal As Boolean = False
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bMakeVal = True
            End If

            Dim errMsgStr As String
            ' Uses the program manager attached to the current map when there is one. Otherwise
            ' the configuration is loaded fresh from ArcHydroTools.xml in the application folder,
            ' and m_ahProjName keeps whatever value it held before.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                ' The map's element name scopes the later layer lookups to the current map.
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Get parameters
            Dim ValueTableGpValue As IGPValue
            Dim HydroNetworkneworkGpValue As IGPValue
            Dim HydroNetworkneworkFullGpValue As IGPValue

            Dim Line3DZMGpValue As IGPValue

            ' The parameters are read through the index fields, so the slot at m_Line2DIndex holds
            ' the line input and the slot at m_HydroDEMIndex holds the raster. The hashtable
            ' entries below pair each unpacked value with the template tag that matches its slot.
            Dim TSValueTableParameter As IGPParameter = paramvalues.Element(m_PointZIndex)
            Dim DEMParameter As IGPParameter = paramvalues.Element(m_Line2DIndex)
            Dim LineParameter As IGPParameter = paramvalues.Element(m_HydroDEMIndex)
            Dim OutLine3DZM As IGPParameter = paramvalues.Element(m_Line3DZMIndex)

            ValueTableGpValue = m_gpUtilities.UnpackGPValue(TSValueTableParameter)
            HydroNetworkneworkFullGpValue = m_gpUtilities.UnpackGPValue(DEMParameter)
            HydroNetworkneworkGpValue = m_gpUtilities.UnpackGPValue(LineParameter)
            Line3DZMGpValue = m_gpUtilities.UnpackGPValue(OutLine3DZM)

            ' mcCollapsedRivers collects the ApLayer templates, and htGpValues maps each
            ' template's TagName to the GP value the user gave for it. Both go together to
            ' GetApLayersByGPValueCollection, which resolves the real layers.
            Dim htGpValues As New Hashtable
            Dim mcCollapsedRivers As ApFramework.ApLayers = New ApFramework.ApLayers
            Dim apLayer As ApFramework.ApLayer
            Dim apLayers As ApFramework.ApLayers
            Dim apFields As ApFields
            Dim apField As ApField

            apLayer = mcCollapsedRivers.Create("Point", True) 'Create instance of ApLayer that of the point layer info
            apFields = apLayer.Fields
            apField = apFields.Create("TSVALUE", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeDouble) 'A valid field must contain TSVALUE field
            apFields.Add(apField, apField.TagName)
            ' TSDESC is declared with May, so the point layer is not required to carry it the way
            ' it must carry TSVALUE.
            apField = apFields.Create("TSDESC", ApField.ApFieldMustExist.May, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            mcCollapsedRivers.Add(apLayer, apLayer.TagName)
            htGpValues.Add(apLayer.TagName, ValueTableGpValue)

            apLayer = mcCollapsedRivers.Create("Line", True) 'Create instance of ApLayer that of the line layer info
            apFields = apLayer.Fields
            ' The four Z fields of the line input are declared with MayAdded and keyed by their
            ' tag names within apFields.
            apField = apFields.Create("FROMZ", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("FROMZPCT", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TOZ", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TOZPCT", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            mcCollapsedRivers.Add(apLayer, apLayer.TagName)
            htGpValues.Add(apLayer.TagName, HydroNetworkneworkFullGpValue)

            ' The raster template uses the flow-geometry raster type and ApLayerCreateLayer,
            ' unlike the template-only creation used for the output.
            apLayer = mcCollapsedRivers.Create("Raster", True, ApFramework.ApLayer.ApLayerType.ArcHydroElementTypeRasterFlowGeometry, ApFramework.ApLayer.ApLayerCreation.ApLayerCreateLayer)
            mcCollapsedRivers.Add(apLayer, apLayer.TagName)
            htGpValues.Add(apLayer.TagName, HydroNetworkneworkGpValue)

            ' The output template is a polyline with template-only creation. HasZ and HasM are set
            ' to Has right after, so Z and M are required on the resolved layer.
            apLayer = mcCollapsedRivers.Create("Line3DZM", False, ApFramework.ApLayer.ApLayerType.none, ApFramework.ApLayer.ApLayerCreation.ApLayerCreateTemplateOnly, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline) 'Create instance of ApLayer that of the 3D line layer info
            apLayer.HasZ = ApFramework.ApLayer.ApHas.Has
            apLayer.HasM = ApFramework.ApLayer.ApHas.Has
            apLayer.CanCreate = ApFramework.ApLayer.ApLayerCreation.ApLayerCreateTemplateOnly
            apFields = apLayer.Fields
            apField = apFields.Create("FROMZ", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TOZ", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TSDESC", ApField.ApFieldMustExist.MayAdded, esriFieldType.esriFieldTypeString, "TSDESC", "TSDESC", 20)
            apFields.Add(apField, apField.TagName)
            mcCollapsedRivers.Add(apLayer, apLayer.TagName)
            htGpValues.Add(apLayer.TagName, Line3DZMGpValue)

            ' The spatial reference of the line input is passed along with the templates. If the
            ' line value cannot be cast to IDEGeoDataset, the outer Catch reports the error.
            Dim lineGeoDataset As IDEGeoDataset
            Dim SpatialRef As ISpatialReference
            lineGeoDataset = HydroNetworkneworkFullGpValue
            SpatialRef = lineGeoDataset.SpatialReference
            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, mcCollapsedRivers, htGpValues, errMsgStr, SpatialRef, "", False)

            ' errMsgStr is declared without a value. In Visual Basic, Nothing compares equal to
            ' "", so a string the call never set counts as no error.
            If errMsgStr <> "" Then
                message.AddError(2, errMsgStr)
                Exit Try
            End If

            If errMsgStr <> "" Then
                message.AddError(2, errMsgStr)
                Exit Try
            End If

            Dim PointLayer As ApFramework.ApLayer
            Dim flPointFeatureLayer As IFeatureLayer
            ' Each resolved layer is fetched by the tag name it was registered under, so these
            ' tags must match the names given to Create above.
            PointLayer = apLayers.GetApLayerByTagName("Point")
            flPointFeatureLayer = CType(PointLayer.pLayer, IFeatureLayer)

            Dim LineLayer As ApFramework.ApLayer
            Dim flLineFeatureLayer As IFeatureLayer
            LineLayer = apLayers.GetApLayerByTagName("Line")
            flLineFeatureLayer = CType(LineLayer.pLayer, IFeatureLayer)

            Dim HydroGridLayer As ApFramework.ApLayer
            Dim rsHydroGridRasterLayer As IRasterLayer
            HydroGridLayer = apLayers.GetApLayerByTagName("Raster")
            rsHydroGridRasterLayer = CType(HydroGridLayer.pLayer, IRasterLayer)

            Dim Line3DZMLayer As ApFramework.ApLayer
            Dim flLine3DZMFeatureLayer As IFeatureLayer
            Line3DZMLayer = apLayers.GetApLayerByTagName("Line3DZM")
            flLine3DZMFeatureLayer = CType(Line3DZMLayer.pLayer, IFeatureLayer)
            Try
                ' DeleteSearchedRows with a Nothing filter removes every row, so each run starts
                ' from an empty output. A failure here only adds a warning, and the build goes on
                ' with whatever rows remain.
                Dim pFClass As IFeatureClass = flLine3DZMFeatureLayer.FeatureClass
                Dim ptabCatchment As ITable = pFClass
                ptabCatchment.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                message.AddWarning("Error try deleting the existing features on " & flLine3DZMFeatureLayer.Name & ", " & ex.ToString)
                ApConfigBasic.write2Log("Ap2DTo3DLine,-219 " & ex.ToString, False)
            End Try

            Dim pfeatureIDs As New List(Of Integer)

            'Extension setting
            Dim debgstr As String = ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", "")
            Dim AppDebugLevel As Integer
            If Integer.TryParse(debgstr, AppDebugLevel) Then
                ApConfig.AppDebugLevel = AppDebugLevel
            Else
                AppDebugLevel = ApConfig.AppDebugLevel()
            End If
            m_parameters = paramvalues

            Dim waterleveloptypeGpValue As IGPValue
            Dim waterleveloptypeGpParameter As IGPParameter
            Dim waterleveloptypeInt As Integer = 0
            ' The water level option arrives as its enum name and is turned back into the enum's
            ' integer value by name. An empty value leaves the option at 0.
            waterleveloptypeGpParameter = paramvalues.Element(m_waterLevelOpType)
            waterleveloptypeGpValue = m_gpUtilities.UnpackGPValue(waterleveloptypeGpParameter)
            If waterleveloptypeGpValue.IsEmpty = False Then
                debgstr = waterleveloptypeGpValue.GetAsText
                waterleveloptypeInt = CInt(ApConfigBasic.EnumGetValue(GetType(ApConfigGPT.WaterLevelOpType), debgstr))
            End If


            Dim bTransferFromToWaterLevel As Boolean = False
            Dim vTransferWaterGPValue As IGPValue
            Dim vTransferWaterGPParameter As IGPParameter
            m_parameters = paramvalues
            vTransferWaterGPParameter = paramvalues.Element(m_TransferWaterLevel)
            vTransferWaterGPValue = m_gpUtilities.UnpackGPValue(vTransferWaterGPParameter)
            ' Text that Boolean.TryParse rejects, such as "1", leaves the flag False. The parsed
            ' result is then written back as "True" or "False", so the parameter holds normalized
            ' text.
            If vTransferWaterGPValue.IsEmpty = False Then
                debgstr = vTransferWaterGPValue.GetAsText
                If Not Boolean.TryParse(debgstr, bTransferFromToWaterLevel) Then
                    bTransferFromToWaterLevel = False
                End If
                vTransferWaterGPValue.SetAsText(CStr(bTransferFromToWaterLevel))
            End If

            ' Make3DLine receives the line, output, point and raster layers, the TSVALUE, HYDROID
            ' and NEXTDOWNID field names and both options. It reports through message and
            ' errMsgStr and returns integer feature IDs, which become the selection on the output
            ' layer below.
            pfeatureIDs = ApConfigGPT.Make3DLine(flLineFeatureLayer, flLine3DZMFeatureLayer, flPointFeatureLayer, "TSVALUE", rsHydroGridRasterLayer, "HYDROID", "NEXTDOWNID", waterleveloptypeInt, bTransferFromToWaterLevel, 0.99, message, errMsgStr, AppDebugLevel)

            If errMsgStr <> "" Then
                message.AddError(2, errMsgStr)
                Exit Try
            End If

            ' The output parameter records the full feature class path even when the result cannot
            ' be added to the map.
            OutLine3DZM.Value.SetAsText(Line3DZMLayer.FullDataPathFC)
            'make it the output
            If m_gpUtilities.CanAddToMap Then
                Try
                    ' A fresh output value of feature layer type is created from that path, packed
                    ' into the output parameter and added to the map under the template's layer
                    ' name.
                    Line3DZMGpValue = m_gpUtilities.CreateParameterValue(Line3DZMLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(Line3DZMGpValue, OutLine3DZM)
                    m_gpUtilities.AddToMap(Line3DZMGpValue, Line3DZMLayer.Name, False, Nothing)

                    ' Selecting runs only when IDs came back, the host is ArcMap and a map is
                    ' available. The layer is fetched from the map again by its name.
                    Dim iCnt As Integer = pfeatureIDs.Count
                    If iCnt > 0 Then
                        If ApConfigGP.IsArcMap Then
                            If ApConfigWork.apProgMgr IsNot Nothing AndAlso ApConfigWork.apProgMgr.pMap IsNot Nothing Then
                                flLine3DZMFeatureLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(ApConfigWork.apProgMgr.pMap, Line3DZMLayer.Name, False)
                                Dim fSel As IFeatureSelection
                                fSel = flLine3DZMFeatureLayer
                                If fSel IsNot Nothing Then
                                    Dim pSelSet As ISelectionSet
                                    fSel.Clear()
                                    pSelSet = fSel.SelectionSet
                                    ' The For Each reuses iCnt as its loop variable, so after the
                                    ' loop iCnt holds the last ID rather than the count. Calling
                                    ' Clear first makes the selection exactly the returned IDs.
                                    For Each iCnt In pfeatureIDs
                                        pSelSet.Add(iCnt)
                                    Next iCnt
                                End If
                                Dim iAV As IActiveView = ApConfigWork.apProgMgr.pMap
                                iAV.Refresh()
                            End If
                        End If
                    End If
                    ' This message is added whenever AddToMap succeeds, whether or not any IDs
                    ' were selected.
                    If message IsNot Nothing Then
                        message.AddMessage("Applying selection on " & Line3DZMLayer.Name & " layer.")
                    End If

                Catch ex As Exception
                    ' A failure while adding to the map or selecting is reported as a plain
                    ' message, not as an error.
                    If message IsNot Nothing Then
                        message.AddMessage(ex.ToString())
                    End If
                End Try
            End If

        Catch ex As Exception
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is asked for the function name registered under "PointTSValueto3DLine",
            ' which matches Name. If the lookup throws, a message box shows the exception and
            ' Nothing is returned.
            Dim pGPFuncFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As IName = Nothing

            Try
                pName = CType(pGPFuncFactory.GetFunctionName("PointTSValueto3DLine"), IName)
            Catch ex As Exception
                pName = Nothing
                MsgBox("PointTSValueto3DLine FullName: " & ex.ToString)
            End Try
            Return pName

        End Get
    End Property

    ''' <summary>
    ''' The function has no body, so it returns Nothing and no custom renderer is supplied.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        ' The tool reports itself as licensed without checking anything.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "PointTSValueto3DLine"
        End Get
    End Property

    ''' <summary>
    ''' Builds the six parameters in the order the index fields expect. Any exception is logged and
    ''' Nothing is returned. The Finally block forces a garbage collection and waits for finalizers,
    ''' whether the build succeeded or failed.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            'Input TSVALUE Point Feature class
            Dim pFuncParams As IArray = New ESRI.ArcGIS.esriSystem.Array
            ' GpdEditable ends up holding only the output parameter and GpnEditable the inputs;
            ' the helper's results replace both of the initial instances.
            Dim GpdEditable As IGPParameterEdit3 = New GPParameter
            Dim GpnEditable As IGPParameterEdit3 = New GPParameter

            Try
                Dim apLayer As ApFramework.ApLayer

                Dim domainArray() As String
                Dim domain As IGPDomain

                If m_iInitTool = 0 Then 'starting from arctoolbox, don't build from the current map annotation
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' While m_iInitTool is non-zero, the first call builds placeholder parameters
                    ' and every later call returns that cached array unchanged.
                    If m_parametersInit IsNot Nothing Then
                        Return m_parametersInit
                    End If
                End If

                '1st parameter
                Dim errMsgStr As String
                ' If the configuration lookup is skipped or finds nothing, a bare ApLayer with
                ' only a name, layer type and shape takes its place.
                apLayer = Nothing
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", errMsgStr, True, ApFramework.ApLayer.ApLayerType.none, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.May, ApFramework.ApLayer.ApHas.May, Nothing)
                End If
                If apLayer Is Nothing Then
                    apLayer = New ApFramework.ApLayer()
                    apLayer.Name = "Point"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.none
                    apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                End If
                ' When the description merely repeats the tag name, a readable label replaces it
                ' for display.
                If apLayer.TagName = apLayer.Desc Then
                    apLayer.Desc = "Point"
                End If
                GpnEditable = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_point_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pFuncParams.Add(GpnEditable)
                m_PointZIndex = 0

                '2 parameter
                apLayer = Nothing
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", errMsgStr, True, ApFramework.ApLayer.ApLayerType.ArcHydroPolyline, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.May, ApFramework.ApLayer.ApHas.May, Nothing)
                End If
                If apLayer Is Nothing Then
                    apLayer = New ApFramework.ApLayer()
                    apLayer.Name = "Line"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.none
                    apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine
                End If
                If apLayer.TagName = apLayer.Desc Then
                    apLayer.Desc = "Line"
                End If
                GpnEditable = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_line_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pFuncParams.Add(GpnEditable)
                m_Line2DIndex = 1

                '3rd parameter
                apLayer = Nothing
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Raster", errMsgStr, True, ApFramework.ApLayer.ApLayerType.ArcHydroPolyline, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApFramework.ApLayer.ApHas.May, ApFramework.ApLayer.ApHas.May, Nothing)
                End If
                If apLayer Is Nothing Then
                    apLayer = New ApFramework.ApLayer()
                    apLayer.Name = "Raster"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.ArcHydroElementTypeRasterFlowGeometry
                End If
                ' Unlike the other layers, the raster's description is always overwritten. It is
                ' also the only optional layer parameter.
                apLayer.Desc = "Raster"
                GpnEditable = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_raster_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                pFuncParams.Add(GpnEditable)
                m_HydroDEMIndex = 2

                '4th parameter
                apLayer = Nothing
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3DZM", errMsgStr, True, ApFramework.ApLayer.ApLayerType.none, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ApFramework.ApLayer.ApHas.Has, ApFramework.ApLayer.ApHas.Has, Nothing)
                End If
                If apLayer Is Nothing Then
                    apLayer = New ApFramework.ApLayer()
                    apLayer.Name = "Line3DZM"
                    apLayer.LayerType = ApFramework.ApLayer.ApLayerType.none
                    apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                End If
                If apLayer.TagName = apLayer.Desc Then
                    apLayer.Desc = "3D Line"
                End If
                ' The output is forced to require Z and M and to use template-only creation,
                ' whether it came from the configuration or from the fallback.
                apLayer.HasZ = ApFramework.ApLayer.ApHas.Has
                apLayer.HasM = ApFramework.ApLayer.ApHas.Has
                apLayer.CanCreate = ApFramework.ApLayer.ApLayerCreation.ApLayerCreateTemplateOnly
                GpdEditable = ApConfigGP.GetGPParameterFromApLayer(errMsgStr, apLayer, "out_line3D_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pFuncParams.Add(GpdEditable)
                m_Line3DZMIndex = 3


                'waterlevelvalueflag
                Dim upstreamTypeName As String
                Dim upstreamTypeStr, downstreamTypeStr As System.Array
                ' EnumsGet fills two arrays for WaterLevelOpType, but only the first one supplies
                ' the coded-value domain. Its first entry becomes the default, which Execute later
                ' maps back to a number with EnumGetValue.
                ApConfigBasic.EnumsGet(GetType(ApConfigGPT.WaterLevelOpType), upstreamTypeStr, downstreamTypeStr)
                Dim upstreamTypelist As New List(Of String)
                For Each upstreamTypeName In upstreamTypeStr
                    upstreamTypelist.Add(upstreamTypeName)
                Next
                domainArray = upstreamTypelist.ToArray
                domain = ApConfigGP.ReturnStringCodeValueDomain(domainArray)
                Dim pGPSubParaEdit As IGPParameterEdit = ApConfigGP.GetGPParameterStringDomain(domain, upstreamTypelist(0), "WaterLevelOPType", "Water level at confluence is computed using", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pFuncParams.Add(pGPSubParaEdit)
                'add the true false domain
                domain = ApConfigGPT.ReturnBooleanDomain("Yes", "No")
                pGPSubParaEdit = New GPParameterClass
                With pGPSubParaEdit
                    .Name = "WaterLevelCheck"
                    .DisplayName = "Estimate Water Level on Rivers with zero gauge stations."
                    .DataType = New GPBooleanType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = domain
                End With
                pFuncParams.Add(pGPSubParaEdit)
                If m_iInitTool = 0 Then
                    pGPSubParaEdit.Value = m_gpUtilities.CreateParameterValue(CStr(False), New GPBooleanType, esriGPParameterDirection.esriGPParameterDirectionInput)
                End If
                ' Only the placeholder build is cached; builds made with m_iInitTool at 0 are
                ' returned fresh on each call.
                If m_iInitTool <> 0 Then m_parametersInit = pFuncParams

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                pFuncParams = Nothing

            Finally

                ' Runs on both success and failure, before the array or Nothing is returned.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try

            Return pFuncParams
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list on first use. When updateValues is set, it fills defaults and
    ''' enables parameters before the standard validation runs. Returns the error as an error
    ''' message if anything throws.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' On the first call m_parameters is empty, so ParameterInfo builds it in whatever
        ' m_iInitTool state is current.
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters runs before InternalValidate, so the defaults it copies and the
            ' option it enables are checked in the same pass.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr) 'remove this line if you want the default code
            End If
            ' InternalValidate applies the standard checks, and UpdateMessages then inspects the
            ' result. Any exception is logged and turned into a single error message instead of
            ' being thrown.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages) 'remove this line if you want the default code
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim pMessages As IGPMessages = New GPMessages
            pMessages.AddError(2, ex.ToString)
            Return pMessages
        End Try

    End Function

#End Region

#Region "IGPFunction Members"

    ''' <summary>
    ''' Like the other IGPFunction members, this getter is empty and returns Nothing; the members
    ''' with bodies simply forward to their IGPFunction2 counterparts.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Me.Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Me.GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    ''' <summary>
    ''' The function has no body, so it returns the Boolean default, False, unlike IsLicensed.
    ''' </summary>
    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
    End Function

    ''' <summary>
    ''' The getter is empty, so it returns Nothing instead of m_metaDataFile.
    ''' </summary>
    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' The getter is empty, so it returns Nothing; parameters come only from ParameterInfo.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
        End Get
    End Property

    ''' <summary>
    ''' The incoming messages are cast to IGPMessage and checked for an error, and no messages are
    ''' added. Any exception, including a failed cast, is logged and dropped, so Validate still
    ''' returns its messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.UpdateMessages
        Try
            'add your own validate 'skip in favor of the standard validate
            Dim pGpMsg As IGPMessage = Messages
            If pGpMsg.IsError Then
                Exit Try
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.UpdateParameters
        Try
            ' On the first call, m_iInitTool switches to 0 and the parameters are rebuilt from the
            ' configuration, which also creates m_gpUtilities.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If m_parameters IsNot Nothing Then
                    Dim iCnt As Integer = m_parameters.Count
                    Dim i As Integer
                    ' Defaults are copied position by position until the first value that already
                    ' has text. For example, if parameter 0 is empty and parameter 1 is filled,
                    ' only parameter 0 gets its default and every later parameter keeps its own
                    ' value.
                    For i = 0 To iCnt - 1 Step 1
                        Dim gpParamsValue As IGPValue
                        Dim gpParamsParameter As IGPParameter3
                        Dim gpInParamsparameter As IGPParameter
                        Dim gpInParamsValue As IGPValue
                        ' The loop runs over m_parameters.Count, so paramvalues needs at least
                        ' that many elements.
                        gpParamsParameter = paramvalues.Element(i)
                        gpParamsValue = m_gpUtilities.UnpackGPValue(gpParamsParameter)
                        If gpParamsValue.GetAsText() <> "" Then
                            Exit For
                        End If
                        gpInParamsparameter = m_parameters.Element(i)
                        gpInParamsValue = m_gpUtilities.UnpackGPValue(gpInParamsparameter)
                        gpParamsValue.SetAsText(gpInParamsValue.GetAsText)
                        m_gpUtilities.PackGPValue(gpParamsValue, gpParamsParameter)
                    Next
                End If
            End If
            ' From this point the stored set is the caller's array itself, so Validate hands the
            ' same array to InternalValidate twice.
            m_parameters = paramvalues
            Dim oWaterElevationEditable As IGPParameterEdit
            ' The water level option is enabled again on every update, whatever its value.
            oWaterElevationEditable = paramvalues.Element(m_waterLevelOpType)
            oWaterElevationEditable.Enabled = True

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The function has no body, so it returns Nothing; only Validate performs validation.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
    End Function
#End Region

End Class
