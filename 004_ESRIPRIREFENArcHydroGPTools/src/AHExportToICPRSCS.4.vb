' Defines a geoprocessing tool that writes Green and Ampt rainfall excess for ICPR as XML.
' ParameterInfo reads the Arc Hydro document and project name from the geoprocessor environment,
' loads that configuration, and offers a required XML output path and a derived completion flag.
' Validate caches that list on its first call and must come before Execute, which depends on the
' objects ParameterInfo creates. Execute records the output directory, copies files from the
' configured RAI directory next to the output, exports the geodatabase to a temporary XML,
' transforms it into the chosen file, then saves the configuration back.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

Imports ApFramework9
Imports ApUniqueIDMgr
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports MSXML2
Imports ESRI.PRIREFEN.ApHydro

<ComClass("5fb33b9f-5c9a-4fb9-b254-a95aa8006da0", "86a8314d-8f74-4ac8-8679-03657d2399a2", "62a05d53-7d8b-46cc-9d13-12e14ac1e51b"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHExportToICPRSCS"), _
 ClassInterface(ClassInterfaceType.None)> _
Public Class AHExportToICPRSCS
    Implements IGPFunction

    '   Arc Hydro File properties
    Private m_ahdName As String 'arc hydro configuration file (*.ahd)
    ''' <summary>
    ''' Key passed to every GetFunctionParam and SetFunctionParam call; it comes from LoadXml.
    ''' </summary>
    Private m_configNodeName As String ' Arc Hydro Configuration name
    Private m_ahProjName As String
    ''' <summary>
    ''' Replaced on each ParameterInfo call; its in-memory edits are written to the .ahd file only
    ''' at the end of a successful Execute.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr 'configuration manage here

    '   Metadata file and help context
    Private m_metaDataFile As String = "ExportToICPRGARainfallExcess_archydro.xml"
    Private m_helpContextID As Long = 60060005

    '   Geoprocessing variables for parameter and execution
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Set once by Validate; Execute validates the incoming values against these definitions.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Used only to read the ahdocument and ahprojectname environment values.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

#Region "Tool Definitoin"
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' FullName asks the factory for this same name, so both must change together.
            Return "ExportToICPRGARainfallExcess"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Export to ICPR Green and Ampt Rainfall Excess"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Reloads the environment and configuration and replaces m_gpUtilities and m_apProgMgr
            ' on every call; an exception yields Nothing rather than a parameter list.
            Try
                '   Initialize the utility
                m_gpUtilities = New GPUtilities

                Dim outgp_xmlpath As IGPParameterEdit
                Dim GPFileFilter As IGPFileDomain

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")


                ' The path returned here is the one Execute later saves the configuration to.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                'open up ahd file and config file
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                '   Initialize the array
                Dim gpParameters As IArray = New Array

                '   Declare Input parameters
                Dim gp_xmlpath As String = m_apProgMgr.GetRasterLocation(m_configNodeName) & "\" & m_ahProjName & "_ExportICPRGAExcess.xml"
                ' For raster location C:\data and project P, the default is
                ' C:\data\P_ExportICPRGAExcess.xml; the domain restricts choices to xml files.
                GPFileFilter = New GPFileDomain
                GPFileFilter.AddType("xml")

                ' Parameter 0 is the required output path; Execute reads it as paramvalues element
                ' 0.
                outgp_xmlpath = ApConfigGP.GetGPParameterFile(GPFileFilter, gp_xmlpath, "icprexport_xmlpath", _
                "Export Location for ICPR XML - Green And Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(outgp_xmlpath)

                ' Parameter 1 is the derived flag, False by default and set to True only at the
                ' end of a successful run.
                outgp_xmlpath = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                gpParameters.Add(outgp_xmlpath)

                Return gpParameters

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The first call fills m_parameters through ParameterInfo, which also creates the objects
    ''' Execute needs. An exception is returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            '   Initialize the parameters
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            'call the general validate
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                paramvalues, updateValues, True, envMgr)

            Return gpMessages

        Catch ex As Exception
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' If Validate has not run, m_gpUtilities is Nothing and the resulting exception is reported as
    ''' an error. No failure path sets the completion flag.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim gpMessages As IGPMessages
        Dim docComplete As Boolean
        Dim soapError As String = ""
        Try
            ' Rechecks the values without updating them; error-severity messages are forwarded and
            ' the run stops before any file work.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddMessages(gpMessages)
                Exit Sub
            End If

            '   Read the parameters
            Dim gpParam As IGPParameter = paramvalues.Element(0)
            Dim gpOutPath As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' Only the folder of the chosen file hosts the RAI copies and the temporary XML; the
            ' full path is the transform target.
            Dim fInfo As New IO.FileInfo(gpOutPath.GetAsText)
            Dim activeDir As String = fInfo.DirectoryName

            Dim rptDir As String
            'set the target directory of the file
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", activeDir)
            ' The map's configuration manager receives the same target directory when it exists.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", activeDir)
            End If


            ' Read from this tool's own loaded configuration; if the value names no existing
            ' directory, nothing is copied.
            rptDir = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectory")
            If Directory.Exists(rptDir) Then
                ' For activeDir C:\out the files matched by "rai" go to C:\out\RAI, which is
                ' created when missing.
                Dim rptDirNew As String = activeDir & "\RAI"
                If Not Directory.Exists(rptDirNew) Then Directory.CreateDirectory(rptDirNew)
                ApConfigGP.CopyFiles(rptDir, rptDirNew, "rai")
            End If

            '***********Convert GIS feature Class to XML for Excess Rain
            Dim tmpExportICPRCtrlFile As String
            Dim exportICPRCtrlFile As String
            tmpExportICPRCtrlFile = "GIS2ICPRTmpFileGAExcess.xml"
            're-direct the full path of the control file
            exportICPRCtrlFile = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAExcess")
            ' No separator is added between the application path and the stored value.
            exportICPRCtrlFile = ApConfigBasic.getAppPath & exportICPRCtrlFile

            ' A non-empty soapError after the export is reported as an error and ends the run.
            ArcHydroOp.ExportGDBToXML(ApConfigGP.ApProgMgrInMap, activeDir, _
                tmpExportICPRCtrlFile, exportICPRCtrlFile, m_configNodeName, m_ahProjName, _
                m_apProgMgr.iProgDebug, trackcancel, message, soapError)
            If soapError <> "" Then
                message.AddError(2, soapError)
                Exit Sub
            End If

            ' Builds the full temporary path in activeDir for the transform.
            tmpExportICPRCtrlFile = activeDir & "\" & tmpExportICPRCtrlFile

            '************Tranform XML to ICPR Formating XML for Basin Rain Excess
            Dim mdbFileName As String = fInfo.FullName
            ' The exported temporary file goes to the transform unchanged, with no configuration
            ' settings appended; the mapping path is resolved against the application path.
            Dim icprXMLExportFunctMapFile As String
            're-direct the full path of the control file
            icprXMLExportFunctMapFile = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAExcess")
            icprXMLExportFunctMapFile = ApConfigBasic.getAppPath & icprXMLExportFunctMapFile

            ArcHydroOp.TransformXML(tmpExportICPRCtrlFile, mdbFileName, icprXMLExportFunctMapFile, _
                m_apProgMgr.iProgDebug, trackcancel, message, soapError)
            If soapError <> "" Then
                message.AddError(2, soapError)
                Exit Sub
            End If

            ' Reached only after both steps succeed, so the updated target directory is saved only
            ' for complete runs.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            docComplete = True
            Dim outParam As IGPParameterEdit = paramvalues.Element(1)
            Dim outBool As IGPBoolean = New GPBoolean
            outBool.Value = docComplete
            outParam.Value = outBool


        Catch ex As Exception
            ' Exceptions, including missing configuration objects, become errors with code 2 and
            ' leave the flag unset.
            message.AddError(2, ex.ToString)

        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim aGPFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Must equal the string returned by Name.
            Return aGPFunctionFactory.GetFunctionName("ExportToICPRGARainfallExcess")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public Shadows ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

#End Region


End Class
