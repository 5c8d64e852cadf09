' Geoprocessing tool that copies attribute domains from one geodatabase workspace into another.
' ParameterInfo defines two workspace parameters. Validate and Execute each build that list once
' into m_parameters and check the incoming values against it with GPUtilities.InternalValidate.
' Execute unpacks both values as text, opens the workspaces through the ApUtilsGen held by the
' program manager, and calls that object's CopyDomains; it then logs and shows a summary, or the
' exception text. The class's own CopyDomains clones each source domain and adds it only when the
' target has no domain with that name.
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB

<ComClass("181b8fd1-8407-4462-893a-958a7e261e90", "800ed18b-b563-4b2d-9df1-23a2e8e54844", "dbc0bf3b-703e-42d9-a30d-7c4fd1121d34"), _
 ProgId("ApUtilsTools.ApDomainCopy")> _
Public Class ApDomainCopy
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction


    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Copy Domains"
        End Get
    End Property


    ''' <summary>
    ''' Parameter definitions kept per instance so that ParameterInfo is only called once, by
    ''' whichever of Validate or Execute runs first.
    ''' </summary>
    Private m_parameters As IArray

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pUtils As ApUtilsGen
        Dim timer As Long
        Dim gpUtils As IGPUtilities
        Dim nDomains As Integer
        Dim pWKSFFrom As IWorkspace = Nothing
        Dim pWKSFTo As IWorkspace = Nothing


        Dim output As String = ""

        ' Start time in ticks, passed to Write2Log together with the final output in the Finally
        ' block.
        timer = DateTime.Now.Ticks
        Try
            ' ProgDebugLevel is read as bit flags: bit 2 logs this start line, bit 1 logs the
            ' final output, and bit 32 is used by CopyDomains.
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
                ApConfig.Write2Log("Start Executing", True)
            End If
            ' pUtils is assigned only when IsArcMap is true.
            If ApConfigGP.IsArcMap Then
                pUtils = ApConfigWork.apProgMgr.pUtils
            End If
            gpUtils = New GPUtilities
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Validation here passes updateValues False. The collection is read as a single
            ' IGPMessage, so one IsError check covers the whole result. Exit Sub still runs the
            ' Finally block, but ShowMsgGP below is skipped.
            Dim gpMsgs As IGPMessages = gpUtils.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim gpMsg As IGPMessage = CType(gpMsgs, IGPMessage)
            If gpMsg.IsError Then
                message.Add(gpMsg)
                Exit Sub
            End If

            message.AddMessage("Reading Input Parameters...")

            ' Index 0 is the "From workspace" parameter, because ParameterInfo adds it first.
            Dim param As IGPParameter = paramvalues.Element(0)
            Dim paramValue As IGPValue = gpUtils.UnpackGPValue(param)
            output = paramValue.GetAsText()
            ApConfig.Write2Log(output)
            pWKSFFrom = pUtils.OpenVectorWorkSpace(paramValue.GetAsText)
            ApConfig.Write2Log("pWKSF is nothing" & (pWKSFFrom Is Nothing))

            param = paramvalues.Element(1)
            paramValue = gpUtils.UnpackGPValue(param)
            output = output & "->" & paramValue.GetAsText()
            ' An empty target path leaves pWKSFTo as Nothing when it is passed on to CopyDomains.
            If (paramValue.GetAsText() <> "") Then
                pWKSFTo = pUtils.OpenVectorWorkSpace(paramValue.GetAsText)
            End If
            nDomains = pUtils.CopyDomains(pWKSFFrom, pWKSFTo)
            ' For example, with 3 domains copied from A to B, output becomes "3 domains copied. "
            ' followed by a line break and "A->B".
            output = nDomains & " domains copied. " & vbCrLf & output

        Catch ex As Exception
            ' Any exception replaces the summary, so the full exception text is what gets logged
            ' and shown.
            output = ex.ToString()
        Finally
            If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                ApConfig.Write2Log(output, , timer)
            End If
        End Try


        ' Reached after both success and exception, so the user always sees either the summary or
        ' the error text.
        ApConfig.ShowMsgGP(message, output, False, True)
    End Sub


    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Try
                ' "CopyDomains" matches the Name property, so the factory returns this tool's
                ' name. If the lookup throws, a message box is shown and Exit Property returns
                ' Nothing.
                Return CType(functionFactory.GetFunctionName("CopyDomains"), IName)
            Catch ex As Exception
                MsgBox("FullName: " & Err.Description)
                Exit Property
            End Try

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

    End Function


    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property


    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    ''' <summary>
    ''' The tool reports itself as licensed unconditionally.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CopyDomains"
        End Get
    End Property

    ''' <summary>
    ''' A new array is built on every call. The order of the Add calls fixes the indexes that
    ''' Execute reads.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim gpUtils As IGPUtilities = New GPUtilities
            Dim gpParameter As IGPParameterEdit
            Dim gpParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

            Try
                gpParameter = New GPParameter
                With gpParameter
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "From workspace:"
                    .Enabled = True
                    .Name = "FromWorkspace"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                gpParameters.Add(gpParameter)

                gpParameter = New GPParameter
                With gpParameter
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "To workspace:"
                    .Enabled = True
                    .Name = "ToWorkspace"
                    ' Both workspaces are required, so InternalValidate rejects an empty value for
                    ' either one.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                gpParameters.Add(gpParameter)
            Catch ex As Exception
                MsgBox("DownloadTimeSeriesData ParamInfo: " & Err.Description)
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            Return gpParameters
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim message As IGPMessages = Nothing
        Dim gpUtils As IGPUtilities
        Try
            gpUtils = New GPUtilities
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Unlike in Execute, updateValues is passed through here and the fourth argument is
            ' True. If this throws, the error is logged and Nothing is returned.
            message = gpUtils.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            ApConfig.Write2Log("ApDomainCopy: ,-210 " & ex.Message)
        End Try
        Return message
    End Function
    ''' <summary>
    ''' Returns the number of domains added, 0 when the source yields no domain enumerator, and -1
    ''' on any exception.
    ''' </summary>
    Public Function CopyDomains(ByVal pFromWorkSpace As IWorkspace, ByVal pToWorkSpace As IWorkspace) As Integer
        Dim timer As Long
        timer = DateTime.Now.Ticks
        Try
            ' Each IWorkspace is assigned implicitly to IWorkspaceDomains. A workspace without
            ' that interface throws here and ends in the -1 return.
            Dim pWKSFTo As IWorkspaceDomains = pToWorkSpace
            Dim pWKSFFrom As IWorkspaceDomains = pFromWorkSpace

            Dim pEnDom As IEnumDomain
            pEnDom = pWKSFFrom.Domains
            ' Exit Function returns the Integer default, 0.
            If IsNothing(pEnDom) Then Exit Function
            Dim pDom As IDomain = pEnDom.Next
            Dim pCloneDom As IClone
            Dim domCount As Integer = 0
            Do Until pDom Is Nothing
                ' The clone is added instead of the source object, so the domain added to the
                ' target is a separate copy.
                pCloneDom = pDom
                pDom = pCloneDom.Clone
                ' Domains are matched by name only. For example, if the source holds A and B and
                ' the target already has B, only A is added and the method returns 1.
                If pWKSFTo.DomainByName(pDom.Name) Is Nothing Then
                    pWKSFTo.AddDomain(pDom)
                    domCount += 1
                End If
                pDom = pEnDom.Next
            Loop
            Return domCount
        Catch ex As Exception
            ApConfig.Write2Log("ApDomainCopy CopyDomains: " & ex.Message)
            If ((ApConfigBasic.ProgDebugLevel And 32) = 32) Then
                ApConfig.Write2Log(Me.GetType.ToString, True, timer)
            End If
            ' Domains added before the failure stay in the target workspace, even though the count
            ' is lost.
            Return -1
        Finally
            ' When bits 1 and 32 are both set, a failed call writes this log line twice: once in
            ' Catch and once here.
            If ((ApConfigBasic.ProgDebugLevel And 1) = 1) Then
                ApConfig.Write2Log(Me.GetType.ToString, True, timer)
            End If
        End Try

    End Function

End Class
