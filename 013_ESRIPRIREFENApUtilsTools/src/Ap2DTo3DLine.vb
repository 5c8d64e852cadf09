' Implements an ArcGIS geoprocessing tool that turns 2D line features into a Z- and M-enabled 3D
' line feature class, using point features that carry a TSVALUE field and a raster, and hands the
' geometry work to ApConfigGPT.Make3DLine. ParameterInfo defines six parameters in a fixed order,
' and the index fields record those positions for Execute and UpdateParameters to read.
' m_iInitTool switches ParameterInfo between a cached list of plain defaults and a list resolved
' from the ArcHydroTools.xml configuration. Validate builds the parameters on its first call and
' lets UpdateParameters switch to configuration mode and fill empty leading values before
' validating. Execute resolves the layers from the parameter values, empties and refills the
' output, writes its path back and can add it to the map with the new features selected. Members
' ending in 1 are not bound to the interface, and several of them forward to their interface
' counterparts.
#Region "Imports"

Imports ESRI.PRIREFEN.ApFramework
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System
Imports System.IO


Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

#End Region

''' <summary>
''' ComClass registers the tool for COM with its class, interface and event GUIDs, which the
''' geoprocessing framework needs in order to create it.
''' </summary>
<ComClass("1d37c484-9761-4983-8cde-04c2dc948980", "e3ccf44e-1605-457b-94ae-06b3624e50e9", "304051de-faa6-442a-b120-569b7ba52957")> _
Public Class Ap2DTo3DLine
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Dim m_metaDataFile As String = "PointTSValueto3DLine_archydro.xml"
    ''' <summary>
    ''' HelpContext returns this ID together with HelpFile to locate the tool's help topic.
    ''' </summary>
    Dim m_helpContextID As Long = 60050002

    Dim m_apUtils As ApUtilsGen
    Dim m_os As File
    Private m_ahdName As String
    Private m_configNodeName As String
    Private m_ahProjName As String

    Dim m_geoProcessor As IGeoProcessor2 = New GeoProcessor

    'PointTSValueto3DLineZM
    'in_point_features;in_line_features;in_raster_raster;out_line3D_features

    Dim m_parameters As IArray
    ''' <summary>
    ''' Caches the default parameter list built while m_iInitTool is non-zero, so ParameterInfo can
    ''' return the same array on later reads.
    ''' </summary>
    Dim m_parametersInit As IArray

    ''' <summary>
    ''' These positions must match the order in which ParameterInfo adds parameters: point, 2D line,
    ''' raster, 3D output, water-level type and then the transfer flag. ParameterInfo reassigns the
    ''' first four. The last two are only ever set here, so reordering ParameterInfo means changing
    ''' them too.
    ''' </summary>
    Dim m_PointZIndex As Integer = 0
    Dim m_Line2DIndex As Integer = 1
    Dim m_HydroDEMIndex As Integer = 2
    Dim m_Line3DZMIndex As Integer = 3
    Dim m_waterLevelOpType As Integer = 4
    Dim m_TransferWaterLevel As Integer = 5

    Dim m_apProgMgr As ApProgworkMgr
    Dim m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' Any non-zero value means the tool has not been initialized against the configuration yet.
    ''' UpdateParameters sets it to 0, and from then on ParameterInfo builds parameters from the
    ''' configured layers and skips the cache.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Point TSValue to 3D Line"
        End Get
    End Property

    ''' <summary>
    ''' Reports failures through message as error code 2 instead of throwing. Errors from helper
    ''' calls arrive in sError and jump to errHandler, and exceptions land in the outer Catch.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            'make sure everything is inited

            Dim results As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim severity As Integer = results.MaxSeverity

            ' Reuses the program manager of the open map and records the map's project element
            ' name. Without a map, a new manager loads ArcHydroTools.xml from the application path
            ' and keeps the returned configuration node name for the lookups below.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The parameters are read by the index fields, so the order here depends on
            ' ParameterInfo.
            Dim parameter As IGPParameter = paramvalues.Element(m_PointZIndex)
            Dim gpValuePT As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(m_Line2DIndex)
            Dim gpValueLN As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(m_HydroDEMIndex)
            Dim gpValueDEM As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            parameter = paramvalues.Element(m_Line3DZMIndex)
            Dim gpValueLN3DZM As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            Dim ip2DLayer As IFeatureLayer
            Dim il2DLayer As IFeatureLayer
            Dim iRLayer As IRasterLayer
            Dim il3DLayer As IFeatureLayer

            Dim sError As String = ""

            'get the input layers
            Dim ListAppanel As ApLayers = New ApLayers()
            Dim pApLayer As ApLayer
            Dim inputvals As Hashtable = New Hashtable
            pApLayer = ListAppanel.Create("Point", True)
            With pApLayer.Fields
                ' The input points must already hold a double TSVALUE field. TSDESC is optional.
                Dim pApField As ApField = .Create("TSVALUE", ApField.ApFieldMustExist.Mandatory, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSDESC", ApField.ApFieldMustExist.NotMandatory, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
            End With
            ListAppanel.Add(pApLayer, pApLayer.TagName)
            ' inputvals is keyed by the same tag as the layer description, which is how
            ' GetApLayersByGPValueCollection pairs each description with the value the user
            ' supplied.
            inputvals.Add(pApLayer.TagName, gpValuePT)

            pApLayer = ListAppanel.Create("Line", True)
            With pApLayer.Fields
                ' The four Z fields are added to the 2D lines when they are missing, so the input
                ' line class can be changed by this run.
                Dim pApField As ApField = .Create("FROMZ", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FROMZPCT", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TOZ", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TOZPCT", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
            End With
            ListAppanel.Add(pApLayer, pApLayer.TagName)
            inputvals.Add(pApLayer.TagName, gpValueLN)

            ' The raster has no field rules and must already exist.
            pApLayer = ListAppanel.Create("Raster", True, ApLayer.ApLayerType.ENUM_RASTER_LAYER, ApLayer.ApLayerCreation.mustexist)
            ListAppanel.Add(pApLayer, pApLayer.TagName)
            inputvals.Add(pApLayer.TagName, gpValueDEM)

            ' The output is a polyline class that is created in a geodatabase when absent and must
            ' carry both Z and M. TSDESC is added as a 20-character string.
            pApLayer = ListAppanel.Create("Line3DZM", False, ApLayer.ApLayerType.ENUM_FEATURE_LAYER, ApLayer.ApLayerCreation.createGeodatabase, Nothing, esriGeometryType.esriGeometryPolyline)
            pApLayer.hasZ = ApLayer.ApHas.mustexist
            pApLayer.hasM = ApLayer.ApHas.mustexist
            pApLayer.CanCreate = ApLayer.ApLayerCreation.createGeodatabase
            With pApLayer.Fields
                Dim pApField As ApField = .Create("FROMZ", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TOZ", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSDESC", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeString, "TSDESC", "TSDESC", 20)
                .Add(pApField, pApField.TagName)
            End With
            ListAppanel.Add(pApLayer, pApLayer.TagName)
            inputvals.Add(pApLayer.TagName, gpValueLN3DZM)

            ' The spatial reference comes from the 2D line input. If that value is not an
            ' IDEGeoDataset, the cast throws and the outer Catch reports it.
            Dim pSpatRef As ISpatialReference = CType(gpValueLN, IDEGeoDataset).SpatialReference
            Dim outputvals As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ListAppanel, inputvals, sError, pSpatRef, "", False)
            If sError <> "" Then GoTo errHandler
            If sError <> "" Then GoTo errHandler

            ' Results are fetched by the same tags that were used to build ListAppanel.
            pApLayer = outputvals.GetApLayerByTagName("Point")
            ip2DLayer = pApLayer.pLayer

            pApLayer = outputvals.GetApLayerByTagName("Line")
            il2DLayer = pApLayer.pLayer

            pApLayer = outputvals.GetApLayerByTagName("Raster")
            iRLayer = pApLayer.pLayer

            pApLayer = outputvals.GetApLayerByTagName("Line3DZM")
            il3DLayer = pApLayer.pLayer

            'delete the features on the line3DZM if exists.
            Try
                ' A Nothing filter makes DeleteSearchedRows remove every row, so each run starts
                ' from an empty output. A failure here only adds a warning and a log entry, and
                ' the run continues with any old rows still in place.
                CType(il3DLayer.FeatureClass, ITable).DeleteSearchedRows(Nothing)
            Catch ex As Exception
                message.AddWarning("Error try deleting the existing features on " & il3DLayer.Name & ", " & ex.ToString)
                ApConfigBasic.write2Log("Ap2DTo3DLine,-219 " + ex.ToString, False)
            End Try

            Dim laryOIDs As New Generic.List(Of Integer)
            Dim ioDebugLevel As Integer
            Dim iWaterLevelType As ApConfigGPT.WaterLevelOpType
            Dim sDebugLevel As String


            'get debug level
            sDebugLevel = ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", "")
            If Integer.TryParse(sDebugLevel, ioDebugLevel) = False Then
                ioDebugLevel = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = ioDebugLevel
            End If

            'get water condition parameter
            m_parameters = paramvalues
            ' WLVL_NONE is the default when the optional water-level parameter is empty.
            ' gpValueDEM is reused here to hold that parameter's value, not the raster.
            iWaterLevelType = ApConfigGPT.WaterLevelOpType.WLVL_NONE
            parameter = paramvalues.Element(m_waterLevelOpType)
            gpValueDEM = m_gpUtilities.UnpackGPValue(parameter)

            Dim sWaterLevelType As String
            If gpValueDEM Is Nothing = False AndAlso gpValueDEM.IsEmpty = False Then
                sWaterLevelType = gpValueDEM.GetAsText()
                ' The parameter text is an enum member name, because ParameterInfo built the
                ' choices from the names of WaterLevelOpType.
                iWaterLevelType = ApConfigBasic.EnumGetValue(GetType(ApConfigGPT.WaterLevelOpType), sWaterLevelType)
            End If


            'get WaterLevelTransfer
            Dim bTransferWaterLevel As Boolean
            bTransferWaterLevel = False
            m_parameters = paramvalues
            parameter = paramvalues.Element(m_TransferWaterLevel)
            Dim gpValueOutHeight As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            Dim sHeight As String
            If gpValueOutHeight Is Nothing = False AndAlso gpValueOutHeight.IsEmpty = False Then
                sHeight = gpValueOutHeight.GetAsText()
                ' Boolean.TryParse accepts only "True" or "False" in any letter case. Any other
                ' text, such as "Yes", leaves the flag False.
                If Boolean.TryParse(sHeight, bTransferWaterLevel) = False Then
                    bTransferWaterLevel = False
                End If
                ' Writes the normalized value back, so the parameter ends up holding "True" or
                ' "False".
                gpValueOutHeight.SetAsText(CStr(bTransferWaterLevel)) 'update with boolean value
            End If

            ' Returns the object IDs of the features written to the 3D layer, which are used below
            ' to select them. The field names passed here are the ones the helper reads from the
            ' inputs.
            laryOIDs = ApConfigGPT.Make3DLine(il2DLayer, il3DLayer, ip2DLayer, "TSVALUE", iRLayer, "HYDROID", "NEXTDOWNID", iWaterLevelType, bTransferWaterLevel, 0.99, message, sError, ioDebugLevel)
            If sError <> "" Then GoTo errHandler
            parameter = paramvalues.Element(m_Line3DZMIndex)
            ' The output parameter gets the full feature class path, so the result reports where
            ' the data was written.
            parameter.Value.SetAsText(pApLayer.FullDataPathFC)

            If m_gpUtilities.CanAddToMap Then

                Try
                    'get the data type gp value
                    Dim outLayerType As IGPDataType = New GPFeatureLayerType
                    ' Wraps the output path as a feature layer value and packs it into the output
                    ' parameter before it is added to the map.
                    Dim outLayer As IGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, outLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outLayer, parameter)

                    m_gpUtilities.AddToMap(outLayer, pApLayer.Name, False, Nothing)
                    Dim ilCount As Integer = laryOIDs.Count
                    ' Selection is applied only when features were written and the tool runs
                    ' inside ArcMap.
                    If ilCount > 0 AndAlso ApConfigGP.IsArcMap Then
                        If ApConfigWork.apProgMgr Is Nothing = False AndAlso ApConfigWork.apProgMgr.pMap Is Nothing = False Then
                            ' Looks up a layer with the output's name in the current map. If none
                            ' is found, iSelFr is Nothing, the selection is skipped, and the view
                            ' is still refreshed.
                            il3DLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(ApConfigWork.apProgMgr.pMap, pApLayer.Name, False)
                            Dim iSelFr As IFeatureSelection = il3DLayer
                            If iSelFr Is Nothing = False Then
                                iSelFr.Clear()
                                Dim pSelSet As ISelectionSet = iSelFr.SelectionSet
                                ' Each object ID returned by Make3DLine is added to the layer's
                                ' selection set after the previous selection was cleared.
                                For Each ilCount In laryOIDs
                                    pSelSet.Add(ilCount)
                                Next
                            End If

                            CType(ApConfigWork.apProgMgr.pMap, IActiveView).Refresh()
                        End If
                    End If
                    If message Is Nothing = False Then
                        message.AddMessage("Applying selection on " & pApLayer.Name & " layer.")
                    End If

                Catch ex As Exception
                    ' Continue even if it fails to add to map 
                    If message Is Nothing = False Then
                        message.AddMessage(ex.ToString())
                    End If
                End Try
            End If

            Exit Sub
