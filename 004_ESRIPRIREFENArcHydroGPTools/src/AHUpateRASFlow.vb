' Defines a geoprocessing tool that updates RAS flow data. It takes a RAS project file, a
' cross-section cutline polyline layer, an HMS file, an HMS run name and a flow type, and hands
' them with the resolved cutline layer to UpdateRASFlow. ParameterInfo builds six parameter
' definitions and records each one's position in the index fields, which Execute later uses to
' read the values. The first UpdateParameters call sets m_iInitTool to 0, so later ParameterInfo
' calls look up the layer in the map configuration instead of returning the cached placeholder
' list. Execute resolves the Arc Hydro program manager again and reports success through the
' derived boolean parameter.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Windows.Forms

''' <summary>
''' Implements IGPFunction2, so the geoprocessing framework drives the tool through ParameterInfo,
''' Validate, UpdateParameters, UpdateMessages and Execute.
''' </summary>
Public Class AHUpateRASFlow
    Implements IGPFunction2

    Dim m_geoProcessor As GeoProcessor = New GeoProcessor
    Dim m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Cached parameter definitions; Validate and UpdateParameters use it as the template that user
    ''' values are checked against or filled from.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_metaDataFile As String = "UpdateRASFlow_archydro.xml"
    ''' <summary>
    ''' Declared as Long but returned through the Integer HelpContext property.
    ''' </summary>
    Dim m_helpContextID As Long = 60060306
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the array, assigned by ParameterInfo. Execute reads
    ''' paramvalues through them, so they must match the order in which ParameterInfo adds the
    ''' parameters.
    ''' </summary>
    Dim m_rasFileIndex As Integer
    Dim m_hmsFileIndex As Integer
    Dim m_xsCutlinesIndex As Integer
    Dim m_runNameIndex As Integer
    Dim m_flowTypeIndex As Integer
    Dim m_outputCompleteIndex As Integer

    Private Sub write2Log(ByVal strLog As String)
        ApConfig.Write2Log(strLog)
    End Sub
    ''' <summary>
    ''' -9999 means the tool has not yet been initialized from the map configuration;
    ''' UpdateParameters sets it to 0 on its first call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Parameter list built while uninitialized, kept so repeated ParameterInfo calls before
    ''' initialization return the same objects.
    ''' </summary>
    Private m_parametersInit As IArray

