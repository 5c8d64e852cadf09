' Defines an ArcGIS geoprocessing tool that recomputes streamgage flows for a global watershed
' from an upstream and/or downstream station identifier and writes an htm flow report.
' ParameterInfo builds the nine-parameter schema and records each parameter's array position in
' the index fields. Validate and UpdateParameters run while the dialog is edited and keep the
' derived output feature class in step with the watershed input. Execute revalidates, resolves the
' two input layers against the Arc Hydro configuration, and collects settings into a hashtable for
' ExtractParams.doReComputeGageFlows. It then turns each per-gage result table into an HTML page
' and reports any returned messages as errors.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geoprocessing function object; the host calls ParameterInfo before the other members, and
''' ParameterInfo must run first because it creates m_gpUtilities and loads the configuration state
''' that Validate, UpdateParameters and Execute reuse.
''' </summary>
Public Class AHStreamstatsRecomputeGageFlows
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Public Const ClassId As String = "9d361206-1bb1-41c4-b3db-33c7de4d5876"
    Public Const InterfaceId As String = "fe0d91c0-cdf0-44b8-ba3b-87ee0b707445"
    Public Const EventsId As String = "9b757990-7e77-417a-984b-c1f3e6d4559b"

    Private m_metaDataFile As String = "StreamstatsRecomputeStreamgageFlows_archydro.xml" 'Your meta data file name 
    Private m_helpContextID As Long = 60060514

    ''' <summary>
    ''' Created lazily in ParameterInfo and used by every later unpack, pack and InternalValidate
    ''' call, so it is Nothing until ParameterInfo has run.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the schema from ParameterInfo on the first Validate, but UpdateParameters overwrites
    ''' it with the live parameter values, so Execute's InternalValidate may run against whichever
    ''' array was stored last.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and, when no map manager is found, replaced by the node name that
    ''' LoadXml returns from the default ArcHydroTools.xml.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the default configuration file loaded when no program manager is found in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager comes from the map; in the LoadXml branch it keeps its
    ''' previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass

    'input parameters
    Private m_globalwatershedIndex As Integer
    ''' <summary>
    ''' These index fields are assigned in ParameterInfo in the same order as the parameters are
    ''' added to the array, so they must change together with that order.
    ''' </summary>
    Private m_upstreamstationidIndex As Integer
    Private m_downstreamstationidIndex As Integer
    Private m_globalwatershedpointIndex As Integer

    'output
    Private m_outputIndex As Integer
    Private m_outFlowXMLfileIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_targetlocationIndex As Integer
    Private m_outhtmfileIndex As Integer
    Private m_flowstypesIndex As Integer
    Private m_useRegulatedStationsIndex As Integer
    Private m_sessionIDIndex As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Must match the name passed to the function factory in FullName, or the factory lookup will
    ''' not find this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamstatsRecomputeStreamgageFlows"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Recompute Streamgage Flows"
        End Get
    End Property

    ''' <summary>
    ''' Looks this tool up in the project's function factory by its Name string to obtain the host's
    ''' name object.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim aoGPFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory()
            Return aoGPFunctionFactory.GetFunctionName("StreamstatsRecomputeStreamgageFlows")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter rendering to the geoprocessing framework.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' Always reports licensed; the Spatial Analyst licence is checked at the start of Execute,
    ''' which fails with an error message instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'This is for the modelbuilder version, this returns null for custome dialog
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter array in a fixed order: 0 watershed polygons, 1 watershed points, 2
    ''' upstream id, 3 downstream id, 4 output htm, 5 xml config, 6 regulated flag, 7 session id, 8
    ''' derived output. On an exception the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try

                'initialize the gputilities object
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                'get the progmgr and defaul setting, or get the progmgr for the activemapwork name
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Falls back to the default ArcHydroTools.xml under the application path when the
                ' active map holds no program manager.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Derives the project element name from the active map; GetApLayer below uses
                    ' it to find the configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'for each input and output parametare, apply the correct datatype
                Dim array As IArray = New ArrayClass()
                Dim paraminput As IGPParameterEdit3, paramoutput As IGPParameterEdit3
                Dim aplayer As ApLayer, dataname As String
                'make input parameters as required.
                paraminput = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                paramoutput = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' Uses the layer configured under the GlobalWatershed tag as the default for the
                ' required input; dataname is filled by reference.
                aplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", dataname, True)
                paraminput = ApConfigGP.GetGPParameterFromApLayer("", aplayer, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                array.Add(paraminput)
                m_globalwatershedIndex = 0

                aplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", dataname, True)
                paraminput = ApConfigGP.GetGPParameterFromApLayer("", aplayer, "in_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                array.Add(paraminput)
                m_globalwatershedpointIndex = 1

                ' Both station ids are optional in the schema; Execute enforces that at least one
                ' is given.
                paraminput = ApConfigGP.GetGPParameterString("", "upstreamstationid", "Upstream Streamgage Identifier", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                array.Add(paraminput)
                m_upstreamstationidIndex = 2

                paraminput = ApConfigGP.GetGPParameterString("", "downstreamstationid", "Downstream Streamgage Identifier", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                array.Add(paraminput)
                m_downstreamstationidIndex = 3

                ' Restricts the configuration file picker to .xml; the separate domain below
                ' restricts the report output to .htm.
                Dim filedomain As IGPFileDomain = New GPFileDomainClass
                filedomain.AddType("xml")

                Dim filehtmDomain As IGPFileDomain = New GPFileDomainClass
                filehtmDomain.AddType("htm")

                paramoutput = ApConfigGP.GetGPParameterFile(filehtmDomain, "", "out_flowhtm", "Output Flows Report  htm File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                array.Add(paramoutput)
                m_outhtmfileIndex = 4

                paraminput = ApConfigGP.GetGPParameterFile(filedomain, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                array.Add(paraminput)
                m_xmlconfigfileIndex = 5

                'regulated stations yes or no
                paraminput = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("USEREGULATED_YES", "USEREGULATED_NO"), False, "useregulated", "Use Regulated Stations", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The regulated-stations flag is a boolean with USEREGULATED_YES/NO keywords and
                ' defaults to False.
                array.Add(paraminput)
                m_useRegulatedStationsIndex = 6

                ' An empty session id is replaced in Execute with a time-based one.
                paraminput = ApConfigGP.GetGPParameterString("", "in_sessionID", "Session ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                array.Add(paraminput)
                m_sessionIDIndex = 7

                'make a derived output with output field from the above
                Dim derivedoutputfeatureclass As IGPParameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_globalwatershed_features", _
                    "Output Global Watershed FeatureClass")
                ' Derived output at index 8; UpdateParameters copies the watershed input's fields
                ' and properties onto it.
                array.Add(derivedoutputfeatureclass)
                m_outputIndex = 8

                Return array

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers so COM wrappers created while
                ' building the parameters are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs in three steps: optional UpdateParameters, framework InternalValidate against the
    ''' stored schema, then UpdateMessages. Any exception is logged and returned as a single error
    ''' message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Lazily loads the schema, which also creates m_gpUtilities used on the next lines.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            'First call UpdateParameters
            If updateValues = True Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            'Second call the default implementation of InternalValidate to ensure that all of the parameters are internally consistent 
            'according to the geoprocessing parameter property definitions
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Third call a custom Update function to update messages
            ' do the custom check and add additional message 
            Me.UpdateMessages(paramvalues, envMgr, messages)

            'Return the messages
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A new message set is returned so the caller still gets an error even when
            ' InternalValidate itself failed.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Stops with an error on a missing licence, on inputs that stay invalid after defaults are
    ''' applied, or on layer resolution failure, and with only a warning when both station ids are
    ''' empty. Otherwise it builds the settings table, runs the recompute, and makes one HTML page
    ''' per gage result.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim sr As ISpatialReference = Nothing
        Try

            'make sure a valid license is available.
            Dim cMsg As String
            ' The helper reports a missing licence by filling cMsg; an empty string means the
            ' licence is available.
            ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(cMsg)
            If cMsg <> "" Then
                message.AddError(2, cMsg)
                Exit Sub
            End If

            'first check to see if the parameters are valid, and there are no missing parameters.
            Dim messages As IGPMessages
            Dim bMsg As Boolean = False
            'updatebale values False
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' An error here marks that the messages must be recomputed after any defaults are
            ' filled in below.
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bMsg = True
            End If
            '# Workspace check
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Reloads the program manager because configuration state may have changed since
            ' ParameterInfo ran.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim curparam As IGPParameter, curval As IGPValue, dataname As String, aplayer As ApLayer

            ' When the first message is an error, the watershed parameter is replaced with the
            ' configured GlobalWatershed layer before revalidating.
            If messages.GetMessage(0).IsError Then
                curparam = paramvalues.Element(m_globalwatershedIndex)
                curval = m_gpUtilities.UnpackGPValue(curparam)
                aplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", dataname, True)
                curval = ApConfigGP.GPValueFromApLayer(dataname, aplayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(curval, curparam)
                bMsg = True

            End If

            ' Same default substitution for the point input, using the GlobalWatershedPoint layer.
            If messages.GetMessage(1).IsError Then
                curparam = paramvalues.Element(m_globalwatershedpointIndex)
                curval = m_gpUtilities.UnpackGPValue(curparam)
                aplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", dataname, True)
                curval = ApConfigGP.GPValueFromApLayer(dataname, aplayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(curval, curparam)
                bMsg = True
            End If

            ' Revalidates only when a default was substituted or the first pass failed; bMsg is
            ' then reused to track the final failure state.
            If bMsg Then messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            bMsg = False
            If (messages.GetMessage(0).IsError) Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                bMsg = True
            End If

            'delineateion point
            If (messages.GetMessage(1).IsError) Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                bMsg = True
            End If

            'if failed validation, exit.
            If bMsg = True Then Exit Sub

            'setup the inputs

            'global watershed
            Dim globalwatershedParam As IGPParameter = paramvalues.Element(m_globalwatershedIndex)
            Dim globalwatershedValue As IGPValue = m_gpUtilities.UnpackGPValue(globalwatershedParam)
            ' The watershed dataset's spatial reference is passed to layer resolution later and
            ' released as a COM object in Finally.
            sr = DirectCast(globalwatershedValue, IDEGeoDataset).SpatialReference
            'global watershed point
            Dim globalwatershedpointParam As IGPParameter = paramvalues.Element(m_globalwatershedpointIndex)
            Dim globalwatershedpointValue As IGPValue = m_gpUtilities.UnpackGPValue(globalwatershedpointParam)

            Dim upstreamstationidParam As IGPParameter = paramvalues.Element(m_upstreamstationidIndex)
            Dim upstreamstationidValue As IGPValue = m_gpUtilities.UnpackGPValue(upstreamstationidParam)

            Dim downstreamstationidParam As IGPParameter = paramvalues.Element(m_downstreamstationidIndex)
            Dim downstreamstationidValue As IGPValue = m_gpUtilities.UnpackGPValue(downstreamstationidParam)

            Dim upstreamid As String
            Dim downstreamid As String
            ' A value counts as given only when it is non-empty and its text is not blank;
            ' otherwise the id remains Nothing, which compares equal to "".
            If upstreamstationidValue.IsEmpty = False AndAlso upstreamstationidValue.GetAsText <> "" Then upstreamid = upstreamstationidValue.GetAsText

            If downstreamstationidValue.IsEmpty = False AndAlso downstreamstationidValue.GetAsText <> "" Then downstreamid = downstreamstationidValue.GetAsText

            ' With neither id, for example both boxes blank, the tool exits after a warning rather
            ' than an error.
            If upstreamid = "" And downstreamid = "" Then
                If Not message Is Nothing Then
                    message.AddWarning("At least one of the uptream or downstream station id must be specified.")
                End If
                Exit Sub
            End If

            Dim outputflowhtmFileParam As IGPParameter = paramvalues.Element(m_outhtmfileIndex)
            Dim outputflowhtmFileValue As IGPValue = m_gpUtilities.UnpackGPValue(outputflowhtmFileParam)
            ' This path is later written into every per-gage result table as OUTPUTFLOWHTMFILE.
            Dim outputFlowhtmFileStr As String = outputflowhtmFileValue.GetAsText

            'xml configuration file
            Dim xmlconfigfileParam As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim xmlconfigfileValue As IGPValue = m_gpUtilities.UnpackGPValue(xmlconfigfileParam)
            Dim xmlconfigfile As String
            ' An input configuration file reinitialises the shared configuration and sets its node
            ' name from that file.
            If xmlconfigfileValue.IsEmpty = False AndAlso xmlconfigfileValue.GetAsText <> "" Then
                xmlconfigfile = xmlconfigfileValue.GetAsText

                ' initConfig and ConfigNodeName are shared ApConfig state, so later lookups in
                ' this run read from the supplied file.
                ESRI.PRIREFEN.ApHydro.ApConfig.initConfig(xmlconfigfile)
                'the default node name is Ap
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = ApConfigWork.GetConfigNodeName(xmlconfigfile)
            End If

            'if the config file is defined already, and is different from the input one,
            'need to reload the config file.
            If ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = "" Then ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = m_configNodeName

            Dim useregulatedParam As IGPParameter = paramvalues.Element(m_useRegulatedStationsIndex)
            Dim useregulatedValue As IGPValue = m_gpUtilities.UnpackGPValue(useregulatedParam)
            'True, False
            Dim useregulatedstations As Boolean = False
            ' The flag is set only when the unpacked value's text equals "true"; a missing, empty
            ' or other value leaves it False.
            If Not useregulatedValue Is Nothing AndAlso Not useregulatedValue.IsEmpty AndAlso useregulatedValue.GetAsText = "true" Then
                useregulatedstations = True
            End If

            ' pStreamstatsConfig carries the settings into doReComputeGageFlows and holds its
            ' results when the call returns.
            Dim pStreamstatsConfig As New Hashtable
            Dim inputLayerValues As New Hashtable

            '# Define Schema for Input data sets
            Dim aplayers As New ApLayers
            Dim apfield As ApField
            ' Expected schema for the watershed polygons: HYDROID is required, while DRAINID,
            ' GLOBALWSHD and RELATEDOIDS are optional.
            aplayer = aplayers.Create("GlobalWatershed", True)
            With aplayer.Fields
                apfield = .Create("HYDROID", ApField.ApFieldMustExist.IsRequired)
                .Add(apfield, apfield.TagName)
                apfield = .Create("DRAINID", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
                apfield = .Create("GLOBALWSHD", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
                apfield = .Create("RELATEDOIDS", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            ' inputLayerValues maps each layer tag to the user's GP value so layer resolution can
            ' pair schema with data.
            inputLayerValues.Add(aplayer.TagName, globalwatershedValue)
            aplayer = aplayers.Create("GlobalWatershedPoint", True)
            With aplayer.Fields
                apfield = .Create("HYDROID", ApField.ApFieldMustExist.IsRequired)
                .Add(apfield, apfield.TagName)
                apfield = .Create("DRAINID", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            inputLayerValues.Add(aplayer.TagName, globalwatershedpointValue)

            ' Resolves both input layers against the configuration using the watershed spatial
            ' reference; a non-empty cMsg stops execution with an error.
            Dim aplayersOut As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, m_ahProjName, aplayers, inputLayerValues, cMsg, sr, "", False)
            If cMsg <> "" Then
                message.AddError(2, cMsg)
                Exit Sub
            End If

            'add the input xml file to the session.
            If xmlconfigfile <> "" Then
                ' The configuration file path is stored only when one was supplied.
                ApConfigBasic.HashtableAddValue(pStreamstatsConfig, "XMLCONFIG", xmlconfigfile, False)
            End If

            Dim FuncParam As IGPParameter, sSessionID As String
            'Session ID for temporary data storage.
            FuncParam = paramvalues.Element(m_sessionIDIndex)
            ' The session id names temporary data storage.
            sSessionID = Trim(m_gpUtilities.UnpackGPValue(FuncParam).GetAsText)
            ' A blank id becomes "AH" followed by a fourteen-digit yyyyMMddHHmmss timestamp.
            If (sSessionID = "") Then
                sSessionID = "AH" & Now.ToString("yyyyMMddHHmmss")
            ElseIf IsNumeric(Left(sSessionID, 1)) Then
                sSessionID = "Tmp_" & sSessionID
            End If

            'saving session info
            ApConfigBasic.HashtableAddValue(pStreamstatsConfig, "SessionTimeStamp", sSessionID, False)
            Dim FuncHT As New Hashtable
            Dim aGeodatums As String() = Nothing
            ' The datum list is one semicolon-separated string read from the WshParams function
            ' parameters.
            Dim geoDatumList As String = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "WshParams", "GeographicDatumList", "", "")
            If geoDatumList <> "" Then
                aGeodatums = geoDatumList.Split(";"c)
                If aGeodatums.Length > 0 Then
                    ' Datums are added in reverse order; for "A;B;C" the keys are added as C, B,
                    ' then A, each with an empty value.
                    For i As Integer = 0 To aGeodatums.Length - 1
                        ApConfigBasic.HashtableAddValue(FuncHT, aGeodatums(aGeodatums.Length - 1 - i), "", False)
                    Next
                End If
            End If
            ' The datum table is stored under LATLONGTYPE; an empty list still stores an empty
            ' table.
            ApConfigBasic.HashtableAddValue(pStreamstatsConfig, "LATLONGTYPE", FuncHT, True)
            ' The geographic transformation setting is read from the GlobalPointDelineation
            ' parameters and passed through unchanged.
            Dim geotransformation As String = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea", "", "")
            ApConfigBasic.HashtableAddValue(pStreamstatsConfig, "GeoTransformationArea", geotransformation, True)

            'call the workflow execute function
            Dim iFuncName As Integer
            ' Performs the recompute; results are written back into pStreamstatsConfig, and cMsg
            ' may already hold a message when it returns.
            ESRI.PRIREFEN.WshpTools.ExtractParams.doReComputeGageFlows(aplayersOut, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, pStreamstatsConfig, upstreamid, _
                                                            downstreamid, useregulatedstations, iFuncName, trackcancel, message, cMsg, Nothing, Nothing)


            If pStreamstatsConfig IsNot Nothing Then
                For Each otherKey In pStreamstatsConfig.Keys
                    ' Only entries whose key is numeric and whose value is a Hashtable are treated
                    ' as per-gage results.
                    If TypeOf ApConfigBasic.HashtableGetValue(pStreamstatsConfig, otherKey, Nothing, True) Is Hashtable AndAlso IsNumeric(otherKey) Then
                        ' Each gage's RETURNMSG is appended to cMsg with no separator, so "A" and
                        ' "B" give "AB".
                        Dim inputgageht As Hashtable = ApConfigBasic.HashtableGetValue(pStreamstatsConfig, otherKey, Nothing, True)
                        If inputgageht IsNot Nothing Then
                            If cMsg = "" Then
                                cMsg = ApConfigBasic.HashtableGetString(inputgageht, "RETURNMSG", "")
                            Else
                                cMsg &= ApConfigBasic.HashtableGetString(inputgageht, "RETURNMSG", "")
                            End If
                            ' Stores the requested report path in the gage table before the HTML
                            ' page is made from that table.
                            ApConfigBasic.HashtableAddValue(inputgageht, "OUTPUTFLOWHTMFILE", outputFlowhtmFileStr, True)
                            ESRI.PRIREFEN.ApHydro.ArcHydroOp.MakeHTMLResultPageForStreamstatsGageFlows(inputgageht)
                        End If
                    End If
                Next

            End If

            ' The top-level RETURNMSG is appended after all per-gage messages.
            If pStreamstatsConfig IsNot Nothing Then
                If cMsg = "" Then
                    cMsg = ApConfigBasic.HashtableGetString(pStreamstatsConfig, "RETURNMSG", "")
                Else
                    cMsg &= ApConfigBasic.HashtableGetString(pStreamstatsConfig, "RETURNMSG", "")
                End If
            End If

            ' Any collected text is reported as one error, even when it came from per-gage
            ' results.
            If cMsg <> "" Then
                message.AddError(2, cMsg)
            End If
        Catch ex As Exception
            ' Unexpected exceptions are reported to the caller as errors with the full exception
            ' text.
            message.AddError(2, ex.ToString)
        Finally
            ' Releases the COM reference to the spatial reference taken from the watershed
            ' dataset, whether or not execution succeeded.
            If Not sr Is Nothing Then
                Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Returns early when messages already contain an error and adds no checks of its own
    ''' otherwise; exceptions are only logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                Return

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the derived output at index 8 from the watershed input whenever that input is set,
    ''' and stores the current values in m_parameters.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Overwrites the schema array stored by Validate with the live values, which Execute
            ' later passes to InternalValidate.
            m_parameters = paramvalues
            Dim hydroIDParam As IGPParameter, hydroIDValue As IGPValue

            '# Define Schema for Input data sets
            '# String constants for DEM dataset schema
            Dim aplayers As New ApLayers
            Dim apfield As ApField
            Dim aplayer As ApLayer = aplayers.Create("GlobalWatershed", True)
            With aplayer.Fields
                apfield = .Create("HYDROID", ApField.ApFieldMustExist.IsRequired)
                .Add(apfield, apfield.TagName)
                apfield = .Create("DRAINID", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
                apfield = .Create("GLOBALWSHD", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
                apfield = .Create("RELATEDOIDS", ApField.ApFieldMustExist.IsOptional)
                .Add(apfield, apfield.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            ' The watershed input is read at its recorded index; when it is empty the output
            ' parameter is left unchanged.
            hydroIDParam = paramvalues.Element(m_globalwatershedIndex)
            hydroIDValue = m_gpUtilities.UnpackGPValue(hydroIDParam)
            If Not hydroIDValue.IsEmpty() Then
                Dim outputParam As IGPParameter = paramvalues.Element(m_outputIndex)
                aplayer = aplayers.GetApLayerByTagName("GlobalWatershed")
                Dim cMsg As String = ""
                ' The configured layer for the same tag acts as the field template for the output.
                Dim templateaplayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, aplayer.TagName, cMsg)
                ' Copies the field schema onto the output parameter and then mirrors the input's
                ' table description onto it.
                ApConfigGP.UpdateGPParameterWithFields(outputParam, aplayer, templateaplayer)
                ApConfigGP.UpdateOutputDETableWithInput(hydroIDParam, outputParam)
                Dim curval As IGPValue = m_gpUtilities.UnpackGPValue(hydroIDParam)
                Dim envvar As IGPValue = m_gpUtilities.UnpackGPValue(outputParam)

                ' Applies environment settings to the output value, which must be packed back into
                ' the parameter for the change to take effect.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, curval, envvar)
                m_gpUtilities.PackGPValue(envvar, outputParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages

    End Function

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName() As IName
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
        Get
        End Get
    End Property

End Class
