' Implements a geoprocessing tool that copies attribute domains from one workspace into another.
' Execute checks the two workspace parameters against the definitions from ParameterInfo, opens
' both workspaces through an ApUtilsGen helper, and has that helper copy the domains. The
' parameter definitions are cached in the shared m_parameters field, which both Execute and
' Validate fill on first use. This class also has its own CopyDomains, which copies only domains
' whose names the target lacks. Logging is switched on by bit flags in ProgDebugLevel.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports pFW = ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices

#Region "class: ApDomainCopy"
<ComClass("181b8fd1-8407-4462-893a-958a7e261e90", "800ed18b-b563-4b2d-9df1-23a2e8e54844", "dbc0bf3b-703e-42d9-a30d-7c4fd1121d34")> _
<ProgId("ApUtilsTools.ApDomainCopy")> _
Partial Public Class ApDomainCopy
    Implements IGPFunction

#Region " GP Function Implementation"

    ''' <summary>
    ''' Returns how many domains were added, not how many the source has, or -1 on any exception.
    ''' For example, if the source has three domains and the target already has one with the same
    ''' name, the result is 2. Domains added before a failure stay in the target even though -1 is
    ''' returned.
    ''' </summary>
    Public Function CopyDomains(ByVal pFromWorkSpace As IWorkspace, ByVal pToWorkSpace As IWorkspace) As Integer
        ' The start time in ticks is handed to the timing log calls in Catch and Finally.
        Dim stTime As Long = DateTime.Now.Ticks
        Dim k As Integer

        Try
            Dim pWD1 As IWorkspaceDomains = CType(pToWorkSpace, IWorkspaceDomains)
            Dim pWD2 As IWorkspaceDomains = CType(pFromWorkSpace, IWorkspaceDomains)
            Dim pDomains As IEnumDomain
            Dim pDomain As IDomain

            pDomains = pWD2.Domains
            If Not pDomains Is Nothing Then

                pDomain = pDomains.Next
                k = 0
                While Not pDomain Is Nothing
                    ' The target receives a clone, not the source workspace's own domain object.
                    ' pDomains.Next still advances the source enumeration after pDomain is
                    ' reassigned.
                    Dim pClone As IClone = pDomain
                    pDomain = pClone.Clone()
                    ' A target domain with the same name is left unchanged and is not counted.
                    If pWD1.DomainByName(pDomain.Name) Is Nothing Then
                        pWD1.AddDomain(pDomain)
                        k = k + 1
                    End If
                    pDomain = pDomains.Next
                End While
            End If
        Catch ex As Exception
            write2Log("ApDomainCopy CopyDomains: " & ex.Message)
            ' When bits 32 and 1 are both set, the timing line is written twice on failure, once
            ' here and once in Finally.
            If ((ProgDebugLevel And 32) = 32) Then
                write2Log(Me.GetType.ToString, True, stTime)
            End If
            k = -1
        Finally
            If ((ProgDebugLevel And 1) = 1) Then
                write2Log(Me.GetType.ToString, True, stTime)
            End If
        End Try
        Return k
    End Function

