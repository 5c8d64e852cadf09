' Exposes a geoprocessing tool that exports GIS data to an XML file, driven by a user-chosen
' application name and an export control XML file. ParameterInfo reads the configured applications
' from the project configuration and builds four parameters. It also fills a name-to-folder table
' that Execute later reads, so both must run on the same instance. Validate checks the values with
' the GP utilities. Execute writes a temporary control file that carries the application's folder,
' runs the exporter on it, relays the exporter's messages and sets the completion flag on success.
' The IGPFunction members suffixed with 1 only return default values.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Exporter
Imports ESRI.PRIREFEN.GISXDE.Message
Imports ESRI.PRIREFEN.GISXDE.Config
Imports ESRI.PRIREFEN.GISXDE.GxWsCollectionExportAdapters
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.ArcGIS.ADF


Imports System
Imports System.Diagnostics
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports System.Windows.Forms

''' <summary>
''' XML Export
''' </summary>
<ComClass("606d9b6b-48de-452b-9878-3c85e7b5a08c", "934334f2-b0d5-494e-85a9-765360e6d936", "b2c5facb-3a9d-4e2c-a792-9b64d78d0269"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeExport")> _
Public Class AHXMLExchangeExport
    Implements IGPFunction2
#Region "Class Member Variables"

    ''' <summary>
    ''' Metadata file name returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToXML_archydro.xml"
    ''' <summary>
    ''' Stored as Long, but HelpContext returns Integer; 60070001 is below 2147483647, so the
    ''' narrowing conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60070001

    ''' <summary>
    ''' Parameter array used by Validate and Execute for InternalValidate. Validate fills it from
    ''' ParameterInfo when it is still Nothing, and UpdateParameters replaces it with the current
    ''' values.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created only inside an initializing ParameterInfo call, and used afterwards by Validate and
    ''' Execute.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Maps an application name (first attribute of each PRIREFENApps child node) to its folder (second
    ''' attribute). ParameterInfo fills it and Execute reads it.
    ''' </summary>
    Private m_prirefenAppsHash As New System.Collections.Hashtable
    ''' <summary>
    ''' Kept as a field, so application names added by earlier ParameterInfo calls stay in the
    ''' domain; each name serves as both code and label.
    ''' </summary>
    Private m_gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomainClass

    Dim m_apProgMgr As ApProgworkMgr   'handles communication to the configuration file
    Dim m_configNodeName As String     'name of the xml file used for project setup
    Private m_ahdName As String        'name of the xml file with function configuration

    ''' <summary>
    ''' Starts at -9999 and is set to 0 in ParameterInfo's Finally, so only calls after the first
    ''' one load the configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999 'to decide if GP function initialization is needed
    Dim m_cHelp As ApHelp       'to support context sensitive help

