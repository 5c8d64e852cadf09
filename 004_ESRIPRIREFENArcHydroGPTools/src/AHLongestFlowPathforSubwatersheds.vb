' Runs the Arc Hydro longest-flow-path-for-subwatersheds operation as a geoprocessing tool.
' ParameterInfo builds six parameters from the Arc Hydro configuration: five inputs and one
' output. It records each parameter's position in the index fields, which UpdateParameters and
' Execute later use to read values back out of the array. Validate calls ParameterInfo on its
' first use, which also creates m_gpUtilities, so ParameterInfo must run before Validate's
' internal validation and before Execute. Execute then pairs each unpacked value with a layer
' description listing its required fields and resolves them through ApConfigGP. It passes the
' resolved layers to ArcHydroOp and, when allowed, adds the output to the map.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.GISXDE

Public Class AHLongestFlowPathforSubwatersheds
    Implements IGPFunction2
    ''' <summary>
    ''' Created in the constructor; Execute only queries its AddOutputsToMap setting.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created lazily inside ParameterInfo; Validate and Execute use it without a null check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set to the definitions array from ParameterInfo on the first Validate call, but
    ''' UpdateParameters replaces it with the values array it is given; Execute passes whatever it
    ''' holds to InternalValidate as the definitions.
    ''' </summary>
    Private m_parameters As IArray 'array of parameters
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_ahdName As String
    ''' <summary>
    ''' Assigned only when a configuration manager is found in the map; otherwise it keeps its
    ''' previous value, which is Nothing on first use.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager either found in the current map or freshly loaded from
    ''' ArcHydroTools.xml.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap as the node to look up, and replaced by the node name LoadXml
    ''' returns when no manager was found.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, assigned 0 to 5 by ParameterInfo in the same order the
    ''' parameters are added; until then all six are 0.
    ''' </summary>
    Private m_subwatershedIndex As Integer
    Private m_subwatershedPointIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_lfpcatIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_longestFlowPathIndex As Integer
    Public Sub New()
        m_geoProcessor = New GeoProcessor
        m_metaDataFile = "LongestFlowPathforSubwatersheds_archydro.xml"
        m_helpContextID = 60100013
    End Sub

    ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "LongestFlowPathForSubwatersheds"
        End Get
    End Property
    ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Longest Flow Path for Subwatersheds"
        End Get
    End Property


    ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' Looked up through the factory by the same string that Name returns.
            Dim pFuncFact As IGPFunctionFactory = New AHGPFunctionFactory

            Return CType(pFuncFact.GetFunctionName("LongestFlowPathForSubwatersheds"), IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' Always reports licensed; the Spatial Analyst license is checked at the start of Execute
        ' instead.
        Return True
    End Function


    ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' Create the return value array and each parameter. Add them to the 
                ' array then return the array to the caller.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                Dim arParamg As IArray
                Dim paramKey As String
                ' Prefer a manager already held by the map; only that branch can fill m_ahProjName
                ' from the map's element name.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    ' No manager in the map, so load the configuration from ArcHydroTools.xml in
                    ' the application path; LoadXml yields the node name used by later lookups.
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                arParamg = New ESRI.ArcGIS.esriSystem.Array
                Dim pParameter As IGPParameterEdit3
                pParameter = New GPParameter
                Dim pDEFeatureClasstype As New GPParameter

                Dim pApLayer As ApLayer

                ' Each input is built from the configured layer for its tag with an empty key;
                ' after each Add the matching index field is set to the element's position.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", paramKey)
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features")
                arParamg.Add(pParameter)
                m_subwatershedIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SubwatershedPoint", paramKey)
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershedpoint_features")
                arParamg.Add(pParameter)
                m_subwatershedPointIndex = 1

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", paramKey)
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features")
                arParamg.Add(pParameter)
                m_catchmentIndex = 2

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPathCat", paramKey)
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_longestflowpathforcat_features")
                arParamg.Add(pParameter)
                m_lfpcatIndex = 3

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", paramKey)
                pParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster")
                arParamg.Add(pParameter)
                m_flowDirIndex = 4

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", paramKey)
                ' Only the output parameter receives paramKey and an explicit output direction;
                ' the five input calls omit the direction argument.
                pParameter = ApConfigGP.GetGPParameterFromApLayer(paramKey, pApLayer, "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                arParamg.Add(pParameter)
                m_longestFlowPathIndex = 5

                Return arParamg
            Catch ex As Exception
                ' On failure the error is logged and the property falls through, returning
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs after every call, success or failure, forcing a collection and waiting for
                ' finalizers so that unreferenced COM wrappers created while reading the
                ' configuration are finalized.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get

    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters runs before InternalValidate, so validation sees the output value
            ' after its fields and properties have been adjusted.
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim pMSgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMSgs)
            Validate = pMSgs
        Catch ex As Exception
            ' Any exception becomes a single error message with code 2 instead of propagating to
            ' the framework.
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters holds the current values, not the definitions.
            m_parameters = paramvalues
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            ' Local description of the output layer with optional HYDROID and DRAINID fields; only
            ' its TagName is used below.
            pApLayer = pApLayers.Create("LongestFlowPath", False)
            With pApLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.Optional)
                .Add(pField, pField.TagName)

                pField = .Create("DRAINID", ApField.ApFieldMustExist.Optional)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            Dim pParam As IGPParameter
            Dim pOutputFC As IGPValue
            pParam = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
            pOutputFC = m_gpUtilities.UnpackGPValue(pParam)

            ' Nothing is changed until the user has named an output; configured fields are then
            ' pushed onto the output parameter.
            If Not pOutputFC.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("LongestFlowPath")
                ApConfigGP.UpdateGPParameterWithFields(pParam, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName))
                Dim pInput As IGPParameter = CType(paramvalues.Element(m_subwatershedIndex), IGPParameter)
                Dim pInputValue As IGPValue = m_gpUtilities.UnpackGPValue(pInput)
                ' Output properties are derived from the subwatershed input only when that input
                ' is also set; the adjusted value is then packed back into the parameter.
                If Not pInputValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pInputValue, pOutputFC)
                    m_gpUtilities.PackGPValue(pOutputFC, pParam)
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If CType(Messages, IGPMessage).IsError Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ' implements main function
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pSpaRef As ISpatialReference = Nothing
        Dim errMsg As String
        Try
            ' Fills errMsg when the license is unavailable; an unassigned errMsg is Nothing, which
            ' Visual Basic compares as equal to "", so it counts as no error.
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If Not errMsg = "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            Dim pMsgs As IGPMessages
            Dim retVal As esriGPMessageSeverity
            ' Revalidates without updating values; any error-severity message stops the tool
            ' before configuration or data is touched.
            pMsgs = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            retVal = pMsgs.MaxSeverity
            If retVal = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Parameter validation failed.")
                Exit Sub
            End If
            ' Repeats the configuration lookup from ParameterInfo so that Execute works with the
            ' current map's manager and project name.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim ProgDebugLevel = ApConfigBasic.ProgDebugLevel

            'define inputs
            Dim pInput As IGPParameter 'parameters packed inside the geoprocessor variant object.
            Dim pInputValue As IGPValue

            Dim pInput1 As IGPParameter
            Dim pInput1Value As IGPValue

            Dim pInput2 As IGPParameter
            Dim pInput2Value As IGPValue

            Dim pInput3 As IGPParameter
            Dim pInput3Value As IGPValue

            Dim pInput4 As IGPParameter
            Dim pInput4Value As IGPValue

            Dim pInput5 As IGPParameter
            Dim pInput5Value As IGPValue
            ' Each value is read by the index recorded in ParameterInfo, so the order there and
            ' here must agree.
            pInput = CType(paramvalues.Element(m_subwatershedIndex), IGPParameter)
            pInputValue = m_gpUtilities.UnpackGPValue(pInput)

            pInput1 = CType(paramvalues.Element(m_subwatershedPointIndex), IGPParameter)
            pInput1Value = m_gpUtilities.UnpackGPValue(pInput1)

            pInput2 = CType(paramvalues.Element(m_catchmentIndex), IGPParameter)
            pInput2Value = m_gpUtilities.UnpackGPValue(pInput2)

            pInput3 = CType(paramvalues.Element(m_lfpcatIndex), IGPParameter)
            pInput3Value = m_gpUtilities.UnpackGPValue(pInput3)

            pInput4 = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            pInput4Value = m_gpUtilities.UnpackGPValue(pInput4)

            pInput5 = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
            pInput5Value = m_gpUtilities.UnpackGPValue(pInput5)


            ' Both collections are keyed by the same TagName, so GetApLayersByGPValueCollection
            ' can match each layer description to its value; Hashtable.Add throws on a repeated
            ' key, and the six tags here are distinct.
            Dim pAHObjects As Hashtable
            Dim pAllApLayers As ApLayers

            pAHObjects = New Hashtable
            pAllApLayers = New ApLayers
            Dim apObjDem As ApLayer
            ' Inputs are created with True and list fields that must exist: HYDROID for
            ' subwatersheds and catchments, DRAINID for subwatershed points, and DRAINID plus
            ' LENGTHDOWN for the catchment longest flow paths.
            apObjDem = pAllApLayers.Create("Subwatershed", True)
            With apObjDem.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.IsMustExist)
                .Add(pField, pField.TagName)
            End With
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInputValue)

            apObjDem = pAllApLayers.Create("SubwatershedPoint", True)
            With apObjDem.Fields
                Dim pField As ApField
                pField = .Create("DRAINID", ApField.ApFieldMustExist.IsMustExist)
                .Add(pField, pField.TagName)
            End With
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInput1Value)

            apObjDem = pAllApLayers.Create("Catchment", True)
            With apObjDem.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.IsMustExist)
                .Add(pField, pField.TagName)
            End With
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInput2Value)

            apObjDem = pAllApLayers.Create("LongestFlowPathCat", True)
            With apObjDem.Fields
                Dim pField As ApField
                pField = .Create("DRAINID", ApField.ApFieldMustExist.IsMustExist)
                .Add(pField, pField.TagName)
                pField = .Create("LENGTHDOWN", ApField.ApFieldMustExist.IsMustExist)
                .Add(pField, pField.TagName)
            End With
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInput3Value)

            ' The flow direction grid lists no required fields.
            apObjDem = pAllApLayers.Create("FlowDirGrid", True)
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInput4Value)

            ' The output is described as a feature layer created from the view, with both fields
            ' optional, matching the description in UpdateParameters.
            apObjDem = pAllApLayers.Create("LongestFlowPath", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApFromView)
            With apObjDem.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.Optional)
                .Add(pField, pField.TagName)

                pField = .Create("DRAINID", ApField.ApFieldMustExist.Optional)
                .Add(pField, pField.TagName)
            End With
            pAllApLayers.Add(apObjDem, apObjDem.TagName)
            pAHObjects.Add(apObjDem.TagName, pInput5Value)
            ' The subwatershed input's spatial reference is handed to layer resolution; if that
            ' value is not an IDEGeoDataset, the cast throws and the outer Catch reports it.
            pSpaRef = CType(pInputValue, IDEGeoDataset).SpatialReference
            Dim pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                        pAllApLayers, pAHObjects, errMsg, pSpaRef)
            ' A non-empty errMsg from resolution, such as a missing required field, aborts before
            ' the operation runs.
            If Not errMsg = "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            Dim ProgressDebugLevel As Integer
            ProgressDebugLevel = ApConfigBasic.ProgDebugLevel
            ' The operation reports progress through message and failure through errMsg, which is
            ' turned into an error here.
            ArcHydroOp.LongestFlowPathforSubwatersheds(pApLayers, ProgressDebugLevel, trackcancel, message, errMsg)
            If Not errMsg = "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            ' The output is added only when the utilities allow adding to the map and the
            ' geoprocessor's add-outputs setting is on.
            If CBool(m_gpUtilities.CanAddToMap) Then
                If CBool(m_geoProcessor.AddOutputsToMap) Then
                    apObjDem = pApLayers.GetApLayerByTagName("LongestFlowPath")
                    ' The output value is rebuilt from the resolved layer's feature class path as
                    ' a feature layer, packed into the output parameter, and added under the
                    ' layer's name; the parameter's text is then set to that path.
                    pInput5Value = m_gpUtilities.CreateParameterValue(apObjDem.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pInput5Value, pInput5)
                    m_gpUtilities.AddToMap(pInput5Value, apObjDem.Name, False, Nothing)
                    pInput5.Value.SetAsText(apObjDem.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Exceptions are both logged and surfaced as an error carrying the full exception
            ' text.
            message.AddError(2, ex.ToString)
        Finally
            ' Finally also runs after each early Exit Sub inside the Try, so the spatial reference
            ' COM object is released on every path where it was obtained.
            If pSpaRef IsNot Nothing Then
                Marshal.ReleaseComObject(pSpaRef)
                pSpaRef = Nothing
            End If
        End Try

    End Sub

End Class
