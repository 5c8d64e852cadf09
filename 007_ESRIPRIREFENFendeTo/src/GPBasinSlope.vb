' Computes, for each subbasin polygon, the mean of a slope raster inside it and writes that mean
' into the subbasin's BASINSLOPE field, as a geoprocessing tool. ParameterInfo builds three
' parameters (slope raster, subbasin features, derived output) and records their positions.
' Validate and UpdateParameters read the parameters at those positions and match them against the
' configured layers. Execute resolves the chosen layers and hands them to BasinSlopeWk, which runs
' zonal statistics and stores the means inside an edit session. The program manager, config node
' name and map element name are fields shared across calls, and ParameterInfo must run before the
' other members read the indexes and m_gpUtilities.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Convert
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

''' <summary>
''' ComVisible with AutoDispatch exposes this class to COM through a late-bound dispatch interface,
''' so the geoprocessing framework can create and call it.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDispatch)> _
Public Class GPBasinSlope
    Implements IGPFunction2
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled lazily from ParameterInfo by Validate and Execute, and replaced by the caller's
    ''' current values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As [String] = "BasinSlope_geohms.xml"
    ''' <summary>
    ''' HelpContext narrows this Long to Integer; the value lies within Integer's range.
    ''' </summary>
    Private m_helpContextID As Long = 60030018
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Nothing on the first call, so the first GetProgMgrInMap call receives Nothing; it is later
    ''' set from LoadXml and passed back on subsequent lookups.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' These three indexes are set by ParameterInfo to 0, 1 and 2, in the order the parameters are
    ''' added; UpdateParameters and Execute read paramvalues at these positions, so reordering the
    ''' Add calls means changing the assignments as well.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_slopeGridIndex As Integer
    Private m_outputIndex As Integer
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Supplies GetZonalTable, which BasinSlopeWk uses to build the per-subbasin mean table.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions

    Public ReadOnly Property Name() As [String]
        Get
            Return "BasinSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As [String]
        Get
            Return "Basin Slope"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName
        Get
            ' The function name is looked up from the GeoHMS factory by Name, so Name must match
            ' the name that factory registers for this tool.
            Dim name As IGPFunctionFactory
            name = New GPFunctionFactoryGeoHMS
            Return name.GetFunctionName(Me.Name)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As [String]
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As [Boolean]
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As [String]
        Get
            Return m_metaDataFile
        End Get
    End Property
    'Construct the dialog associated with the geoprocessing function.
    Public ReadOnly Property DialogCLSID() As UID
        Get
            Return Nothing
        End Get
    End Property

    'Returns the number of parameters for the geoprocessing function.
    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Dim functionParameters As IArray
            Try
                ' Created lazily here only; Validate and UpdateParameters call it without
                ' checking, so they rely on ParameterInfo having run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Prefers a program manager already bound to the current map; when none is found,
                ' the XML config is loaded from the application path and the map element name
                ' stays empty.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    ' The element name is derived from the map document and the active map, and
                    ' keys the layer lookups below.
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                functionParameters = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim paramvar As IGPParameterEdit3
                Dim derivedOutParam As IGPParameterEdit3
                paramvar = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                derivedOutParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                Dim pLayer As ApLayer
                Dim user_msg As String = ""
                'Add slope grid as ApLayer object
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Slope", user_msg, True, ApLayer.ApLayerType.APANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.APHAS_NONE, ApLayer.ApHas.APHAS_NONE, Nothing)
                ' Wraps the configured "Slope" layer as a required input parameter named
                ' in_slope_raster.
                paramvar = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_slope_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                functionParameters.Add(paramvar)
                m_slopeGridIndex = 0

                'Add subbasin features as ApLayer object
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", user_msg, True, ApLayer.ApLayerType.APANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.APHAS_NONE, ApLayer.ApHas.APHAS_NONE, Nothing)
                paramvar = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                functionParameters.Add(paramvar)
                m_subbasinIndex = 1

                ' The derived output takes no user input; UpdateParameters fills its schema from
                ' the subbasin input.
                derivedOutParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", "Output Subbasin Features")
                functionParameters.Add(derivedOutParam)
                m_outputIndex = 2

                Return functionParameters
            Catch ex As Exception
                ' After a failure is logged, the property returns Nothing, so callers receive no
                ' parameter array.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            Finally
                ' Forces a collection and waits for finalizers so the COM wrappers created while
                ' building parameters are released before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As [Boolean], ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try

            ' First use builds the parameter definitions, which also sets m_gpUtilities and the
            ' index fields.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then
                ' Parameters are updated before internal validation so the messages reflect the
                ' refreshed values; UpdateParameters also swaps m_parameters for paramvalues.
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, msgs)
            Return msgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Any exception becomes a fresh message set holding a single error, so the caller
            ' always gets a message object back.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function


    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            Dim pMapLayer As ApLayer
            Dim pFields As ApFields
            Dim pField As ApField
            Dim pApLayers As ApLayers
            Dim pLayer As ApLayer
            Dim pGpParam As IGPParameter
            Dim pParam As IGPParameter
            Dim pGPval As IGPValue

            ' From here on, m_parameters is the caller's value array, which the next Validate
            ' passes to InternalValidate.
            m_parameters = paramvalues
            pApLayers = New ApLayers

            ' Builds a template of the expected layers by tag name; it is compared with the map
            ' layer to update each parameter's field information.
            pLayer = pApLayers.Create("Slope", True)
            pApLayers.Add(pLayer, pLayer.TagName)
            'Update slope grid, dataType should be raster dataset
            pGpParam = paramvalues.Element(m_slopeGridIndex)
            pGPval = m_gpUtilities.UnpackGPValue(pGpParam)
            ' The map layer is looked up only once the user has supplied a value, so empty
            ' parameters are left untouched.
            If Not pGPval.IsEmpty Then
                pMapLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, pLayer.TagName, "", True, ApLayer.ApLayerType.APANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.APHAS_NONE, ApLayer.ApHas.APHAS_NONE, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pGpParam, pLayer, pMapLayer)
            End If

            pLayer = pApLayers.Create("Subbasin", True)
            pFields = pLayer.Fields
            ' Flagged APFIELD_EXIST: the subbasin class is expected to already contain BASINSLOPE,
            ' since BasinSlopeWk writes into that field's index and never creates it.
            pField = pFields.Create("BASINSLOPE", ApField.ApFieldMustExist.APFIELD_EXIST)
            pFields.Add(pField, pField.TagName)
            pApLayers.Add(pLayer, pLayer.TagName)
            'Update subbasin feature class, dataType should be polygon feature class, add mean slope field to the fields of the added layer
            pGpParam = paramvalues.Element(m_subbasinIndex)
            pGPval = m_gpUtilities.UnpackGPValue(pGpParam)
            If Not pGPval.IsEmpty Then
                pMapLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, pLayer.TagName, "", True, ApLayer.ApLayerType.APANY_LAYER, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.APHAS_NONE, ApLayer.ApHas.APHAS_NONE, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pGpParam, pLayer, pMapLayer)
            End If

            'UpdateOutput subbasin feature class with params, BasinSlope polygon feature class
            pParam = paramvalues.Element(m_outputIndex)
            ' pGpParam still holds the subbasin parameter here, so the derived output is updated
            ' from the subbasin input.
            Call ApConfigGP.UpdateOutputDETableWithInput(pGpParam, pParam)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub


    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try

            Dim pMsg As IGPMessage
            pMsg = Messages
            If pMsg.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Try
            ' ParameterInfo also creates m_gpUtilities and sets the parameter indexes read below.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Re-resolved at each run, as in ParameterInfo, so the map current at execution time
            ' is used.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfig.ProgDebugLevel
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField

            ' Maps each tag name to its unpacked value; Hashtable.Add throws on a duplicate key,
            ' so each tag must be added once.
            Dim pLayerNdGPValues As Hashtable = New Hashtable
            Dim pParam As IGPParameter
            Dim pGPval As IGPValue
            pApLayers = New ApLayers

            'Add slope grid to apLayers for use
            pParam = paramvalues.Element(m_slopeGridIndex)
            pGPval = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = pApLayers.Create("Slope", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pLayerNdGPValues.Add(pApLayer.TagName, pGPval)


            'Add Subbasin feature class to apLayers for use
            pParam = paramvalues.Element(m_subbasinIndex)
            pGPval = m_gpUtilities.UnpackGPValue(pParam)
            pApLayer = pApLayers.Create("Subbasin", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("BASINSLOPE", ApField.ApFieldMustExist.APFIELD_EXIST)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pLayerNdGPValues.Add(pApLayer.TagName, pGPval)

            'Call function to create output target for output, that is this function's requirement
            Dim msg As String = ""
            Dim resultApLayers As ApLayers
            ' Resolves each template tag against its parameter value into layers with live
            ' objects; a non-empty msg stops the run before any edit starts.
            resultApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, pApLayers, pLayerNdGPValues, msg, Nothing, "")
            If msg <> "" Then
                message.AddError(2, msg) : Return
            End If

            Dim returnMsg As String
            ' Failure is detected through msg, which BasinSlopeWk sets only on failure; on success
            ' it stays empty.
            returnMsg = BasinSlopeWk(resultApLayers, debug, trackcancel, message, msg)
            If msg <> "" Then
                message.AddError(2, msg) : Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' The full exception text, stack included, goes to the tool's messages as well as the
            ' log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    'FUNCTION: GetRenderer
    'PURPOSE:  Get the Renderer which draws the symbology for a specified parameter.
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        'By returning Nothing, the default renderer will be used.
        Return Nothing
    End Function

    'Construct the dialog associated with the geoprocessing function.
    Public ReadOnly Property DialogCLSID1() As UID Implements IGPFunction2.DialogCLSID
        Get
            ' Forwards to DialogCLSID, which returns Nothing.
            Return DialogCLSID
        End Get
    End Property

    'Returns the number of parameters for the geoprocessing function.
    Public ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    'Returns the name of the the geoprocessing function.
    Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    'Function that executes using the input parameter values.
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    'Returns the fully qualified name of the geoprocessing function.
    Public ReadOnly Property FullName1() As IName Implements IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    'Returns the HelpContext ID included in the ArcToolbox Help file.
    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    'Returns the location of the ArcToolbox Help file.
    Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    'Indicates whether the geoprocessing function is licensed for execution.
    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    'Returns the location of the metadata file associated with the geoprocessing function.
    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    'Returns the name of the the geoprocessing function.
    Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    'Function that performs validation checks on the input parameters.
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As [Boolean], ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function


    ''' <summary>
    ''' Returns a status string. On every failure path (environment error, cancel, missing zonal
    ''' table, exception) it also copies the text into exMessage, which Execute checks. On success
    ''' exMessage is left as passed in.
    ''' </summary>
    Public Function BasinSlopeWk(ByVal apLayers As ApLayers, _
                ByVal debug As Integer, _
                ByRef trackcancel As ITrackCancel, _
                ByRef messages As IGPMessages, _
                ByRef exMessage As String) As String

        Dim pCursor As ICursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim editCount As Long = 0
        Dim pStepProgressor As IStepProgressor = Nothing
        ' A local GPUtilities instance, separate from m_gpUtilities, owns the edit session opened
        ' and closed below.
        Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass

        Try
            Dim zonalDataset As IDataset
            Dim fcDescriptor As IFeatureClassDescriptor
            Dim subbasinFeature As IFeature
            Dim featureSelection As IFeatureSelection
            Dim rasterAnalysisEnv As IRasterAnalysisEnvironment
            Dim zonalRow As IRow
            Dim selCount As Long
            Dim selectionSet As ISelectionSet
            Dim slopeDataset As IGeoDataset
            Dim slopeApLayer As ApLayer
            Dim slopeFieldIndex As Integer
            Dim slopeLayer As IRasterLayer
            Dim pApLayer As ApLayer
            Dim subbasinClass As IFeatureClass
            Dim subbasinLayer As IFeatureLayer
            Dim zonalTable As ITable
            Dim zonalOp As IZonalOp
            Dim zoneDataset As IGeoDataset
            Dim queryFilter As IQueryFilter

            pApLayer = apLayers.GetApLayerByTagName("Subbasin")
            subbasinLayer = pApLayer.pLayer
            subbasinClass = subbasinLayer.FeatureClass
            ' Resolves the configured field indexes against the actual feature class; the
            ' BASINSLOPE index read further down depends on this step.
            pApLayer.Fields.UpdateFieldsIndex(subbasinClass)

            slopeApLayer = apLayers.GetApLayerByTagName("Slope")
            slopeLayer = slopeApLayer.pLayer
            slopeDataset = slopeLayer.Raster

            'Set mask/snap/extent on the slope grid
            rasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(slopeDataset, exMessage, Nothing)
            ' SetNewDefaultEnvironment reports failure through exMessage, and the function then
            ' returns before any edit session is opened.
            If exMessage <> "" Then BasinSlopeWk = exMessage : Exit Function

            zonalOp = New RasterZonalOpClass

            'Use the selected subbasins, or all of them when nothing is selected
            featureSelection = subbasinLayer
            selectionSet = featureSelection.SelectionSet
            selCount = selectionSet.Count
            ' With nothing selected, Select with a Nothing filter gathers every feature of the
            ' class. For example, 0 selected out of 120 gives 120 features, while 3 selected gives
            ' only those 3.
            If selCount = 0 Then
                selectionSet = subbasinClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            selCount = selectionSet.Count
            ' The False argument asks for a non-recycling cursor, so each returned feature is its
            ' own object and can be stored individually.
            selectionSet.Search(Nothing, False, pFeatureCursor)

            fcDescriptor = New FeatureClassDescriptorClass
            ' The OID field is the zone value, so each zone in the zonal table carries its
            ' subbasin's ObjectID as VALUE; the query in the loop depends on this.
            fcDescriptor.CreateFromSelectionSet(selectionSet, Nothing, subbasinClass.OIDFieldName)
            zoneDataset = fcDescriptor

            ' The edit session is started before the first Store and must be cleaned up on every
            ' exit path, which each return below does.
            gpUtilities.SetupEditSession(subbasinClass)

            If trackcancel IsNot Nothing Then
                ' The track-cancel object is queried for its step-progressor interface; progress
                ' is shown only when a tracker is supplied.
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                ' The range is the subbasin count with a step of 1. For 300 subbasins it
                ' runs from 0 to 300.
                pStepProgressor.MaxRange = selCount
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Computing basin slope.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            messages.AddMessage("Computing basin slope..")

            slopeFieldIndex = pApLayer.Fields.GetApFieldByTagName("BASINSLOPE").index

            'Mean slope of each subbasin
            zonalTable = m_hmsFunctions.GetZonalTable(zonalOp, zoneDataset, slopeDataset, True, 0)
            If zonalTable IsNot Nothing Then
                subbasinFeature = pFeatureCursor.NextFeature
                Do While subbasinFeature IsNot Nothing
                    ' Cancellation is checked before each feature. It hides the progressor, ends
                    ' the edit session, deletes the temporary zonal table and returns the cancel
                    ' message.
                    If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue Then
                        If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
                        gpUtilities.CleanupEditSession(False)
                        zonalDataset = zonalTable
                        If zonalDataset.CanDelete Then zonalDataset.Delete()
                        exMessage = "Operation cancelled by the user!"
                        BasinSlopeWk = exMessage : Exit Function
                    End If

                    queryFilter = New QueryFilterClass
                    ' For a subbasin with OID 42 the clause is "VALUE = 42", matching the zone row
                    ' produced for that polygon.
                    queryFilter.WhereClause = "VALUE = " & subbasinFeature.OID & ""
                    pCursor = zonalTable.Search(queryFilter, False)
                    zonalRow = pCursor.NextRow
                    ' When no zonal row exists for a subbasin, its BASINSLOPE value is left as it
                    ' was.
                    If zonalRow IsNot Nothing Then
                        subbasinFeature.Value(slopeFieldIndex) = zonalRow.Value(zonalTable.FindField("MEAN"))
                        subbasinFeature.Store()
                    End If
                    ' Each per-feature cursor is released at once so COM cursors do not pile up
                    ' over thousands of subbasins.
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing

                    editCount = editCount + 1
                    ' The counter counts every visited feature, including those with no zonal row.
                    ' With 12000 features the session restarts after 5000 and 10000, and the final
                    ' 2000 are closed at the end of the loop.
                    If editCount = 5000 Then
                        gpUtilities.CleanupEditSession(False)
                        gpUtilities.SetupEditSession(subbasinClass)
                        editCount = 0
                    End If

                    If pStepProgressor IsNot Nothing Then
                        pStepProgressor.Step()
                    End If
                    subbasinFeature = pFeatureCursor.NextFeature
                Loop

                ' The zonal table is only an intermediate result, so it is deleted after the loop
                ' whenever the dataset allows it.
                zonalDataset = zonalTable
                If zonalDataset.CanDelete Then
                    zonalDataset.Delete()
                End If
                zonalTable = Nothing
            Else
                ' A missing zonal table ends the run with an error, after hiding the progressor
                ' and closing the edit session.
                If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
                gpUtilities.CleanupEditSession(False)
                exMessage = "ZonalStatistics function might have failed!"
                exMessage = exMessage & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                BasinSlopeWk = exMessage : Exit Function
            End If

            If pStepProgressor IsNot Nothing Then
                pStepProgressor.Hide()
            End If
            gpUtilities.CleanupEditSession(False)

            If pFeatureCursor IsNot Nothing Then
                Call Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' pCursor is normally already Nothing after the loop; each release is guarded, so an
            ' object is never released twice.
            If pCursor IsNot Nothing Then
                Call Marshal.ReleaseComObject(pCursor) : pCursor = Nothing
            End If
            BasinSlopeWk = "Computing basin slope completed successfully!"

        Catch ex As Exception
            ' The exception path cleans up with True, unlike the False used on the normal and
            ' cancel paths.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            BasinSlopeWk = exMessage
        Finally
            ' Finally also runs after the early Exit Function returns, so the feature cursor is
            ' released on cancel, failure and success alike.
            If pFeatureCursor IsNot Nothing Then
                Call Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pCursor IsNot Nothing Then
                Call Marshal.ReleaseComObject(pCursor) : pCursor = Nothing
            End If
        End Try
    End Function


End Class