#End Region

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Also used by FullName as the key for the factory lookup.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ExportToXML"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Export GIS Data to XML"
        End Get
    End Property

    ''' <summary>
    ''' Builds four parameters in a fixed order: application name, control file, output XML file and
    ''' derived completion flag. Execute and Validate read values by these positions, so the order
    ''' must not change.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim [paramArray] As IArray = Nothing
            Dim nParNode As XmlNode
            Dim aParamNode As XmlNode

            Try
                ' On the first call the flag is still -9999, so this block and the application
                ' lookup below are skipped, and the domain may still be empty.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass()
                    End If

                    'needed to initialize environment 
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    ' When no program manager is found, ArcHydroTools.xml is loaded from the
                    ' application path, and LoadXml supplies the node name used for the lookups
                    ' below.
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApFramework.ApProgworkMgr()
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    End If
                End If

                Dim gpFileDomain As IGPFileDomain
                Dim paramFLAPPName As IGPString
                Dim I As Integer

                [paramArray] = New ESRI.ArcGIS.esriSystem.Array
                'Application
                Dim paramVD_Application As IGPDomain
                'input export control file
                Dim param_input_export_controlfile As IGPParameterEdit3 = New GPParameter
                'output export xml file
                Dim param_output_export_xmlfile As IGPParameterEdit3 = New GPParameter

                'Control file for export
                gpFileDomain = New GPFileDomain
                ' One file domain accepting only .xml is shared by the control-file and
                ' output-file parameters.
                gpFileDomain.AddType("xml")
                paramFLAPPName = New GPString
                ' Default application value; it is set even when the domain has no entries yet.
                paramFLAPPName.Value = "ArcHydro"

                'add the configured applications
                '0. get configuration file
                If m_iInitTool = 0 Then
                    nParNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PRIREFENApps", "PRIREFENApps", "", "")

                End If

                ' nParNode is declared without a value, so it remains Nothing on the first call
                ' and no applications are added.
                If nParNode IsNot Nothing Then
                    For I = 0 To nParNode.ChildNodes.Count - 1
                        aParamNode = nParNode.ChildNodes.Item(I)
                        ' Only element children count, so comments and whitespace nodes are
                        ' skipped. Each element is read as attribute 0 = name and attribute 1 =
                        ' folder. The ContainsKey test stops repeated calls from adding the same
                        ' name twice to the table and the domain.
                        If aParamNode.NodeType = XmlNodeType.Element AndAlso Not m_prirefenAppsHash.ContainsKey(aParamNode.Attributes(0).Value) Then
                            m_prirefenAppsHash.Add(aParamNode.Attributes(0).Value, aParamNode.Attributes(1).Value)
                            m_gpCodedValueDomain.AddStringCode(aParamNode.Attributes(0).Value, aParamNode.Attributes(0).Value)
                        End If

                    Next
                End If

                paramVD_Application = m_gpCodedValueDomain

                '0. application
                param_input_export_controlfile = New GPParameter
                With param_input_export_controlfile
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = paramVD_Application
                    .Value = paramFLAPPName
                End With
                ' Index 0, read by Execute as the application name.
                [paramArray].Add(param_input_export_controlfile)

                '1. input export control file
                param_input_export_controlfile = ApConfigGP.GetGPParameterFile(DirectCast(gpFileDomain, ESRI.ArcGIS.Geodatabase.IGPDomain), "", "input_export_controlfile", _
                                                                    "Input Export Control XML File", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                    esriGPParameterType.esriGPParameterTypeRequired)
                ' Index 1, the control file, which Execute checks for existence.
                [paramArray].Add(param_input_export_controlfile)

                '2. output export xml file
                param_output_export_xmlfile = ApConfigGP.GetGPParameterFile(DirectCast(gpFileDomain, ESRI.ArcGIS.Geodatabase.IGPDomain), "", "output_export_xmlfile", _
                                                                    "Output Export XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                    esriGPParameterType.esriGPParameterTypeRequired)
                ' Index 2, the path the exporter writes to.
                [paramArray].Add(param_output_export_xmlfile)

                '3. output complete
                param_output_export_xmlfile = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", _
                                                    "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                    esriGPParameterType.esriGPParameterTypeDerived)
                ' Index 3, a derived output that Execute sets to True only after a successful
                ' export; the output variable is reused here for it.
                [paramArray].Add(param_output_export_xmlfile)

                'to Parameters
                Return [paramArray]

            Catch ex As Exception
                ' After logging, the property ends without a Return, so the caller receives
                ' Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Set in Finally, so even a failed first call lets the next call load the
                ' configuration.
                m_iInitTool = 0
                ' Forces a collection and waits for finalizers, so released COM wrappers are
                ' finalized before the tool continues.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Fetches the parameters on first use and stores current values when asked. It then runs the
    ''' framework's internal validation and lets UpdateMessages adjust the result; any exception
    ''' becomes a single error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                ' UpdateParameters stores paramvalues in m_parameters, so the validation below
                ' runs against the current values.
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            ' Depends on m_gpUtilities having been created by an initializing ParameterInfo call.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Me.UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessages
            ' The exception message is returned as an error with code 2 instead of being thrown to
            ' the framework.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

    ''' <summary>
    ''' Runs the export in stages. Each failure adds an error and uses Exit Try, which still runs
    ''' Finally to delete the temporary control file.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim gxdeExporter As GDEExporter = Nothing

        Dim inApplication As IGPValue = Nothing
        Dim appName As String
        Dim appFolder As String
        Dim inFlControlText As IGPValue = Nothing
        Dim controlFile As String
        Dim outExportXMLText As IGPValue = Nothing
        Dim exportXMLFile As String
        Dim tempControlFile As String = Nothing

        Dim gxdeApp As GXDE = Nothing

        Try
            'load param values
            Dim iResult As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim ipGPParam As IGPParameter
            ' The indexes 0 to 2 follow the order built in ParameterInfo.
            ipGPParam = paramvalues.Element(0) 'input_appconfig
            inApplication = m_gpUtilities.UnpackGPValue(ipGPParam)
            ipGPParam = paramvalues.Element(1) 'input_export_controlfile
            inFlControlText = m_gpUtilities.UnpackGPValue(ipGPParam)
            ipGPParam = paramvalues.Element(2) 'output_export_xmlfile
            outExportXMLText = m_gpUtilities.UnpackGPValue(ipGPParam)

            appName = inApplication.GetAsText
            ' Hashtable returns Nothing for a missing key, so the name must be one that
            ' ParameterInfo loaded into this instance.
            appFolder = m_prirefenAppsHash(appName)

            controlFile = inFlControlText.GetAsText
            exportXMLFile = outExportXMLText.GetAsText

            'check input file existing
            If Not File.Exists(controlFile) Then
                ' Exit Try happens before tempControlFile is assigned, so Finally has no file to
                ' delete.
                message.AddError(2, controlFile & " does not exist!")
                Exit Try
            End If

            'create a temp.Export control xml file
            tempControlFile = Path.GetTempPath & ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName() & ".xml"
            ' The temporary name combines the system temp folder with a generated base name and
            ' the .xml extension.
            message.AddMessage("Creating temporary modified control file " + tempControlFile + "...")

            Dim msgDetail As String
            ' Writes a copy of the control file adjusted with the application folder. A False
            ' result turns msgDetail into an error; on success any non-empty msgDetail is passed
            ' on as a warning.
            If Not ApConfigGP.UpdateExportControlConfig(controlFile, tempControlFile, appFolder, msgDetail) Then
                message.AddError(2, msgDetail)
                Exit Try
            Else
                If msgDetail <> "" Then
                    message.AddWarning(msgDetail)
                End If
            End If


            gxdeApp = New GXDE
            gxdeExporter = gxdeApp.newGDEExporter()

            ' The exporter is configured from the temporary copy, never from the user's original
            ' file.
            gxdeExporter.LoadConfigurationPath(tempControlFile)

            Dim j As Integer = 0
            ' Messages produced while loading are relayed as plain messages, whatever their type.
            If Not gxdeExporter.Messages Is Nothing AndAlso gxdeExporter.Messages.Count > 0 Then
                For j = 0 To gxdeExporter.Messages.Count - 1
                    message.AddMessage(gxdeExporter.Messages(j).Message.ToString())
                Next
            End If

            If (Not gxdeExporter.IsIntialized) Then
                message.AddError(2, "Exporter has not been properly initialized. Review the modified control file " + tempControlFile + ".")
                ' Clearing the path keeps Finally from deleting the file, so it stays on disk for
                ' the review the error asks for.
                tempControlFile = Nothing
                Exit Try
            End If

            Dim msgs As GDEMsgs
            'Open and prepare data source (collect or create layer names) for provided workspaces.
            'If it is a GxDE geodatabase workspace and cannot upgrade the schema, the process will be aborted.
            GxDEWSExportUtil.PrepareGxdeWorkspaces(gxdeExporter.GDEWSExports)

            ' Export the data.
            If Not gxdeExporter.Export(exportXMLFile) Then
                ' On failure each exporter message is relayed with its own severity; types other
                ' than error, warning and message are dropped.
                msgs = gxdeExporter.Messages()
                Dim k As Integer
                Dim v As GDEMsg
                For k = 0 To msgs.Count - 1
                    v = msgs(k)
                    If v.Type = GDEMessageType.typeError Then
                        message.AddError(2, v.Message)
                    ElseIf v.Type = GDEMessageType.typeWarning Then
                        message.AddWarning(v.Message)
                    ElseIf v.Type = GDEMessageType.typeMessage Then
                        message.AddMessage(v.Message)
                    End If
                Next
                Exit Try
            Else
                ' Sets the derived completion flag at index 3 only on the success path.
                ipGPParam = paramvalues.Element(3)
                ipGPParam.Value.SetAsText("True")

            End If
        Catch ex As Exception
            ' The full exception text, including the stack, is reported as an error.
            message.AddError(2, ex.ToString)
        Finally
            gxdeExporter = Nothing
            gxdeApp = Nothing
            ' Removes the temporary file unless it was never created or was kept for review above.
            If tempControlFile IsNot Nothing AndAlso File.Exists(tempControlFile) Then
                File.Delete(tempControlFile)
            End If
            ' Waits for finalizers after the exporter references are dropped, so their COM objects
            ' can be released.
            System.GC.WaitForPendingFinalizers()

        End Try

    End Sub

    ''' <summary>
    ''' Resolves this tool's function name through the ArcHydro function factory, using the value
    ''' from Name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryName.GetFunctionName(Name)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Long help context as Integer, which is safe for the value set above.
    ''' </summary>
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
    ''' The tool reports itself as licensed in all cases.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Returns Nothing, so no custom dialog class is named for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This and the other members suffixed with 1 implement IGPFunction and return their variables'
    ''' default values: Nothing, 0 or False.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Dim dialogMoniker As ESRI.ArcGIS.esriSystem.UID
            Return dialogMoniker
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Dim name As String
            Return name
        End Get
    End Property

    ''' <summary>
    ''' Legacy execute entry point with an empty body; all export work is in the IGPFunction2
    ''' Execute.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim name As ESRI.ArcGIS.esriSystem.IName
            Return name
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Dim renderer As Object
        Return renderer
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Dim id As Integer
            Return id
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Dim file As String
            Return file
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Dim licensed As Boolean
        Return licensed
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Dim file As String
            Return file
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Dim name As String
            Return name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim array As ESRI.ArcGIS.esriSystem.IArray
            Return array
        End Get
    End Property

    ''' <summary>
    ''' Casts the message list to a single message and returns early when it reports an error. No
    ''' other step follows, so the messages pass through unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim myMessages As IGPMessage = Messages
            If myMessages.IsError Then Exit Sub
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the stored parameter array with the values being validated; errors are logged and
    ''' not rethrown.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing, since the legacy validation is not used; Validate holds the real checks.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim iResult As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return iResult
    End Function


End Class
