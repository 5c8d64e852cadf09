' Runs a Streamstats NHD network trace as an ArcGIS geoprocessing tool, starting from batch point
' features, and writes an HTML trace report plus a derived trace string. ParameterInfo builds the
' seven tool parameters and records each one's position in an index field. Validate builds that
' schema lazily and passes checking to the GP utilities. Execute reloads the Arc Hydro
' configuration, resolves the batch point layer and gathers the settings into a hashtable that
' ExtractParams.doStreamstatsNHDTrace fills with per-node results, which are then turned into
' report pages and the output string. Execute relies on m_gpUtilities and m_parameters, which are
' only set through ParameterInfo and Validate or UpdateParameters, so validation must run before
' execution.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.WshpTools

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.GISXDE

Public Class AHStreamstatsDoNHDTrace
    Implements IGPFunction2
    ''' <summary>
    ''' Fixed identifiers for the class, its interface and its events; keep them unchanged so
    ''' existing COM registrations still match this class.
    ''' </summary>
    Public Const ClassId As String = "b191f4c2-c01e-4f63-972c-d5d486b21de8"
    Public Const InterfaceId As String = "7b5b39e3-45b6-4c0f-92f2-bacdccbffc94"
    Public Const EventsId As String = "96cd5dcb-6b01-4bf7-9616-fabc59dab802"

    ''' <summary>
    ''' Name of the metadata xml file to use for this geoprocessing tool.
    ''' </summary>
    Private m_metaDataFile As String = "StreamstatsDoNHDTrace_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext, which narrows this Long to Integer, so the value must stay
    ''' within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60060509
    ''' <summary>
    ''' Created on first use inside ParameterInfo; Validate, Execute and UpdateParameters all call
    ''' through it without creating it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray

    ''' <summary>
    ''' Holds either the project manager found in the current map or a new one loaded from
    ''' ArcHydroTools.xml; ParameterInfo and Execute both refresh it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Filled from LoadXml when a new manager is created, and used as the fallback configuration
    ''' node in Execute.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    'Define index
    Private m_globalwatershedIndex As Integer = -1
    ''' <summary>
    ''' Position of each parameter in the array that ParameterInfo builds; Execute reads paramvalues
    ''' by these positions, so they must follow the order of the Add calls.
    ''' </summary>
    Private m_globalwatershedpointIndex As Integer
    Private m_outputIndex As Integer = -1
    Private m_outFlowXMLfileIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_targetlocationIndex As Integer
    Private m_outhtmfileIndex As Integer
    Private m_flowstypesIndex As Integer
    Private m_tracedirIndex As Integer

    ''' <summary>
    ''' The session ID index is never assigned, while the other three below are set to 1, 3 and 6 in
    ''' ParameterInfo.
    ''' </summary>
    Private m_sessionIDIndex As Integer
    Private m_reportLayersIndex As Integer
    Private m_networknameIndex As Integer
    Private m_outTraceStringIndex As Integer
    ''' <summary>
    ''' Execute declares its own local s, so the trace string written to the output parameter never
    ''' passes through this field.
    ''' </summary>
    Private s As String


#Region "IGPFunction2 Interface Implementations"

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Name = "StreamstatsDoNHDTrace"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            DisplayName = "Streamstats Do NHD Trace"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' Looks up the function name in the toolbox factory by this tool's Name, so the two
            ' must stay in step.
            FullName = (New AHGPFunctionFactory).GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property


    ''' <summary>
    ''' Reports the tool as always licensed; the Spatial Analyst license is checked at the start of
    ''' Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            ' Any exception is logged and the property then returns Nothing, which leaves Validate
            ' with no schema to check against.
            Try
                'Get Geoprocessing utilities
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                'Load functions from config file
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                'look for apProgMgr instance in current HydroTools Project
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    'Load config file
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With an existing manager, the project name is read from the map element so
                    ' that later layer lookups search that project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Description of geoprocessing tool parameters
                Dim parameters As IArray = New Array

                'Define parameters
                Dim batchpointlayer As IGPParameterEdit3 = New GPParameter
                Dim outhtmfilelayer As IGPParameterEdit3 = New GPParameter
                Dim strDomain As IGPDomain

                Dim pApLayer As ApLayer
                Dim sParamName As String

                'batchpoint layer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            "BatchPoint", sParamName, True, ApLayer.ApLayerType.ApAnyLayer, _
                                             esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing)

                batchpointlayer = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_batchpoint_features", _
                      esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameters.Add(batchpointlayer)
                ' Index 0: the required batch point feature input.
                m_globalwatershedpointIndex = 0


                'define network name
                batchpointlayer = ApConfigGP.GetGPParameterString("HYDRO_NET", "in_networkname", "Geometric Network Name", _
                     esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                parameters.Add(batchpointlayer)
                m_networknameIndex = 1 'add one int for every new parameter

                'get trace type coded value domain
                Dim domainValues, neList As System.Array
                ' Fills domainValues with the names of the TraceType enum; these names become the
                ' coded value domain, and the first name is the default.
                ApConfigBasic.EnumsGet(GetType(ApConfigGP.TraceType), domainValues, neList)

                Dim strtypen As String
                Dim strtypelist As New List(Of String)
                For Each strtypen In domainValues
                    strtypelist.Add(strtypen)
                Next
                ' Copies the names into a list first, because the domain helper and the default
                ' value need a String array and an indexed first element.
                strDomain = ApConfigGP.ReturnStringCodeValueDomain(strtypelist.ToArray)

                batchpointlayer = ApConfigGP.GetGPParameterStringDomain(strDomain, strtypelist(0), _
                      "trace_direction", "Trace Direction", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                parameters.Add(batchpointlayer)
                m_tracedirIndex = 2 'add one int for every new parameter

                'layers to report
                batchpointlayer = ApConfigGP.GetGPParameterString("ref0108", "report_layers", "Layers to Report", _
                   esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                parameters.Add(batchpointlayer)
                ' The report layers parameter is a required free-text string with a default value,
                ' not a layer picker.
                m_reportLayersIndex = 3 'add one int for every new parameter

                'Output Trace Report htm file 
                Dim pGxFileDomain As IGPFileDomain = New GPFileDomain
                pGxFileDomain.AddType("xml")
                Dim pGxhtmFileDomain As IGPFileDomain = New GPFileDomain
                pGxhtmFileDomain.AddType("htm")


                outhtmfilelayer = ApConfigGP.GetGPParameterFile(pGxhtmFileDomain, "", "out_tracehtm", "Output Trace Report htm File", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                        esriGPParameterType.esriGPParameterTypeRequired)

                parameters.Add(outhtmfilelayer)
                m_outhtmfileIndex = 4 'add one int for every new parameter


                'Input XML config file 
                batchpointlayer = ApConfigGP.GetGPParameterFile(pGxFileDomain, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, _
                     esriGPParameterType.esriGPParameterTypeOptional)

                parameters.Add(batchpointlayer)
                m_xmlconfigfileIndex = 5 'add one int for every new parameter


                'Define Trace Result String
                batchpointlayer = ApConfigGP.GetGPParameterString("", "out_TraceString", "Trace String", _
                esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)

                parameters.Add(batchpointlayer)
                m_outTraceStringIndex = 6 'add one int for every new parameter


                Return parameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces collection and finalization after the schema is built, so the COM objects
                ' created above are released before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            'Initialize the Parameter Info Schema if it has not already been done so
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            'update parameters
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            'Internally validate
            Dim validateMsgs As IGPMessages = _
                m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'update messages
            UpdateMessages(paramvalues, envMgr, validateMsgs)

            Return validateMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                   ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim sourceSpatialRef As ISpatialReference
        Try
            Dim mstr As String
            Dim s As String = ""

            ' An empty mstr means the license is available; any text is the reason it is not, and
            ' the tool stops before touching parameters.
            RasterHelper.CheckSpatialAnalystLicense(mstr)
            If mstr <> "" Then
                message.AddError(2, mstr)
                Return
            End If

            ' Validates without updating values, so the result only reports what is wrong with the
            ' values as they were supplied.
            Dim returnMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hasError As Boolean = False
            If returnMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then hasError = True

            'Load functions from config file
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'look for apProgMgr instance in current HydroTools Project
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                'Load config file
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Get batch point layer from Parameter and check if it is set correctly
            Dim pGPparam As IGPParameter
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue
            Dim sParamName As String
            ' When the first validation message is an error, the batch point parameter is refilled
            ' from the configured BatchPoint layer and hasError is set so validation runs again
            ' below.
            If returnMessages.GetMessage(0).IsError Then
                pGPparam = paramvalues.Element(m_globalwatershedpointIndex)
                m_gpUtilities.UnpackGPValue(pGPparam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                            "BatchPoint", sParamName, True, ApLayer.ApLayerType.ApAnyLayer, _
                             esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(sParamName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPparam)
                hasError = True
            End If

            If hasError = True Then returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'read parameters
            hasError = False
            ' Checks the revalidated result: if the first message is still an error, the batch
            ' point input cannot be used and the tool stops.
            If returnMessages.GetMessage(0).IsError Then
                message.AddError(2, "in_batchpoint_features not defined properly.")
                hasError = True
            End If
            If hasError = True Then
                Return
            End If

            'get reference coordinate system
            pGPparam = paramvalues.Element(m_globalwatershedpointIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPparam)
            Dim sourcefds As IDEGeoDataset = CType(pGPValue, IDEGeoDataset)
            ' The batch point dataset's spatial reference is passed to the layer lookup below and
            ' released in Finally.
            sourceSpatialRef = sourcefds.SpatialReference

            'get netname
            pGPparam = paramvalues.Element(m_networknameIndex)
            Dim netname As String = m_gpUtilities.UnpackGPValue(pGPparam).GetAsText

            pGPparam = paramvalues.Element(m_reportLayersIndex)
            Dim reportlayer As String = m_gpUtilities.UnpackGPValue(pGPparam).GetAsText

            'get output trace report htm file name
            pGPparam = paramvalues.Element(m_outhtmfileIndex)
            Dim outhtmfile As String = m_gpUtilities.UnpackGPValue(pGPparam).GetAsText

            'get config xml file name
            Dim configxmlfile As String
            pGPparam = paramvalues.Element(m_xmlconfigfileIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPparam)
            ' The configuration file is optional: a non-empty path reinitialises the global
            ' configuration and switches the active node to the one named in that file.
            If Not pGPValue.IsEmpty Then
                If Not pGPValue.GetAsText = "" Then
                    configxmlfile = pGPValue.GetAsText
                    ApConfig.initConfig(configxmlfile)
                    Dim newconfignodename = ApConfigWork.GetConfigNodeName(configxmlfile)
                    ApConfig.ConfigNodeName() = newconfignodename
                End If
            End If

            ' With no configuration file and no node already set, the node loaded from
            ' ArcHydroTools.xml is used.
            If ApConfig.ConfigNodeName() = "" Then ApConfig.ConfigNodeName() = m_configNodeName
            
            'get direction
            Dim strTraceDir As String
            pGPparam = paramvalues.Element(m_tracedirIndex)
            strTraceDir = m_gpUtilities.UnpackGPValue(pGPparam).GetAsText
            
            ' Shared input and output of the trace: text keys carry settings in, and after the
            ' trace, numeric keys hold one hashtable of results per node.
            Dim htNodesCollection As New Hashtable

            ApConfigBasic.HashtableAddValue(htNodesCollection, "NetworkName", netname)

            'Get selLayerInfo
            Dim getDataInfo As New Hashtable
            Dim appLayers As New ApLayers

            ' Template layer for the lookup: HYDROID and DRAINID are listed as not needed, so a
            ' batch point layer without them is still accepted.
            pApLayer = appLayers.Create("BatchPoint", True)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldIsNotNeeded)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.ApFieldIsNotNeeded)
                .Add(pApField, pApField.TagName)
            End With

            appLayers.Add(pApLayer, pApLayer.TagName)


            ' Pairs the template's tag with the unpacked batch point value, so the lookup resolves
            ' that exact input to a configured layer.
            getDataInfo.Add(pApLayer.TagName, m_gpUtilities.UnpackGPValue(paramvalues.Element(m_globalwatershedpointIndex)))
            Dim selLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ApConfig.ConfigNodeName(), m_ahProjName, appLayers, getDataInfo, mstr, sourceSpatialRef)

            ' A non-empty mstr from the lookup means the layer could not be resolved, and the tool
            ' stops with that text as the error.
            If mstr <> "" Then
                message.AddError(2, mstr)
                Return
            End If


            ' XMLCONFIG is added only when a configuration file was given in this run.
            If configxmlfile <> "" Then
                ApConfigBasic.HashtableAddValue(htNodesCollection, "XMLCONFIG", configxmlfile, False)
            End If

            Dim HtLatLongTypes As New Hashtable
            Dim latlongtypes() As String
            Dim latlongtypesstr As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(), "WshParams", "GeographicDatumList", "", "")
            If latlongtypesstr <> "" Then
                ' The GeographicDatumList setting is semicolon separated, and the loop adds the
                ' entries in reverse: "A;B;C" is added as C, then B, then A, each with an empty
                ' value.
                latlongtypes = latlongtypesstr.Split(";")
                If latlongtypes.Length > 0 Then
                    For m = 0 To latlongtypes.Length - 1
                        ApConfigBasic.HashtableAddValue(HtLatLongTypes, latlongtypes(latlongtypes.Length - 1 - m), "", False) 'add available latlongtypes
                    Next
                End If
            End If

            ApConfigBasic.HashtableAddValue(htNodesCollection, "LATLONGTYPE", HtLatLongTypes)

            ' The geographic transformation area is taken from the GlobalPointDelineation section
            ' and handed to the trace unchanged.
            Dim geoTransformationDelineationArea As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(), "GlobalPointDelineation", "GeoTransformationArea")
            ApConfigBasic.HashtableAddValue(htNodesCollection, "GeoTransformationArea", geoTransformationDelineationArea)

            ' Turns the chosen direction name back into its TraceType number, which is what the
            ' trace call expects.
            Dim tracetype As Integer = ApConfigBasic.EnumGetValue(GetType(ApConfigGP.TraceType), strTraceDir)
            'begin
            ExtractParams.doStreamstatsNHDTrace(selLayers, ApConfig.ConfigNodeName(), htNodesCollection, tracetype, reportlayer, 0, trackcancel, message, mstr)

            Dim NodeID
            If Not htNodesCollection Is Nothing Then
                ' Only numeric keys whose value is a hashtable are node results; the text keys
                ' added above are skipped.
                For Each NodeID In htNodesCollection.Keys
                    If TypeOf (ApConfigBasic.HashtableGetValue(htNodesCollection, NodeID)) Is Hashtable AndAlso IsNumeric(NodeID) Then
                        Dim ht As Hashtable = ApConfigBasic.HashtableGetValue(htNodesCollection, NodeID)
                        If Not ht Is Nothing Then
                            ' Return messages from every node are joined with no separator between
                            ' them.
                            If mstr = "" Then
                                mstr = ApConfigBasic.HashtableGetString(ht, "RETURNMSG")
                            Else
                                mstr = mstr & ApConfigBasic.HashtableGetString(ht, "RETURNMSG")
                            End If

                            'add html file to the ht for future log
                            ApConfigBasic.HashtableAddValue(ht, "OUTPUTFLOWHTMFILE", outhtmfile)
                            ApConfigBasic.HashtableAddValue(ht, "TRACEDIR", strTraceDir, False)

                            MakeHTMLTraceResultPageforStreamstats(ht)
                            ' Each pass replaces s, so the output holds the string of the last
                            ' node in the hashtable's key order, or an empty string when no node
                            ' matched.
                            s = MakeTraceResultStringforStreamstats(ht)
                        End If
                    End If
                Next
            End If

            pGPparam = paramvalues.Element(m_outTraceStringIndex)
            pGPparam.Value.SetAsText(s)

            ' The top-level RETURNMSG, if any, is added after all the per-node messages.
            If Not htNodesCollection Is Nothing Then
                If mstr = "" Then
                    mstr = ApConfigBasic.HashtableGetString(htNodesCollection, "RETURNMSG")
                Else
                    mstr = mstr & ApConfigBasic.HashtableGetString(htNodesCollection, "RETURNMSG")
                End If
            End If

            ' Any gathered message counts as failure, even after the report pages and output
            ' string have already been written.
            If mstr <> "" Then
                message.AddError(2, mstr)
                Return
            End If

        Catch ex As Exception

            ' Reports the full exception text, stack included, as the tool error.
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Runs on every exit path, including the early returns, so the spatial reference COM
            ' object is released exactly once.
            If Not sourceSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(sourceSpatialRef)
                sourceSpatialRef = Nothing
            End If
        End Try

        Return

    End Sub


    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, _
                  ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError = True Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Keeps the current values as the schema, so the next internal validation checks
            ' against what the user entered.
            m_parameters = paramvalues
            Dim globalwatershedparam As IGPParameter
            Dim globalwatershedvalue As IGPValue


            Dim apLayers As New ApLayers

            'define globalwatershedlayers
            Dim gwshedLayer As ApLayer = apLayers.Create("GlobalWatershed", True)
            With gwshedLayer.Fields
                Dim pApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldCanCreate)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.ApFieldIsNotNeeded)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.ApFieldIsNotNeeded)
                .Add(pApField, pApField.TagName)
                pApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.ApFieldIsNotNeeded)
                .Add(pApField, pApField.TagName)
            End With
            apLayers.Add(gwshedLayer, gwshedLayer.TagName)

            'globalwatershed
            If m_globalwatershedIndex < 0 OrElse m_outputIndex < 0 Then Return
            globalwatershedparam = paramvalues.Element(m_globalwatershedIndex)
            globalwatershedvalue = m_gpUtilities.UnpackGPValue(globalwatershedparam)
            ' Output fields and properties are only derived once a watershed input is actually
            ' set.
            If globalwatershedvalue.IsEmpty = False Then
                Dim outputGPParam As IGPParameter = paramvalues.Element(m_outputIndex)
                gwshedLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
                ' Matches the template against the configured map layer so the output parameter
                ' receives the fields the map layer has.
                Dim mapLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                    gwshedLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(outputGPParam, gwshedLayer, mapLayer)
                ApConfigGP.UpdateOutputDETableWithInput(globalwatershedparam, outputGPParam) 'update outputlist
                ' Unpacks the input again after the output table was updated from it, so the
                ' output properties are taken from its current state.
                globalwatershedvalue = m_gpUtilities.UnpackGPValue(globalwatershedparam)
                Dim outputGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outputGPParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, globalwatershedvalue, outputGPValue)
                m_gpUtilities.PackGPValue(outputGPValue, outputGPParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub


#End Region

End Class
