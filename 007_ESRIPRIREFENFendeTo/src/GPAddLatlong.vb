' Implements a geoprocessing tool that writes degree_minute_second text for latitude and longitude
' into the LATDMS and LONGDMS fields of a point feature class. ParameterInfo builds the input and
' derived output parameters, records their positions in m_pointIndex and m_outputIndex, and
' creates m_gpUtilities, which Validate, UpdateParameters and Execute all rely on, so it must run
' first. Validate refreshes parameters, then runs the framework's internal validation. Execute
' resolves the configuration manager, binds the "Point" layer description to the chosen input, and
' hands the resolved layer to AddLatLongWk. AddLatLongWk edits the selected features, or all
' features when none are selected, inside edit sessions.
Imports ESRI.ArcGIS.ADF
Imports esriSystem = ESRI.ArcGIS.esriSystem
Imports esriGeodatabase = ESRI.ArcGIS.Geodatabase
Imports esriCarto = ESRI.ArcGIS.Carto
Imports esriDataSourcesGDB = ESRI.ArcGIS.DataSourcesGDB
Imports esriGeometry = ESRI.ArcGIS.Geometry
Imports esriDatasourcesFile = ESRI.ArcGIS.DataSourcesFile
Imports Geoprocessing = ESRI.ArcGIS.Geoprocessing
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto

