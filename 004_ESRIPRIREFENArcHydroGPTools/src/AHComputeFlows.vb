' Implements the Compute Flows geoprocessing tool, which takes global watershed polygons and their
' points and produces a flows XML file and an HTML report. ParameterInfo declares eight
' parameters, and the index fields record each one's fixed position in that list. Validate and
' Execute read parameter values back by those positions, so they must stay in step with it.
' Validate refreshes the derived output through UpdateParameters, while Execute resolves the
' inputs against the ArcHydroTools.xml configuration. Execute then packs every option into a
' Hashtable and hands it to ExtractParams.doComputeFlows, and it turns any nested result tables
' into HTML pages.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.WshpTools
Imports System.Xml
Public Class AHComputeFlows
    Implements IGPFunction2

    Public Const ClassId As String = "22aa216d-eb95-40e9-9e39-77daa9854e13"
    Public Const InterfaceId As String = "f29f6d21-a4b1-4b56-9d88-08dffd938f13"
    Public Const EventsId As String = "3c9d5ed0-c0c7-4205-bb32-b23bb2953134"

    ''' <summary>
    ''' The file name is returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeFlows_archydro.xml"
    Private m_helpContextID As Long = 60060501

    ''' <summary>
    ''' Created lazily in ParameterInfo and then used by Validate, Execute and UpdateParameters to
    ''' pack, unpack and validate values. ParameterInfo must therefore run before the others;
    ''' Validate makes sure of this on its first call.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions for InternalValidate. It starts as the ParameterInfo result,
    ''' and UpdateParameters replaces it with the latest parameter values.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Project manager taken from the current map when one is available, otherwise built from
    ''' ArcHydroTools.xml in the application folder. ParameterInfo and Execute both reassign it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name returned by LoadXml when the manager is built from file. Execute
    ''' falls back to it when no configuration file has set ApConfig.ConfigNodeName.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Full path of the configuration file loaded when no map manager exists.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Project name read from the map. It stays empty when the manager was built from file.
    ''' </summary>
    Private m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Positions of each parameter in the array that ParameterInfo builds. They are reassigned
    ''' there in the same order the parameters are added, from 0 for the watershed input to 7 for
    ''' the derived output.
    ''' </summary>
    Private m_globalwatershedIndex As Integer
    Private m_globalwatershedpointIndex As Integer
    Private m_outputIndex As Integer
    Private m_outFlowXMLfileIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_targetlocationIndex As Integer
    Private m_outhtmfileIndex As Integer
    Private m_flowstypesIndex As Integer
    Private m_storelocalwshrasterIndex As Integer
#Region "IGPFunction Members"

    ''' <summary>
    ''' Internal tool name; it must match the name passed to the function factory in FullName.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ComputeFlows"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Flows"
        End Get
    End Property

    ''' <summary>
    ''' Asks the package's function factory for the name object registered under "ComputeFlows", so
    ''' the tool can be recreated by name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryName.GetFunctionName("ComputeFlows")
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Overloads Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' Always reports the tool as licensed; the Spatial Analyst check happens at the start of
    ''' Execute instead.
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
    ''' Nothing means the default geoprocessing dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list in a fixed order and records each position in the matching index
    ''' field. Adding, removing or reordering an entry means updating those fields too. If any step
    ''' throws, the error is logged and the getter returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Reuses the project manager tied to the open map, if any, so that default input
                ' layers can come from that map's configuration.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim inApLayer As ApLayer
                Dim ahName As String
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map manager, the project name comes from the map element;
                    ' ApConfigGP.GetApLayer uses it to find the configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim aParams As IArray = New ArrayClass
                'input Global Watershed features
                Dim gpInParam1 As IGPParameterEdit3 = New GPParameterClass
                Dim gpOutParam As IGPParameterEdit3 = New GPParameterClass
                ' The configured GlobalWatershed layer supplies the default value of the first
                ' input. ahName receives the resolved layer name.
                inApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", ahName, True, ApLayer.ApLayerType.apltFeatureLayer, esriGeometryType.esriGeometryPoint)
                gpInParam1 = ApConfigGP.GetGPParameterFromApLayer("", inApLayer, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                aParams.Add(gpInParam1)
                m_globalwatershedIndex = 0

                ' Same lookup for the watershed points, which become parameter 1.
                inApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", ahName, True, ApLayer.ApLayerType.apltFeatureLayer, esriGeometryType.esriGeometryPoint)
                gpInParam1 = ApConfigGP.GetGPParameterFromApLayer("", inApLayer, "in_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                aParams.Add(gpInParam1)
                m_globalwatershedpointIndex = 1

                'output Flows xml file   
                Dim gpDomainFile As IGPFileDomain = New GPFileDomainClass
                gpDomainFile.AddType("xml")
                gpOutParam = ApConfigGP.GetGPParameterFile(gpDomainFile, "", "out_flowxml", "Output Flows XML File", esriGPParameterDirection.esriGPParameterDirectionOutput)
                aParams.Add(gpOutParam)
                m_outFlowXMLfileIndex = 2

                'output Flows report html file   
                Dim gpDomainFileOutHtm As IGPFileDomain = New GPFileDomainClass
                gpDomainFileOutHtm.AddType("htm")
                gpOutParam = ApConfigGP.GetGPParameterFile(gpDomainFileOutHtm, "", "out_flowhtm", "Output Flows Report htm File", esriGPParameterDirection.esriGPParameterDirectionOutput)
                aParams.Add(gpOutParam)
                m_outhtmfileIndex = 3

                'input XML configuration file
                gpInParam1 = ApConfigGP.GetGPParameterFile(gpDomainFile, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                aParams.Add(gpInParam1)
                m_xmlconfigfileIndex = 4

                ' Despite its name, this domain limits the target location to local or remote
                ' geodatabase workspaces.
                Dim gpDomainLatLongType As IGPWorkspaceDomain = New GPWorkspaceDomainClass
                gpDomainLatLongType.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                gpDomainLatLongType.AddType(esriWorkspaceType.esriRemoteDatabaseWorkspace)
                'input Flows Types
                gpInParam1 = ApConfigGP.GetGPParameterString("", "input_flowstypes", "Input Flows Types", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                aParams.Add(gpInParam1)
                m_flowstypesIndex = 5

                ' Built by hand rather than through an ApConfigGP helper so that a workspace data
                ' type and the geodatabase-only domain can be set. Execute creates the workspace
                ' if it is missing and ends in .mdb or .gdb.
                gpOutParam = New GPParameterClass
                With gpOutParam
                    .Name = "out_vectorlocation"
                    .DisplayName = "Target Vector Location Workspace"
                    .DataType = New DEWorkspaceType
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = gpDomainLatLongType
                End With
                aParams.Add(gpOutParam)
                m_targetlocationIndex = 6

                'output global Watershed and base feature class
                gpOutParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_globalwatershed_features", "Output Global Watershed FeatureClass")
                aParams.Add(gpOutParam)
                m_outputIndex = 7

                Return aParams

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and runs pending finalizers after the parameters are built,
                ' so the COM wrappers created here are released before the dialog goes on.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter definitions on first use. When updateValues is set, it refreshes the
    ''' derived output before InternalValidate checks the values. Any exception comes back as a
    ''' single error message rather than being thrown to the framework.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, msgs)
            Return msgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the tool in these steps: license check, validate the inputs and fill them from the
    ''' configuration if needed, resolve the layers, collect options into sHshPairs, call
    ''' doComputeFlows, build HTML pages from the results, and report the combined return messages.
    ''' Each early Exit Sub leaves an error in message, except after a failed license check, where
    ''' the Spatial Analyst message is added.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim msgs As IGPMessages
        Dim ispref As ISpatialReference
        Dim urbanPercentThreshold As String
        Dim urbanWarningMessage As String
        Dim imperviousPercentThreshold As String
        Dim imperviousWarningMessage As String
        Try
            Dim errMessage As String = ""
            ' Spatial Analyst is required. A non-empty errMessage means no license, and the tool
            ' stops before touching any data.
            RasterHelper.CheckSpatialAnalystLicense(errMessage)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If
            ' Validates without updating values. The messages are read by position, so message 0
            ' belongs to the watershed input and message 1 to the points.
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim neededInputErrors As Boolean = False
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then neededInputErrors = True
            ' Looks up the project manager again here, because Execute can run in a different
            ' session from the one that built the parameters.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim ahName As String
            'input global Watershed
            If msgs.GetMessage(0).IsError = True Then
                Dim gpValue As IGPValue
                Dim gpParam As IGPParameter = CType(paramvalues.Element(m_globalwatershedIndex), IGPParameter)
                m_gpUtilities.UnpackGPValue(gpParam)
                Dim inApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", ahName, True, ApLayer.ApLayerType.apltFeatureLayer, esriGeometryType.esriGeometryPoint)
                gpValue = ApConfigGP.GPValueFromApLayer(ahName, inApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                neededInputErrors = True
            End If
            If msgs.GetMessage(1).IsError = True Then
                Dim gpValue As IGPValue
                Dim gpParam As IGPParameter = CType(paramvalues.Element(m_globalwatershedpointIndex), IGPParameter)
                m_gpUtilities.UnpackGPValue(gpParam)
                Dim inApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", ahName, True, ApLayer.ApLayerType.apltFeatureLayer, esriGeometryType.esriGeometryPoint)
                gpValue = ApConfigGP.GPValueFromApLayer(ahName, inApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                neededInputErrors = True
            End If
            ' The second InternalValidate runs only when a default was packed in, so its messages
            ' reflect the filled-in values.
            If neededInputErrors Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Reset so that, from here on, the flag means only that an input is still invalid
            ' after the fallback.
            neededInputErrors = False
            If msgs.GetMessage(0).IsError = True Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                neededInputErrors = True
            End If
            If msgs.GetMessage(1).IsError = True Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                neededInputErrors = True
            End If
            If neededInputErrors = True Then
                Exit Sub
            End If
            'input  Global Watershed
            Dim gpParameterWshd As IGPParameter = CType(paramvalues.Element(m_globalwatershedIndex), IGPParameter)
            Dim gpValuewshd As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterWshd)
            ' The watershed dataset's spatial reference is passed to layer resolution below and
            ' released in the Finally block.
            ispref = CType(gpValuewshd, IDEGeoDataset).SpatialReference
            'input Global Watershed Point
            Dim gpParameter1 As IGPParameter = CType(paramvalues.Element(m_globalwatershedpointIndex), IGPParameter)
            Dim gpValue1 As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter1)

            Dim gpParameterOutFlowXMLFile As IGPParameter = CType(paramvalues.Element(m_outFlowXMLfileIndex), IGPParameter)
            Dim gpOutFlowXMLFile As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterOutFlowXMLFile)
            Dim outputFlowXMLFile As String = gpOutFlowXMLFile.GetAsText
            Dim gpParameterOutFlowhtmFile As IGPParameter = CType(paramvalues.Element(m_outhtmfileIndex), IGPParameter)
            Dim gpOutFlowhtmFile As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterOutFlowhtmFile)
            Dim outputFlowhtmFile As String = gpOutFlowhtmFile.GetAsText
            ' Stays False in this method, so the SAVEWSHGR option further down is never added.
            Dim storeLocalWsh As Boolean = False

            Dim gpParameterinXML As IGPParameter = CType(paramvalues.Element(m_xmlconfigfileIndex), IGPParameter)
            Dim gpinXML As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterinXML)
            Dim configFilename As String
            ' A supplied configuration file replaces the global configuration and its node name.
            ' Without one, the shared ApConfig.ConfigNodeName is left as is and is only filled in
            ' from m_configNodeName when it is empty.
            If gpinXML.IsEmpty = False AndAlso gpinXML.GetAsText <> "" Then
                configFilename = gpinXML.GetAsText
                ESRI.PRIREFEN.ApHydro.ApConfig.initConfig(configFilename, False)
                Dim configNode As String = ApConfigWork.GetConfigNodeName(configFilename)
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = configNode
            End If
            If ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = "" Then
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = m_configNodeName
            End If
            Dim sHshPairs As New System.Collections.Hashtable

            Dim gpParameterinFlowsTypes As IGPParameter = CType(paramvalues.Element(m_flowstypesIndex), IGPParameter)
            Dim gpFlowsTypes As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterinFlowsTypes)
            ' For input "A;B;C", each name is looked up by tag among the RegionLayers of
            ' WshParams. Names that match are collected, and each unknown name produces a warning
            ' rather than an error. The run fails only when none match.
            If gpFlowsTypes.IsEmpty = False AndAlso gpFlowsTypes.GetAsText <> "" Then
                Dim strFlowsTypesList As String = gpFlowsTypes.GetAsText()
                Dim topXmlNode As XmlNode = m_apProgMgr.GetFunctionParamNode(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "WshParams", ApConfigWork.K_LayersNode & "[@TagName='RegionLayers']", "", "")
                Dim apLayersFolder As ApLayers
                If Not topXmlNode Is Nothing Then
                    apLayersFolder = m_apProgMgr.GetApLayers(topXmlNode)
                Else
                    ' Without the RegionLayers node no flow type can be resolved, so the run stops
                    ' with an error naming the node and the configuration in use.
                    message.AddError(2, String.Concat("Node ", ApConfigWork.K_LayersNode, "[@TagName='RegionLayers'] not found for ApFunction WshParams and configuration node ", ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "."))
                    Exit Sub
                End If
                Dim lstFlowsTypes() As String = strFlowsTypesList.Split(";")
                Dim apRegionlayers As New ApLayers
                For i As Integer = 0 To lstFlowsTypes.Length - 1
                    Dim flowTypeName As String = lstFlowsTypes(i)
                    Dim apFlowfolder As ApLayer = apLayersFolder.GetApLayerByTagName(flowTypeName)
                    If Not apFlowfolder Is Nothing Then
                        ' Keyed by tag name, so a flow type listed twice would hit the same key in
                        ' the collection.
                        apRegionlayers.Add(apFlowfolder, apFlowfolder.TagName)
                    Else
                        message.AddWarning(String.Concat("Flow Type ", flowTypeName, " is not defined in the configuration and will not be computed."))
                    End If
                Next
                If apRegionlayers.Keys.Count = 0 Then
                    message.AddError(2, "There are no valid flows types that can be computed.")
                    Exit Sub
                End If
                ' Only added when flow types were given. When the key is absent, the choice of
                ' flow types is left to the downstream computation.
                ApConfigBasic.HashtableAddValue(sHshPairs, "APREGIONSLAYERS", apRegionlayers)
            End If

            ' sCollection maps each layer tag to the parameter value the user chose. selectCol
            ' lists the fields each layer is checked for. Both are passed together to
            ' GetApLayersByGPValueCollection.
            Dim sCollection As New System.Collections.Hashtable
            Dim selectCol As New ApLayers

            Dim oApLayer As ApLayer = selectCol.Create("GlobalWatershed")
            With oApLayer.Fields
                Dim pApField As ApField
                ' HYDROID is created with MustExist.Yes; the other fields with MustExist.No.
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Yes)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
                pApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
                ' WEIGHTED is created with ApFieldMustExist.Add and a small-integer type, unlike
                ' the other fields.
                pApField = .Create("WEIGHTED", ApField.ApFieldMustExist.Add, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
            End With
            selectCol.Add(oApLayer, oApLayer.TagName)
            sCollection.Add(oApLayer.TagName, gpValuewshd)

            oApLayer = selectCol.Create("GlobalWatershedPoint")
            With oApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Yes)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)

            End With
            selectCol.Add(oApLayer, oApLayer.TagName)
            sCollection.Add(oApLayer.TagName, gpValue1)

            ' Resolves both inputs against the configuration using the field rules above and the
            ' watershed spatial reference. Any problem comes back through errMessage, which stops
            ' the run.
            Dim inlayerCol As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, m_ahProjName, selectCol, sCollection, errMessage, ispref, "")
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If
            ' An unset configFilename is Nothing. Visual Basic compares that equal to "", so
            ' XMLCONFIG is only added when a configuration file was supplied.
            If configFilename <> "" Then
                ApConfigBasic.HashtableAddValue(sHshPairs, "XMLCONFIG", configFilename, False)
            End If
            ApConfigBasic.HashtableAddValue(sHshPairs, "OUTPUTFLOWXMLFILE", outputFlowXMLFile)

            Dim gpParameterOutVectorlocation As IGPParameter = CType(paramvalues.Element(m_targetlocationIndex), IGPParameter)
            Dim gpValueOutVectorlocation As IGPValue = m_gpUtilities.UnpackGPValue(gpParameterOutVectorlocation)
            Dim TargetVectorLocation As String = gpValueOutVectorlocation.GetAsText
            ' If the workspace already opens, nothing is done. Otherwise a path ending in .mdb or
            ' .gdb is split into a parent folder and a database name and then created. Example:
            ' "C:\data\out.gdb" gives the name "out.gdb" and a parent of length 15 - 7 - 1 = 7,
            ' that is "C:\data". Other paths that fail to open pass through unchanged.
            If TargetVectorLocation <> "" Then
                Dim names() As String = TargetVectorLocation.Split("\")
                Dim TargetPath As String = TargetVectorLocation
                If Not m_apProgMgr.pUtils.OpenVectorWorkSpace(TargetVectorLocation, 0) Is Nothing Then

                ElseIf (TargetVectorLocation.ToLower.EndsWith(".mdb") Or TargetVectorLocation.ToLower.EndsWith(".gdb")) Then
                    Dim FileGDBName As String = names(names.Length - 1)
                    TargetPath = TargetPath.Substring(0, TargetPath.Length - names(names.Length - 1).Length - 1)
                    If ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, FileGDBName, TargetPath) Is Nothing Then
                        ' The error is added and execution stops.
                        message.AddError(2, "Could not create target vector location " & TargetVectorLocation)
                        Exit Sub
                    End If
                End If
            End If
            ' Added even when empty, so the target location key is always present for the
            ' computation.
            ApConfigBasic.HashtableAddValue(sHshPairs, ApConfigWork.K_TargetLocation, TargetVectorLocation)

            Dim collectOutput As New System.Collections.Hashtable
            Dim lstDatum As String()
            ' The GeographicDatumList entries are added in reverse order. For example, "X;Y;Z" is
            ' inserted as Z, then Y, then X, each with an empty value, into a Hashtable stored as
            ' LATLONGTYPE.
            Dim latLongS As String = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "WshParams", "GeographicDatumList")
            If latLongS <> "" Then
                lstDatum = latLongS.Split(";")
                Dim i2 As Integer
                If lstDatum.Length > 0 Then
                    For i2 = 0 To lstDatum.Length - 1
                        ApConfigBasic.HashtableAddValue(collectOutput, lstDatum(lstDatum.Length - 1 - i2), "", False)
                    Next
                End If
            End If
            ApConfigBasic.HashtableAddValue(sHshPairs, "LATLONGTYPE", collectOutput)
            ' The GlobalPointDelineation transformation area setting is passed through under
            ' GeoTransformationArea.
            Dim transformArea As String = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", "GeoTransformationArea")
            ApConfigBasic.HashtableAddValue(sHshPairs, "GeoTransformationArea", transformArea, True)

            ' The configured FlowDirGrid data layer is added to the input layers under the key
            ' "zonalraster". This happens only when the DataLayers node exists and holds at least
            ' one layer.
            Dim dataLayersNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            If Not dataLayersNode Is Nothing Then
                Dim datalayer As ApLayers = ApConfigWork.apProgMgr.GetApLayers(dataLayersNode)
                If Not datalayer Is Nothing AndAlso datalayer.Count > 0 Then
                    Dim flowdir As ApLayer = datalayer.GetApLayerByTagName("FlowDirGrid")
                    inlayerCol.Add(flowdir, "zonalraster")

                End If
            End If
            If storeLocalWsh = True Then
                ApConfigBasic.HashtableAddValue(sHshPairs, "SAVEWSHGR", "1", False)
            End If
            ' Does the flow computation, passing the resolved layers and every option in
            ' sHshPairs. The results come back in errMessage and in sHshPairs.
            ExtractParams.doComputeFlows(inlayerCol, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, sHshPairs, 0, trackcancel, message, errMessage, Nothing, "")
            If Not sHshPairs Is Nothing Then
                ' After the call, each value in sHshPairs that is itself a Hashtable is handled as
                ' a result set. Its RETURNMSG is appended to errMessage, and if it holds a
                ' RESULTXMLSTRING the output file paths and threshold entries are added to it
                ' before the HTML result page is built.
                For Each sKey As Object In sHshPairs.Keys
                    If TypeOf ApConfigBasic.HashtableGetValue(sHshPairs, sKey, Nothing, True) Is System.Collections.Hashtable Then
                        Dim rHash As System.Collections.Hashtable = CType(ApConfigBasic.HashtableGetValue(sHshPairs, sKey, Nothing, True), System.Collections.Hashtable)
                        If Not rHash Is Nothing Then
                            If errMessage = "" Then
                                errMessage = ApConfigBasic.HashtableGetString(rHash, "RETURNMSG")
                            Else
                                errMessage = errMessage & ApConfigBasic.HashtableGetString(rHash, "RETURNMSG")
                            End If
                            If ApConfigBasic.HashtableGetString(rHash, "RESULTXMLSTRING") <> "" Then
                                ApConfigBasic.HashtableAddValue(rHash, "OUTPUTFLOWHTMFILE", outputFlowhtmFile)
                                ApConfigBasic.HashtableAddValue(rHash, "OUTPUTFLOWXMLFILE", outputFlowXMLFile)
                                ApConfigBasic.HashtableAddValue(rHash, "UrbanPercentThreshold", urbanPercentThreshold)
                                ApConfigBasic.HashtableAddValue(rHash, "UrbanWarningMessage", urbanWarningMessage)
                                ApConfigBasic.HashtableAddValue(rHash, "ImperviousPercentThreshold", imperviousPercentThreshold)
                                ApConfigBasic.HashtableAddValue(rHash, "ImperviousWarningMessage", imperviousWarningMessage)
                                ArcHydroOp.MakeHTMLResultPageForStreamstatsFlows(rHash)
                            End If
                        End If
                    End If
                Next
            End If
            ' The top-level RETURNMSG is appended last, after the messages from the nested result
            ' sets.
            If Not sHshPairs Is Nothing Then
                If errMessage = "" Then
                    errMessage = ApConfigBasic.HashtableGetString(sHshPairs, "RETURNMSG")
                Else
                    errMessage = errMessage & ApConfigBasic.HashtableGetString(sHshPairs, "RETURNMSG")
                End If
            End If

            If errMessage <> "" Then
                message.AddError(2, errMessage)
            End If
        Catch ex As Exception
            ' Any exception, including one from the computation, is reported as a tool error with
            ' its full text rather than being rethrown.
            message.AddError(2, ex.ToString)
        Finally
            ' Releases the COM spatial reference on every exit path, including the early Exit Sub
            ' returns.
            If Not ispref Is Nothing Then
                Marshal.ReleaseComObject(ispref)
                ispref = Nothing
            End If
        End Try

    End Sub

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim msg As IGPMessage = Messages
            If msg.IsError Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the latest values in m_parameters. When the watershed input is set, it also updates
    ''' the derived output: it applies the configured GlobalWatershed field list, copies the input's
    ''' table schema, and sets output properties from the environment before packing the value back.
    ''' An empty input leaves the output unchanged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim gpInputParam As IGPParameter
            Dim gpoutputParam As IGPParameter

            Dim gpInValue As IGPValue
            Dim gpOutValue As IGPValue

            Dim selectCol As New ApLayers
            Dim oApLayer As ApLayer = selectCol.Create("GlobalWatershed")
            With oApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Yes)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
                pApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.No)
                .Add(pApField, pApField.TagName)
            End With
            selectCol.Add(oApLayer, oApLayer.TagName)

            gpInputParam = CType(paramvalues.Element(m_globalwatershedIndex), IGPParameter)
            gpInValue = m_gpUtilities.UnpackGPValue(gpInputParam)
            If Not gpInValue.IsEmpty Then
                gpoutputParam = CType(paramvalues.Element(m_outputIndex), IGPParameter)
                oApLayer = selectCol.GetApLayerByTagName("GlobalWatershed")
                ' The configured layer definition is passed with the required field list so
                ' UpdateGPParameterWithFields can set up the output's fields.
                Dim configApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, oApLayer.TagName, "", True, ApLayer.ApLayerType.apltFeatureLayer, esriGeometryType.esriGeometryPoint)
                ApConfigGP.UpdateGPParameterWithFields(gpoutputParam, oApLayer, configApLayer)
                ApConfigGP.UpdateOutputDETableWithInput(gpInputParam, gpoutputParam)
                ' Unpacked again because UpdateOutputDETableWithInput may have changed the
                ' parameters since the first unpack.
                gpInValue = m_gpUtilities.UnpackGPValue(gpInputParam)
                gpOutValue = m_gpUtilities.UnpackGPValue(gpoutputParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpInValue, gpOutValue)
                m_gpUtilities.PackGPValue(gpOutValue, gpoutputParam)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region


End Class
