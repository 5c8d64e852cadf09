' Defines an ArcGIS geoprocessing tool that builds unit-patch polygons from a functional-patch
' polygon layer and a suitability raster. ParameterInfo builds seven parameters: three layer
' parameters, taken from the ArcHydroTools.xml configuration or from built-in defaults, and then
' minimum volume, maximum radius, minimum radius and shift count. It stores each layer's array
' position in that layer's Index, which Validate, UpdateParameters and Execute use to read values
' back. Validate calls UpdateParameters when values change, and UpdateParameters caches the last
' raster and volume and suggests radii from the raster mean. Execute unpacks the values, creates
' the output feature dataset, passes the work to ApConfig.DoUnitPatch60R and packs the result into
' the output parameter. cApLayers and m_gpUtilities are filled by ParameterInfo, so it must run
' before the other calls.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports System.Xml
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The tool's registered name is CreateUnitPatchByStencilMethod, and FullName looks up the same
''' string in the factory, so the two must change together.
''' </summary>
Public Class AHCreateUnitPatchByStencilMethod
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Dim m_metaDataFile As String = "AHCreateUnitPatchByStencilMethod.xml"
    ''' <summary>
    ''' Stored as Long but narrowed with CInt when HelpContext returns it.
    ''' </summary>
    Dim m_helpContextID As Long = 60050010
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo on first use. UpdateParameters then replaces it with
    ''' the live values array, so later InternalValidate calls compare against the most recent
    ''' values passed in.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Either taken from the current map's configuration or loaded from ArcHydroTools.xml in
    ''' ParameterInfo. Execute uses it without a null check.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_ahdName As String
    Dim m_ahProjName As String
    ''' <summary>
    ''' Execute only reads this instance's AddOutputsToMap when deciding whether to add the output
    ''' to the map; the tools themselves run on a separate GeoProcessor created in Execute.
    ''' </summary>
    Dim m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Still Nothing on the first GetProgMgrInMap call, and assigned only when the manager has to
    ''' be loaded from the XML file.
    ''' </summary>
    Dim m_configNodeName As String

    ' parameter definition
    'Fit layer is unique, but others will depend on the layer of interest... only minimum volume is supported here.
    'We might be able to do some geoprocessing to make the search speed faster.
    Dim m_iInitTool As Integer = -9999
    Dim m_EFMHDIndex As Integer = 2
    ''' <summary>
    ''' ParameterInfo reassigns these four numeric indexes to 3 through 6 after adding the three
    ''' layer parameters at 0 through 2. They must follow the order of the Add calls there.
    ''' </summary>
    Dim m_MinVolumeIndex As Integer = 3
    Dim m_MaxRadiusIndex As Integer = 4
    Dim m_MinRadiusIndex As Integer = 5
    Dim m_NumShiftIndex As Integer = 6
    ''' <summary>
    ''' The empty string and the negative sentinel in the next line make the first UpdateParameters
    ''' call count as a change of raster and of volume.
    ''' </summary>
    Dim m_LastFitLayer As String = ""
    Dim m_LastMinVolume As Double = -9999
    ''' <summary>
    ''' Stays at -9999 until a suitability raster decodes. UpdateParameters skips the radius
    ''' suggestion while this value is not positive.
    ''' </summary>
    Dim m_CellSize As Double = -9999

    ''' <summary>
    ''' The tool's layer definitions, keyed by TagName, each holding its parameter position in
    ''' Index. Execute unpacks a value for every entry, so each layer here must also have a
    ''' parameter.
    ''' </summary>
    Dim cApLayers As ApLayers
    Dim i As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CreateUnitPatchByStencilMethod"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Create Unit Patch By Stencil Method"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Try
                ' Any failure of the factory lookup is swallowed, and the property then returns
                ' Nothing.
                FullName = CType(CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("CreateUnitPatchByStencilMethod"), ESRI.ArcGIS.esriSystem.IName)
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made; the tool reports itself as licensed unconditionally.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Each read builds a new array and sets every layer's Index again. When the
            ' configuration supplies layers, it also replaces cApLayers, so rereading resets the
            ' definitions that Execute relies on.
            ParameterInfo = New ESRI.ArcGIS.esriSystem.Array
            Try
                ' Created lazily here; Validate, UpdateParameters and Execute all call
                ' m_gpUtilities and depend on this step having run.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilities
                End If
                ' Prefers a program manager attached to the current map. If there is none, it
                ' loads ArcHydroTools.xml from the application path and takes the node name that
                ' LoadXml returns.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name comes from the map element and is later used to resolve
                    ' layers in GetApLayer and GetApLayersByGPValueCollection.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' default fields
                Dim aFields As ApFields = New ApFields
                Dim aField As ApField
                aField = New ApField
                aField.Name = "ZoneID"
                aField.FieldType = esriFieldType.esriFieldTypeInteger
                aFields.Add(aField, aField.TagName)

                aField = New ApField
                aField.Name = "FEATUREID"
                aField.FieldType = esriFieldType.esriFieldTypeInteger
                aFields.Add(aField, aField.TagName)

                aField = New ApField
                aField.Name = "ValueSum"
                aField.FieldType = esriFieldType.esriFieldTypeDouble
                aFields.Add(aField, aField.TagName)

                aField = New ApField
                aField.Name = "IsValid"
                aField.FieldType = esriFieldType.esriFieldTypeInteger
                aFields.Add(aField, aField.TagName)

                ' get user input from config file
                Dim aParamNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "CreateUnitPatchByStencilMethod", "ApLayers[@TagName='DATALAYERS']")
                If (aParamNode IsNot Nothing) Then
                    Dim aApLayers As ApLayers = m_apProgMgr.GetApLayers(aParamNode)
                    '' put into the gis function layer
                    cApLayers = New ApLayers
                    If (aApLayers IsNot Nothing) Then
                        For Each alyr As ApLayer In aApLayers.Values
                            Dim apl As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, alyr.TagName)
                            If apl IsNot Nothing Then
                                cApLayers.Add(apl, apl.TagName)
                            End If
                        Next
                    End If
                End If
                ' When the configuration yields no layers, the defaults for all three layers are
                ' used instead.
                If (cApLayers Is Nothing) OrElse (cApLayers.Count = 0) Then
                    cApLayers = New ApLayers
                    ' default
                    Dim aLayer As ApLayer
                    aLayer = New ApLayer
                    aLayer.TagName = "FunctionalPatch"
                    aLayer.LayerType = ApLayer.ApLayerType.APPOLYGONLAYER ' feature layer
                    aLayer.ShapeType = esriGeometryType.esriGeometryPolygon
                    aLayer.Name = aLayer.TagName
                    aLayer.Desc = "Functional Patch Polygon:"
                    With aLayer.Fields
                        .Add(aFields.GetApFieldByTagName("ZoneID"), "ZoneID")
                        .Add(aFields.GetApFieldByTagName("ValueSum"), "ValueSum")
                        .Add(aFields.GetApFieldByTagName("IsValid"), "IsValid")
                    End With
                    cApLayers.Add(aLayer, aLayer.TagName)

                    aLayer = New ApLayer
                    aLayer.TagName = "FITGRID"
                    aLayer.LayerType = ApLayer.ApLayerType.APRASTERLAYER ' raster layer but with single band
                    aLayer.Desc = "Suitability Raster:"
                    cApLayers.Add(aLayer, aLayer.TagName)

                    aLayer = New ApLayer
                    aLayer.TagName = "UnitPatch"
                    aLayer.LayerType = ApLayer.ApLayerType.APPOLYGONLAYER ' feature layer
                    aLayer.ShapeType = esriGeometryType.esriGeometryPolygon
                    aLayer.Name = aLayer.TagName
                    aLayer.Desc = "Unit Patch:"
                    With aLayer.Fields
                        .Add(aFields.GetApFieldByTagName("ZoneID"), "ZoneID")
                        .Add(aFields.GetApFieldByTagName("FEATUREID"), "FEATUREID")
                        .Add(aFields.GetApFieldByTagName("ValueSum"), "ValueSum")
                        .Add(aFields.GetApFieldByTagName("IsValid"), "IsValid")
                    End With
                    cApLayers.Add(aLayer, aLayer.TagName)
                End If

                ' Each required layer is looked up again and created if missing, so a
                ' configuration that lists only some of them still produces all three parameters.
                ' For example, if only FITGRID is configured, FunctionalPatch and UnitPatch are
                ' created here.
                Dim xAlyr As ApLayer
                xAlyr = cApLayers.GetApLayerByTagName("FunctionalPatch")
                If (xAlyr Is Nothing) Then
                    xAlyr = New ApLayer
                    xAlyr.TagName = "FunctionalPatch"
                    xAlyr.LayerType = ApLayer.ApLayerType.APPOLYGONLAYER ' feature layer
                    xAlyr.ShapeType = esriGeometryType.esriGeometryPolygon
                    xAlyr.Name = xAlyr.TagName
                    xAlyr.Desc = "Functional Patch Polygon:"
                    With xAlyr.Fields
                        .Add(aFields.GetApFieldByTagName("ZoneID"), "ZoneID")
                        .Add(aFields.GetApFieldByTagName("ValueSum"), "ValueSum")
                        .Add(aFields.GetApFieldByTagName("IsValid"), "IsValid")
                    End With
                    cApLayers.Add(xAlyr, xAlyr.TagName)
                End If

                Dim aParam As IGPParameterEdit3
                ' ForInput is set before the parameter is built so that it is created as an input.
                ' Index 0 matches the parameter's position in the array.
                xAlyr.ForInput = True
                aParam = ApConfigGP.GetGPParameterFromApLayer("", xAlyr, xAlyr.TagName)
                ParameterInfo.Add(aParam)
                xAlyr.Index = 0

                xAlyr = cApLayers.GetApLayerByTagName("FITGRID")
                If (xAlyr Is Nothing) Then
                    xAlyr = New ApLayer
                    xAlyr.TagName = "FITGRID"
                    xAlyr.LayerType = ApLayer.ApLayerType.APRASTERLAYER ' raster layer but with single band
                    xAlyr.Desc = "Suitability Raster"
                    cApLayers.Add(xAlyr, xAlyr.TagName)
                End If
                xAlyr.ForInput = True
                aParam = ApConfigGP.GetGPParameterFromApLayer("", xAlyr, xAlyr.TagName)
                ParameterInfo.Add(aParam)
                xAlyr.Index = 1

                ' get layer specific definition
                Dim dataLocation As String = m_apProgMgr.GetVectorLocation(m_configNodeName)
                xAlyr = cApLayers.GetApLayerByTagName("UnitPatch")
                If xAlyr Is Nothing Then
                    xAlyr = New ApLayer
                    xAlyr.TagName = "UnitPatch"
                    xAlyr.LayerType = ApLayer.ApLayerType.APPOLYGONLAYER
                    xAlyr.ShapeType = esriGeometryType.esriGeometryPolygon
                    xAlyr.Name = xAlyr.TagName
                    xAlyr.Desc = "Unit Patch"
                    With xAlyr.Fields
                        .Add(aFields.GetApFieldByTagName("ZoneID"), "ZoneID")
                        .Add(aFields.GetApFieldByTagName("FEATUREID"), "FEATUREID")
                        .Add(aFields.GetApFieldByTagName("ValueSum"), "ValueSum")
                        .Add(aFields.GetApFieldByTagName("IsValid"), "IsValid")
                    End With
                    cApLayers.Add(xAlyr, xAlyr.TagName)
                End If
                xAlyr.ForInput = False
                ' The output layer is marked as new-layer only and takes position 2.
                xAlyr.CanCreate = ApLayer.ApLayerCreation.NEW_LAYER 'make this only create
                aParam = ApConfigGP.GetGPParameterFromApLayer(dataLocation, xAlyr, xAlyr.TagName)
                ParameterInfo.Add(aParam)
                xAlyr.Index = 2

                ' Each numeric index field is set to the position just added. The shift count is
                ' declared here as a double but is read as an integer by Execute and
                ' UpdateParameters.
                aParam = ApConfigGP.GetGPParameterDouble(0, 0, "minimumPatchVolume", "Minimum patch index volume", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, m_iInitTool)
                ParameterInfo.Add(aParam)
                m_MinVolumeIndex = 3

                aParam = ApConfigGP.GetGPParameterDouble(0, 0, "patchMaxRadius", "Unit Patch's Max Radius", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, m_iInitTool)
                ParameterInfo.Add(aParam)
                m_MaxRadiusIndex = 4

                aParam = ApConfigGP.GetGPParameterDouble(0, 0, "patchMinRadius", "Unit Patch's Min Radius", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, m_iInitTool)
                ParameterInfo.Add(aParam)
                m_MinRadiusIndex = 5

                aParam = ApConfigGP.GetGPParameterDouble(0, 0, "numberOfShift", "Number of Search Shifts", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, m_iInitTool)
                ParameterInfo.Add(aParam)
                m_NumShiftIndex = 6


            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                ' On failure the error is logged and the property returns Nothing, so the tool
                ' exposes no parameters.
                ParameterInfo = Nothing
            Finally
                ' Forcing a collection and waiting for finalizers lets the COM wrappers created
                ' while building the parameters be released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter definitions are built only on the first call and cached after that.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo
            End If
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' InternalValidate checks the values against m_parameters. UpdateMessages then gets a
            ' chance to add tool-specific messages, and it exits early if an error is already
            ' present.
            Dim goodparam As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'This adds tool specific warnings and errors
            UpdateMessages(paramvalues, envMgr, goodparam)
            Return goodparam
        Catch ex As Exception
            ' On an exception this returns the error as a message after logging.
            ApConfig.Write2Log(ex.ToString())
            ' Errors are returned as a fresh message set instead of being thrown, so the dialog
            ' shows the failure.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim startTime As Long = DateTime.Now.Ticks  ' Measures start time of this functions
        ' execute
        Dim strMessage As String
        Dim lStatus As Boolean
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Dim pGeoProcessor As IGeoProcessor = Nothing
        Dim bolOverWriteOutput As Boolean
        Dim bAddToMap As Boolean
        Dim sSnapRaster As String
        Try
            Dim xAlyr As ApLayer

            Dim iAppDebugLevel As Integer
            ' A ProgDebug program parameter that parses as an integer overrides the global debug
            ' level; otherwise the existing level is kept. Bit 2 of this level turns on the layer
            ' listing below.
            If Integer.TryParse(ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", ""), iAppDebugLevel) Then
                ApConfig.AppDebugLevel = iAppDebugLevel
            Else
                iAppDebugLevel = ApConfig.AppDebugLevel
            End If

            ' Get parameters
            Dim dataLocation As String = m_apProgMgr.GetVectorLocation(m_configNodeName)
            ' If the configured vector location cannot be opened as a feature workspace, the
            ' scratch workspace token is used, and the geoprocessor resolves it.
            If (m_apProgMgr.pUtils.OpenFeatureWorkspace(dataLocation) Is Nothing) Then
                dataLocation = "%scratchworkspace%" 'we make it to scratch space
            End If

            ' get the parameters back
            ' put into the tool layer
            Dim aInputValues As Hashtable = New Hashtable
            ' Each layer's value is read from the position stored in its Index and placed in a
            ' table keyed by TagName, which GetApLayersByGPValueCollection consumes.
            For Each xAlyr In cApLayers.Values
                Dim gpParam1 As IGPParameter
                gpParam1 = CType(paramvalues.Element(xAlyr.Index), IGPParameter)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam1)
                aInputValues.Add(xAlyr.TagName, pValue)
            Next

            Dim pFnLyrs As ApLayers
            Dim sErrorString As String
            '*********************************************************************
            pFnLyrs = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, aInputValues, sErrorString, pSpatialRef, "", False)
            If sErrorString <> "" Then
                message.AddError(2, sErrorString)
                Exit Sub
            End If
            ' Bitwise test on the debug level. For example, 6 (binary 110) And 2 gives 2, so the
            ' listing appears, while 5 And 2 gives 0 and it does not.
            If (ApConfig.AppDebugLevel And 2) = 2 Then
                For Each xAlyr In pFnLyrs.Values
                    message.AddMessage(xAlyr.Index & ". " & xAlyr.Name & ", " & (xAlyr.pLayer Is Nothing) & ", " & (xAlyr.pTable Is Nothing))
                Next
            End If

            '*********************************************************************
            ' figure out output location and names
            xAlyr = pFnLyrs.GetApLayerByTagName("FunctionalPatch")
            ' The output spatial reference is taken from the input FunctionalPatch feature class
            ' and given to the new feature dataset.
            Dim pOutputSR As ISpatialReference = CType(CType(xAlyr.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass, IGeoDataset).SpatialReference

            xAlyr = pFnLyrs.GetApLayerByTagName("UnitPatch")
            Dim zPolygonOutputPath As String = xAlyr.FullDataPathFC
            ' FileInfo.Name keeps only the last path component, so the dataset is named after the
            ' output feature class; for example, a path ending in \UnitPatch gives "UnitPatch".
            Dim sFeatureDataSet As String = New FileInfo(zPolygonOutputPath).Name
            ' create feature dataset if needed
            Dim xGP As IGPUtilities2 = New GPUtilities
            pGeoProcessor = New GeoProcessor
            ' The current environment values are saved here so the Finally block can restore them
            ' on every exit, including the early Exit Sub paths.
            bolOverWriteOutput = pGeoProcessor.OverwriteOutput
            bAddToMap = pGeoProcessor.AddOutputsToMap
            sSnapRaster = CStr(pGeoProcessor.GetEnvironmentValue("SnapRaster"))

            ' With overwriting on, an existing dataset of that name is replaced instead of failing
            ' the tool.
            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True
            ' Create parameters array for function
            Dim gpParams As IVariantArray = New VarArray
            gpParams.Add(dataLocation)
            gpParams.Add(sFeatureDataSet)
            gpParams.Add(pOutputSR)
            Dim pGPResult As IGeoProcessorResult = pGeoProcessor.Execute("CreateFeatureDataset_management", gpParams, Nothing)
            ' A maximum severity of 2 means an error. In that case the geoprocessor messages are
            ' copied and the run stops.
            If pGPResult.MaxSeverity >= 2 AndAlso Not message Is Nothing Then
                message.AddError(2, ApConfigGP.ReturnGPMessages(pGPResult))
                Exit Sub
            End If

            ' These values are converted from text with CDbl and CInt, and text that is not
            ' numeric throws into the Catch. CInt rounds half to even, so "2.5" gives 2 and "3.5"
            ' gives 4.
            Dim xMaxRadius As IGPParameter = CType(paramvalues.Element(Me.m_MaxRadiusIndex), IGPParameter)
            Dim iMaxRadius As Double = CDbl(m_gpUtilities.UnpackGPValue(xMaxRadius).GetAsText)

            Dim xMinRadius As IGPParameter = CType(paramvalues.Element(Me.m_MinRadiusIndex), IGPParameter)
            Dim iMinRadius As Double = CDbl(m_gpUtilities.UnpackGPValue(xMinRadius).GetAsText)

            Dim xNumShift As IGPParameter = CType(paramvalues.Element(Me.m_NumShiftIndex), IGPParameter)
            Dim NumShift As Integer = CInt(m_gpUtilities.UnpackGPValue(xNumShift).GetAsText)

            Dim xMinVolume As IGPParameter = CType(paramvalues.Element(Me.m_MinVolumeIndex), IGPParameter)
            Dim xVal As Double = CDbl(m_gpUtilities.UnpackGPValue(xMinVolume).GetAsText)

            ' The patch construction itself is delegated. When no feature class comes back, the
            ' output parameter is left unpacked.
            Dim pzFeatureClass As IFeatureClass = ApConfig.DoUnitPatch60R(pFnLyrs, iMaxRadius, iMinRadius, NumShift, xVal, iAppDebugLevel, trackcancel, message)
            If Not pzFeatureClass Is Nothing Then
                Dim pzFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer
                pzFeatureLayer.FeatureClass = pzFeatureClass
                pzFeatureLayer.Name = pzFeatureClass.AliasName
                'put feature class into the layer
                xAlyr = pFnLyrs.GetApLayerByTagName("UnitPatch")
                xAlyr.Name = pzFeatureClass.AliasName
                Dim gpParam3 As IGPParameter = CType(paramvalues.Element(xAlyr.Index), IGPParameter)
                ' The output value is built from the layer's full path and packed into the output
                ' parameter so later tools see the result.
                Dim pzValue As IGPValue = m_gpUtilities.CreateParameterValue(xAlyr.FullDataPathFC, _
                    New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pzValue, gpParam3)
                'add to map if needed
                If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pzValue, xAlyr.Name, False, Nothing)
                End If
                gpParam3.Value.SetAsText(xAlyr.FullDataPathFC)
            End If
            If lStatus = False Then
                message.AddMessage(strMessage)
            End If

        Catch ex As Exception
            ' Every exception is reported as an error message with code -422, and the Finally
            ' block still restores the settings.
            message.AddError(-422, "ApGPTool: " & ex.ToString)
        Finally
            If Not pSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRef) 'releasing the spatial reference releases the READ LOCK
                pSpatialRef = Nothing
            End If
            'Replace Environment settings
            If pGeoProcessor IsNot Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddToMap
                pGeoProcessor.OverwriteOutput = bolOverWriteOutput
                ' SnapRaster is written back only when the saved value is not empty.
                If sSnapRaster <> "" Then
                    pGeoProcessor.SetEnvironmentValue("SnapRaster", sSnapRaster)
                End If
            End If
        End Try

    End Sub

    '*********************************************************************************************
    '                                       IGPFunction2 Implementations
    '*********************************************************************************************
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    ''' <summary>
    ''' Not tied to the interface and has an empty body; the geoprocessor calls Execute.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ' Rebuilds the parameter array through ParameterInfo on each read, with the same
            ' effects on cApLayers.
            Return ParameterInfo
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' No tool-specific messages are added; the method returns at once when validation
            ' already found an error.
            If Messages.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim bChangeLastFitLayer As Boolean = False
        Dim bChangeVolume As Boolean = False
        Try
            ' The live values array replaces the cached definitions, which Validate then passes to
            ' InternalValidate.
            m_parameters = paramvalues
            Dim xAlyr As ApLayer
            xAlyr = cApLayers.GetApLayerByTagName("FITGRID")
            If xAlyr IsNot Nothing Then
                Dim xParam As IGPParameter = CType(paramvalues.Element(xAlyr.Index), IGPParameter)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(xParam)
                Dim pRaster As IRaster = Nothing
                ' The raster's text is compared with the cached value; only a change causes the
                ' raster to be decoded and its mean cell size recomputed.
                If (m_LastFitLayer = "") Then
                    m_LastFitLayer = pValue.GetAsText()
                    bChangeLastFitLayer = True
                ElseIf (m_LastFitLayer <> pValue.GetAsText()) Then
                    m_LastFitLayer = pValue.GetAsText()
                    bChangeLastFitLayer = True
                End If
                If (bChangeLastFitLayer) Then
                    pRaster = m_gpUtilities.DecodeRaster(pValue)
                    If pRaster IsNot Nothing Then
                        ' For example, a mean cell size of 30 shows the label "Suitability Raster
                        ' (CellSize=30)".
                        m_CellSize = ApConfig.GetMeanCellSize(pRaster)
                        'put info into the name
                        CType(xParam, IGPParameterEdit3).DisplayName = "Suitability Raster (CellSize=" & m_CellSize & ")"
                    End If
                End If

                Dim xMinVolume As IGPParameter = CType(paramvalues.Element(Me.m_MinVolumeIndex), IGPParameter)
                Dim pVolume As IGPValue = m_gpUtilities.UnpackGPValue(xMinVolume)
                Dim xVolume As Double
                ' TryParse leaves xVolume at 0 for text that is not numeric. The CDbl calls below
                ' then throw into the Catch, which skips the rest, including the shift-count
                ' check.
                Double.TryParse(pVolume.GetAsText, xVolume)

                ' A negative cached volume counts as unset. Because of this, a negative value
                ' entered by the user makes every call count as a change.
                If (m_LastMinVolume < 0) Then
                    m_LastMinVolume = CDbl(pVolume.GetAsText)
                    bChangeVolume = True
                ElseIf (m_LastMinVolume <> CDbl(pVolume.GetAsText)) Then
                    m_LastMinVolume = CDbl(pVolume.GetAsText)
                    bChangeVolume = True
                End If


                Dim xMaxRadius As IGPParameter = CType(paramvalues.Element(Me.m_MaxRadiusIndex), IGPParameter)
                Dim pMaxRadius As IGPValue = m_gpUtilities.UnpackGPValue(xMaxRadius)
                Dim sMaxRad As String = pMaxRadius.GetAsText

                Dim xMinRadius As IGPParameter = CType(paramvalues.Element(Me.m_MinRadiusIndex), IGPParameter)
                Dim pMinRadius As IGPValue = m_gpUtilities.UnpackGPValue(xMinRadius)
                Dim sMinRad As String = pMinRadius.GetAsText

                Dim xMaxRad As Double
                Dim xMinRad As Double
                ' Radii are recomputed when the volume changed, when either radius fails to parse
                ' or is zero, or when the maximum is smaller than the minimum; for example, min 10
                ' with max 5 triggers it.
                If bChangeVolume OrElse Not Double.TryParse(sMinRad, xMinRad) OrElse Not Double.TryParse(sMaxRad, xMaxRad) OrElse xMinRad = 0 OrElse xMaxRad = 0 OrElse xMaxRad < xMinRad Then
                    If m_CellSize > 0 Then
                        If (pRaster Is Nothing) Then
                            pRaster = m_gpUtilities.DecodeRaster(pValue)
                        End If
                        ' get max and min
                        Dim pExt As IEnvelope
                        Dim pRasterStats As IRasterStatistics
                        Dim pGeoDS As IGeoDataset = pRaster
                        ' GetGridProp fills the extent and statistics by reference, and only the
                        ' mean is used here.
                        ApConfig.GetGridProp(pGeoDS, m_CellSize, pExt, pRasterStats)
                        pRaster = pGeoDS
                        Dim dMean As Double = pRasterStats.Mean

                        If dMean > 0 AndAlso xVolume > 0 Then
                            ' Solves V = pi * r^2 * mean for r, the radius of a disc of
                            ' mean-valued cells that sums to the volume. For example, V = 10000
                            ' and mean = 1 give sqrt(3183.1) = 56.4, so CInt gives 56, max = 840
                            ' and min = 224.
                            Dim iR As Integer = CInt(Math.Sqrt(xVolume / (Math.PI * dMean)))
                            pMaxRadius.SetAsText(CStr(iR * 15)) ' for max radius
                            pMinRadius.SetAsText(CStr(iR * 4)) 'for min radius
                        ElseIf xVolume < 0 Then
                            pVolume.SetAsText(CStr(0))
                        End If
                    End If
                End If
            End If

            Dim xNumShift As IGPParameter = CType(paramvalues.Element(Me.m_NumShiftIndex), IGPParameter)
            Dim pNumShift As IGPValue = m_gpUtilities.UnpackGPValue(xNumShift)
            Dim xNumShiftVal As Integer
            ' A shift count that is not an integer (for example "2.5") or is negative is reset to
            ' 0.
            If Not Integer.TryParse(pNumShift.GetAsText, xNumShiftVal) Then
                xNumShiftVal = 0
                pNumShift.SetAsText(CStr(xNumShiftVal))
            End If
            If xNumShiftVal < 0 Then
                xNumShiftVal = 0
                pNumShift.SetAsText(CStr(xNumShiftVal))
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so validation still runs InternalValidate on the
            ' values.
            ApConfig.Write2Log("CreateUnitPatchByStencilMethod.UpateParameters: " & ex.ToString)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Forwards to Validate with the same arguments.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
