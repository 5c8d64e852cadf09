' Records, for a chosen map and application configuration, where raster and vector output should
' go, and creates those workspaces when they do not exist yet. The geoprocessing framework calls
' ParameterInfo to build five parameters: application name, map name, raster workspace, vector
' workspace and a derived completion flag. It then calls Validate and UpdateParameters as the
' dialog changes, and finally Execute. The field m_iInitTool splits parameter building into two
' phases: a placeholder list is cached before the first UpdateParameters call, and a map-aware
' list is rebuilt on every call after it. ParameterInfo stores the position of each parameter, and
' Execute reads values back by those positions, so the order in which parameters are added must
' stay fixed.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApHydroFramework
Imports System.IO
Imports System.Xml
Imports ESRI.PRIREFEN.WshpTools.WshpAnalysis
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.CompilerServices

''' <summary>
''' Exposed to COM through the three GUID constants and the ProgId below. The geoprocessing
''' framework creates the class by those identifiers, so changing them breaks the existing
''' registration.
''' </summary>
<ComClass(AHSetTargetLocations.ClassId, AHSetTargetLocations.InterfaceId, AHSetTargetLocations.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSetTargetLocations")> _
Public Class AHSetTargetLocations
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class member variables"
    ''' <summary>
    ''' Class, interface and events GUIDs consumed by the ComClass attribute; they must stay
    ''' constant across builds.
    ''' </summary>
    Public Const ClassId As String = "f710baf9-97de-45ba-a203-9f0d4d217dda"
    Public Const InterfaceId As String = "7b83c91a-4e1c-4a12-a762-b1687a4ec971"
    Public Const EventsId As String = "c5e45561-0aa9-4c0a-b13d-48c47f43b1c9"
    ''' <summary>
    ''' Program manager that holds the loaded configuration XML and the document, map and utility
    ''' references. ParameterInfo sets it, and Execute sets it again.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    ''' <summary>
    ''' XML node returned by LoadXml when no manager is found in the map. It is passed back into
    ''' GetProgMgrInMap on later lookups.
    ''' </summary>
    Private m_configNodeName As XmlNode
    ''' <summary>
    ''' Map name used as the project key for SetRasterLocation and SetVectorLocation. Execute
    ''' overwrites it with the parameter value or with the resolved map element name.
    ''' </summary>
    Private m_ahProjName As String
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter list that Validate checks against. UpdateParameters and UpdateMessages both
    ''' replace it with the live paramvalues array.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Cache of the placeholder parameter list built while m_iInitTool is still nonzero. Later
    ''' uninitialized ParameterInfo calls return it instead of rebuilding.
    ''' </summary>
    Private m_parametersInit As IArray
    ''' <summary>
    ''' Positions of the raster, vector and completion parameters, set by ParameterInfo as it adds
    ''' them and read by Execute.
    ''' </summary>
    Private m_rasterlocationIndex As Integer
    Private m_vectorlocationIndex As Integer
    Private m_outputCompleteIndex As Integer
    ''' <summary>
    ''' Returned through HelpContext, which declares Integer, so the Long is narrowed on return.
    ''' </summary>
    Private m_helpContextID As Long = 60010002

    ''' <summary>
    ''' Stays -9999 until the first UpdateParameters call sets it to 0. From then on ParameterInfo
    ''' reads the configuration and map names instead of using fixed placeholders.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    Private m_metaDataFile As String = "SetTargetLocations_archydro.xml"

#End Region

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Tool name; it must match the name FullName asks the function factory for.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SetTargetLocations"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Set Target Locations"
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter array in a fixed order: application name, map name, raster workspace,
    ''' vector workspace, completion flag. In the uninitialized phase the first call builds
    ''' placeholders and caches them, and later calls jump to Final to return that cache. Once
    ''' initialized, every call rebuilds the list from the current program manager and document.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            'add parameters to the parameter array
            Dim lIdx As Integer
            Dim lTime1 As Long
            lTime1 = System.DateTime.Now.Ticks
            Try
                'Set up the current MxDocument.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' With a map-attached manager, the project name becomes the element name
                        ' of the manager's current map.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(CType(m_apProgMgr.pMxDoc, IMxDocument), m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf Not m_parametersInit Is Nothing Then
                    GoTo Final
                End If
                'Instantiate an array class.
                Dim parameters As IArray = New ArrayClass


                Dim in_appconfig As IGPParameterEdit3 = New GPParameterClass
                Dim out_Complete As IGPParameterEdit3 = New GPParameterClass
                Dim in_appconfig_domain As IGPCodedValueDomain = New GPCodedValueDomainClass
                Dim in_appconfig_value As IGPString = New GPStringClass
                Dim in_appconfig_default$ = ""

                ' Offers each child of FrameworkConfig as an application choice, except apnconfig
                ' and defaultconfig, which are matched case-insensitively. Only the exact name
                ' HydroConfig becomes the default value.
                If m_iInitTool = 0 AndAlso Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                    Dim modelNode As XmlNode = m_apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//FrameworkConfig")
                    If Not modelNode Is Nothing Then
                        Dim groupNodes As XmlNodeList = modelNode.ChildNodes
                        If Not groupNodes Is Nothing AndAlso groupNodes.Count > 0 Then
                            Dim grpIndex As Integer
                            For grpIndex = 0 To groupNodes.Count - 1

                                Dim grpNode As XmlNode = groupNodes.Item(grpIndex)
                                If Not grpNode.Name.ToLower = "apnconfig" And Not grpNode.Name.ToLower = "defaultconfig" Then
                                    in_appconfig_domain.AddStringCode(grpNode.Name, grpNode.Name)
                                    If grpNode.Name = "HydroConfig" Then
                                        in_appconfig_value.Value = "HydroConfig"
                                    End If
                                End If
                            Next grpIndex
                        End If
                    End If
                End If

                ' When no HydroConfig child was found, HydroConfig is appended to the domain and
                ' the value takes the first code in the domain. For example, with children
                ' ApnConfig and MyConfig, the domain is MyConfig then HydroConfig, and the default
                ' is MyConfig. With no usable children, the default is HydroConfig.
                If in_appconfig_value.Value = "" Then
                    in_appconfig_domain.AddStringCode("HydroConfig", "HydroConfig")
                    in_appconfig_value.Value = in_appconfig_domain.Name(0)
                End If
                Dim inAppConfigDomain As IGPDomain = in_appconfig_domain


                in_appconfig = New GPParameterClass
                With in_appconfig
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = inAppConfigDomain
                    .Value = in_appconfig_value

                End With
                parameters.Add(in_appconfig)

                ' The string variable is reused, now holding the map-name value, and
                ' inAppConfigDomain is pointed at the new map-name domain.
                in_appconfig_value = New GPStringClass
                Dim in_mapname_domain As IGPCodedValueDomain = New GPCodedValueDomainClass
                Dim in_mapname_default$ = ""

                If m_iInitTool = 0 Then
                    If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                        'set the data frames and map names
                        Dim pMxDoc As IMxDocument = ApConfigGP.ApProgMgrInMap.pMxDoc
                        ' Every map in the document becomes a choice, and the document's focus map
                        ' is the default. Without a map-attached manager, or before
                        ' initialization, the only choice is Layers.
                        For lIdx = 0 To pMxDoc.Maps.Count - 1
                            Dim pMap As IMap = pMxDoc.Maps.Item(lIdx)
                            Dim pMapName As String = pMap.Name
                            in_mapname_domain.AddStringCode(pMapName, pMapName)
                        Next lIdx

                        inAppConfigDomain = in_mapname_domain
                        in_appconfig_value.Value = pMxDoc.FocusMap.Name
                    Else
                        in_mapname_domain.AddStringCode("Layers", "Layers")
                        inAppConfigDomain = in_mapname_domain
                        in_appconfig_value.Value = "Layers"
                    End If
                Else
                    in_mapname_domain.AddStringCode("Layers", "Layers")
                    inAppConfigDomain = in_mapname_domain
                    in_appconfig_value.Value = "Layers"
                End If

                in_appconfig = New GPParameterClass
                With in_appconfig
                    .Name = "in_mapname"
                    .DisplayName = "Input Map Name"
                    .DataType = New GPStringTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Value = in_appconfig_value
                    .Domain = inAppConfigDomain
                End With
                parameters.Add(in_appconfig)

                ' Set the Input Raster Location Workspace parameter information.
                Dim in_RasterLocdomain As IGPWorkspaceDomain = New GPWorkspaceDomainClass
                in_RasterLocdomain.AddType(esriWorkspaceType.esriFileSystemWorkspace)
                in_RasterLocdomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)

                Dim in_RasterLoc As IGPParameterEdit3 = New GPParameterClass
                With in_RasterLoc
                    .Name = "in_rasterlocation"
                    .DisplayName = "Input Raster Location Workspace"
                    .DataType = New DEWorkspaceTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = in_RasterLocdomain
                End With
                ' The workspace parameters get an empty workspace value only in the initialized
                ' phase. In the placeholder build they are added without any value.
                If m_iInitTool = 0 Then
                    in_RasterLoc.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                End If
                parameters.Add(in_RasterLoc)
                ' Must equal the position of in_RasterLoc in the array, since Execute reads the
                ' raster path from this index.
                m_rasterlocationIndex = 2
                ' Set the Input Vector Location Workspace parameter information.
                Dim in_VectorLocdomain As IGPWorkspaceDomain = New GPWorkspaceDomainClass
                in_VectorLocdomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                in_VectorLocdomain.AddType(esriWorkspaceType.esriRemoteDatabaseWorkspace)

                Dim in_VectorLoc As IGPParameterEdit3 = New GPParameterClass
                With in_VectorLoc
                    .Name = "in_vectorlocation"
                    .DisplayName = "Input Vector Location Workspace"
                    .DataType = New DEWorkspaceTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = in_VectorLocdomain
                End With
                If m_iInitTool = 0 Then
                    in_VectorLoc.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                End If
                parameters.Add(in_VectorLoc)
                ' Must equal the position of in_VectorLoc in the array.
                m_vectorlocationIndex = 3
                ' Derived Boolean output, starting False. Execute sets it to True.
                out_Complete = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)

                parameters.Add(out_Complete)
                ' Must equal the position of out_Complete in the array.
                m_outputCompleteIndex = 4


                ' Only the placeholder build is cached. Initialized builds are returned fresh on
                ' every call.
                If Not m_iInitTool = 0 Then m_parametersInit = parameters
                Return parameters
            Catch ex As Exception
                ' Any failure while building parameters is logged and Nothing is returned.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            Finally
                ' Runs on every exit, including the jump to Final. It forces a collection and
                ' waits for finalizers, so the runtime wrappers created while building the
                ' parameters are finalized before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
