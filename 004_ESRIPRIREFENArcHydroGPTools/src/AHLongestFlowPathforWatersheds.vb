' Runs the Arc Hydro longest flow path operation for watersheds as a geoprocessing tool.
' ParameterInfo resolves eight configured layers into seven inputs and one output and records each
' parameter's position in the index fields. Validate builds that list on first use, optionally
' calls UpdateParameters and then runs internal validation. Execute checks the Spatial Analyst
' license and revalidates. It then unpacks each value by its stored index, pairs it with a layer
' description listing the required fields, resolves those into layers, runs
' ArcHydroOp.LongestFlowPathforWatersheds and can add the output to the map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Public Class AHLongestFlowPathforWatersheds
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Read only in Execute, where its AddOutputsToMap setting decides whether the result layer is
    ''' added to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute all call it, so
    ''' ParameterInfo has to run before any of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Set to the parameter definitions from ParameterInfo on the first Validate, then replaced by
    ''' the live values whenever UpdateParameters runs; Execute revalidates against whichever array
    ''' is held at that moment.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "LongestFlowPathforWatersheds_archydro.xml"
    ''' <summary>
    ''' Returned through the Integer HelpContext property; the value is within Integer range, so the
    ''' conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60100012

    ''' <summary>
    ''' Holds the full path of the configuration XML, set only when the manager has to be loaded
    ''' from the application folder rather than found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name taken from the map's manager; every GetApLayer lookup passes it so layers
    ''' are resolved for the current map's project.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml. On the first call it is still Nothing when passed to
    ''' GetProgMgrInMap.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter within the array built by ParameterInfo (0 to 7).
    ''' UpdateParameters and Execute pick values out of paramvalues with them. As Integer fields
    ''' they stay 0 until ParameterInfo assigns them.
    ''' </summary>
    Private m_catchmentIndex As Integer
    Private m_adjointCatchmentIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer
    Private m_lfpAdjCatIndex As Integer
    Private m_drainageLineIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_longestFlowPathIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LongestFlowPathForWatersheds"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Longest Flow Path for Watersheds"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Looks the name up through the tool factory with the same string that Name returns,
            ' so the two must stay identical.
            Return CType(New AHGPFunctionFactory(), ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory).GetFunctionName("LongestFlowPathForWatersheds")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing leaves rendering of every parameter to the default.
        Return Nothing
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        ' Always reports licensed here; the Spatial Analyst license is instead checked at the
        ' start of Execute, where a failure becomes an error message.
        Return True

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Dim parameterArray As ESRI.ArcGIS.esriSystem.IArray
            Dim strOut As String
            Try
                ' Created once and reused, because later methods depend on this same instance.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                'listen to progman change
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' If no manager is attached to the map, a new one loads ArcHydroTools.xml from the
                ' application path and the returned node name is kept. Otherwise the project name
                ' is read from the map element. In the fallback branch m_ahProjName keeps its
                ' previous value.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = (m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap))

                End If

                'I need current Hydro name to set some parameter names

                'Now do the hardcode way, the parameters order in this array need to match the order defined in the help file.
                parameterArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim pApl As ApLayer
                Dim pGpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pGpParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' Each block below resolves one configured layer by its tag, wraps it as a
                ' required input parameter, appends it and records its position. The append order
                ' must match both the help file and the index values assigned after each block.
                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Watershed", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                ' Input parameters get an empty string as their first argument; only the output
                ' parameter is given strOut.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_watershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_watershedIndex = 0

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WatershedPoint", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_watershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_watershedPointIndex = 1

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_catchmentIndex = 2

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_adjointcatchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_adjointCatchmentIndex = 3

                ' Configured under the tag LongestFlowPathAdjCat and appended fifth, so its index
                ' is 4 even though Execute unpacks it after the drainage line.
                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathAdjCat", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_longestflowpathadjcat_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_lfpAdjCatIndex = 4

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_drainageLineIndex = 5

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApl, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                m_flowDirIndex = 6

                pApl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", strOut, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)
                ' Receives strOut as left by the GetApLayer calls above, and is the only parameter
                ' with output direction.
                parameter = ApConfigGP.GetGPParameterFromApLayer(strOut, pApl, "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameterArray.Add(parameter)
                ' The output is last; UpdateParameters and Execute both reach it through this
                ' index, 7.
                m_longestFlowPathIndex = 7

                Return parameterArray

            Catch ex As Exception
                ' Failures are only logged. The getter then ends without a Return and yields
                ' Nothing, so Validate keeps m_parameters as Nothing and retries on its next call.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers, so wrappers discarded while
                ' building the parameters are finalized before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get

    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try

            'initialize the m_parameters
            If m_parameters Is Nothing Then
                ' Also ensures m_gpUtilities exists before InternalValidate below uses it.
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                ' Runs before InternalValidate and replaces m_parameters with paramvalues, so
                ' validation then compares the values against themselves rather than the original
                ' definitions.
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Validation messages pass through UpdateMessages unchanged before being returned to
            ' the caller.
            Dim messages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)
            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception is turned into a single error message with code 2 instead of being
            ' thrown to the framework.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    'called whenever a parameter has been changed
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        'If you want to be informed about the changes of other Geoprocessing
        'Parameters/Environment Settings, you need to enable those at your
        'task dialog.

        Try
            ' From here on m_parameters holds the current values, and Execute's revalidation uses
            ' them.
            m_parameters = paramvalues

            'update longestfloadpath layer filed information.
            Dim iLayer As Integer
            Dim pLongestFlowPathGpParam As IGPParameter
            Dim pValueLFP As IGPValue

            Dim pWatershedGpParam As IGPParameter
            Dim pValueWatershed As IGPValue

            ' Describes the output layer with HYDROID and DRAINID marked as required fields,
            ' matching the output description Execute builds later.
            Dim pParamArr As ApFramework.ApLayers = New ApLayers
            Dim pApl As ApLayer
            Dim pField As ApField
            pApl = pParamArr.Create("LongestFlowPath", False)
            With pApl.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.Must)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.Must)
                .Add(pField, pField.TagName)
            End With

            pParamArr.Add(pApl, pApl.TagName)

            'check the parameter to be updated.
            pLongestFlowPathGpParam = paramvalues.Element(m_longestFlowPathIndex)
            pValueLFP = m_gpUtilities.UnpackGPValue(pLongestFlowPathGpParam)

            ' Nothing is updated until the user has given an output. An empty output leaves the
            ' parameter as it was.
            If pValueLFP.IsEmpty = False Then
                'find the LongestFlowPath layer.
                pApl = pParamArr.GetApLayerByTagName("LongestFlowPath")
                ' Only the tag of the local description is used. The configured layer is looked up
                ' again under that tag, and the result is handed to UpdateGPParameterWithFields
                ' along with the output parameter.
                Dim aplayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApl.TagName, "", True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.False_, ApLayer.ApHas.False_, Nothing)

                'update parameter.
                ApConfigGP.UpdateGPParameterWithFields(pLongestFlowPathGpParam, aplayer)


                'update the output settings.
                pWatershedGpParam = paramvalues.Element(m_watershedIndex)
                pValueWatershed = m_gpUtilities.UnpackGPValue(pWatershedGpParam)
                ' Output properties depend on the watershed input, so they are set only when that
                ' input is also filled. The changed value is then packed back, because the
                ' unpacked value alone does not change the parameter.
                If pValueWatershed.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pValueWatershed, pValueLFP)
                    m_gpUtilities.PackGPValue(pValueLFP, pLongestFlowPathGpParam)
                End If
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    'Values on the parameters are valid. ArcMap and ModelBuilder maintain their display status 
    'to avoid being updated unless a user changes a parameter. Applications based on ITaskValidate 
    'need to update their display status even though the parameters have not changed.
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        ' Messages go back exactly as InternalValidate produced them; an exception here is only
        ' logged.
        Try
            'add your own parameter message here
            If CType(Messages, IGPMessage).IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'the execute method is called when the task is executed, track cancel is used to report progress and check if 
    'the user has canceled the tool
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pValueWatershed As IGPValue
        Dim pValueWatershedPoint As IGPValue
        Dim pValueCatchment As IGPValue
        Dim pValueAdjointCatchment As IGPValue
        Dim pValueLFPAdjCat As IGPValue
        Dim pValueDrainageline As IGPValue
        Dim pValueFlowDir As IGPValue
        Dim pValueLongestFlowPath As IGPValue

        Dim pWatershedParam As IGPParameter
        Dim pWatershedPointParam As IGPParameter
        Dim pCatchmentParam As IGPParameter
        Dim pAdjointCatchmentParam As IGPParameter
        Dim pLFPAdjCatParam As IGPParameter
        Dim pDrainageLineParam As IGPParameter
        Dim pFlowDirParam As IGPParameter
        Dim pLongestFlowPathParam As IGPParameter

        Dim pSpRef As ISpatialReference
        Dim sError As String

        Try

            '  Use Spatial Analyst license
            RasterHelper.CheckSpatialAnalystLicense(sError)
            ' The license check comes first, so nothing is unpacked or resolved when Spatial
            ' Analyst is unavailable.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            'Set up the ap progman
            Dim returnMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Revalidates without updating values; any error-level result stops the run with one
            ' generic message instead of the individual messages.
            If returnMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Parameter validation failed.")
                Exit Sub
            End If

            ' Repeats the manager lookup from ParameterInfo, so m_apProgMgr, m_configNodeName and
            ' m_ahProjName reflect the map as it is when the tool runs.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debuglevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Each value is taken by the index recorded in ParameterInfo; if the array order and
            ' those indices disagree, the wrong dataset is bound to a tag.
            pWatershedParam = paramvalues.Element(m_watershedIndex)
            pValueWatershed = m_gpUtilities.UnpackGPValue(pWatershedParam)

            pWatershedPointParam = paramvalues.Element(m_watershedPointIndex)
            pValueWatershedPoint = m_gpUtilities.UnpackGPValue(pWatershedPointParam)

            pCatchmentParam = paramvalues.Element(m_catchmentIndex)
            pValueCatchment = m_gpUtilities.UnpackGPValue(pCatchmentParam)

            pAdjointCatchmentParam = paramvalues.Element(m_adjointCatchmentIndex)
            pValueAdjointCatchment = m_gpUtilities.UnpackGPValue(pAdjointCatchmentParam)

            pDrainageLineParam = paramvalues.Element(m_drainageLineIndex)
            pValueDrainageline = m_gpUtilities.UnpackGPValue(pDrainageLineParam)

            pLFPAdjCatParam = paramvalues.Element(m_lfpAdjCatIndex)
            pValueLFPAdjCat = m_gpUtilities.UnpackGPValue(pLFPAdjCatParam)

            pFlowDirParam = paramvalues.Element(m_flowDirIndex)
            pValueFlowDir = m_gpUtilities.UnpackGPValue(pFlowDirParam)

            pLongestFlowPathParam = paramvalues.Element(m_longestFlowPathIndex)
            pValueLongestFlowPath = m_gpUtilities.UnpackGPValue(pLongestFlowPathParam)

            'parameter codes.
            Dim hshFileName As New Hashtable
            ' pParamArr lists each layer with its required fields, and hshFileName maps the same
            ' tag to the chosen GP value. Hashtable.Add throws on a repeated tag, so each tag may
            ' appear only once.
            Dim pParamArr As ApFramework.ApLayers = New ApLayers
            Dim pApl As ApLayer
            Dim pField As ApField
            ' Inputs are created with True; the output further down is created with False plus a
            ' FeatureClass type and the Create option.
            pApl = pParamArr.Create("Watershed", True)
            With pApl.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueWatershed)

            pApl = pParamArr.Create("WatershedPoint", True)
            With pApl.Fields
                pField = .Create("DRAINID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueWatershedPoint)

            ' Catchment must carry GRIDID in addition to HYDROID; AdjointCatchment below needs
            ' HYDROID, DRAINID and GRIDID.
            pApl = pParamArr.Create("Catchment", True)
            With pApl.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
                pField = .Create("GRIDID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueCatchment)

            pApl = pParamArr.Create("AdjointCatchment", True)
            With pApl.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
                pField = .Create("GRIDID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueAdjointCatchment)

            pApl = pParamArr.Create("DrainageLine", True)
            With pApl.Fields
                pField = .Create("DRAINID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueDrainageline)

            pApl = pParamArr.Create("LongestFlowPathAdjCat", True)
            With pApl.Fields
                pField = .Create("DRAINID", ApField.ApFieldMustExist.True_)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueLFPAdjCat)

            ' The flow direction raster is registered with no required fields, only its tag and
            ' value.
            pApl = pParamArr.Create("FlowDirGrid", True)
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueFlowDir)

            ' Marked for creation as a feature class with required HYDROID and DRAINID, matching
            ' the description used in UpdateParameters.
            pApl = pParamArr.Create("LongestFlowPath", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.Create)
            With pApl.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.Must)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.Must)
                .Add(pField, pField.TagName)
            End With
            pParamArr.Add(pApl, pApl.TagName)
            hshFileName.Add(pApl.TagName, pValueLongestFlowPath)

            ' The output's spatial reference comes from the watershed input. If that value is not
            ' a geodataset, the cast throws and the catch below reports it. The reference is
            ' released in Finally.
            pSpRef = CType(pValueWatershed, IDEGeoDataset).SpatialReference
            ' Turns the descriptions and values into actual layers. Any text placed in sError
            ' stops the run before the operation starts.
            Dim aryApl As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pParamArr, hshFileName, sError, pSpRef, "", False)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            debuglevel = ApConfigBasic.ProgDebugLevel
            ' trackcancel is passed through so the operation can report progress and see a cancel.
            ' Any error text it leaves in sError is reported after it returns.
            ArcHydroOp.LongestFlowPathforWatersheds(aryApl, debuglevel, trackcancel, message, sError)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            ' Both the utilities and the geoprocessor setting must allow it. The output value is
            ' then rebuilt from the created layer's feature class path, packed back into the
            ' output parameter and added to the map under the layer's name.
            If Me.m_gpUtilities.CanAddToMap = True Then
                If Me.m_geoProcessor.AddOutputsToMap = True Then
                    pApl = aryApl.GetApLayerByTagName("LongestFlowPath")
                    pValueLongestFlowPath = m_gpUtilities.CreateParameterValue(pApl.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pValueLongestFlowPath, pLongestFlowPathParam)
                    m_gpUtilities.AddToMap(pValueLongestFlowPath, pApl.Name, False, Nothing)
                    pLongestFlowPathParam.Value.SetAsText(pApl.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ' Every unexpected failure is logged and also reported as an error carrying the full
            ' exception text.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            ' Releases the spatial reference COM object on every exit path, including the early
            ' Exit Sub returns after it was set.
            If pSpRef IsNot Nothing Then Marshal.ReleaseComObject(pSpRef) : pSpRef = Nothing

        End Try

    End Sub

End Class
