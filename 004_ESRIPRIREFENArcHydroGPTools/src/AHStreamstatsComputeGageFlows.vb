Imports System.IO

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Geometry
Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster

''' <summary>
''' The geoprocessing framework drives this class through IGPFunction2, calling ParameterInfo,
''' Validate and Execute on the same instance, and the fields below carry parameter positions and
''' configuration between those calls.
''' </summary>
Public Class AHStreamstatsComputeGageFlows
    Implements IGPFunction2
    Public Const ClassId As String = "a763b65a-f406-4b03-b5a0-96fcd655eb28"
    Public Const InterfaceId As String = "8f9d3daa-ef05-4e08-91cd-5269444044b5"
    Public Const EventsId As String = "6d137b5f-81f3-4c7b-9147-a79e839aa0b2"
    Private m_metaDataFile As String = "StreamstatsComputeStreamgageFlows_archydro.xml"
    ''' <summary>
    ''' Stored as a Long but returned through the Integer HelpContext property; the value lies
    ''' within the Integer range, so the narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60060508
    ''' <summary>
    ''' Created in ParameterInfo only when still Nothing; Validate and Execute use it without
    ''' creating it, so ParameterInfo must already have run, which Validate ensures through its
    ''' m_parameters check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo at first, but UpdateParameters overwrites
    ''' it with the current value array, and Validate and Execute pass whichever array it holds to
    ''' InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is passed that way to the first GetProgMgrInMap call; in the branch
    ''' with no map it is set from the node name that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a map is available, from the current map's element name; layer lookups receive
    ''' it to pick the project's configured layers.
    ''' </summary>
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo right after each parameter is
    ''' added; paramvalues is read through these in every other member, so reordering the Add calls
    ''' means changing these assignments with them.
    ''' </summary>
    Dim m_globalwatershedIndex As Integer
    Dim m_globalwatershedpointIndex As Integer
    Dim m_outputIndex As Integer
    Dim m_outFlowXMLfileIndex As Integer
    Dim m_xmlconfigfileIndex As Integer
    Dim m_targetlocationIndex As Integer
    Dim m_outhtmfileIndex As Integer
    Dim m_flowstypesIndex As Integer
    Dim m_useRegulatedStationsIndex As Integer
    Dim m_sessionIDIndex As Integer

    ''' <summary>
    ''' Same tool name string that FullName passes to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "StreamstatsComputeStreamgageFlows"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Streamstats Compute Streamgage Flows"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new AHGPFunctionFactory each time and asks it for the function name object
    ''' registered under this tool's name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory
            factory = New AHGPFunctionFactory
            FullName = factory.GetFunctionName("StreamstatsComputeStreamgageFlows")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed unconditionally; Execute does its own Spatial Analyst license
    ''' check before any work.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so no custom dialog class is supplied for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property


    ''' <summary>
    ''' Builds a fresh parameter array on each call, in this order: watershed input, watershed point
    ''' input, output htm file, optional config XML, optional regulated flag, optional session ID,
    ''' and derived output feature class. If any step throws, the exception is logged and the
    ''' property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If

                ' Tries to get the program manager from the open map first; when it is Nothing,
                ' the manager is built from the XML file in the application path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' m_apProgMgr is nothing then means not arcmap
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else 'use Arcmap 
                    ' The project name comes from the current map and later selects which
                    ' configured layers the lookups return.
                    m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                End If

                Dim [paramArray] As ArrayClass = New ArrayClass
                Dim gppara As IGPParameterEdit3 = New GPParameterClass()
                Dim gppara1 As IGPParameterEdit3 = DirectCast(New GPParameterClass(), IGPParameterEdit3)
                Dim errMsg As String
                Dim apLayerIn As ApLayer

                ' Looks up the layer configured under the GlobalWatershed tag with the given layer
                ' type and geometry constraints, so the parameter below can be built with it as
                ' its default value.
                apLayerIn = ApConfigGP.GetApLayer(Me.m_apProgMgr, _
                                                Me.m_configNodeName, _
                                                Me.m_ahProjName, _
                                                "GlobalWatershed", _
                                                 errMsg, _
                                                 True, _
                                                 ApLayer.ApLayerType.FeatureLayer, _
                                                 esriGeometryType.esriGeometryPoint, _
                                                 ApLayer.ApHas.NotConstrainedByHas, _
                                                 ApLayer.ApHas.NotConstrainedByHas, _
                                                  Nothing)

                ' Required input placed at position 0; m_globalwatershedIndex must stay equal to
                ' this position.
                gppara = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "in_globalwatershed_features", _
                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                esriGPParameterType.esriGPParameterTypeRequired, 0)

                [paramArray].Add(gppara)
                m_globalwatershedIndex = 0


                ' Same lookup as above, using the GlobalWatershedPoint tag, for the second
                ' required input.
                apLayerIn = ApConfigGP.GetApLayer(Me.m_apProgMgr, _
                                                Me.m_configNodeName, _
                                                Me.m_ahProjName, _
                                                "GlobalWatershedPoint", _
                                                 errMsg, _
                                                 True, _
                                                 ApLayer.ApLayerType.FeatureLayer, _
                                                 esriGeometryType.esriGeometryPoint, _
                                                 ApLayer.ApHas.NotConstrainedByHas, _
                                                 ApLayer.ApHas.NotConstrainedByHas, _
                                                  Nothing)

                gppara = ApConfigGP.GetGPParameterFromApLayer("", apLayerIn, "in_globalwatershedpoint_features", _
                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                esriGPParameterType.esriGPParameterTypeRequired, 0)

                [paramArray].Add(gppara)
                m_globalwatershedpointIndex = 1


                ' File domains restrict the file parameters to the xml and htm extensions
                ' respectively.
                Dim xmlFileDomain As IGPFileDomain
                xmlFileDomain = New GPFileDomainClass
                xmlFileDomain.AddType("xml")
                Dim htmfileDomain As IGPFileDomain
                htmfileDomain = New GPFileDomainClass
                htmfileDomain.AddType("htm")


                ' Required output at position 2; Execute reads its text path and writes that path
                ' into each result table before the report page is made.
                gppara1 = ApConfigGP.GetGPParameterFile(htmfileDomain, "", "out_flowhtm", _
                                                             "Output Flows Report  htm File", _
                                                             esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                             esriGPParameterType.esriGPParameterTypeRequired)

                [paramArray].Add(gppara1)
                m_outhtmfileIndex = 2

                ' Optional input at position 3; when Execute finds it filled, configuration is
                ' reinitialised from this file and its node name replaces the current one.
                gppara = ApConfigGP.GetGPParameterFile(xmlFileDomain, "", "in_xmlconfig", _
                                                            "Input XML Configuration File", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeOptional)

                [paramArray].Add(gppara)
                m_xmlconfigfileIndex = 3

                ' Optional boolean at position 4 with keywords USEREGULATED_YES and
                ' USEREGULATED_NO, default False; Execute counts it as on only when its text is
                ' exactly "true".
                gppara = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("USEREGULATED_YES", "USEREGULATED_NO"), False, "useregulated", _
                                                            "Use Regulated Stations", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(gppara)
                m_useRegulatedStationsIndex = 4

                ' Optional string at position 5; Execute trims it and fills in a generated value
                ' when it is left empty.
                gppara = ApConfigGP.GetGPParameterString("", "in_sessionID", _
                                                            "Session ID", _
                                                            esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(gppara)
                m_sessionIDIndex = 5

                'end of batch inputs

                gppara1 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_globalwatershed_features", "Output Global Watershed FeatureClass")
                ' Derived output at position 6, which has no user input; UpdateParameters fills in
                ' its fields and properties from the watershed input.
                [paramArray].Add(gppara1)
                m_outputIndex = 6

                ' Assigned only after all seven parameters were added, so a failure part way
                ' leaves the property result as Nothing.
                ParameterInfo = [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)

            Finally

                ' Forces a collection and waits for finalizers so that runtime wrappers for the
                ' COM objects created above are finalized before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Standard validation: the parameter list is built once, values are optionally refreshed, then
    ''' internal validation runs and its messages are returned. Any exception is logged and returned
    ''' as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Validate = Nothing
        Try

            ' Only create if we need to.
            If m_parameters Is Nothing Then
                ' Later calls reuse whatever array m_parameters holds, which after an update is
                ' the value array stored by UpdateParameters.
                m_parameters = ParameterInfo()
            End If

            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Call custom validate code. We want the internal validate to set error 
            ' if no overwrite set and the in_table(s) are the same.

            Dim eMsgs As IGPMessages
            eMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Find any new outputs from the argument set and update.

            UpdateMessages(paramvalues, envMgr, eMsgs)

            Validate = eMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Severity code 2 is used for every error added in this class.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try

    End Function


    ''' <summary>
    ''' Runs in this order: license check, validation with fallback to configured layers, reading
    ''' every parameter, resolving layers, building the control table, computing flows, then
    ''' gathering messages and writing reports. Any early error is written to message and the method
    ''' returns without computing.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Declared outside the Try so that the Finally block can release it whether the run
        ' succeeds, returns early or throws.
        Dim globalwatershedSpatialReference As ISpatialReference = Nothing

        Try
            Dim eMsgs As IGPMessages
            Dim pGPParameter As IGPParameter
            Dim apModelName As String
            Dim apLayer As ApLayer

            Dim errMsg As String
            '--- check sa extension
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' Validates without updating values; if any message has error severity, the flag
            ' forces a second validation after the fallbacks below.
            eMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim boolAddParamsForOutput As Boolean = False

            If eMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                boolAddParamsForOutput = True
            End If

            ' bring relevant batch input values into argument set and populate with defaults.

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' m_apProgMgr is nothing then means not arcmap
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else 'use Arcmap 
                m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
            End If

            ' Validation messages are read by parameter position, so message 0 belongs to the
            ' watershed input; when it failed, the configured GlobalWatershed layer is packed into
            ' that parameter in its place.
            If eMsgs.GetMessage(0).IsError Then
                pGPParameter = paramvalues.Element(m_globalwatershedIndex)
                m_gpUtilities.UnpackGPValue(pGPParameter)
                apLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, _
                                               Me.m_configNodeName, _
                                               Me.m_ahProjName, _
                                               "GlobalWatershed", _
                                                 apModelName, _
                                                True, _
                                                ApLayer.ApLayerType.FeatureLayer, _
                                                esriGeometryType.esriGeometryPoint, _
                                                ApLayer.ApHas.NotConstrainedByHas, _
                                                ApLayer.ApHas.NotConstrainedByHas, _
                                                Nothing)

                ' apModelName is filled by the lookup above and passed on to build the replacement
                ' input value.
                m_gpUtilities.PackGPValue(ApConfigGP.GPValueFromApLayer(apModelName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput), pGPParameter)
                boolAddParamsForOutput = True

            End If

            ' Message 1 belongs to the watershed point input and gets the same fallback, using the
            ' GlobalWatershedPoint layer.
            If eMsgs.GetMessage(1).IsError Then
                pGPParameter = paramvalues.Element(m_globalwatershedpointIndex)
                m_gpUtilities.UnpackGPValue(pGPParameter)
                apLayer = ApConfigGP.GetApLayer(Me.m_apProgMgr, _
                                               Me.m_configNodeName, _
                                               Me.m_ahProjName, _
                                               "GlobalWatershedPoint", _
                                                 apModelName, _
                                                True, _
                                                ApLayer.ApLayerType.FeatureLayer, _
                                                esriGeometryType.esriGeometryPoint, _
                                                ApLayer.ApHas.NotConstrainedByHas, _
                                                ApLayer.ApHas.NotConstrainedByHas, _
                                                Nothing)

                m_gpUtilities.PackGPValue(ApConfigGP.GPValueFromApLayer(apModelName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput), pGPParameter)

                boolAddParamsForOutput = True

            End If

            If boolAddParamsForOutput Then
                ' Revalidates so that the messages checked below reflect any fallback values
                ' packed above.
                eMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused from here on to mean that an input is still invalid and the run
            ' must stop.
            boolAddParamsForOutput = False

            If eMsgs.GetMessage(0).IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                boolAddParamsForOutput = True

            End If

            If eMsgs.GetMessage(1).IsError Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                boolAddParamsForOutput = True

            End If

            If boolAddParamsForOutput Then
                Exit Sub
            End If

            pGPParameter = paramvalues.Element(m_globalwatershedIndex)
            Dim dataGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
            ' The watershed value is cast to a data element to get its spatial reference, which is
            ' passed to layer resolution and released in the Finally block.
            Dim deGeoDataset As IDEGeoDataset = CType(dataGPValue, IDEGeoDataset)
            globalwatershedSpatialReference = deGeoDataset.SpatialReference

            Dim globalwatershedpointGpValue As IGPValue
            pGPParameter = paramvalues.Element(m_globalwatershedpointIndex)
            globalwatershedpointGpValue = m_gpUtilities.UnpackGPValue(pGPParameter)

            Dim outHtmFileParameter As IGPParameter = paramvalues.Element(m_outhtmfileIndex)
            Dim outFlowhtmFileName As String = m_gpUtilities.UnpackGPValue(outHtmFileParameter).GetAsText

            Dim inXMLFileParameter As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim inXMLFileGpValue As IGPValue = m_gpUtilities.UnpackGPValue(inXMLFileParameter)
            Dim configXmlFile As String
            Dim tmpConfigNodeName As String
            ' A config file given as a parameter reinitialises configuration and sets
            ' ApHydro.ApConfig.ConfigNodeName from that file; the rest of Execute reads the node
            ' name from there.
            If Not inXMLFileGpValue.IsEmpty() AndAlso inXMLFileGpValue.GetAsText <> "" Then
                configXmlFile = inXMLFileGpValue.GetAsText()
                ApHydro.ApConfig.initConfig(configXmlFile)
                tmpConfigNodeName = ApConfigWork.GetConfigNodeName(configXmlFile)
                ApHydro.ApConfig.ConfigNodeName() = tmpConfigNodeName
            End If
            ' With no node name set by a config file or earlier, the one loaded at the start of
            ' Execute is used.
            If ApHydro.ApConfig.ConfigNodeName() = "" Then
                ApHydro.ApConfig.ConfigNodeName() = m_configNodeName
            End If

            Dim useregulatedParameter As IGPParameter = paramvalues.Element(m_useRegulatedStationsIndex)
            Dim useregulatedStationsGpValue As IGPValue = m_gpUtilities.UnpackGPValue(useregulatedParameter)
            Dim useregulatedStations As Boolean = False
            ' Only the exact lowercase text "true" turns regulated stations on; an empty, missing
            ' or any other value leaves it False.
            If Not useregulatedStationsGpValue Is Nothing AndAlso Not useregulatedStationsGpValue.IsEmpty() AndAlso useregulatedStationsGpValue.GetAsText = "true" Then
                useregulatedStations = True
            End If

            'new streamstats procedure
            Dim controlStr As New Hashtable
            Dim inputCollection As New Hashtable 'it will add collection of ApLayers inside
            Dim apLayers As New ApLayers

            ' Field schema for the watershed layer: HYDROID must exist, the other fields may
            ' exist; this matches the schema built in UpdateParameters.
            apLayer = apLayers.Create("GlobalWatershed")
            With apLayer.Fields
                Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExist)
                .Add(apField, apField.TagName)
                apField = .Create("DRAINID", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)
                apField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)
                apField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)

            End With
            apLayers.Add(apLayer, apLayer.TagName)
            ' inputCollection maps each layer tag to the value the user supplied, so layer
            ' resolution can pair the schema with the data.
            inputCollection.Add(apLayer.TagName, dataGPValue)

            apLayer = apLayers.Create("GlobalWatershedPoint")
            With apLayer.Fields
                Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExist)
                .Add(apField, apField.TagName)
                apField = .Create("DRAINID", ApField.ApFieldMustExist.MayExist)

                .Add(apField, apField.TagName)

            End With
            apLayers.Add(apLayer, apLayer.TagName)
            inputCollection.Add(apLayer.TagName, globalwatershedpointGpValue)

            ' Resolves the tagged schemas and input values into layers under the active config
            ' node, using the watershed spatial reference; any error text aborts before computing.
            Dim apLayersOut As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(Me.m_apProgMgr, ApHydro.ApConfig.ConfigNodeName, Me.m_ahProjName, apLayers, inputCollection, errMsg, globalwatershedSpatialReference, "", False)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            ' configXmlFile stays Nothing when no file was given, and VB treats Nothing as equal
            ' to "", so XMLCONFIG is added only for a supplied file.
            If configXmlFile <> "" Then
                ApConfigBasic.HashtableAddValue(controlStr, "XMLCONFIG", configXmlFile, False)
            End If

            Dim sessionIDParameter As IGPParameter = paramvalues.Element(m_sessionIDIndex)
            ' An empty ID becomes "AH" followed by a 14-digit local timestamp; an ID starting with
            ' a digit gets a prefix, so " 123 " trims to "123" and becomes "Tmp_123", while "abc"
            ' is kept unchanged.
            Dim sessionID As String = Trim(m_gpUtilities.UnpackGPValue(sessionIDParameter).GetAsText)
            If sessionID = "" Then
                sessionID = "AH" & Now.ToString("yyyyMMddHHmmss")
            ElseIf IsNumeric(Left(sessionID, 1)) Then
                sessionID = "Tmp_" & sessionID
            End If
            ApConfigBasic.HashtableAddValue(controlStr, "SessionTimeStamp", sessionID, False)

            Dim latlongTypes As New Hashtable
            Dim datumKeys As String() = Nothing
            ' Reads a semicolon-separated datum list from the WshParams section; each entry
            ' becomes a key with an empty value.
            Dim geographicDatumList As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "WshParams", "GeographicDatumList", "", "")
            If geographicDatumList <> "" Then
                datumKeys = geographicDatumList.Split(";"c)
                If datumKeys.Length > 0 Then
                    ' Keys are added from last to first: "A;B;C" adds C, then B, then A. With no
                    ' list configured, an empty hashtable is still stored under LATLONGTYPE.
                    For i As Integer = 0 To datumKeys.Length - 1
                        ApConfigBasic.HashtableAddValue(latlongTypes, datumKeys(datumKeys.Length - 1 - i), "", False)
                    Next
                End If
            End If
            ApConfigBasic.HashtableAddValue(controlStr, "LATLONGTYPE", latlongTypes, True)
            ' The geographic transformation area comes from the GlobalPointDelineation section,
            ' with an empty default, and is stored in the control table.
            Dim geoTransformationArea As String = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea", "", "")
            ApConfigBasic.HashtableAddValue(controlStr, "GeoTransformationArea", geoTransformationArea, True)


            ' Performs the flow computation on the resolved layers; results and messages come back
            ' through controlStr, message and errMsg.
            ExtractParams.doComputeGageFlows(apLayersOut, ApHydro.ApConfig.ConfigNodeName, controlStr, useregulatedStations, 0, trackcancel, message, errMsg, Nothing, Nothing)

            ' After computing, entries with numeric keys whose values are hashtables hold
            ' individual results; each one's RETURNMSG is appended to errMsg, and the output htm
            ' path is set on it before its report page is made.
            If Not controlStr Is Nothing Then
                For Each key As Object In controlStr.Keys
                    If TypeOf ApConfigBasic.HashtableGetValue(controlStr, key, Nothing) Is Hashtable AndAlso IsNumeric(key) Then
                        Dim tmpControlStr As Hashtable = ApConfigBasic.HashtableGetValue(controlStr, key, Nothing)
                        If Not tmpControlStr Is Nothing Then

                            ' Messages are joined with no separator, so a maintainer adding one
                            ' should include its own delimiter.
                            If errMsg = "" Then
                                errMsg = ApConfigBasic.HashtableGetString(tmpControlStr, "RETURNMSG")
                            Else
                                errMsg &= ApConfigBasic.HashtableGetString(tmpControlStr, "RETURNMSG")
                            End If

                            ApConfigBasic.HashtableAddValue(tmpControlStr, "OUTPUTFLOWHTMFILE", outFlowhtmFileName, True)
                            ' Every result table receives the same output htm path from the
                            ' parameter.
                            ArcHydroOp.MakeHTMLResultPageForStreamstatsGageFlows(tmpControlStr)

                        End If

                    End If
                Next
            End If


            ' The top-level RETURNMSG is appended after the messages from the individual results.
            If Not controlStr Is Nothing Then
                If errMsg = "" Then
                    errMsg = ApConfigBasic.HashtableGetString(controlStr, "RETURNMSG")
                Else
                    errMsg &= ApConfigBasic.HashtableGetString(controlStr, "RETURNMSG")
                End If
            End If
            ' All gathered text is reported as a single error message; the report pages above are
            ' already written by then.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
            End If


        Catch ex As Exception
            ' The full exception text, including the stack trace, is reported as the tool error.
            message.AddError(2, ex.ToString)
        Finally
            If Not globalwatershedSpatialReference Is Nothing Then
                ' Releases the COM reference obtained from the data element so it is not held
                ' until garbage collection.
                Marshal.ReleaseComObject(globalwatershedSpatialReference)
                globalwatershedSpatialReference = Nothing
            End If
        End Try
    End Sub


    Private ReadOnly Property DialogCLSID_AHGPTool1() As ESRI.ArcGIS.esriSystem.UID

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DisplayName_AHGPTool1() As String

        Get
            Return Nothing
        End Get
    End Property


    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)


    End Sub

    Private ReadOnly Property FullName_AHGPTool1() As ESRI.ArcGIS.esriSystem.IName

        Get
            Return Nothing
        End Get
    End Property


    Public Overloads Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object


    End Function

    Private ReadOnly Property HelpContext_AHGPTool1() As Integer

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property HelpFile_AHGPTool1() As String

        Get
            Return Nothing
        End Get
    End Property

    Public Overloads Function IsLicensed1() As Boolean


    End Function

    Private ReadOnly Property MetadataFile_AHGPTool1() As String

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property Name_AHGPTool1() As String

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property ParameterInfo_AHGPTool1() As ESRI.ArcGIS.esriSystem.IArray

        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Leaves the messages from InternalValidate unchanged; the error check returns early, and no
    ''' path in this method adds or alters a message.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If Messages.IsError Then
                'Nothing to do if that's the failure.
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)

        Finally

        End Try

    End Sub


    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Stores the current value array, which Validate then passes to InternalValidate as
            ' the parameter list.
            m_parameters = paramvalues 'going to need for error processing.
            'deriveParameter with output
            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer

            ' Builds the same watershed field schema as Execute, so the derived output lists the
            ' fields that Execute expects.
            apLayer = apLayers.Create("GlobalWatershed")
            With apLayer.Fields
                Dim apField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExist)
                .Add(apField, apField.TagName)
                apField = .Create("DRAINID", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)
                apField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)
                apField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.MayExist)
                .Add(apField, apField.TagName)

            End With
            apLayers.Add(apLayer, apLayer.TagName)

            Dim pGPParameter As IGPParameter
            pGPParameter = paramvalues.Element(m_globalwatershedIndex)
            Dim tmpGPValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
            ' The output is updated only when the watershed input has a value; with an empty input
            ' the derived parameter is left untouched.
            If Not tmpGPValue.IsEmpty Then
                Dim pGPParameter1 As IGPParameter
                pGPParameter1 = paramvalues.Element(m_outputIndex)

                apLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
                ' Gives the output parameter the schema fields together with the layer configured
                ' under the same tag.
                ApConfigGP.UpdateGPParameterWithFields(pGPParameter1, apLayer, ApConfigGP.GetApLayer(Me.m_apProgMgr, _
                                                    Me.m_configNodeName, _
                                                    Me.m_ahProjName, _
                                                    apLayer.TagName, "", True, _
                                                     ApLayer.ApLayerType.FeatureLayer, _
                                                     esriGeometryType.esriGeometryPoint, _
                                                     ApLayer.ApHas.NotConstrainedByHas, _
                                                     ApLayer.ApHas.NotConstrainedByHas, _
                                                     Nothing))
                ' Copies the input's data element description onto the output, then environment
                ' settings adjust the output properties.
                ApConfigGP.UpdateOutputDETableWithInput(pGPParameter, pGPParameter1)
                Dim dataGPValue0 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
                ' Unpacked after the updates above so the value carries them, and packed back at
                ' the end so the framework sees the changed output.
                Dim dataGPValue1 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, dataGPValue0, dataGPValue1)
                m_gpUtilities.PackGPValue(dataGPValue1, pGPParameter1)
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so Validate still goes on to run
            ' InternalValidate.
            ApConfig.Write2Log(ex.ToString)


        Finally

        End Try

    End Sub


    Public Overloads Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages


    End Function

End Class