#Region "IGPFunction Members"

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'La clase IGPBasicFunction no utiliza un dialogo
        End Get
    End Property

    'Nombre a mostrar en la aplicacion
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Copy Domains"
        End Get
    End Property

    ''' <summary>
    ''' Steps run in this order: validate, read the paths, open the workspaces, copy, then report in
    ''' a message box. If validation fails, Exit Sub still runs Finally but skips the message box.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim stTime As Long = DateTime.Now.Ticks
        Dim pArmTools As pFW.ApUtilsGen = Nothing
        Dim pGPTools As IGPUtilities
        Dim strMsg As String = ""
        Dim k As Integer

        Dim pFromWorkSpace As IWorkspace = Nothing
        Dim pToWorkSpace As IWorkspace = Nothing

        Try
            If ((ProgDebugLevel And 2) = 2) Then
                write2Log("Start Executing", True)
            End If

            ' Inside ArcMap, the program manager's helper is reused. Otherwise, or if that helper
            ' is Nothing, a new helper is created.
            If IsArcMap Then
                pArmTools = CType(apProgMgr, pFW.ApProgworkMgr).pUtils
            End If

            If pArmTools Is Nothing Then
                pArmTools = New pFW.ApUtilsGen
            End If

            pGPTools = New GPUtilities

            ' ParameterInfo builds a new array on every call, so the result is kept in
            ' m_parameters for later calls.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Only an error in the combined validation result stops the run. In that case the
            ' error goes to the framework messages and no workspace is opened.
            Dim message2 As IGPMessages = pGPTools.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim message3 As IGPMessage = CType(message2, IGPMessage)
            If message3.IsError Then
                message.Add(message3)
                Exit Sub
            End If

            message.AddMessage("Reading Input Parameters...")

            ' Index 0 is FromWorkspace and index 1 is ToWorkspace, in the order ParameterInfo adds
            ' them.
            Dim parameter As IGPParameter = paramvalues.Element(0)
            Dim gpDir As IGPValue = pGPTools.UnpackGPValue(parameter)
            strMsg = gpDir.GetAsText

            write2Log(strMsg)

            pFromWorkSpace = pArmTools.OpenVectorWorkSpace(gpDir.GetAsText, 0)

            write2Log("pWKSF is nothing" & (pFromWorkSpace Is Nothing))

            parameter = paramvalues.Element(1)
            gpDir = pGPTools.UnpackGPValue(parameter)
            strMsg = strMsg & "->" & gpDir.GetAsText

            ' An empty target path leaves pToWorkSpace as Nothing, and it is passed to CopyDomains
            ' as it is.
            If gpDir.GetAsText <> "" Then
                pToWorkSpace = pArmTools.OpenVectorWorkSpace(gpDir.GetAsText, 0)
            End If

            ' This calls the helper's CopyDomains, not the method defined in this class.
            k = pArmTools.CopyDomains(pFromWorkSpace, pToWorkSpace)

            ' For example, k = 2 with paths A and B gives "2 domains copied. ", a new line, then
            ' "A->B".
            strMsg = k & " domains copied. " & vbNewLine & strMsg

        Catch ex As Exception
            ' On failure the box and the log show the full exception text, but the framework
            ' messages get only ex.Message.
            strMsg = ex.ToString
            message.AddError(0, ex.Message)
        Finally
            If ((ProgDebugLevel And 1) = 1) Then
                write2Log(strMsg, False, stTime)
            End If
        End Try

        MsgBox(strMsg)

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function is looked up by the key "CopyDomains", which matches the Name property.
            ' If the lookup throws, a message box is shown and the property returns Nothing.
            Dim pGPFunctionFactory As IGPFunctionFactory = New ApGPFunctionFactory()
            Try
                Return pGPFunctionFactory.GetFunctionName("CopyDomains")
            Catch
                MsgBox("FullName: " & Err.Description)
            End Try

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'La clase IGPFunction no utiliza el metodo 
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext

        Get
            'La clase IGPFunction no utiliza la propiedad HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'La clase IGPFunction no utiliza la propiedad HelpFile
        End Get
    End Property

    ''' <summary>
    ''' The tool reports itself as licensed in every case.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' This name is the key that FullName passes to the function factory.
            Return "CopyDomains"
        End Get
    End Property

    ''' <summary>
    ''' Two required input parameters of workspace type are built here. The order they are added
    ''' fixes the indices Execute reads.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim m_pGPTools As IGPUtilities = New GPUtilities
            Dim [ParamArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

            Try
                'From workspace
                '#############################################################################################
                Dim pParameter As IGPParameterEdit = New GPParameterClass

                With pParameter
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    '-------------------------------------------------
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "From workspace:"
                    .Enabled = True
                    .Name = "FromWorkspace"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                End With
                [ParamArray].Add(pParameter)
                '#############################################################################################

                'To workspace
                '#############################################################################################
                pParameter = New GPParameterClass

                With pParameter
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    '-------------------------------------------------
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "To workspace:"
                    .Enabled = True
                    .Name = "ToWorkspace"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                End With
                [ParamArray].Add(pParameter)
            Catch
                MsgBox("DownloadTimeSeriesData ParamInfo: " & Err.Description)
            Finally
                ' Every call forces a garbage collection and waits for pending finalizers before
                ' the array is returned.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

            Return [ParamArray]
        End Get
    End Property

    ''' <summary>
    ''' updateValues is passed straight through, and the fourth argument is True here but False in
    ''' Execute. Framework validation problems come back in the returned messages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPTools As IGPUtilities
        Validate = Nothing
        Try
            pGPTools = New GPUtilities

            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Validation errors are returned to the geoprocessing framework. Only unexpected
            ' exceptions are logged, and then returned as an error message.
            Validate = pGPTools.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            write2Log("ApDomainCopy: ,-210 " & ex.Message, False)
            ' An unexpected exception is turned into a new message set holding one error with code
            ' 2, so callers still get messages instead of Nothing.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

#End Region

#End Region

End Class
#End Region