#Region "IGPFunction2 Implementations"
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Name = "UpdateRASFlow"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Update RAS Flow"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            'function name
            FullName = factory.GetFunctionName("UpdateRASFlow")


        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Nothing means the framework uses its default rendering.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    'hidden interface
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing gives the standard tool dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim paramters As IArray
                ' Initialized mode: the program manager comes from the current map. When the map
                ' has none, a new one is loaded from ArcHydroTools.xml in the application path,
                ' and LoadXml supplies the config node name. When the map has one, the project
                ' name is taken from the map's element name.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Uninitialized mode reuses the cached list; the GoTo skips rebuilding the
                    ' parameters.
                    If Not m_parametersInit Is Nothing Then : paramters = m_parametersInit : GoTo getParamInfoOver : End If
                End If
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                '1 rasfile
                Dim param As IGPParameterEdit3 = New GPParameterClass
                Dim paramF As ESRI.ArcGIS.Geodatabase.IGPFileDomain = New GPFileDomainClass
                ' The file domain limits the RAS input to files with the prj extension.
                paramF.AddType("prj")
                param = ApConfigGP.GetGPParameterFile(paramF, "", "input_rasfile", _
                "Input RAS File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param)
                m_rasFileIndex = 0

                '2 xsCutLine
                Dim pApLayer As ApLayer
                Dim layerName As String
                ' Once initialized, the XSCutLines polyline feature layer is resolved through the
                ' project configuration.
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                    m_ahProjName, "XSCutLines", _
                                                    layerName, True, _
                                                    ApLayer.ApLayerType.eLayerFeature, _
                                                    esriGeometryType.esriGeometryPolyline, _
                                                    ApLayer.ApHas.eDontCare, ApLayer.ApHas.eDontCare, Nothing)
                Else
                    ' Before initialization, a placeholder layer that carries only the tag and
                    ' type is used, so no map lookup takes place.
                    pApLayer = New ApLayer
                    pApLayer.TagName = "XSCutLines"
                    pApLayer.LayerType = ApLayer.ApLayerType.eLayerPolyline
                End If

                ' m_iInitTool is passed so the helper can tell which of the two modes it is
                ' building for.
                param = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, _
                    "in_xscutline_features", _
                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, _
                    m_iInitTool)
                paramArr.Add(param)
                m_xsCutlinesIndex = 1
                '3 hmsfile
                Dim paramHms As ESRI.ArcGIS.Geodatabase.IGPFileDomain = New GPFileDomainClass
                paramHms.AddType("hms")
                param = ApConfigGP.GetGPParameterFile(paramHms, "", "input_hmsFile", _
                "Input HMS File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param)
                m_hmsFileIndex = 2

                '4run name
                param = ApConfigGP.GetGPParameterString("Run 1", "hms_run_name", _
                "HMS Run Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param)
                m_runNameIndex = 3

                '5flowtype
                param = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(New String() {"Steady"}), _
                                    "Steady", "flow_type", _
                                    "Flow Type", _
                                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                                    esriGPParameterType.esriGPParameterTypeOptional)
                paramArr.Add(param)
                m_flowTypeIndex = 4

                '6 outputComplete
                Dim param2 As IGPParameterEdit3 = New GPParameterClass
                ' Derived output, defaulting to False; Execute writes the result into it.
                param2 = ApConfigGP.GetGPParameterBoolean(Nothing, False, _
                                        "out_complete", "Output Complete", _
                        esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)

                paramArr.Add(param2)
                m_outputCompleteIndex = 5

                ' Only the uninitialized list is cached; in initialized mode the list is rebuilt
                ' on each call, so the layer lookup follows the current map.
                If m_iInitTool <> 0 Then m_parametersInit = paramArr
                paramters = paramArr
getParamInfoOver:
                ' If an exception occurs before this line, the property returns Nothing after
                ' logging it.
                ParameterInfo = paramters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally

                ' A forced collection and finalizer wait run after every call, including the
                ' cached early return and the failure path.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' Builds the definitions lazily the first time Validate runs.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' Defaults are filled in before InternalValidate, so the copied values are validated
            ' along with the user's values.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, Messages) '<- internal messaging


            Return Messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any failure becomes a single error message with code 2 instead of an exception
            ' reaching the framework.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            ' Runs only once: the flag is flipped before ParameterInfo is called, so m_parameters
            ' is replaced with the map-aware definitions.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo

                If m_parameters Is Nothing Then
                    Exit Sub
                End If
                Dim i As Integer

                ' Copies default text into leading empty values and stops at the first value that
                ' is not empty. If every value is empty, the RAS file gets "", the run name gets
                ' "Run 1" and the flow type gets "Steady". If the RAS file is already set, nothing
                ' is copied. The loop expects paramvalues to hold at least as many entries as
                ' m_parameters.
                For i = 0 To (m_parameters.Count - 1)
                    Dim pGPParam As IGPParameter3 = paramvalues.Element(i)
                    Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                    If pGPValue.GetAsText() <> "" Then
                        Exit For
                    End If

                    Dim pGPParamTest As IGPParameter = m_parameters.Element(i)
                    Dim pGPValueTest As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamTest)

                    pGPValue.SetAsText(pGPValueTest.GetAsText())
                    m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                Next
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, _
     ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Nothing is added to Messages; the result of IsError is not used, and a failed cast
            ' is only logged.
            DirectCast(Messages, IGPMessage).IsError() '<- internal
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
     ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Try
            'get the data
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The debug level is read once and passed through to UpdateRASFlow.
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue

            pGPParam = paramvalues.Element(m_rasFileIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim sInFileName As String = pGPValue.GetAsText

            pGPParam = paramvalues.Element(m_xsCutlinesIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim pXSCutLinesValue As IGPValue = pGPValue

            pGPParam = paramvalues.Element(m_hmsFileIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim hmsFileName As String = pGPValue.GetAsText

            pGPParam = paramvalues.Element(m_runNameIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim runName As String = pGPValue.GetAsText

            pGPParam = paramvalues.Element(m_flowTypeIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim isSteady As Boolean
            ' Example: an empty value or any text other than exactly "Steady" gives False;
            ' "Steady" gives True.
            If pGPValue.IsEmpty Then
                isSteady = False
            Else
                If pGPValue.GetAsText = "Steady" Then
                    isSteady = True
                Else
                    isSteady = False
                End If
            End If
            ' Maps each layer tag to the GP value the user chose; the resolver matches layers to
            ' values through this key.
            Dim OutDict As New Hashtable

            Dim pApLayers As New ApLayers
            ' Describes the required cutline layer and its four fields, all marked AlwaysExist, so
            ' the resolver checks that the chosen layer has them.
            Dim pApLayerO As ApLayer = pApLayers.Create("XSCutLines", True)
            With pApLayerO.Fields
                Dim pApField As ApField
                pApField = .Create("STATION", ApField.ApFieldMustExist.AlwaysExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("RIVERCODE", ApField.ApFieldMustExist.AlwaysExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("REACHCODE", ApField.ApFieldMustExist.AlwaysExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("NODENAME", ApField.ApFieldMustExist.AlwaysExist)
                .Add(pApField, pApField.TagName)

            End With
            pApLayers.Add(pApLayerO, pApLayerO.TagName)

            ' The key must equal the layer's TagName, "XSCutLines", or the resolver cannot match
            ' the value to the layer.
            OutDict.Add(pApLayerO.TagName, pXSCutLinesValue)

            Dim outApLayers As ApLayers
            Dim sError As String = ""
            outApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, _
                         OutDict, sError, Nothing, "", False)
            ' A resolution error stops the run before UpdateRASFlow, and the output flag is left
            ' unset.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If
            ' sError is passed in so UpdateRASFlow can report failure; its return text is treated
            ' as an informational message.
            Dim sBack As String = UpdateRASFlow(outApLayers, sInFileName, hmsFileName, runName, debugLevel, _
                            trackcancel, message, sError, isSteady)
            ' Returned text is added only when it is not empty and a message object exists.
            If sBack <> "" AndAlso message IsNot Nothing Then
                message.AddMessage(sBack)
            End If
            Dim ft As IGPParameter
            ft = paramvalues.Element(m_outputCompleteIndex)

            ' The derived output records success as the text "True" and failure as "False", the
            ' failure also adding an error.
            If sError <> "" Then
                ft.Value.SetAsText("False")
                message.AddError(2, sError)
            Else
                ft.Value.SetAsText("True")
            End If
        Catch ex As Exception
            ' Unexpected exceptions are logged and reported with the full exception text; the
            ' output flag is not set in this case.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)

        End Try

    End Sub

#End Region


End Class
