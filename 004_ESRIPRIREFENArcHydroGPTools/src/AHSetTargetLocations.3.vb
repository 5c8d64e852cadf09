' Defines a geoprocessing tool that records where a project's raster and vector outputs go and
' makes sure those workspaces exist. ParameterInfo builds four parameters: configuration name, map
' name, raster workspace and vector workspace. It also stores the positions of the two workspace
' parameters, which Execute reads back, so ParameterInfo must have run on the same instance before
' Execute. Validate builds the parameter list once, lets UpdateParameters and UpdateMessages
' replace it with the caller's values, and passes both to the geoprocessing utilities. Execute
' resolves the program manager and project name from the map, stores both locations through the
' manager, then opens or creates each workspace, reporting failures as error messages instead of
' throwing.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ApplicationMgrDB
Imports ApplicationMgr.ApConstants
Imports ApplicationMgr
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog


<Guid("f710baf9-97de-45ba-a203-9f0d4d217dda"), ClassInterface(ClassInterfaceType.None), ComClass(AHSetTargetLocations.ClassId, AHSetTargetLocations.InterfaceId, AHSetTargetLocations.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSetTargetLocations")> _
Public Class AHSetTargetLocations
    Implements IGPFunction2
    'make sure CLSID matches value in Register class if you use ComRegisterFunction
    Public Const ClassId As String = "f710baf9-97de-45ba-a203-9f0d4d217dda"
    Public Const InterfaceId As String = "7b83c91a-4e1c-4a12-a762-b1687a4ec971"
    Public Const EventsId As String = "c5e45561-0aa9-4c0a-b13d-48c47f43b1c9"

    ''' <summary>
    ''' Passed as the node name when looking for a manager in the map; when none is found it is
    ''' overwritten with the value LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Resolved again in both ParameterInfo and Execute, so each call works with the manager
    ''' current at that moment rather than one cached from an earlier call.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' ParameterInfo sets this to the element name of the manager's own map. Execute first sets it
    ''' to the map name chosen by the user, then, when a manager exists, to the element name of that
    ''' chosen map.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced with the caller's value array
    ''' whenever UpdateParameters or UpdateMessages runs.
    ''' </summary>
    Private m_parameters As IArray
    Private Shadows m_gpUtilities As IGPUtilities
    Private Shadows m_geoProcessor As Geoprocessor = New Geoprocessor
    Private Shadows m_metaDataFile As String = "SetTargetLocations_archydro.xml"
    Private Shadows m_helpContextID As Long = 60010002

    ''' <summary>
    ''' Set to 2 only inside ParameterInfo. Until that runs it is 0, and Execute would read the
    ''' configuration parameter in place of the raster location.
    ''' </summary>
    Private m_rasterlocationIndex As Integer

    ''' <summary>
    ''' Set to 3 only inside ParameterInfo, matching the order in which the vector parameter is
    ''' added.
    ''' </summary>
    Private m_vectorlocationIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SetTargetLocations"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Set Target Locations"

        End Get
    End Property

    ''' <summary>
    ''' Builds the parameters in a fixed order (configuration 0, map 1, raster workspace 2, vector
    ''' workspace 3); Execute depends on that order. Any exception yields Nothing instead of a
    ''' partial list.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If Me.m_gpUtilities Is Nothing Then
                    Me.m_gpUtilities = New GPUtilitiesClass
                End If

                'Add in parameters.
                Me.m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the map, a new one loads the tool XML from the application
                ' path, and the project name keeps its previous value.
                If Me.m_apProgMgr Is Nothing Then

                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    m_ahdName = String.Concat(ApConfig.appPath, "ArcHydroTools.xml")
                    m_configNodeName = Me.m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' The project name becomes the element name of the manager's current map, not
                    ' the plain map name.
                    Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New Array
                ' apConfig name 
                Dim codedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                Dim domInput As IGPDomain
                Dim valInput As IGPString = New GPString

                ' get all the configurations from the map
                If Not ApConfigGPNoAHD.ApProgMgrInMap Is Nothing Then

                    ' The configurations are the child nodes of the node this query selects in the
                    ' manager's XML document.
                    Dim xmlNodeBev As MSXML2.IXMLDOMNode = Me.m_apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//")
                    If Not xmlNodeBev Is Nothing Then
                        Dim xmlNodeList As MSXML2.IXMLDOMNodeList = xmlNodeBev.childNodes
                        If Not xmlNodeList Is Nothing Then
                            Dim num As MSXML2.IXMLDOMNode
                            If xmlNodeList.length > 0 Then
                                For i As Integer = 0 To xmlNodeList.length - 1
                                    num = xmlNodeList.Item(i)

                                    ' Node names are compared lowercased, so "ApnConfig" or
                                    ' "DEFAULTCONFIG" are skipped as well. The HydroConfig match
                                    ' below is case-sensitive.
                                    If (Not num.nodeName.ToLower = "apnconfig" And Not num.nodeName.ToLower = "defaultconfig") Then
                                        codedValueDomain.AddStringCode(num.nodeName, num.nodeName)
                                        If (num.nodeName = "HydroConfig") Then
                                            valInput.Value = "HydroConfig"
                                        End If
                                    End If
                                Next i
                            End If

                        End If

                    End If

                End If

                ' When no node named exactly HydroConfig was seen, HydroConfig is appended and the
                ' default becomes the first code in the domain. For example, nodes apnconfig and
                ' MyConfig give codes MyConfig and HydroConfig, so the default is MyConfig. With
                ' no nodes at all, the default is HydroConfig.
                If valInput.Value = "" Then
                    codedValueDomain.AddStringCode("HydroConfig", "HydroConfig")
                    valInput.Value = codedValueDomain.Name(0)
                End If

                domInput = codedValueDomain

                Dim paramInput As IGPParameterEdit3 = New GPParameterClass
                With paramInput
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = domInput
                    .Value = valInput
                End With
                parameters.Add(paramInput)

                ' map name 
                valInput = New GPString
                Dim codedValueDomainMap As IGPCodedValueDomain = New GPCodedValueDomain
                Dim domInputMap As IGPDomain

                ' get all the maps from the map document
                If Not ApConfigGPNoAHD.ApProgMgrInMap Is Nothing Then
                    ' Every map in the document becomes a choice, and the focus map is the default
                    ' value.
                    Dim pMxD As IMxDocument = ApConfigGPNoAHD.ApProgMgrInMap.pMxDoc
                    Dim pMap As IMap
                    Dim mapName As String
                    For i As Integer = 0 To pMxD.Maps.Count - 1
                        pMap = pMxD.Maps.Item(i)
                        mapName = pMap.Name
                        codedValueDomainMap.AddStringCode(mapName, mapName)
                    Next

                    domInputMap = codedValueDomainMap
                    valInput.Value = pMxD.FocusMap.Name
                Else
                    ' Without a manager in the map, the only choice offered is "Layers".
                    codedValueDomainMap.AddStringCode("Layers", "Layers")
                    domInputMap = codedValueDomainMap
                    valInput.Value = "Layers"
                End If

                Dim paramInputMap As IGPParameterEdit3 = New GPParameterClass
                With paramInputMap
                    .Name = "in_mapname"
                    .DisplayName = "Input Map Name"
                    .DataType = New GPStringTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Value = valInput
                    .Domain = domInputMap
                End With
                parameters.Add(paramInputMap)

                'input raster location
                Dim workspaceFactoryB As IGPDomain = New GPWorkspaceDomain
                ' The raster location may be a folder or a local database workspace. Personal .mdb
                ' databases pass this domain but are rejected later in Execute.
                CType(workspaceFactoryB, IGPWorkspaceDomain).AddType(esriWorkspaceType.esriFileSystemWorkspace)
                CType(workspaceFactoryB, IGPWorkspaceDomain).AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)

                Dim paramInputB As IGPParameterEdit3 = New GPParameterClass
                With paramInputB
                    .Name = "in_rasterlocation"
                    .DisplayName = "Input Raster Location Workspace"
                    .DataType = New DEWorkspaceTypeClass
                    .Value = Me.m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = workspaceFactoryB
                End With
                parameters.Add(paramInputB)
                ' Recorded right after the raster parameter is added, so the index equals its
                ' position in the array.
                Me.m_rasterlocationIndex = 2


                'input vector location
                Dim workspaceFactoryF As IGPDomain = New GPWorkspaceDomain
                ' The vector location accepts local and remote database workspaces but not plain
                ' folders.
                CType(workspaceFactoryF, IGPWorkspaceDomain).AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
                CType(workspaceFactoryF, IGPWorkspaceDomain).AddType(esriWorkspaceType.esriRemoteDatabaseWorkspace)

                Dim paramInputF As IGPParameterEdit3 = New GPParameterClass
                With paramInputF
                    .Name = "in_vectorlocation"
                    .DisplayName = "Input Vector Location Workspace"
                    .DataType = New DEWorkspaceTypeClass
                    ' The workspace parameters start with an empty value, so leaving one blank
                    ' makes Execute skip that location.
                    .Value = Me.m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = workspaceFactoryF
                End With
                parameters.Add(paramInputF)
                Me.m_vectorlocationIndex = 3
                Return parameters

            Catch ex As Exception
                'handle the error case 
                Return Nothing
            Finally
                ' Runs after both success and failure, forcing a collection and waiting for
                ' finalizers so COM wrappers created while building the parameters are finalized
                ' before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' On the first call it fills m_parameters from ParameterInfo, which also sets the two index
    ''' fields Execute needs.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If Me.m_parameters Is Nothing Then
                Me.m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters overwrites m_parameters with paramvalues. From then on,
            ' InternalValidate receives the caller's array as both the definitions and the values.
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            Dim gpMessages As IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            ' The messages from InternalValidate are passed through UpdateMessages, which may
            ' clear them, before being returned.
            Me.UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ' After logging, the function returns a message set holding the error.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            ' Any exception is logged and turned into a single error message, so the caller always
            ' gets a message set back.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' The order is: unpack all values, reject a personal-database raster path, resolve the manager
    ''' and project name, store the locations, then open or create the workspaces.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim targetGDB As IWorkspace
        Try
            Dim pGPParameter As IGPParameter
            Dim val1 As IGPValue
            Dim sConfigName As String
            ' Parameter 0 is the configuration name passed to both Set…Location calls.
            pGPParameter = paramvalues.Element(0)
            val1 = Me.m_gpUtilities.UnpackGPValue(pGPParameter)
            sConfigName = val1.GetAsText

            'input raster location
            pGPParameter = paramvalues.Element(Me.m_rasterlocationIndex)
            Dim valinRasterLoc As IGPValue
            valinRasterLoc = m_gpUtilities.UnpackGPValue(pGPParameter)
            Dim inRasterLoc As String
            inRasterLoc = valinRasterLoc.GetAsText
            ' The lowercased .mdb check runs before anything is stored, so a rejected raster path
            ' leaves both locations untouched, even a valid vector one.
            If (inRasterLoc <> "") Then
                If (inRasterLoc.ToLower.EndsWith(".mdb")) Then
                    message.AddError(2, "Raster location can be set only to a directory or a file geodatabase (.gdb).")
                    Exit Sub
                End If
            End If

            'input vector location
            pGPParameter = paramvalues.Element(Me.m_vectorlocationIndex)
            Dim valinVectorLoc As IGPValue
            valinVectorLoc = m_gpUtilities.UnpackGPValue(pGPParameter)
            Dim inVectorLoc As String
            inVectorLoc = valinVectorLoc.GetAsText

            'project name
            pGPParameter = paramvalues.Element(1)
            Dim val2 As IGPValue
            val2 = Me.m_gpUtilities.UnpackGPValue(pGPParameter)
            Me.m_ahProjName = val2.GetAsText

            ' When a manager is found in the map, the project name read from parameter 1 is
            ' replaced by the element name of the map it names.
            Me.m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            If Me.m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                m_ahdName = String.Concat(ApConfig.appPath, "ArcHydroTools.xml")
                m_configNodeName = Me.m_apProgMgr.LoadXml(m_ahdName)
            Else
                ' Starts from the manager's current map and switches to the last map whose name
                ' equals the chosen one. If no name matches, the manager's map is used.
                Dim pChosenMap As IMap = Me.m_apProgMgr.pMap
                For i As Integer = 0 To Me.m_apProgMgr.pMxDoc.Maps.Count - 1
                    If Me.m_apProgMgr.pMxDoc.Maps.Item(i).Name = Me.m_ahProjName Then pChosenMap = Me.m_apProgMgr.pMxDoc.Maps.Item(i)
                Next
                Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, pChosenMap.Name, pChosenMap)
            End If


            ' Both locations are stored before their workspaces are opened or created, so a
            ' location stays recorded even when creation fails and an error is added.
            If inRasterLoc <> "" Then
                Me.m_apProgMgr.SetRasterLocation(sConfigName, inRasterLoc, m_ahProjName)
            End If
            If inVectorLoc <> "" Then
                Me.m_apProgMgr.SetVectorLocation(sConfigName, inVectorLoc, m_ahProjName)
            End If

            If inRasterLoc <> "" Then
                ' A raster path ending in .gdb is treated as a file geodatabase and opened with
                ' the vector workspace call.
                If inRasterLoc.EndsWith(".gdb") Then
                    Dim separator As String = "\"
                    Dim outGDBpartsArr As String()
                    outGDBpartsArr = inRasterLoc.Split(separator.ToCharArray())

                    Dim sDir As String = inRasterLoc
                    targetGDB = Me.m_apProgMgr.pUtils.OpenVectorWorkSpace(sDir, 0)
                    If targetGDB Is Nothing Then
                        ' The last backslash-separated part is the database name, and sDir is what
                        ' precedes it, minus the separator. For "C:\data\out.gdb" (15 characters),
                        ' the parts are "C:", "data" and "out.gdb", so sDir is the first 15 − 7 −
                        ' 1 = 7 characters, "C:\data". A path with no backslash gives a negative
                        ' length, Substring throws, and the catch reports it.
                        Dim outGDBname As String = outGDBpartsArr(outGDBpartsArr.Length - 1)
                        sDir = sDir.Substring(0, sDir.Length - outGDBpartsArr(outGDBpartsArr.Length - 1).Length - 1)
                        targetGDB = ApConfigGPNoAHD.CreateTargetVectorWorkspace(Me.m_apProgMgr, outGDBname, sDir, "", Nothing)
                        If targetGDB Is Nothing Then  ' it means we cannot create the .gdb
                            message.AddError(2, "Could not create target raster location " & inRasterLoc)
                        End If
                    End If
                Else
                    ' Any other raster path is treated as a raster workspace, such as a folder,
                    ' and is created when it cannot be opened.
                    targetGDB = Me.m_apProgMgr.pUtils.OpenRasterWorkspace(inRasterLoc)
                    If targetGDB Is Nothing Then
                        targetGDB = Me.m_apProgMgr.pUtils.CreateRasterWorkspace(inRasterLoc, False)
                        If targetGDB Is Nothing Then  ' it means we cannot create the workspace
                            message.AddError(2, "Could not create target raster location " & inRasterLoc)
                        End If
                    End If
                End If
            End If

            ' Runs independently of the raster branch, so one error from the raster step does not
            ' stop the vector workspace from being attempted.
            If inVectorLoc <> "" Then
                Dim separator As String = "\"
                Dim outGDBpartsArr As String()
                outGDBpartsArr = inVectorLoc.Split(separator.ToCharArray())

                Dim sDir As String = inVectorLoc
                ' Releases the raster workspace first, because this variable is reused for the
                ' vector workspace.
                If Not targetGDB Is Nothing Then
                    Marshal.ReleaseComObject(targetGDB)
                    targetGDB = Nothing
                End If
                targetGDB = Me.m_apProgMgr.pUtils.OpenVectorWorkSpace(sDir, 0)
                If targetGDB Is Nothing Then
                    ' Creation is attempted only for paths ending in .mdb or .gdb
                    ' (case-insensitive). Any other path that cannot be opened is left without a
                    ' workspace and without a message.
                    If inVectorLoc.ToLower.EndsWith(".mdb") Or inVectorLoc.ToLower.EndsWith(".gdb") Then
                        Dim outGDBname As String = outGDBpartsArr(outGDBpartsArr.Length - 1)
                        sDir = sDir.Substring(0, sDir.Length - outGDBpartsArr(outGDBpartsArr.Length - 1).Length - 1)
                        targetGDB = ApConfigGPNoAHD.CreateTargetVectorWorkspace(Me.m_apProgMgr, outGDBname, sDir, "", Nothing)
                        If targetGDB Is Nothing Then  ' it means we cannot create the .gdb
                            message.AddError(2, "Could not create target vector location " & inVectorLoc)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are reported as one error containing the full exception text, and the
            ' Finally block still releases any open workspace.
            message.AddError(2, ex.ToString)
        Finally
            ' Raster and vector handling share this variable; the raster workspace is released
            ' before the vector one is assigned, and the workspace assigned last is released here.
            If Not targetGDB Is Nothing Then
                Marshal.ReleaseComObject(targetGDB)
                targetGDB = Nothing
            End If
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Builds the name through the tool's function factory using the same string that Name
            ' returns.
            Dim AHfunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return AHfunctionFactory.GetFunctionName("SetTargetLocations")
        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Returns the context ID stored in the field, with no lookup.
            HelpContext = Me.m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function


    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' Returns the metadata file name held in the field, not a computed path.
            Return Me.m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get

        End Get
    End Property



    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function


    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get

        End Get
    End Property


    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

        End Get
    End Property

    ''' <summary>
    ''' Replaces m_parameters with the caller's values, then clears every message when the object,
    ''' read as a single message, is an error with code 732.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            'Initialize the variables.
            m_parameters = paramvalues

            Dim message As IGPMessage = CType(Messages, IGPMessage)
            ' Only that one error code triggers the clear. Other errors and warnings from
            ' InternalValidate are returned unchanged.
            If (message.IsError AndAlso message.ErrorCode = 732) Then
                Messages.Clear()
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the caller's values in m_parameters. No parameter value or domain is changed
    ''' here.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'Initialize the variables.
            m_parameters = paramvalues

        Catch ex As Exception
            ' Logging keeps an exception here from reaching Validate, which would otherwise
            ' replace the validation messages with its own error.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate


    End Function

End Class
