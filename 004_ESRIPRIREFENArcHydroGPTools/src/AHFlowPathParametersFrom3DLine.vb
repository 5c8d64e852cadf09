' A geoprocessing tool that takes a 3D longest-flow-path polyline feature class, matches it and a
' point output against the Arc Hydro configuration, and passes both to
' ArcHydroOp.ComputeFlowPathParametersfrom3DLine. ParameterInfo builds three parameters: the input
' polylines, the output points and a derived output polyline. It records their positions in index
' fields that Validate, UpdateParameters and Execute read. Validate caches ParameterInfo once,
' runs UpdateParameters when asked to, then internal validation. Execute validates again, can
' replace a bad input with the configured layer, describes the expected fields, resolves the
' layers, runs the computation and can add the point output to the map. The program manager,
' configuration node name and project name are shared fields that ParameterInfo and Execute
' refresh.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.arcgis.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHFlowPathParametersFrom3DLine
    Implements IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FlowPathParametersFrom3DLine_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which gives back an Integer; the value is well within Integer
    ''' range.
    ''' </summary>
    Private m_helpContextID As Long = 60100009
    ''' <summary>
    ''' Created only inside ParameterInfo, yet Validate, UpdateParameters and Execute use it without
    ''' a null check, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions that InternalValidate checks values against; filled from ParameterInfo
    ''' on the first Validate and replaced with the live values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is passed as-is to GetProgMgrInMap; it is assigned only from LoadXml
    ''' when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map; in the LoadXml fallback it keeps
    ''' Nothing or its previous value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only for its AddOutputsToMap setting in Execute.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo to match the order of the Add
    ''' calls; reordering the parameters means updating these and the positional message checks in
    ''' Execute.
    ''' </summary>
    Private m_longestflowpath3dIndex As Integer
    Private m_slp1085pointIndex As Integer
    Private m_outlongestflowpathIndex As Integer

    #Region "IGPFunction2 Interface Implementations"
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Flow Path Parameters from 3D Line"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "FlowPathParametersFrom3DLine"
        End Get
    End Property

    ''' <summary>
    ''' Asks the toolbox function factory for the name object registered under this tool's Name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim nameObject As IName
            Dim pFact As IGPFunctionFactory
            pFact = New ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory
            nameObject = pFact.GetFunctionName(Name)
            Return nameObject

        End Get
    End Property

    ''' <summary>
    ''' Nothing means no custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made; the tool always reports itself licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the standard tool dialog in use.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on each call, first resolving the Arc Hydro configuration so
    ''' each parameter can default to the layer configured for its tag.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a program manager attached to the current map; when none is found, the
                ' configuration is loaded from ArcHydroTools.xml in the application path instead.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim [paramArray] As IArray
                Dim param0 As IGPParameterEdit3
                Dim param1 As IGPParameterEdit3
                Dim layer As ApLayer
                Dim layerNodeName As String

                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-bound manager, the project name is derived from the map element
                    ' so the layer lookups below resolve against that project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                [paramArray] = New ESRI.ArcGIS.esriSystem.Array
                param0 = New GPParameterClass
                param1 = New GPParameterClass

                ' Looks up the configured polyline feature class for the LongestFlowPath3D tag to
                ' seed the required input parameter at index 0.
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath3D", layerNodeName, True, ApLayer.ApLayerType.atFeatureclass, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.ahDontCare, ApLayer.ApHas.ahDontCare, Nothing)
                param0 = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_longestflowpath3d_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(param0)
                m_longestflowpath3dIndex = 0

                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Slp1085Point", layerNodeName, True, ApLayer.ApLayerType.atFeatureclass, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ahDontCare, ApLayer.ApHas.ahDontCare, Nothing)
                ' Unlike the input, the output parameter is passed layerNodeName from the
                ' preceding lookup rather than an empty node name.
                param1 = ApConfigGP.GetGPParameterFromApLayer(layerNodeName, layer, "out_slp1085point_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(param1)
                m_slp1085pointIndex = 1

                ' The third parameter is derived, not entered by the user; UpdateParameters fills
                ' its field schema once an input is chosen.
                param1 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_longestflowpath_features", "Output Longest Flow Path Feature Class")
                [paramArray].Add(param1)
                m_outlongestflowpathIndex = 2

                Return [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and then waits for pending finalizers, so objects released
                ' during the build are finalized before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Called by the framework to check values. UpdateParameters runs only when updateValues is
    ''' True, and it runs before InternalValidate so that validation sees the updated outputs.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Caches the parameter definitions once; later calls reuse m_parameters, which
            ' UpdateParameters may have replaced.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    ''' <summary>
    ''' Validates the values again without updating them, substitutes the configured input layer if
    ''' the input is invalid, and then runs the computation on the resolved layers.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim internalValidateMessages As IGPMessages
            internalValidateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim hasError As Boolean
            Dim gpParameter As IGPParameter
            Dim layer As ApLayer
            Dim gpValue As IGPValue
            Dim layerNodeName As String
            ' hasError here only means a second validation is needed.
            If (internalValidateMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                hasError = True
            End If

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Messages are positional, and message 0 belongs to the input. If it is an error, the
            ' input parameter is repacked with the layer configured for LongestFlowPath3D. The
            ' unpacked value on the next line is not kept.
            If (internalValidateMessages.GetMessage(0).IsError = True) Then
                gpParameter = paramvalues.Element(m_longestflowpath3dIndex)
                m_gpUtilities.UnpackGPValue(gpParameter)
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath3D", layerNodeName, True, ApLayer.ApLayerType.atFeatureclass, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.ahDontCare, ApLayer.ApHas.ahDontCare, Nothing)
                gpValue = ApConfigGP.GPValueFromApLayer(layerNodeName, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParameter)
                hasError = True
            End If

            ' Validation runs again only if the first pass had an error or the input was replaced,
            ' so the checks below use current results.
            If (hasError) Then internalValidateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' From here on, hasError means that a parameter is still invalid after any
            ' substitution.
            hasError = False
            If (internalValidateMessages.GetMessage(0).IsError) Then
                message.AddError(2, "in_longestflowpath3d_features not defined properly.")
                hasError = True
            End If

            ' Message 1 belongs to the point output. The derived output at index 2 is not checked
            ' here.
            If (internalValidateMessages.GetMessage(1).IsError) Then
                message.AddError(2, "out_slp1085point_features not defined properly.")
                hasError = True
            End If

            If (hasError) Then Return

            Dim longestflowpath3dParameter As IGPParameter
            longestflowpath3dParameter = paramvalues.Element(m_longestflowpath3dIndex)
            Dim longestflowpath3dValue As IGPValue
            longestflowpath3dValue = m_gpUtilities.UnpackGPValue(longestflowpath3dParameter)
            ' The input's spatial reference is passed to GetApLayersByGPValueCollection when the
            ' layers are resolved.
            Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference = CType(longestflowpath3dValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            Dim slp1085PointParameter As IGPParameter
            slp1085PointParameter = paramvalues.Element(m_slp1085pointIndex)
            Dim slp1085PointValue As IGPValue
            slp1085PointValue = m_gpUtilities.UnpackGPValue(slp1085PointParameter)

            ' Keyed by layer tag name, so each described layer can be paired with the user's GP
            ' value during resolution.
            Dim gpValueCollection As Hashtable = New Hashtable
            Dim layers As ApLayers = New ApLayers

            ' Only DRAINID is flagged ahYes; the other nine fields are flagged ahNo.
            ' UpdateParameters builds the same list of ten, and the two lists should stay
            ' identical.
            layer = layers.Create("LongestFlowPath3D", True)
            With layer.Fields
                Dim field As ApField
                field = .Create("DRAINID", ApField.ApFieldMustExist.ahYes)
                .Add(field, field.TagName)
                field = .Create("LENGTHMI", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("SLPFM", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("SLP1085FM", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("SLP", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("SLP1085", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("ELEVUP", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("ELEVDS", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("ELEV10", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("ELEV85", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            gpValueCollection.Add(layer.TagName, longestflowpath3dValue)

            ' The point layer is created with the ahUserRequired creation flag and an undefined
            ' layer type, unlike the input layer above.
            layer = layers.Create("Slp1085Point", False, ApLayer.ApLayerType.atUndefined, ApLayer.ApLayerCreation.ahUserRequired)
            With layer.Fields
                Dim field As ApField
                field = .Create("HYDROID", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("DRAINID", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("NAME", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
                field = .Create("ELEV", ApField.ApFieldMustExist.ahNo)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            gpValueCollection.Add(layer.TagName, slp1085PointValue)

            Dim errMsg As String
            Dim apLayersForOutput As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, gpValueCollection, errMsg, sr, "", False)
            ' errMsg is never assigned before this call. A Nothing string compares equal to "" in
            ' VB, so only a non-empty message from the resolver stops execution.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            Dim apSlp1085PointLayer As ApLayer
            ' Fetched before the computation so that its path and name are at hand for adding the
            ' result to the map.
            apSlp1085PointLayer = apLayersForOutput.GetApLayerByTagName("Slp1085Point")

            ' Errors from the computation are reported as a warning, not an error, and end
            ' execution before anything is added to the map.
            ApHydro.ArcHydroOp.ComputeFlowPathParametersfrom3DLine(apLayersForOutput, ApConfig.AppDebugLevel, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddWarning(errMsg)
                Return
            End If

            ' Output is added only when both the utilities and the geoprocessor's AddOutputsToMap
            ' setting allow it.
            If (m_gpUtilities.CanAddToMap) Then
                If (m_geoProcessor.AddOutputsToMap = True) Then
                    ' Builds a new feature-layer value from the resolved feature class path and
                    ' packs it into the output parameter, so the parameter names the data that was
                    ' actually written before it is added to the map and symbolized.
                    slp1085PointValue = m_gpUtilities.CreateParameterValue(apSlp1085PointLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(slp1085PointValue, slp1085PointParameter)
                    m_gpUtilities.AddToMap(slp1085PointValue, apSlp1085PointLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, apSlp1085PointLayer)
                    slp1085PointParameter.Value.SetAsText(apSlp1085PointLayer.FullDataPathFC)
                End If

            End If
        Catch ex As Exception
            ' Any exception becomes an error message with code 2 that carries the full exception
            ' text.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

    #End Region

    ''' <summary>
    ''' Adds nothing in any path; the cast to IGPMessage and the IsError test only choose an early
    ''' return. A failing cast is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If (CType(Messages, IGPMessage).IsError) Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Fills output properties and the derived output's field schema from the chosen input; does
    ''' nothing until the input has a value.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the cached definitions with the live values, so the InternalValidate call
            ' that follows in Validate checks against them.
            m_parameters = paramvalues
            Dim longestflowpath3dParameter As IGPParameter
            longestflowpath3dParameter = paramvalues.Element(m_longestflowpath3dIndex)
            Dim longestflowpath3dValue As IGPValue
            longestflowpath3dValue = m_gpUtilities.UnpackGPValue(longestflowpath3dParameter)

            If (longestflowpath3dValue.IsEmpty = False) Then
                Dim slp1085PointParameter As IGPParameter
                slp1085PointParameter = paramvalues.Element(m_slp1085pointIndex)
                Dim slp1085PointValue As IGPValue
                slp1085PointValue = m_gpUtilities.UnpackGPValue(slp1085PointParameter)
                ' Passes the environment, input and point output to UpdateOutputProperties, then
                ' packs the point value back into its parameter so the changes stick.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, longestflowpath3dValue, slp1085PointValue)
                m_gpUtilities.PackGPValue(slp1085PointValue, slp1085PointParameter)

                Dim outlongestflowpathParameter As IGPParameter
                outlongestflowpathParameter = paramvalues.Element(m_outlongestflowpathIndex)
                Dim outlongestflowpathValue As IGPValue

                ' Rebuilds the same ten-field template that Execute uses, with DRAINID as the only
                ' field flagged ahYes.
                Dim lfpApLayers As ApLayers = New ApLayers
                Dim lfpApLayer As ApLayer
                lfpApLayer = lfpApLayers.Create("LongestFlowPath3D", True)
                With lfpApLayer.Fields
                    Dim field As ApField
                    field = .Create("DRAINID", ApField.ApFieldMustExist.ahYes)
                    .Add(field, field.TagName)
                    field = .Create("LENGTHMI", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("SLPFM", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("SLP1085FM", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("SLP", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("SLP1085", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("ELEVUP", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("ELEVDS", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("ELEV10", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                    field = .Create("ELEV85", ApField.ApFieldMustExist.ahNo)
                    .Add(field, field.TagName)
                End With
                lfpApLayers.Add(lfpApLayer, lfpApLayer.TagName)

                lfpApLayer = lfpApLayers.GetApLayerByTagName("LongestFlowPath3D")

                Dim layer As ApLayer
                ' The configured polyline layer for the same tag, looked up with an empty node
                ' name, is paired with the template to set the derived output's fields.
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, lfpApLayer.TagName, "", True, ApLayer.ApLayerType.atFeatureclass, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ApLayer.ApHas.ahDontCare, ApLayer.ApHas.ahDontCare, Nothing)

                ApConfigGP.UpdateGPParameterWithFields(outlongestflowpathParameter, lfpApLayer, layer)

                ' Updates the derived output's table description from the input parameter.
                ApConfigGP.UpdateOutputDETableWithInput(longestflowpath3dParameter, outlongestflowpathParameter)

                ' Both values are unpacked again after the calls above so that
                ' UpdateOutputProperties works on the current state before the output is packed
                ' back.
                longestflowpath3dValue = m_gpUtilities.UnpackGPValue(longestflowpath3dParameter)
                outlongestflowpathValue = m_gpUtilities.UnpackGPValue(outlongestflowpathParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, longestflowpath3dValue, outlongestflowpathValue)

                m_gpUtilities.PackGPValue(outlongestflowpathValue, outlongestflowpathParameter)

            End If


        Catch ex As Exception
            ' Failures are only logged; parameters already packed keep whatever was written before
            ' the exception.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

End Class
