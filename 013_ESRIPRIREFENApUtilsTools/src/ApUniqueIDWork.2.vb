' ApUniqueIDWork is a COM-visible geoprocessing function shown to users as "Manage UniqueIDs". It
' declares two input parameters: a required table or feature class and an optional workspace.
' Validate builds these definitions from ParameterInfo the first time it runs, keeps them in
' m_parameters, and passes them to GPUtilities.InternalValidate with the values the caller
' supplies. FullName finds this tool through ApGPFunctionFactory using the same string that Name
' returns. Exceptions in FullName, ParameterInfo and Validate are shown to the user in a message
' box.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The ComClass attribute registers the class, interface and events identifiers from the three
''' constants below, so changing any of them changes the COM identity that callers bind to.
''' </summary>
<ComClass(ApUniqueIDWork.ClassId, ApUniqueIDWork.InterfaceId, ApUniqueIDWork.EventsId)> _
Public Class ApUniqueIDWork
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Class Members"
    Private m_envMgr As IGPEnvironmentManager
    ''' <summary>
    ''' Holds the parameter definitions once Validate first fills it from ParameterInfo, and it is
    ''' reused after that, so later changes to ParameterInfo are not seen by an instance that has
    ''' already validated.
    ''' </summary>
    Private m_parameters As IArray
#End Region

#Region "GP Function"
    Public Const ClassId As String = "e0f02de5-067a-4778-bf4e-9c437d3e51dd"
    Public Const InterfaceId As String = "743b0583-3eac-4945-9743-fc3ebac5f225"
    Public Const EventsId As String = "f0564571-719a-4c65-bc9a-b63ca07888c8"
#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Try
                ' A new factory is created on each read, and the key must match the Name property
                ' for the lookup to return this tool; if it throws, the message box appears and
                ' the property returns Nothing.
                Dim factory As IGPFunctionFactory = New ApGPFunctionFactory
                Return factory.GetFunctionName("ApUniqueIDWork")
            Catch ex As Exception
                MsgBox("FullName: " & Err.Description)
            End Try
        End Get
    End Property


    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            ' Only the label users see; lookup relies on Name, not on this text.
            Return "Manage UniqueIDs"
        End Get
    End Property

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        ' Returning True on every call means licensing never disables this tool.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must stay identical to the string passed to GetFunctionName in FullName.
            Return "ApUniqueIDWork"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim gpUtilities As IGPUtilities = New GPUtilities
                ' The order of the Add calls sets the parameter positions: input_source comes
                ' first and input_Workspace second.
                Dim parameters As IArray = New Array
                Dim parameter As IGPParameterEdit = New GPParameter

                With parameter
                    .DataType = New DETableType
                    .Value = New DETable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Table/FeatureClass Name"
                    .Enabled = True
                    .Name = "input_source"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(parameter)

                parameter = New GPParameter
                With parameter
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "UniqueID Server Workspace"
                    .Enabled = True
                    .Name = "input_Workspace"
                    ' Being optional, this parameter can be left empty and validation will not
                    ' demand a workspace.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                parameters.Add(parameter)

                Return parameters
            Catch ex As Exception
                ' On failure the getter falls through without a value, so callers such as Validate
                ' receive Nothing.
                MsgBox("ParamInfo: " & Err.Description)
            Finally
                ' Runs on the Return path as well as after errors, forcing a full collection and
                ' waiting for finalizers so the COM wrappers created above are released promptly,
                ' at the cost of one collection on each read.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim gpUtilities As IGPUtilities = New GPUtilities
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' Checks paramvalues against the cached definitions and returns the messages that
            ' InternalValidate produces as the result.
            Validate = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            MsgBox("Validate: " & Err.Description)
            ' Builds a new message set holding the exception text as an error, so a failure still
            ' returns IGPMessages and not Nothing.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function


End Class
