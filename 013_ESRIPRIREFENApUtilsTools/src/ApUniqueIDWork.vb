' Defines a COM-visible geoprocessing function that the geoprocessing framework drives through its
' IGPFunction members. ParameterInfo builds a two-entry parameter list: a required table or
' feature class, then an optional workspace. Validate builds that list on its first call, caches
' it in m_parameters, and hands it with the incoming values to GPUtilities for checking. FullName
' looks the function up through ApGPFunctionFactory by the same string that Name returns. Execute
' ends every run by dropping the pVyBaseTblObj and m_pWorkspace references and forcing a garbage
' collection.
#Region "Option Statements"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
#End Region

#Region "PlaceHolder for GOTOOLs"
<ComClass("e0f02de5-067a-4778-bf4e-9c437d3e51dd", 
          "743b0583-3eac-4945-9743-fc3ebac5f225", 
          "f0564571-719a-4c65-bc9a-b63ca07888c8")>
Partial Public Class ApUniqueIDWork
    ' This class must inherit from the IGPFunction interface
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' Reset to Nothing in Execute's Finally block, so no reference is held from one run to the
    ''' next.
    ''' </summary>
    Private pVyBaseTblObj As clsVyBaseTblObject = Nothing

#Region "PRIREFEN Custom Code"

#End Region

#Region "Public Sub New"
    Public Sub New()
        ' Constructor
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Released alongside pVyBaseTblObj at the end of each Execute call.
    ''' </summary>
    Private m_pWorkspace As IWorkspace2

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Manage UniqueIDs"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The lookup string must stay identical to the value returned by Name, so that both
            ' identify the same function to the factory.
            Try
                Dim a_factory As IGPFunctionFactory = New ApGPFunctionFactory()
                Return CType(a_factory.GetFunctionName("ApUniqueIDWork"), IName)
            Catch
                ' After the message box the getter falls through and returns Nothing, so callers
                ' must cope with a null name.
                MsgBox("FullName: " & Err.Description)
            End Try
        End Get
    End Property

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
        ' Returns True unconditionally; no license check is made.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "ApUniqueIDWork"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim [paramArray] As IArray
                Dim param As IGPParameterEdit
                Dim gpUtilities As New GPUtilitiesClass

                ' Parameter order matters: index 0 is the input table and index 1 is the
                ' workspace, and the values given to Validate and Execute arrive in this same
                ' order.
                [paramArray] = New ArrayClass

                param = New GPParameterClass
                With param
                    .DataType = New DETableTypeClass
                    .Value = New DETableClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Table/FeatureClass Name"
                    .Enabled = True
                    .Name = "input_source"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(param)


                ' Declared optional, so validation accepts an empty workspace value.
                param = New GPParameterClass
                With param
                    .DataType = New DEWorkspaceTypeClass
                    .Value = New DEWorkspaceClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "UniqueID Server Workspace"
                    .Enabled = True
                    .Name = "input_Workspace"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                [paramArray].Add(param)

                Return [paramArray]
            Catch
                MsgBox("ParamInfo: " & Err.Description)
            Finally
                ' Runs on every call, including successful ones, forcing a full collection and
                ' waiting for finalizers before the array is returned.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim gpUtilities As New GPUtilitiesClass
            ' Built once per instance and then reused, so the definitions are not rebuilt on later
            ' validations.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Checks paramvalues against the cached definitions, passing updateValues and envMgr
            ' through unchanged.
            Return gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch
            ' Returns Nothing after the message box is shown.
            MsgBox("Validate: " & Err.Description)
        End Try
    End Function

#End Region


    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

        Catch
            ' Errors here are reported as abort messages through the framework rather than in a
            ' message box, unlike the other members.
            message.AddAbort("Execute: " & Err.Description)
        Finally
            ' The Finally block runs whether or not an error occurred, clearing both fields and
            ' then forcing a collection and waiting for finalizers.
            pVyBaseTblObj = Nothing
            m_pWorkspace = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
End Class
#End Region
