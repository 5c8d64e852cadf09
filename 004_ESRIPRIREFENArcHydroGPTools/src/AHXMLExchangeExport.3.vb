' Exports GIS data to an XML file, driven by an export control file and an application name chosen
' from a list. ParameterInfo loads the application config, fills m_prirefenAppsHash and
' m_gpCodedValueDomain from its PRIREFENApps node, and builds four parameters whose positions
' Execute relies on. Validate caches that parameter array in m_parameters on its first call, then
' runs the framework's internal validation. Execute needs m_gpUtilities and m_prirefenAppsHash,
' and only ParameterInfo fills them, so ParameterInfo must run first. Execute maps the chosen name
' to a config key, writes a modified copy of the control file to the temp folder, loads it into a
' GISXDE exporter, prepares workspaces, exports, and then sets the derived completion flag.
Imports ESRI.ArcGIS.Carto 'IMap
Imports ESRI.ArcGIS.Catalog 
Imports ESRI.ArcGIS.Geodatabase 'ITable
Imports ESRI.ArcGIS.Geoprocessing 'IGPFunction
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Exporter
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.Message
Imports System.IO

<Guid("606d9b6b-48de-452b-9878-3c85e7b5a08c"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeExport")> _
Public Class AHXMLExchangeExport
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region " global variables "

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToXML_archydro.xml"
    Private m_DiaglogCLSID As String
   
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; this value fits in that range.
    ''' </summary>
    Private m_helpContextID As Long = 60070001
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate and Execute call it without a null check, so both
    ''' depend on ParameterInfo having run.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Replaced on every ParameterInfo call: it comes from the map, or is a fresh manager loaded
    ''' from file.
    ''' </summary>
    Dim m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    Dim m_ahdName As String
    ''' <summary>
    ''' Kept across ParameterInfo calls and passed to both GetProgMgrInMap and GetFunctionParamNode.
    ''' </summary>
    Dim m_configNodeName As String
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor2 = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Holds the schema array that InternalValidate compares against. Validate first sets it from
    ''' ParameterInfo, and UpdateParameters later overwrites it with the current values.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Maps an application name (first attribute of a PRIREFENApps child) to its config key (second
    ''' attribute). It is never cleared, so entries build up over repeated ParameterInfo calls.
    ''' </summary>
    Dim m_prirefenAppsHash As Hashtable = New Hashtable
    ''' <summary>
    ''' Lives as long as the tool object. A code is added only when its name is new to
    ''' m_prirefenAppsHash, so repeated ParameterInfo calls add no duplicate codes.
    ''' </summary>
    Dim m_gpCodedValueDomain As ESRI.ArcGIS.Geoprocessing.IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomain

#End Region

#Region "IGPFunction Implementations"

    'Name of this function
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' FullName asks the function factory for this same string, so the two must stay in
            ' step.
            Name = "ExportToXML"
        End Get
    End Property

    'Display Name of this function
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName 'This is the name you will see in the arctoolbox.
        Get
            DisplayName = "Export GIS Data to XML"
        End Get
    End Property

    'Parameters for this function
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                ' If the map has no program manager yet, the config is loaded from
                ' ArcHydroTools.xml in the application folder. The node name that LoadXml returns
                ' is then reused for the PRIREFENApps lookup.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Only this branch sets m_ahdName, to the full path of ArcHydroTools.xml under the
                ' application path.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ESRI.PRIREFEN.ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                End If

                Dim paramAry As IArray = New Array
                Dim param As IGPParameterEdit3 = New GPParameter
                Dim paramEdit As IGPParameterEdit3 = New GPParameter


                ' One file domain serves both file parameters, so each accepts only the xml
                ' extension.
                Dim gpFileDomain As IGPFileDomain = New GPFileDomain
                gpFileDomain.AddType("xml")

                Dim gpString As IGPString = New GPString
                ' This is the default application. Execute can resolve it only if the PRIREFENApps
                ' node lists an application with this name.
                gpString.Value = "ArcHydro"

                ' If this node is missing, the domain stays empty and the default "ArcHydro"
                ' cannot be resolved in Execute.
                Dim prirefenAppsNode As System.Xml.XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PRIREFENApps", "PRIREFENApps", "", "")
                If Not prirefenAppsNode Is Nothing Then
                    Dim appNodeTmp As System.Xml.XmlNode
                    Dim i As Integer
                    For i = 0 To prirefenAppsNode.ChildNodes.Count - 1
                        appNodeTmp = prirefenAppsNode.ChildNodes.Item(i)
                        ' Attributes are read by position, not by name. For example, an element
                        ' with attributes "ArcHydro" then "k1" gives the hash entry ArcHydro→k1
                        ' and the code ArcHydro. Non-element children such as XML comments are
                        ' skipped, and a repeated name keeps its first key.
                        If appNodeTmp.NodeType = System.Xml.XmlNodeType.Element AndAlso Not m_prirefenAppsHash.ContainsKey(appNodeTmp.Attributes(0).Value) Then
                            m_prirefenAppsHash.Add(appNodeTmp.Attributes(0).Value, appNodeTmp.Attributes(1).Value)
                            m_gpCodedValueDomain.AddStringCode(appNodeTmp.Attributes(0).Value, appNodeTmp.Attributes(0).Value)
                        End If
                    Next i
                End If
                Dim gpDomain As IGPDomain = m_gpCodedValueDomain

                ' Parameter order matters: Execute reads the application name at index 0, control
                ' file 1, output file 2 and completion flag 3.
                param = New GPParameter
                With param
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = gpDomain
                    .Value = gpString
                End With
                paramAry.Add(param)

                ' Index 1: the existing control file whose copy Execute rewrites.
                param = ApConfigGP.GetGPParameterFile(gpFileDomain, "", "input_export_controlfile", "Input Export Control XML File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramAry.Add(param)

                ' Index 2: the path Export writes to.
                paramEdit = ApConfigGP.GetGPParameterFile(gpFileDomain, "", "output_export_xmlfile", "Output Export XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramAry.Add(paramEdit)

                ' Index 3: derived and starting at False; Execute sets it True only after a
                ' successful export.
                paramEdit = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paramAry.Add(paramEdit)

                ParameterInfo = paramAry

            Catch ex As Exception
                ' When an exception is logged here, the property is never assigned and returns
                ' Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    'Will be called to validate the parameters
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
            ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' ParameterInfo runs only once per object here, since later calls find m_parameters
            ' already set.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' UpdateParameters swaps m_parameters for the current values before InternalValidate
            ' runs.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim messages As ESRI.ArcGIS.Geodatabase.IGPMessages = _
                m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' The messages from internal validation are handed to UpdateMessages, then returned to
            ' the framework.
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ' After a logged exception, Validate returns Nothing.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Function

    'Execute code for this function
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, _
                            ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim gdeInst As ESRI.PRIREFEN.GISXDE.GXDE
        Dim gdeExporter As GDEExporter
        Dim tmpControlFile As String = Nothing
        Try
            Dim i As Integer
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Elements are unpacked by the index order fixed in ParameterInfo.
            Dim gpParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
            Dim gpvalue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = CType(paramvalues.Element(1), IGPParameter)
            Dim inputExportControlFile As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = CType(paramvalues.Element(2), IGPParameter)
            Dim outputExportControlFile As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            Dim appConfigFileName As String = gpvalue.GetAsText
            ' A name absent from the hash yields Nothing as the key, which is then passed on to
            ' UpdateExportControlConfig.
            Dim configKey As String = m_prirefenAppsHash.Item(appConfigFileName)
            Dim inputXMLFile As String = inputExportControlFile.GetAsText
            Dim outputXMLFile As String = outputExportControlFile.GetAsText

            ' The check runs before tmpControlFile is assigned, so an early return here leaves
            ' Finally nothing to delete.
            If Not File.Exists(inputXMLFile) Then
                message.AddError(2, inputXMLFile & " does not exist!")
                Return
            End If
   
            ' The user's control file is never changed; only this temp copy holds the rewritten
            ' config key.
            tmpControlFile = Path.GetTempPath() & ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName() & ".xml"
            message.AddMessage("Creating temporary modified control file " & tmpControlFile & "...")
            Dim msg As String
            ' On failure, msg becomes an error. On success, any non-empty msg is reported as a
            ' warning, and an empty or Nothing msg adds nothing.
            If Not ApConfigGP.UpdateExportControlConfig(inputXMLFile, tmpControlFile, configKey, msg) Then
                message.AddError(2, msg)
                Return
            ElseIf Not msg = "" Then
                message.AddWarning(msg)
            End If

            gdeInst = New ESRI.PRIREFEN.GISXDE.GXDE
            gdeExporter = gdeInst.newGDEExporter


            ' The exporter reads the modified temp copy, not the input file.
            gdeExporter.LoadConfigurationPath(tmpControlFile)
            i = 0
            ' Loading messages are all relayed as plain messages, whatever their type.
            If Not gdeExporter.Messages Is Nothing Then
                If gdeExporter.Messages.Count > 0 Then
                    For i = 0 To gdeExporter.Messages.Count - 1
                        message.AddMessage(gdeExporter.Messages(i).Message.ToString)
                    Next
                End If
            End If
            If Not gdeExporter.IsIntialized Then
                message.AddError(2, "Exporter has not been properly initialized. " & _
                                   "Review the modified control file " & tmpControlFile & ".")
                ' Clearing the path stops Finally from deleting the temp file, so the file the
                ' error message names stays on disk for review.
                tmpControlFile = Nothing
                Return
            End If

            'create workspaces if necessary
            GxDEWSExportUtil.PrepareGxdeWorkspaces(gdeExporter.GDEWSExports)

            ' export
            If Not gdeExporter.Export(outputXMLFile) Then
                ' On a failed export, each exporter message is relayed by type. Messages of any
                ' other type are dropped.
                Dim msgs As GDEMsgs = gdeExporter.Messages
                Dim exportMsg As GDEMsg
                Dim j As Integer
                For j = 0 To msgs.Count - 1
                    exportMsg = msgs(j)
                    If exportMsg.Type = Config.GDEMessageType.gmsgERROR Then
                        message.AddError(2, exportMsg.Message)
                    ElseIf exportMsg.Type = Config.GDEMessageType.gmsgWARNING Then
                        message.AddWarning(exportMsg.Message)
                    ElseIf exportMsg.Type = Config.GDEMessageType.gmsgINFORMATION Then
                        message.AddMessage(exportMsg.Message)
                    End If
                Next
                ' Returning here leaves out_complete at its default of False.
                Return
            End If

            ' Reached only after a successful export.
            gpParam = CType(paramvalues.Element(3), IGPParameter)
            gpParam.Value.SetAsText("True")

        Catch ex As Exception
            ' Any exception becomes a tool error carrying the full exception text.
            message.AddError(2, ex.ToString)
        Finally
            ' References are dropped and finalizers are awaited before the temp file is deleted.
            gdeExporter = Nothing
            gdeInst = Nothing
            GC.WaitForPendingFinalizers()
            Try
                ' A failed delete is only logged and does not add an error to the tool's messages.
                If Not tmpControlFile Is Nothing Then File.Delete(tmpControlFile)
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            End Try

        End Try
    End Sub

    'This property will be requested by ArcGIS
    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

            ' The name is resolved through AHGPFunctionFactory and must match the string returned
            ' by Name.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory()
            FullName = factoryName.GetFunctionName("ExportToXML")

        End Get
    End Property

    'Implemented if scripter wants to provide a custom renderer for this function. Return -Nothing- for a default renderer.
    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Nothing selects the default renderer for every parameter.
        GetRenderer = Nothing
    End Function

    'Help context for this function
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    'Help file used for this function
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Help lookups combine this file with HelpContext.
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    'This function is used to determine visiblity of the tool
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always True, so the tool is always offered.
        IsLicensed = True
    End Function

    'The metadata file associated with this function
    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    'Dialog associated with this function
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing selects the default dialog.
            Dim pID As UID = Nothing

            Return pID
        End Get
    End Property

#End Region


#Region "IGPFunction2 Members"

    ''' <summary>
    ''' The IGPFunction2 members below with a 1 suffix have empty bodies, so they return the VB
    ''' default (Nothing, False or 0). The IGPFunction members above carry the actual values.
    ''' </summary>
    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get

        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get


        End Get
    End Property

    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get

        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get

        End Get
    End Property

    Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

    End Function

    ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get

        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get

        End Get
    End Property

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

        End Get
    End Property

    ''' <summary>
    ''' Called from Validate. It stops when the messages report an error and otherwise changes
    ''' nothing; a failed cast to IGPMessage is caught and logged.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim pGPMsg As IGPMessage = CType(Messages, IGPMessage)
            If pGPMsg.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Replacing m_parameters with the live values makes the next InternalValidate in Validate
    ''' compare against what the user entered.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

    End Function

#End Region
End Class
