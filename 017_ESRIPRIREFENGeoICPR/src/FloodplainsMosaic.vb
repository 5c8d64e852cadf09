' Builds mosaic datasets of flood water-level and water-depth rasters from a floodplain feature
' class, as an ArcGIS geoprocessing tool. ParameterInfo sets up shared state on the instance: the
' program manager, the layer collection cApLayers, the utilities object and the index of the
' output parameter. Validate and Execute depend on that state, so ParameterInfo must have run on
' the same instance first. Execute reads each input value by the Index stored on its layer and
' resolves the floodplain feature class. It then hands that class to the shared MosaicFloodplains,
' which returns "OK" or error text. On success, Execute writes the feature class's workspace path
' into the derived output parameter.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
''' <summary>
''' Geoprocessing function exposed through IGPFunction2. The explicit interface members at the end
''' either forward to the public members or return fixed values of their own, so the two routes can
''' answer differently.
''' </summary>
Public Class FloodplainsMosaic
    Implements IGPFunction2

    ''' <summary>
    ''' Returned only by the public MetadataFile property; the IGPFunction2 MetadataFile returns
    ''' Nothing instead.
    ''' </summary>
    Private m_metaDataFile As String = "MosaicFloodplains_archydro.xml"
    ''' <summary>
    ''' Returned by the public HelpContext property only; the IGPFunction2 HelpContext returns 0.
    ''' </summary>
    Private m_helpContextID As Long = 60060105

    ''' <summary>
    ''' Created on demand inside ParameterInfo. Validate calls InternalValidate on it and Execute
    ''' calls UnpackGPValue on it, so both rely on ParameterInfo having run on this instance first.
    ''' </summary>
    Private m_GPUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter schema that Validate caches on its first call and reuses afterwards; it stays
    ''' Nothing, and is rebuilt on the next call, if ParameterInfo failed and returned Nothing.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Program manager that ParameterInfo either takes from the current map or loads from the
    ''' configuration file; Execute passes it on to ApConfigGP when it resolves layers.
    ''' </summary>
    Private m_ApProgMgr As PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path; it is set only when no program
    ''' manager was found in the map.
    ''' </summary>
    Private m_AHDName As String
    ''' <summary>
    ''' Set only when the program manager comes from the map, to the map element name; otherwise it
    ''' keeps whatever it held before, Nothing on a new instance.
    ''' </summary>
    Private m_AHProjName As String
    Dim m_geoprocessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Configuration node name handed to every ApConfigGP call. VB names are case-insensitive, so
    ''' m_configNodeName elsewhere is this same field; it is assigned from LoadXml when the manager
    ''' is loaded from file.
    ''' </summary>
    Dim m_ConfigNodeName As String

    ''' <summary>
    ''' Position of the derived output workspace in the parameter array. ParameterInfo resets it to
    ''' the number of input layers, because the output is appended right after them; Execute writes
    ''' the result into this element.
    ''' </summary>
    Dim m_outWorkspace As Integer = 2

    ''' <summary>
    ''' Input layers rebuilt by ParameterInfo. Each layer's Index equals its position in the
    ''' parameter array, and Execute reads paramvalues by those indices, so the two must stay in
    ''' step.
    ''' </summary>
    Dim cApLayers As ApFramework.ApLayers

    Public ReadOnly Property Name() As String
        Get
            ' Also the key that FullName passes to the function factory; the IGPFunction2 Name
            ' forwards here.
            Name = "MosaicFloodplains"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            ' Label shown for the tool; the IGPFunction2 DisplayName forwards here.
            DisplayName = "Mosaic Floodplains"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName
        Get
            ' Looks the tool up in GPFunctionFactoryGeoICPR by Name. Any exception is swallowed,
            ' and the property then returns Nothing.
            Try
                Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
                FullName = factory.GetFunctionName(Me.Name)
            Catch
            End Try
        End Get
    End Property
    Dim i As Integer

    Function GetRenderer(ByVal gpParam As IGPParameter) As Object
        ' Gives no renderer for any parameter.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            ' The interface route does not forward here; IGPFunction2 HelpContext returns 0.
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            ' Only the public property gives this file; IGPFunction2 HelpFile returns Nothing.
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean
        ' Reports the tool as licensed unconditionally; IsLicensed1 forwards here.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID
        Get
            ' No custom dialog; both this and the interface version return Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the full schema on every read: one required input per layer in cApLayers, followed
    ''' by one derived output workspace. As side effects it refreshes m_GPUtilities, m_ApProgMgr,
    ''' cApLayers and m_outWorkspace, which Execute later relies on. Any exception makes the whole
    ''' property return Nothing rather than a partial array.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Dim [paramArray] As IArray
            [paramArray] = New ESRI.ArcGIS.esriSystem.Array

            Try

                If m_GPUtilities Is Nothing Then
                    m_GPUtilities = New GPUtilities
                End If
                ' First tries to reuse a program manager attached to the current map, configured
                ' from ArcHydroTools.xml.
                m_ApProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' Fallback when the map has none: a new manager loads ArcHydroTools.xml from the
                ' application path, and LoadXml's return value becomes the configuration node name
                ' used for all later lookups.
                If m_ApProgMgr Is Nothing Then
                    m_ApProgMgr = New ApFramework.ApProgworkMgr
                    m_AHDName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_ApProgMgr.LoadXml(m_AHDName)
                Else
                    ' With a manager from the map, the project name is taken from the map element
                    ' of the active map.
                    m_AHProjName = m_ApProgMgr.pUtils.GetMapElementName(m_ApProgMgr.pMxDoc, m_ApProgMgr.pMap.Name, m_ApProgMgr.pMap)
                End If
                Dim aoi_Name As String

                ' A new collection on each read, so it holds only the layer added below.
                cApLayers = New ApFramework.ApLayers

                Dim pApLayer As PRIREFEN.ApFramework.ApLayer 'Create ApLayer for each preprogrammed GIS dataset
                ' Asks the configuration for the layer definition tagged ICPRFloodPlain; aoi_Name
                ' is passed without having been assigned.
                pApLayer = ApConfigGP.GetApLayer(m_ApProgMgr, m_configNodeName, m_AHProjName, _
                        "ICPRFloodPlain", aoi_Name, True, , esriGeometryType.esriGeometryPoint, , , Nothing)
                ' When the configuration yields nothing, a default layer tagged ICPRFloodPlain
                ' with a polygon shape type stands in, so the tool always has this one input.
                If pApLayer Is Nothing Then
                    pApLayer = cApLayers.Create("ICPRFloodPlain", True)
                    pApLayer.ShapeType = esriGeometryType.esriGeometryPolygon
                End If
                ' Keyed by TagName; Execute later fetches the resolved layer by the same tag
                ' "ICPRFloodPlain".
                cApLayers.Add(pApLayer, pApLayer.TagName)

                ' Indices start at 0 and grow by one per added parameter, so a layer's Index is
                ' exactly its slot in paramArray and later in paramvalues.
                Dim index As Integer = 0
                For Each pApLayer In cApLayers.Values
                    pApLayer.Index = index
                    pApLayer.ForInput = True
                    Dim pInputParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

                    ' Builds a required input parameter from the layer definition, named by its
                    ' tag.
                    pInputParam = CType(ApConfigGP.GetGPParameterFromApLayer("", pApLayer, pApLayer.TagName, _
                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0), ESRI.ArcGIS.Geoprocessing.GPParameter)

                    [paramArray].Add(pInputParam)
                    index += 1
                Next

                '    output parameter
                ' output workspace

                Dim outWorkspaceDomain As IGPWorkspaceDomain = New GPWorkspaceDomain
                ' The output workspace domain accepts file-system folders and local databases
                ' only.
                Call outWorkspaceDomain.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace)
                Call outWorkspaceDomain.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace)

                ' Derived output: the user never fills it. Execute sets its text to the workspace
                ' path of the input feature class, which is also where the mosaics are written.
                Dim outfolder As IGPParameterEdit3 = New GPParameter
                outfolder.Name = "out_Mosaic_location"
                outfolder.DisplayName = "Output Workspace for Mosaic Datasets"
                outfolder.DataType = New DEWorkspaceType
                outfolder.Value = m_GPUtilities.CreateParameterValue("", _
                                    New DEWorkspaceType, _
                                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)

                outfolder.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                outfolder.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived
                outfolder.Domain = outWorkspaceDomain
                [paramArray].Add(outfolder)

                ' The output sits right after the inputs, so its index is the input count; with
                ' the single ICPRFloodPlain layer the input is element 0 and the output is element
                ' 1.
                m_outWorkspace = cApLayers.Count

            Catch ex As Exception
                [paramArray] = Nothing
            Finally
                ' GP 10.1 needs this
                System.GC.Collect()
                ' Runs on success and on failure alike, after the array is complete or has been
                ' dropped.
                System.GC.WaitForPendingFinalizers()
            End Try

            ParameterInfo = [paramArray]
        End Get
    End Property

    ''' <summary>
    ''' Adds nothing to the messages produced by internal validation; the IsError branch is empty.
    ''' Any exception is written to the log and not rethrown.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, so calling it from Validate with updateValues True changes no values.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    ''' <summary>
    ''' On an exception the error is logged and returned as an error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try
            ' The schema is fetched once per instance. If the fetch returns Nothing, the next call
            ' tries again.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If (updateValues = True) Then Me.UpdateParameters(paramvalues, envMgr)

            Dim validateMessages As IGPMessages
            ' Checks the supplied values against the cached schema; m_GPUtilities was created by
            ' the ParameterInfo call that filled the schema.
            validateMessages = m_GPUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Call Me.UpdateMessages(paramvalues, envMgr, validateMessages)
            Validate = validateMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Error code 2 carries the exception message back to the framework in place of
            ' validation results.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

    ''' <summary>
    ''' Reads the input values by layer index, resolves them to layers, mosaics the floodplain
    ''' rasters and publishes the workspace path. Every failure ends up as an error message and
    ''' nothing is thrown. It needs cApLayers and m_GPUtilities from an earlier ParameterInfo on
    ''' this instance; without them the loop throws and the catch reports code -422.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        ' Declared outside the Try so the Finally block can release whatever COM object the layer
        ' lookup leaves in it.
        Dim pSpatialRef As ISpatialReference = Nothing

        Try
            Dim pGPValue As IGPValue
            Dim pGPParam As IGPParameter
            Dim pApLayer As ApFramework.ApLayer
            Dim bOK As Boolean

            ' Maps each layer's tag to its unpacked value, the form that
            ' GetApLayersByGPValueCollection takes.
            Dim paramHash As Hashtable = New Hashtable()
            For Each pApLayer In cApLayers.Values
                pGPParam = paramvalues.Element(pApLayer.Index)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParam)
                paramHash.Add(pApLayer.TagName, pGPValue)
                ' Bit 2 of AppDebugLevel turns on echoing of each input; a level of 3 sets bits 1
                ' and 2, so it also enables the timing messages in MosaicFloodplains.
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    message.AddMessage(pApLayer.Index & ". " & pApLayer.Name & ", " & pGPValue.GetAsText())
                End If
            Next

            Dim msg As String
            Dim pSelLayers As ApFramework.ApLayers
            ' Turns the unpacked values into layers with their layer or table objects. msg is
            ' never initialised, and in VB an unassigned String compares equal to "", so a msg
            ' left Nothing counts as success.
            pSelLayers = ApConfigGP.GetApLayersByGPValueCollection(m_ApProgMgr, m_configNodeName, m_AHProjName, cApLayers, paramHash, msg, pSpatialRef, "", False)

            ' Any text in msg aborts the run with error code 2 before any mosaic is built.
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            If (ApConfig.AppDebugLevel And 2) = 2 Then
                For Each pApLayer In pSelLayers.Values
                    message.AddMessage(pApLayer.Index & ". " & pApLayer.Name & ", " & (pApLayer.pLayer Is Nothing) & ", " & (pApLayer.pTable Is Nothing))
                Next
            End If

            Dim msgTitle As String = "Mosaic floodplains into mosaic datasets ...."
            message.AddMessage(msgTitle & " At " & Date.Now.ToString)

            ' Fetches the resolved input by tag; if it is missing or its layer is not a feature
            ' layer, the cast throws and the catch reports code -422.
            pApLayer = pSelLayers.GetApLayerByTagName("ICPRFloodPlain")
            Dim aFC As IFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass


            msgTitle = MosaicFloodplains(aFC, trackcancel, message)
            ' Only the exact string "OK" counts as success; any other text is the failure
            ' description.
            bOK = (msgTitle = "OK")

            If Not bOK Then
                message.AddError(2, msgTitle)
            Else
                ' Uses the input feature class's workspace path, the same folder MosaicFloodplains
                ' writes its mosaic datasets to.
                Dim mydbname As String = CType(aFC, IDataset).Workspace.PathName
                CType(paramvalues.Element(m_outWorkspace), IGPParameter).Value.SetAsText(mydbname)
            End If
        Catch ex As Exception
            ' Any unexpected exception becomes error -422 with the full exception text.
            message.AddError(-422, "ApGPTool: " & ex.ToString)
            Exit Sub
        Finally
            ' Releases the spatial reference filled in during layer resolution, whether the run
            ' succeeded or not.
            If Not pSpatialRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Groups the feature rows by their TSTYPEDESC value and keeps each group's level and depth
    ''' raster paths. It then builds the mosaics in two passes: one level and one depth mosaic per
    ''' return period across all durations, then one of each per duration across all return periods.
    ''' It returns "OK", or the text of the first exception that stopped the work. Failures in field
    ''' calculation are reported and skipped, and failures in statistics are ignored.
    ''' </summary>
    Public Shared Function MosaicFloodplains(pFC As IFeatureClass, _
                                Optional ByRef trackcancel As ITrackCancel = Nothing, _
                                Optional ByRef message As IGPMessages = Nothing) As String
        Dim durationString As String
        Dim msg As String = "OK"
        ' Ticks are .NET 100-nanosecond units, 10,000,000 per second, which is the divisor passed
        ' to GetDSMsg with the "0.00" format and "s" unit.
        Dim startTick As Long = Date.Now.Ticks
        Try
            Dim pFeatureCursor As IFeatureCursor
            Dim pFeature As IFeature
            Dim TSTYPEDESCfld, depthRasterfld, levelRasterfld As Integer
            ' FindField returns -1 for a missing field. Reading Value(-1) throws, which ends the
            ' run before any mosaic is built.
            TSTYPEDESCfld = pFC.Fields.FindField("TSTYPEDESC")
            depthRasterfld = pFC.Fields.FindField("DEPTHRASTERPATH")
            levelRasterfld = pFC.Fields.FindField("RASTERPATH")

            Dim pICPRFloodPlain As ICPRFloodPlain
            ' Local collection despite its prefix, keyed by TSDesc; it also supplies the return
            ' periods, the durations and the Python code blocks used later.
            Dim m_ICPRFloodplains As New ICPRFloodplains

            Dim tsDesc As String
            Try
                ' A non-recycling cursor over all rows. An exception during the scan is passed on,
                ' and no mosaics are built.
                pFeatureCursor = pFC.Search(Nothing, False)
                ' Reads ahead once before the loop, which ends when NextFeature returns Nothing;
                ' for an empty feature class the body never runs and the collection stays empty.
                pFeature = pFeatureCursor.NextFeature
                Do Until pFeature Is Nothing
                    ' tsDesc is a String, so a null TSTYPEDESC throws here and also ends the run.
                    tsDesc = pFeature.Value(TSTYPEDESCfld)
                    ' Only the first row for each TSTYPEDESC value supplies raster paths; later
                    ' rows with the same value are skipped. For two rows both described "X", the
                    ' second row's paths are never read.
                    pICPRFloodPlain = m_ICPRFloodplains.GetICPRFloodPlainByTSDesc(tsDesc)
                    If pICPRFloodPlain Is Nothing Then
                        pICPRFloodPlain = New ICPRFloodPlain
                        pICPRFloodPlain.TSDesc = pFeature.Value(TSTYPEDESCfld)
                        pICPRFloodPlain.WaterDepthPath = pFeature.Value(depthRasterfld)
                        pICPRFloodPlain.WaterLevelPath = pFeature.Value(levelRasterfld)
                        ' Keyed by the same TSDesc that GetICPRFloodPlainByTSDesc looks up, which
                        ' is what makes the duplicate check above work.
                        m_ICPRFloodplains.Add(pICPRFloodPlain.TSDesc, pICPRFloodPlain)
                    End If
                    pFeature = pFeatureCursor.NextFeature
                Loop

            Finally
                ' The cursor is released in the Finally block, so it is freed even when the scan
                ' throws.
                If Not pFeatureCursor Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing

                ' Bit 1 of AppDebugLevel turns on timing messages; startTick is reset after each
                ' one, so each dt covers only the step since the previous report.
                If (ApConfig.AppDebugLevel And 1) = 1 Then
                    Dim msg2 As String = "Collecting raster informations -- done. " & _
                                         "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                    ApConfig.ShowMsgGP(message, msg2, False, False, Nothing, 3)
                    startTick = Date.Now.Ticks
                End If
            End Try

            ' CalculateField expressions in the ArcGIS Python syntax, where !Name! reads the
            ' footprint's Name field; the functions they call are defined in the code blocks
            ' below.
            Dim TSDESCElevStatement As String = "TSDESCElev(!Name!)"
            Dim TSDESCDepthStatement As String = "TSDESCDepth(!Name!)"
            Dim TSDISPElevStatement As String = "TSDISPElev(!Name!)"
            Dim TSDISPDepthStatement As String = "TSDISPDepth(!Name!)"

            Dim TSDESCDepthCode As String = m_ICPRFloodplains.DepthCodeBlock
            Dim TSDESCElevCode As String = m_ICPRFloodplains.ElevCodeBlock
            ' The display code blocks are derived from the description blocks by text
            ' substitution: the function is renamed, every underscore becomes a space, then each "
            ' VAL" is removed. A literal "A_B_VAL" thus becomes "A B VAL" and then "A B". The
            ' substitution covers the whole block, not only its literals.
            Dim TSDISPDepthCode As String = TSDESCDepthCode.Replace("TSDESCDepth", "TSDISPDepth")
            TSDISPDepthCode = TSDISPDepthCode.Replace("_", " ")
            TSDISPDepthCode = TSDISPDepthCode.Replace(" VAL", "")
            Dim TSDISPElevCode As String = TSDESCElevCode.Replace("TSDESCElev", "TSDISPElev")
            TSDISPElevCode = TSDISPElevCode.Replace("_", " ")
            TSDISPElevCode = TSDISPElevCode.Replace(" VAL", "")

            Dim myEnv As IEnvelope = ApConfig.GetBoundingRect(pFC, Nothing)
            ' Extent in the space-separated "xmin ymin xmax ymax" form of the Extent environment;
            ' an envelope from 10,20 to 30,40 gives "10 20 30 40".
            Dim myExtent As String = myEnv.XMin & " " & myEnv.YMin & " " & myEnv.XMax & " " & myEnv.YMax

            Dim ds As IDataset = pFC
            Dim pSR As ISpatialReference = CType(pFC, IGeoDataset).SpatialReference
            Dim workspace As String = ds.Workspace.PathName
            ' folder always ends in a backslash, so folder & mosaicName alone already forms a full
            ' dataset path, as the statistics messages build it.
            workspace = IIf(workspace.EndsWith("\"), workspace, workspace & "\")
            Dim folder As String = workspace

            ' Mosaics are produced in the order of these two lists, and every period and duration
            ' pair is looked up in both passes.
            Dim returnPeriods As List(Of Double) = m_ICPRFloodplains.ReturnPeriods
            Dim durations As List(Of Double) = m_ICPRFloodplains.Durations

            ' Get a IGeoProcessor object
            Dim gp As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            ' The geoprocessor's own settings are saved here and restored in the Finally block
            ' below.
            Dim AddOutputsToMap As Boolean = gp.AddOutputsToMap
            Dim OverwriteOutput = gp.OverwriteOutput
            Try

                Dim args As IVariantArray
                ' Overwriting lets a rerun replace mosaic datasets of the same name instead of
                ' failing.
                gp.OverwriteOutput = True
                ' Map output stays off except around each CreateMosaicDataset call, so field,
                ' raster and statistics steps add no extra layers.
                gp.AddOutputsToMap = False
                Dim period As Double
                Dim duration As Double
                Dim mosaicName As String = ""
                Dim layerName As String = ""
                Dim periodString As String = ""

                ' for given return period
                ApConfig.ShowMsgGP(message, "Given return period, list by duration", False, True, Nothing, 3)
                ' First pass: each return period gets a level mosaic and a depth mosaic that
                ' collect every duration available for it.
                For k As Integer = 0 To returnPeriods.Count - 1

                    period = returnPeriods(k)

                    Dim timeseriesLevelRasterPaths As String = ""
                    Dim timeseriesDepthRasterPaths As String = ""
                    Dim LevelRastercount As Integer = 0
                    Dim DepthRastercount As Integer = 0
                    ' Reset for each period. If no pair exists for this period, both path lists
                    ' also stay empty and no mosaic is made, so an empty periodString never
                    ' reaches a name.
                    periodString = ""

                    For m As Integer = 0 To durations.Count - 1

                        duration = durations(m)
                        ' Pairs absent from the collection are skipped silently.
                        pICPRFloodPlain = m_ICPRFloodplains.GetICPRFloodPlainByPeriodDuration(period, duration)

                        If pICPRFloodPlain Is Nothing Then
                            'not prepared
                        Else

                            ' The first floodplain found names the mosaics; a ReturnPeriodString
                            ' of "100", for instance, gives FPLEVEL_100YR and FPDEPTH_100YR.
                            If periodString = "" Then periodString = pICPRFloodPlain.ReturnPeriodString

                            ' Non-empty paths are joined with semicolons into the multi-value
                            ' input of AddRastersToMosaicDataset; "a.tif" then "b.tif" gives
                            ' "a.tif;b.tif" with a count of 2. Empty paths are neither joined nor
                            ' counted.
                            If pICPRFloodPlain.WaterLevelPath <> "" Then
                                If timeseriesLevelRasterPaths = "" Then
                                    timeseriesLevelRasterPaths = pICPRFloodPlain.WaterLevelPath
                                Else
                                    timeseriesLevelRasterPaths = timeseriesLevelRasterPaths & ";" & pICPRFloodPlain.WaterLevelPath
                                End If

                                LevelRastercount += 1

                            End If
                            If pICPRFloodPlain.WaterDepthPath <> "" Then
                                If timeseriesDepthRasterPaths = "" Then
                                    timeseriesDepthRasterPaths = pICPRFloodPlain.WaterDepthPath
                                Else
                                    timeseriesDepthRasterPaths = timeseriesDepthRasterPaths & ";" & pICPRFloodPlain.WaterDepthPath
                                End If
                                DepthRastercount += 1
                            End If
                            ' Lists each pair that contributed, whether or not it had both paths.
                            ApConfig.ShowMsgGP(message, "ReturnPeriod=" & period & ",Duration=" & duration & ", " & pICPRFloodPlain.TSDesc, False, True, Nothing, 3)
                        End If
                    Next m

                    Dim myFloodDatasetPath As String
                    ' Set before each creation so every mosaic gets the input feature class's
                    ' extent.
                    gp.SetEnvironmentValue("Extent", myExtent)
                    ' A level mosaic is made only when at least one level path was found for this
                    ' period.
                    If timeseriesLevelRasterPaths <> "" Then
                        args = New VarArray
                        mosaicName = "FPLEVEL_" & periodString & "YR"
                        gp.AddOutputsToMap = True
                        args = New VarArray
                        args.Add(folder)
                        args.Add(mosaicName)
                        args.Add(pSR)
                        ' Creates the mosaic dataset in the input's workspace with the input
                        ' feature class's spatial reference.
                        gp.Execute("CreateMosaicDataset_management", args, trackcancel)
                        gp.AddOutputsToMap = False
                        ' The footprint is addressed by this name, not by the full path used for
                        ' adding rasters and for statistics.
                        layerName = mosaicName & "/Footprint"
                        args = New VarArray
                        args.Add(layerName)
                        ' Two 50-character TEXT fields on the footprint, TSDESC and TSDISP, which
                        ' the CalculateField steps fill later.
                        args.Add("TSDESC")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDISP")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding TSDESC, TSDISP fields to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Positional AddRastersToMosaicDataset arguments, with "#" taking a tool
                        ' default: Raster Dataset type, the joined paths, cell size and boundary
                        ' updates, no overviews, search of subfolders, duplicates allowed, no
                        ' pyramids, statistics or thumbnails, and no forced spatial reference.
                        args = New VarArray
                        myFloodDatasetPath = folder & "\" & mosaicName
                        args.Add(myFloodDatasetPath)
                        args.Add("Raster Dataset")
                        args.Add(timeseriesLevelRasterPaths)
                        args.Add("UPDATE_CELL_SIZES")
                        args.Add("UPDATE_BOUNDARY")
                        args.Add("NO_OVERVIEWS")
                        args.Add("#")
                        args.Add("0")
                        args.Add("3000")
                        args.Add("#")
                        args.Add("#")
                        args.Add("SUBFOLDERS")
                        args.Add("ALLOW_DUPLICATES")
                        args.Add("NO_PYRAMIDS")
                        args.Add("NO_STATISTICS")
                        args.Add("NO_THUMBNAILS")
                        args.Add("#")
                        args.Add("NO_FORCE_SPATIAL_REFERENCE")
                        gp.Execute("AddRastersToMosaicDataset_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding " & LevelRastercount & " rasters to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Calculate field TSDESC and TSDISP of the level mosaic dataset
                        Try

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDESC")
                            args.Add(TSDESCElevStatement)
                            args.Add("Python")
                            args.Add(TSDESCElevCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDISP")
                            args.Add(TSDISPElevStatement)
                            args.Add("Python")
                            args.Add(TSDISPElevCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            If (ApConfig.AppDebugLevel And 1) = 1 Then
                                Dim msg3 As String = "Updating TSDESC field " & _
                                        folder & "\" & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                                ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                                startTick = Date.Now.Ticks
                            End If
                        Catch ex As Exception
                            If Not message Is Nothing Then ApConfig.ShowErrMsgGP(message, ex.ToString, -453, Nothing)
                        End Try

                        'Call CalculateStatistics for the level mosaic dataset
                        Try
                            ' Statistics are computed for the whole mosaic because the rasters
                            ' were added with NO_STATISTICS; any exception here is swallowed and
                            ' the loop continues.
                            args = New VarArray
                            args.Add(folder & "\" & mosaicName)
                            gp.Execute("CalculateStatistics_management", args, trackcancel)
                            Dim msg3 As String = "  CalculateStatistics_management " & folder & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)

                            startTick = Date.Now.Ticks
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        Catch ex As Exception

                        End Try
                    End If

                    ' create mosaic dataset for depth
                    If timeseriesDepthRasterPaths <> "" Then 'Create MOASIC dataset and add layers
                        ' Depth mosaic built by the same steps as the level one, but from the
                        ' depth paths and with the depth code blocks.
                        args = New VarArray

                        ' Same period string as the level mosaic, giving for instance
                        ' FPDEPTH_100YR.
                        mosaicName = "FPDEPTH_" & periodString & "YR"
                        gp.AddOutputsToMap = True

                        args = New VarArray
                        args.Add(folder) 'specify folder to create the new mosaic dataset
                        args.Add(mosaicName)
                        args.Add(pSR)
                        gp.Execute("CreateMosaicDataset_management", args, trackcancel)

                        gp.AddOutputsToMap = False
                        layerName = mosaicName & "/Footprint"
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDESC")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDISP")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding TSDESC, TSDISP fields to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Add raster data to the mosaic dataset
                        args = New VarArray
                        args.Add(folder & "\" & mosaicName) 'MosaicDatasetPath
                        args.Add("Raster Dataset")
                        args.Add(timeseriesDepthRasterPaths)
                        args.Add("UPDATE_CELL_SIZES")
                        args.Add("UPDATE_BOUNDARY")
                        args.Add("NO_OVERVIEWS")
                        args.Add("#")
                        args.Add("0")
                        args.Add("3000")
                        args.Add("#")
                        args.Add("#")
                        args.Add("SUBFOLDERS")
                        args.Add("ALLOW_DUPLICATES")
                        args.Add("NO_PYRAMIDS")
                        args.Add("NO_STATISTICS")
                        args.Add("NO_THUMBNAILS")
                        args.Add("#")
                        args.Add("NO_FORCE_SPATIAL_REFERENCE")
                        ' As with level rasters, an exception here is not caught locally and ends
                        ' all remaining mosaics through the outer catch.
                        gp.Execute("AddRastersToMosaicDataset_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding " & DepthRastercount & " rasters to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Calculate field TSDESC and TSDISP of the depth mosaic dataset
                        Try

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDESC")
                            args.Add(TSDESCDepthStatement)
                            args.Add("Python")
                            args.Add(TSDESCDepthCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDISP")
                            args.Add(TSDISPDepthStatement)
                            args.Add("Python")
                            args.Add(TSDISPDepthCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            If (ApConfig.AppDebugLevel And 1) = 1 Then
                                Dim msg3 As String = "Updating TSDESC field " & _
                                        folder & "\" & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                                ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                                startTick = Date.Now.Ticks
                            End If

                        Catch ex As Exception
                            If Not message Is Nothing Then ApConfig.ShowErrMsgGP(message, ex.ToString, -453, Nothing)
                        End Try

                        'CalculateStatistics for the depth mosaic dataset 
                        Try
                            args = New VarArray
                            args.Add(folder & "\" & mosaicName)
                            gp.Execute("CalculateStatistics_management", args, trackcancel)
                            Dim msg3 As String = "  CalculateStatistics_management " & folder & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                        Catch ex As Exception
                        End Try
                    End If

                Next k

                ' for given duration, 
                ApConfig.ShowMsgGP(message, "Given duration, list by return period", False, True, Nothing, 3)
                ' Second pass: each duration gets a level mosaic and a depth mosaic that collect
                ' every return period available for it. The DAY suffix keeps these names apart
                ' from the YR mosaics of the first pass; with OverwriteOutput on, a shared name
                ' would replace the earlier dataset.
                For k As Integer = 0 To durations.Count - 1

                    duration = durations(k)

                    Dim timeseriesLevelRasterPaths As String = ""
                    Dim timeseriesDepthRasterPaths As String = ""
                    Dim LevelRastercount As Integer = 0
                    Dim DepthRastercount As Integer = 0
                    ' Reset for each duration; it stays empty only when no pair exists, and then
                    ' no mosaic is made.
                    durationString = ""

                    For m As Integer = 0 To returnPeriods.Count - 1

                        period = returnPeriods(m)
                        pICPRFloodPlain = m_ICPRFloodplains.GetICPRFloodPlainByPeriodDuration(period, duration)

                        If pICPRFloodPlain Is Nothing Then
                            'not prepared
                        Else

                            ' The first floodplain found names the mosaics; a DurationString of
                            ' "3", for instance, gives FPLEVEL_3DAY and FPDEPTH_3DAY.
                            If durationString = "" Then durationString = pICPRFloodPlain.DurationString

                            ' Same joining as in the first pass: semicolon-separated, empty paths
                            ' skipped, with a count kept for the timing message.
                            If pICPRFloodPlain.WaterLevelPath <> "" Then
                                If timeseriesLevelRasterPaths = "" Then
                                    timeseriesLevelRasterPaths = pICPRFloodPlain.WaterLevelPath
                                Else
                                    timeseriesLevelRasterPaths = timeseriesLevelRasterPaths & ";" & pICPRFloodPlain.WaterLevelPath
                                End If
                                LevelRastercount += 1
                            End If
                            If pICPRFloodPlain.WaterDepthPath <> "" Then
                                If timeseriesDepthRasterPaths = "" Then
                                    timeseriesDepthRasterPaths = pICPRFloodPlain.WaterDepthPath
                                Else
                                    timeseriesDepthRasterPaths = timeseriesDepthRasterPaths & ";" & pICPRFloodPlain.WaterDepthPath
                                End If
                                DepthRastercount += 1
                            End If
                            ApConfig.ShowMsgGP(message, "ReturnPeriod=" & period & ",Duration=" & duration & ", " & pICPRFloodPlain.TSDesc, False, True, Nothing, 3)
                        End If
                    Next m

                    Dim myFloodDatasetPath As String
                    ' The same extent as in the first pass, set again before each creation.
                    gp.SetEnvironmentValue("Extent", myExtent)
                    If timeseriesLevelRasterPaths <> "" Then
                        args = New VarArray
                        ' Duration-based name for the level mosaic, built from the first duration
                        ' string found.
                        mosaicName = "FPLEVEL_" & durationString & "DAY"

                        gp.AddOutputsToMap = True

                        args = New VarArray
                        args.Add(folder)
                        args.Add(mosaicName)
                        args.Add(pSR)
                        gp.Execute("CreateMosaicDataset_management", args, trackcancel)

                        gp.AddOutputsToMap = False
                        layerName = mosaicName & "/Footprint"
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDESC")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDISP")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding TSDESC, TSDISP fields to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Add raster data to the mosaic dataset
                        args = New VarArray
                        myFloodDatasetPath = folder & "\" & mosaicName
                        args.Add(myFloodDatasetPath) 'MosaicDatasetPath
                        args.Add("Raster Dataset")
                        args.Add(timeseriesLevelRasterPaths)
                        args.Add("UPDATE_CELL_SIZES")
                        args.Add("UPDATE_BOUNDARY")
                        args.Add("NO_OVERVIEWS")
                        args.Add("#")
                        args.Add("0")
                        args.Add("3000")
                        args.Add("#")
                        args.Add("#")
                        args.Add("SUBFOLDERS")
                        args.Add("ALLOW_DUPLICATES")
                        args.Add("NO_PYRAMIDS")
                        args.Add("NO_STATISTICS")
                        args.Add("NO_THUMBNAILS")
                        args.Add("#")
                        args.Add("NO_FORCE_SPATIAL_REFERENCE")
                        ' Uncaught here as well; an exception ends both passes through the outer
                        ' catch.
                        gp.Execute("AddRastersToMosaicDataset_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding " & LevelRastercount & " rasters to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Calculate field TSDESC and TSDISP of the level mosaic dataset
                        Try

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDESC")
                            args.Add(TSDESCElevStatement)
                            args.Add("Python")
                            args.Add(TSDESCElevCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDISP")
                            args.Add(TSDISPElevStatement)
                            args.Add("Python")
                            args.Add(TSDISPElevCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            If (ApConfig.AppDebugLevel And 1) = 1 Then
                                Dim msg3 As String = "Updating TSDESC field " & _
                                        folder & "\" & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                                ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                                startTick = Date.Now.Ticks
                            End If
                        Catch ex As Exception
                            If Not message Is Nothing Then ApConfig.ShowErrMsgGP(message, ex.ToString, -453, Nothing)
                        End Try
                        'Call CalculateStatistics for the level mosaic dataset
                        Try
                            args = New VarArray
                            args.Add(folder & "\" & mosaicName)
                            gp.Execute("CalculateStatistics_management", args, trackcancel)
                            Dim msg3 As String = "  CalculateStatistics_management " & folder & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                        Catch ex As Exception

                        End Try

                    End If

                    ' create mosaic dataset for depth
                    If timeseriesDepthRasterPaths <> "" Then
                        args = New VarArray
                        ' Duration-based name for the depth mosaic, paired with the level mosaic
                        ' of the same duration.
                        mosaicName = "FPDEPTH_" & durationString & "DAY"

                        gp.AddOutputsToMap = True
                        args = New VarArray
                        args.Add(folder)
                        args.Add(mosaicName)
                        args.Add(pSR)
                        gp.Execute("CreateMosaicDataset_management", args, trackcancel)
                        gp.AddOutputsToMap = False
                        layerName = mosaicName & "/Footprint"
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDESC")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)
                        args = New VarArray
                        args.Add(layerName)
                        args.Add("TSDISP")
                        args.Add("TEXT")
                        args.Add("")
                        args.Add("")
                        args.Add("50")
                        gp.Execute("AddField_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding TSDESC, TSDISP fields to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Add raster data to the mosaic dataset
                        args = New VarArray
                        myFloodDatasetPath = folder & "\" & mosaicName
                        args.Add(folder & "\" & mosaicName) 'MosaicDatasetPath
                        args.Add("Raster Dataset")
                        args.Add(timeseriesDepthRasterPaths)
                        args.Add("UPDATE_CELL_SIZES")
                        args.Add("UPDATE_BOUNDARY")
                        args.Add("NO_OVERVIEWS")
                        args.Add("#")
                        args.Add("0")
                        args.Add("3000")
                        args.Add("#")
                        args.Add("#")
                        args.Add("SUBFOLDERS")
                        args.Add("ALLOW_DUPLICATES")
                        args.Add("NO_PYRAMIDS")
                        args.Add("NO_STATISTICS")
                        args.Add("NO_THUMBNAILS")
                        args.Add("#")
                        args.Add("NO_FORCE_SPATIAL_REFERENCE")
                        ' The depth rasters added here are those joined for this duration across
                        ' all return periods.
                        gp.Execute("AddRastersToMosaicDataset_management", args, trackcancel)

                        If (ApConfig.AppDebugLevel And 1) = 1 Then
                            Dim msg3 As String = "Adding " & DepthRastercount & " rasters to " & _
                                    folder & "\" & mosaicName & ". " & _
                                    "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks
                        End If

                        ' Calculate field TSDESC and TSDISP of the depth mosaic dataset
                        Try

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDESC")
                            args.Add(TSDESCDepthStatement)
                            args.Add("Python")
                            args.Add(TSDESCDepthCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            args = New VarArray
                            args.Add(layerName)
                            args.Add("TSDISP")
                            args.Add(TSDISPDepthStatement)
                            args.Add("Python")
                            args.Add(TSDISPDepthCode)
                            gp.Execute("CalculateField_management", args, trackcancel)

                            If (ApConfig.AppDebugLevel And 1) = 1 Then
                                Dim msg3 As String = "Updating TSDESC field " & _
                                        folder & "\" & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                                ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                                startTick = Date.Now.Ticks
                            End If

                        Catch ex As Exception
                            If Not message Is Nothing Then ApConfig.ShowErrMsgGP(message, ex.ToString, -453, Nothing)
                        End Try

                        ' call CalculateStatistics for the depth mosaic dataset 
                        Try
                            args = New VarArray
                            args.Add(folder & "\" & mosaicName)
                            gp.Execute("CalculateStatistics_management", args, trackcancel)
                            Dim msg3 As String = "  CalculateStatistics_management " & folder & mosaicName & ". " & _
                                        "dt=" & ApFramework.ApConfigBasic.GetDSMsg(startTick, -1, 10000000, "0.00", "s")
                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                            ApConfig.ShowMsgGP(message, msg3, False, True, Nothing, 3)
                            startTick = Date.Now.Ticks

                        Catch ex As Exception

                        End Try

                    End If

                Next k
            Catch ex As Exception
                ' Any exception from a geoprocessing step other than the guarded field and
                ' statistics steps stops all later mosaics; its text becomes the return value.
                msg = ex.ToString
            Finally
                ' Restores the saved AddOutputsToMap and OverwriteOutput values whether the passes
                ' finished or not.
                If Not gp Is Nothing Then
                    gp.AddOutputsToMap = AddOutputsToMap
                    gp.OverwriteOutput = OverwriteOutput
                End If
            End Try

        Catch ex As Exception
            ' Catches failures outside the geoprocessing block, such as the feature scan or the
            ' code-block work. msg is usually still "OK" then and is replaced; otherwise the new
            ' text is appended.
            If msg = "OK" Then msg = ex.ToString Else msg = msg & ex.ToString
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' The interface route returns no dialog, like the public property.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the public DisplayName.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Interface entry point; it only forwards to Execute, which reports every failure through
    ''' message.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of the factory lookup that the public FullName performs.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_FullName() As IName Implements IGPFunction2.FullName
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' No renderer through the interface either.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0, not m_helpContextID as the public HelpContext does.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, whereas the public HelpFile names arc_hydro_toolbox.chm.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Forwards to IsLicensed, so the interface also always reports True.
    ''' </summary>
    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    ''' <summary>
    ''' Returns Nothing, not m_metaDataFile as the public MetadataFile does.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the public Name, the same key FullName uses in the factory.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_Name() As String Implements IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the public ParameterInfo, so each interface read rebuilds the schema and resets
    ''' cApLayers and m_outWorkspace.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    ''' <summary>
    ''' Forwards to Validate, which turns any exception into an error message with code 2.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
