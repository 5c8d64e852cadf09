' Wraps ArcHydroOp.RunRAS as a geoprocessing tool with one required .prj input and two derived
' outputs: a completion flag and an .sdf path. ParameterInfo builds the parameter list and records
' each parameter's position in the index fields, and Execute uses those positions to read the
' input and write the outputs. ParameterInfo and Execute each find the ApProgworkMgr held for the
' map, or load a new one from ArcHydroTools.xml, and they share m_configNodeName between calls.
' Validate builds the parameter list once, caches it in m_parameters and passes the checking to
' the GP utilities.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports System.Core
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto

Public Class AHRunRAS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Created only inside the initialization block of ParameterInfo; Validate uses it to check
    ''' values and Execute uses it to unpack them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2

    ''' <summary>
    ''' Filled by the first Validate call, so later validations reuse the same definitions instead
    ''' of rebuilding them.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RunRAS_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext as the topic id within arc_hydro_toolbox.chm.
    ''' </summary>
    Private m_helpContextID As Long = 60060304
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath; set only when no manager is found in
    ''' the map and one must be loaded from that file.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name fetched when an existing manager is found for the current map.
    ''' </summary>
    Private m_ahProjName As String

    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; it is passed back to GetProgMgrInMap on later lookups, and
    ''' stays Nothing until a load has happened.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array built by ParameterInfo, used by Execute to index paramvalues, so they
    ''' must match the Add order: 0 for the .prj input, 1 for the completion flag, 2 for the SDF
    ''' path.
    ''' </summary>
    Private m_rasFileIndex, m_outputCompleteIndex, m_outputSDFIndex As Integer
    ''' <summary>
    ''' Gate for the initialization block in ParameterInfo. It starts at -9999, so the first read
    ''' skips the block; the Finally then sets it to 0, so every later read runs the block.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
#Region "Arctoolbox related function"
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "RunRAS"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Run RAS"
        End Get
    End Property

    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Resolves the tool's name object through the toolbox factory with the key "RunRAS",
            ' the same string that Name returns.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName("RunRAS")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If Me.m_iInitTool = 0 Then
                    If Me.m_gpUtilities Is Nothing Then Me.m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                    ' Looks for a program manager already held for the map under the stored node
                    ' name; Nothing means one has to be built from the config file.
                    Me.m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                    If Me.m_apProgMgr Is Nothing Then
                        Me.m_apProgMgr = New ApProgworkMgr
                        ' Falls back to a fresh manager loaded from ArcHydroTools.xml in the
                        ' application folder, and keeps the node name that LoadXml returns so the
                        ' next lookup can find it.
                        Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        'set the configure file content under the config node xml file name
                        Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
                    Else
                        ' When a manager is found, only the current map's element name is read
                        ' from its document and map.
                        Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                    End If
                End If

                Dim paraList As IArray = New ArrayClass
                Dim gpParam As IGPParameterEdit3 = New GPParameterClass
                Dim gpParam1 As IGPParameterEdit3 = New GPParameterClass
                Dim dmFileBound As IGPFileDomain = New GPFileDomainClass
                ' Restricts the input file choice to the .prj extension.
                dmFileBound.AddType("prj")
                gpParam = ApConfigGP.GetGPParameterFile(dmFileBound, "", "input_rasfile", "Input RAS File (Current plan will be run!)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraList.Add(gpParam)
                Me.m_rasFileIndex = 0

                ' The derived flag is filled by Execute rather than by the user: "True" when
                ' RunRAS leaves no error text, otherwise "False".
                gpParam1 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paraList.Add(gpParam1)
                Me.m_outputCompleteIndex = 1
                Dim dm2DBound As IGPFileDomain = New GPFileDomainClass
                dm2DBound.AddType("sdf")
                ' Derived .sdf output. Execute sets it to the path that RunRAS reports, or to an
                ' empty string on failure.
                gpParam1 = ApConfigGP.GetGPParameterFile(dm2DBound, "", "output_sdffile", "Output SDF File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paraList.Add(gpParam1)
                Me.m_outputSDFIndex = 2

                ' If anything above throws, the Catch only logs the error, so the property returns
                ' Nothing.
                Return paraList
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs on success and on failure alike. It arms initialization for the next read
                ' and forces a full collection with pending finalizers, so each read waits for
                ' finalization to finish.
                Me.m_iInitTool = 0
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The m_gpUtilities used below is created only by an initializing read of
            ' ParameterInfo, which is the second or any later read.
            If Me.m_parameters Is Nothing Then Me.m_parameters = Me.ParameterInfo

            If updateValues = True Then UpdateParameters(paramvalues, envMgr)

            ' Checks paramvalues against the cached parameter definitions and gathers the
            ' resulting messages, which are returned to the framework.
            Dim messages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error with code 2 and the exception message, so the
            ' framework receives messages instead of an exception.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Not Messages.IsError Then
                'nothing to do here for checking 
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim debuglevel As Integer
        Dim gpParam As IGPParameter
        Dim outMess As String
        Dim outComplete As String
        Dim sdfFile As String
        Try
            ' Execute repeats the manager lookup itself, so it does not depend on ParameterInfo
            ' having run its initialization block.
            Me.m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            If Me.m_apProgMgr Is Nothing Then
                Me.m_apProgMgr = New ApProgworkMgr
                Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                'set the configure file content under the config node xml file name
                Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
            Else
                Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
            End If
            debuglevel = ApConfigBasic.ProgDebugLevel
            gpParam = paramvalues.Element(Me.m_rasFileIndex)
            ' GetAsText on the unpacked value gives the .prj path that is handed to RunRAS.
            Dim projFile = m_gpUtilities.UnpackGPValue(gpParam)
            ' The debug level, cancel tracker and message list are passed through. Afterwards
            ' outComplete is read as error text, where empty means success, and sdfFile is read as
            ' the produced .sdf path.
            outMess = ArcHydroOp.RunRAS(projFile.GetAsText, debuglevel, trackcancel, message, outComplete, sdfFile)
            Dim gpParamOutComplete, gpParamOutSDF As IGPParameter
            gpParamOutComplete = paramvalues.Element(Me.m_outputCompleteIndex)
            gpParamOutSDF = paramvalues.Element(Me.m_outputSDFIndex)
            ' Example: an error text sets the flag to "False", clears the SDF output so no earlier
            ' path remains, and adds the text as error code 2. An empty string sets "True" and
            ' publishes sdfFile.
            If outComplete <> "" Then
                gpParamOutComplete.Value.SetAsText("False")
                gpParamOutSDF.Value.SetAsText("")
                message.AddError(2, outComplete)
            Else
                gpParamOutComplete.Value.SetAsText("True")
                gpParamOutSDF.Value.SetAsText(sdfFile)
            End If

            ' Informational text is added whether or not the run reported an error.
            If outMess <> "" Then
                message.AddMessage(outMess)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' Unlike Validate, this adds the full exception text, including the stack trace, to
            ' the tool messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
#End Region

End Class
