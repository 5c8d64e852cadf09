' Defines a geoprocessing tool that takes a flows XML file path, hands it to doRecomputeFlows
' through a Hashtable, and then passes output XML and HTML report paths on to a report builder.
' ParameterInfo builds four file parameters and records each one's position in an index field.
' UpdateParameters and Execute read paramvalues through those fields, so the order built there
' must stay in step with them. ParameterInfo also creates m_gpUtilities, which the later methods
' use without a null check. Validate therefore calls ParameterInfo first when m_parameters is
' empty. Execute reports the routine's outcome from the RETURNCODE and RETURNMSG table entries.
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools.ExtractParams
Imports ESRI.PRIREFEN.ApHydro
Imports Microsoft.VisualBasic

''' <summary>
''' The geoprocessing framework drives the class through IGPFunction2: ParameterInfo for
''' definitions, Validate (which calls UpdateParameters and UpdateMessages) while the user edits,
''' then Execute.
''' </summary>
Public Class AHRecomputeFlows
    Implements IGPFunction2

    Public Const ClassId As String = "f98fbad8-61f1-4651-8da3-e0f9da26ed6f"
    Public Const InterfaceId As String = "79a6a887-9362-484a-9d0f-5228e55f2dbe"
    Public Const EventsId As String = "a1eb875e-38bf-4dd3-8167-96102eded211"

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "RecomputeFlows_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; the value fits that range.
    ''' </summary>
    Private m_helpContextID As Long = 60060502
    ''' <summary>
    ''' Created once, in ParameterInfo, and reused by Validate, UpdateParameters and Execute.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the built parameter definitions at first; after UpdateParameters it holds the latest
    ''' paramvalues array, which Execute validates against.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml and passed back to GetProgMgrInMap on later lookups; it is
    ''' empty on the first lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim m_outputIndex As Integer
    Dim m_xmlconfigfileIndex As Integer
    ''' <summary>
    ''' These positions are set while ParameterInfo adds parameters and stay 0 until then.
    ''' </summary>
    Dim m_flowsxmlIndex As Integer
    Dim m_outFlowXMLfileIndex As Integer
    Dim m_outhtmfileIndex As Integer
    ''' <summary>
    ''' Last input path seen by UpdateParameters; the output name is proposed again only when the
    ''' input differs from this.
    ''' </summary>
    Private m_inputXMLFileName As String


    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RecomputeFlows"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Recompute Flows"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is asked for the same "RecomputeFlows" string that Name returns.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName("RecomputeFlows"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' The tool always reports itself licensed; the Spatial Analyst check is made in Execute
        ' instead.
        Return True
    End Function

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created only on the first read, so later reads reuse the same utilities object.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' Looks for a program manager already tied to the current map, using the node name
                ' kept from an earlier load.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' With no manager in the map, a new one loads ArcHydroTools.xml from the
                ' application path, and the node name it returns is kept for the next lookup.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With an existing manager, the project name is taken from the current map
                    ' element.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit3
                Dim pParamsOut As IGPParameterEdit3

                pParam = New GPParameter
                pParamsOut = New GPParameter

                ' One xml domain object serves the input, output and configuration file
                ' parameters.
                Dim pFileDomain_xml As IGPFileDomain
                pFileDomain_xml = New GPFileDomain
                pFileDomain_xml.AddType("xml")

                pParam = ApConfigGP.GetGPParameterFile(pFileDomain_xml, "", "in_flowxml", "Input Flows XML File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParam)
                ' Each index is set right after its Add, so it equals the parameter's position in
                ' the array: 0 input XML, 1 output XML, 2 htm report, 3 config.
                m_flowsxmlIndex = 0

                pParamsOut = ApConfigGP.GetGPParameterFile(pFileDomain_xml, "", "out_flowxml", "Output Flows XML File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParamsOut)
                m_outFlowXMLfileIndex = 1

                Dim pFileDomain_htm As IGPFileDomain
                pFileDomain_htm = New GPFileDomain
                pFileDomain_htm.AddType("htm")
                pParamsOut = ApConfigGP.GetGPParameterFile(pFileDomain_htm, "", "out_flowhtm", "Output Flows Report htm File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pParamsOut)
                m_outhtmfileIndex = 2

                ' Optional parameter; Execute uses it only when its value is non-empty.
                pParam = ApConfigGP.GetGPParameterFile(pFileDomain_xml, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameters.Add(pParam)
                m_xmlconfigfileIndex = 3

                Return parameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                Throw
            Finally        ' ensures this code well be called despite possible error the come when exiting the code block 
                ' Runs on every read of the property, whether it returns or throws.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The first Validate call builds the definitions, which also creates m_gpUtilities.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Runs before InternalValidate so that a derived output name is already set when the
            ' values are checked.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim ipMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, ipMsgs)
            Return ipMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Failures come back as an error message with code 2 rather than as an exception.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim strMsg As String
        Dim pSR As ISpatialReference = Nothing
        Try
            'Check Out Any Necessary Licenses
            RasterHelper.CheckSpatialAnalystLicense(strMsg)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Return
            End If

            Dim returnErrorCode As Integer
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim iSeverity As Integer = messages.MaxSeverity

            'initialize the m_ahprogmgr
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pParamIn_xml As IGPParameter, pParamOut_xml As IGPParameter, pParamOut_htm As IGPParameter, pParam As IGPParameter
            Dim pVal As IGPValue
            Dim in_xmlStr As String, out_xmlStr As String, out_htmStr As String
            Dim in_config As String = ""

            ' Each value is read through the index fields set in ParameterInfo, and GetAsText
            ' gives the file path.
            pParamIn_xml = paramvalues.Element(m_flowsxmlIndex)
            in_xmlStr = m_gpUtilities.UnpackGPValue(pParamIn_xml).GetAsText()

            pParamOut_xml = paramvalues.Element(m_outFlowXMLfileIndex)
            out_xmlStr = m_gpUtilities.UnpackGPValue(pParamOut_xml).GetAsText()

            pParamOut_htm = paramvalues.Element(m_outhtmfileIndex)
            out_htmStr = m_gpUtilities.UnpackGPValue(pParamOut_htm).GetAsText()

            pParam = paramvalues.Element(m_xmlconfigfileIndex)
            pVal = m_gpUtilities.UnpackGPValue(pParam)
            ' Both checks are needed: an unset value and a set-but-blank value each leave
            ' in_config as "".
            If (Not pVal.IsEmpty) AndAlso (pVal.GetAsText() <> "") Then
                in_config = pVal.GetAsText()
            End If

            ' The table carries data both ways: XMLSTRING holds the input path, and XMLCONFIG is
            ' added only when a config file was given. Afterwards RESULTXMLSTRING, RETURNCODE and
            ' RETURNMSG are read back from the same table.
            Dim pHT As Hashtable = New Hashtable
            ApConfigBasic.HashtableAddValue(pHT, "XMLSTRING", in_xmlStr)
            If in_config <> "" Then ApConfigBasic.HashtableAddValue(pHT, "XMLCONFIG", in_config)

            ' do the doRecomputeFlows process
            doRecomputeFlows(Nothing, pHT, returnErrorCode, trackcancel, message, strMsg)

            ' The output paths and EDITED flag are added, and the report builder is called, only
            ' when a non-empty RESULTXMLSTRING came back.
            If Not pHT Is Nothing AndAlso CStr(ApConfigBasic.HashtableGetValue(pHT, "RESULTXMLSTRING")) <> "" Then
                ApConfigBasic.HashtableAddValue(pHT, "OUTPUTFLOWXMLFILE", out_xmlStr, True)
                ApConfigBasic.HashtableAddValue(pHT, "OUTPUTFLOWHTMFILE", out_htmStr, True)
                ApConfigBasic.HashtableAddValue(pHT, "EDITED", True, True)
                ArcHydroOp.MakeHTMLResultPageForStreamstatsFlows(pHT)
            End If

            ' Example: strMsg empty, RETURNCODE 1 and RETURNMSG "done" give a warning "done".
            ' RETURNCODE 0 gives an error instead. If strMsg already holds "x", the result is
            ' always an error "x" followed by RETURNMSG.
            Dim errorflag As Boolean = False
            If Not pHT Is Nothing Then
                If strMsg = "" Then
                    strMsg = ApConfigBasic.HashtableGetString(pHT, "RETURNMSG")
                    If ApConfigBasic.HashtableGetInteger(pHT, "RETURNCODE") <> 1 Then
                        errorflag = True
                    End If
                Else
                    errorflag = True
                    strMsg = strMsg + ApConfigBasic.HashtableGetString(pHT, "RETURNMSG")
                End If
            End If

            ' An empty message adds nothing, so a clean run leaves no warning.
            If strMsg <> "" Then
                If errorflag Then message.AddError(2, strMsg) Else message.AddWarning(strMsg)
            End If

        Catch ex As Exception
            ' Exceptions are reported as an error carrying the full exception text and are not
            ' rethrown.
            message.AddError(2, ex.ToString)
        Finally
            If Not (pSR Is Nothing) Then
                ' Releases the COM reference held in pSR, if any, on every exit path.
                Marshal.ReleaseComObject(pSR)
                pSR = Nothing
            End If
        End Try
    End Sub

    Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' The only call made here; any exception from it is logged and swallowed.
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Keeps the current values, so later validation and Execute's InternalValidate use
            ' what the user entered.
            m_parameters = paramvalues
            Dim pParamIn_xml As IGPParameter, pParamOut_xml As IGPParameter
            Dim pValue_xml As IGPValue
            pParamIn_xml = paramvalues.Element(m_flowsxmlIndex)
            pValue_xml = m_gpUtilities.UnpackGPValue(pParamIn_xml)
            ' The output name is proposed only when the input path changes, so a user's edit to
            ' the output survives later validations. Example: C:\data\flows.xml loses its last
            ' four characters and becomes C:\data\flows_edited.xml.
            If (Not pValue_xml.IsEmpty) AndAlso (pValue_xml.GetAsText <> m_inputXMLFileName) Then
                m_inputXMLFileName = pValue_xml.GetAsText()
                pParamOut_xml = paramvalues.Element(m_outFlowXMLfileIndex)
                m_gpUtilities.UnpackGPValue(pParamOut_xml).SetAsText(Left(m_inputXMLFileName, Len(m_inputXMLFileName) - 4) + "_edited.xml")
            End If
        Catch ex As Exception
            ' Errors are only logged, so validation continues with the values as they are.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function
End Class
