' Defines a geoprocessing tool that exports GIS data to an XML file, driven by an export control
' file and an application chosen from a configured list. Reading ParameterInfo loads the
' application entries from ArcHydroTools.xml, fills a keyword-to-text table and a coded-value
' domain, and returns four parameters in a fixed order. Execute reads that same order, looks up
' the chosen keyword's text, and has UpdateExportControlConfig write a modified copy of the
' control file to the temp folder. It then loads a GXDE exporter from that copy, prepares its
' workspaces, exports, and relays the exporter's messages. Execute depends on ParameterInfo having
' filled the table earlier on the same instance, and on Validate or UpdateParameters having set
' m_parameters.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.GISXDE
Imports System.IO
<ClassInterface(ClassInterfaceType.None), _
Guid("606d9b6b-48de-452b-9878-3c85e7b5a08c"), _
ComClass("606d9b6b-48de-452b-9878-3c85e7b5a08c", _
     "934334f2-b0d5-494e-85a9-765360e6d936", _
     "b2c5facb-3a9d-4e2c-a792-9b64d78d0269"), _
     ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeExport")> _
Public Class AHXMLExchangeExport
    Implements IGPFunction2
#Region "module level field"
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "ExportToXML_archydro.xml"
    ''' <summary>
    ''' Declared Long but handed out through HelpContext with CInt; 60070001 fits in an Integer.
    ''' </summary>
    Dim m_helpContextID As Long = 60070001
    Dim m_geoProcessor As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim m_parameters As IArray
    ''' <summary>
    ''' Assigned on every read of ParameterInfo; when it comes back Nothing, the tool exposes no
    ''' parameters.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Maps each application keyword (first attribute of a config entry) to that entry's second
    ''' attribute text. Filled only in ParameterInfo and read in Execute.
    ''' </summary>
    Private m_prirefenAppsHash As Hashtable = New Hashtable
    Private m_gpUtilities As IGPUtilities3
    ''' <summary>
    ''' Holds the keywords offered for the Application Name parameter. Entries build up across reads
    ''' of ParameterInfo, and the hash check keeps a keyword from being added twice.
    ''' </summary>
    Private m_gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
    Private m_configNodeName As String
