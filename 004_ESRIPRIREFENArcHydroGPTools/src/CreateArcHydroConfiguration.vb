' Builds an Arc Hydro document (.ahd) by copying an application's XML configuration, adding a map
' view for a named project, recording raster and vector locations, and publishing the document
' path and project name as geoprocessing environment values. ParameterInfo defines five parameters
' in a fixed order. Validate caches that list in m_parameters, and Execute validates against the
' cache. Execute then reads validation messages and parameter values by the same indexes 0 to 4,
' so the order in ParameterInfo and both sets of indexes in Execute must change together. Execute
' also relies on Validate having filled m_parameters first.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports Microsoft.Win32

''' <summary>
''' The three GUIDs register the class, its COM interface and its events interface with COM, and the
''' ProgId is the name COM clients use to create the tool.
''' </summary>
<ComClass("f710baf9-97de-45ba-a203-9f0d4d217dda", "7b83c91a-4e1c-4a12-a762-b1687a4ec971", "c5e45561-0aa9-4c0a-b13d-48c47f43b1c9"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.CreateArcHydroConfiguration")> _
Public Class CreateArcHydroConfiguration
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Class Constants"
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' File name returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateArcHydroConfig_archydro.xml"
    ''' <summary>
    ''' Held as a Long but narrowed with CInt when HelpContext returns it, so it must stay within
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60010001
    '
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Name of the root configuration node returned by LoadXML; every XPath in Execute starts from
    ''' "//" plus this name.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Cache of ParameterInfo, built on the first Validate call and reused by Execute.
    ''' </summary>
    Private m_parameters As IArray 'Parameters check

    '
    Private m_ahProjName As String
    ''' <summary>
    ''' Set in Execute from parameters 3 and 4. The project name also becomes an element name and an
    ''' XPath step, so it must form a valid element name or SelectSingleNode throws and the run ends
    ''' with an error.
    ''' </summary>
    Private m_ahdName As String


#End Region


#Region "IGPFunction Members"

    ''' <summary>
    ''' FullName looks the tool up in the factory by this same string, so the two must match.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CreateArcHydroConfig"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Arc Hydro Configuration"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on each call, in the order application, raster workspace, vector dataset,
    ''' project name, output document. If anything throws, the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try

                Dim pParamArr As IArray = New ArrayClass
                Dim pInput As IGPParameterEdit
                Dim pOutput As IGPParameterEdit
                Dim pGPString As IGPString

                'Application Name 
                pGPString = New GPStringClass
                ' Defaults to "ArcHydro"; the coded-value domain limits choices to the two strings
                ' handled by the Select Case in Execute.
                pGPString.Value = "ArcHydro"
                Dim pCodedValueDom As IGPCodedValueDomain = New GPCodedValueDomainClass
                pCodedValueDom.AddStringCode("ArcHydro", "ArcHydro")
                pCodedValueDom.AddStringCode("Groundwater", "Groundwater")
                Dim pDomain As IGPDomain = pCodedValueDom
                pInput = New GPParameterClass
                With pInput
                    .Name = "in_appconfig"
                    .DisplayName = "Application Name"
                    .DataType = New GPStringTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pDomain
                    .Value = pGPString
                End With
                pParamArr.Add(pInput)
                Dim pGPWorkspaceDomain As IGPWorkspaceDomain
                pGPWorkspaceDomain = New GPWorkspaceDomainClass
                ' Restricts the raster location to file-system folders.
                pGPWorkspaceDomain.AddType(esriWorkspaceType.esriFileSystemWorkspace)

                'Raster WorkspaceName 
                pInput = New GPParameterClass
                With pInput
                    .Name = "in_rasterworkspace"
                    .DisplayName = "Raster Location Workspace"
                    .DataType = New DEWorkspaceTypeClass
                    ' Starts with an empty value so the user must supply one before a required
                    ' parameter validates.
                    .Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPWorkspaceDomain
                End With

                pParamArr.Add(pInput)

                'Vector WorkspaceName
                pInput = New GPParameterClass
                With pInput
                    .Name = "in_vectorworkspace_dataset"
                    .DisplayName = "Vector Location Dataset"
                    ' Unlike the raster parameter, no domain is attached, so any feature dataset
                    ' the type accepts is allowed.
                    .DataType = New DEFeatureDatasetTypeClass
                    .Value = m_gpUtilities.CreateParameterValue("", New DEFeatureDatasetTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArr.Add(pInput)

                'ahProjName
                pInput = New GPParameterClass
                With pInput
                    .Name = "in_ahm_ahProjName"
                    .DisplayName = "Project Name"
                    .DataType = New GPStringTypeClass
                    .Value = m_gpUtilities.CreateParameterValue("", New GPStringTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArr.Add(pInput)

                'Explicitly specify the output domain as ahd file
                'Regardless of the filename fed by the user, output is always an .ahd file
                Dim pGPFileDom As IGPFileDomain
                pGPFileDom = New GPFileDomainClass
                ' Restricts the output to the .ahd extension.
                pGPFileDom.AddType("ahd")

                Dim tempFolder As String
                ' GetTempPath ends with a separator, so the default becomes, for example, C:\Temp\
                ' plus Untitled.ahd giving C:\Temp\Untitled.ahd.
                tempFolder = System.IO.Path.GetTempPath
                'Untitled 
                pOutput = New GPParameterClass
                With pOutput
                    .Name = "out_ahdfile"
                    .DisplayName = "Save Arc Hydro Document As"
                    .DataType = New DEFileTypeClass
                    .Value = m_gpUtilities.CreateParameterValue(tempFolder & "Untitled.ahd", New DEFileTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pGPFileDom
                End With
                pParamArr.Add(pOutput)

                Return pParamArr
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lazily caches the parameter definitions, then lets the utilities validate the incoming
    ''' values against them. Any exception becomes a message set holding a single error.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            Return m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            Dim errMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            'Validate the parameters 
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue
            ' Validates again without updating values. The message at index i belongs to parameter
            ' i.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hydroApp As String
            Dim raster_left As String
            Dim vector_left As String

            'Examine the validate messages to check if there are any problems with the input and output parameters
            Dim bError As Boolean
            ' Only the overall severity decides whether to stop. The per-parameter checks below
            ' add readable errors before the early exit.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bError = True
            End If

            'Generate specific error messages for pins for which values are not defined properly
            Dim pGPMessage As IGPMessage
            pGPMessage = pMessages.GetMessage(0) 'Application name
            If pGPMessage.IsError Then
                message.AddError(2, "input application name not defined properly.")
            End If
            pGPMessage = pMessages.GetMessage(1) 'Raster workspace
            If pGPMessage.IsError Then
                message.AddError(2, "input raster workspace not defined properly.")
            End If
            pGPMessage = pMessages.GetMessage(2) 'Vector dataset
            If pGPMessage.IsError Then
                message.AddError(2, "input vector workspace dataset not defined properly.")
            End If
            pGPMessage = pMessages.GetMessage(3) 'Project name
            If pGPMessage.IsError Then
                message.AddError(2, "input project name not defined properly.")
            End If
            pGPMessage = pMessages.GetMessage(4) 'Output ahd file
            If pGPMessage.IsError Then
                message.AddError(2, "output ahd file location not defined properly.")
            End If

            'If any of these inputs are invalid, we will return with error
            If bError Then Exit Sub

            'Unpack the values of all these parameters
            pParam = paramvalues.Element(0)
            ' Each value is unpacked from its parameter and read as text; the indexes follow the
            ' order set in ParameterInfo.
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            hydroApp = pGPValue.GetAsText 'Application name

            pParam = paramvalues.Element(1)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            raster_left = pGPValue.GetAsText 'Raster workspace

            pParam = paramvalues.Element(2)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            vector_left = pGPValue.GetAsText 'Vector dataset

            'project name
            pParam = paramvalues.Element(3)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            m_ahProjName = pGPValue.GetAsText

            'ahd
            pParam = paramvalues.Element(4)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            m_ahdName = pGPValue.GetAsText

            'Copy XML Config from Install
            Dim appXML As String
            ' Only the two coded values from the domain are handled.
            Select Case hydroApp
                Case "ArcHydro"
                    appXML = ApConfig.AppPath & "ArcHydroTools.xml"
                Case "Groundwater"
                    'Get the Groundwater tools appFolder
                    Dim GWKey As Microsoft.Win32.RegistryKey
                    ' Reads the Groundwater install folder from the local machine registry. If the
                    ' key or value is absent, the following calls throw, and the run ends with an
                    ' error.
                    GWKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Quavatro\ArcHydroGW", False)
                    Dim gwFolder As String
                    gwFolder = CType(GWKey.GetValue("Install_Path"), String)
                    GWKey.Close()
                    ' The registry path is joined with a backslash, e.g. folder D:\GW gives
                    ' D:\GW\GroundwaterTools.xml.
                    appXML = gwFolder & "\GroundwaterTools.xml"
            End Select

            Dim appFile As System.IO.FileInfo
            Dim ahdFile As System.IO.FileInfo
            appFile = New System.IO.FileInfo(appXML)
            ' When the template is missing, nothing is copied, and LoadXML reads whatever file
            ' already sits at the output path.
            If appFile.Exists Then
                'If the AHD exists delete it
                ahdFile = New System.IO.FileInfo(m_ahdName)
                ' FileInfo.CopyTo without the overwrite flag throws if the target exists, so an
                ' existing document is deleted first.
                If ahdFile.Exists Then ahdFile.Delete()
                appFile.CopyTo(m_ahdName)
            End If
            appFile = Nothing

            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            ' LoadXML returns the root configuration node name that all XPath queries below use.
            m_configNodeName = m_apProgMgr.LoadXML(m_ahdName)



            'The the top level XmlNode.
            Dim tview As System.Xml.XmlNode
            Dim xview As System.Xml.XmlNode
            Dim cloned_node As System.Xml.XmlNode
            Dim inserNode As System.Xml.XmlNode
            Dim displayed_data_node As System.Xml.XmlNode
            Dim parent_node As System.Xml.XmlNode

            ' Takes the TemplateView/ApLayers node as the starting layer list for the project
            ' view. If it is absent, tview is Nothing, cloneNode throws and the run reports an
            ' error.
            tview = m_apProgMgr.pXMLMgr.XMLDoc.SelectSingleNode(String.Concat("//", m_configNodeName, "/TemplateView/ApLayers"))
            ' Deep copy, so the template keeps its own layers and the copy can be placed under the
            ' project view.
            cloned_node = tview.cloneNode(True)

            'Check if there is already a MapViews node
            displayed_data_node = m_apProgMgr.pXMLMgr.XMLDoc.SelectSingleNode(String.Concat("//", m_configNodeName, "/MapViews"))
            parent_node = m_apProgMgr.pXMLMgr.XMLDoc.SelectSingleNode(String.Concat("//", m_configNodeName))
            ' Three cases: no MapViews means create it, create the project node and insert the
            ' copy. MapViews without this project means create the project node and insert the
            ' copy. Both present means nothing changes and the copy is discarded, so rerunning
            ' with the same project name keeps the earlier view.
            If displayed_data_node Is Nothing Then

                displayed_data_node = ApConfigGP.CreateAndInsertNode(parent_node, "MapViews")

                xview = ApConfigGP.CreateAndInsertNode(displayed_data_node, m_ahProjName)

                ' Inserting before firstChild puts the layers first; on a new empty node
                ' firstChild is Nothing, and insertBefore then appends.
                inserNode = xview.insertBefore(cloned_node, xview.firstChild) 'the copy of the template with apLayers all removed
            Else
                'displayed_data_node isn't empty.. so we just add xview to it
                xview = m_apProgMgr.pXMLMgr.XMLDoc.SelectSingleNode(String.Concat("//", m_configNodeName, "/MapViews/", m_ahProjName))
                If xview Is Nothing Then 'need to create the xview
                    xview = ApConfigGP.CreateAndInsertNode(displayed_data_node, m_ahProjName)
                    xview.insertBefore(cloned_node, xview.firstChild) 'the copy of the template with apLayers all removed
                End If
            End If

            '------------------------------------------------------------------------
            'Add workspace for raster and vector datasets created
            '-----------------------------------------------------------------------
            m_apProgMgr.SetRasterLocation(m_configNodeName, raster_left, m_ahProjName)
            ' Both locations are stored under the project's view; the whole configuration node is
            ' then written back to the document path.
            m_apProgMgr.SetVectorLocation(m_configNodeName, vector_left, m_ahProjName)

            'Save the configuration node to the file m_ahdName
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            Dim version As String
            ' Publishes the document path and project name as the environment values ahdocument
            ' and ahprojectname.
            m_geoProcessor.SetEnvironmentValue("ahdocument", m_ahdName)
            m_geoProcessor.SetEnvironmentValue("ahprojectname", m_ahProjName)

            Dim RegKey As Microsoft.Win32.RegistryKey
            ' The ArcGIS version is read from the local machine registry. A missing key or value
            ' throws into the Catch below.
            RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS", False)
            version = CType(RegKey.GetValue("RealVersion"), String)
            RegKey.Close()

            'If ArcGIS version is not 9.2, then update the environment settings
            Dim majorVersion As String = version.Substring(0, 3)

            ' Compares the first three characters: "9.3.1" gives "9.3" and "10.0" gives "10.", so
            ' both run the update, while "9.2.x" skips it. A version shorter than three characters
            ' makes Substring throw.
            If Not majorVersion = "9.2" Then
                'Import the necessary  Environment settings
                Dim ErrorString As String

                ' A failed update only adds the text left in ErrorString as a warning, so the tool
                ' still completes.
                If Not ApConfigGP.UpdateArcHydroEnvironmentSettings(m_ahdName, m_ahProjName, ErrorString) Then
                    message.AddWarning(ErrorString)
                End If
            End If
        Catch ex As Exception
            ' Reports the full exception text, including the stack trace, as an error. Any step
            ' after the failure is skipped, so the document may be copied but not yet edited.
            message.AddError(2, ex.ToString)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing, so no custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Narrows the stored Long to Integer.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Help file opened with the context ID from HelpContext.
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Returns True unconditionally, so the tool always reports itself as licensed.
        Return True  'We are returning True here, but in reality you would check to see if you have a valid license
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing here means no custom dialog is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Creates a new factory on each call and looks the tool up by the string Name returns,
            ' so renaming one without the other breaks the lookup.
            Dim pFact As IGPFunctionFactory = New AHGPFunctionFactory()
            Return CType(pFact.GetFunctionName("CreateArcHydroConfig"), IName)
        End Get
    End Property


#End Region
End Class