' Reached only through GoTo when a helper call filled sError, and that text becomes the error
' message.
errHandler:
            message.AddError(2, sError)
            Exit Sub
        Catch ex As Exception
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Resolves the function name through the tool factory using the fixed tool name. On
            ' failure it shows a message box and returns Nothing.
            Dim pFun As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pFName As ESRI.ArcGIS.esriSystem.IName = Nothing
            Try

                Dim toolName As String = "PointTSValueto3DLine"
                pFName = pFun.GetFunctionName(toolName)

            Catch ex As Exception
                pFName = Nothing
                MsgBox("PointTSValueto3DLine FullName: " & ex.ToString)
            End Try
            Return pFName
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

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
    ''' Always returns True, so no license check is made.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        Return True

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "PointTSValueto3DLine"
        End Get
    End Property

    ''' <summary>
    ''' Runs in two modes. When m_iInitTool is 0, layers are looked up in the configuration and the
    ''' list is rebuilt on every read. Otherwise a list with plain default layer settings is built
    ''' once and then cached.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim p As IArray = New ESRI.ArcGIS.esriSystem.Array
            Dim pParENameEdit As IGPParameterEdit3 = New GPParameterClass
            Dim pParEName As IGPParameterEdit3 = New GPParameterClass

            Try
                Dim pApLayer As ApLayer
                Dim outTagName As String
                Dim pDomain As IGPDomain
                Dim pParEdit As IGPParameterEdit

                ' In configuration mode, the GP utilities and the program manager are set up here.
                ' Validate and UpdateParameters rely on m_gpUtilities existing after this runs.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities

                    End If

                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit Is Nothing = False Then
                    Return m_parametersInit
                End If
                pApLayer = Nothing
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", outTagName, True, ApLayer.ApLayerType.ENUM_FEATURE_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.notrequired, ApLayer.ApHas.notrequired, Nothing)
                End If
                ' Used when the tool is not yet initialized or the configuration has no matching
                ' layer. It gives a plain layer description with a fixed name and geometry.
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer()
                    pApLayer.Name = "Point"
                    pApLayer.LayerType = ApLayer.ApLayerType.ENUM_FEATURE_LAYER
                    pApLayer.ShapeType = esriGeometryType.esriGeometryPoint
                End If
                ' When the description is only the tag name, a readable label replaces it for the
                ' dialog.
                If pApLayer.TagName = pApLayer.Desc Then
                    pApLayer.Desc = "Point"
                End If
                pParENameEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_point_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                p.Add(pParENameEdit)
                m_PointZIndex = 0
                pApLayer = Nothing
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", outTagName, True, ApLayer.ApLayerType.ENUM_ANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.notrequired, ApLayer.ApHas.notrequired, Nothing)
                End If
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer()
                    pApLayer.Name = "Line"
                    pApLayer.LayerType = ApLayer.ApLayerType.ENUM_FEATURE_LAYER
                    pApLayer.ShapeType = esriGeometryType.esriGeometryLine
                End If
                If pApLayer.TagName = pApLayer.Desc Then
                    pApLayer.Desc = "Line"
                End If
                pParENameEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                p.Add(pParENameEdit)
                m_Line2DIndex = 1
                pApLayer = Nothing
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Raster", outTagName, True, ApLayer.ApLayerType.ENUM_ANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.notrequired, ApLayer.ApHas.notrequired, Nothing)
                End If
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer()
                    pApLayer.Name = "Raster"
                    pApLayer.LayerType = ApLayer.ApLayerType.ENUM_RASTER_LAYER
                End If
                ' The raster label is always "Raster", whatever the configuration holds.
                pApLayer.Desc = "Raster"
                ' The raster parameter is optional. Execute still unpacks it at m_HydroDEMIndex.
                pParENameEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_raster_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                p.Add(pParENameEdit)
                m_HydroDEMIndex = 2
                pApLayer = Nothing
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3DZM", outTagName, True, ApLayer.ApLayerType.ENUM_FEATURE_LAYER, esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.mustexist, ApLayer.ApHas.mustexist, Nothing)
                End If
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer()
                    pApLayer.Name = "Line3DZM"
                    pApLayer.LayerType = ApLayer.ApLayerType.ENUM_FEATURE_LAYER
                    pApLayer.ShapeType = esriGeometryType.esriGeometryPolyline
                End If
                If pApLayer.TagName = pApLayer.Desc Then
                    pApLayer.Desc = "3D Line"
                End If
                ' These Z, M and creation rules are set even on a configured layer, so the output
                ' parameter always demands a Z- and M-enabled polyline that can be created in a
                ' geodatabase.
                pApLayer.HasZ = ApLayer.ApHas.mustexist
                pApLayer.HasM = ApLayer.ApHas.mustexist
                pApLayer.CanCreate = ApLayer.ApLayerCreation.createGeodatabase
                pParEName = ApConfigGP.GetGPParameterFromApLayer(outTagName, pApLayer, "out_line3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                p.Add(pParEName)
                m_Line3DZMIndex = 3

                'get the WaterLevelOpType
                Dim aryTypeName As System.Array, aryTypeValue As System.Array
                ' The choices are the enum member names, and the first name becomes the default,
                ' so the enum must have at least one member.
                ApConfigBasic.EnumsGet(GetType(ApConfigGPT.WaterLevelOpType), aryTypeName, aryTypeValue)

                Dim aryString As List(Of String) = New List(Of String)
                For Each sString As String In aryTypeName
                    aryString.Add(sString)
                Next

                pDomain = ApConfigGP.ReturnStringCodeValueDomain(aryString.ToArray)
                pParEdit = ApConfigGP.GetGPParameterStringDomain(pDomain, aryString(0), "WaterLevelOPType", "Water level at confluence is computed using", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)

                p.Add(pParEdit)

                ' The Yes/No domain is placed on a GPBooleanType parameter, whose text Execute
                ' parses with Boolean.TryParse.
                pDomain = ApConfigGPT.ReturnBooleanDomain("Yes", "No")

                pParEdit = New GPParameterClass()
                pParEdit.Name = "WaterLevelCheck"
                pParEdit.DisplayName = "Estimate Water Level on Rivers with zero gauge stations."
                pParEdit.DataType = New GPBooleanType
                pParEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParEdit.Domain = pDomain
                p.Add(pParEdit)
                If m_iInitTool = 0 Then
                    ' The initial value is given only in configuration mode. In the cached default
                    ' list the parameter starts without a value.
                    pParEdit.Value = m_gpUtilities.CreateParameterValue(CStr(False), New GPBooleanType, esriGPParameterDirection.esriGPParameterDirectionInput)
                End If


                If m_iInitTool = 0 Then
                    Return p
                Else
                    m_parametersInit = p
                    Return m_parametersInit
                End If

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False)
                p = Nothing
            Finally
                ' Forces a full collection and waits for pending finalizers every time the
                ' property is read, including the early returns, because Finally runs after
                ' Return.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            ' This is reached only when an exception was logged, and then returns Nothing rather
            ' than the parameters added before the failure.
            Return p
        End Get
    End Property

    ''' <summary>
    ''' m_parameters is filled on the first call. Later calls compare paramvalues against whatever
    ''' array UpdateParameters or Execute last stored there.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As _
               ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            ' On the first call m_iInitTool is still non-zero, so this gets the cached default
            ' list.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Parameters are updated before InternalValidate, so validation checks the updated
            ' values. On an exception the error is logged and returned as an error message.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim results As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' results is always returned, whether or not UpdateMessages changes it.
            UpdateMessages(paramvalues, envMgr, results)

            Return results
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try


    End Function
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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

    ''' <summary>
    ''' No Return is given, so this yields the Boolean default False, unlike IsLicensed.
    ''' </summary>
    Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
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

    ''' <summary>
    ''' Leaves results unchanged: it returns early on errors and adds no messages otherwise.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then

                Return

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'make sure m_parameters is initialized properly
            'because updateParameters() is called before
            'initializeParameters(), all the parameters returned as
            'a null
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                Dim i As Integer
                If (Not m_parameters Is Nothing) Then

                    'the parameters have not been initialized yet
                    For i = 0 To m_parameters.Count - 1
                        Dim parameterT As IGPParameter3 = paramvalues.Element(i)
                        Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(parameterT)

                        ' Stops at the first parameter that already has text. Only the empty
                        ' parameters before it get defaults. For example, if parameters 0 and 1
                        ' are empty and 2 has a value, 0 and 1 are filled and 2 onward is left
                        ' alone.
                        If gpValue.GetAsText() <> "" Then Exit For
                        Dim parameter As IGPParameter = m_parameters.Element(i)
                        Dim gpValuex As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

                        ' Copies the configured default's text into the user's value and packs it
                        ' back, so the dialog shows the default.
                        gpValue.SetAsText(gpValuex.GetAsText())
                        m_gpUtilities.PackGPValue(gpValue, parameterT)
                    Next
                End If
            End If
            ' From here on m_parameters refers to the caller's live array, so Validate's
            ' InternalValidate compares paramvalues with itself.
            m_parameters = paramvalues

            ' Re-enables the water-level parameter on every update.
            CType(paramvalues.Element(m_waterLevelOpType), IGPParameterEdit).Enabled = True

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

End Class
