' Adds a geoprocessing tool that computes a slope for each river feature from a raw DEM and writes
' it, with the upstream and downstream elevations, into the river feature class. ParameterInfo
' builds three parameters (DEM, river features, derived output) and records their positions in the
' index fields. Validate and UpdateParameters read those positions, so ParameterInfo must run on
' the instance first. Execute resolves the chosen DEM and river layers through the configuration
' manager and passes them to the shared RiverSlopeWk. RiverSlopeWk samples the DEM at each line's
' two ends and stores the results inside edit sessions.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

Public Class GPRiverSlope
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Unused by any member shown in this class.
    ''' </summary>
    Private m_geoProcessor As New Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo and used by Validate, UpdateParameters and Execute, so those
    ''' depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RiverSlope_geohms.xml"
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Only assigned when no manager is found in the map; it then holds the application path joined
    ''' with BrinoDor.xml.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    ''' <summary>
    ''' Empty when the configuration came from the file rather than from a manager already in the
    ''' map.
    ''' </summary>
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it has been assigned on the first call, and set from
    ''' LoadXml only when a new manager is created.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the parameters in the array built by ParameterInfo. They stay 0 until
    ''' ParameterInfo runs.
    ''' </summary>
    Private m_riverIndex As Integer
    Private m_rawDEMIndex As Integer
    Private m_outputIndex As Integer


    Public ReadOnly Property Name() As String Implements Geoprocessing.IGPFunction2.Name
        Get
            Return "RiverSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "River Slope"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return factory.GetFunctionName("RiverSlope")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim paraArray As IArray

            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' A manager already attached to the map is reused, together with its map element
                ' name. Otherwise the configuration is loaded from BrinoDor.xml in the
                ' application path, and the map element name is left empty.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                '
                paraArray = New Esri.ArcGIS.esriSystem.Array
                Dim inputParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim outParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                '
                Dim srcLayer As ApLayer
                Dim errMsg As String = ""
                ' parameter 1
                srcLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                                          "RawDEM", errMsg, True, ApLayer.ApLayerType.apLtHydrographyLine, _
                                          esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)

                inputParam = ApConfigGP.GetGPParameterFromApLayer("", srcLayer, "in_dem_raster", _
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(inputParam)
                m_rawDEMIndex = 0

                srcLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "River", errMsg, True, ApLayer.ApLayerType.apLtHydrographyLine, _
                                          esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)

                inputParam = ApConfigGP.GetGPParameterFromApLayer("", srcLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                  esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(inputParam)
                m_riverIndex = 1


                outParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                paraArray.Add(outParam)
                m_outputIndex = 2
                ' Assigning to the property name sets its return value. If anything above throws,
                ' the property returns Nothing after logging.
                ParameterInfo = paraArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            Finally
                ' Runs on every call, including failures, and forces a collection plus a finalizer
                ' pass after the COM parameter objects have been created.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction2.Validate
        Try
            ' m_parameters is filled from ParameterInfo only once. After that, UpdateParameters
            ' replaces it with the caller's current values.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' When updateValues is set, UpdateParameters runs first, so m_parameters is the same
            ' array as paramvalues when InternalValidate is called.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Validate = messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Any exception is logged and turned into a messages object that holds one error with
            ' code 2, so the caller still gets an IGPMessages result.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Describes the river layer as the tool expects it, with the tags SLP, ELEVUP and ELEVDS
    ''' marked apAlways, because RiverSlopeWk writes exactly those three fields. Exceptions are
    ''' logged and swallowed.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As Esri.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim riverLayers As New ApLayers
            Dim apRiver As ApLayer = riverLayers.Create("River", True)
            Dim riverFields As ApFields = apRiver.Fields
            Dim newField As ApField = riverFields.Create("SLP", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)
            newField = riverFields.Create("ELEVUP", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)
            newField = riverFields.Create("ELEVDS", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)

            riverLayers.Add(apRiver, apRiver.TagName)

            '
            Dim parameter As IGPParameter = paramvalues.Element(m_riverIndex)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            ' The field check against the map layer only runs once a river value has been chosen.
            ' The output parameter below is derived from the river parameter whether or not it is
            ' empty.
            If Not gpValue.IsEmpty Then
                Dim mapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apRiver.TagName, "", True, _
                                                               ApLayer.ApLayerType.apLtHydrographyLine, esriGeometryType.esriGeometryPoint, _
                                                               ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(parameter, apRiver, mapLayer)
            End If
            Dim outParameter As IGPParameter = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(parameter, outParameter)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns early when the messages already report an error. Otherwise it also adds nothing, so
    ''' the messages from InternalValidate pass through unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim gpMessage As IGPMessage = Messages
            If gpMessage.IsError Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.Execute
        Try
            ' Repeats the manager lookup from ParameterInfo so that m_apProgMgr, m_configNodeName
            ' and m_mapElementName are set before the layers are resolved below.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '
            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Maps each layer tag to the GP value chosen for it. GetApLayersByGPValueCollection
            ' uses this map together with apSourceLayers to produce the ApLayers that RiverSlopeWk
            ' looks up by tag.
            Dim lyrNamesList As New Hashtable
            Dim apSourceLayers As New ApLayers

            Dim inParameter As IGPParameter = paramvalues.Element(m_rawDEMIndex)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(inParameter)
            Dim apRasterLayer As ApLayer = apSourceLayers.Create("RawDEM", True)
            apSourceLayers.Add(apRasterLayer, apRasterLayer.TagName)
            lyrNamesList.Add(apRasterLayer.TagName, gpValue)
            '
            inParameter = paramvalues.Element(m_riverIndex)
            '
            gpValue = m_gpUtilities.UnpackGPValue(inParameter)
            ' Declares the same three output fields as UpdateParameters, so the resolved River
            ' layer carries definitions for SLP, ELEVUP and ELEVDS.
            Dim riverLayer As ApLayer = apSourceLayers.Create("River", True)
            Dim riverFields As ApFields = riverLayer.Fields
            Dim newField As ApField = riverFields.Create("SLP", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)
            newField = riverFields.Create("ELEVUP", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)
            newField = riverFields.Create("ELEVDS", ApField.ApFieldMustExist.apAlways)
            riverFields.Add(newField, newField.TagName)

            apSourceLayers.Add(riverLayer, riverLayer.TagName)
            lyrNamesList.Add(riverLayer.TagName, gpValue)

            Dim exMessage As String = ""
            Dim resultLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apSourceLayers, lyrNamesList, exMessage, Nothing, "")
            '
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Exit Sub
            End If
            '
            RiverSlopeWk(resultLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' The full exception text, not only its message, goes to both the log and the tool's
            ' messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This member and the other members ending in 1 below are not interface members. Each one
    ''' simply forwards to the matching implemented member.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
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

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Needs apLayers to hold a "River" feature layer and a "RawDEM" raster layer, each with the
    ''' SLP, ELEVUP and ELEVDS field definitions on the river layer. It returns a status text and
    ''' reports failure or cancellation through exMessage, which the caller checks.
    ''' </summary>
    Public Shared Function RiverSlopeWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                                ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim gpUtilities As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim customCursor As IFeatureCursor = Nothing
        Try
            ' source layer
            Dim apRiver As ApLayer = apLayers.GetApLayerByTagName("River")
            Dim riverFc As IFeatureClass
            Dim riverFl As IFeatureLayer = apRiver.pLayer
            riverFc = riverFl.FeatureClass
            '
            Dim apDem As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim demLayer As IRasterLayer = apDem.pLayer
            Dim pemGDS As IGeoDataset = demLayer.Raster
            '
            Dim fieldDef As ApField = apRiver.Fields.GetApFieldByTagName("SLP")
            ' The configured field names are resolved to column positions once, before the loop,
            ' and reused for every feature.
            Dim slpIndex As Integer = riverFc.FindField(fieldDef.Name)
            '
            fieldDef = apRiver.Fields.GetApFieldByTagName("ELEVUP")
            Dim elUpIndex As Integer = riverFc.FindField(fieldDef.Name)
            '
            fieldDef = apRiver.Fields.GetApFieldByTagName("ELEVDS")
            Dim elDsIndex As Integer = riverFc.FindField(fieldDef.Name)

            '
            Dim identify As ESRI.ArcGIS.Carto.IIdentify = demLayer
            '
            Dim unitFactor As Double
            ' If the Z factor cannot be read from the DEM's projection, the run goes on with
            ' factor 1. exMessage is cleared so the caller does not treat this as a failure.
            unitFactor = ApHydro.GDBHelper.ReturnZUnitFactorGP(pemGDS, messages, exMessage)
            If exMessage <> "" Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                unitFactor = 1
                exMessage = ""
            End If

            '
            customCursor = riverFc.Search(Nothing, False)
            Dim riverFeature As IFeature = customCursor.NextFeature

            ' Edits are made inside an edit session opened here and closed either at the end, on
            ' cancel, or in the Catch block.
            gpUtilities.SetupEditSession(riverFc)
            Dim picker As IStepProgressor = Nothing
            If Not (trackcancel Is Nothing) Then
                ' The cancel tracker also acts as the step progressor. Its range is the feature
                ' count and it steps once per feature, so the bar reaches the maximum when the
                ' loop ends.
                picker = trackcancel
                picker.MinRange = 0
                picker.MaxRange = riverFc.FeatureCount(Nothing)
                picker.StepValue = 1
                picker.Message = "Computing river slope.."
                picker.Position = 0
                picker.Show()

            End If
            Dim nEdits As Long = 0
            messages.AddMessage("Computing river slope..")
            Do While Not (riverFeature Is Nothing)
                If Not trackcancel Is Nothing Then
                    ' On cancel, the session is closed with the same False argument as a normal
                    ' finish. The cursor is released in Finally, and the non-empty exMessage makes
                    ' Execute report an error.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        If Not picker Is Nothing Then picker.Hide()
                        gpUtilities.CleanupEditSession(False)
                        RiverSlopeWk = exMessage
                        Exit Function
                    End If
                End If

                ' A copy of the shape is read, so reading its end points does not touch the stored
                ' geometry.
                Dim userCurve As ICurve = riverFeature.ShapeCopy
                '
                'From point
                Dim fromPoint As IPoint = userCurve.FromPoint
                Dim toPoint As IPoint = userCurve.ToPoint
                Dim slp As Double = 0
                Dim elevup As Double = 0
                Dim elevds As Double = 0

                ' The upstream elevation is read from the first identify result's MapTip text. If
                ' the result is null or "NoData", elevup stays 0.
                Dim userArray As IArray = identify.Identify(fromPoint)

                If Not userArray Is Nothing Then
                    Dim userIdentify As ESRI.ArcGIS.Carto.IRasterIdentifyObj = userArray.Element(0)
                    If userIdentify.MapTip = "NoData" Then
                    Else
                        ' CType converts the MapTip text using the current culture. Multiplying by
                        ' unitFactor puts the elevation into the units applied to every feature.
                        elevup = CType(userIdentify.MapTip, Double)
                        elevup = elevup * unitFactor
                    End If
                End If
                '
                '

                'Get the attribute using Identify
                userArray = identify.Identify(toPoint)
                '
                '
                If Not userArray Is Nothing Then
                    ' The same rule applies at the downstream end: if there is no result or the
                    ' value is "NoData", elevds stays 0.
                    Dim userIdentify As ESRI.ArcGIS.Carto.IRasterIdentifyObj = userArray.Element(0)
                    If userIdentify.MapTip = "NoData" Then
                    Else
                        elevds = CType(userIdentify.MapTip, Double)
                        elevds = elevds * unitFactor
                        '
                    End If
                End If
                '
                slp = (elevup - elevds) / userCurve.Length()

                ' Worked example for the slope computed just above: elevup 120.5, elevds 100.5,
                ' unitFactor 1 and a 2000-unit line give slp = (120.5 - 100.5) / 2000 = 0.01. The
                ' elevation difference is scaled by unitFactor, but the length is not.
                riverFeature.Value(slpIndex) = slp
                riverFeature.Value(elUpIndex) = elevup
                riverFeature.Value(elDsIndex) = elevds
                ' Each feature is written back as soon as it is computed, inside the current edit
                ' session.
                riverFeature.Store()

                nEdits += 1
                ' The edit session is closed and reopened after every 5000 stores. With 12000
                ' features it restarts after features 5000 and 10000, and the final
                ' CleanupEditSession closes the remaining 2000.
                If nEdits = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(riverFc)
                    nEdits = 0
                End If

                If Not picker Is Nothing Then picker.Step()
                riverFeature = customCursor.NextFeature
            Loop
            ' Progress Bar
            If Not picker Is Nothing Then picker.Hide()

            '
            gpUtilities.CleanupEditSession(False)

            ' The cursor is released on success here and set to Nothing, so the Finally block does
            ' not release it a second time.
            If Not (customCursor Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(customCursor)
                customCursor = Nothing
            End If
            RiverSlopeWk = "Computing river slope completed successfully!"
        Catch ex As Exception
            ' On an exception the session is closed with True, unlike the False used on normal and
            ' cancelled exits. The exception text becomes both exMessage and the return value.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            RiverSlopeWk = exMessage
        Finally
            If Not (customCursor Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(customCursor)
                customCursor = Nothing
            End If
        End Try
    End Function
End Class
