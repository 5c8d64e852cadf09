' Adds a geoprocessing tool that samples a raw DEM raster under each centroid point feature and
' writes the scaled cell value into the centroid layer's ELEVATION field. ParameterInfo builds
' three parameters (raw DEM input, centroid input, derived output) and records their positions in
' index fields that UpdateParameters and Execute later use to read the parameter values. Validate
' calls ParameterInfo when no parameters are stored yet, which also creates the shared
' m_gpUtilities object that Validate, UpdateParameters and Execute call without checking.
' ParameterInfo and Execute resolve the program manager, config node name and map element name in
' the same way and keep them in fields shared by every method. Execute turns the parameter values
' into named layers and hands them to CentroidElevationWk, which edits the features inside edit
' sessions that are reopened in batches.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto


Public Class GPCentroidElevation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


#Region "Custom members for a function"
    Dim m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; the other methods use it directly, so ParameterInfo must
    ''' have run on this instance before Validate, UpdateParameters or Execute.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate and replaced by the live values in
    ''' UpdateParameters; Validate passes it to InternalValidate as the parameter definitions.
    ''' </summary>
    Dim m_parameters As IArray
    Private m_metaDataFile As String = "CentroidElevation_geohms.xml"
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Full path of BrinoDor.xml, set only when no manager is bound to the current map.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    ''' <summary>
    ''' Left empty when the configuration comes from the file instead of the map.
    ''' </summary>
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and overwritten by the node name that LoadXml returns when the
    ''' file fallback is taken.
    ''' </summary>
    Private m_configNodeName As String
    'indexes for command arguments
    Private m_centroidElevationIndex As Integer
    ''' <summary>
    ''' Together with m_centroidElevationIndex, set in ParameterInfo to match the order of the Add
    ''' calls (raw DEM 0, centroid 1, output 2); reordering those calls requires changing these
    ''' values too, because paramvalues is read by these positions.
    ''' </summary>
    Private m_rawDEMIndex As Integer
    Private m_outputIndex As Integer
#End Region

#Region "IGPFunction2 Implementations"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' FullName looks this value up in the function factory, so changing it breaks that
            ' lookup unless the factory uses the same name.
            Return "CentroidElevation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Centroid Elevation" 'Provide the display name for your function
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory resolves the function name object from Name, which ties this tool to its
            ' registration in that factory.
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return DirectCast(factory.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' The Long field is narrowed with CInt; the stored value fits in the Integer range.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Any exception is logged and the getter falls through to return Nothing; the Finally
            ' block forces a collection and waits for finalizers on every call, success included.
            Try
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefers the manager bound to the current map. Otherwise it loads
                ' BrinoDor.xml from the application path and leaves the map element name
                ' empty.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_geohmsConfigFileName = ApConfig.AppPath() + "BrinoDor.xml"
                    ' LoadXml returns the node name that every later ApConfigGP lookup uses.
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    ' The map element name is derived from the current document and the map's
                    ' name, and it scopes the layer lookups below.
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim apLayer As ApLayer
                ' These initial objects are replaced by the helper results; they only give the
                ' variables a value before the Try work starts.
                Dim parameter As IGPParameterEdit3 = New GPParameterClass()
                Dim outputParameter As IGPParameterEdit3 = New GPParameterClass()
                ' Passed by reference to each GetApLayer call and reused across both lookups.
                Dim layerCheck As String = ""

                'raw dem**********************************************************
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                    m_mapElementName, "RawDEM", layerCheck, True, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.UNKNOWN, esriGeometryType.esriGeometryPoint, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, Nothing)
                ' The configured RawDEM layer, if one is found, supplies the default for this
                ' required input.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(parameter)
                m_rawDEMIndex = 0

                'Centroid**********************************************************
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                    m_mapElementName, "Centroid", layerCheck, True, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.UNKNOWN, esriGeometryType.esriGeometryPoint, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_centroid_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(parameter)
                m_centroidElevationIndex = 1

                'output Table***************************************************
                outputParameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_centroid_features", "Output Centroid Features")
                parameterArray.Add(outputParameter)
                m_outputIndex = 2

                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            ' Reached only after an exception, because the Try block returns on success.
            Return Nothing
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' The first Validate builds the parameter definitions, which also creates
            ' m_gpUtilities and sets the index fields.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If

            ' Schema updates run before InternalValidate, so validation sees the fields added to
            ' the centroid and output parameters.
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, errors)

            Return errors

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Any exception becomes a fresh message set holding a single error with code 2 and the
            ' exception message.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on, the stored parameters are the values being edited instead of the
            ' definitions from ParameterInfo.
            m_parameters = paramvalues


            'get any layer necessary for the wizard
            Dim apLayers As ApLayers = New ApLayers()
            ' Describes what the centroid input must carry: a Centroid layer with an ELEVATION
            ' field marked SHOULD_EXIST, which UpdateGPParameterWithFields uses to adjust the
            ' input's schema.
            Dim apCentroidLayer As ApLayer = apLayers.Create("Centroid", True)
            Dim apFields As ApFields = apCentroidLayer.Fields
            Dim apField As ApField = apFields.Create("ELEVATION", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.SHOULD_EXIST)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apCentroidLayer, apCentroidLayer.TagName)

            'Force schema changes on parameter "Centroid Layer"
            Dim inputParameter As IGPParameter = paramvalues.Element(Me.m_centroidElevationIndex)
            Dim inputValue As IGPValue = m_gpUtilities.UnpackGPValue(inputParameter)
            ' Schema changes apply only once a centroid value has been supplied.
            If (Not inputValue.IsEmpty) Then
                Dim layerCheck As String = ""
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                    m_mapElementName, apCentroidLayer.TagName, layerCheck, True, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.UNKNOWN, esriGeometryType.esriGeometryPoint, _
                                                    ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, ESRI.PRIREFEN.ApFramework.ApLayer.ApHas.UNKNOWN, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(inputParameter, apCentroidLayer, apLayer)
            End If

            'Set up schema for the output table
            Dim outputParameter As IGPParameter = paramvalues.Element(Me.m_outputIndex)
            ' Runs even when the input is empty, so the output schema always follows the centroid
            ' input's current state.
            ApConfigGP.UpdateOutputDETableWithInput(inputParameter, outputParameter)

        Catch ex As Exception
            ' Failures are only logged; the user gets no message from this method.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try
            Dim workMessages As IGPMessage = Messages
            ' When there is no error, the method also adds nothing, so the messages from
            ' InternalValidate reach the caller unchanged.
            If workMessages.IsError() Then
                'If a parameter has already returned an error, 
                'return without adding correction messages
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Resolved again the same way as in ParameterInfo, so the layers found here match the
            ' ones used to build the parameters.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr()
                m_geohmsConfigFileName = ApConfig.AppPath() + "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Get debug level
            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            '************** figure out index of parameters
            Dim gpValueTable As New Hashtable
            ' apLayers lists the required layers by tag, and gpValueTable maps the same tags to
            ' the unpacked values; GetApLayersByGPValueCollection joins the two into real layers.
            Dim apLayers As New ApLayers
            Dim inputValue As IGPValue
            Dim inputParameter As IGPParameter

            inputParameter = paramvalues.Element(Me.m_rawDEMIndex)
            inputValue = m_gpUtilities.UnpackGPValue(inputParameter)
            Dim apLayer As ApLayer = apLayers.Create("RawDEM", True)
            apLayers.Add(apLayer, apLayer.TagName)
            ' Hashtable.Add throws on a duplicate key, so each tag must be added only once.
            gpValueTable.Add(apLayer.TagName, inputValue)

            inputParameter = paramvalues.Element(Me.m_centroidElevationIndex)
            inputValue = m_gpUtilities.UnpackGPValue(inputParameter)
            apLayer = apLayers.Create("Centroid", True)
            Dim apFields As ApFields = apLayer.Fields
            ' This is the field that CentroidElevationWk writes; SHOULD_EXIST marks it as expected
            ' on the centroid layer.
            Dim apField As ApField = apFields.Create("ELEVATION", ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.SHOULD_EXIST)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValueTable.Add(apLayer.TagName, inputValue)

            Dim exMessage As String = ""
            Dim outApLayers As ApLayers
            Dim spatialReference As ISpatialReference = Nothing
            Dim extraInfo As String = ""
            ' Problems are reported through exMessage and not by an exception; a non-empty text
            ' becomes an error with code 2 and stops the run.
            outApLayers = ApConfigGP.GetApLayersByGPValueCollection( _
               m_apProgMgr, m_configNodeName, m_mapElementName, apLayers, gpValueTable, exMessage, spatialReference, extraInfo)
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Return
            End If

            '*********************************** call the workflow function
            CentroidElevationWk(outApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            ' The worker signals failure or cancellation through exMessage; its return value is
            ' not read here.
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' The full exception text, including the stack trace, is sent as the error.
            message.AddError(2, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Samples the RawDEM layer under each Centroid feature, scales the value by the raster's Z
    ''' unit factor, and stores it in ELEVATION. It returns a success text, or the error or cancel
    ''' text, which it also puts in exMessage.
    ''' </summary>
    Private Function CentroidElevationWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                                    ByRef trackcancel As ITrackCancel, _
                                    ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim centroidApLayer As ApLayer
        Dim centroidFeatureLayer As IFeatureLayer
        Dim centroidFeatureClass As IFeatureClass
        Dim elevationApField As ApField
        Dim gpUtilties As IGPUtilities2 = New GPUtilities
        Dim cursor As IFeatureCursor = Nothing
        Try

            centroidApLayer = apLayers.GetApLayerByTagName("Centroid")
            centroidFeatureLayer = centroidApLayer.pLayer
            centroidFeatureClass = centroidFeatureLayer.FeatureClass
            ' Resolves the field positions against the feature class, so the index read from
            ' elevationApField when storing values refers to a real column.
            centroidApLayer.Fields.UpdateFieldsIndex(centroidFeatureClass)
            Dim rawDemApLayer As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim pRawDEMLayer As IRasterLayer = rawDemApLayer.pLayer
            Dim geoDataset As IGeoDataset = pRawDEMLayer.Raster
            elevationApField = centroidApLayer.Fields.GetApFieldByTagName("ELEVATION")
            ' The raster layer is queried through IIdentify, so each sample is taken from the
            ' layer at the feature's shape.
            Dim rawRasterIdentify As IIdentify = pRawDEMLayer
            ' If the factor cannot be read, the text is passed on, a warning is added, exMessage
            ' is cleared so the run continues, and 1 is used; with a factor of 0.5, a cell value
            ' of 120 would be stored as 60.
            Dim zUnitFactor As Double = ApHydro.GDBHelper.ReturnZUnitFactorGP(geoDataset, messages, exMessage)
            If (exMessage <> "") Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                exMessage = ""
                zUnitFactor = 1.0
            End If
            'get the features to work on
            Dim pFeatureSelection As IFeatureSelection
            pFeatureSelection = centroidFeatureLayer
            Dim pFeatureSelectionSet As ISelectionSet
            pFeatureSelectionSet = pFeatureSelection.SelectionSet()
            Dim iCount As Long
            iCount = pFeatureSelectionSet.Count
            ' With no selection, every feature in the class is selected by ID; with a selection,
            ' only the selected features are processed.
            If iCount = 0 Then
                pFeatureSelectionSet = centroidFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            iCount = pFeatureSelectionSet.Count
            ' Searching with recycling off gives each feature its own object, which matters
            ' because Store is called on it.
            pFeatureSelectionSet.Search(Nothing, False, cursor)
            Dim pFeature As IFeature = cursor.NextFeature

            ' An edit session is opened before the first Store; the loop closes and reopens it in
            ' batches.
            gpUtilties.SetupEditSession(centroidFeatureClass)
            Dim stepProg As IStepProgressor = Nothing
            ' The cancel tracker doubles as the step progressor; a range of 0 to iCount with a
            ' step of 1 reaches the maximum after one step per feature.
            If Not trackcancel Is Nothing Then
                stepProg = trackcancel
                stepProg.MinRange = 0
                stepProg.MaxRange = iCount
                stepProg.StepValue = 1
                stepProg.Message = "Computing centroid elevation.."
                stepProg.Position = 0
                stepProg.Show()
            End If
            messages.AddMessage("Computing centroid elevation..")
            Dim editCount As Long = 0
            Dim elevation As Double
            Do Until pFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' On cancel, the edit session is closed with the same argument used on normal
                    ' completion, and the Finally block still releases the cursor after Exit
                    ' Function.
                    If Not trackcancel.Continue Then
                        gpUtilties.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        CentroidElevationWk = exMessage
                        Exit Function
                    End If
                End If
                ' Stays 0 when Identify returns Nothing or the cell's map tip is NoData, so those
                ' features get an elevation of 0.
                elevation = 0
                Dim pIDArray As IArray = rawRasterIdentify.Identify(pFeature.ShapeCopy)
                If Not pIDArray Is Nothing Then
                    ' Only the first identify result is used.
                    Dim pRasterIdentifyObj As IRasterIdentifyObj = pIDArray.Element(0)
                    If pRasterIdentifyObj.MapTip <> "NoData" Then
                        ' CDbl parses with the current culture; a non-numeric tip throws and is
                        ' handled by the Catch block. A tip of "152.5" with a factor of 1 stores
                        ' 152.5.
                        elevation = CDbl(pRasterIdentifyObj.MapTip)
                        elevation = elevation * zUnitFactor
                    End If
                End If

                pFeature.Value(elevationApField.index) = elevation
                pFeature.Store()
                editCount = editCount + 1
                ' Every 5000 stores, the session is closed and reopened. With 12000 features, this
                ' happens after 5000 and 10000, and the last 2000 are closed by the cleanup after
                ' the loop.
                If editCount = 5000 Then
                    gpUtilties.CleanupEditSession(False)
                    gpUtilties.SetupEditSession(centroidFeatureClass)
                    editCount = 0
                End If
                If Not stepProg Is Nothing Then stepProg.Step()
                pFeature = cursor.NextFeature
            Loop
            If Not stepProg Is Nothing Then stepProg.Hide()
            gpUtilties.CleanupEditSession(False)
            ' Set to Nothing after release, so the Finally block does not release the cursor
            ' again.
            If Not cursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            CentroidElevationWk = "Computing centroid elevation completed successfully!"

        Catch e As Exception
            ' The error path closes the session with True, unlike the False used on completion and
            ' on cancel.
            gpUtilties.CleanupEditSession(True)
            exMessage = e.ToString
            CentroidElevationWk = exMessage
        Finally
            If Not cursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This member and the other members ending in 1 are public forwarders outside the interface;
    ''' each one calls its implementing counterpart, so the behaviour is identical.
    ''' </summary>
    Public Function GetRenderer1(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Each read rebuilds the parameters and re-resolves the manager and index fields, as
    ''' ParameterInfo does.
    ''' </summary>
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

    ''' <summary>
    ''' Runs the full Execute path, including manager resolution and error reporting through
    ''' message.
    ''' </summary>
    Public Sub Execute1(paramvalues As ESRI.ArcGIS.esriSystem.IArray, trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, message As ESRI.ArcGIS.Geodatabase.IGPMessages)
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

    ''' <summary>
    ''' Shares the lazy ParameterInfo initialization that Validate performs on its first call.
    ''' </summary>
    Public Function Validate1(paramvalues As ESRI.ArcGIS.esriSystem.IArray, updateValues As Boolean, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

End Class