#End Region
#Region "IGPFunction2 Implementations"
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
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim param As IGPParameterEdit3
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities 'Must instantiate a GPUtilities object to use the GetParameterInfo function
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then Return paramArr
                'Input Application Name
                Dim aFileType As IGPFileDomain = New GPFileDomain
                aFileType.AddType("xml")

                Dim paraIn1 As IGPParameterEdit3 = New GPParameter
                Dim paraIn2 As IGPParameterEdit3 = New GPParameter
                Dim newCvString As IGPString = New GPString
                ' Default shown for Application Name; it is set whether or not "ArcHydro" appears
                ' in the configured domain.
                newCvString.Value = "ArcHydro"

                Dim prirefenAppsNode As MSXML2.IXMLDOMNode
                ' Looks up the PRIREFENApps entry under HydroConfig; when it is missing, the
                ' domain stays empty and only the default value is offered.
                prirefenAppsNode = m_apProgMgr.GetFunctionParamNode("HydroConfig", "PRIREFENApps", "PRIREFENApps", "")
                If Not prirefenAppsNode Is Nothing Then
                    Dim n As Integer
                    For n = 0 To prirefenAppsNode.childNodes.length - 1
                        Dim childNode As MSXML2.IXMLDOMNode '(0) appkeyword, (1) text
                        childNode = prirefenAppsNode.childNodes.item(n)
                        ' Only element children are used, so comments and whitespace text nodes
                        ' are skipped. A repeated keyword keeps its first text. For example, an
                        ' entry whose attributes are ("ArcHydro", "X") gives hash("ArcHydro") =
                        ' "X" and a domain code "ArcHydro".
                        If childNode.nodeType = MSXML2.DOMNodeType.NODE_ELEMENT AndAlso Not m_prirefenAppsHash.ContainsKey(childNode.attributes.item(0).text) Then
                            m_prirefenAppsHash.Add(childNode.attributes.item(0).text, childNode.attributes.item(1).text)
                            m_gpCodedValueDomain.AddStringCode(childNode.attributes.item(0).text, childNode.attributes.item(0).text)
                        End If

                    Next
                End If

                Dim theDomain As IGPDomain = m_gpCodedValueDomain
                With paraIn1
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = theDomain
                    .Value = newCvString
                End With
                ' Parameter order is a contract with Execute, which reads index 0 as the
                ' application, 1 as the control file, 2 as the output file and 3 as the completion
                ' flag.
                paramArr.Add(paraIn1)

                paraIn1 = ApConfigGPNoAHD.GetGPParameterFile(aFileType, "", _
                        "input_export_controlfile", _
                        "Input Export Control XML File", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paraIn1)

                paraIn2 = ApConfigGPNoAHD.GetGPParameterFile(aFileType, "", _
                       "output_export_xmlfile", _
                       "Output Export XML File", _
                       esriGPParameterDirection.esriGPParameterDirectionOutput, _
                       esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paraIn2)


                ' Derived output that starts False; Execute sets it to True only after a
                ' successful export.
                paraIn2 = ApConfigGPNoAHD.GetGPParameterBoolean(Nothing, False, _
                 "out_complete", _
                 "Output Complete", _
                 esriGPParameterDirection.esriGPParameterDirectionOutput, _
                 esriGPParameterType.esriGPParameterTypeDerived)
                paramArr.Add(paraIn2)

                Return paramArr
            Catch ex As Exception
                ' Any failure while building parameters is logged and yields Nothing instead of a partial list.
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
                Return Nothing
            Finally
                ' Runs on every read of the property, including the early empty return and the
                ' failure path, so collection and finalizer waits happen each time the framework
                ' asks for parameters.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try
            ' Builds the parameter definitions lazily, on the first validation only.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' With updateValues set, UpdateParameters replaces m_parameters with the current value
            ' array. InternalValidate below then checks against those values rather than the
            ' original definitions.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ' After logging, the function falls through and returns Nothing instead of a message
            ' set.
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try

    End Function
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Dim exporterGDEGXDE As GXDE
        Dim theExporter As Exporter.GDEExporter = Nothing
        Dim theMSG As ESRI.PRIREFEN.GISXDE.Message.GDEMsg
        Dim msgs As ESRI.PRIREFEN.GISXDE.Message.GDEMsgs
        Try
            Dim msg As String
            Dim checkMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            '----------------------------
            'get input parameter values
            '----------------------------
            Dim argument As IGPParameter
            ' Positions match the order built in ParameterInfo; a different order there would send
            ' the wrong values here.
            argument = paramvalues.Element(0)
            Dim gpAppName As IGPValue = m_gpUtilities.UnpackGPValue(argument)
            argument = paramvalues.Element(1)
            Dim gpSchemaControl As IGPValue = m_gpUtilities.UnpackGPValue(argument) 'xml file name
            argument = paramvalues.Element(2)
            Dim gpXMLOutput As IGPValue = m_gpUtilities.UnpackGPValue(argument)

            '----------------------------
            'Generate intermediate xml 
            '----------------------------
            Dim strAppName As String = gpAppName.GetAsText
            ' Looks up the text recorded for the chosen keyword. This relies on m_prirefenAppsHash
            ' having been filled by ParameterInfo on this same object; a keyword that is not in
            ' the table finds no entry.
            Dim strJoinNames As String = CStr(m_prirefenAppsHash(strAppName))
            Dim strExportControFileIn As String = gpSchemaControl.GetAsText

            Dim strExportControFileOut As String = gpXMLOutput.GetAsText

            ' Checked before any temp file is made, so a bad path leaves nothing behind.
            If Not System.IO.File.Exists(strExportControFileIn) Then
                ' A missing control file is reported as an error, and nothing is exported.
                message.AddError(2, strExportControFileIn & " does not exist!")
                Exit Sub
            End If

            Dim tempXMLFile As String
            ' Builds a .xml path in the temp folder from the base name of a fresh temp file. For
            ' example, "tmp1A2B.tmp" from GetTempFileName gives "<temp folder>tmp1A2B.xml"; the .tmp
            ' file itself is deleted.
            tempXMLFile = Path.GetTempPath() & ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName() & ".xml"
            message.AddMessage("Creating temporary modified control file " & tempXMLFile & "...")

            Dim strError As String = ""
            ' UpdateExportControlConfig writes the modified copy to tempXMLFile using the
            ' looked-up text. A False result makes strError an error and stops the run; a
            ' non-empty strError alongside True is only a warning.
            If Not ApConfigGPNoAHD.UpdateExportControlConfig(strExportControFileIn, tempXMLFile, strJoinNames, strError) Then
                message.AddError(2, strError)
                Exit Sub
            Else
                If strError <> "" Then message.AddWarning(strError)
            End If

            exporterGDEGXDE = New GXDE
            theExporter = exporterGDEGXDE.newGDEExporter

            theExporter.LoadConfigurationPath(tempXMLFile)
            Dim i As Integer = 0
            ' Messages from loading the configuration are all relayed as plain messages, whatever
            ' their type.
            If Not theExporter.Messages Is Nothing AndAlso theExporter.Messages.Count > 0 Then
                For i = 0 To theExporter.Messages.Count - 1
                    message.AddMessage((theExporter.Messages(i).Message.ToString()))
                Next
            End If
            ' On this path the temp control file is not deleted, so the file named in the error is
            ' still there to inspect.
            If Not theExporter.IsIntialized Then
                message.AddError(2, "Exporter has not been properly initialized. Review the modified control file " _
                & tempXMLFile & ".")
                Exit Sub
            Else
                Try
                    message.AddMessage("Preparing workspace for export...")
                    ' A failure while preparing workspaces becomes a warning and the export still
                    ' runs.
                    Utils.GxDEWSExportUtil.PrepareGxdeWorkspaces(theExporter.GDEWSExports)
                Catch ex As Exception
                    message.AddWarning(ex.ToString)
                End Try

                message.AddMessage("Generating export XML...")
                ' On failure, the exporter's messages are sorted by type into errors, warnings and
                ' info; any other type is not relayed.
                If Not theExporter.Export(strExportControFileOut) Then
                    msgs = theExporter.Messages

                    For i = 0 To msgs.Count - 1
                        theMSG = msgs(i)
                        If theMSG.Type = ESRI.PRIREFEN.GISXDE.Config.GDEMessageType.Err Then
                            message.AddError(2, theMSG.Message)
                        ElseIf theMSG.Type = ESRI.PRIREFEN.GISXDE.Config.GDEMessageType.Warning Then
                            message.AddWarning(theMSG.Message)
                        ElseIf theMSG.Type = ESRI.PRIREFEN.GISXDE.Config.GDEMessageType.Info Then
                            message.AddMessage(theMSG.Message)
                        End If
                    Next
                Else
                    '-----------------------------
                    'set output complete parameter
                    '-----------------------------
                    argument = paramvalues.Element(3)
                    argument.Value.SetAsText("True")
                End If
                ' Reached after both a failed and a successful export. An exception thrown before
                ' this line skips it and leaves the temp file in place.
                File.Delete(tempXMLFile)
            End If

        Catch ex As Exception
            ' Any unexpected exception becomes a tool error carrying the full exception text,
            ' rather than reaching the framework.
            message.AddError(2, ex.ToString())
        Finally
            ' Runs on every exit, including the early Exit Sub paths. It drops each workspace
            ' export's XPathDocument and empties the list so the loaded documents are not kept
            ' referenced.
            If Not theExporter Is Nothing Then
                If Not theExporter.GDEWSExports Is Nothing Then
                    For Each gdeWS As ESRI.PRIREFEN.GISXDE.Workspace.GDEWorkspaceExport In theExporter.GDEWSExports
                        gdeWS.XPathDocument = Nothing
                    Next
                    theExporter.GDEWSExports.Clear()
                End If
                theExporter = Nothing
            End If
            exporterGDEGXDE = Nothing
            theMSG = Nothing
            msgs = Nothing
        End Try

    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is asked for the name "ExportToXML", the same string Name returns.
            Dim fcnFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return fcnFactory.GetFunctionName("ExportToXML")
        End Get

    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get

    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get

    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get

    End Property
#End Region
#Region "Numbered members"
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
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

    End Sub
    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName

        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Bound to IGPFunction2.GetRenderer; returning Nothing gives no custom renderer for any
    ''' parameter.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property HelpFile1() As String
        Get
            Return Nothing
        End Get
    End Property
    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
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
    ''' Bound to IGPFunction2.UpdateMessages and called by Validate after internal validation. It
    ''' casts the message collection to IGPMessage to read IsError; a failed cast is logged, not
    ''' thrown, and the messages are returned unchanged either way.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then Exit Sub
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try
    End Sub
    ''' <summary>
    ''' Bound to IGPFunction2.UpdateParameters. Storing paramvalues in m_parameters means later
    ''' InternalValidate calls, in Validate and in Execute, compare against the last values seen.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try
    End Sub
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

    End Function
#End Region

End Class
