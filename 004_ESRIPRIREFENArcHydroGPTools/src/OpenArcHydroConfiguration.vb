' Defines a geoprocessing tool that opens an Arc Hydro document (.ahd or .xml) under a chosen
' project name. Validate builds and caches the two-parameter list from ParameterInfo, and Execute
' revalidates the incoming values against that cached list, so Validate is expected to run first.
' Execute loads the document through ApProgWorkMgr and publishes the document path and project
' name as geoprocessor environment values. On any ArcGIS version other than 9.2, it also updates
' the Arc Hydro environment settings. Failures surface as tool messages rather than exceptions.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.VisualBasic

Public Class OpenArcHydroConfiguration
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Private m_metaDataFile As String = "OpenArcHydroConfig_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext as the topic inside HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60010002
    ''' <summary>
    ''' Cached parameter definitions, filled on the first Validate call and then reused by Execute.
    ''' </summary>
    Private m_parameters As IArray
    Private m_gpUtilities As IGPUtilities = New GPUtilities
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Document path and project name taken from parameters 0 and 1 during Execute.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "OpenArcHydroConfig"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Open Arc Hydro Configuration"
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh array on every call: index 0 is the document file and index 1 is the project
    ''' name string; Execute reads values by these same indexes. Any exception is logged and Nothing
    ''' is returned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Try
                Dim parameters As IArray = New Array
                '0 in
                Dim param As IGPParameterEdit = New GPParameter
                ' Limits the file parameter to .ahd and .xml extensions.
                Dim paramDomain As IGPFileDomain = New GPFileDomain
                paramDomain.AddType("ahd")
                paramDomain.AddType("xml")
                param = New GPParameter
                With param
                    .Name = "in_ahdfile"
                    .DisplayName = "Open ArcHydro Document (*.ahd)"
                    .DataType = New DEFileType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = paramDomain
                End With
                parameters.Add(param)
                '1 in
                param = New GPParameter
                With param
                    .Name = "in_ahprojectname"
                    .DisplayName = "Project Name"
                    .DataType = New GPStringType
                    ' Starts the project name as an empty string.
                    .Value = m_gpUtilities.CreateParameterValue("", New GPStringType, esriGPParameterDirection.esriGPParameterDirectionInput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(param)

                ParameterInfo = parameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                ParameterInfo = Nothing
            End Try
        End Get

    End Property
    ''' <summary>
    ''' Runs internal validation with updateValues passed through, against the cached parameter
    ''' list.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
    End Function
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim bCancel As Boolean
            ' Validates again without updating values; any error severity cancels the run.
            Dim msgRet As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If msgRet.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bCancel = True
            ' Only the first message gets a specific error text, so a failure on the project name
            ' alone cancels without adding one here.
            Dim msg1 As IGPMessage = msgRet.GetMessage(0)
            If msg1.IsError Then message.AddError(2, "input ahd file location not defined properly.")
            If bCancel Then Exit Sub

            'default name only take actual name!
            Dim gpParam As IGPParameter = paramvalues.Element(0)
            ' Unpacks the parameter to its underlying value before reading its text form.
            Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            m_ahdName = gpVal.GetAsText()
            gpParam = paramvalues.Element(1)
            gpVal = m_gpUtilities.UnpackGPValue(gpParam)
            m_ahProjName = gpVal.GetAsText


            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            ' Loads the document, keeping the node name that LoadXml returns.
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            ' These environment names carry the document and project to later tools run through
            ' the geoprocessor.
            m_geoProcessor.SetEnvironmentValue("ahdocument", m_ahdName)
            m_geoProcessor.SetEnvironmentValue("ahprojectname", m_ahProjName)
            ' A missing key or a version string shorter than three characters throws here, and the
            ' exception ends up as an error message below.
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS", False)
            Dim realVer As String = regKey.GetValue("RealVersion")
            regKey.Close()
            ' Keeps major.minor only: "9.3.1" gives "9.3", so the update runs, while "9.2.0" gives
            ' "9.2" and skips it.
            Dim shortVer As String = realVer.Substring(0, 3)
            Dim errString As String
            If shortVer <> "9.2" Then
                Dim ret As Boolean = ApConfigGP.UpdateArcHydroEnvironmentSettings(m_ahdName, m_ahProjName, errString)
                ' A failed settings update is only a warning, using the text the call returns in
                ' errString.
                If Not ret Then message.AddWarning(errString)

            End If

        Catch ex As Exception
            ' Exceptions are turned into error code 2 and are not rethrown.
            message.AddError(2, ex.Message)
        Finally
        End Try
    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Looks the tool up in its factory by the same string that Name returns.
            Dim pFacN As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = pFacN.GetFunctionName("OpenArcHydroConfig")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports the tool as licensed.
        IsLicensed = True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returns Nothing, so no custom dialog class is named.
            Return Nothing
        End Get
    End Property
End Class