Final:
            ' Reached only through the GoTo in the uninitialized phase, and returns the cached
            ' placeholder list.
            Return m_parametersInit
        End Get
    End Property

    ''' <summary>
    ''' Builds m_parameters lazily and applies UpdateParameters when updateValues is set. It then
    ''' runs the framework's internal validation and lets UpdateMessages adjust the result. If an
    ''' exception occurs, it is logged and the function returns Nothing.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' After UpdateParameters, m_parameters refers to paramvalues itself, so validation
            ' compares the live values against that same array.
            Dim pGpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGpMessages)
            Return pGpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            GoTo Final
        End Try
Final:

    End Function

    ''' <summary>
    ''' Reads the application name, map name and both workspace paths from the parameters. It stores
    ''' each non-empty path in the configuration under the resolved project name, then opens or
    ''' creates the matching workspace. Creation failures are reported with AddError, and an
    ''' exception is reported through the Catch.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim pWsExist As IWorkspace = Nothing
        Dim lTime1 As Long
        lTime1 = System.DateTime.Now.Ticks
        Dim bCreated As Boolean

        Try
            '[in_appconfig]
            Dim pParam As IGPParameter = paramvalues.Element(0) 'in_appconfig
            Dim in_workspaceValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim appConfig As String = in_workspaceValue.GetAsText

            '[in_rasterlocation]
            pParam = CType(paramvalues.Element(m_rasterlocationIndex), IGPParameter)
            Dim out_Value2 As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim out_rasterlocationWorkspace As String = out_Value2.GetAsText

            '[in_vectorlocation]
            pParam = CType(paramvalues.Element(m_vectorlocationIndex), IGPParameter)
            Dim out_Value3 As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim out_vectorlocationWorkspace As String = out_Value3.GetAsText

            ' Get the project name from parameter 1.
            pParam = CType(paramvalues.Element(1), IGPParameter)
            Dim projName As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            m_ahProjName = projName.GetAsText

            'Set new parameter values in configuration node
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                ' When a manager is found in the map, the map chosen in parameter 1 is replaced
                ' by its map element name.
                Dim pChosenMap As IMap = m_apProgMgr.pMap
                Dim pDocMaps As IMaps = CType(m_apProgMgr.pMxDoc, IMxDocument).Maps
                Dim iMapIdx As Integer
                For iMapIdx = 0 To pDocMaps.Count - 1
                    If pDocMaps.Item(iMapIdx).Name = m_ahProjName Then pChosenMap = pDocMaps.Item(iMapIdx)
                Next iMapIdx
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(CType(m_apProgMgr.pMxDoc, IMxDocument), pChosenMap.Name, pChosenMap)
            End If
            ' Locations are written to the configuration only for non-empty paths, and before the
            ' workspaces are checked. So a path is recorded even if its workspace cannot be
            ' created below.
            If Not out_rasterlocationWorkspace = "" Then m_apProgMgr.SetRasterLocation(appConfig, out_rasterlocationWorkspace, m_ahProjName)
            If Not out_vectorlocationWorkspace = "" Then m_apProgMgr.SetVectorLocation(appConfig, out_vectorlocationWorkspace, m_ahProjName)
            'Check to see if the project directory exists.
            If Not out_rasterlocationWorkspace = "" Then
                ' A raster path ending in .gdb is treated as a geodatabase: it is opened as a
                ' vector workspace and created through CreateTargetVectorWorkspace if absent. Any
                ' other path is treated as a raster folder workspace.
                If out_rasterlocationWorkspace.ToLower.EndsWith(".gdb") Then
                    Dim nStr As String() = out_rasterlocationWorkspace.Split(CType("\", Char))
                    Dim bstring As String = out_rasterlocationWorkspace
                    pWsExist = m_apProgMgr.pUtils.OpenVectorWorkSpace(bstring, 0)
                    If pWsExist Is Nothing Then
                        ' Splits at the last backslash. For example, C:\Data\Target.gdb gives the
                        ' name Target.gdb and the parent C:\Data. A path with no backslash gives a
                        ' negative Substring length, which throws and is reported by the Catch.
                        Dim fbName As String = nStr(nStr.Length - 1)
                        bstring = bstring.Substring(0, bstring.Length - nStr(nStr.Length - 1).Length - 1)
                        pWsExist = ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, fbName, bstring, "", Nothing)
                        If pWsExist Is Nothing Then message.AddError(2, "Could not create target raster location " & out_rasterlocationWorkspace)
                    End If
                Else
                    pWsExist = m_apProgMgr.pUtils.OpenRasterWorkspace(out_rasterlocationWorkspace)
                    If pWsExist Is Nothing Then
                        ' bCreated receives the creation result from CreateRasterWorkspace;
                        ' Execute does not read it afterwards.
                        pWsExist = m_apProgMgr.pUtils.CreateRasterWorkspace(out_rasterlocationWorkspace, bCreated)
                        If pWsExist Is Nothing Then message.AddError(2, "Could not create target raster location " & out_rasterlocationWorkspace)
                    End If
                End If
            End If

            If Not out_vectorlocationWorkspace = "" Then
                Dim nStr1 As String() = out_vectorlocationWorkspace.Split(CType("\", Char))
                Dim bstring1 As String = out_vectorlocationWorkspace
                pWsExist = m_apProgMgr.pUtils.OpenVectorWorkSpace(bstring1, 0)
                ' A vector workspace is created only for paths ending in .mdb or .gdb. Any other
                ' path that fails to open is left as is, without an error message.
                If pWsExist Is Nothing AndAlso (out_vectorlocationWorkspace.ToLower.EndsWith(".mdb") Or out_vectorlocationWorkspace.ToLower.EndsWith(".gdb")) Then
                    Dim fbName As String = nStr1(nStr1.Length - 1)
                    ' Same split as the raster case: the last path segment becomes the database
                    ' name and the remainder its parent folder.
                    bstring1 = bstring1.Substring(0, bstring1.Length - nStr1(nStr1.Length - 1).Length - 1)
                    pWsExist = ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, fbName, bstring1, "", Nothing)
                    If pWsExist Is Nothing Then message.AddError(2, "Could not create target vector location " & out_vectorlocationWorkspace)
                End If
            End If
            ' Set complete
            Dim pComplete As IGPParameter = CType(paramvalues.Element(m_outputCompleteIndex), IGPParameter)
            ' The completion flag is set to True even when an AddError above reported a failed
            ' creation. Only an exception skips this line.
            pComplete.Value.SetAsText("True")

        Catch ex As Exception
            message.AddError(2, ex.ToString)
        Finally
            ' Releases the COM reference currently held in pWsExist and logs the elapsed time
            ' measured from lTime1.
            If Not pWsExist Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWsExist)
                pWsExist = Nothing
            End If
            Call ApConfigBasic.write2Log(Me.GetType.Name & ".Execute", False, lTime1)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the function name that the tool's factory issues for SetTargetLocations. That string
    ''' must match Name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'add the FullName
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factoryName.GetFunctionName("SetTargetLocations"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        'set the renderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            'set the help context
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        'set the condition that the function is licensed to execute
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            'get the metadata file name
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Set the custom dialog component ClassID or return Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The members ending in 1 are not bound to IGPFunction2, so only direct callers reach them.
    ''' Each returns Nothing or its type's default value.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return CType(Nothing, IName)
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
            ' CInt(Nothing) is 0.
            Return CInt(Nothing)
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        ' Nothing converted to Boolean is False.
        Return Nothing
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Keeps the live values as m_parameters, then reads the message collection as a single
    ''' message. When that message is an error with code 732, all messages are cleared, so Validate
    ''' returns no error for that case. Failures are logged and otherwise ignored.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
       Try
            m_parameters = paramvalues
            Dim pGpMessage As IGPMessage = Messages
            If pGpMessage.IsError Then
                Select Case pGpMessage.ErrorCode
                    Case 732
                        Messages.Clear()
                End Select
            End If
            GoTo Final
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            GoTo Final
        End Try
Final:
    End Sub

    ''' <summary>
    ''' On the first call only, it switches the tool to the initialized phase and rebuilds the
    ''' parameters from the map and configuration. It then copies those defaults into the dialog's
    ''' values by position. It assumes paramvalues has at least as many elements as the rebuilt
    ''' list.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim iIdx As Integer
            Dim pValueIn As IGPValue
            Dim pValueOut As IGPValue

            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    Dim iCnt As Integer = m_parameters.Count
                    For iIdx = 0 To iCnt - 1
                        Dim pParamOut As IGPParameter3 = CType(paramvalues.Element(iIdx), IGPParameter3)
                        pValueOut = m_gpUtilities.UnpackGPValue(pParamOut)
                        ' Defaults are copied in order only until the first parameter that the user
                        ' gave text. Everything after it is left as is, even if empty. For example,
                        ' if index 0 is empty and index 1 has text, only index 0 is filled.
                        If pValueOut.GetAsText <> "" AndAlso pParamOut.Altered Then Exit For
                        Dim pParamIn As IGPParameter = CType(m_parameters.Element(iIdx), IGPParameter)
                        pValueIn = m_gpUtilities.UnpackGPValue(pParamIn)
                        pValueOut.SetAsText(pValueIn.GetAsText)
                        ' The value must be packed back into the parameter, or the dialog keeps
                        ' the old value.
                        m_gpUtilities.PackGPValue(pValueOut, pParamOut)
                    Next iIdx
                End If
            End If


            ' On every call the live values replace m_parameters, so Validate and Execute-time
            ' state follow the dialog's current values.
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Nothing
    End Function

#End Region

End Class
