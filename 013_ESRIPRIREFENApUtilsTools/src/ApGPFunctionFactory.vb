' Exposes a geoprocessing toolbox of six tools to ArcGIS through a COM-registered function
' factory, and also defines one tool class, ApSetUniqueID. COM registration lists the factory in
' the geoprocessing function factory category. The host then reads GetFunctionNames, which calls
' GetFunctionName once per tool name to build name objects that point back at a factory. When a
' tool is opened, GetFunction maps the same name string to a new tool object. ApSetUniqueID
' describes its two parameters in ParameterInfo, caches them in Validate, and resolves its full
' name through a new factory; errors throughout are shown in message boxes rather than rethrown.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework.ApConfig
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' In VB's ComClass attribute the three GUIDs are the class, interface and events IDs, and the
''' ProgId given here is the same string that CLSID returns below.
''' </summary>
<ComClass("218df6c6-f26c-4512-84fc-4243bda82b00", "be1a3973-fad0-41f4-a10d-13288b4390ff", "85fcc2e2-19c0-424e-a2e0-96acb9aa7905"), ProgId("ApUtilsTools.ApGPFunctionFactory")>
Public Class ApGPFunctionFactory
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; regKey is this class's registry key, passed on
    ''' so the factory is listed in the geoprocessing function factory category.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the factory to the category, to enable your function for use in ModelBuilder 
        GPFunctionFactories.Register(regKey)
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration and removes the category entry that Reg added, so the toolbox is
    ''' no longer offered.
    ''' </summary>
    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        'UnRegister the factory with the category 
        GPFunctionFactories.Unregister(regKey)
    End Sub
#End Region

#Region "Convenience factory properties"
    ''' <summary>
    ''' The same text is written as Category on every tool name in GetFunctionName, which groups all
    ''' six tools under this toolbox.
    ''' </summary>
    ReadOnly Property [Alias]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.[Alias]
        Get
            'The toolbox name to appear in Catalog 
            [Alias] = "ApUtils Tools"
        End Get
    End Property

    ''' <summary>
    ''' A new UID is built on each read and given the class's ProgId string; if that assignment
    ''' throws, a message box appears and the UID is returned without a value.
    ''' </summary>
    ReadOnly Property CLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            'The UID of the function factory class. 
            Dim pID As UID = New UID
            Try
                pID.Value = "ApUtilsTools.ApGPFunctionFactory"
            Catch ex As Exception
                MsgBox("CLSID: " & Err.Description)
            End Try
            CLSID = pID
        End Get
    End Property

    ''' <summary>
    ''' Maps a tool name to a separate new tool object on each call, for example "CopyDomains" gives
    ''' a new ApDomainCopy. The Case strings match the GPName.Name values set in GetFunctionName.
    ''' Any other name, or an exception while constructing a tool, leaves the result Nothing, and
    ''' the exception case also shows a message box.
    ''' </summary>
    Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction
        GetFunction = Nothing
        Try
            Select Case Name
                Case "CopyDomains"
                    GetFunction = New ApDomainCopy
                Case "DownloadTimeSeriesData"
                    GetFunction = New ApGetTSData
                Case "ExportDataCartToXML"
                    GetFunction = New ApDataCart2XML
                Case "PointTSValueto3DLine"
                    GetFunction = New Ap2DTo3DLine
                Case "Convert3DLineToRaster"
                    GetFunction = New Ap3DLineToRaster
                Case "UpdateTSValueonPoints"
                    GetFunction = New ApTS2Points
                Case Else
                    GetFunction = Nothing
            End Select
        Catch ex As Exception
            MsgBox("GetFunction: " & Err.Description)
        End Try

    End Function

    ''' <summary>
    ''' pEnumEnv is never assigned, so the factory reports Nothing as its environment list.
    ''' </summary>
    Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments
        'No Environment 
        Dim pEnumEnv As IEnumGPEnvironment
        GetFunctionEnvironments = pEnumEnv
    End Function

    ''' <summary>
    ''' Builds the name object that the host uses to list one tool. Each call makes a new factory
    ''' and a new GPFunctionNameClass. For a recognized name, that object gets Name, Category,
    ''' Description, DisplayName and Factory filled in. For an unrecognized name GPName is never
    ''' assigned, so the caller receives Nothing.
    ''' </summary>
    Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        Dim FunctionFactory As IGPFunctionFactory = New ApGPFunctionFactory
        Dim FunctionName As IGPFunctionName = New GPFunctionNameClass 'Name Object 
        Dim GPName As IGPName = Nothing
        Try
            If bFirstTime Then
            End If
        Catch ex As Exception

        End Try
        Try

            Select Case Name
                Case "CopyDomains"
                    ' GPName and FunctionName refer to the same object, and the IGPName view is
                    ' used to set its fields. Name must equal the Case string so that GetFunction
                    ' can later find the tool.
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "CopyDomains"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Copy domains from one workspace to another"
                    'The display name of the function 
                    GPName.DisplayName = "Copy domains"
                    'specify the factory 
                    GPName.Factory = FunctionFactory

                Case "DownloadTimeSeriesData"
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "DownloadTimeSeriesData"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Download Time Series Data"
                    'The display name of the function 
                    GPName.DisplayName = "Download Time Series Data"
                    'specify the factory 
                    GPName.Factory = FunctionFactory
                Case "ExportDataCartToXML"
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "ExportDataCartToXML"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Export Data Cart to XML"
                    'The display name of the function 
                    GPName.DisplayName = "Export Data Cart to XML"
                    'specify the factory 
                    GPName.Factory = FunctionFactory
                Case "PointTSValueto3DLine"
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "PointTSValueto3DLine"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Point TSValue to 3D Line"
                    'The display name of the function 
                    GPName.DisplayName = "Point TSValue to 3D Line"
                    'specify the factory 
                    GPName.Factory = FunctionFactory
                Case "Convert3DLineToRaster"
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "Convert3DLineToRaster"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Convert 3D line to Raster"
                    'The display name of the function 
                    GPName.DisplayName = "Convert 3D line to Raster"
                    'specify the factory 
                    GPName.Factory = FunctionFactory
                Case "UpdateTSValueonPoints"
                    GPName = FunctionName
                    'The unique function name 
                    GPName.Name = "UpdateTSValueonPoints"
                    'The function toolbox 
                    GPName.Category = "ApUtils Tools"
                    'The function description 
                    GPName.Description = "Update TSValue on Points"
                    'The display name of the function 
                    GPName.DisplayName = "Update TSValue on Points"
                    'specify the factory 
                    GPName.Factory = FunctionFactory

                Case Else
                    ' Clearing FunctionName does not change GPName, which is still Nothing on this
                    ' path.
                    FunctionName = Nothing
            End Select


        Catch ex As Exception

            ' Logs the full exception text and then shows only its message. If the failure came
            ' after GPName was assigned in a Case, the object returned below may be only partly
            ' filled in.
            Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1L, True, "", Nothing)
            MsgBox("GetFunctionName: " & Err.Description)
        End Try


        Return GPName
    End Function


    ''' <summary>
    ''' Collects the six tool names in the order listed, starting with DownloadTimeSeriesData. Every
    ''' entry comes from GetFunctionName, so each carries its own new factory. The EnumGPNameClass
    ''' is filled through its IArray interface and handed back as IEnumGPName.
    ''' </summary>
    Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        'Create an array to store the GP function names 
        Dim NamesArr As IArray = New EnumGPNameClass
        Try
            'Add the function name objects to the names array 
            NamesArr.Add(GetFunctionName("DownloadTimeSeriesData"))
            NamesArr.Add(GetFunctionName("CopyDomains"))
            NamesArr.Add(GetFunctionName("ExportDataCartToXML"))
            NamesArr.Add(GetFunctionName("PointTSValueto3DLine"))
            NamesArr.Add(GetFunctionName("Convert3DLineToRaster"))
            NamesArr.Add(GetFunctionName("UpdateTSValueonPoints"))

        Catch ex As Exception
            ' If an Add throws, the names already added are kept, the rest are skipped, and the
            ' partial list is still returned.
            MsgBox("GetFunctionNames: " & Err.Description)
        End Try

        'Return the names array 
        GetFunctionNames = NamesArr
    End Function

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            Name = "ApUtilities Tools"

        End Get
    End Property

#End Region


End Class


''' <summary>
''' A separate COM-registered tool with its own GUIDs and ProgId; it declares a required table or
''' feature class input and an optional workspace.
''' </summary>
<ComClass("18c7e5e3-c008-48a9-8887-3bb369ff040d", "23677f13-0e06-4e46-ae2c-cc52108a1fc0", "1325078f-dfbe-4d07-89f8-9b24a0147d75"), ProgId("ApUtilsTools.ApSetUniqueID")>
Public Class ApSetUniqueID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Set/Update UniqueIDs"

        End Get
    End Property


    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

    End Sub

    'Read only property used to discover the function's fullname. 
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' A new factory is created on each read and asked for the name object matching this
            ' tool's Name. If that throws, a message box appears and the property returns Nothing.
            Dim gpf As IGPFunctionFactory = New ApGPFunctionFactory
            Try
                FullName = gpf.GetFunctionName(Me.Name)
            Catch ex As Exception
                MsgBox("FullName: " & Err.Description)
            End Try

        End Get
    End Property

    Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    End Function

    'IsLicensed is implemented to verify that the function is licensed 
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports licensed, so the host never disables this tool for licensing.
        IsLicensed = True
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get

        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            'Name of the function (it must be unique within its factory) 
            Name = "ApSetUniqueID"
        End Get
    End Property

    'ParameterInfo is a collection of the function's parameters 
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim gpUtilities As IGPUtilities = New GPUtilitiesClass
            Try
                ' A new array and new parameter objects are built on every read, so each caller
                ' gets its own copy. The order of the Add calls fixes positions in the paramvalues
                ' passed to Validate and Execute: index 0 is input_source and index 1 is
                ' input_Workspace.
                Dim parameterArray As IArray = New ArrayClass
                Dim parameter As IGPParameterEdit = New GPParameterClass

                ' DataType limits what the user may pick, and the empty DETable gives the
                ' parameter a value object of matching type to fill.
                parameter.DataType = New DETableType
                parameter.Value = New DETable
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Table/FeatureClass Name"
                parameter.Enabled = True
                parameter.Name = "input_source"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                ' Reassigning the variable to a fresh GPParameterClass leaves the first parameter,
                ' already in the array, unchanged.
                parameter = New GPParameterClass
                parameter.DataType = New DEWorkspaceType
                parameter.Value = New DEWorkspace
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "UniqueID Server Workspace"
                parameter.Enabled = True
                parameter.Name = "input_Workspace"
                ' Marked optional, so validation accepts this parameter when it is left empty.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)
                ' Assigned only after both parameters have been added; if anything above throws,
                ' the property returns Nothing.
                ParameterInfo = parameterArray

            Catch ex As Exception
                MsgBox("ParamInfo: " & Err.Description)
            Finally
                ' Runs whether or not construction succeeded, so every read of ParameterInfo
                ' forces a full collection and blocks until pending finalizers have run.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Parameter definitions cached by Validate on its first call and reused on later calls to the
    ''' same instance.
    ''' </summary>
    Dim m_parameters As IArray

    'Update the parameter values by using the logic in ParameterInfo to ensure consistency 
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'Create and populate a ParameterInfo Collection 
        Try
            Dim gpUtilities As IGPUtilities = New GPUtilitiesClass
            ' If ParameterInfo failed and returned Nothing, the cache stays empty and the next
            ' Validate call builds it again.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' The user's paramvalues are checked against the cached definitions, updateValues is
            ' passed through unchanged, and the resulting messages are returned directly.
            Validate = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            MsgBox("Validate: " & Err.Description)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' On failure a new message list holding one error, code 2 with the exception text, is
            ' returned, so the caller gets messages instead of an exception.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try


    End Function
End Class
