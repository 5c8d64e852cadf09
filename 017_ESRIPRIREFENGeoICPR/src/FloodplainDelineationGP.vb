' Exposes floodplain delineation as a geoprocessing tool in a node form and a link form, which
' differ only in ElementTag, Name and DisplayName. ParameterInfo loads the configuration manager
' and builds one input parameter per tag from InputTags, followed by a derived output, and
' Validate caches that list for the standard validator. Execute relies on the same tag order: it
' pairs each parameter value with its tag by index, resolves the layers through ApConfigGP,
' selects every element and passes everything to one of the two ApConfigGeoICPR delineation
' routines. The manager and config node name set while ParameterInfo is read are shared state that
' Execute depends on.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Written for the build: the geoprocessing forms of the two floodplain commands the factory hands out
''' (FloodplainDelineationNode and FloodplainDelineationLink; no piece of the part declared them). The
''' parameters are the command's layers (the elements, ICPRNode for links, the node results, the variable
''' definitions, the basins (optional), the DEM) and the derived floodplain feature class. Execute checks the
''' Spatial Analyst licence first and then runs ApConfigGeoICPR's delineation for every element and every
''' variable of the variable table.
''' </summary>
Public Class FloodplainDelineationNodeGP
    Implements IGPFunction2

    ''' <summary>
    ''' Created per instance; it unpacks parameter values in Execute and runs the standard
    ''' validation in Validate.
    ''' </summary>
    Protected m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    Private m_parameters As IArray
    Private m_configNodeName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Set as a side effect of reading ParameterInfo, either from the map or by loading
    ''' ArcHydroTools.xml from the application path; Execute needs it set before it resolves any
    ''' layer.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>The tag of the elements the floodplains are made for.</summary>
    Protected Overridable ReadOnly Property ElementTag() As String
        Get
            ' Controls both the parameter list built by InputTags and which delineation routine
            ' Execute runs; the link subclass overrides it.
            Return "ICPRNode"
        End Get
    End Property

    Public Overridable ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "FloodplainDelineationNode"
        End Get
    End Property

    Public Overridable ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Floodplain Delineation (Node)"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' The factory lookup uses the overridable Name, so the link subclass gets its own
            ' function name here without overriding FullName.
            Return CType(CType(New GPFunctionFactoryGeoICPR, IGPFunctionFactory).GetFunctionName(Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return ""
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' Built from Name, so the link form reads FloodplainDelineationLink_archydro.xml.
            Return Name & "_archydro.xml"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The tags of the input layers in parameter order; the derived output follows them.</summary>
    Private Function InputTags() As String()
        ' This order is the parameter order, and Execute reads paramvalues by the same index: the
        ' link form has six inputs with the output at index 6, and the node form has five inputs
        ' with the output at index 5.
        If ElementTag = "ICPRLink" Then Return New String() {"ICPRLink", "ICPRNode", "ICPRNodeResult", "VariableDefinition", "ICPRBasin", "RawDEM"}
        Return New String() {"ICPRNode", "ICPRNodeResult", "VariableDefinition", "ICPRBasin", "RawDEM"}
    End Function

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_configNodeName = m_apProgMgr.LoadXml(ApConfig.AppPath & "ArcHydroTools.xml")
            End If
            Dim pParams As IArray = New ArrayClass
            For Each sTag As String In InputTags()
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, sTag, "", True, ApLayer.ApLayerType.AnyLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnDefined, ApLayer.ApHas.UnDefined, Nothing)
                ' Parameter names are "in_" plus the lowercased tag, for example
                ' in_icprnoderesult; only the basin parameter is optional.
                pParams.Add(ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_" & LCase(sTag), esriGPParameterDirection.esriGPParameterDirectionInput, _
                            If(sTag = "ICPRBasin", esriGPParameterType.esriGPParameterTypeOptional, esriGPParameterType.esriGPParameterTypeRequired), 0))
            Next
            ' Added after all the inputs, so it never shifts the input indexes that Execute relies
            ' on.
            pParams.Add(ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_icprfloodplain_features", "Output ICPR Floodplain FeatureClass"))
            Return pParams
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        ' Built on the first validation and reused on every later one.
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        If updateValues Then UpdateParameters(paramvalues, envMgr)
        Return m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim exMessage As String = ""
        Try
            ' The check reports failure only through exMessage, so a non-empty message stops the
            ' tool before any layer is touched.
            RasterHelper.CheckSpatialAnalystLicense(exMessage)
            If exMessage <> "" Then
                message.AddError(1, exMessage)
                Return
            End If
            ' Reading ParameterInfo loads the configuration manager as a side effect, which covers
            ' an Execute that runs on this instance without an earlier Validate.
            If m_apProgMgr Is Nothing Then m_parameters = ParameterInfo
            Dim cApLayers As New ApLayers
            Dim gpValues As New Hashtable
            Dim sTags As String() = InputTags()
            For i As Integer = 0 To sTags.Length - 1
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(paramvalues.Element(i))
                ' An empty value, such as an unset optional basin, gets neither a layer entry nor
                ' a GP value, so the basin is absent from then on.
                If Not gpValue.IsEmpty Then
                    cApLayers.Add(cApLayers.Create(sTags(i), True), sTags(i))
                    gpValues.Add(sTags(i), gpValue)
                End If
            Next
            ' The output layer has no GP value; it is added with False, while each input is added
            ' with True.
            cApLayers.Add(cApLayers.Create("ICPRFloodPlain", False), "ICPRFloodPlain")
            cApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, gpValues, exMessage, Nothing, "", False)
            ' A Nothing collection means the layers could not be resolved, and exMessage then
            ' holds the reason.
            If cApLayers Is Nothing Then
                message.AddError(2, exMessage)
                Return
            End If
            Dim bUseICPRField As Boolean
            ' A missing or unparseable UseICPRField setting falls back to True.
            If Not Boolean.TryParse(m_apProgMgr.GetFunctionParam(m_configNodeName, "ICPR", "UseICPRField", "", ""), bUseICPRField) Then bUseICPRField = True
            Dim cFields As ApFields = ApConfigGeoICPR.GetApFieldsElev(cApLayers.GetApLayerByTagName("VariableDefinition").pTable)
            ' The field definitions come from the variable table, and their indexes are then set
            ' against the node result table.
            cFields.UpdateFieldsIndex(cApLayers.GetApLayerByTagName("ICPRNodeResult").pTable)
            Dim pElements As IFeatureSelection = cApLayers.GetApLayerByTagName(ElementTag).pLayer
            ' A new selection with no filter selects every element, so the delineation covers all
            ' of them; the selection is cleared after the routine returns.
            pElements.SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
            Dim pBasin As ApLayer = cApLayers.GetApLayerByTagName("ICPRBasin")
            ' When the optional basin was left empty, the routines receive Nothing in place of a
            ' basin layer.
            Dim pBasinLayer As IFeatureLayer = If(pBasin Is Nothing, Nothing, CType(pBasin.pLayer, IFeatureLayer))
            ' The same temporary raster workspace path is passed in two argument positions to
            ' either routine.
            Dim sRasterDir As String = RasterHelper.GetTempRasterWorkspace("")
            Dim sMsg As String = ""
            ' Only the link routine also receives the ICPRNode layer, together with the link
            ' layer.
            If ElementTag = "ICPRLink" Then
                ApConfigGeoICPR.FloodPlainDelineationLinkR(m_apProgMgr, cApLayers.GetApLayerByTagName("ICPRLink"), cApLayers.GetApLayerByTagName("ICPRNode"), _
                    cApLayers.GetApLayerByTagName("RawDEM").pLayer, cApLayers.GetApLayerByTagName("ICPRNodeResult"), pBasinLayer, _
                    cApLayers.GetApLayerByTagName("ICPRFloodPlain"), cFields, sRasterDir, sMsg, RasterHelper.GetTempVectorWorkspace(sMsg), sRasterDir, bUseICPRField, trackcancel, exMessage)
            Else
                ApConfigGeoICPR.FloodPlainDelineation(m_apProgMgr, cApLayers.GetApLayerByTagName("ICPRNode"), cApLayers.GetApLayerByTagName("RawDEM").pLayer, _
                    cApLayers.GetApLayerByTagName("ICPRNodeResult"), pBasinLayer, cApLayers.GetApLayerByTagName("ICPRFloodPlain"), cFields, sRasterDir, sMsg, _
                    RasterHelper.GetTempVectorWorkspace(sMsg), sRasterDir, bUseICPRField, False, trackcancel, exMessage)
            End If
            pElements.Clear()
            ' The routines report problems through exMessage rather than by throwing, so the
            ' message is checked after the selection is cleared.
            If exMessage <> "" Then message.AddError(2, exMessage)
        Catch ex As Exception
            message.AddError(2, ex.Message)
        End Try
    End Sub
End Class

''' <summary>The link form: the level of a link is taken from its two end nodes (see ApConfigGeoICPR).</summary>
Public Class FloodplainDelineationLinkGP
    Inherits FloodplainDelineationNodeGP

    ''' <summary>
    ''' Puts the link layer ahead of the node layer in the input list and sends Execute to the link
    ''' routine.
    ''' </summary>
    Protected Overrides ReadOnly Property ElementTag() As String
        Get
            Return "ICPRLink"
        End Get
    End Property

    ''' <summary>
    ''' Also changes FullName and MetadataFile, because both are built from Name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "FloodplainDelineationLink"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "Floodplain Delineation (Link)"
        End Get
    End Property
End Class
