' Defines a COM-registered geoprocessing tool that declares two parameters: a required input table
' or feature class, and an optional workspace. ParameterInfo builds the parameter definitions.
' Validate builds them once into m_parameters, passes the definitions and the user's values to
' GPUtilities.InternalValidate, and returns the messages it produces. Name, DisplayName and
' FullName identify the tool; FullName gets its name from a new ApGPFunctionFactory.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

<ComClass("18c7e5e3-c008-48a9-8887-3bb369ff040d", "23677f13-0e06-4e46-ae2c-cc52108a1fc0", "1325078f-dfbe-4d07-89f8-9b24a0147d75")> _
<ProgId("ApUtilsTools.ApSetUniqueID")> _
Partial Public Class ApSetUniqueID
    Implements IGPFunction

#Region "IGPFunction Members"

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    End Sub

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Set/Update UniqueIDs"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Try
                Dim pGPFunFact As IGPFunctionFactory
                pGPFunFact = New ApGPFunctionFactory

                ' Passes this tool's Name string to a new factory instance; if that throws, a
                ' message box is shown and the getter returns Nothing.
                Return pGPFunFact.GetFunctionName("ApSetUniqueID")
            Catch ex As Exception
                MsgBox("FullName: " & Err.Description)
            End Try
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
        End Get
    End Property

    ''' <summary>
    ''' Returns True unconditionally, so the tool can run without any license check.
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
            Return "ApSetUniqueID"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on every call with one IGPParameterEdit per parameter; the order of the
    ''' Add calls fixes each position in paramvalues, with the table at index 0 and the workspace at
    ''' index 1.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pGPUtils As IGPUtilities
                pGPUtils = New GPUtilities
                Dim pParams As IArray
                pParams = New ESRI.ArcGIS.esriSystem.Array
                Dim pGPParam As IGPParameterEdit
                '1 Input
                pGPParam = New GPParameter
                With pGPParam
                    .DataType = New DETableType()
                    ' An empty DETable is the starting value, and because the parameter is
                    ' Required, validation treats the tool as incomplete until a table is chosen.
                    .Value = New DETable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Table/FeatureClass Name"
                    .Enabled = True
                    .Name = "input_source"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParams.Add(pGPParam)

                '2 InputWorkspace
                pGPParam = New GPParameter
                With pGPParam
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "UniqueID Server Workspace"
                    .Enabled = True
                    .Name = "input_Workspace"
                    ' Optional, so the tool can pass validation with no workspace given.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                pParams.Add(pGPParam)

                ' Assigning to the property's own name sets the getter's return value; if an
                ' exception occurs first, the getter returns Nothing.
                ParameterInfo = pParams
            Catch ex As Exception
                MsgBox("ParamInfo: " & Err.Description)
            Finally
                ' Finally forces a full garbage collection and waits for pending finalizers on
                ' every call, on success and failure alike, so that wrappers created above can be
                ' finalised before the getter returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim pGPUtils As IGPUtilities
            pGPUtils = New GPUtilities

            ' Keeps the definitions from the first call, so later validations reuse the same
            ' parameter objects instead of building them again.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            Dim pValidateMsgs As IGPMessages

            ' Checks paramvalues against the cached definitions and passes updateValues and envMgr
            ' straight through; if an exception occurs, a message box is shown and the function
            ' returns Nothing.
            pValidateMsgs = pGPUtils.InternalValidate(m_parameters, _
                                                      paramvalues, _
                                                      updateValues, _
                                                      True, _
                                                      envMgr)

            Return pValidateMsgs
        Catch ex As Exception
            MsgBox("Validate: " & Err.Description)
        End Try
    End Function

#End Region
End Class