Public Class GPAddLatLong
    Implements IGPFunction2
    '
    Private m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor
    Private m_gpUtilities As Geoprocessing.IGPUtilities2

    Private m_parameters As esriSystem.IArray
    Private m_metaDataFile As String = "AddLatLong_geohms.xml"
    ''' <summary>
    ''' HelpContext narrows this Long to Integer with CInt.
    ''' </summary>
    Private m_helpContextID As Long = 60030018 'defined in the XML file
    Dim m_geohmsConfigFileName As String
    Dim m_mapElementName As String
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_configNodeName As String
    Dim m_pointIndex As Integer
    Dim m_outputIndex As Integer

    ' Name of the function in arctoolbox - needs to be updated if changed in xml file
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "AddLatitudeLongitude"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Add Latitude Longitude"
        End Get
    End Property

    ReadOnly Property FullName() As esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim toolboxFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            ' The factory looks the function up by the same string that Name returns, so the two
            ' must stay identical.
            Return CType(toolboxFactory.GetFunctionName("AddLatitudeLongitude"), esriSystem.IName)
        End Get
    End Property

    Function GetRenderer(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ' Function HelpContext and HelpFile are added to provide help specific for your custom tool
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created lazily here only; Validate reaches this getter before using
                ' m_gpUtilities, and Execute uses it without creating it.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New Geoprocessing.GPUtilities
                '
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim cParameters As esriSystem.IArray = New esriSystem.Array
                Dim pParameter1 As IGPParameterEdit3 = New Geoprocessing.GPParameter
                Dim pParameter2 As IGPParameterEdit3 = New Geoprocessing.GPParameter
                '
                Dim strTmp As String = ""
                Dim pLayer As ApLayer
                '
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                                                "Point", strTmp, True)
                pParameter1 = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_point_features", Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                        Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                cParameters.Add(pParameter1)
                ' These indices record each parameter's position in cParameters; UpdateParameters
                ' and Execute read paramvalues by them, so they must follow the order of the Add
                ' calls.
                m_pointIndex = 0
                '
                pParameter2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_point_features", "Output Point Features")
                cParameters.Add(pParameter2)
                m_outputIndex = 1
                '
                ParameterInfo = cParameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces collection and finalizers so COM objects created while building
                ' parameters are released promptly.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As esriGeodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter definitions are cached on the first call; UpdateParameters later
            ' replaces m_parameters with the live values.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            '
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            '
            Dim gpMessages As esriGeodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            '
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On failure, a fresh message list holding a single error built from the exception
            ' message is returned instead of the validation result.
            Dim errMessages As esriGeodatabase.IGPMessages = New esriGeodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Sub UpdateParameters(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            ' Builds an in-memory description: a layer tagged "Point" that must contain fields
            ' tagged LATDMS and LONGDMS. Execute builds the identical description, so both must be
            ' changed together.
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            '
            pApLayer = pApLayers.Create("Point", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("LATDMS", ApField.ApFieldMustExist.Exist)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LONGDMS", ApField.ApFieldMustExist.Exist)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            '
            Dim pParamIn As Geoprocessing.IGPParameter
            Dim pOutValue As esriGeodatabase.IGPValue

            pParamIn = CType(paramvalues.Element(m_pointIndex), Geoprocessing.IGPParameter)
            pOutValue = m_gpUtilities.UnpackGPValue(pParamIn)
            '
            If Not pOutValue.IsEmpty Then
                Dim pPointLayer As ApLayer = _
                    ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, pApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pParamIn, pApLayer, pPointLayer)
            End If
            '
            Dim pParamOut As Geoprocessing.IGPParameter
            '
            pParamOut = CType(paramvalues.Element(m_outputIndex), Geoprocessing.IGPParameter)
            ' Keeps the derived output in step with the input parameter, whether or not the input
            ' is set.
            Call ApConfigGP.UpdateOutputDETableWithInput(pParamIn, pParamOut)
            '
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager, ByVal Messages As esriGeodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Treats the message collection as a single message and returns early when it reports
            ' an error.
            Dim msgs As esriGeodatabase.IGPMessage = CType(Messages, esriGeodatabase.IGPMessage)
            If msgs.IsError Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, _
                ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As esriGeodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim strTmp As String
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            '
            Dim nDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Maps the layer tag "Point" to the user's input value; GetApLayersByGPValueCollection
            ' uses this map to bind the description to the actual layer.
            Dim tagFieldNames As Hashtable = New Hashtable
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            '
            pApLayer = pApLayers.Create("Point", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("LATDMS", ApField.ApFieldMustExist.Exist)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LONGDMS", ApField.ApFieldMustExist.Exist)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            '
            Dim pParamIn As Geoprocessing.IGPParameter
            Dim pOutValue As esriGeodatabase.IGPValue

            pParamIn = CType(paramvalues.Element(m_pointIndex), Geoprocessing.IGPParameter)
            pOutValue = m_gpUtilities.UnpackGPValue(pParamIn)
            tagFieldNames.Add(pApLayer.TagName, pOutValue)
            '
            strTmp = ""
            Dim pInAuApLayers As ApLayers = _
                ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
                                        m_configNodeName, _
                                        m_mapElementName, _
                                        pApLayers, _
                                        tagFieldNames, strTmp)
            ' A non-empty strTmp means the layer could not be resolved; it becomes an error and
            ' nothing is edited.
            If strTmp <> "" Then
                message.AddError(2, strTmp)
                Return
            End If
            '
            Call AddLatLongWk(pInAuApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, strTmp)
            '
            If strTmp <> "" Then
                message.AddError(2, strTmp)
                Return
            End If
            '
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The full exception text, including the stack trace, is reported to the tool's
            ' messages as well as the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each member from here to Validate1 forwards to the matching interface member, so callers get
    ''' the same result through either name.
    ''' </summary>
    Function GetRenderer1(pParam As Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function


    ReadOnly Property ParameterInfo1() As esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Sub Execute1(paramvalues As esriSystem.IArray, _
                trackcancel As esriSystem.ITrackCancel, _
                envMgr As Geoprocessing.IGPEnvironmentManager, _
                message As esriGeodatabase.IGPMessages)
        Call Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean
        Return Me.IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Function Validate1(paramvalues As esriSystem.IArray, _
                        updateValues As Boolean, _
                        envMgr As Geoprocessing.IGPEnvironmentManager) As esriGeodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    '
    Public Function AddLatLongWk(apLayers As ApLayers, _
                                 debug As Integer, _
                                 ByRef trackcancel As esriSystem.ITrackCancel, _
                                 ByRef messages As esriGeodatabase.IGPMessages, _
                                 ByRef exMessage As String) As String
        ' A local GPUtilities holds its own edit session next to m_gpUtilities, and each exit path
        ' below cleans up both.
        Dim gpUtilities As Geoprocessing.IGPUtilities2 = New Geoprocessing.GPUtilities
        Dim curFeature As esriGeodatabase.IFeatureCursor = Nothing

        Try
            Dim pApLayer As ApLayer
            pApLayer = apLayers.GetApLayerByTagName("Point")
            Dim pFeatureLayer As esriCarto.IFeatureLayer
            pFeatureLayer = pApLayer.pLayer
            Dim pFeatureClass As esriGeodatabase.IFeatureClass
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Column indexes are found through the field names configured for the LATDMS and
            ' LONGDMS tags, so renamed fields still resolve.
            Dim latdmsCol As Long = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("LATDMS").Name)
            Dim lonDMSFld As Long = pFeatureClass.FindField(pApLayer.Fields.GetApFieldByTagName("LONGDMS").Name)
            '
            Dim lngSelectCount As Long
            Dim selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            '
            Dim pFeatSelection As esriCarto.IFeatureSelection
            pFeatSelection = pFeatureLayer
            selectionSet = pFeatSelection.SelectionSet
            lngSelectCount = selectionSet.Count
            ' With no selection on the layer, every feature is selected with a null filter as an
            ' ID set, so the tool works on either the selection or the whole class.
            If lngSelectCount = 0 Then
                selectionSet = pFeatureClass.Select(Nothing, esriGeodatabase.esriSelectionType.esriSelectionTypeIDSet, esriGeodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            lngSelectCount = selectionSet.Count
            ' Non-recycling search gives each feature its own object, which is needed because each
            ' one is changed and stored.
            selectionSet.Search(Nothing, False, curFeature)
            gpUtilities.SetupEditSession(CType(pFeatureClass, esriGeodatabase.IClass))
            '
            Dim pStepPro As esriSystem.IStepProgressor

            ' The progressor's range equals the feature count, so one Step per stored feature
            ' moves it from 0 to the end.
            If Not trackcancel Is Nothing Then
                pStepPro = trackcancel
                pStepPro.MinRange = 0
                pStepPro.MaxRange = lngSelectCount
                pStepPro.StepValue = 1
                pStepPro.Message = "Adding latitude and logitude for points.."
                pStepPro.Position = 0
                pStepPro.Show()
            End If
            messages.AddMessage("Adding latitude and logitude for points..")
            '
            ' To warn other ArcHydro tools to behave because of a currentyly running
            '   Edit session
            m_gpUtilities.SetupEditSession(pFeatureClass)
            '
            Dim pSpatialRefEnv As esriGeometry.SpatialReferenceEnvironment
            pSpatialRefEnv = New esriGeometry.SpatialReferenceEnvironment
            Dim degVal As Long
            Dim minVal As Long
            Dim secVal As Double
            Dim lngEdits As Long
            Dim pGeoCoordSpRef As esriGeometry.IGeographicCoordinateSystem
            Dim pSpRef As esriGeometry.ISpatialReference
            ' Each point is projected into NAD 1983 geographic coordinates, so X and Y are
            ' longitude and latitude in degrees.
            pGeoCoordSpRef = CType(pSpatialRefEnv, esriGeometry.ISpatialReferenceFactory).CreateGeographicCoordinateSystem(CInt(esriGeometry.esriSRGeoCSType.esriSRGeoCS_NAD1983))
            pSpRef = pGeoCoordSpRef
            ' The false origin at -180, -90 covers the whole globe, and 1000000 units per degree
            ' keep coordinates to a millionth of a degree.
            pSpRef.SetFalseOriginAndUnits(-180, -90, 1000000)
            Dim pLatLonFormat As ILatLonFormat
            pLatLonFormat = New LatLonFormat
            Dim pFeature As esriGeodatabase.IFeature

            pFeature = curFeature.NextFeature

            Do While Not pFeature Is Nothing
                ' Cancellation is checked before each feature; both edit sessions are closed with
                ' False, as on normal completion, before leaving.
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    gpUtilities.CleanupEditSession(False)
                    m_gpUtilities.CleanupEditSession(False)
                    Exit Function
                End If

                Dim pGeometry As esriGeometry.IPoint
                ' ShapeCopy is projected so the stored geometry keeps its own spatial reference.
                pGeometry = pFeature.ShapeCopy

                Dim pPoint As esriGeometry.IPoint
                pPoint = pGeometry
                pPoint.Project(pSpRef)

                ' Y after projection is latitude in degrees.
                pLatLonFormat.GetDMS(pPoint.Y, degVal, minVal, secVal)
                ' Math.Round rounds to whole seconds, and a result of 60 is carried into
                ' minutes. Halves round to even: 36.5 becomes 36 and 37.5
                ' becomes 38.
                secVal = Math.Round(secVal, 0)
                ' Example: GetDMS gives 45, 59, 59.7; rounding makes seconds 60, and CarryDMS
                ' turns that into 45, 60, 0 and then 46, 0, 0, stored as "46_0_0".
                Call CarryDMS(degVal, minVal, secVal)
                ' Seconds are already whole, so the Double concatenates with no decimal part.
                pFeature.Value(latdmsCol) = degVal & "_" & minVal & "_" & secVal

                ' X is longitude; points west of the prime meridian give a negative degree value,
                ' which CarryDMS handles.
                pLatLonFormat.GetDMS(pPoint.X, degVal, minVal, secVal)
                secVal = Math.Round(secVal, 0)
                Call CarryDMS(degVal, minVal, secVal)
                pFeature.Value(lonDMSFld) = degVal & "_" & minVal & "_" & secVal

                ' Store writes both fields within the current edit session.
                pFeature.Store()

                lngEdits = lngEdits + 1
                ' Every 1000 stored features the edit session is closed, garbage is collected and
                ' a new session is opened. This releases COM objects held by the edits; the
                ' counter then starts again from zero.
                If lngEdits = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(pFeatureClass)
                    lngEdits = 0
                End If
                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                End If
                pFeature = curFeature.NextFeature
            Loop
            ' Progress is hidden before the sessions close; the Finally block releases the cursor
            ' again if the Catch path left it set.
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            '
            gpUtilities.CleanupEditSession(False)
            m_gpUtilities.CleanupEditSession(False)
            '
            If Not curFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(curFeature)
                curFeature = Nothing
            End If

            ' On success the text returned is a status message, and exMessage stays as the caller
            ' passed it.
            Return "Adding latitude and longitude for points completed successfully!"
        Catch ex As Exception
            ' On failure both sessions are cleaned up with True, unlike the False used on success
            ' or cancel, and the exception text is returned and passed out through exMessage.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            m_gpUtilities.CleanupEditSession(True)
            Return exMessage
        Finally
            If Not curFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(curFeature)
                curFeature = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Carries a rounded second value of 60 into minutes, then 60 minutes into degrees. After
    ''' rounding, the seconds are whole, so one subtraction is enough. The degree moves away from
    ''' zero according to its sign: -77, 59, 60 becomes -77, 60, 0 and then -78, 0, 0.
    ''' </summary>
    Private Sub CarryDMS(ByRef degVal As Long, ByRef minVal As Long, ByRef secVal As Double)
        If secVal >= 60 Then
            secVal = secVal - 60
            minVal = minVal + 1
        End If
        If minVal >= 60 Then
            minVal = minVal - 60
            If degVal < 0 Then degVal = degVal - 1 Else degVal = degVal + 1
        End If
    End Sub

End Class
