' Geoprocessing tool wrapper that takes a required "SinkPoly" feature input and a required
' "HYDRAULIC_ELEMENT_POINT" feature input, declares a derived output feature parameter, and passes
' both inputs to ArcHydroOp.IdentifySinksUsingHEP. ParameterInfo builds the three parameters and
' records their array positions in the index fields, and UpdateParameters and Execute read
' paramvalues through those indices. Validate calls ParameterInfo lazily, then lets
' UpdateParameters replace m_parameters with the live values. Execute resolves a program manager
' from the map or from the ArcHydroTools.xml config, turns the inputs into ApLayers keyed by tag
' name, and reports any failure as a severity-2 error.
#Region "Imports"
Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

#End Region

Public Class AHSinkIdentificationByHEP
    Implements IGPFunction2

    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created only inside ParameterInfo, yet Validate and Execute call it directly, so
    ''' ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then overwritten by UpdateParameters
    ''' with the live parameter values. Execute validates against whatever it holds at that point.
    ''' </summary>
    Private m_parameters As IArray

#Region "IGPFunction2 Implementations...user should add any tool specific implementations here"
    ' ====================================================================================================
    Private m_metaDataFile As String = "SinkIdentificationbyHEP_archydro.xml"
    ''' <summary>
    ''' Declared as Long but returned through the Integer HelpContext property, so it is narrowed on
    ''' return.
    ''' </summary>
    Private m_helpContextID As Long = 60080105

    ''' <summary>
    ''' Full path to ArcHydroTools.xml, set only when no program manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when the program manager comes from the map. On the config-file path it keeps its
    ''' earlier value, which is Nothing on first use.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it has ever been assigned, so the first lookup sees
    ''' Nothing. It is filled by LoadXml only on the fallback path.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Position of each parameter in the array built by ParameterInfo (sink poly 0, HEP 1, output
    ''' 2). These must stay in step with the order of the parameters.Add calls.
    ''' </summary>
    Private m_sinkPolyIndex As Integer
    Private m_hepIndex As Integer

    Private m_outputSinkPolyIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SinkIdentificationByHEP"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Sink Identification by HEP"
        End Get
    End Property


    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The lookup key must equal the string returned by Name, or the factory will not
            ' resolve this tool.
            Return pFactory.GetFunctionName("SinkIdentificationByHEP")

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'use this code if you do not have a custom dialog for your tool
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                'IGPUtilities2 for creating parameters and domains and validating arguments
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Reuse the program manager attached to the current map if there is one. Otherwise
                ' build a new one from the XML file in the application folder.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")          'Get prog mgr from map
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    ' The file name is appended to AppPath with no separator inserted.
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New ArrayClass
                Dim parameter As IGPParameterEdit3

                Dim parameter_deriveFeature As IGPParameterEdit3
                Dim pLayer As ApLayer
                Dim nodeName As String

                'in_sinkPoly_features
                parameter = New GPParameterClass
                parameter_deriveFeature = New GPParameterClass

                ' Resolve the configured layer for tag "SinkPoly" so the input parameter can be
                ' built from its settings.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", nodeName, True,
                                                ApLayer.ApLayerType.AS_PASSED_IN, esriGeometryType.esriGeometryPoint,
                                                ApLayer.ApHas.UNKNOWN, ApLayer.ApHas.UNKNOWN, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_sinkPoly_features",
                                                esriGPParameterDirection.esriGPParameterDirectionInput,
                                                esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(parameter)
                ' Index 0 because this is the first parameter added.
                m_sinkPolyIndex = 0

                'in_hep_features
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HYDRAULIC_ELEMENT_POINT", nodeName, True,
                                            ApLayer.ApLayerType.AS_PASSED_IN, esriGeometryType.esriGeometryPoint,
                                            ApLayer.ApHas.UNKNOWN, ApLayer.ApHas.UNKNOWN, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_hep_features",
                                                esriGPParameterDirection.esriGPParameterDirectionInput,
                                                esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(parameter)
                ' Index 1 because this is the second parameter added.
                m_hepIndex = 1


                'derived output sinkPoly feature
                parameter_deriveFeature = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_sinkPoly_features", "Output SinkPoly Features")
                parameters.Add(parameter_deriveFeature)
                m_outputSinkPolyIndex = 2

                Return parameters
            Catch ex As Exception
                ' After a failure the getter falls through without a Return, so it yields Nothing,
                ' and Validate would store Nothing in m_parameters.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after every call, successful or not, forcing a collection and finalizer
                ' pass so COM wrappers created above are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Lazily build the parameter definitions on the first validation.
            If (m_parameters Is Nothing) Then _
                m_parameters = ParameterInfo
            ' The parameters are updated before InternalValidate, so validation sees the derived
            ' output already refreshed from the current input.
            If updateValues Then _
            UpdateParameters(paramvalues, envMgr)
            ' After UpdateParameters, m_parameters is the same array as paramvalues, so the values
            ' are checked against themselves.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msgs)
            Return msgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' On an exception the framework still receives a message set, holding one error with
            ' code 2 and the exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            'clear all values
            Dim pApLayersNew As ApLayers = New ApLayers
            ' Template layer describing SinkPoly with an optional ISSINK field. It is used only to
            ' match fields here and is never added to an ApLayers collection.
            Dim pApLayer As ApLayer = pApLayersNew.Create("SinkPoly", True)

            Dim pFlds As ApFields = pApLayer.Fields
            Dim pFld As ApField = pFlds.Create("ISSINK", ApField.ApFieldMustExist.OPTIONAL_FIELD)
            pFlds.Add(pFld, pFld.TagName)

            Dim parameter As IGPParameter
            Dim parameter_deriveFeature As IGPParameter
            Dim pLayer As ApLayer

            'upate out_sinkPoly_features
            parameter = CType(paramvalues.Element(m_sinkPolyIndex), IGPParameter)
            ' Only act once the sink poly input has a value. An empty input leaves the derived
            ' output parameter untouched.
            If Not m_gpUtilities.UnpackGPValue(parameter).IsEmpty Then
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True,
                                               ApLayer.ApLayerType.AS_PASSED_IN, esriGeometryType.esriGeometryPoint,
                                               ApLayer.ApHas.UNKNOWN, ApLayer.ApHas.UNKNOWN, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(parameter, pApLayer, pLayer)
                parameter_deriveFeature = CType(paramvalues.Element(m_outputSinkPolyIndex), IGPParameter)
                ' Propagate the input parameter's information to the derived output at
                ' m_outputSinkPolyIndex.
                ApConfigGP.UpdateOutputDETableWithInput(parameter, parameter_deriveFeature)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim severity As Integer = msgs.MaxSeverity

            ' Resolved again here with the same fallback as ParameterInfo, so m_configNodeName and
            ' m_ahProjName reflect the state at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")          'Get prog mgr from map
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel()

            Dim pGPParamSinkPoly As IGPParameter = paramvalues.Element(m_sinkPolyIndex)
            Dim pGPValueSinkPoly As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamSinkPoly)

            Dim pGPParamHEP As IGPParameter = paramvalues.Element(m_hepIndex)
            Dim pGPValueHEP As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamHEP)

            ' Maps each ApLayer tag name to the GP value supplied for it. Keys must match the tag
            ' names used in pApLayers, and Hashtable.Add throws if a tag repeats.
            Dim pGPValuesProj As Hashtable = New Hashtable

            'create input apLayers
            Dim pApLayers As ApLayers = New ApLayers

            Dim pApLayer As ApLayer
            Dim pFields As ApFields
            Dim pField As ApField

            'create sinkPoly apLayer
            pApLayer = pApLayers.Create("SinkPoly", True)
            pFields = pApLayer.Fields
            ' ISSINK is declared optional, so an input that lacks the field is still accepted at
            ' this stage.
            pField = pFields.Create("ISSINK", ApField.ApFieldMustExist.OPTIONAL_FIELD)
            pFields.Add(pField, pField.TagName)
            ' The layer is stored under its tag name, the same key used for its value in
            ' pGPValuesProj just below.
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pGPValuesProj.Add(pApLayer.TagName, pGPValueSinkPoly)

            'create HEP apLayer
            pApLayer = pApLayers.Create("HYDRAULIC_ELEMENT_POINT", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pGPValuesProj.Add(pApLayer.TagName, pGPValueHEP)

            Dim pApLayersHashIn As ApLayers
            Dim errorMsg As String = ""
            ' errorMsg is reported back through the call. A non-empty string means the layers
            ' could not be resolved.
            pApLayersHashIn = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pGPValuesProj, errorMsg, Nothing, "", False)          'IO server is always set to false

            If errorMsg <> "" Then
                ' Stop before running the operation when the inputs could not be resolved.
                message.AddError(2, errorMsg)
                Exit Sub
            End If

            ' The operation receives the resolved layers, the cancel tracker and the message sink.
            ' It signals failure through errorMsg rather than by throwing.
            ArcHydroOp.IdentifySinksUsingHEP(pApLayersHashIn, ApConfigBasic.ProgDebugLevel(), trackcancel, message, errorMsg)
            If errorMsg <> "" Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack trace, is both logged and added to the
            ' tool messages.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

#End Region

End Class
