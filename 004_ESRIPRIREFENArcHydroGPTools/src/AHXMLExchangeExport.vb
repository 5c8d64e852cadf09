Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.apDataConfig
Imports ESRI.PRIREFEN.ApHydro.apUtl


Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Code
Imports ESRI.PRIREFEN.GISXDE.Exporter
Imports ESRI.PRIREFEN.GISXDE.Utils

Imports System.Xml

''' <summary>
''' COM-visible geoprocessing tool. Execute reads parameters by index (0 application, 1 control
''' file, 2 output file, 3 completion flag), so the order built in ParameterInfo must stay fixed.
''' </summary>
<ComClass(AHXMLExchangeExport.ClassId, AHXMLExchangeExport.InterfaceId, AHXMLExchangeExport.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHXMLExchangeExport")> Public Class AHXMLExchangeExport
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "606d9b6b-48de-452b-9878-3c85e7b5a08c"
    Public Const EventsId As String = "934334f2-b0d5-494e-85a9-765360e6d936"
    Public Const InterfaceId As String = "b2c5facb-3a9d-4e2c-a792-9b64d78d0269"
#End Region

    ''' <summary>
    ''' Metadata file that supplies the tool's help.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToXML_archydro.xml"
    Private m_helpContextID As Long = 60070001

    ' Base Geoprocessor
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.Geoprocessor = New Geoprocessor()

    ' Application names and their configurations
    Private m_prirefenAppsHash As Hashtable = New Hashtable
    Private m_gpCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain

    ' GP Utilities
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2

    ' For initialization of the tool - used to init Program Manager--------
    Private m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Starts at -9999 so the first ParameterInfo call skips loading the program manager and the
    ''' application list. Its Finally block then sets this to 0, so only later calls fill the list.
    ''' </summary>
    Private m_iInitTool As Integer = -9999

    '--------------------------------------------------

    ''' <summary>
    ''' Assign the tool name here for reference by the toolbox when tool is added to the caatalog
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ExportToXML"
        End Get
    End Property

    ''' <summary>
    ''' This method returns the tool display name; property value is shown within the Catalog or Geoprocessing window
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Export GIS Data to XML"
        End Get
    End Property

    Private m_parameters As IArray

    ''' <summary>
    ''' This method returns the parameters of your Geoprocessing tool as an esriSystem.IArray object
    ''' populated with com objects that implement the IGPParameter, IGPParameterEdit, IGPParameter2, 
    ''' and IGPParameterEdit2 interfaces.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo


        Get
            Try
                ' Skipped on the first call (value -9999). m_gpUtilities is only created here, and
                ' Execute and Validate depend on it.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If
                    'PrireFen gp program manager xml 
                    m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ESRI.PRIREFEN.ApFramework.ApProgworkMgr()
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                    End If
                End If
                ' Declare new parameter array

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim ipParam As IGPParameterEdit3 = New GPParameter
                Dim opParam As IGPParameterEdit3 = New GPParameter
                Dim pFileDomain As ESRI.ArcGIS.Geodatabase.IGPFileDomain = New ESRI.ArcGIS.Geodatabase.GPFileDomain
                pFileDomain.AddType("xml")
                'Parameter 0  application configuration 
                Dim pTextDefault As ESRI.ArcGIS.Geoprocessing.IGPString = New ESRI.ArcGIS.Geoprocessing.GPString
                pTextDefault.Value = "ArcHydro"

                If m_iInitTool = 0 Then
                    Dim apwrappnode As XmlNode = m_apProgMgr.GetFunctionParamNode(Me.m_configNodeName, "PRIREFENApps", "PRIREFENApps", "", "")
                    If Not apwrappnode Is Nothing Then 'share the same configuration with import

                        Dim pXmlNode As XmlNode
                        For i As Integer = 0 To apwrappnode.ChildNodes.Count - 1
                            pXmlNode = apwrappnode.ChildNodes.Item(i)
                            ' ParameterInfo runs many times, but the hash and the coded value
                            ' domain are fields that persist between calls. Without this check,
                            ' Hashtable.Add would throw on a repeated name and the domain would
                            ' gain duplicate codes.
                            If pXmlNode.NodeType = XmlNodeType.Element AndAlso Not m_prirefenAppsHash.ContainsKey(pXmlNode.Attributes(0).Value) Then
                                ' Attributes are read by position: the first is the application
                                ' name, the second is the configuration value that Execute passes
                                ' on as ahName. Reordering the attributes in the XML swaps them.
                                m_prirefenAppsHash.Add(pXmlNode.Attributes(0).Value, pXmlNode.Attributes(1).Value)
                                m_gpCodedValueDomain.AddStringCode(pXmlNode.Attributes(0).Value, pXmlNode.Attributes(0).Value)
                            End If
                        Next

                    End If
                End If

                ' The same domain instance is shared by every parameter array this property
                ' builds. Codes added on later calls also show up in arrays built earlier.
                Dim savedDomain As IGPDomain = m_gpCodedValueDomain
                ipParam = New GPParameter
                ipParam.Name = "in_appconfig"
                ipParam.DisplayName = "Application Name"              ' pass human-readable name in DisplayName property
                ipParam.DataType = New GPStringType
                ipParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                ipParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                ipParam.Domain = savedDomain
                ipParam.Value = pTextDefault
                parameters.Add(ipParam)

                ' Parameter 1 - Input XML File
                ipParam = GetGPParameterFile(pFileDomain, "", "input_export_controlfile", "Input Export Control XML File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(ipParam)

                ' Parameter 2 - Output XML File
                opParam = GetGPParameterFile(pFileDomain, "", "output_export_xmlfile", "Output Export XML File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(opParam)

                ' Parameter 3 - out_complete
                opParam = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived)
                parameters.Add(opParam)

                Return parameters
            Catch ex As Exception
                ' On an exception the property returns Nothing after logging.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                m_iInitTool = 0
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Called when the user changes any parameters in your Geoprocessing tool dialog. 
    ''' Allows you to interact with the parameters before internal or user validation is invoked. 
    ''' This method is also a good place to dynamically update your parameters.
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="updateValues"></param>
    ''' <param name="envMgr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Validate(ByVal paramvalues As IArray, _
      ByVal updateValues As Boolean, _
      ByVal envMgr As IGPEnvironmentManager) _
      As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Builds the parameter definitions only once. UpdateParameters later replaces them
            ' with the values passed in.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)
            Return validateMsgs

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    ''' <summary>
    ''' Function contains the code to perform the actual geoprocessing task.
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="TrackCancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal paramvalues As IArray, _
      ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
      ByVal envMgr As IGPEnvironmentManager, _
      ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim exporter As GDEExporter = Nothing
        Try
            ' validate input
            m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim ipParam As IGPParameter = paramvalues.Element(0)
            Dim ipValue As IGPValue = m_gpUtilities.UnpackGPValue(ipParam)

            Dim ipParam1 As IGPParameter = paramvalues.Element(1)
            Dim ipValue1 As IGPValue = m_gpUtilities.UnpackGPValue(ipParam1)

            Dim opParam As IGPParameter = paramvalues.Element(2)
            Dim opValue As IGPValue = m_gpUtilities.UnpackGPValue(opParam)

            Dim appName As String = ""
            Dim outputExportConfigFile As String = ""

            appName = ipValue.GetAsText
            ' Nothing when the chosen name was not loaded into the hash, for example on a tool
            ' opened before initialisation ran.
            Dim ahName As String = CType(Me.m_prirefenAppsHash(appName), String)

            ' Holds the input control file path from parameter 1. The export output path comes
            ' from parameter 2.
            outputExportConfigFile = ipValue1.GetAsText
            If Not File.Exists(outputExportConfigFile) Then       ' Check if input file exists, produce error if it doesn't
                message.AddError(2, outputExportConfigFile & " does not exist!")
                Exit Sub
            End If
            Dim exportControlFile As String = opValue.GetAsText

            '-----------------
            ' create new export control file
            ' produce absolute path
            Dim modifiedControlFile As String = System.IO.Path.GetTempPath & RasterHelper.GetTempBaseName() & ".xml"
            message.AddMessage("Creating temporary modified control file " & modifiedControlFile & "...")
            Dim errstr As String = ""
            ' False aborts with an error. True with a non-empty errstr still continues, but
            ' reports the text as a warning.
            If Not UpdateExportControlConfig(outputExportConfigFile, modifiedControlFile, ahName, errstr) Then
                message.AddError(2, errstr)
                Exit Sub
            End If
            If Not errstr = "" Then
                message.AddWarning(errstr)
            End If
            exporter = New GXDE().newGDEExporter()
            exporter.LoadConfigurationPath(modifiedControlFile)
            Dim m As Integer = 0
            ' Every message from loading the configuration is relayed as a plain message, whatever
            ' its type.
            If exporter.Messages IsNot Nothing AndAlso exporter.Messages.Count > 0 Then
                For m = 0 To exporter.Messages.Count - 1
                    message.AddMessage(exporter.Messages.Item(m).Message.ToString)
                Next
            End If
            ' Checked after relaying the loader messages, so the user sees why initialisation
            ' failed before the error.
            If Not exporter.IsIntialized Then
                message.AddError(2, "Exporter has not been properly initialized. Review the modified control file " & modifiedControlFile)
                Exit Sub
            End If

            ' The workspaces must be prepared before Export runs against them.
            GxDEWSExportUtil.PrepareGxdeWorkspaces(exporter.GDEWSExports)


            ' On failure the messages are mapped by type. Any other type is dropped. Exiting here
            ' leaves out_complete unset.
            If Not exporter.Export(exportControlFile) Then
                For Each pMsg As ESRI.PRIREFEN.GISXDE.Message.GDEMsg In exporter.Messages
                    If pMsg.Type = Config.GDEMessageType.Error Then
                        message.AddError(2, pMsg.Message)
                    ElseIf pMsg.Type = Config.GDEMessageType.Warning Then
                        message.AddWarning(pMsg.Message)
                    ElseIf pMsg.Type = Config.GDEMessageType.Informative Then
                        message.AddMessage(pMsg.Message)
                    End If
                Next
                Exit Sub
            End If
            If File.Exists(modifiedControlFile) Then
                File.Delete(modifiedControlFile)
            End If
            ' The derived completion flag is set only after a successful export.
            opParam = paramvalues.Element(3)
            opParam.Value.SetAsText("True")

        Catch ex As Exception
            ' add error message
            message.AddError(2, ex.ToString)

        Finally
            exporter = Nothing

            GC.WaitForPendingFinalizers()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the function full name, property value is shown within the Geoprocessing window
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory name must match the Name property ("ExportToXML"), or the tool cannot be
            ' resolved.
            Return (CType(New AHGPFunctionFactory(), IGPFunctionFactory).GetFunctionName("ExportToXML"))
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the help context ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' Narrows the Long field. The value 60070001 fits in an Integer.
            Return CInt(m_helpContextID)
        End Get
    End Property

    ''' <summary>
    ''' Returns the path to the help file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' We can do license checking here; if we are not licensed, we throw an exception
    ''' The toolbox will show it in light grey/strikethrough to indicate that it is not available
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed, so the toolbox never greys the tool out.
        Return True
    End Function

    ''' <summary>
    ''' Returns the tool metadata - this is used to provide help for your Geoprocessing tool and is 
    ''' often useful to check how to define and format specific metadata an item in the metadata XML
    ''' file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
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

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Dim result As UID
            Return result
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Dim result As String
            Return result
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, _
     ByVal TrackCancel As ITrackCancel, _
     ByVal envMgr As IGPEnvironmentManager, _
     ByVal message As IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            Dim result As IName
            Return result
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Dim result As Object
        Return result
    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Dim result As Integer
            Return result
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Dim result As String
            Return result
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Dim result As Boolean
        Return result
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Dim result As String
            Return result
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Dim result As String
            Return result
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
            Dim result As IArray
            Return result
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, _
     ByVal pEnvMgr As IGPEnvironmentManager, _
     ByVal Messages As IGPMessages) Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If Messages.IsError = True Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, _
     ByVal pEnvMgr As IGPEnvironmentManager) Implements _
     ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'save the parameters of the tool
            m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, _
     ByVal updateValues As Boolean, _
     ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Dim result As IGPMessages
        Return result
    End Function

End Class
