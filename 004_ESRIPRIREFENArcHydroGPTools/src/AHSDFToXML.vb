' Wraps ArcHydroOp.RunSDFToXML as a geoprocessing tool that converts a chosen .sdf file into a
' .xml file named by the user and reports a derived completion flag. ParameterInfo builds three
' parameters and records their positions in index fields, which Execute uses to read both file
' paths and write the flag. Before each run, Execute finds the ApProgworkMgr held for the map or
' loads a new one from ArcHydroTools.xml, keeping the returned node name for later lookups.
' Validate caches the parameter list on first use and passes the checking to the GP utilities.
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

Public Class AHSDFToXML
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Created only inside the initialization block of ParameterInfo; Validate checks values
    ''' through it and Execute unpacks both file parameters through it.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2

    ''' <summary>
    ''' Filled by the first Validate call and reused by every later validation.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "SDFtoXML_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext as the topic id within arc_hydro_toolbox.chm.
    ''' </summary>
    Private m_helpContextID As Long = 600603205
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no manager exists for the map and one is
    ''' loaded from disk.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml and passed back to GetProgMgrInMap on later lookups; it is
    ''' Nothing until a load has happened.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array built by ParameterInfo: 0 for the .sdf input, 1 for the .xml output,
    ''' 2 for the flag. This order differs from the RAS tool, where the flag sits at index 1.
    ''' </summary>
    Private m_sdfFileIndex, m_outputCompleteIndex, m_outputxmlIndex As Integer
    ''' <summary>
    ''' Gate for the initialization block in ParameterInfo. Its starting value of -9999 makes the
    ''' first read skip the block; the Finally sets it to 0, so later reads run it.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
#Region "Arctoolbox related function"
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "SDFToXML"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "SDF to XML"
        End Get
    End Property

    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up the tool's name object with the key "SDFToXML", matching the string
            ' returned by Name.
            Return factory.GetFunctionName("SDFToXML")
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
                    ' Reuses a manager already held for the map under the stored node name when
                    ' one exists.
                    Me.m_apProgMgr = ApConfigGP.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                    If Me.m_apProgMgr Is Nothing Then
                        Me.m_apProgMgr = New ApProgworkMgr
                        ' No manager was found, so a new one is loaded from ArcHydroTools.xml in
                        ' the application folder; the node name it returns is stored for the next
                        ' lookup.
                        Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        'set the configure file content under the config node xml file name
                        Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
                    Else
                        ' When a manager exists, only the current map's element name is read from
                        ' it.
                        Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                    End If
                End If

                Dim paraList As IArray = New ArrayClass
                Dim gpParam As IGPParameterEdit3 = New GPParameterClass
                Dim gpParam1 As IGPParameterEdit3 = New GPParameterClass
                Dim dmFileBound As IGPFileDomain = New GPFileDomainClass
                ' Limits the input choice to the .sdf extension.
                dmFileBound.AddType("sdf")
                gpParam = ApConfigGP.GetGPParameterFile(dmFileBound, "", "input_sdffile", "Input SDF File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraList.Add(gpParam)
                Me.m_sdfFileIndex = 0

                Dim dmFileBound1 As IGPFileDomain = New GPFileDomainClass
                ' The XML output is Required rather than Derived, so the user must name the target
                ' file before validation passes; only the .xml extension is offered.
                dmFileBound1.AddType("xml")
                gpParam1 = ApConfigGP.GetGPParameterFile(dmFileBound1, "", "out_xml_file", "Output XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paraList.Add(gpParam1)
                Me.m_outputxmlIndex = 1
                ' The derived flag is appended last, at index 2, and is written only by Execute.
                gpParam1 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paraList.Add(gpParam1)
                Me.m_outputCompleteIndex = 2
                ' If anything above throws, the Catch logs the error and the property returns
                ' Nothing.
                Return paraList
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Runs on every read, including failed ones. It arms initialization for the next
                ' read and forces a garbage collection that waits for pending finalizers.
                Me.m_iInitTool = 0
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' m_gpUtilities, used next, exists only after an initializing read of ParameterInfo,
            ' meaning the second or any later read.
            If Me.m_parameters Is Nothing Then Me.m_parameters = Me.ParameterInfo

            If updateValues = True Then UpdateParameters(paramvalues, envMgr)

            ' Checks paramvalues against the cached parameter definitions; the collected messages
            ' are returned unchanged.
            Dim messages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Turns any exception into one error with code 2 and the exception message instead of
            ' throwing.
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
        Dim gpParam, gpParamxmlFile As IGPParameter
        Dim paraValue, paraValueXMLFile As IGPValue
        Try
            ' The lookup is repeated here so that a run has a manager whether or not ParameterInfo
            ' ever initialized.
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
            gpParam = paramvalues.Element(Me.m_sdfFileIndex)
            ' The unpacked value's text is the .sdf path.
            paraValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParamxmlFile = paramvalues.Element(Me.m_outputxmlIndex)
            ' The unpacked value's text is the target .xml path chosen by the user.
            paraValueXMLFile = m_gpUtilities.UnpackGPValue(gpParamxmlFile)

            Dim outComplete As String
            ' Both paths go to RunSDFToXML as text together with the debug level, cancel tracker
            ' and message list. Only outComplete is read back, with empty meaning success; no
            ' informational text is returned, unlike the RAS tool.
            ArcHydroOp.RunSDFToXML(paraValue.GetAsText, paraValueXMLFile.GetAsText, debuglevel, trackcancel, message, outComplete)
            Dim gpParamOutComplete As IGPParameter
            gpParamOutComplete = paramvalues.Element(Me.m_outputCompleteIndex)
            ' Example: error text "x" sets the flag to "False" and adds "x" as error code 2; an
            ' empty string sets the flag to "True".
            If outComplete <> "" Then
                gpParamOutComplete.Value.SetAsText("False")
                message.AddError(2, outComplete)
            Else
                gpParamOutComplete.Value.SetAsText("True")
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' Adds the full exception text, including the stack trace, to the tool messages after
            ' writing it to the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
#End Region

End Class
