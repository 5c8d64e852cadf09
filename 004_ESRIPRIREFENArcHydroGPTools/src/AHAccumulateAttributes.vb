' Accumulates a numeric source attribute along a trace and writes the result into a Double field
' of a target layer. The trace follows either a geometric network or a next-down ID field.
' ParameterInfo builds ten parameters in a fixed order and stores each position in an index field,
' and Validate, UpdateParameters, UpdateMessages and Execute read values through those indexes. A
' flag that starts at -9999 makes the first parameter list generic and cached, and the first
' UpdateParameters call sets it to 0 so that later lists are filled from the Arc Hydro
' configuration. Execute reads the values, resolves the three layers through the configuration,
' checks that the trace layer is related to the source and target layers, and passes the work to
' ArcHydroOp.AccumulateAttributes.
Imports System.IO

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp_GP
''' <summary>
''' Implements IGPFunction2, so the geoprocessing framework drives it by calling ParameterInfo, then
''' Validate, which calls UpdateParameters and UpdateMessages, and finally Execute.
''' </summary>
Public Class AHAccumulateAttributes
    Implements IGPFunction2

    ''' <summary>
    ''' MetadataFile returns this name.
    ''' </summary>
    Private m_metaDataFile As String = "AccumulateAttributes_archydro.xml" 'Set the metadata file name
    ''' <summary>
    ''' Declared as Long, but HelpContext narrows it with CInt.
    ''' </summary>
    Private m_helpContextID As Long = 60020014
    ''' <summary>
    ''' Created on demand in ParameterInfo and Validate. Execute uses it without a null check, so it
    ''' relies on Validate having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces them with
    ''' the live parameter values. InternalValidate in Validate and Execute checks values against
    ''' whatever this holds.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Re-resolved in every ParameterInfo build and in every Execute call. It supplies the map, the
    ''' document and the utilities used to name the project.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap as an input. It is only assigned when LoadXml loads the
    ''' configuration from the install directory.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' This field and the index fields below it record the position at which each parameter is
    ''' added in ParameterInfo. Every other method reads values through them, so reordering the Add
    ''' calls means updating these assignments to match.
    ''' </summary>
    Dim m_tracetypeIndex As Integer
    Dim m_tracelayerindex As Integer
    Dim m_tracelayernextdownfieldIndex As Integer
    Dim m_sourcelayerIndex As Integer
    Dim m_sourcefieldIndex As Integer

    Dim m_useselectedIndex As Integer
    Dim m_accumulationtypeIndex As Integer
    Dim m_weightedaverageFieldIndex As Integer
    Dim m_targetlayerIndex As Integer
    Dim m_targetfieldIndex As Integer
    Dim m_targetoutputIndex As Integer

    ''' <summary>
    ''' Any nonzero value means the tool is not initialized yet: ParameterInfo builds placeholder
    ''' layers and caches the list. UpdateParameters sets it to 0 on its first call, and from then
    ''' on ParameterInfo reads layers from the configuration on every call.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cached placeholder parameter list, returned while the tool is not initialized so it is not
    ''' rebuilt on every call.
    ''' </summary>
    Private m_parametersInit As IArray
    Const C_SplitFT As String = "_FS"
    Private idebug As Integer

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration. It delegates to the function factory so the geoprocessor can
    ''' find this tool.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Register(ByVal regKey As String)

        'Register the class with the Geoprocessor
        AHGPFunctionFactory.Register(regKey)

    End Sub

    ''' <summary>
    ''' Reverses Register during COM unregistration.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unregister(ByVal regKey As String)

        'Unregister the class with the Geoprocessor
        AHGPFunctionFactory.Unregister(regKey)

    End Sub
#End Region

#Region "Arc Hydro Members"
    Public Const ClassId As String = "90bac402-b156-49a7-bea4-711e0b85dc2c"
    Public Const InterfaceId As String = "74776f9b-f9a7-4b54-8225-fb56b89d4c8c"
    Public Const EventsId As String = "5ab7bda9-af7e-44af-b69e-5037fba7a8e6"
#End Region

    Public Sub New()

    End Sub

#Region "IGPFunction Implementations"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName.
            Return "AccumulateAttributes"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Accumulate Attributes"
        End Get
    End Property

#Region "Parameters"
    ''' <summary>
    ''' Returns the ten parameter definitions in index order. Layer parameters come from the
    ''' configuration once the tool is initialized, and from placeholder layers tagged TraceLayer,
    ''' SourceLayer and TargetLayer before that. On an exception the error is logged and the
    ''' property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get

            Dim tracelayername As String
            Dim tracelayer As ApLayer
            Try
                '---------------------------------------------------------------------------
                'Get ArcHydroTools.xml from toolbox or install directory
                If m_iInitTool = 0 Then
                    If (m_gpUtilities Is Nothing) Then
                        m_gpUtilities = New GPUtilitiesClass()
                    End If
                    ' First tries the manager already attached to the open map. If there is none,
                    ' it loads ArcHydroTools.xml from the install directory, and LoadXml returns
                    ' the node name. If a manager is found, the project name is taken from the map
                    ' element instead.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                    If (m_apProgMgr Is Nothing) Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Returns the cached placeholder list while uninitialized, so repeated calls
                    ' skip the rebuild.
                    If Not (m_parametersInit Is Nothing) Then
                        Return m_parametersInit
                    End If
                End If
                '---------------------------------------------------------------------------

                Dim array As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim paramvar As IGPParameterEdit3 = New GPParameter
                Dim pDerivedOut As IGPParameterEdit3 = New GPParameter
                ' The domain texts must match the strings that Execute and UpdateMessages compare
                ' against. The default is "Attribute based".
                Dim paramTT(2) As String
                paramTT(0) = "Network based"
                paramTT(1) = "Attribute based"
                paramvar = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(paramTT), paramTT(1), _
                                                            "trace_type", "Trace Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvar.Category = "Trace Definition"
                array.Add(paramvar)
                m_tracetypeIndex = 0

                If m_iInitTool = 0 Then
                    ' The configured layer lookup only happens once initialized. If it finds
                    ' nothing, the placeholder below is used instead.
                    tracelayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TraceLayer", tracelayername, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                End If
                ' Placeholder layer carrying the tag name Execute later looks up. It is typed
                ' ApOther so no configured layer is assumed.
                If tracelayer Is Nothing Then
                    tracelayer = New ApLayer
                    tracelayer.TagName = "TraceLayer"
                    tracelayer.LayerType = ApLayer.ApLayerType.ApOther
                End If
                ' m_iInitTool is passed through so the helper can tell a placeholder build from a
                ' configured one.
                paramvar = ApConfigGP.GetGPParameterFromApLayer("", tracelayer, "in_tracinglayer_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramvar.Category = "Trace Definition"
                array.Add(paramvar)
                m_tracelayerindex = 1

                paramvar = New GPParameter
                ' Optional because only attribute-based traces use it. UpdateMessages clears its
                ' error when the trace is network based. The dependency makes its field choices
                ' follow the trace layer.
                paramvar = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", _
                                                              "nextDownID_field", "NextDownID Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                paramvar.AddDependency("in_tracinglayer_features")
                paramvar.Category = "Trace Definition"
                array.Add(paramvar)
                m_tracelayernextdownfieldIndex = 2

                '----------------------------------------------------------
                tracelayer = Nothing
                If m_iInitTool = 0 Then
                    ' Same lookup-then-placeholder pattern as the trace layer, under the
                    ' SourceLayer tag.
                    tracelayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SourceLayer", tracelayername, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                End If
                If tracelayer Is Nothing Then
                    tracelayer = New ApLayer
                    tracelayer.TagName = "SourceLayer"
                    tracelayer.LayerType = ApLayer.ApLayerType.ApOther
                End If
                paramvar = ApConfigGP.GetGPParameterFromApLayer("", tracelayer, "in_sourcelayer_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramvar.Category = "Source for Accumulation"
                array.Add(paramvar)
                m_sourcelayerIndex = 3

                '----------------------------------------------------------
                Dim sourceDomain As IGPDomain = ApConfigGP.ReturnNumericFieldDomain(ApConfigGP.enumApFieldType.ApFieldTypeEitherDblorInteger)
                paramvar = New GPParameter
                paramvar = ApConfigGP.GetGPParameterField(sourceDomain, "", _
                                                              "source_field", "Source Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvar.AddDependency("in_sourcelayer_features")
                paramvar.Category = "Source for Accumulation"
                array.Add(paramvar)
                m_sourcefieldIndex = 4
                '------------------------------------------------------
                Dim paramAC(9) As String
                paramAC(0) = "Sum"
                paramAC(1) = "Mean"
                paramAC(2) = "Min"
                paramAC(3) = "Max"
                paramAC(4) = "Count"
                paramAC(5) = "Median"
                paramAC(6) = "Mode"
                paramAC(7) = "Standard Deviation"
                paramAC(8) = "Weighted Average by Field"
                paramvar = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(paramAC), paramAC(0), _
                                                           "accumulation_type", "Accumulation Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvar.Category = "Type of Accumulation"
                array.Add(paramvar)
                m_accumulationtypeIndex = 5

                '-------------------
                Dim weightDomain As IGPDomain = ApConfigGP.ReturnNumericFieldDomain(ApConfigGP.enumApFieldType.ApFieldTypeEitherDblorInteger)
                paramvar = New GPParameter
                paramvar = ApConfigGP.GetGPParameterField(weightDomain, "", _
                                                              "weightedaverage_field", "Weighted Average Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                paramvar.AddDependency("in_sourcelayer_features")
                paramvar.Category = "Type of Accumulation"
                array.Add(paramvar)
                m_weightedaverageFieldIndex = 6
                '----------------------------------------------------------

                tracelayer = Nothing
                If m_iInitTool = 0 Then
                    ' Same lookup-then-placeholder pattern, under the TargetLayer tag.
                    tracelayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TargetLayer", tracelayername, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                End If
                If tracelayer Is Nothing Then
                    tracelayer = New ApLayer
                    tracelayer.TagName = "TargetLayer"
                    tracelayer.LayerType = ApLayer.ApLayerType.ApOther
                End If
                paramvar = ApConfigGP.GetGPParameterFromApLayer("", tracelayer, "in_target_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paramvar.Category = "Target for Accumulation"
                array.Add(paramvar)
                m_targetlayerIndex = 7

                '----------------------------------------------------------
                Dim targetDomain As IGPDomain = ApConfigGP.ReturnNumericFieldDomain(0)
                paramvar = New GPParameter
                paramvar = ApConfigGP.GetGPParameterField(targetDomain, "", _
                                                              "target_field", "Target Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvar.AddDependency("in_target_features")
                paramvar.Category = "Target for Accumulation"
                array.Add(paramvar)
                m_targetfieldIndex = 8
                '----------------------------------------------------------
                pDerivedOut = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_target_features", "Output Target Features")
                array.Add(pDerivedOut)
                m_targetoutputIndex = 9
                '-----------------------------------------------------------------------------------
                If m_iInitTool <> 0 Then
                    m_parametersInit = array
                End If

                Return array

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            Finally
                ' Runs on every exit, including the cached return. It collects and waits for
                ' finalizers so that wrappers of released COM objects are finalized before
                ' returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Order matters: make sure definitions exist, optionally update the parameters, validate the
    ''' values against m_parameters, then let UpdateMessages adjust the messages that validation
    ''' produced.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo

            ' Only runs when the framework asks for updates. This is where the first call switches
            ' the tool to its configured state.
            If (updateValues) Then UpdateParameters(paramvalues, envMgr)

            If (m_gpUtilities Is Nothing) Then m_gpUtilities = New GPUtilitiesClass()
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Must follow InternalValidate because it edits the messages at the index of each
            ' parameter.
            UpdateMessages(paramvalues, envMgr, errors)
            Return errors
        Catch ex As Exception
            ' On failure the error is logged and returned as an error message.
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            Dim pErrMsgs As IGPMessages = New GPMessages
            pErrMsgs.AddError(2, ex.Message)
            Return pErrMsgs
        End Try
    End Function

    ''' <summary>
    ''' Reads and checks the parameter values, builds layer definitions keyed by tag, resolves them
    ''' to map layers, checks relationships, and runs the accumulation. Every failure is reported as
    ''' an error message and the method returns without accumulating.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim pSpatialRef As ISpatialReference
        Try

            Dim severity As esriGPMessageSeverity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
            '-------------------------------------------------------------
            'Get ArcHydroTools.xml from toolbox or install directory
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            ' Resolves the manager again at run time, the same way ParameterInfo does. The project
            ' name is only refreshed when a manager is found in the map.
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            '------------------------------------------------------
            Dim useNT As Boolean = True
            ' Stays True on every path and is passed as is to the accumulation.
            Dim useSelected As Boolean = True
            Dim pContentsView As IContentsView
            Dim param As IGPParameter
            Dim gpValue As IGPValue
            Dim paramvalue As IGPValue

            param = paramvalues.Element(Me.m_tracetypeIndex)
            ' Trace type text decides between a network trace and an attribute trace.
            Dim tracetype As IGPValue = m_gpUtilities.UnpackGPValue(param)
            param = paramvalues.Element(Me.m_tracelayerindex)
            gpValue = m_gpUtilities.UnpackGPValue(param)
            Dim pNextDownFieldName As String
            ' Case-sensitive match against the domain text. For a network trace,
            ' pNextDownFieldName stays Nothing.
            If tracetype.GetAsText = "Attribute based" Then
                useNT = False
                param = paramvalues.Element(Me.m_tracelayernextdownfieldIndex)
                paramvalue = m_gpUtilities.UnpackGPValue(param)
                pNextDownFieldName = paramvalue.GetAsText
            End If
            '--------------------------------------------------
            Dim pSourceFld As String
            Dim pWeightedAvg As String

            param = paramvalues.Element(Me.m_sourcelayerIndex)
            Dim pSourcevalue As IGPValue
            pSourcevalue = m_gpUtilities.UnpackGPValue(param)
            param = paramvalues.Element(Me.m_sourcefieldIndex)
            pSourceFld = m_gpUtilities.UnpackGPValue(param).GetAsText
            ' An empty field name stops the run with an error. The same check is repeated for the
            ' weight and target fields.
            If (pSourceFld = "") Then
                message.AddError(2, "Source field is not defined.")
                Exit Sub
            End If
            '----------
            param = paramvalues.Element(Me.m_accumulationtypeIndex)
            Dim sumOper As ApConfigGP.ApSummarizeOperation

            ' Matching is trimmed and case-insensitive. For example, "Standard Deviation" becomes
            ' "STANDARD DEVIATION" and maps to ApStandardDeviation. Text outside these nine stops
            ' the run.
            Select Case Trim(UCase(m_gpUtilities.UnpackGPValue(param).GetAsText))
                Case "SUM"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApSum
                Case "MEAN"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApAverage
                Case "MIN"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApMin
                Case "MAX"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApMax
                Case "COUNT"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApCount
                Case "MEDIAN"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApMedian
                Case "MODE"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApMode
                Case "STANDARD DEVIATION"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApStandardDeviation
                Case "WEIGHTED AVERAGE BY FIELD"
                    sumOper = ApConfigGP.ApSummarizeOperation.ApWeightedAverage
                Case Else
                    message.AddError(2, "Accumulation Type is not defined correctly")
                    Exit Sub
            End Select
            ' The weight field is only read and required for a weighted average. Otherwise
            ' pWeightedAvg stays Nothing.
            If (sumOper = ApConfigGP.ApSummarizeOperation.ApWeightedAverage) Then
                param = paramvalues.Element(Me.m_weightedaverageFieldIndex)
                pWeightedAvg = m_gpUtilities.UnpackGPValue(param).GetAsText
                If (pWeightedAvg = "") Then
                    message.AddError(2, "Weighted Average field is not defined.")
                    Exit Sub
                End If
            End If
            '----------------------------------------
            param = paramvalues.Element(Me.m_targetlayerIndex)
            Dim pTargetLayervalue As IGPValue = m_gpUtilities.UnpackGPValue(param)
            param = paramvalues.Element(Me.m_targetfieldIndex)
            Dim pTargetField As String = m_gpUtilities.UnpackGPValue(param).GetAsText
            If (pTargetField = "") Then
                message.AddError(2, "Target field is not defined.")
                Exit Sub
            End If
            '----------------------------------------
            pSpatialRef = CType(pSourcevalue, IDEGeoDataset).SpatialReference

            ' Maps each tag name to its GP value. GetApLayersByGPValueCollection pairs these
            ' entries with the layer definitions in palayers by the same tag.
            Dim pAccumValues As System.Collections.Hashtable = New System.Collections.Hashtable

            Dim paFlds As ESRI.PRIREFEN.ApFramework.ApFields

            Dim palayers As ESRI.PRIREFEN.ApFramework.ApLayers
            Dim pFClayer As ESRI.PRIREFEN.ApFramework.ApLayer
            Dim paFld As ESRI.PRIREFEN.ApFramework.ApField

            palayers = New ESRI.PRIREFEN.ApFramework.ApLayers
            ' The trace layer must have HYDROID. For attribute traces it must also have the chosen
            ' next-down field.
            pFClayer = palayers.Create("TraceLayer", True)
            paFlds = pFClayer.Fields
            paFld = paFlds.Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
            paFlds.Add(paFld, paFld.TagName)

            If useNT = False Then
                paFld = paFlds.Create( _
                  pNextDownFieldName, ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustExist)
                paFlds.Add(paFld, paFld.TagName)
            End If

            palayers.Add(pFClayer, pFClayer.TagName)
            pAccumValues.Add(pFClayer.TagName, gpValue)

            ' The source layer must have the source field, and also the weight field when
            ' averaging by weight.
            pFClayer = palayers.Create("SourceLayer", True)
            paFlds = pFClayer.Fields
            paFld = paFlds.Create(pSourceFld, ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustExist)
            paFlds.Add(paFld, paFld.TagName)
            If (sumOper = ApConfigGP.ApSummarizeOperation.ApWeightedAverage) Then
                paFld = paFlds.Create(pWeightedAvg, ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustExist)
                paFlds.Add(paFld, paFld.TagName)
            End If

            palayers.Add(pFClayer, pFClayer.TagName)
            pAccumValues.Add(pFClayer.TagName, pSourcevalue)

            pFClayer = palayers.Create("TargetLayer", True)
            paFlds = pFClayer.Fields
            ' ApCreate with a Double type lets the target field be created if it is missing,
            ' unlike the must-exist fields above.
            paFld = paFlds.Create(pTargetField, ESRI.PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApCreate, esriFieldType.esriFieldTypeDouble)
            paFlds.Add(paFld, paFld.TagName)
            palayers.Add(pFClayer, pFClayer.TagName)
            pAccumValues.Add(pFClayer.TagName, pTargetLayervalue)

            Dim exmessage As String
            Dim paLayers2 As ApLayers
            ' Resolves the tagged definitions to actual layers, using the source spatial
            ' reference. Any text returned in exmessage is treated as failure.
            paLayers2 = ApConfigGP.GetApLayersByGPValueCollection(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, palayers, pAccumValues, exmessage, pSpatialRef, "", False)
            If exmessage <> "" Then
                message.AddError(2, exmessage)
                Exit Sub
            End If

            ' Looked up by the same tag names used when building the definitions.
            Dim pfClayer_Trace As ApLayer = paLayers2.GetApLayerByTagName("TraceLayer")
            Dim pFLayer__Trace As ESRI.ArcGIS.Carto.IFeatureLayer = CType(pfClayer_Trace.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pGeometricNetwork As IGeometricNetwork
            ' Network traces need the trace feature class to belong to a geometric network. An
            ' exception while reading GeometricNetwork is treated the same as having none.
            If useNT Then
                Dim pNC As INetworkClass = CType(pFLayer__Trace.FeatureClass, ESRI.ArcGIS.Geodatabase.INetworkClass)
                Try
                    pGeometricNetwork = pNC.GeometricNetwork
                Catch ex As Exception
                    pGeometricNetwork = Nothing
                End Try
                If (pGeometricNetwork Is Nothing) Then
                    message.AddError(2, "The specified trace layer does not not belong to a geometric network.")
                    Exit Sub
                End If
            End If
            Dim pfClayer_Source As ApLayer = paLayers2.GetApLayerByTagName("SourceLayer")
            Dim pFC_Source As IFeatureClass = CType(pfClayer_Source.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            Dim pfClayer_Target As ApLayer = paLayers2.GetApLayerByTagName("TargetLayer")
            Dim pFLayer_Target As ESRI.ArcGIS.Carto.IFeatureLayer = CType(pfClayer_Target.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            ' Defaults to 0, so skipped checks count as passing. If the trace and target are the
            ' same class and the source check fails, it stays -1 and the run stops.
            Dim relresult As Integer
            '-----------------
            If (pfClayer_Trace.FullDataPathFC <> pfClayer_Source.FullDataPathFC) Then
                exmessage = ""
                relresult = CheckRelatedLayer(pFLayer__Trace.FeatureClass, pFC_Source, exmessage)
                If (relresult = -1) Then
                    If (exmessage = "") Then
                        exmessage = "No relationship was found between " & pfClayer_Trace.Name & " and " & pfClayer_Source.Name & "."
                    End If
                    message.AddError(2, exmessage)
                End If
            End If

            ' Only ever sets relresult to -1, so it never clears a failure from the source check.
            ' Both errors are added before the run stops.
            If pfClayer_Trace.FullDataPathFC <> pfClayer_Target.FullDataPathFC Then
                exmessage = ""
                If (CheckRelatedLayer(pFLayer__Trace.FeatureClass, pFLayer_Target.FeatureClass, exmessage) = -1) Then
                    relresult = -1
                    If (exmessage = "") Then
                        exmessage = "No relationship was found between " & pfClayer_Trace.Name & " and " & pfClayer_Target.Name & "."
                    End If
                    message.AddError(2, exmessage)
                End If
            End If

            If (relresult = -1) Then
                Exit Sub
            End If

            ' pGeometricNetwork is Nothing for attribute traces, pNextDownFieldName is Nothing for
            ' network traces, and pWeightedAvg is Nothing unless averaging by weight. Any text
            ' returned in exmessage is reported as an error.
            ArcHydroOp.AccumulateAttributes(m_apProgMgr.pMap, m_apProgMgr, useNT, pFLayer__Trace, pGeometricNetwork, pNextDownFieldName, pFC_Source, pSourceFld, pFLayer_Target, pTargetField, pWeightedAvg, useSelected, sumOper, trackcancel, Nothing, exmessage)
            If (exmessage <> "") Then
                message.AddError(2, exmessage)
                Exit Sub
            End If
            '------------------------------------------
            'Update contents view
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ' The table of contents is only refreshed when a manager is attached to the map,
                ' so the new target values show.
                pContentsView = m_apProgMgr.pMxDoc.ContentsView(0)
                m_apProgMgr.pMxDoc.CurrentContentsView = pContentsView
                m_apProgMgr.pMxDoc.UpdateContents()
            End If
            'end-----------------------------------------
            Exit Sub
        Catch ex As Exception
            ' Exceptions become an error message with the full exception text instead of
            ' propagating to the framework.
            message.AddError(2, ex.ToString)
        Finally
            ' Finally also runs after each early Exit Sub in the Try, so the spatial reference COM
            ' object is released on every path.
            If Not (pSpatialRef Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            ' Resolves through the factory under the same name that Name returns.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory()
            Return CType(factoryName.GetFunctionName("AccumulateAttributes"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    'For licensing
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' Reports the tool as licensed unconditionally.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' No custom dialog class is supplied.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Messages share the parameter indexes. Errors with code 840 on the two optional fields are
    ''' cleared when the current choices make those fields unused.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMessage As IGPMessage
            ' For example, with "Sum" selected and the weight field empty, an 840 error on the
            ' weight field is replaced with an empty message.
            pMessage = Messages.GetMessage(m_weightedaverageFieldIndex)
            If pMessage.IsError AndAlso pMessage.ErrorCode = 840 Then
                Dim pParameter As IGPParameter
                pParameter = paramvalues.Element(Me.m_accumulationtypeIndex)
                Dim pResValue As IGPValue
                pResValue = m_gpUtilities.UnpackGPValue(pParameter)
                If (pResValue.IsEmpty OrElse pResValue.GetAsText <> "Weighted Average by Field") Then
                    Messages.ReplaceMessage(m_weightedaverageFieldIndex, "")
                End If
            End If

            ' An 840 error on the next-down field is cleared when the trace type is empty or
            ' "Network based".
            pMessage = Messages.GetMessage(m_tracelayernextdownfieldIndex)
            If pMessage.IsError AndAlso pMessage.ErrorCode = 840 Then
                Dim pParameter As IGPParameter
                pParameter = paramvalues.Element(Me.m_tracetypeIndex)
                Dim pResValue As IGPValue
                pResValue = m_gpUtilities.UnpackGPValue(pParameter)
                If (pResValue.IsEmpty OrElse pResValue.GetAsText = "Network based") Then
                    Messages.ReplaceMessage(m_tracelayernextdownfieldIndex, "")
                End If
            End If

        Catch ex As Exception
            ' On failure the error is only logged, and the messages stay as validation left them.
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the tool on the first call, then keeps the target schema and the derived output
    ''' in step with the chosen target field on every call.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try

            Dim pGPParameter As IGPParameter
            Dim pGPValue As IGPValue
            Dim pOP As IGPParameter
            ' This tool updates and validates it's output parameters.
            If m_iInitTool <> 0 Then
                ' The first update switches the tool from the generic placeholder parameters to
                ' ones built from the configuration. It then copies those configured defaults into
                ' the empty parameter values. Values that already have text are skipped, so
                ' nothing the user entered is overwritten.
                m_iInitTool = 0
                ' Rebuilt from the configuration now that the flag is 0.
                m_parameters = Me.ParameterInfo
                If (Not m_parameters Is Nothing) Then
                    ' Assumes paramvalues has the same count and order as the definitions.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim pGPParameter3 As IGPParameter3 = paramvalues.Element(i)
                        Dim pResValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter3)
                        If (pResValue.GetAsText <> "") Then
                            Continue For
                        End If
                        pGPParameter = m_parameters.Element(i)
                        pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
                        pResValue.SetAsText(pGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(pResValue, pGPParameter3)
                    Next
                End If
            End If
            ' From here on, m_parameters holds the live values, and later InternalValidate calls
            ' check against them.
            m_parameters = paramvalues
            Dim classlevelfieldvalue As String
            ' Schema work only happens when a target layer is set.
            pGPParameter = paramvalues.Element(m_targetlayerIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
            If (Not pGPValue.IsEmpty) Then
                pOP = paramvalues.Element(m_targetfieldIndex)
                Dim pResultValue As IGPValue = m_gpUtilities.UnpackGPValue(pOP)
                If Not pResultValue.IsEmpty Then
                    If pResultValue.GetAsText <> "" Then
                        classlevelfieldvalue = pResultValue.GetAsText
                    End If
                End If
                ' A clone of the target layer value gets the target field added when it is
                ' missing. The clone is then packed back into the target layer parameter. For
                ' example, a target field "AccumSum" not yet in the layer appears as a Double
                ' field before Execute creates it.
                Dim pNewDerivedLayer As IGPValue = CType(CType(pGPValue, IClone).Clone, IGPValue)
                Dim pTable As IDETable = m_gpUtilities.DecodeDETable(pNewDerivedLayer)
                If classlevelfieldvalue <> "" AndAlso Not pTable Is Nothing Then
                    ' FindField returning Nothing means the field is missing. An existing field is
                    ' left unchanged, whatever its type.
                    If m_gpUtilities.FindField(pNewDerivedLayer, classlevelfieldvalue) Is Nothing Then
                        Dim pFieldsEdit As IFieldsEdit = CType(pTable.Fields, IFieldsEdit)
                        Dim pFieldEdit As IFieldEdit = New Field
                        pFieldEdit.Name_2 = classlevelfieldvalue
                        pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                        pFieldsEdit.AddField(pFieldEdit)
                        pTable.Fields = pFieldsEdit
                    End If
                End If
                m_gpUtilities.PackGPValue(pNewDerivedLayer, pGPParameter)

                pGPParameter = paramvalues.Element(m_targetlayerIndex)
                pOP = paramvalues.Element(m_targetoutputIndex)
                ' Copies the updated target schema into the derived output parameter, so
                ' downstream tools see the added field.
                ApConfigGP.UpdateOutputDETableWithInput(pGPParameter, pOP)
            End If

        Catch ex As Exception
            ' Failures are only logged, and the parameters keep any changes made before the error.
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when both classes share a workspace path and a relationship class of pFCTrace has
    ''' pFCSource at either end, matched by alias name. Otherwise it returns -1. A workspace
    ''' mismatch sets exmessage, while an exception returns -1 with its text in exmessage.
    ''' </summary>
    Private Function CheckRelatedLayer(ByRef pFCTrace As IFeatureClass, ByRef pFCSource As IFeatureClass, ByRef exmessage As String) As Integer
        'check if two layers have a relationship class
        'return 
        '0:found
        '-1:not found
        Dim outvalue As Integer = -1
        Try
            Dim pDSTarget As IDataset = CType(pFCSource, IDataset)
            Dim pDSTrace As IDataset = CType(pFCTrace, IDataset)
            ' Workspaces are compared by their path name strings.
            If pDSTarget.Workspace.PathName <> pDSTrace.Workspace.PathName Then
                exmessage = pFCTrace.AliasName & " and " & pFCSource.AliasName & " must belong to the same workspace."
                Return outvalue
            End If
            Dim pEnumRelClass As IEnumRelationshipClass
            Dim pRelClass As IRelationshipClass


            ' esriRelRoleAny includes relationship classes where the trace class is either the
            ' origin or the destination, so both ends are checked below.
            pEnumRelClass = pFCTrace.RelationshipClasses(esriRelRole.esriRelRoleAny)
            pRelClass = pEnumRelClass.Next
            Do Until pRelClass Is Nothing
                ' The first relationship with the source alias at either end returns 0 at once.
                If pRelClass.OriginClass.AliasName = pFCSource.AliasName Then
                    outvalue = 0
                    Return outvalue
                ElseIf pRelClass.DestinationClass.AliasName = pFCSource.AliasName Then
                    outvalue = 0
                    Return outvalue
                End If
                pRelClass = pEnumRelClass.Next
            Loop
        Catch ex As Exception
            exmessage = ex.Message
        End Try
        Return outvalue
    End Function


End Class
