' Runs a geoprocessing tool that derives longest flow paths for adjoint catchments from a flow
' direction grid, adjoint catchment features and longest-flow-path-for-catchments features.
' ParameterInfo builds the four parameters from layers defined in the ArcHydroTools.xml
' configuration and records each parameter's position in the index fields. Validate and
' UpdateParameters read those positions, and Execute reads them again. Validate fetches
' ParameterInfo when no parameter array is stored, and Execute validates against that stored
' array. Execute maps each input and the output to a tagged ApLayer, resolves them through the
' configuration, runs LongestFlowPathForAdjointCatchments and can add the result to the map.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Public Class AHLongestFlowPathforAdjointCatchments
    Implements IGPFunction2
    ''' <summary>
    ''' Used only in Execute, to read the AddOutputsToMap setting.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter array that InternalValidate checks values against. ParameterInfo fills it when
    ''' Validate first runs, and UpdateParameters replaces it with the current values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name. It stays empty until LoadXml returns one, and it is then passed to
    ''' every ApConfigGP lookup.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The four index fields give the positions at which ParameterInfo adds each parameter. They
    ''' must match the order of the Add calls, because Validate, UpdateParameters and Execute fetch
    ''' elements only through these indexes.
    ''' </summary>
    Private m_flowDirIndex As Integer
    Private m_adjointcatchmentIndex As Integer
    Private m_lfpcatIndex As Integer
    Private m_lfpadjcatIndex As Integer

    Public Sub New()
        m_geoProcessor = New GeoProcessor
        ' The metadata file name and the help context ID are returned unchanged by MetadataFile
        ' and HelpContext.
        m_metaDataFile = "LongestFlowPathforAdjointCatchments_archydro.xml"
        m_helpContextID = 60030026
    End Sub

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LongestFlowPathForAdjointCatchments"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Longest Flow Path for Adjoint Catchments"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory is queried with the same string that Name returns, so the two must stay
            ' identical for the tool to resolve its own name.
            Return CType(factoryName.GetFunctionName("LongestFlowPathForAdjointCatchments"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessing framework to use its default dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim tmpMsg As String
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a program manager already attached to the map. If none is found, a new
                ' one loads the XML from the application path, and LoadXml supplies the
                ' configuration node name. Otherwise the project name is taken from the map
                ' element, so m_ahProjName is set only in that branch.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As New ArrayClass
                Dim parameter As IGPParameterEdit3 = New GPParameterClass()
                Dim tmpParameter As IGPParameter = New GPParameterClass()
                Dim pApLayer As ApLayer

                ' tmpMsg is passed to each of the four lookups, but only the value left after the
                ' last lookup reaches a parameter, namely the output parameter's message.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", tmpMsg, True)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(parameter)
                m_flowDirIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", tmpMsg, True)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_adjointcatchment_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(parameter)
                m_adjointcatchmentIndex = 1

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathCat", tmpMsg, True)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_longestflowpathforcatchments_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(parameter)
                m_lfpcatIndex = 2

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathAdjCat", tmpMsg, True)
                ' Only this parameter has the Output direction, which is what lets
                ' UpdateParameters and Execute write a value into it.
                parameter = ApConfigGP.GetGPParameterFromApLayer(tmpMsg, pApLayer, "out_longestflowpathadjcat_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                [paramArray].Add(parameter)
                m_lfpadjcatIndex = 3

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' The Finally block forces a full collection and waits for finalizers on every
                ' path, including the successful Return.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' Builds the parameter definitions only once per instance, on the first Validate call.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim validateMsgs As IGPMessages
            ' InternalValidate checks the supplied values against the stored definitions. Its
            ' messages then go to UpdateMessages before being returned.
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)
            Return validateMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' A failure inside validation does not propagate. It comes back as a new message
            ' collection holding a single error with code 2 and the exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            Dim adjointcatchment As IGPParameter
            Dim tmpin_adjointcatchment As IGPValue

            Dim lfpadjcat As IGPParameter
            Dim tmpout_lfpadjcat As IGPValue

            Dim pApLayers As New ApLayers
            Dim pCreateApLayer As ApLayer
            Dim pApField As ApField
            ' Builds a temporary layer tagged LongestFlowPathAdjCat with required HYDROID and
            ' DRAINID fields. Here it only supplies the tag name for the configuration lookup
            ' below.
            pCreateApLayer = pApLayers.Create("LongestFlowPathAdjCat", False)
            With pCreateApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Require)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Require)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pCreateApLayer, pCreateApLayer.TagName)

            lfpadjcat = CType(paramvalues.Element(m_lfpadjcatIndex), IGPParameter)
            tmpout_lfpadjcat = m_gpUtilities.UnpackGPValue(lfpadjcat)
            ' Nothing is changed until the user has given the output a value. An empty output
            ' leaves the parameter untouched.
            If tmpout_lfpadjcat.IsEmpty() = False Then
                pCreateApLayer = pApLayers.GetApLayerByTagName("LongestFlowPathAdjCat")
                ' Attaches to the output parameter the fields of the configured layer with the
                ' same tag.
                ApConfigGP.UpdateGPParameterWithFields(lfpadjcat, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pCreateApLayer.TagName, "", True))

                adjointcatchment = CType(paramvalues.Element(m_adjointcatchmentIndex), IGPParameter)
                tmpin_adjointcatchment = m_gpUtilities.UnpackGPValue(adjointcatchment)
                ' Output properties are derived from the adjoint catchment input through the
                ' environment manager. They are copied only when that input is also set, then
                ' packed back into the output parameter.
                If tmpin_adjointcatchment.IsEmpty() = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, tmpin_adjointcatchment, tmpout_lfpadjcat)
                    m_gpUtilities.PackGPValue(tmpout_lfpadjcat, lfpadjcat)
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then
            Else
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim parameterCheckMessages As IGPMessages
        Dim maxSeverity As Integer
        Dim tmpMsg As String

        Dim pSpRef As ISpatialReference

        Try
            ' The check reports problems through tmpMsg. Any non-empty text aborts the run before
            ' parameters are read.
            RasterHelper.CheckSpatialAnalystLicense(tmpMsg)
            If tmpMsg <> "" Then
                message.AddError(2, tmpMsg)
                Return
            End If

            'check parameters
            parameterCheckMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            maxSeverity = parameterCheckMessages.MaxSeverity
            If maxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Parameter validation failed.")
                Return
            End If

            ' Repeats the manager lookup done in ParameterInfo, so the manager, node name and
            ' project name used for this run come from the current map or configuration file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim DebugLevel As Integer
            DebugLevel = ApConfigBasic.ProgDebugLevel()

            'read parameters
            Dim adjointcatchment As IGPParameter
            Dim tmpin_adjointcatchment As IGPValue

            Dim flowdirgrid As IGPParameter
            Dim tmpin_flowdirgrid As IGPValue

            Dim LFPCat As IGPParameter
            Dim tmpin_LFPCat As IGPValue

            Dim LFPAdjCat As IGPParameter
            Dim tmpout_LFPAdjCat As IGPValue

            ' Each value is fetched at the index recorded by ParameterInfo and unpacked from its
            ' parameter.
            adjointcatchment = CType(paramvalues.Element(m_adjointcatchmentIndex), IGPParameter)
            tmpin_adjointcatchment = m_gpUtilities.UnpackGPValue(adjointcatchment)

            flowdirgrid = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            tmpin_flowdirgrid = m_gpUtilities.UnpackGPValue(flowdirgrid)

            LFPCat = CType(paramvalues.Element(m_lfpcatIndex), IGPParameter)
            tmpin_LFPCat = m_gpUtilities.UnpackGPValue(LFPCat)

            LFPAdjCat = CType(paramvalues.Element(m_lfpadjcatIndex), IGPParameter)
            tmpout_LFPAdjCat = m_gpUtilities.UnpackGPValue(LFPAdjCat)

            ' Keyed by layer tag name. Each ApLayer added below has its unpacked GP value stored
            ' under the same tag, so the collection lookup can pair them.
            Dim pGpValueTable As New Hashtable
            Dim pApLayers As New ApLayers
            Dim pCreateApLayer As ApLayer
            Dim pApField As ApField
            Dim pOutApLayers As ApLayers

            ' Uses the Need flag for HYDROID on the input, unlike the Require flag on the output
            ' fields.
            pCreateApLayer = pApLayers.Create("AdjointCatchment")
            With pCreateApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pCreateApLayer, pCreateApLayer.TagName)
            pGpValueTable.Add(pCreateApLayer.TagName, tmpin_adjointcatchment)

            pCreateApLayer = pApLayers.Create("FlowDirGrid")
            pApLayers.Add(pCreateApLayer, pCreateApLayer.TagName)
            pGpValueTable.Add(pCreateApLayer.TagName, tmpin_flowdirgrid)

            ' LENGTHDOWN on the catchment longest flow paths is registered with the Need flag.
            pCreateApLayer = pApLayers.Create("LongestFlowPathCat")
            With pCreateApLayer.Fields
                pApField = .Create("LENGTHDOWN", ApField.ApFieldMustExist.Need)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pCreateApLayer, pCreateApLayer.TagName)
            pGpValueTable.Add(pCreateApLayer.TagName, tmpin_LFPCat)

            ' The output is declared as a geodatabase feature class with the Path_NewNameOnly
            ' creation mode, and it carries the same two fields that UpdateParameters registers.
            pCreateApLayer = pApLayers.Create("LongestFlowPathAdjCat", False, ApLayer.ApLayerType.esriGeodatabasefc,
                                            ApLayer.ApLayerCreation.Path_NewNameOnly)
            With pCreateApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Require)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Require)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pCreateApLayer, pCreateApLayer.TagName)
            pGpValueTable.Add(pCreateApLayer.TagName, tmpout_LFPAdjCat)

            ' The spatial reference comes from the longest-flow-path-for-catchments input and is
            ' passed to the layer resolution. If that value cannot be cast to IDEGeoDataset, the
            ' exception goes to the Catch block.
            pSpRef = (CType(tmpin_LFPCat, IDEGeoDataset)).SpatialReference
            ' Returns the resolved layer set used by the computation. Any problem is reported only
            ' through tmpMsg, which is checked next.
            pOutApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers,
                                            pGpValueTable, tmpMsg, pSpRef)
            If tmpMsg <> "" Then
                message.AddError(2, tmpMsg)
                Return
            End If
            ' Reads the debug level again just before the computation runs.
            DebugLevel = ApConfigBasic.ProgDebugLevel()

            ' The core computation receives the resolved layers, the cancel tracker and the
            ' message list. It signals failure through tmpMsg, which turns into error code 2.
            LongestFlowPathForAdjointCatchments(pOutApLayers, DebugLevel, trackcancel, message, tmpMsg)

            If tmpMsg <> "" Then
                message.AddError(2, tmpMsg)
                Return
            End If

            'add the output to the map. we need to do this in the execute method since it happens on the client 
            'and the framework does not like this in UpdateParameters or UpdateMessages
            If m_gpUtilities.CanAddToMap AndAlso CType(m_geoProcessor, IGeoProcessor).AddOutputsToMap Then
                pCreateApLayer = pOutApLayers.GetApLayerByTagName("LongestFlowPathAdjCat")
                ' Builds a new output feature layer value from the resolved layer's full feature
                ' class path. Because this replaces the user-entered value, the parameter reflects
                ' where the data was actually written.
                tmpout_LFPAdjCat = m_gpUtilities.CreateParameterValue(pCreateApLayer.FullDataPathFC,
                                                      New GPFeatureLayerTypeClass,
                                                      esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(tmpout_LFPAdjCat, LFPAdjCat)
                m_gpUtilities.AddToMap(tmpout_LFPAdjCat, pCreateApLayer.Name, False, Nothing)
                ' Also stores the same path as text, so the parameter's value matches the layer
                ' added to the map.
                LFPAdjCat.Value.SetAsText(pCreateApLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Unexpected errors are logged and also reported to the tool's messages as code 2 with
            ' the full exception text.
            message.AddError(2, ex.ToString)

        Finally
            ' Releases the spatial reference COM object on every exit path, including the early
            ' returns after the license, validation and resolution checks.
            If Not pSpRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
        End Try

    End Sub

End Class
