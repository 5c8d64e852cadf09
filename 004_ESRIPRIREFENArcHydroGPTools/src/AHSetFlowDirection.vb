' Exposes a geoprocessing tool that sets flow direction on one or more polyline edge feature
' classes by implementing IGPFunction2, so the framework can describe, validate and run it.
' ParameterInfo builds three parameters: a multivalue of edge feature layers, a flow direction
' method from a fixed string list, and a derived boolean output. It records their positions in
' index fields that UpdateParameters and Execute read back, and it also creates the shared
' m_gpUtilities instance those methods rely on. Execute splits the edge value into layer names,
' resolves and checks each one, passes the accepted layers to ArcHydroOp.SetFlowDirection, and
' writes True or False to the output. Exceptions are logged rather than rethrown.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing

Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Reflection

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile


Public Class AHSetFlowDirection
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate, UpdateParameters and Execute call methods on it,
    ''' so ParameterInfo must have run first; Validate and Execute make sure of that through the
    ''' m_parameters check.
    ''' </summary>
    Private m_gpUtilities As Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo when empty, then replaced by the caller's value array each time
    ''' UpdateParameters runs. Validate passes it to InternalValidate as the parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "SetFlowDirection_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, where it is narrowed from Long to the Integer the interface
    ''' declares.
    ''' </summary>
    Private m_helpContextID As Long = 60090003

    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing. After a fresh load it holds the node name returned by LoadXml, which the
    ''' next GetProgMgrInMap lookup receives.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' These index fields give each parameter's position in the array built by ParameterInfo. They
    ''' must match the order of the Add calls there, because other methods fetch values by position.
    ''' </summary>
    Private m_EdgeIndex As Integer
    Private m_outputIndex As Integer

    Private m_flowDirTypeIndex As Integer
    Private m_flowDirFieldIndex As Integer

    Public Sub New()
        MyBase.New()
        m_geoProcessor = New Geoprocessing.GeoProcessor()
    End Sub

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SetFlowDirection"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Set Flow Direction"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks the function name up in the factory using the same string that Name returns,
            ' so the two strings must stay identical.
            Return CType(factory.GetFunctionName("SetFlowDirection"), IName)
        End Get
    End Property

    Public Function GetRenderer(pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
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
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New Geoprocessing.GPUtilitiesClass
                End If

                ' Reuses a program manager already attached to the map if one is found. Otherwise
                ' it loads a new one from the configuration file in the application path and keeps
                ' the node name. When a manager is found, the project name is read from the map
                ' element instead.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create array of parameters
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'Edge Layer (multifeaturelayer)
                Dim par_edge As IGPParameterEdit3 = New Geoprocessing.GPParameterClass
                Dim par_out As IGPParameterEdit3 = New Geoprocessing.GPParameterClass
                ' Each member of the multivalue is a feature layer, and the domain limits members
                ' to polyline geometry. The type and the initial value share that member type, so
                ' the parameter starts as an empty list.
                Dim edgeFCDT As IGPDataType = New GPFeatureLayerType
                Dim edgeMVT As IGPMultiValueType = New Geodatabase.GPMultiValueTypeClass()
                edgeMVT.MemberDataType = edgeFCDT
                Dim edgeMV As IGPMultiValue = New Geodatabase.GPMultiValueClass()
                edgeMV.MemberDataType = edgeFCDT
                Dim edgeFCDomain As IGPFeatureClassDomain = New Geodatabase.GPFeatureClassDomainClass()
                edgeFCDomain.AddType(esriGeometryType.esriGeometryPolyline)

                With par_edge
                    .Name = "input_edge_features"
                    .DisplayName = "Input Edge Feature Classes"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DataType = CType(edgeMVT, IGPDataType)
                    .Value = CType(edgeMV, IGPValue)
                    .Domain = CType(edgeFCDomain, IGPDomain)
                End With
                m_EdgeIndex = 0
                [paramArray].Add(par_edge)

                'Flow Direction Methods
                par_edge = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(New String() {"UNINITIALIZED", _
                                                                                                          "WITH_DIGITIZED", _
                                                                                                          "AGAINST_DIGITIZED", _
                                                                                                          "INDETERMINATE", _
                                                                                                          "FLOWDIR_ATTRIBUTE"}), _
                                                                   "WITH_DIGITIZED", _
                                                                   "flowdirection_type", _
                                                                   "Select Flow Direction", _
                                                                   esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(par_edge)
                m_flowDirTypeIndex = 1

                'output indicator
                par_out = ApConfigGP.GetGPParameterBoolean(Nothing, _
                                                           False, _
                                                           "out_complete", _
                                                           "Output Complete", _
                                                           esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                           esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(par_out)
                m_outputIndex = 2

                Return [paramArray]

            Catch ex As System.Exception
                ' No Return runs on this path, so the getter yields Nothing after the error is
                ' logged.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally
                ' Finally runs on both paths, so a full collection and a wait for finalizers
                ' happen every time the parameters are described.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
        End Get
    End Property

    Public Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim invalidMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' When updateValues is set, UpdateParameters runs before InternalValidate, so dependent
        ' output values are already in place when the base checks run.
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            'Return the internal base level validation results (messages)
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' The last argument is True, and the returned message set is the one UpdateMessages
            ' receives next.
            invalidMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Perform more complex, custom validation for the full scope of each parameter
            UpdateMessages(paramvalues, envMgr, invalidMessages)

            Return invalidMessages
        Catch ex As System.Exception
            ' On failure the exception is logged, and a new message set holding a single error
            ' with the exception message replaces the normal result.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            'Parameter Dependency logic
            ' get edge name
            Dim ahLayers As ApFramework.ApLayers = New ApFramework.ApLayers
            ' Builds a layer description tagged "Edge" with a FLOWDIR field. ReturnIfNotExist is
            ' used here, unlike the MustExist check that Execute applies in attribute mode.
            Dim ahLayer As ApFramework.ApLayer = ahLayers.Create("Edge", True)

            ' set layer Fields
            Dim ahFields As ApFramework.ApFields = ahLayer.Fields
            Dim ahField As ApFramework.ApField

            ahField = ahFields.[Create]("FLOWDIR", ApFramework.ApField.ApFieldMustExist.ReturnIfNotExist)
            ahFields.Add(ahField, ahField.TagName)


            ' update AH layer object with the fields
            ahLayers.Add(ahLayer, ahLayer.TagName)

            'This section sets the flow direction type output based on the input type
            Dim inFCParam As IGPParameter = paramvalues.Element(m_EdgeIndex)
            ' Stops when no edge layer has been chosen yet, leaving the output parameter
            ' untouched. Otherwise UpdateOutputDETableWithInput ties the derived output to the
            ' edge input.
            If m_gpUtilities.UnpackGPValue(inFCParam).IsEmpty Then
                Exit Sub
            End If
            Dim inputParam As IGPParameter = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(inFCParam, inputParam)

        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try

    End Sub

    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As Geoprocessing.IGPEnvironmentManager, Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Dim bRet As Boolean
        Try
            ' Only the error state is read. The messages are returned to the framework exactly as
            ' InternalValidate left them.
            bRet = Messages.IsError

        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try

    End Sub

    Public Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As Geoprocessing.IGPEnvironmentManager, message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim errmsg As String
        Dim pAHTargetFeatureLayer As IFeatureLayer
        Dim pAHTargetFeatureClass As IFeatureClass
        Dim pGPParam As IGPParameter
        Dim pGPValue As IGPValue

        Try

            ' Repeats the manager lookup from ParameterInfo so that the manager and configuration
            ' node are current for this run.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debugLvl As String = ApConfigBasic.ProgDebugLevel

            ' ParameterInfo sets m_gpUtilities and the index fields that are read below.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            Dim strAHEdgeLayers() As String
            Dim j As Integer

            'GP layers Unpacks to actual names of layers in TOC 
            'parse single layer (if a multilayer, there are more than one names separated by ";")
            pGPParam = paramvalues.Element(m_EdgeIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            If TypeOf pGPValue Is IGPMultiValue Then
                ' The multivalue text lists layer names separated by semicolons. For example,
                ' "Rivers;Canals" splits into two entries, giving j = 2.
                errmsg = pGPValue.GetAsText
                If errmsg <> "" Then
                    strAHEdgeLayers = errmsg.Split(";")
                    j = strAHEdgeLayers.Length
                End If
            End If

            ' get flow direction method
            pGPParam = paramvalues.Element(m_flowDirTypeIndex)
            Dim pGPValueInput As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim FlowDirField As String = "FlowDir"

            ' get selected flow direction field layers
            '
            Dim SchStruct As New Hashtable
            Dim ahLayers As New ApFramework.ApLayers
            Dim ahLayer As ApFramework.ApLayer
            Dim strLayerName As String

            ' Each name gets its own layer object. With one name the tag is "Edge"; with three the
            ' tags are "Edge0", "Edge1" and "Edge2", which keeps the keys distinct in ahLayers.
            For k = 0 To strAHEdgeLayers.Length - 1
                strLayerName = "Edge"
                If strAHEdgeLayers.Length > 1 Then
                    strLayerName = strLayerName & k
                End If

                ' add new layer objects to ahLayers ( array for each FlowDir Layer)
                ahLayer = ahLayers.Create(strLayerName, _
                                           True, _
                                           ApFramework.ApLayer.ApLayerType.NetworkAndMandatoryLayerType, _
                                           ApFramework.ApLayer.ApLayerCreation.ReturnIfExist, _
                                           Nothing, _
                                           esriGeometryType.esriGeometryLine)

                '
                ' set selected layer fields and add to ahLayer object
                ' fields names and types are fixed
                Dim ahFields As ApFramework.ApFields = ahLayer.Fields
                Dim ahField As ApFramework.ApField

                ' Only the attribute method reads existing values, so only then is FLOWDIR
                ' registered as a field that must exist.
                If pGPValueInput.GetAsText = "FLOWDIR_ATTRIBUTE" Then
                    ahField = ahFields.Create("FLOWDIR", ApFramework.ApField.ApFieldMustExist.MustExist)
                    ahFields.Add(ahField, ahField.TagName)
                End If

                ' Wraps the name in a feature-layer GP value so that DecodeLayer can find a
                ' matching layer. If decoding throws or yields nothing, the code falls back to
                ' opening a feature class from the same text and wrapping it in a new
                ' FeatureLayer.
                pGPValue = m_gpUtilities.CreateParameterValue(strAHEdgeLayers(k), New GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionInput)

                'Decode Feature Layer from gpvalue, if null get feature class from string (table name)
                Try
                    pAHTargetFeatureLayer = CType(m_gpUtilities.DecodeLayer(pGPValue), IFeatureLayer)
                    If Not pAHTargetFeatureLayer Is Nothing Then
                        pAHTargetFeatureClass = pAHTargetFeatureLayer.FeatureClass
                    End If
                Catch ex As Exception
                    pAHTargetFeatureLayer = Nothing
                End Try

                If pAHTargetFeatureLayer Is Nothing Then
                    pAHTargetFeatureClass = m_gpUtilities.OpenFeatureClassFromString(pGPValue.GetAsText)
                    If Not pAHTargetFeatureClass Is Nothing Then
                        pAHTargetFeatureLayer = New FeatureLayer
                        pAHTargetFeatureLayer.FeatureClass = pAHTargetFeatureClass
                    End If

                End If

                ' The checks run in this order, and the first one that fails adds an error and
                ' drops that layer. The loop then carries on with the next name, so several errors
                ' can be reported and the operation still runs on whichever layers passed.
                If pAHTargetFeatureLayer Is Nothing Then
                    message.AddError(2, "Feature layer not found for edge feature class " + strAHEdgeLayers(k) + ".")

                ElseIf pAHTargetFeatureClass Is Nothing Then
                    message.AddError(2, strAHEdgeLayers(k) + " is not a valid feature class.")

                ElseIf pAHTargetFeatureClass.FeatureType <> esriFeatureType.esriFTSimpleEdge And _
                        pAHTargetFeatureClass.FeatureType <> esriFeatureType.esriFTComplexEdge Then
                    message.AddError(2, strAHEdgeLayers(k) + " is not a simple or complex edge feature class.")

                ElseIf pGPValueInput.GetAsText = "FLOWDIR_ATTRIBUTE" AndAlso _
                    pAHTargetFeatureClass.Fields.FindField("FLOWDIR") < 0 Then
                    message.AddError(2, "FlowDir field not found in edge feature class " + strAHEdgeLayers(k) + ".")

                Else ' Required layer and field exists
                    ' An accepted layer receives the resolved feature layer and the class alias as
                    ' its name before it is stored under its tag.
                    ahLayer.pLayer = pAHTargetFeatureLayer
                    ahLayer.Name = pAHTargetFeatureClass.AliasName
                    ahLayers.Add(ahLayer, ahLayer.TagName)

                End If

            Next

            Dim errMsg1 As String = Nothing
            ' The operation reports failure through errMsg1. That variable starts as Nothing, and
            ' VB compares Nothing as equal to "", so a call that never sets it counts as success
            ' below.
            ArcHydroOp.SetFlowDirection(ahLayers, pGPValueInput.GetAsText, FlowDirField, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg1)

            pGPParam = paramvalues.Element(m_outputIndex)
            If errMsg1 <> "" Then
                ' The output is set to "False" and the error is reported before returning early.
                pGPParam.Value.SetAsText("False")
                message.AddError(2, errMsg1)
                Exit Sub
            Else
                pGPParam.Value.SetAsText("True")
                ' The active view is refreshed only if a manager is found attached to the map at
                ' this point.
                If (Not ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") Is Nothing) Then
                    m_apProgMgr.pMxDoc.ActiveView.Refresh()
                End If
            End If

        Catch ex As System.Exception
            ' The full exception text is both logged and added as an error. The output parameter
            ' keeps whatever value it held before the failure.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try

    End Sub
#End Region

End Class
