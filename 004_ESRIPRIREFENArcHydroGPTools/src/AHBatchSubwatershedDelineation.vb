' Implements a geoprocessing tool that runs batch subwatershed delineation from a set of batch
' points, a flow direction raster and a stream raster, writing subwatershed polygons and
' subwatershed points. ParameterInfo builds five parameters from layers named in an XML
' configuration and records each parameter's position in the index fields, which UpdateParameters
' and Execute then use to read values. Validate loads those parameters on first use, optionally
' refreshes output field lists and properties through UpdateParameters, then runs the generic
' checks. Execute checks the Spatial Analyst license, maps each parameter value onto a tagged
' layer definition, resolves them against the configuration, reads a snap tolerance, runs the
' batch operation and, when allowed, adds both outputs to the map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile

Public Class AHBatchSubwatershedDelineation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Used only in Execute, where its AddOutputsToMap setting decides, together with CanAddToMap,
    ''' whether outputs are displayed.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the declared parameter array from ParameterInfo until UpdateParameters replaces it
    ''' with the current values; Execute validates against whatever is stored here.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "BatchSubwatershedDelineation_archydro.xml"
    Private m_helpContextID As Int64 = 60100002
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager shared by ParameterInfo, UpdateParameters and Execute; ParameterInfo
    ''' and Execute each look it up again from the map before use.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Set from the return value of LoadXml when no manager is found in the map, and passed as the
    ''' configuration node to every ApConfigGP lookup.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions 0 to 4 of the five parameters, assigned in ParameterInfo; until that property has
    ''' run they stay at the Int32 default of 0.
    ''' </summary>
    Private m_batchPointIndex As Int32
    Private m_flowDirIndex As Int32
    Private m_streamGridIndex As Int32
    Private m_subWatershedIndex As Int32
    Private m_subWatershedPointIndex As Int32

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "BatchSubwatershedDelineation"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Batch Subwatershed Delineation"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryname As IGPFunctionFactory = New AHGPFunctionFactory
            ' Uses the same function name string that Name returns, so the factory and the tool
            ' identify the same entry.
            Return factoryname.GetFunctionName("BatchSubwatershedDelineation")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

        Return Nothing

    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports licensed in every case; the Spatial Analyst license is checked only when Execute
        ' runs.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ' no custom dialog (optional)
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                'create the parameter array
                If m_gpUtilities Is Nothing Then
                    ' Created once and reused; Validate, UpdateParameters and Execute all call
                    ' through this instance.
                    m_gpUtilities = New GPUtilities
                End If
                ' Prefers a manager already attached to the current map; only that branch computes
                ' the project name from the map element, so after a fresh XML load the project
                ' name keeps its earlier value.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name identifies the map's Arc Hydro project and is passed with
                    ' every layer lookup below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paramvars As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim gpParam As IGPParameterEdit3

                gpParam = New GPParameter
                Dim outParam As IGPParameterEdit3 = New GPParameter
                Dim ApL As ApLayer
                Dim thePath As String

                'input batch_outlet_features
                ApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", thePath)
                ' The input parameters get an empty path, while the two outputs below receive the
                ' path that GetApLayer returns in thePath.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", ApL, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvars.Add(gpParam)
                ' These index values must match the order of the Add calls; UpdateParameters and
                ' Execute read parameters only through these fields.
                m_batchPointIndex = 0

                'input flow direction gird 
                ApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", thePath)
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", ApL, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvars.Add(gpParam)
                m_flowDirIndex = 1

                'input stream_link_grid
                ApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", thePath)
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", ApL, "in_stream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvars.Add(gpParam)
                m_streamGridIndex = 2

                'output subwatershed features
                ApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", thePath)
                ' Output parameter seeded with the configured location of the Subwatershed layer
                ' so the dialog can propose a default destination.
                gpParam = ApConfigGP.GetGPParameterFromApLayer(thePath, ApL, "out_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvars.Add(gpParam)
                m_subWatershedIndex = 3
                ' subwatershedpoint features 
                ApL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SubwatershedPoint", thePath)
                gpParam = ApConfigGP.GetGPParameterFromApLayer(thePath, ApL, "out_subwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvars.Add(gpParam)
                m_subWatershedPointIndex = 4

                Return paramvars
            Catch ex As Exception
                ' After logging, the property falls through to the end of the Get and returns
                ' Nothing, so Validate would hold no declared parameters.
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs after every call, successful or not, forcing a collection and waiting for
                ' finalizers so released COM wrappers are cleaned up before control returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Lazy load: the first Validate builds the parameter definitions, which also assigns
            ' the index fields used by UpdateParameters.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' Runs before the generic checks so the refreshed output fields and properties are
                ' the ones validated.
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            ' This runs the generic checks against the declared parameters. A caught exception
            ' is returned as an error message.
            Dim genMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Given the same messages object that is returned, so anything added to it reaches the
            ' caller.
            UpdateMessages(paramvalues, envMgr, genMsg)

            Return genMsg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any failure during validation is reported as a single error with code 2 instead of
            ' propagating to the framework.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters holds the current values, not the definitions from
            ' ParameterInfo; Execute later validates against this array.
            m_parameters = paramvalues
            ' update the ap layer for output features if was ap layer exist and the second parameter has no value at all
            'update Ap layer fields for "Sub watershed" and "Sub WatershedPoint"
            Dim gpParam1 As IGPParameter
            Dim gpValue1 As IGPValue
            gpParam1 = paramvalues.Element(m_flowDirIndex)
            ' The flow direction value is unpacked once and used below as the template for both
            ' outputs' properties.
            gpValue1 = m_gpUtilities.UnpackGPValue(gpParam1)
            Dim gpParam2 As IGPParameter
            Dim gpValue2 As IGPValue
            'SubWatershed
            Dim ApLs As ApLayers = New ApLayers
            Dim apL As ApLayer

            ' Local layer definitions listing the expected output fields, all optional; they serve
            ' to supply the tag names used for the configuration lookups below.
            apL = ApLs.Create("Subwatershed", False)
            With apL.Fields
                Dim thisField As ApField

                thisField = .Create("HYDROID", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

                thisField = .Create("NAME", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

                thisField = .Create("gridcode", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

            End With
            ApLs.Add(apL, apL.TagName)
            '
            apL = ApLs.Create("SubwatershedPoint", False)
            With apL.Fields
                Dim thisField As ApField

                thisField = .Create("HYDROID", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

                thisField = .Create("DRAINID", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

                thisField = .Create("NAME", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

                thisField = .Create("DESCRIPTION", ApField.ApFieldMustExist.No)
                .Add(thisField, thisField.TagName)

            End With
            ApLs.Add(apL, apL.TagName)
            '
            Dim ApL1 As ApLayer
            gpParam2 = paramvalues.Element(m_subWatershedIndex)
            gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
            ' Nothing is changed for an output left blank; an empty value keeps its current
            ' parameter untouched.
            If (gpValue2.IsEmpty = False) Then
                apL = ApLs.GetApLayerByTagName("Subwatershed")
                ApL1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apL.TagName, "")
                ' Copies the configured layer's fields onto the output parameter so the dialog
                ' shows the fields that will be written.
                ApConfigGP.UpdateGPParameterWithFields(gpParam2, ApL1)
                ' Output properties are only derived when a flow direction raster is set, because
                ' it is the source passed to UpdateOutputProperties; the modified value is then
                ' packed back so the change sticks.
                If gpValue1.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue1, gpValue2)
                    m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                End If
            End If
            ' Same sequence as above, repeated for the subwatershed point output with its own
            ' configuration tag.
            gpParam2 = paramvalues.Element(m_subWatershedPointIndex)
            gpValue2 = m_gpUtilities.UnpackGPValue(gpParam2)
            If (gpValue2.IsEmpty = False) Then
                apL = ApLs.GetApLayerByTagName("SubwatershedPoint")
                ApL1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apL.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(gpParam2, ApL1)
                If gpValue1.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue1, gpValue2)
                    m_gpUtilities.PackGPValue(gpValue2, gpParam2)
                End If
            End If
        Catch ex As Exception
            ' Errors are logged only; the parameters keep whatever updates were applied before the
            ' failure.
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim m As IGPMessage

            ' The messages object is read as a single message to test its error state; a failed
            ' cast lands in the Catch and is logged only.
            m = Messages
            If (m.IsError) Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub


    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim errorMessages As String

            'Check the spatial analyst extension
            RasterHelper.CheckSpatialAnalystLicense(errorMessages)
            If errorMessages <> "" Then
                message.AddError(2, errorMessages)
                Exit Sub
            End If

            Dim maxSeverity As esriGPMessageSeverity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            'updating output file's properites. such as geodata base, filename..., etc.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim ProgDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            'Get Ap layers from Geoprocessing parameters
            Dim gpParam As IGPParameter
            'input point batch file
            gpParam = paramvalues.Element(m_batchPointIndex)
            ' Each value is read through the index fields set in ParameterInfo, so the parameter
            ' order here follows the order declared there.
            Dim batchPointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' input the flow direction Grid file
            gpParam = paramvalues.Element(m_flowDirIndex)
            Dim flowDirGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)


            ' input the stream Link Grid file
            gpParam = paramvalues.Element(m_streamGridIndex)
            Dim streamLinkGPValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' output Watershed file
            Dim subWatershedGPParam As IGPParameter = paramvalues.Element(m_subWatershedIndex)
            Dim subWatershedGPValue As IGPValue = m_gpUtilities.UnpackGPValue(subWatershedGPParam)


            Dim subWatershedPointGPParam As IGPParameter = paramvalues.Element(m_subWatershedPointIndex)
            Dim subWatershedPointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(subWatershedPointGPParam)
            'put input gp values to a hashtable
            Dim inputTable As New Hashtable
            Dim ApLs As New ApLayers
            Dim apL As ApLayer
            With ApLs
                ' batch point
                apL = .Create("BatchPoint", True)
                With apL.Fields
                    Dim thisField As ApField
                    thisField = .Create("NAME", ApField.ApFieldMustExist.Yes)
                    .Add(thisField, thisField.TagName)

                    thisField = .Create("DESCRIPTION", ApField.ApFieldMustExist.Yes)
                    .Add(thisField, thisField.TagName)

                    ' Besides name and description, each batch point must carry SNAPON and
                    ' BATCHDONE fields or the layer check fails.
                    thisField = .Create("SNAPON", ApField.ApFieldMustExist.Yes)
                    .Add(thisField, thisField.TagName)

                    thisField = .Create("BATCHDONE", ApField.ApFieldMustExist.Yes)
                    .Add(thisField, thisField.TagName)

                End With
                .Add(apL, apL.TagName)

                inputTable.Add(apL.TagName, batchPointGPValue)

                ' FlowDirection grid
                apL = .Create("FlowDirGrid", True)
                .Add(apL, apL.TagName)
                inputTable.Add(apL.TagName, flowDirGPValue)

                ' StreamGrid
                apL = .Create("StreamGrid", True)
                .Add(apL, apL.TagName)

                inputTable.Add(apL.TagName, streamLinkGPValue)

                ' output SubWatersheds

                apL = .Create("Subwatershed", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.SELECT_FROM_GEODATABASE)
                With apL.Fields
                    Dim thisField As ApField
                    thisField = .Create("HYDROID", ApField.ApFieldMustExist.No)
                    .Add(thisField, thisField.TagName)
                    ' NAME is declared as a string field here, unlike the untyped field
                    ' definitions used in UpdateParameters.
                    thisField = .Create("NAME", ApField.ApFieldMustExist.No, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                    .Add(thisField, thisField.TagName)
                    thisField = .Create("gridcode", ApField.ApFieldMustExist.No)
                    .Add(thisField, thisField.TagName)
                End With
                .Add(apL, apL.TagName)
                inputTable.Add(apL.TagName, subWatershedGPValue)

                'output subwatershed points
                apL = .Create("SubwatershedPoint", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.LOAD_FROM_GEODATABASE)
                With apL.Fields
                    Dim thisField As ApField
                    thisField = .Create("HYDROID", ApField.ApFieldMustExist.No)
                    .Add(thisField, thisField.TagName)
                    thisField = .Create("DRAINID", ApField.ApFieldMustExist.No)
                    .Add(thisField, thisField.TagName)
                    thisField = .Create("NAME", ApField.ApFieldMustExist.No, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                    .Add(thisField, thisField.TagName)
                    thisField = .Create("DESCRIPTION", ApField.ApFieldMustExist.No, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                    .Add(thisField, thisField.TagName)
                End With
                .Add(apL, apL.TagName)
                inputTable.Add(apL.TagName, subWatershedPointGPValue)

            End With

            'pass the spatial reference
            Dim outputSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
            ' Outputs take the flow direction raster's spatial reference; if that value is not a
            ' geodataset the cast throws and the Catch reports it.
            outputSpatialRef = CType(flowDirGPValue, IDEGeoDataset).SpatialReference
            Dim resApLayers As ApLayers = _
                    ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ApLs, inputTable, errorMessages, outputSpatialRef, "", False)
            If errorMessages <> "" Then
                message.AddError(2, errorMessages)
                Exit Sub
            End If

            'get snapping tolerance
            Dim sSnapTolerance As String = (m_apProgMgr.GetFunctionParam(m_configNodeName, "BatchSubwatershedDelineation", "SnapToleranceNumCells", "", ""))
            'if no such setting in config file properly set the default point snap tolerance to 6
            sSnapTolerance = IIf(sSnapTolerance = "", 6, sSnapTolerance)
            sSnapTolerance = IIf(IsNumeric(sSnapTolerance), sSnapTolerance, 6)
            'try to change first
            sSnapTolerance = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sSnapTolerance)
            Dim pointSnapTolerance As Double = CDbl(sSnapTolerance)

            'do the function
            'delineate subwatershed
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel
            ' Runs the batch delineation on the resolved layers; failures come back through
            ' errorMessages, and the returned text, if any, is shown as an informational message.
            Dim outStr As String = ArcHydroOp.DelineateSubWatershedBatch(resApLayers, pointSnapTolerance, debugLevel, trackcancel, message, errorMessages)
            If errorMessages <> "" Then
                message.AddError(2, errorMessages)
                Exit Sub
            End If

            If outStr <> "" Then
                message.AddMessage(outStr)
            End If

            'output tool message
            Dim outFileName As String
            Dim outFileGeoDataSet As String
            ' Display happens only when the framework allows adding to the map and the
            ' geoprocessor's add-outputs setting is on; otherwise the outputs are written but not
            ' displayed.
            If (m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap) Then
                'add generated subwatershed output layer to display
                apL = resApLayers.GetApLayerByTagName("Subwatershed")
                ' Uses the layer as resolved by the delineation run, which may differ from the
                ' path the user typed.
                outFileName = ApConfigGP.GetApLayerFullPath(apL, outFileGeoDataSet)
                subWatershedGPValue = m_gpUtilities.CreateParameterValue(outFileName, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                ' Packs a new feature layer value into the output parameter so the geoprocessing
                ' result points at the produced data.
                m_gpUtilities.PackGPValue(subWatershedGPValue, subWatershedGPParam)
                m_gpUtilities.AddToMap(subWatershedGPValue, apL.Name, False, Nothing)
                'apply symbology
                ApConfigGP.ApplySymbology(m_apProgMgr, apL)
                ' Also sets the parameter text to the full path so the result reports where the
                ' data was written.
                subWatershedGPParam.Value.SetAsText(outFileName)

                'subwatershed point feature
                apL = resApLayers.GetApLayerByTagName("SubwatershedPoint")
                ' Same display steps as for subwatersheds: resolve path, pack value, add to map,
                ' apply symbology, set text.
                outFileName = ApConfigGP.GetApLayerFullPath(apL, outFileGeoDataSet)
                subWatershedPointGPValue = m_gpUtilities.CreateParameterValue(outFileName, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(subWatershedPointGPValue, subWatershedPointGPParam)
                m_gpUtilities.AddToMap(subWatershedPointGPValue, apL.Name, False, Nothing)
                'apply symbology
                ApConfigGP.ApplySymbology(m_apProgMgr, apL)
                subWatershedPointGPParam.Value.SetAsText(outFileName)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' The full exception text, stack trace included, is returned as an error with code 2
            ' as well as being logged.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
