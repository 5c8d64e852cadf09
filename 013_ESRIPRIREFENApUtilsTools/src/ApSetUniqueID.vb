' Defines a geoprocessing tool whose inputs, declared in ParameterInfo, are a required table or
' feature class and an optional workspace. The framework reads ParameterInfo to build the
' parameter list and calls Validate to check the user's values against it. Validate stores the
' definitions in m_parameters the first time and reuses that array afterwards. FullName asks a new
' ApGPFunctionFactory for the name object matching this tool's Name string.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display


<Guid("18c7e5e3-c008-48a9-8887-3bb369ff040d"), ClassInterface(ClassInterfaceType.None), ProgId("ApUtilsTools.ApSetUniqueID")> _
Partial Public Class ApSetUniqueID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Set/Update UniqueIDs"
        End Get
    End Property

    Public Sub [Execute](ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' A new factory is created on every read. If the lookup throws, a message box is shown
            ' and the property returns Nothing, the default for a getter that ends without Return.
            Try
                'returns the Name object associated with the this Function Factory.
                Dim pNm As IGPFunctionFactory = New ApGPFunctionFactory
                Return pNm.GetFunctionName("ApSetUniqueID")
            Catch ex As Exception
                MsgBox("FullName: " & Err.Description)
            End Try
        End Get
    End Property

    Public Function [GetRenderer](ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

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
        ' Returning True tells the framework the tool can run under any license level.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
        End Get
    End Property


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' This is the string FullName passes to the factory, so the two must stay identical.
            Return "ApSetUniqueID"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new definition array on every read. The position of each parameter is the contract:
    ''' values arriving in Validate and Execute are indexed the same way, with 0 for the table and 1
    ''' for the workspace.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pUtil As IGPUtilities
            Dim arrParams As IArray
            Dim pParam As IGPParameterEdit

            Try
                pUtil = New GPUtilities
                arrParams = New ArrayClass

                '0 Table name
                pParam = New GPParameter
                With pParam
                    .DataType = New DETableType
                    ' Starting with an empty DETable gives the parameter an initial value of the
                    ' type that DataType expects.
                    .Value = New DETable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Table/FeatureClass Name"
                    .Enabled = True
                    .Name = "input_source"
                    ' Marking the parameter required means validation reports it when no table is
                    ' supplied.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                arrParams.Add(pParam)

                '1
                pParam = New GPParameter
                With pParam
                    .DataType = New DEWorkspaceType
                    .Value = New DEWorkspace
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "UniqueID Server Workspace"
                    .Enabled = True
                    .Name = "input_Workspace"
                    ' Optional, so validation accepts the tool with this parameter left empty.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                arrParams.Add(pParam)

                ' The array is returned only if every step succeeds. After an exception, the
                ' message box is shown and the property returns Nothing.
                Return arrParams
            Catch ex As Exception
                MsgBox("ParamInfo: " & Err.Description)
            Finally
                ' The Finally block runs on every read, including successful ones, forcing a full
                ' collection and waiting for finalizers each time the definitions are requested.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim pUtil As IGPUtilities
            pUtil = New GPUtilities
            Dim pMessages As IGPMessages

            ' Caches the definitions on the first call, so later validations compare values
            ' against the same parameter objects.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' All checking is handed to GPUtilities.InternalValidate, with updateValues and the
            ' environment manager passed straight through. No tool-specific rules are added here.
            pMessages = pUtil.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Return pMessages
        Catch ex As Exception
            MsgBox("Validate: " & Err.Description)
        End Try

    End Function
End Class
